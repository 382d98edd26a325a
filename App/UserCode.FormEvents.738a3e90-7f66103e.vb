' Option Compare Text makes every string "=" and "<>" in this file ignore case, which affects the
' 是/无/yyy checks below. The file holds event handlers for several Foxtable forms working on the
' 数据, 机构, 高管库 and 拟任级别标准 tables through their current rows. The largest handler grades the current
' 数据 row against a 拟任级别标准 row and fixed answer strings, writes a verdict into 审核结果 and builds a
' text report. The 任职状态意见表 button produces one of those answer strings by joining fifteen combo
' values. Other handlers validate ids with a SQL count, set and clear a filter on form load and
' close, step table positions, export an Excel template and preview a printed page.
Option Compare Text

Partial Public Module UserCode


    ''' <summary>
    ''' Each check sets a y/n flag and appends a line to TextBox1. The 申请人 user is graded on three
    ''' flags and gets "y" on success; any other user is graded on five and gets "ok". Any failure
    ''' gives "n". Example: a reviewer whose five checks all pass builds "yyyyy", so 审核结果 becomes
    ''' "ok".
    ''' </summary>
    Public Sub Click_738a3e90(ByVal e As Foxtable.ControlEventArgs)  '数据录入 中的 按钮5 被单击
        Dim t = Foxtable.GlobalProperties.Tables("数据")
        If t.Current("个案") = "是" Then
            MessageBox.Show("个案无需审核!", "提示")
        Else
            Dim str3 As String
            Dim Str1, Str2, Str4, Str5 As String
            Dim tb5 As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox1")
            ' The report is cleared so that each click rebuilds it from scratch rather than
            ' appending to the previous one.
            tb5.Value = ""
            ' This takes the first standard row for the proposed level. Without one, the 学历 and
            ' 工作年限 checks below fail.
            Dim dr As Foxtable.DataRow = Foxtable.GlobalProperties.DataTables("拟任级别标准").Find("拟任级别='" & t.Current("拟任级别") & "'", "", 0)

            If Foxtable.GlobalProperties.User.Name = "申请人" Then
                tb5.Value = "申请阶段"
            Else
                tb5.Value = "初审阶段\审批阶段"
            End If
            ' A row passes when its 学历基数 is at or below the standard's value. Example: 2 against a
            ' standard of 3 passes, while 4 fails.
            If dr IsNot Nothing AndAlso t.Current("学历基数") <= dr("学历基数") Then
                Str1 = "y"
                tb5.Value = tb5.Value & vbCrLf & vbCrLf & "学    历:通过"
            Else
                Str1 = "n"
                tb5.Value = tb5.Value & vbCrLf & vbCrLf & "学    历:未能通过"
            End If

            ' Either route passes: enough 金融从业年限 alone, or both enough 经济工作年限 and enough 其中金融年限.
            ' Example: with standards 5/6/2, a row with 3 financial years fails the first route,
            ' but 8 economic and 3 of them financial passes the second.
            If dr IsNot Nothing AndAlso (t.Current("金融从业年限") >= dr("金融工作年限") Or (t.Current("经济工作年限") >= dr("经济工作年限") And t.Current("其中金融年限") >= dr("其中金融年限"))) Then
                Str2 = "y"
                tb5.Value = tb5.Value & vbCrLf & "工作年限:通过"
            Else
                Str2 = "n"
                tb5.Value = tb5.Value & vbCrLf & "工作年限:未能通过"
            End If

            ' The stored value must be exactly fifteen 无, which is what Click_7433ad97 writes when
            ' every one of its fifteen combos is set to 无.
            If t.Current("任职状态意见表") = "无无无无无无无无无无无无无无无" Then
                str3 = "y"
                tb5.Value = tb5.Value & vbCrLf & "任职状态:通过"
            Else
                str3 = "n"
                tb5.Value = tb5.Value & vbCrLf & "任职状态:未能通过"
            End If

            ' Str4 and Str5 are set only for non-applicant users. The applicant verdict below
            ' never reads them, so leaving them unset there is harmless.
            If Foxtable.GlobalProperties.User.Name <> "申请人" Then
                ' The value must match this exact eighteen-character pattern, eight 是 followed by
                ' ten 否, position by position.
                If t.Current("任职资格审核表") = "是是是是是是是是否否否否否否否否否否" Then
                    Str4 = "y"
                    tb5.Value = tb5.Value & vbCrLf & "任职资格:通过"
                Else

                    Str4 = "n"
                    tb5.Value = tb5.Value & vbCrLf & "任职资格:未能通过"

                End If

                If t.Current("调档结果") = "是" Then
                    Str5 = "y"
                    tb5.Value = tb5.Value & vbCrLf & "现场调档:通过"
                Else
                    Str5 = "n"
                    tb5.Value = tb5.Value & vbCrLf & "现场调档:未能通过"
                End If
            End If
            If (Foxtable.GlobalProperties.User.Name = "申请人") Then
                If (Str1 & Str2 & str3) = "yyy" Then
                    t.Current("审核结果") = "y"
                    tb5.Value = tb5.Value & vbCrLf & vbCrLf & "资质审核结果:------通过"
                    MessageBox.Show("恭喜!资质审核通过!", "资质审核")
                Else
                    t.Current("审核结果") = "n"
                    tb5.Value = tb5.Value & vbCrLf & vbCrLf & "资质审核结果:------未能通过"
                    MessageBox.Show("请注意!资质审核未能通过!", "资质审核")
                End If
            Else
                If (Str1 & Str2 & str3 & Str4 & Str5) = "yyyyy" Then
                    t.Current("审核结果") = "ok"
                    tb5.Value = tb5.Value & vbCrLf & vbCrLf & "资质审核结果:------通过"
                    MessageBox.Show("恭喜!资质审核通过!", "资质审核")
                Else
                    t.Current("审核结果") = "n"
                    tb5.Value = tb5.Value & vbCrLf & vbCrLf & "资质审核结果:------未能通过"
                    MessageBox.Show("请注意!资质审核未能通过!", "资质审核")
                End If

            End If
        End If
    End Sub

    Public Sub AfterLoad_73c6912c(ByVal e As Foxtable.FormEventArgs)  '数据录入 窗体 载入之后
        ' The entry form shows only 核准制 rows, and the filter is cleared again on close. New rows
        ' get that type, as the 报告制 forms set theirs.
        Foxtable.GlobalProperties.Tables("数据").Filter = "[上报性质] ='核准制'"
        Foxtable.GlobalProperties.Tables("报表").Current("高管审批") = "核准制"
        ' This stores a shared global variable that other code can read to tell which form is
        ' active.
        Foxtable.GlobalProperties.Vars("daorushibie") = "sjlr"

        With Foxtable.GlobalProperties.Tables("数据")
            ' Moving to the last row places the form on the final row of the filtered view.
            .Position = .Rows.Count - 1
        End With
    End Sub

    Public Sub AfterClose_73c6912c(ByVal e As Foxtable.FormEventArgs)  '数据录入 窗体 关闭之后
        Foxtable.GlobalProperties.Tables("数据").Filter = ""

    End Sub

    ''' <summary>
    ''' The fifteen combos are read in the order ComboBox1 to ComboBox15, and the concatenated
    ''' string keeps that order. The fixed comparison string in Click_738a3e90 therefore depends on
    ''' that order.
    ''' </summary>
    Public Sub Click_7433ad97(ByVal e As Foxtable.ControlEventArgs)  '任职状态意见表 中的 按钮4 被单击

        Dim cb1 As Foxtable.WinForm.ComboBox = Foxtable.GlobalProperties.Forms("任职状态意见表").Controls("ComboBox1")
        Dim cb2 As Foxtable.WinForm.ComboBox = Foxtable.GlobalProperties.Forms("任职状态意见表").Controls("ComboBox2")
        Dim cb3 As Foxtable.WinForm.ComboBox = Foxtable.GlobalProperties.Forms("任职状态意见表").Controls("ComboBox3")
        Dim cb4 As Foxtable.WinForm.ComboBox = Foxtable.GlobalProperties.Forms("任职状态意见表").Controls("ComboBox4")
        Dim cb5 As Foxtable.WinForm.ComboBox = Foxtable.GlobalProperties.Forms("任职状态意见表").Controls("ComboBox5")
        Dim cb6 As Foxtable.WinForm.ComboBox = Foxtable.GlobalProperties.Forms("任职状态意见表").Controls("ComboBox6")
        Dim cb7 As Foxtable.WinForm.ComboBox = Foxtable.GlobalProperties.Forms("任职状态意见表").Controls("ComboBox7")
        Dim cb8 As Foxtable.WinForm.ComboBox = Foxtable.GlobalProperties.Forms("任职状态意见表").Controls("ComboBox8")
        Dim cb9 As Foxtable.WinForm.ComboBox = Foxtable.GlobalProperties.Forms("任职状态意见表").Controls("ComboBox9")
        Dim cb10 As Foxtable.WinForm.ComboBox = Foxtable.GlobalProperties.Forms("任职状态意见表").Controls("ComboBox10")
        Dim cb11 As Foxtable.WinForm.ComboBox = Foxtable.GlobalProperties.Forms("任职状态意见表").Controls("ComboBox11")
        Dim cb12 As Foxtable.WinForm.ComboBox = Foxtable.GlobalProperties.Forms("任职状态意见表").Controls("ComboBox12")
        Dim cb13 As Foxtable.WinForm.ComboBox = Foxtable.GlobalProperties.Forms("任职状态意见表").Controls("ComboBox13")
        Dim cb14 As Foxtable.WinForm.ComboBox = Foxtable.GlobalProperties.Forms("任职状态意见表").Controls("ComboBox14")
        Dim cb15 As Foxtable.WinForm.ComboBox = Foxtable.GlobalProperties.Forms("任职状态意见表").Controls("ComboBox15")

        Dim str1 As String = cb1.Value
        Dim str2 As String = cb2.Value
        Dim str3 As String = cb3.Value
        Dim str4 As String = cb4.Value
        Dim str5 As String = cb5.Value
        Dim str6 As String = cb6.Value
        Dim str7 As String = cb7.Value
        Dim str8 As String = cb8.Value
        Dim str9 As String = cb9.Value
        Dim str10 As String = cb10.Value
        Dim str11 As String = cb11.Value
        Dim str12 As String = cb12.Value
        Dim str13 As String = cb13.Value
        Dim str14 As String = cb14.Value
        Dim str15 As String = cb15.Value

        ' If any combo is still unset, nothing is written and the form stays open so it can be
        ' completed.
        If (str1 Is Nothing) Or (str2 Is Nothing) Or (str3 Is Nothing) Or (str4 Is Nothing) Or (str5 Is Nothing) Or (str6 Is Nothing) Or (str7 Is Nothing) Or (str8 Is Nothing) Or (str9 Is Nothing) _
            Or (str10 Is Nothing) Or (str11 Is Nothing) Or (str12 Is Nothing) Or (str13 Is Nothing) Or (str14 Is Nothing) Or (str15 Is Nothing) Then
            MessageBox.Show("数据填写不完整,请检查!", "提示")
        Else
            ' The joined answers go into the current 数据 row, so the 数据 table must be on the
            ' intended row before this form opens.
            Foxtable.GlobalProperties.Tables("数据").Current("任职状态意见表") = str1 & str2 & str3 & str4 & str5 & str6 & str7 & str8 & str9 & str10 & str11 & str12 & str13 & str14 & str15
            Foxtable.GlobalProperties.Forms("任职状态意见表").Close()

        End If
    End Sub

    Public Sub Click_7500583d(ByVal e As Foxtable.ControlEventArgs)  '申请表 中的 按钮3 被单击
        ' Moving back is refused while the current row has no 编号. Focus returns to TextBox1 in
        ' both branches.
        If Foxtable.GlobalProperties.Tables("数据").Current("编号") = Nothing Then
            MessageBox.Show("编号不能为空!", "提示")
            e.Form.Controls("textbox1").Select()
        Else
            Foxtable.GlobalProperties.Tables("数据").Position = Foxtable.GlobalProperties.Tables("数据").Position - 1

            e.Form.Controls("textbox1").Select()
        End If
    End Sub

    Public Sub Click_7618cddf(ByVal e As Foxtable.ControlEventArgs)  ' 中的 按钮 被单击
        With Foxtable.GlobalProperties.Tables("高管库")
            ' Each click moves the 高管库 current row forward by one.
            .Position = .Position + 1
        End With
    End Sub

    Public Sub AfterLoad_76595881(ByVal e As Foxtable.FormEventArgs)  '安保条件表 窗体 载入之后
        Dim r = Foxtable.GlobalProperties.Tables("机构").Current
        Dim Str As String

        ' The 安保条件 value is read before the null check below.
        Str = r("安保条件")
        If Not r.IsNull("安保条件") Then
            ' Each of the first thirteen characters of 安保条件 fills ComboBox1 to ComboBox13 in turn.
            ' A stored value shorter than thirteen characters makes Substring throw.
            For I As Byte = 0 To 12 Step 1
                Dim cb1 As Foxtable.WinForm.ComboBox = Foxtable.GlobalProperties.Forms("安保条件表").Controls("ComboBox" & (I + 1))
                cb1.Value = Str.Substring(I, 1)
            Next
        End If
    End Sub

    Public Sub Click_76b572f6(ByVal e As Foxtable.ControlEventArgs)  '安保条件表 中的 按钮5 被单击
        With Foxtable.GlobalProperties.Tables("机构")
            .Position = .Position + 1
        End With
    End Sub

    Public Sub Validating_77588875(ByVal e As Foxtable.ControlEventArgs)  '申请表 中的 TextBox1 正在验证
        Dim cmd As New Foxtable.SQLCommand
        ' Single quotes are doubled so that an apostrophe in the typed id stays inside the SQL
        ' string literal. ExecuteScalar returns the number of stored rows that carry this id.
        cmd.CommandText = "SELECT count(编号) FROM {数据} WHERE 编号='" & CStr(e.Sender.Value & "").Replace("'", "''") & "'"
        Dim result As String = cmd.ExecuteScalar()
        ' A count of 1 is accepted for the current row's own id only; another stored row with this
        ' id, or an empty box, is rejected.
        If result > 1 Or (result = 1 AndAlso (Foxtable.GlobalProperties.Tables("数据").Current Is Nothing OrElse e.Sender.Value <> Foxtable.GlobalProperties.Tables("数据").Current("编号"))) Or e.Sender.Value Is Nothing Then
            ' Example: if the current row already holds "A01", retyping "A01" counts 1 and
            ' matches, so it is accepted. Typing "A02" while another row holds it also counts 1
            ' but does not match, so it is rejected.
            MessageBox.Show("编号不能重复或为空!", "提示")
            e.Sender.Value = Nothing
            ' Clearing the value and cancelling keeps focus in the box until a usable id is
            ' entered.
            e.Cancel = True
        End If
    End Sub

    Public Sub Click_79aa02d8(ByVal e As Foxtable.ControlEventArgs)  '拟任职管理岗位 中的 按钮2 被单击
        ' Each click adds a blank standard row that Click_738a3e90 can later find through its
        ' 拟任级别.
        Foxtable.GlobalProperties.Tables("拟任级别标准").AddNew()
    End Sub

    Public Sub Click_79bb3fd3(ByVal e As Foxtable.ControlEventArgs)  '机构/从业人员 中的 按钮9 被单击
        Dim r = Foxtable.GlobalProperties.Tables("机构").Current
        ' The 设立条件表 form opens only for 机构设立 applications.
        If r("申请事项") = "机构设立" Then
            Foxtable.GlobalProperties.Forms("设立条件表").Open()
        Else
            MessageBox.Show("非机构设立申请,无须应用此项!", "提示")
        End If
    End Sub

    Public Sub Click_79e5b419(ByVal e As Foxtable.ControlEventArgs)  '机构/从业人员 中的 打印按钮 被单击
        Dim p As New Foxtable.PrintDoc

        Dim tbl As New C1.C1Preview.RenderTable
        Dim img As New C1.C1Preview.RenderImage
        Dim r = Foxtable.GlobalProperties.Tables("机构").Current

        ' The image path is built from the 房屋租赁合同 field, read as a file name under Attachments\smp
        ' in the project folder.
        img.Image = Foxtable.GlobalProperties.GetImage(Foxtable.GlobalProperties.ProjectPath & "Attachments\smp\" & r("房屋租赁合同"))

        img.Style.ImageAlign.AlignHorz = C1.C1Preview.ImageAlignHorzEnum.Center
        img.Style.ImageAlign.AlignVert = C1.C1Preview.ImageAlignVertEnum.Center

        ' The page is a one-cell bordered table at X 16, Y 40, sized 180 by 120, holding the
        ' centred image, followed by a caption of 申请单位 and 申请事项.
        p.Body.Children.Add(tbl)

        '设置行数、列数
        tbl.Rows.Count = 1
        tbl.Cols.Count = 1

        tbl.Width = 180
        tbl.Height = 120

        tbl.Style.GridLines.All = New C1.C1Preview.LineDef()

        tbl.Y = 40
        tbl.X = 16

        '赋值
        tbl.Cells(0, 0).RenderObject = img

        Dim phrase1 As New C1.C1Preview.RenderText
        phrase1.Text = r("申请单位") & "  " & r("申请事项")
        phrase1.Style.Padding.Top = 160

        phrase1.Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Center


        p.Body.Children.Add(phrase1)

        p.Preview()
    End Sub

    Public Sub Enter_7a82cf42(ByVal e As Foxtable.ControlEventArgs)  '报告制数据 中的 ComboBox9 获得焦点
        Dim cb11 As Foxtable.WinForm.ComboBox = Foxtable.GlobalProperties.Forms("报告制数据").Controls("ComboBox9")

        ' The list is rebuilt from the 设置 table's 职务 column each time the box gets focus, so
        ' values added there show up without reopening the form.
        cb11.ComboList = Foxtable.GlobalProperties.DataTables("设置").GetComboListString("职务")
    End Sub

    Public Sub Click_7bd1b61b(ByVal e As Foxtable.ControlEventArgs)  '数据录入 中的 按资料输入时间计算 被单击
        ' This button opens the same form as 录入任职状态调查表.
        Foxtable.GlobalProperties.Forms("任职状态意见表").Open()


    End Sub

    Public Sub Click_7c0b6352(ByVal e As Foxtable.ControlEventArgs)  '数据录入 中的 录入任职状态调查表 被单击
        Foxtable.GlobalProperties.Forms("任职状态意见表").Open()
    End Sub

    Public Sub Click_7cd3eff8(ByVal e As Foxtable.ControlEventArgs)  '设立条件表 中的 按钮5 被单击
        With Foxtable.GlobalProperties.Tables("机构")
            .Position = .Position + 1
        End With
    End Sub

    Public Sub Click_7d6bf661(ByVal e As Foxtable.ControlEventArgs)  '高管库 中的 成绩单导出 被单击
        Dim r = Foxtable.GlobalProperties.Tables("数据").Current
        ' The filter embeds the current row's 考试日期 between # delimiters, so only rows from that
        ' exam date are loaded.
        Foxtable.GlobalProperties.DataTables("数据").LoadFilter = "[考试日期] = #" & r("考试日期") & "#"
        Foxtable.GlobalProperties.DataTables("数据").Load(True)
        ' The current row is read again after the reload. The header cells therefore come from
        ' whichever row is current in the filtered set, which need not be r.
        Dim r1 = Foxtable.GlobalProperties.Tables("数据").Current
        Dim book As New Foxtable.XLS.Book(Foxtable.GlobalProperties.ProjectPath & "Template\高管\考试成绩表.xls")
        Dim tempSheet As Foxtable.XLS.Sheet = book.Sheets("成绩表")
        tempSheet(1, 1).Value = r1("使用单位")
        tempSheet(3, 1).Value = "申请单位(公章):" & r1("使用单位简称")
        book.Build()
        ' The filled template is saved under Results with a fixed name, so each export overwrites
        ' the previous file, and the saved file is then opened.
        book.Save(Foxtable.GlobalProperties.ProjectPath & "Results\高管考试成绩表.xls")

        Dim pro As New Foxtable.Process
        pro.File = Foxtable.GlobalProperties.ProjectPath & "Results\高管考试成绩表.xls"
        pro.Start()
        ' This loads all rows again. Without it the table would stay limited to one exam date.
        Foxtable.GlobalProperties.DataTables("数据").LoadFilter = ""
        Foxtable.GlobalProperties.DataTables("数据").Load(True)
        With Foxtable.GlobalProperties.Tables("数据")
            ' After the full reload, the form moves to the last row.
            .Position = .Rows.Count - 1
        End With
    End Sub

    Public Sub Click_7f5dca18(ByVal e As Foxtable.ControlEventArgs)
        Foxtable.GlobalProperties.Forms("机构设立审批回馈").Open()
    End Sub

    Public Sub Click_7f66103e(ByVal e As Foxtable.ControlEventArgs)  '申请表 中的 查询1 被单击
        Dim textTB As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox18")
        If textTB.Value = Nothing Then
            MessageBox.Show("请输入查询条件!")
            Exit Sub
        End If
        With Foxtable.GlobalProperties.CurrentTable
            ' The search runs on whichever table is current, in its 编号 column, starting one row
            ' past the selected row. A repeated click therefore continues past the row found last.
            ' Find returns -1 when there is no match.
            Dim n As Integer = .Find(textTB.Value, .RowSel + 1, "编号", False, False)
            If n > -1 Then
                .Position = n
            Else
                MessageBox.Show("无此记录!")
            End If
        End With
    End Sub

End Module
