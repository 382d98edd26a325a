' Stand-in for the host program's Process: it opens a document or folder with the desktop's opener.

Namespace Foxtable

    Public Class Process
        Public Property File As String

        ''' <summary>Hands the file to the desktop's opener without waiting.</summary>
        Public Sub Start()
            Diagnostics.Process.Start(New ProcessStartInfo("xdg-open", """" & Host.LocalPath(File) & """") With {.UseShellExecute = False})
        End Sub
    End Class

End Namespace
