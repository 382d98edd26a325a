Imports System.Drawing
Imports System.IO
Imports C1.C1Preview

''' <summary>Print preview of the scanned certificates.</summary>
Public Class PrintTests

    ''' <summary>Clicks the print button with the row's file missing, then stored (a 37 px wide image) under
    ''' the name DataColChanged gave the row from its 编号; each time the preview window opens, draws its
    ''' page and holds the image, if any, in its table cell and the caption below.</summary>
    Private Shared Sub PreviewsTheRowsFile(form As String, button As String, file As String, caption As String)
        For Each width In {0, 37}
            If width > 0 Then
                Using b As New Bitmap(width, 21)
                    b.Save(Path.Combine(Folder, "Attachments", file), Imaging.ImageFormat.Jpeg)
                End Using
            End If
            Click(form, button)
            Dim w = Application.OpenForms("打印预览")
            Dim page = w.Controls(0)
            page.DrawToBitmap(New Bitmap(page.Width, page.Height), page.ClientRectangle)
            Dim body = CType(w.Tag, Foxtable.PrintDoc).Body.Children
            Dim img = CType(CType(body(0), RenderTable).Cells(0, 0).RenderObject, RenderImage).Image
            Assert.Equal(width, If(img Is Nothing, 0, img.Width))
            Assert.Equal(caption, CType(body(1), RenderText).Text)
            w.Close()
        Next
    End Sub

    <Theory>
    <InlineData("打印照片", "p")>
    <InlineData("打印身份证", "s")>
    <InlineData("Button640", "x")>
    Public Sub ManagerCertificatePreviews(button As String, prefix As String)
        Run(Sub()
                Start("申请人")
                Ribbon("高管业务", "核准制", "准入申请")
                Click("核准制数据", "增加记录")
                TypeIn(GridOf("核准制数据"), "拟任人姓名", "张三")
                Dim row = CType(GridOf("核准制数据").Current, DataRowView)
                PreviewsTheRowsFile("核准制数据", button, "ins/" & prefix & row("编号") & ".jpg", "示例农村信用合作联社  张三")
            End Sub)
    End Sub

    <Theory>
    <InlineData("打印金融许可证", "j")>
    <InlineData("打印房产证", "f")>
    <InlineData("打印按钮", "h")>
    Public Sub BranchCertificatePreviews(button As String, prefix As String)
        Run(Sub()
                Start("申请人")
                Ribbon("机构业务", "申请", "机构设立")
                Click("机构设立", "新增")
                Click("机构设立", "设立数码证件登记表")
                Dim row = CType(GridOf("机构设立").Current, DataRowView)
                PreviewsTheRowsFile("机构设立数码证件", button, "smp/" & prefix & row("编号") & ".jpg", "示例农村信用合作联社  机构设立")
            End Sub)
    End Sub
End Class
