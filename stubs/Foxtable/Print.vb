' Stand-in for the host program's print document (Foxtable.PrintDoc) and the print engine's render
' objects it takes (namespace C1.C1Preview).
Namespace Foxtable

    Public Class PrintDoc
        Public ReadOnly Property Body As New C1.C1Preview.RenderArea

        Public Sub Preview()
            Throw New NotImplementedException()
        End Sub
    End Class

End Namespace

Namespace C1.C1Preview

    Public Class RenderArea
        Public ReadOnly Property Children As New List(Of RenderObject)
    End Class

    Public Class RenderObject
        Public Property X As Double
        Public Property Y As Double
        Public Property Width As Double
        Public Property Height As Double
        Public ReadOnly Property Style As New Style
    End Class

    Public Class Style
        Public ReadOnly Property GridLines As New GridLines
        Public ReadOnly Property ImageAlign As New ImageAlign
        Public ReadOnly Property Padding As New Padding
        Public Property TextAlignHorz As AlignHorzEnum
    End Class

    Public Class GridLines
        Public Property All As LineDef
    End Class

    Public Class LineDef
    End Class

    Public Class ImageAlign
        Public Property AlignHorz As ImageAlignHorzEnum
        Public Property AlignVert As ImageAlignVertEnum
    End Class

    Public Class Padding
        Public Property Top As Double
    End Class

    Public Enum AlignHorzEnum
        Left
        Center
    End Enum

    Public Enum ImageAlignHorzEnum
        Left
        Center
    End Enum

    Public Enum ImageAlignVertEnum
        Top
        Center
    End Enum

    Public Class RenderTable
        Inherits RenderObject
        Public ReadOnly Property Rows As New Count
        Public ReadOnly Property Cols As New Count
        Private ReadOnly CellItems As New Dictionary(Of Tuple(Of Integer, Integer), TableCell)

        Public ReadOnly Property Cells(row As Integer, col As Integer) As TableCell
            Get
                Dim key = Tuple.Create(row, col)
                If Not CellItems.ContainsKey(key) Then CellItems(key) = New TableCell
                Return CellItems(key)
            End Get
        End Property
    End Class

    Public Class Count
        Public Property Count As Integer
    End Class

    Public Class TableCell
        Public Property RenderObject As RenderObject
    End Class

    Public Class RenderImage
        Inherits RenderObject
        Public Property Image As System.Drawing.Image
    End Class

    Public Class RenderText
        Inherits RenderObject
        Public Property Text As String
    End Class

End Namespace
