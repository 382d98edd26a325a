' Stand-in for the host program's global members (module Foxtable.GlobalProperties) and its small
' helper types: the signed-in user, project variables, file system, random strings, status bar and
' the user command.
Imports System.Drawing
Imports System.IO

Namespace Foxtable

    Public Module GlobalProperties
        Private ReadOnly _dataTables As New DataTableCollection
        Private _mainTable As Table

        Public ReadOnly Property DataTables As DataTableCollection
            Get
                Return _dataTables
            End Get
        End Property

        Public ReadOnly Property Tables As New TableCollection
        Public ReadOnly Property Forms As New FormCollection
        Public ReadOnly Property FileSys As New FileSysObject
        Public ReadOnly Property Vars As New VarCollection
        Public ReadOnly Property RibbonTabs As New NamedCollection(Of RibbonTab)

        ''' <summary>The project folder, ending with a separator.</summary>
        Public Property ProjectPath As String
        Public Property User As User
        Public Property CurrentTable As Table

        Public Property MainTable As Table
            Get
                Return _mainTable
            End Get
            Set(value As Table)
                _mainTable = value
                CurrentTable = value
                If Host.Window IsNot Nothing Then Host.Window.ShowTable(value)
            End Set
        End Property

        Public WriteOnly Property TableCaptionVisible As Boolean
            Set(value As Boolean)
                Host.Window.Caption.Visible = value
            End Set
        End Property

        ''' <summary>The image in the file, or Nothing when there is no such file.</summary>
        Public Function GetImage(file As String) As Image
            file = Host.LocalPath(file)
            If Not IO.File.Exists(file) Then Return Nothing
            Return Image.FromFile(file)
        End Function
    End Module

    Public Class User
        Public Property Name As String
        Public Property Type As Integer
    End Class

    ''' <summary>File system members; Windows paths are turned into local ones.</summary>
    Public Class FileSysObject
        Public Function FileExists(file As String) As Boolean
            Return IO.File.Exists(Host.LocalPath(file))
        End Function

        Public Function DirectoryExists(dir As String) As Boolean
            Return Directory.Exists(Host.LocalPath(dir))
        End Function

        ''' <summary>
        ''' The showUI and recycle arguments are ignored: the file is always deleted outright with
        ''' no dialog, even when RecycleOption.SendToRecycleBin is passed.
        ''' </summary>
        Public Sub DeleteFile(file As String, Optional showUI As FileIO.UIOption = FileIO.UIOption.OnlyErrorDialogs, Optional recycle As FileIO.RecycleOption = FileIO.RecycleOption.DeletePermanently)
            IO.File.Delete(Host.LocalPath(file))
        End Sub
    End Class

    Public Class Rand
        Private Shared ReadOnly Random As New Random()

        Public Shared Function NextString(length As Integer) As String
            Const chars = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789"
            Return New String(Enumerable.Range(0, length).Select(Function(i) chars(Random.Next(chars.Length))).ToArray())
        End Function
    End Class

    Public Class RibbonMenu
        Public Shared ReadOnly Property StatusBar As New StatusBar
    End Class

    Public Class StatusBar
        Public Property Message1 As String
            Get
                Return Host.Window.Messages(0).Text
            End Get
            Set(value As String)
                Host.Window.Messages(0).Text = value
            End Set
        End Property

        Public Property Message3 As String
            Get
                Return Host.Window.Messages(2).Text
            End Get
            Set(value As String)
                Host.Window.Messages(2).Text = value
            End Set
        End Property
    End Class

    Public Class Syscmd
        Public Shared ReadOnly Property Project As New ProjectCommands
    End Class

    Public Class ProjectCommands
        ''' <summary>Opens the dialog that adds, renames and removes users and sets their type.</summary>
        Public Sub Users()
            Using d As New UsersDialog()
                d.ShowDialog(Host.Window)
            End Using
        End Sub
    End Class

End Namespace
