' Stand-in for the host program's report engine (Foxtable.XLS) on NPOI: a Book opens an .xls template,
' cells are written by 0-based row and column, Build fills the template, Save writes the file.
' Build fills three forms:
'   [name]                 a mark, the value given by Marks.Add.
'   <表名> or <表名,filter>  the first cell of a detail row: the row is written once for each row of that
'                          table as the code has loaded it, in its order (with a filter, only the rows it
'                          selects), each [列名] in it taking that row's value; the rows below move down,
'                          the marker goes, and no row is left when none matches.
'   [表名.列名]             in any other cell, that column of the current row of Tables(表名), "" when none.
Imports System.IO
Imports System.Text.RegularExpressions
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel

Namespace Foxtable.XLS

    Public Class Book
        Friend ReadOnly Workbook As HSSFWorkbook
        Public ReadOnly Property Marks As New MarkCollection
        Public ReadOnly Property Sheets As SheetCollection

        Public Sub New(template As String)
            Using input = File.OpenRead(Host.LocalPath(template))
                Workbook = New HSSFWorkbook(input)
            End Using
            Sheets = New SheetCollection(Me)
        End Sub

        ''' <summary>Fills the marks, the detail rows and the fields of the current records.</summary>
        Public Sub Build()
            For i = 0 To Workbook.NumberOfSheets - 1
                Dim sheet = Workbook.GetSheetAt(i)
                Dim r = sheet.FirstRowNum
                While r <= sheet.LastRowNum
                    Dim row = sheet.GetRow(r)
                    Dim detail = Regex.Match(If(row?.Cells.FirstOrDefault()?.ToString(), ""), "^<([^,>]+)(?:,(.*))?>$")
                    If detail.Success Then
                        r = FillDetail(sheet, r, GlobalProperties.DataTables(detail.Groups(1).Value), detail.Groups(2).Value)
                        Continue While
                    End If
                    For Each c In If(row?.Cells, New List(Of ICell)).Where(Function(x) x.CellType = CellType.String)
                        Dim text = Fill(c.StringCellValue, AddressOf CurrentField)
                        If text <> c.StringCellValue Then c.SetCellValue(text)
                    Next
                    r += 1
                End While
            Next
        End Sub

        ''' <summary>Writes the detail row at r once for each selected row of the table; returns the row after them.</summary>
        Private Function FillDetail(sheet As ISheet, r As Integer, table As DataTable, filter As String) As Integer
            Dim template = sheet.GetRow(r)
            Dim cells = template.Cells.Skip(1).Select(Function(c) Tuple.Create(c.ColumnIndex, c.ToString(), c.CellStyle)).ToList()
            Dim selected As New HashSet(Of Data.DataRow)(table.Base.Select(filter))
            Dim rows = table.DataRows.Where(Function(x) selected.Contains(x.Base)).ToList()
            sheet.RemoveRow(template)
            If rows.Count <> 1 AndAlso r < sheet.LastRowNum Then sheet.ShiftRows(r + 1, sheet.LastRowNum, rows.Count - 1)
            For k = 0 To rows.Count - 1
                Dim values = rows(k)
                Dim row = sheet.CreateRow(r + k)
                For Each c In cells
                    Dim cell = row.CreateCell(c.Item1)
                    cell.CellStyle = c.Item3
                    cell.SetCellValue(Fill(c.Item2, Function(name) If(table.Base.Columns.Contains(name), If(values(name), ""), Nothing)))
                Next
            Next
            Return r + rows.Count
        End Function

        ''' <summary>[表名.列名]: that column of the table's current row, "" when there is none.</summary>
        Private Function CurrentField(name As String) As Object
            Dim p = name.Split("."c)
            If p.Length <> 2 OrElse Not GlobalProperties.DataTables.Items.ContainsKey(p(0)) OrElse Not GlobalProperties.DataTables(p(0)).Base.Columns.Contains(p(1)) Then Return Nothing
            Dim current = GlobalProperties.Tables(p(0)).Current
            Return If(current Is Nothing, "", If(current(p(1)), ""))
        End Function

        ''' <summary>Replaces each [mark] by its value, then each other [name] that the lookup knows (not Nothing).</summary>
        Private Function Fill(text As String, lookup As Func(Of String, Object)) As String
            For Each m In Marks.Items
                text = text.Replace("[" & m.Key & "]", m.Value)
            Next
            Return Regex.Replace(text, "\[([^\[\]]+)\]", Function(m) CStr(If(lookup(m.Groups(1).Value), m.Value)))
        End Function

        Public Sub Save(path As String)
            Using output = File.Create(Host.LocalPath(path))
                Workbook.Write(output)
            End Using
        End Sub
    End Class

    Public Class MarkCollection
        Friend ReadOnly Items As New Dictionary(Of String, String)

        Public Sub Add(name As Object, value As Object)
            Items(CStr(name)) = If(value Is Nothing, "", CStr(value))
        End Sub
    End Class

    Public Class SheetCollection
        Private ReadOnly Book As Book

        Friend Sub New(book As Book)
            Me.Book = book
        End Sub

        Default Public ReadOnly Property Item(name As String) As Sheet
            Get
                Return New Sheet(Book.Workbook.GetSheet(name))
            End Get
        End Property

        Public Sub Remove(name As String)
            Book.Workbook.RemoveSheetAt(Book.Workbook.GetSheetIndex(name))
        End Sub
    End Class

    Public Class Sheet
        Private ReadOnly Base As ISheet

        Friend Sub New(sheet As ISheet)
            Base = sheet
        End Sub

        Default Public ReadOnly Property Item(row As Integer, col As Integer) As Cell
            Get
                Dim r = If(Base.GetRow(row), Base.CreateRow(row))
                Return New Cell(If(r.GetCell(col), r.CreateCell(col)))
            End Get
        End Property
    End Class

    Public Class Cell
        Private ReadOnly Base As ICell

        Friend Sub New(cell As ICell)
            Base = cell
        End Sub

        Public WriteOnly Property Value As Object
            Set(v As Object)
                Select Case True
                    Case v Is Nothing : Base.SetCellValue(CStr(Nothing))
                    Case TypeOf v Is String : Base.SetCellValue(CStr(v))
                    Case IsNumeric(v) : Base.SetCellValue(CDbl(v))
                    Case Else : Base.SetCellValue(CStr(v))
                End Select
            End Set
        End Property
    End Class

End Namespace
