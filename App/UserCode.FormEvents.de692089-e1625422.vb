' Button handlers for a Foxtable project. They read the current rows of named tables through
' GlobalProperties and act on them. Click_de692089 fills the 批复.xls template with an announcement
' sheet and a reply sheet. It wraps each long paragraph into rows of at most 58 bytes in the
' default encoding, saves the result, may protect every sheet, and then opens the file. Other
' handlers search the current table, delete the current 机构 row, join twelve combo box choices into
' one field, and update or add 机构库/高管库 records from an approved 数据 row. Option Compare Text makes
' the module's string comparisons case-insensitive.
Option Compare Text

Imports System.Text
Imports Foxtable

Partial Public Module UserCode

    Public Sub Click_de692089(ByVal e As Foxtable.ControlEventArgs)
        ' The template must exist before anything else runs; if it is missing, the handler stops
        ' before touching any table.
        If GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath + "Template\机构\批复.xls") = False Then
            MessageBox.Show("模板文件不存在!", "提示")
            Return
        End If

        Dim tR As Row = GlobalProperties.Tables("报表").Current
        Dim tRow As Row = GlobalProperties.Tables("机构文件").Current
        ' When 注册 is "n", the template's CRC must equal the checksum stored in the current 机构文件
        ' row's 批复 field, or generation aborts. The same flag later decides whether sheets are
        ' protected.
        If tR("注册") = "n" Then
            If EncryptFunction.CRCCheckFile(GlobalProperties.ProjectPath + "Template\机构\批复.xls") <> tRow("批复") Then
                MessageBox.Show("模板文件被篡改,生成报表失败!", "报表输出")
                Return
            End If
        End If
        Dim b As New Foxtable.XLS.Book(GlobalProperties.ProjectPath + "Template\机构\批复.xls")
        '创建打印行对象
        Dim t As Row = GlobalProperties.Tables("机构").Current
        ' iSheet is the target row on the sheet. Every write increments it first, so the first
        ' paragraph lands on row 3.
        Dim iSheet As Short = 2
        Dim shtNote As Foxtable.XLS.Sheet = b.Sheets("公告")
        Dim f1 As String = "    经" & t.Item("使用单位") & "批准," & t.Item("申请单位") & t.Item("拟设立机构名称") & "于" & Format(t.Item("批复日期"), "yyyy年M月d日") & "变更机构名称,现将有关事项公告如下:"
        ' The encoded bytes are kept separately so a fixed byte-length prefix can be cut from
        ' them.
        Dim bytes1() As Byte = Encoding.Default.GetBytes(f1.ToCharArray)
        Dim tNum As Integer = 0
        ' Each pass writes one row of at most 58 bytes and removes it from f1. For example, a
        ' 100-byte paragraph writes its first 58 bytes on one row and the remaining 42 on the
        ' next, then exits.
        Do
            If Encoding.Default.GetBytes(f1).Length <= 58 Then
                iSheet += 1
                shtNote(iSheet, 1).Value = f1
                Exit Do
            Else
                iSheet += 1
                ' Cutting at byte 58 can split a double-byte character, and the decoded tail then
                ' no longer appears in f1. In that case IndexOf returns -1 and the cut is retried
                ' one byte shorter.
                Dim tStr As String = New String(System.Text.Encoding.Default.GetChars(bytes1, 0, 58))
                If f1.IndexOf(tStr) = -1 Then
                    tStr = New String(System.Text.Encoding.Default.GetChars(bytes1, 0, 57))
                End If
                shtNote(iSheet, 1).Value = tStr
                ' The written chunk is removed so the next pass starts on the remaining text.
                ' bytes1 is re-encoded to stay in step with f1.
                f1 = f1.Replace(tStr, "")
                bytes1 = Encoding.Default.GetBytes(f1.ToCharArray)
                ' A short remainder is written here straight away rather than on another pass.
                If Encoding.Default.GetBytes(f1).Length <= 58 Then
                    iSheet += 1
                    shtNote(iSheet, 1).Value = f1
                    Exit Do
                End If
            End If
            ' The counter stops the loop after 10000 passes if the text never shrinks to 58 bytes.
            tNum += 1
            If tNum > 10000 Then Exit Do
        Loop

        ' The second paragraph reuses the same 58-byte wrapping and continues from the row iSheet
        ' reached.
        Dim f2 As String = "    " & t.Item("申请单位") & t.Item("拟设立机构名称") & "更名为" & t.Item("申请单位") & t.Item("变更后名称") & "."
        Dim bytes2() As Byte = Encoding.Default.GetBytes(f2.ToCharArray)
        Dim tNum2 As Integer = 0
        Do
            If Encoding.Default.GetBytes(f2).Length <= 58 Then
                iSheet += 1
                shtNote(iSheet, 1).Value = f2
                Exit Do
            Else
                iSheet += 1
                Dim tStr As String = New String(System.Text.Encoding.Default.GetChars(bytes2, 0, 58))
                If f2.IndexOf(tStr) = -1 Then
                    tStr = New String(System.Text.Encoding.Default.GetChars(bytes2, 0, 57))
                End If
                shtNote(iSheet, 1).Value = tStr
                f2 = f2.Replace(tStr, "")
                bytes2 = Encoding.Default.GetBytes(f2.ToCharArray)
                If Encoding.Default.GetBytes(f2).Length <= 58 Then
                    iSheet += 1
                    shtNote(iSheet, 1).Value = f2
                    Exit Do
                End If
            End If
            tNum2 += 1
            If tNum2 > 10000 Then Exit Do
        Loop
        ' Footer rows are placed relative to the last paragraph row. Rows iSheet+3 and beyond the
        ' date line are left as written in the template.
        shtNote(iSheet + 1, 1).Value = "    联系人:" & t.Item("联系人") & "     联系电话:" & t.Item("联系电话")
        shtNote(iSheet + 2, 1).Value = "    特此公告"
        shtNote(iSheet + 4, 1).Value = "                    " & t.Item("申请单位")
        shtNote(iSheet + 5, 1).Value = "                        " & Format(t.Item("批复日期"), "yyyy年M月d日")
        ' The reply sheet uses rows 1 to 3 for the issuer, title and addressee. Resetting iSheet
        ' to 3 makes its body start on row 4.
        iSheet = 3
        Dim shtFile As Foxtable.XLS.Sheet = b.Sheets("文件")
        shtFile(1, 1).Value = t.Item("使用单位")
        shtFile(2, 1).Value = "关于" & t.Item("申请单位") & t.Item("拟设立机构名称") & "变更名称的批复"
        shtFile(3, 1).Value = t.Item("申请单位") & ":"

        ' The reply body paragraphs (f3 to f6) are wrapped one after another with the same 58-byte
        ' logic. Each one continues from the row where the previous one ended.
        Dim f3 As String = "    你联社《关于" & t.Item("申请单位") & t.Item("拟设立机构名称") & "变更名称的请示》(" & t.Item("申请文件编号") & ")收悉.根据《中国银行业监督管理委员会农村中小金融机构行政许可事项实施办法》有关规定,现批复如下:"
        Dim bytes3() As Byte = Encoding.Default.GetBytes(f3.ToCharArray)
        Dim tNum3 As Integer = 0
        Do
            If Encoding.Default.GetBytes(f3).Length <= 58 Then
                iSheet += 1
                shtFile(iSheet, 1).Value = f3
                Exit Do
            Else
                iSheet += 1
                Dim tStr As String = New String(System.Text.Encoding.Default.GetChars(bytes3, 0, 58))
                If f3.IndexOf(tStr) = -1 Then
                    tStr = New String(System.Text.Encoding.Default.GetChars(bytes3, 0, 57))
                End If
                shtFile(iSheet, 1).Value = tStr

                f3 = f3.Replace(tStr, "")
                bytes3 = Encoding.Default.GetBytes(f3.ToCharArray)
                If Encoding.Default.GetBytes(f3).Length <= 58 Then
                    iSheet += 1
                    shtFile(iSheet, 1).Value = f3
                    Exit Do
                End If
            End If
            tNum3 += 1
            If tNum3 > 10000 Then Exit Do
        Loop
        ' The wrapping mirrors the first loop; only the source string and the sheet differ.
        Dim f4 As String = "    一,同意" & t.Item("申请单位") & t.Item("拟设立机构名称") & "名称变更为" & t.Item("申请单位") & t.Item("变更后名称") & "."
        Dim bytes4() As Byte = Encoding.Default.GetBytes(f4.ToCharArray)
        Dim tNum4 As Integer = 0
        Do
            If Encoding.Default.GetBytes(f4).Length <= 58 Then
                iSheet += 1
                shtFile(iSheet, 1).Value = f4
                Exit Do
            Else
                iSheet += 1
                Dim tStr As String = New String(System.Text.Encoding.Default.GetChars(bytes4, 0, 58))

                If f4.IndexOf(tStr) = -1 Then
                    tStr = New String(System.Text.Encoding.Default.GetChars(bytes4, 0, 57))
                End If
                shtFile(iSheet, 1).Value = tStr
                f4 = f4.Replace(tStr, "")
                bytes4 = Encoding.Default.GetBytes(f4.ToCharArray)
                If Encoding.Default.GetBytes(f4).Length <= 58 Then
                    iSheet += 1
                    shtFile(iSheet, 1).Value = f4
                    Exit Do
                End If
            End If
            tNum4 += 1
            If tNum4 > 10000 Then Exit Do
        Loop
        ' The wrapping is unchanged here; this is the longest fixed text, so it usually spans
        ' several rows.
        Dim f5 As String = "    二,为方便广大客户及时办理各项业务,你联社要在指定新闻媒介公告" & t.Item("申请单位") & t.Item("拟设立机构名称") & "变更名称情况;同时在该机构住所处设立机构名称变更永久公告牌,维护客户合法权益."
        Dim bytes5() As Byte = Encoding.Default.GetBytes(f5.ToCharArray)
        Dim tNum5 As Integer = 0
        Do
            If Encoding.Default.GetBytes(f5).Length <= 58 Then
                iSheet += 1
                shtFile(iSheet, 1).Value = f5
                Exit Do
            Else
                iSheet += 1
                Dim tStr As String = New String(System.Text.Encoding.Default.GetChars(bytes5, 0, 58))
                If f5.IndexOf(tStr) = -1 Then
                    tStr = New String(System.Text.Encoding.Default.GetChars(bytes5, 0, 57))
                End If
                shtFile(iSheet, 1).Value = tStr
                f5 = f5.Replace(tStr, "")
                bytes5 = Encoding.Default.GetBytes(f5.ToCharArray)
                If Encoding.Default.GetBytes(f5).Length <= 58 Then
                    iSheet += 1
                    shtFile(iSheet, 1).Value = f5
                    Exit Do
                End If
            End If
            tNum5 += 1
            If tNum5 > 10000 Then Exit Do
        Loop

        ' The last body paragraph uses the 使用单位简称 field twice, in addition to the same 申请单位 and
        ' 拟设立机构名称 fields.
        Dim f6 As String = "    三,请你联社按照《金融许可证管理办法》的有关规定,在接到批复文件后10日内将" & t.Item("申请单位") & t.Item("拟设立机构名称") & "原金融许可证缴回" & t.Item("使用单位简称") & ",换发新的金融许可证.并持" & t.Item("使用单位简称") & "批复文件到工商行政管理部门办理机构变更登记."
        Dim bytes6() As Byte = Encoding.Default.GetBytes(f6.ToCharArray)
        Dim tNum6 As Integer = 0
        Do
            If Encoding.Default.GetBytes(f6).Length <= 58 Then
                iSheet += 1
                shtFile(iSheet, 1).Value = f6
                Exit Do
            Else
                iSheet += 1
                Dim tStr As String = New String(System.Text.Encoding.Default.GetChars(bytes6, 0, 58))
                If f6.IndexOf(tStr) = -1 Then
                    tStr = New String(System.Text.Encoding.Default.GetChars(bytes6, 0, 57))
                End If
                shtFile(iSheet, 1).Value = tStr

                f6 = f6.Replace(tStr, "")
                bytes6 = Encoding.Default.GetBytes(f6.ToCharArray)

                If Encoding.Default.GetBytes(f6).Length <= 58 Then
                    iSheet += 1
                    shtFile(iSheet, 1).Value = f6
                    Exit Do
                End If

            End If
            tNum6 += 1
            If tNum6 > 10000 Then Exit Do
        Loop
        ' The closing line follows the last body row, and the date leaves one empty row between
        ' them.
        shtFile(iSheet + 1, 1).Value = "    此复."
        shtFile(iSheet + 3, 1).Value = "                        " & Format(t.Item("批复日期"), "yyyy年M月d日")

        ' Build fills the template. The three directory sheets this report does not use are then
        ' removed before saving to the Results folder.
        b.Build()
        b.Sheets.Remove("设立目录")
        b.Sheets.Remove("更址目录")
        b.Sheets.Remove("终止目录")
        b.Save(GlobalProperties.ProjectPath + "Results\机构批复.xls")
        ' For unregistered use, the saved workbook is reopened through Excel interop and every
        ' worksheet is protected.
        If tR("注册") = "n" Then
            '打开保存后的Excel文件
            Dim mExcelApp As New Microsoft.Office.Interop.Excel.ApplicationClass
            Dim mExcelBook As Microsoft.Office.Interop.Excel.Workbook = mExcelApp.Workbooks.Open(GlobalProperties.ProjectPath + "Results\机构批复.xls")
            For Each wks As Microsoft.Office.Interop.Excel.Worksheet In mExcelBook.Worksheets
                ' pswBytes(8) holds nine random bytes, which Base64 turns into a 12-character
                ' password. The password is never stored or shown.
                Dim pswBytes(8) As Byte
                Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider
                    rng.GetBytes(pswBytes)
                End Using
                Dim psw As String = Convert.ToBase64String(pswBytes)
                wks.Protect(psw)
            Next
            mExcelBook.Save()
            mExcelApp.Quit()
        End If


        ' The finished file is opened with the program associated with .xls files.
        Dim p As New Foxtable.Process
        p.File = GlobalProperties.ProjectPath + "Results\机构批复.xls"
        p.Start()
    End Sub




    ''' <summary>
    ''' Searches the current table for the text in TextBox8 within the 申请单位 column. The search
    ''' starts at the row after the selection, so repeated clicks step to the next match. A hit
    ''' moves Position there; Find returning -1 shows a not-found message. The 编号 check runs against
    ''' the current 机构 row, not against CurrentTable.
    ''' </summary>
    Public Sub Click_df731699(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Row = GlobalProperties.Tables("机构").Current
        If t.Item("编号") = Nothing Then
            MessageBox.Show("编号不能为空!", "提示")
            Return
        End If
        '查询
        Dim t1 As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox8")
        If t1.Value = Nothing Then
            MessageBox.Show("请输入查询条件!")
            Return
        End If
        With GlobalProperties.CurrentTable
            Dim intR As Integer = .Find(t1.Value, .RowSel + 1, "申请单位", False, False, True)
            If intR > -1 Then
                .Position = intR

            Else
                MessageBox.Show("无此记录!")
            End If
        End With

    End Sub

    ''' <summary>
    ''' After confirmation, deletes the current 机构 row and saves the data table at once, so the
    ''' deletion is written out immediately.
    ''' </summary>
    Public Sub Click_e059d594(ByVal e As Foxtable.ControlEventArgs)
        Dim r As DialogResult
        r = MessageBox.Show("删除记录后将无法恢复,确定删除吗?", "删除确认", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If r = DialogResult.Yes Then
            GlobalProperties.Tables("机构").Current.Delete()
            GlobalProperties.DataTables("机构").Save()
        End If
    End Sub

    ''' <summary>
    ''' Reads twelve combo boxes on the 承诺书 form. Only when none of their values is Nothing does it
    ''' store them in the current 数据 row's 承诺书 field, joined in order with no separator, and close
    ''' the form.
    ''' </summary>
    Public Sub Click_e0a82b41(ByVal e As Foxtable.ControlEventArgs)
        Dim c1 As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("承诺书").Controls("ComboBox1")
        Dim c2 As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("承诺书").Controls("ComboBox2")
        Dim c3 As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("承诺书").Controls("ComboBox3")
        Dim c4 As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("承诺书").Controls("ComboBox4")
        Dim c5 As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("承诺书").Controls("ComboBox5")
        Dim c6 As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("承诺书").Controls("ComboBox6")
        Dim c7 As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("承诺书").Controls("ComboBox7")
        Dim c8 As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("承诺书").Controls("ComboBox8")
        Dim c9 As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("承诺书").Controls("ComboBox9")
        Dim c10 As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("承诺书").Controls("ComboBox10")
        Dim c11 As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("承诺书").Controls("ComboBox11")
        Dim c12 As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("承诺书").Controls("ComboBox12")

        Dim v1 As String = c1.Value
        Dim v2 As String = c2.Value
        Dim v3 As String = c3.Value
        Dim v4 As String = c4.Value
        Dim v5 As String = c5.Value
        Dim v6 As String = c6.Value
        Dim v7 As String = c7.Value
        Dim v8 As String = c8.Value
        Dim v9 As String = c9.Value
        Dim v10 As String = c10.Value
        Dim v11 As String = c11.Value
        Dim v12 As String = c12.Value
        ' Only Nothing is rejected here; a combo holding an empty string passes the check.
        If v1 Is Nothing Or v2 Is Nothing Or v3 Is Nothing Or v4 Is Nothing Or v5 Is Nothing Or v6 Is Nothing Or v7 Is Nothing Or v8 Is Nothing Or v9 Is Nothing Or v10 Is Nothing Or v11 Is Nothing Or v12 Is Nothing Then
            MessageBox.Show("数据填写不完整,请检查!", "提示")
            Return
        End If

        Dim t As Row = GlobalProperties.Tables("数据").Current
        t("承诺书") = v1 & v2 & v3 & v4 & v5 & v6 & v7 & v8 & v9 & v10 & v11 & v12

        GlobalProperties.Forms("承诺书").Close()
    End Sub

    ''' <summary>
    ''' Behaves the same as the other delete handler: confirm, delete the current 机构 row, save.
    ''' </summary>
    Public Sub Click_e13d6a39(ByVal e As Foxtable.ControlEventArgs)
        Dim r As DialogResult
        r = MessageBox.Show("删除记录后将无法恢复,确定删除吗?", "删除确认", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If r = DialogResult.Yes Then
            GlobalProperties.Tables("机构").Current.Delete()
            GlobalProperties.DataTables("机构").Save()
        End If
    End Sub

    ''' <summary>
    ''' Works only for a 数据 row whose 批复结果 is 核准, and only if 机构库 already holds a matching 申请单位/单位
    ''' pair. After confirmation it may update the unit's head. It then updates the matching 高管库
    ''' post, or appends a new 高管库 row when none matches.
    ''' </summary>
    Public Sub Click_e1625422(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Row = GlobalProperties.Tables("数据").Current
        If t.Item("批复结果") <> "核准" Then
            MessageBox.Show("该申请尚末核准,暂时不能更新!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If
        ' Single quotes are doubled so names stay valid inside the filter string, and & "" turns a
        ' null field into an empty string. The third argument asks for the first match.
        Dim tRow As Foxtable.DataRow = GlobalProperties.DataTables("机构库").Find("申请单位 = '" & Replace(t.Item("申请单位") & "", "'", "''") & "'and 单位 = '" & Replace(t.Item("拟任职单位") & "", "'", "''") & "'", "", 0)

        If tRow Is Nothing = False Then
            Dim r As DialogResult = MessageBox.Show(tRow("单位") & "上次更新时间是:" & tRow("批复日期") & ",现任高管是:" & tRow("拟任人姓名") & ",更新吗?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If r = DialogResult.Yes Then

                Dim r1 As DialogResult = MessageBox.Show("该高管是否为该单位负责人?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                ' 机构库's name and date change only when the user confirms the appointee heads the
                ' unit. 高管库 is handled either way.
                If r1 = DialogResult.Yes Then
                    tRow("拟任人姓名") = t.Item("拟任人姓名")
                    tRow("批复日期") = t.Item("批复日期")
                End If
                ' A post is matched by 申请单位, 单位 and 拟任职务 together. The same unit can therefore
                ' hold one 高管库 row per post.
                Dim tRow2 As Foxtable.DataRow = GlobalProperties.DataTables("高管库").Find("申请单位 = '" & Replace(t.Item("申请单位") & "", "'", "''") & "'and 单位 = '" & Replace(t.Item("拟任职单位") & "", "'", "''") & "'and 拟任职务 = '" & Replace(t.Item("拟任职务") & "", "'", "''") & "'", "", 0)

                If tRow2 Is Nothing = False Then
                    tRow2("高管姓名") = t.Item("拟任人姓名")
                    tRow2("性别") = t.Item("性别")
                    tRow2("出生年月") = t.Item("出生年月")
                    tRow2("民族") = t.Item("民族")
                    tRow2("学历") = t.Item("学历")
                    tRow2("批复日期") = t.Item("批复日期")
                    tRow2("手机号码") = t.Item("手机号码")
                    ' The current holder's fields become the predecessor's, and the predecessor's
                    ' leaving date is the new approval date.
                    tRow2("前任姓名") = t.Item("现任姓名")
                    tRow2("前任离任时间") = t.Item("批复日期")
                    tRow2("前任现职部门") = t.Item("现任拟任职部门")
                    tRow2("前任现职务") = t.Item("现任拟任职务")
                    MessageBox.Show("数据更新完成!", "提示")
                Else
                    ' The Filler appends rows from 数据 whose 编号 matches the current row. It maps
                    ' the 14 source columns onto the 14 target columns, mirroring the updates
                    ' above. 批复日期 is listed twice so it fills both 批复日期 and 前任离任时间.
                    Dim f As New Filler
                    f.SourceTable = GlobalProperties.DataTables("数据")
                    f.SourceCols = "申请单位,拟任职单位,拟任人姓名,性别,出生年月,民族,学历,拟任职务,批复日期,手机号码,现任姓名,批复日期,现任拟任职部门,现任拟任职务"
                    f.DataTable = GlobalProperties.DataTables("高管库")
                    f.DataCols = "申请单位,单位,高管姓名,性别,出生年月,民族,学历,拟任职务,批复日期,手机号码,前任姓名,前任离任时间,前任现职部门,前任现职务"
                    f.Filter = "[编号]='" & t.Item("编号") & "'"
                    f.Fill()
                    MessageBox.Show("高管增加成功!", "提示")
                End If
            End If
        Else
            ' No 机构库 row matched, so nothing is changed. The institution has to be created through
            ' the setup workflow first.
            MessageBox.Show("无此机构,如果是新设机构请先在机构设立中操作!!!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

End Module
