' Handles the events of the 机构 forms: it clears the 机构 filter on load, searches the current table,
' deletes rows, opens and closes helper forms, and copies approved applications into 机构库. The
' 设立条件表 confirm handler joins its six combo answers into the 设立条件 field of the current 机构 row. The
' audit handler then compares that field, or 安保条件, against a fixed pattern to set 审核 to "y" or
' "n". The largest handler fills the 批复.xls template from the current row and wraps long
' paragraphs into rows by byte length. It then saves the result under Results, may protect its
' sheets, and opens the file. Option Compare Text makes every string = and <> comparison in this
' module case-insensitive.
Option Compare Text
Imports System.Drawing
Imports System.Text
Imports Foxtable
Imports Foxtable.Util
Imports System.Math
Imports System.Windows.Forms
Imports C1.C1Excel.Util
Imports Microsoft.Office.Interop

Partial Public Module UserCode
#Region "机构"
    ''' <summary>
    ''' Runs after the form loads. Emptying the filter makes every 机构 row visible again, whatever
    ''' filter was left before. The global var daorushibie is set to "sjlr" for other handlers to
    ''' read.
    ''' </summary>
    Public Sub AfterLoad_8783c7c3(ByVal e As Foxtable.FormEventArgs)
        GlobalProperties.Tables("机构").Filter = "" '只要登陆就清空过滤
        GlobalProperties.Vars.Var("daorushibie") = "sjlr"
    End Sub
    Public Sub Click_8786e5ba(ByVal e As Foxtable.ControlEventArgs)
        Dim cur As Foxtable.Row
        cur = GlobalProperties.Tables("机构").Current
        ' Only 机构更址 applications may open 安保条件表; any other 申请事项 value only shows a notice.
        If cur("申请事项") = "机构更址" Then
            GlobalProperties.Forms("安保条件表").Open()
        Else
            MessageBox.Show("非机构更址申请,无须应用此项!", "提示")
        End If
    End Sub
    Public Sub Click_87d4a775(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("材料补正").Close()
    End Sub
    Public Sub Click_886d8798(ByVal e As Foxtable.ControlEventArgs)
        Dim queryBox As Foxtable.WinForm.TextBox
        queryBox = e.Form.Controls("TextBox5")
        ' An empty query box stops here, before any search runs.
        If queryBox.Value = Nothing Then
            MessageBox.Show("请输入查询条件!")
        Else
            Dim index As Integer
            With GlobalProperties.CurrentTable
                ' The search starts one row after the current selection, so repeated clicks step
                ' to the next match in 申请事项. Find returns -1 when nothing matches from that row
                ' on. It searches CurrentTable, which need not be 机构.
                index = .Find(queryBox.Value, .RowSel + 1, "申请事项")
                If index > -1 Then
                    .Position = index
                Else
                    MessageBox.Show("无此记录!")
                End If
            End With
        End If
    End Sub
    Public Sub Click_89103e19(ByVal e As Foxtable.ControlEventArgs)
        ' A search by 编号 is allowed only when the current 机构 row itself has a 编号. After that it
        ' works like the 申请事项 search, starting after RowSel.
        If GlobalProperties.Tables("机构").Current("编号") = Nothing Then
            MessageBox.Show("编号不能为空!", "提示")
        Else
            Dim queryBox As Foxtable.WinForm.TextBox
            queryBox = e.Form.Controls("TextBox8")
            If queryBox.Value = Nothing Then
                MessageBox.Show("请输入查询条件!")
            Else
                Dim index As Integer
                With GlobalProperties.CurrentTable
                    index = .Find(queryBox.Value, .RowSel + 1, "编号")
                    If index > -1 Then
                        .Position = index
                    Else
                        MessageBox.Show("无此记录!")
                    End If
                End With
            End If
        End If
    End Sub
    Public Sub Enter_89534a80(ByVal e As Foxtable.ControlEventArgs)
        Dim Combo8 As Foxtable.WinForm.ComboBox
        Combo8 = GlobalProperties.Forms("核准制数据").Controls("ComboBox7")
        ' The list is rebuilt from the 学历 column of 设置 each time the control is entered, so edits
        ' to 设置 show up without reopening the form.
        Combo8.ComboList = GlobalProperties.DataTables("设置").GetComboListString("学历", "", "")
    End Sub
    Public Sub Click_8a00460f(ByVal e As Foxtable.ControlEventArgs)
        Dim res As DialogResult = MessageBox.Show("删除记录后将无法恢复,确定删除吗?", "删除确认", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If res = DialogResult.Yes Then
            ' Save runs right after Delete, so the deletion is written to the data source at once
            ' and is not left pending.
            GlobalProperties.Tables("机构").Current.Delete()
            GlobalProperties.DataTables("机构").Save
        End If

    End Sub
    Public Sub Click_8a0ff7a3(ByVal e As Foxtable.ControlEventArgs)
        With GlobalProperties.Tables("机构更新")
            .Position += 1
        End With

    End Sub
    ''' <summary>
    ''' Checks the template first. It then fills the 公告 and 文件 sheets from the current 机构 row, saves
    ''' the book to Results\机构批复.xls and opens it.
    ''' </summary>
    Public Sub Click_8a3ae7a8(ByVal e As Foxtable.ControlEventArgs)
        '批复生成
        If Not GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath + "Template\机构\批复.xls") Then
            MessageBox.Show("模板文件不存在!", "提示")
            Exit Sub
        End If
        ' The 注册 flag on the current 报表 row controls both the template check and the sheet
        ' protection. The current 机构文件 row holds the expected checksum in 批复.
        Dim report, files As Foxtable.Row
        report = GlobalProperties.Tables("报表").Current
        files = GlobalProperties.Tables("机构文件").Current
        If (report("注册") = "n") Then
            ' When 注册 is "n", the template's CRC must equal the stored 批复 value. Otherwise
            ' generation stops before any file is written.
            If (Foxtable.EncryptFunction.CRCCheckFile(GlobalProperties.ProjectPath + "Template\机构\批复.xls") <> files("批复")) Then
                MessageBox.Show("模板文件被篡改,生成报表失败!", "报表输出")
                Exit Sub
            End If
        End If
        Dim book As New Foxtable.XLS.Book(GlobalProperties.ProjectPath + "Template\机构\批复.xls")
        Dim r As Foxtable.Row
        r = GlobalProperties.Tables("机构").Current
        Dim v1, v2, v3, v4, v9, v11, v12 As String
        Dim i As Integer
        Dim m, n As Short
        ' m is the last used row on 公告. Starting at 2 puts the first paragraph line on row 3.
        m = 2
        Dim sheet As Foxtable.XLS.Sheet = book.Sheets("公告")
        v11 = "    经" & r("使用单位") & "批准," & r("申请单位") & r("拟设立机构名称") & "于" & Format(r("批复日期"), "yyyy年M月d日") & _
              "变更营业地址.现将有关事项公告如下:"
        Dim b11() As Byte
        b11 = Encoding.Default.GetBytes(v11.ToCharArray())
        Dim s11 As String
        ' Splits v11 into rows of at most 58 bytes in Encoding.Default. For example, a 130-byte
        ' text gives a 58-byte row and leaves 72 bytes, which is over 58, so the loop runs again.
        ' That pass writes another 58-byte row and leaves 14 bytes, which the inner check writes
        ' at once, for three rows in all. The upper bound 10000 only caps the pass count.
        For i = 0 To 10000
            If Encoding.Default.GetBytes(v11).Length <= 58 Then
                m += 1
                sheet(m, 1).Value = v11
                Exit For
            Else
                m += 1
                ' Decoding exactly 58 bytes can split a multi-byte character, and the decoded
                ' chunk then no longer occurs in v11. In that case one byte fewer is taken.
                s11 = New String(Encoding.Default.GetChars(b11, 0, 58))
                If (v11.IndexOf(s11) = -1) Then
                    s11 = New String(Encoding.Default.GetChars(b11, 0, 57))
                End If
                sheet(m, 1).Value = s11
                ' Replace removes every occurrence of the chunk from v11, not only the leading
                ' one. The bytes are then recomputed from what is left.
                v11 = v11.Replace(s11, "")
                b11 = Encoding.Default.GetBytes(v11.ToCharArray)
                If Encoding.Default.GetBytes(v11).Length <= 58 Then
                    m += 1
                    sheet(m, 1).Value = v11
                    Exit For
                End If
            End If
        Next

        ' The same wrapping runs for this paragraph and continues from the current m, so it starts
        ' on the row below the previous paragraph.
        v12 = "    机构营业地址由" & r("变更前住所") & "迁至" & r("变更后住所") & "."
        Dim b12() As Byte
        b12 = Encoding.Default.GetBytes(v12.ToCharArray())
        Dim s12 As String
        For i = 0 To 10000
            If Encoding.Default.GetBytes(v12).Length <= 58 Then
                m += 1
                sheet(m, 1).Value = v12
                Exit For
            Else
                m += 1
                s12 = New String(Encoding.Default.GetChars(b12, 0, 58))
                If (v12.IndexOf(s12) = -1) Then
                    s12 = New String(Encoding.Default.GetChars(b12, 0, 57))
                End If
                sheet(m, 1).Value = s12
                v12 = v12.Replace(s12, "")
                b12 = Encoding.Default.GetBytes(v12.ToCharArray)
                If Encoding.Default.GetBytes(v12).Length <= 58 Then
                    m += 1
                    sheet(m, 1).Value = v12
                    Exit For
                End If
            End If
        Next

        ' The footer sits relative to the last text row: the contact line on m+1 and 特此公告 on m+2.
        ' The unit is on m+4 and the date on m+5, which leaves m+3 blank.
        sheet(m + 1, 1).Value = "    联系人:" & r("联系人") & "     联系电话:" & r("联系电话")
        sheet(m + 2, 1).Value = "    特此公告"
        sheet(m + 4, 1).Value = "                    " & r("申请单位")
        sheet(m + 5, 1).Value = "                        " & Format(r("批复日期"), "yyyy年M月d日")

        ' Rows 1 to 3 of the 文件 sheet hold the issuer, title and addressee, so body text starts at
        ' row 4.
        n = 3
        Dim sheet7 As Foxtable.XLS.Sheet = book.Sheets("文件")
        sheet7(1, 1).Value = r("使用单位")
        sheet7(2, 1).Value = "关于" & r("申请单位") & r("拟设立机构名称") & "变更住所的批复"
        sheet7(3, 1).Value = r("申请单位") & ":"
        ' Paragraphs v1, v2, v3, v4 and v9 are each wrapped with the same 58-byte loop. Each
        ' continues from the running n, so they stack in that order.
        v1 = "    你联社《关于" & r("申请单位") & r("拟设立机构名称") & "变更住所的请示》(" & r("申请文件编号") & ")收悉.根据《中国银行业监督管理委员会农村中小金融机构行政许可事项实施办法》有关规定,现批复如下:"
        Dim b1() As Byte
        b1 = Encoding.Default.GetBytes(v1.ToCharArray())
        Dim s1 As String
        For i = 0 To 10000
            If Encoding.Default.GetBytes(v1).Length <= 58 Then
                n += 1
                sheet7(n, 1).Value = v1
                Exit For
            Else
                n += 1
                s1 = New String(Encoding.Default.GetChars(b1, 0, 58))
                If (v1.IndexOf(s1) = -1) Then
                    s1 = New String(Encoding.Default.GetChars(b1, 0, 57))
                End If
                sheet7(n, 1).Value = s1
                v1 = v1.Replace(s1, "")
                b1 = Encoding.Default.GetBytes(v1.ToCharArray)
                If Encoding.Default.GetBytes(v1).Length <= 58 Then
                    n += 1
                    sheet7(n, 1).Value = v1
                    Exit For
                End If
            End If
        Next

        v2 = "    一,同意" & r("申请单位") & r("拟设立机构名称") & "住所由" & r("变更前住所") & "变更为" & r("变更后住所") & "."
        Dim b2() As Byte
        b2 = Encoding.Default.GetBytes(v2.ToCharArray())
        Dim s2 As String
        For i = 0 To 10000
            If Encoding.Default.GetBytes(v2).Length <= 58 Then
                n += 1
                sheet7(n, 1).Value = v2
                Exit For
            Else
                n += 1
                s2 = New String(Encoding.Default.GetChars(b2, 0, 58))
                If (v2.IndexOf(s2) = -1) Then
                    s2 = New String(Encoding.Default.GetChars(b2, 0, 57))
                End If
                sheet7(n, 1).Value = s2
                v2 = v2.Replace(s2, "")
                b2 = Encoding.Default.GetBytes(v2.ToCharArray)
                If Encoding.Default.GetBytes(v2).Length <= 58 Then
                    n += 1
                    sheet7(n, 1).Value = v2
                    Exit For
                End If
            End If
        Next

        v3 = "    二,为方便广大客户及时办理各项业务,你联社要在指定新闻媒介公告" & r("申请单位") & r("拟设立机构名称") & "变更住所情况;同时在" & r("申请单位") & r("拟设立机构名称") & "原址处设立永久性公告牌,维护客户合法权益."
        Dim b3() As Byte
        b3 = Encoding.Default.GetBytes(v3.ToCharArray())
        Dim s3 As String
        For i = 0 To 10000
            If Encoding.Default.GetBytes(v3).Length <= 58 Then
                n += 1
                sheet7(n, 1).Value = v3
                Exit For
            Else
                n += 1
                s3 = New String(Encoding.Default.GetChars(b3, 0, 58))
                If (v3.IndexOf(s3) = -1) Then
                    s3 = New String(Encoding.Default.GetChars(b3, 0, 57))
                End If
                sheet7(n, 1).Value = s3
                v3 = v3.Replace(s3, "")
                b3 = Encoding.Default.GetBytes(v3.ToCharArray)
                If Encoding.Default.GetBytes(v3).Length <= 58 Then
                    n += 1
                    sheet7(n, 1).Value = v3
                    Exit For
                End If
            End If
        Next

        v4 = "    三,请你联社按照《金融许可证管理办法》的有关规定,在接到批复文件后10日内将" & r("申请单位") & r("拟设立机构名称") & "原金融许可证缴回" & r("使用单位简称") & ",换发新的金融许可证."
        Dim b4() As Byte
        b4 = Encoding.Default.GetBytes(v4.ToCharArray())
        Dim s4 As String
        For i = 0 To 10000
            If Encoding.Default.GetBytes(v4).Length <= 58 Then
                n += 1
                sheet7(n, 1).Value = v4
                Exit For
            Else
                n += 1
                s4 = New String(Encoding.Default.GetChars(b4, 0, 58))
                If (v4.IndexOf(s4) = -1) Then
                    s4 = New String(Encoding.Default.GetChars(b4, 0, 57))
                End If
                sheet7(n, 1).Value = s4
                v4 = v4.Replace(s4, "")
                b4 = Encoding.Default.GetBytes(v4.ToCharArray)
                If Encoding.Default.GetBytes(v4).Length <= 58 Then
                    n += 1
                    sheet7(n, 1).Value = v4
                    Exit For
                End If
            End If
        Next

        v9 = "    四,你联社应于批复之日起6个月内完成上述变更并向监管部门报告相关情况.未在规定期限内完成变更的,本批复失效,由" & r("使用单位简称") & "办理注销手续.涉及工商?税务登记变更等法定程序的,你联社应在完成相关变更手续后1个月内向" & r("使用单位简称") & "报告."
        Dim b9() As Byte
        b9 = Encoding.Default.GetBytes(v9.ToCharArray())
        Dim s9 As String
        For i = 0 To 10000
            If Encoding.Default.GetBytes(v9).Length <= 58 Then
                n += 1
                sheet7(n, 1).Value = v9
                Exit For
            Else
                n += 1
                s9 = New String(Encoding.Default.GetChars(b9, 0, 58))
                If (v9.IndexOf(s9) = -1) Then
                    s9 = New String(Encoding.Default.GetChars(b9, 0, 57))
                End If
                sheet7(n, 1).Value = s9
                v9 = v9.Replace(s9, "")
                b9 = Encoding.Default.GetBytes(v9.ToCharArray)
                If Encoding.Default.GetBytes(v9).Length <= 58 Then
                    n += 1
                    sheet7(n, 1).Value = v9
                    Exit For
                End If
            End If
        Next

        ' The closing lines follow the last body row, again leaving a blank row before the date.
        sheet7(n + 1, 1).Value = "    此复."
        sheet7(n + 3, 1).Value = "                        " & Format(r("批复日期"), "yyyy年M月d日")
        book.Build()
        book.Sheets.Remove("更名目录")
        book.Sheets.Remove("设立目录")
        book.Sheets.Remove("终止目录")
        ' The result goes to a fixed path, so each run overwrites the previous file.
        book.Save(GlobalProperties.ProjectPath + "Results\机构批复.xls")
        If (report("注册") = "n") Then
            ' When 注册 is "n", the saved file is reopened through Excel interop, which needs Excel
            ' installed. Each worksheet gets its own random 12-character password, and the
            ' passwords are not kept anywhere.
            Dim excelApp As New Excel.Application
            Dim Workbook As Excel.Workbook = excelApp.Workbooks.Open(GlobalProperties.ProjectPath + "Results\机构批复.xls")
            Dim PSW As String
            For Each Sheet2 As Excel.Worksheet In Workbook.Worksheets
                PSW = Rand.NextString(12)
                Sheet2.Protect(PSW)
            Next
            Workbook.Save()
            excelApp.Quit()
        End If
        ' Opens the finished file with the program the system associates with .xls.
        Dim p1 As New Foxtable.Process
        p1.File = (GlobalProperties.ProjectPath + "Results\机构批复.xls")
        p1.Start()

    End Sub
    Public Sub Click_8a8ead39(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("任职资格审核表").Open()

    End Sub
    Public Sub Click_8b5c4179(ByVal e As Foxtable.ControlEventArgs)
        Dim source As Foxtable.Row
        Dim DTC As Foxtable.DataRow
        source = GlobalProperties.Tables("机构").Current
        ' Only rows whose 批复结果 is 核准 are copied into 机构库.
        If source("批复结果") <> "核准" Then
            MessageBox.Show("该申请尚未核准,暂时不能更新!", "数据更新")
            Exit Sub
        Else

            ' The duplicate test matches both 申请单位 and 单位. Single quotes in the values are doubled
            ' so the filter expression stays valid. A match means the row was added earlier, so
            ' nothing is added.
            Dim existUnit As String = "申请单位='" & Replace(source("申请单位") & "", "'", "''") & "'and 单位='" & Replace(source("拟设立机构名称") & "", "'", "''") & "'"
            Dim row As Foxtable.DataRow
            row = GlobalProperties.DataTables("机构库").Find(existUnit)
            If row IsNot Nothing Then

                MessageBox.Show("该名称已存在于机构库中或已完成更新!!!", "数据更新")
                Exit Sub
            Else


                ' Most columns copy across by name. 邮编 maps to 邮政编码, 拟设立机构名称 to 单位 and 拟设机构负责人 to
                ' 拟任人姓名.
                DTC = GlobalProperties.DataTables("机构库").AddNew()
                DTC("申请单位") = source("申请单位")
                DTC("单位") = source("拟设立机构名称")
                DTC("许可证号") = source("许可证号")
                DTC("电话号码") = source("电话号码")
                DTC("机构地址") = source("机构地址")
                DTC("邮政编码") = source("邮编")
                DTC("拟任人姓名") = source("拟设机构负责人")
                DTC("批复日期") = source("批复日期")
                MessageBox.Show("《" & source("拟设立机构名称") & "》已成功添加到机构库中!", "数据更新")
            End If
        End If


    End Sub
    Public Sub Click_8c198327(ByVal e As Foxtable.ControlEventArgs)
        Dim combo1, combo2, combo3, combo4, combo5, combo6 As Foxtable.WinForm.ComboBox
        combo1 = GlobalProperties.Forms("设立条件表").Controls("ComboBox1")
        combo2 = GlobalProperties.Forms("设立条件表").Controls("ComboBox2")
        combo3 = GlobalProperties.Forms("设立条件表").Controls("ComboBox3")
        combo4 = GlobalProperties.Forms("设立条件表").Controls("ComboBox4")
        combo5 = GlobalProperties.Forms("设立条件表").Controls("ComboBox5")
        combo6 = GlobalProperties.Forms("设立条件表").Controls("ComboBox6")
        Dim va1, va2, va3, va4, va5, va6 As String
        va1 = combo1.Value
        va2 = combo2.Value
        va3 = combo3.Value
        va4 = combo4.Value
        va5 = combo5.Value
        va6 = combo6.Value
        ' An unselected combo yields Nothing. The form then stays open and 设立条件 is left unchanged.
        If (va1 Is Nothing Or va2 Is Nothing Or va3 Is Nothing Or va4 Is Nothing Or va5 Is Nothing Or va6 Is Nothing) Then
            MessageBox.Show("数据填写不完整,请检查!", "提示")
            Exit Sub
        Else
            Dim TA As Foxtable.Row
            TA = GlobalProperties.Tables("机构").Current
            ' The answers are joined in ComboBox1 to ComboBox6 order. The audit handler passes a
            ' 机构设立 row only when all six are 是, so this order must match that pattern.
            TA("设立条件") = va1 & va2 & va3 & va4 & va5 & va6
            GlobalProperties.Forms("设立条件表").Close()
        End If

    End Sub
    Public Sub Click_8d0163a2(ByVal e As Foxtable.ControlEventArgs)
        Dim TAB As Foxtable.Row
        TAB = GlobalProperties.Tables("机构").Current
        ' 机构更名 and 机构终止 need no audit. For any other 申请事项 besides 机构设立 and 机构更址, 审核 is left
        ' untouched.
        If TAB("申请事项") = "机构更名" Or TAB("申请事项") = "机构终止" Then
            MessageBox.Show("机构更名或机构终止业务无须条件审核!", "提示")
            Exit Sub
        Else
            If TAB("申请事项") = "机构设立" Then
                If TAB("设立条件") = "是是是是是是" Then
                    MessageBox.Show("恭喜,审核通过!", "审核")
                    TAB("审核") = "y"
                Else
                    MessageBox.Show("请注意,审核未能通过!", "审核")
                    TAB("审核") = "n"
                End If
            End If
            If TAB("申请事项") = "机构更址" Then
                ' 安保条件 must hold exactly these thirteen answers, with 否 in sixth place, for the
                ' audit to pass. Any other string sets 审核 to "n".
                If TAB("安保条件") = "是是是是是否是是是是是是是" Then
                    MessageBox.Show("恭喜,审核通过!", "审核")
                    TAB("审核") = "y"
                Else
                    MessageBox.Show("请注意,审核未能通过!", "审核")
                    TAB("审核") = "n"
                End If

            End If


        End If
    End Sub

#End Region

End Module
