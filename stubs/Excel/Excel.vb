' Stand-in for Excel automation (namespace Microsoft.Office.Interop.Excel) on NPOI: it opens a saved
' .xls, protects its sheets with a password and saves it back. CreateObject("Excel.Application") finds it
' by its ProgId.
Imports System.IO
Imports System.Runtime.InteropServices
Imports NPOI.HSSF.UserModel

Namespace Microsoft.Office.Interop.Excel

    <ProgId("Excel.Application")>
    Public Class Application
        Public ReadOnly Property Workbooks As New Workbooks

        ''' <summary>
        ''' Quit does nothing here, while Excel's Quit closes the Excel application.
        ''' </summary>
        Public Sub Quit()
        End Sub
    End Class

    Public Class ApplicationClass
        Inherits Application
    End Class

    Public Class Workbooks
        Public Function Open(Filename As String) As Workbook
            Return New Workbook(Filename.Replace("\"c, Path.DirectorySeparatorChar))
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly File As String
        Private ReadOnly Book As HSSFWorkbook

        Friend Sub New(file As String)
            Me.File = file
            Using input = System.IO.File.OpenRead(file)
                Book = New HSSFWorkbook(input)
            End Using
        End Sub

        Public ReadOnly Property Worksheets As IEnumerable(Of Worksheet)
            Get
                Return Enumerable.Range(0, Book.NumberOfSheets).Select(Function(i) New Worksheet(Book.GetSheetAt(i))).ToList()
            End Get
        End Property

        Public Sub Save()
            Using output = System.IO.File.Create(File)
                Book.Write(output)
            End Using
        End Sub
    End Class

    Public Class Worksheet
        Private ReadOnly Sheet As NPOI.SS.UserModel.ISheet

        Friend Sub New(sheet As NPOI.SS.UserModel.ISheet)
            Me.Sheet = sheet
        End Sub

        ''' <summary>
        ''' With no Password, NPOI receives null, which it takes as removing the sheet's protection,
        ''' whereas Excel protects the sheet without a password.
        ''' </summary>
        Public Sub Protect(Optional Password As Object = Nothing)
            Sheet.ProtectSheet(CStr(Password))
        End Sub
    End Class

End Namespace
