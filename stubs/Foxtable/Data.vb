' Stand-in for the host program's data layer (namespace Foxtable): DataTable, DataRow, DataCol, the
' grid view Table and its Row, SQLCommand and Filler, built on System.Data. Rows live in
' Data\<table>.xml of the project folder. Values come back as String, numbers and Date, null as Nothing.
Imports System.ComponentModel
Imports System.IO
Imports System.Text.RegularExpressions
Imports SD = System.Data

Namespace Foxtable

    Public Class DataTable
        Friend ReadOnly Base As SD.DataTable
        Friend ColChangedHandlers As String = ""
        Friend AddingHandler As String = ""
        Friend AddedHandler As String = ""
        Friend Quiet As Integer
        Friend View As Table

        Friend Sub New(name As String)
            Base = New SD.DataTable(name)
            AddHandler Base.TableNewRow, AddressOf OnNewRow
            AddHandler Base.RowChanged, AddressOf OnRowChanged
            AddHandler Base.ColumnChanged, AddressOf OnColumnChanged
            View = New Table(Me)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Base.TableName
            End Get
        End Property

        Friend ReadOnly Property FilePath As String
            Get
                Return Path.Combine(GlobalProperties.ProjectPath, "Data", Name & ".xml")
            End Get
        End Property

        Private Sub OnNewRow(sender As Object, e As SD.DataTableNewRowEventArgs)
            If Quiet = 0 Then Host.Raise(AddingHandler, New DataRowEventArgs(Me, e.Row))
        End Sub

        Private Sub OnRowChanged(sender As Object, e As SD.DataRowChangeEventArgs)
            If Quiet = 0 AndAlso e.Action = SD.DataRowAction.Add Then Host.Raise(AddedHandler, New DataRowEventArgs(Me, e.Row))
        End Sub

        Private Sub OnColumnChanged(sender As Object, e As SD.DataColumnChangeEventArgs)
            If Quiet = 0 Then Host.Raise(ColChangedHandlers, New DataColEventArgs(Me, e.Row, e.Column))
        End Sub

        Friend Shared Function ToHost(v As Object) As Object
            If v Is DBNull.Value Then Return Nothing
            Return v
        End Function

        Friend Shared Function ToBase(col As SD.DataColumn, v As Object) As Object
            If v Is Nothing OrElse v Is DBNull.Value Then Return DBNull.Value
            If col.DataType IsNot GetType(String) AndAlso TypeOf v Is String AndAlso CStr(v).Trim() = "" Then Return DBNull.Value
            Return v
        End Function

        Public Function Find(filter As String, Optional sort As String = "", Optional index As Integer = 0) As DataRow
            Dim found = Base.Select(filter, sort)
            If index < found.Length Then Return New Row(Me, found(index))
            Return Nothing
        End Function

        Public ReadOnly Property DataRows As DataRowsCollection
            Get
                Return New DataRowsCollection(Me)
            End Get
        End Property

        Public ReadOnly Property DataCols As IEnumerable(Of DataCol)
            Get
                Return Base.Columns.Cast(Of SD.DataColumn).Select(Function(c) New DataCol(c)).ToList()
            End Get
        End Property

        Public Sub Save()
            Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
            Base.WriteXml(FilePath)
        End Sub

        Public Sub DeleteFor(filter As String)
            For Each r In Base.Select(filter)
                r.Delete()
            Next
            Save()
        End Sub

        Public Function GetComboListString(col As String, Optional filter As String = "", Optional sort As String = "") As String
            Return String.Join("|", Base.Select(filter, sort).Select(Function(r) r(col)).Where(Function(v) Not IsDBNull(v)).Select(Function(v) CStr(v)).Distinct())
        End Function

        ''' <summary>
        ''' LoadFilter is applied by Load as a System.Data Select expression over the rows saved in
        ''' XML, not sent to a database as a condition as the host does, so a condition only SQL
        ''' accepts can throw.
        ''' </summary>
        Public Property LoadFilter As String = ""

        ''' <summary>Reads the saved rows again, keeping those that LoadFilter takes.</summary>
        Public Sub Load(Optional wait As Boolean = True)
            Dim saved = Base.Clone()
            If File.Exists(FilePath) Then saved.ReadXml(FilePath)
            ' A filter that does not parse throws here, before the loaded rows are dropped.
            Dim kept = saved.Select(LoadFilter)
            Quiet += 1
            Try
                Base.Rows.Clear()
                For Each r In kept
                    Base.ImportRow(r)
                Next
                Base.AcceptChanges()
            Finally
                Quiet -= 1
            End Try
        End Sub

        Public Function AddNew() As DataRow
            Dim r = Base.NewRow()
            Base.Rows.Add(r)
            Return New Row(Me, r)
        End Function

        ''' <summary>Appends copies of rows, same-named columns only, without table events.</summary>
        Friend Sub Append(rows As IEnumerable(Of SD.DataRow))
            Quiet += 1
            Try
                For Each src In rows
                    Dim r = Base.NewRow()
                    For Each c As SD.DataColumn In src.Table.Columns
                        If Base.Columns.Contains(c.ColumnName) Then r(c.ColumnName) = ToBase(Base.Columns(c.ColumnName), src(c))
                    Next
                    Base.Rows.Add(r)
                Next
            Finally
                Quiet -= 1
            End Try
        End Sub
    End Class

    Public Class DataRowsCollection
        Implements IEnumerable(Of DataRow)
        Private ReadOnly Owner As DataTable

        Friend Sub New(owner As DataTable)
            Me.Owner = owner
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As DataRow
            Get
                Return New Row(Owner, Rows()(index))
            End Get
        End Property

        Private Function Rows() As List(Of SD.DataRow)
            Return Owner.Base.Rows.Cast(Of SD.DataRow).Where(Function(r) r.RowState <> SD.DataRowState.Deleted).ToList()
        End Function

        ''' <summary>Empties the table; with True the emptied table is saved as well.</summary>
        Public Sub Clear(Optional save As Boolean = False)
            Owner.Base.Rows.Clear()
            If save Then Owner.Save()
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of DataRow) Implements IEnumerable(Of DataRow).GetEnumerator
            Return Rows().Select(Function(r) CType(New Row(Owner, r), DataRow)).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class DataCol
        Friend ReadOnly Base As SD.DataColumn

        Friend Sub New(c As SD.DataColumn)
            Base = c
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Base.ColumnName
            End Get
        End Property
    End Class

    Public Class DataRow
        Friend ReadOnly Base As SD.DataRow
        Friend ReadOnly Owner As DataTable

        Friend Sub New(owner As DataTable, r As SD.DataRow)
            Me.Owner = owner
            Base = r
        End Sub

        Default Public Property Item(col As String) As Object
            Get
                Return DataTable.ToHost(Base(col))
            End Get
            Set(value As Object)
                Base(col) = DataTable.ToBase(Base.Table.Columns(col), value)
            End Set
        End Property

        Public Function IsNull(col As String) As Boolean
            Return Base.IsNull(col)
        End Function

        Public Sub Delete()
            Base.Delete()
        End Sub
    End Class

    ''' <summary>A row as the grid shows it; every row handed out is one, so it fits both types.</summary>
    Public Class Row
        Inherits DataRow

        Friend Sub New(owner As DataTable, r As SD.DataRow)
            MyBase.New(owner, r)
        End Sub
    End Class

    ''' <summary>The grid's view of a DataTable: one per table, shared by every grid that shows it.</summary>
    Public Class Table
        Friend ReadOnly Owner As DataTable
        Friend ReadOnly Source As BindingSource
        Private ReadOnly Followed As New HashSet(Of DataGridView)

        Friend Sub New(owner As DataTable)
            Me.Owner = owner
            Source = New BindingSource With {.DataSource = owner.Base}
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Owner.Name
            End Get
        End Property

        Public ReadOnly Property Current As Row
            Get
                If Source.Position < 0 OrElse Source.Position >= Source.Count Then Return Nothing
                Return New Row(Owner, CType(Source(Source.Position), SD.DataRowView).Row)
            End Get
        End Property

        Public Property Position As Integer
            Get
                Return Source.Position
            End Get
            Set(value As Integer)
                Source.Position = value
            End Set
        End Property

        ''' <summary>
        ''' RowSel gives the current position here, so a selection of several rows is not seen; in
        ''' the host it is the row where the selected range ends.
        ''' </summary>
        Public ReadOnly Property RowSel As Integer
            Get
                Return Source.Position
            End Get
        End Property

        ''' <summary>
        ''' Rows hands out the BindingSource itself, so its items are DataRowView objects, not the
        ''' Row objects the host's Rows collection gives.
        ''' </summary>
        Public ReadOnly Property Rows As ICollection
            Get
                Return Source
            End Get
        End Property

        Public Property Filter As String
            Get
                Return Source.Filter
            End Get
            Set(value As String)
                Source.Filter = value
            End Set
        End Property

        Public Property Sort As String
            Get
                Return Source.Sort
            End Get
            Set(value As String)
                Source.Sort = value
            End Set
        End Property

        ''' <summary>Puts the grid's current cell on the current row whenever Mono's grid leaves it with none, as after the first row of an empty table.</summary>
        Friend Sub Follow(grid As DataGridView)
            If Not Followed.Add(grid) Then Return
            Dim show = Sub()
                           If grid.DataSource Is Source AndAlso grid.CurrentCell Is Nothing AndAlso Position >= 0 AndAlso Position < grid.Rows.Count Then grid.CurrentCell = grid.Rows(Position).Cells(0)
                       End Sub
            AddHandler Source.PositionChanged, Sub() show()
            AddHandler Source.ListChanged, Sub() show()
        End Sub

        ''' <summary>Adds a row through the table (its events run) and makes it current.</summary>
        Public Sub AddNew()
            Dim r = Owner.AddNew()
            For i = 0 To Source.Count - 1
                If CType(Source(i), SD.DataRowView).Row Is r.Base Then Source.Position = i
            Next
        End Sub

        ''' <summary>Index of the next row from start whose column holds the value, or -1.</summary>
        Public Function Find(value As Object, start As Integer, col As String, Optional matchCase As Boolean = False, Optional wholeText As Boolean = False, Optional forward As Boolean = True) As Integer
            Dim wanted = CStr(value)
            Dim how = If(matchCase, StringComparison.CurrentCulture, StringComparison.CurrentCultureIgnoreCase)
            Dim i = start
            While i >= 0 AndAlso i < Source.Count
                Dim v = DataTable.ToHost(CType(Source(i), SD.DataRowView)(col))
                If v IsNot Nothing AndAlso If(wholeText, String.Equals(CStr(v), wanted, how), CStr(v).IndexOf(wanted, how) >= 0) Then Return i
                i += If(forward, 1, -1)
            End While
            Return -1
        End Function
    End Class

    ''' <summary>Answers the code's SELECT count(...) FROM {table} WHERE ... from the table's rows.</summary>
    Public Class SQLCommand
        Public Property CommandText As String

        ''' <summary>
        ''' Only the form SELECT expression FROM {table} with an optional WHERE is handled, through
        ''' DataTable.Compute over the loaded rows; the host runs the SQL on its database, while
        ''' here any other text throws NotSupportedException, and both the aggregate and the
        ''' condition must be valid Compute expressions.
        ''' </summary>
        Public Function ExecuteScalar() As Object
            Dim m = Regex.Match(CommandText, "^\s*SELECT\s+(.+?)\s+FROM\s+\{(.+?)\}(?:\s+WHERE\s+(.+))?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If Not m.Success Then Throw New NotSupportedException(CommandText)
            Return GlobalProperties.DataTables(m.Groups(2).Value).Base.Compute(m.Groups(1).Value, m.Groups(3).Value)
        End Function
    End Class

    ''' <summary>Copies rows between tables; SourceCols and DataCols pair by position, same names when empty.</summary>
    Public Class Filler
        Public Property SourceTable As DataTable
        Public Property SourceCols As String = ""
        Public Property DataTable As DataTable
        Public Property DataCols As String = ""
        Public Property Filter As String = ""

        Public Sub Fill()
            Dim src = SourceCols.Split(","c).Select(Function(s) s.Trim()).Where(Function(s) s <> "").ToArray()
            Dim dst = DataCols.Split(","c).Select(Function(s) s.Trim()).Where(Function(s) s <> "").ToArray()
            If src.Length = 0 Then
                src = SourceTable.Base.Columns.Cast(Of SD.DataColumn).Select(Function(c) c.ColumnName).Where(Function(n) DataTable.Base.Columns.Contains(n)).ToArray()
                dst = src
            End If
            DataTable.Quiet += 1
            Try
                For Each r In SourceTable.Base.Select(Filter)
                    Dim n = DataTable.Base.NewRow()
                    For i = 0 To src.Length - 1
                        n(dst(i)) = DataTable.ToBase(DataTable.Base.Columns(dst(i)), r(src(i)))
                    Next
                    DataTable.Base.Rows.Add(n)
                Next
            Finally
                DataTable.Quiet -= 1
            End Try
        End Sub
    End Class

    Public Class DataTableCollection
        Implements IEnumerable(Of DataTable)
        Friend ReadOnly Items As New Dictionary(Of String, DataTable)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(name As String) As DataTable
            Get
                Return Items(name)
            End Get
        End Property

        Public Sub Save()
            For Each t In Items.Values
                t.Save()
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of DataTable) Implements IEnumerable(Of DataTable).GetEnumerator
            Return Items.Values.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class TableCollection
        Default Public ReadOnly Property Item(name As String) As Table
            Get
                Return GlobalProperties.DataTables(name).View
            End Get
        End Property
    End Class

    Public Class VarCollection
        Private ReadOnly Items As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Default Public Property Item(name As String) As Object
            Get
                Dim v As Object = Nothing
                Items.TryGetValue(name, v)
                Return v
            End Get
            Set(value As Object)
                Items(name) = value
            End Set
        End Property

        Friend Sub Clear()
            Items.Clear()
        End Sub

        Public Property Var(name As String) As Object
            Get
                Return Item(name)
            End Get
            Set(value As Object)
                Item(name) = value
            End Set
        End Property
    End Class

End Namespace
