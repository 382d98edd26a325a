' Stand-in for the host program's database exchange (Exporter, Merger).
' With no Access engine here, a database file is a DataSet written as XML at the given path.
Imports System.IO
Imports SD = System.Data

Namespace Foxtable

    Public Class Exporter
        Public Property SourceTableName As String
        Public Property FilePath As String
        Public Property Filter As String = ""
        Public Property PassWord As String

        ''' <summary>Adds or replaces the table (Filter applied) in the file; returns the row count.</summary>
        Public Function Export() As Integer
            Dim file = Host.LocalPath(FilePath)
            Dim db As New SD.DataSet("Database")
            If IO.File.Exists(file) Then db.ReadXml(file, SD.XmlReadMode.ReadSchema)
            If db.Tables.Contains(SourceTableName) Then db.Tables.Remove(SourceTableName)
            Dim source = GlobalProperties.DataTables(SourceTableName).Base
            Dim copy = source.Clone()
            For Each r In source.Select(Filter)
                copy.ImportRow(r)
            Next
            db.Tables.Add(copy)
            db.WriteXml(file, SD.XmlWriteMode.WriteSchema)
            Return copy.Rows.Count
        End Function
    End Class

    Public Class Merger
        Public Property SourcePath As String
        Public Property SourceTableName As String
        Public Property DataTableName As String
        Public Property PassWord As String

        ''' <summary>Appends the rows of the file's table to the project table; the last one becomes current.</summary>
        Public Sub Merge()
            Dim db As New SD.DataSet()
            db.ReadXml(Host.LocalPath(SourcePath), SD.XmlReadMode.ReadSchema)
            Dim target = GlobalProperties.DataTables(DataTableName)
            target.Append(db.Tables(SourceTableName).Rows.Cast(Of SD.DataRow))
            target.View.Position = target.View.Rows.Count - 1
        End Sub
    End Class

End Namespace
