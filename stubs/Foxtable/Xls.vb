' Stand-in for the host program's report engine (Foxtable.XLS) on NPOI: a Book opens an .xls template,
' cells are written by 0-based row and column, Build fills each [mark] placeholder, Save writes the file.
Imports System.IO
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

        ''' <summary>Replaces every [mark] in the cells' text with its value.</summary>
        Public Sub Build()
            For i = 0 To Workbook.NumberOfSheets - 1
                For Each row As IRow In Workbook.GetSheetAt(i)
                    For Each c In row.Cells.Where(Function(x) x.CellType = CellType.String)
                        Dim text = c.StringCellValue
                        For Each m In Marks.Items
                            text = text.Replace("[" & m.Key & "]", m.Value)
                        Next
                        If text <> c.StringCellValue Then c.SetCellValue(text)
                    Next
                Next
            Next
        End Sub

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
