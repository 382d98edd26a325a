' Stand-in for the host program's print document (Foxtable.PrintDoc) and the print engine's render
' objects it takes (namespace C1.C1Preview). Preview shows a window that draws the objects in order on
' an A4 page, their numbers taken as millimetres from the page's top left corner.
Imports WF = System.Windows.Forms

Namespace Foxtable

    Public Class PrintDoc
        Public ReadOnly Property Body As New C1.C1Preview.RenderArea

        ''' <summary>Shows the preview window; it keeps the document in its Tag.</summary>
        Public Sub Preview()
            Dim w As New PreviewWindow(Me)
            w.Show()
        End Sub
    End Class

    Friend Class PreviewWindow
        Inherits WF.Form
        Private Const PageWidth = 210.0, PageHeight = 297.0
        Private ReadOnly Mm, Dpi As Single ' screen pixels per millimetre, per inch

        Friend Sub New(doc As PrintDoc)
            Name = "打印预览"
            Text = "打印预览"
            Tag = doc
            AutoScroll = True
            Size = New Size(860, 700)
            Using g = CreateGraphics()
                Dpi = g.DpiX
            End Using
            Mm = Dpi / 25.4F
            Dim page As New WF.Panel With {.BackColor = Color.White, .Location = New Point(10, 10), .Size = New Size(CInt(PageWidth * Mm), CInt(PageHeight * Mm))}
            AddHandler page.Paint, Sub(s, e)
                                       For Each o In doc.Body.Children
                                           Draw(e.Graphics, o, New RectangleF(CSng(o.X * Mm), CSng(o.Y * Mm), CSng(If(o.Width > 0, o.Width, PageWidth - o.X) * Mm), CSng(If(o.Height > 0, o.Height, PageHeight - o.Y) * Mm)))
                                       Next
                                   End Sub
            Controls.Add(page)
        End Sub

        ''' <summary>Draws the object in its box (pixels): a table's cells with their lines and contents, an
        ''' image centred at its size (shrunk to fit), a text centred at its top padding.</summary>
        Private Sub Draw(g As Graphics, o As C1.C1Preview.RenderObject, box As RectangleF)
            If TypeOf o Is C1.C1Preview.RenderTable Then
                Dim t = CType(o, C1.C1Preview.RenderTable)
                Dim w = box.Width / t.Cols.Count, h = box.Height / t.Rows.Count
                For r = 0 To t.Rows.Count - 1
                    For c = 0 To t.Cols.Count - 1
                        Dim cell As New RectangleF(box.X + c * w, box.Y + r * h, w, h)
                        If t.Style.GridLines.All IsNot Nothing Then g.DrawRectangle(Pens.Black, cell.X, cell.Y, cell.Width, cell.Height)
                        If t.Cells(r, c).RenderObject IsNot Nothing Then Draw(g, t.Cells(r, c).RenderObject, cell)
                    Next
                Next
            ElseIf TypeOf o Is C1.C1Preview.RenderImage Then
                Dim img = CType(o, C1.C1Preview.RenderImage).Image
                If img Is Nothing Then Return
                ' An image file without a resolution is shown one image pixel to one screen pixel.
                Dim w = img.Width * If(img.HorizontalResolution > 0, Dpi / img.HorizontalResolution, 1), h = img.Height * If(img.VerticalResolution > 0, Dpi / img.VerticalResolution, 1)
                Dim k = Math.Min(1, Math.Min(box.Width / w, box.Height / h))
                g.DrawImage(img, box.X + (box.Width - w * k) / 2, box.Y + (box.Height - h * k) / 2, w * k, h * k)
            ElseIf TypeOf o Is C1.C1Preview.RenderText Then
                box.Y += CSng(o.Style.Padding.Top * Mm)
                g.DrawString(CType(o, C1.C1Preview.RenderText).Text, Font, Brushes.Black, box, New StringFormat With {.Alignment = StringAlignment.Center})
            End If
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

    ' Centre is the only alignment the code sets, and the one the preview draws.
    Public Enum AlignHorzEnum
        Center
    End Enum

    Public Enum ImageAlignHorzEnum
        Center
    End Enum

    Public Enum ImageAlignVertEnum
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
