' Event handlers for several entry and query forms, all working through the shared
' GlobalProperties tables, forms and current rows rather than passing data between methods. Entry
' forms narrow a table with a Filter on load and clear it on close, where rows still lacking 编号
' are deleted; Validating handlers reject duplicate or empty 编号 values before that. Other handlers
' import an encrypted staging file into 高管库, push figures from 机构更新 into 机构库, build a
' sheet-protected Excel report from a template, or join combo box choices into one field. Option
' Compare Text makes string = and <> here ignore case, so 注册 values n and N both match.
Option Compare Text
Imports Foxtable

Partial Public Module UserCode

    '高管数据录入窗体载入后事件
    Public Sub AfterLoad_4a71c4df(ByVal e As Foxtable.FormEventArgs)
        GlobalProperties.Tables("数据").Filter = ""
        ' 数据 is limited to 报告 rows, and the 报表 current row is marked to match; this assumes 报表 has
        ' a current row.
        GlobalProperties.Tables("数据").Filter = "[上报性质] ='报告'"
        Dim dr As Foxtable.Row = GlobalProperties.Tables("报表").Current
        dr.Item("高管审批") = "报告"
        e.Form.Controls("textbox1").[Select]()

        GlobalProperties.Vars.Var("daorushibie") = "sjlr"
    End Sub
    '高管数据录入窗体关闭后事件
    Public Sub AfterClose_4a71c4df(ByVal e As Foxtable.FormEventArgs)
        ' Rows added with AddNew but never given a 编号 are discarded on close, and the filter is
        ' then removed so 数据 shows all rows again.
        GlobalProperties.DataTables("数据").DeleteFor("编号 is null")
        GlobalProperties.Tables("数据").Filter = ""
    End Sub
    '机构录入窗体载入后事件
    Public Sub AfterLoad_4b0d02fc(ByVal e As Foxtable.FormEventArgs)
        GlobalProperties.Tables("机构").Filter = ""
        ' Same pattern as the 高管 form: 机构 is limited to 机构更址 rows and the 报表 current row's 机构审批 is
        ' set to match.
        GlobalProperties.Tables("机构").Filter = "[申请事项] ='机构更址'"
        Dim dr As Foxtable.Row = GlobalProperties.Tables("报表").Current
        dr.Item("机构审批") = "机构更址"
        e.Form.Controls("textbox1").[Select]()

        GlobalProperties.Vars.Var("daorushibie") = "sjlr"
    End Sub
    '机构录入窗体关闭后事件
    Public Sub AfterClose_4b0d02fc(ByVal e As Foxtable.FormEventArgs)
        ' Same cleanup for 机构: unnumbered rows are dropped, then the load filter is removed.
        GlobalProperties.DataTables("机构").DeleteFor("编号 is null")
        GlobalProperties.Tables("机构").Filter = ""
    End Sub
    '机构设立审批回馈中材料上报按钮  Click事件
    Public Sub Click_4bdc09e2(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("机构设立审批回馈").Open()
    End Sub
    '任职状态意见表窗体中关闭按钮  Click事件
    Public Sub Click_4c63ae24(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("任职状态意见表").Close()
    End Sub
    '家庭成员窗体中关闭按钮  Click事件
    Public Sub Click_4c68621d(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("家庭成员").Close()
    End Sub
    '任免数据查询窗体查询按钮中click事件
    Public Sub Click_4d0b754b(ByVal e As Foxtable.ControlEventArgs) '查询
        Dim s As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox5")
        If s.Value = Nothing Then
            MessageBox.Show("请输入查询条件!")
            Exit Sub
        End If
        Dim n As Integer
        With GlobalProperties.CurrentTable
            ' The search in 申请事项 starts on the row after the current selection, so repeated clicks
            ' step through successive matches; -1 means no match and leaves the position
            ' unchanged.
            n = .Find(s.Value, .RowSel + 1, "申请事项", False, False, True)
            If n > -1 Then
                .Position = n
            Else
                MessageBox.Show("无此记录!")
            End If
        End With
    End Sub
    '窗体中 导入高管库初录 按钮的Click事件
    Public Sub Click_4d5c651d(ByVal e As Foxtable.ControlEventArgs)
        ' The staging table is emptied before and after the import so rows of an earlier run are
        ' not carried into 高管库.
        GlobalProperties.DataTables("高管库初录").DataRows.Clear(True)
        If Not GlobalProperties.FileSys.DirectoryExists(GlobalProperties.ProjectPath & "Template") Then
            MessageBox.Show("系统文件被篡改或丢失,无法导入数据!", "警告")
            Return
        End If
        ' A leftover mdb.mdb is removed so the decryption below writes a fresh file.
        If GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath & "Template\mdb.mdb") Then
            GlobalProperties.FileSys.DeleteFile(GlobalProperties.ProjectPath & "Template\mdb.mdb", FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
        End If
        Dim dlg As New OpenFileDialog()
        dlg.Filter = "导入数据|*.ggk"
        If dlg.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            ' The chosen .ggk file is decrypted into Template\mdb.mdb, whose 高管库 table the Merger
            ' copies into the staging table; the temporary file is deleted right after.
            EncryptFunction.DecryptFile(dlg.FileName, GlobalProperties.ProjectPath & "Template\mdb.mdb", "foxggad")
            Dim m As New Merger
            m.SourcePath = GlobalProperties.ProjectPath & "Template\mdb.mdb"
            m.SourceTableName = "高管库"
            m.DataTableName = "高管库初录"
            m.Merge()
            If GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath & "Template\mdb.mdb") Then
                GlobalProperties.FileSys.DeleteFile(GlobalProperties.ProjectPath & "Template\mdb.mdb", FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
            End If
            Dim dr1, dr2 As Foxtable.DataRow
            For Each dr1 In GlobalProperties.DataTables("高管库初录").DataRows
                ' Each staging row is matched against 高管库 on 高管姓名, 申请单位 and 单位, with single quotes
                ' doubled so a value like ab'c becomes ab''c inside the filter.
                dr2 = GlobalProperties.DataTables("高管库").Find("高管姓名 ='" & Replace(dr1("高管姓名") & "", "'", "''") & "' and 申请单位='" & Replace(dr1("申请单位") & "", "'", "''") & "' and 单位='" & Replace(dr1("单位") & "", "'", "''") & "'")
                If dr2 Is Nothing Then
                    ' With no match, the Filler copies every staging row meeting the same
                    ' three-field filter and saves at once; if two staging rows share those
                    ' values, the first pass copies both and the second finds them and reports
                    ' them as existing.
                    Dim f As New Filler()
                    f.SourceTable = GlobalProperties.DataTables("高管库初录")
                    f.DataTable = GlobalProperties.DataTables("高管库")
                    f.Filter = "高管姓名 ='" & Replace(dr1("高管姓名") & "", "'", "''") & "' and 申请单位='" & Replace(dr1("申请单位") & "", "'", "''") & "' and 单位='" & Replace(dr1("单位") & "", "'", "''") & "'"
                    f.Fill()
                    GlobalProperties.DataTables("高管库").Save()
                Else
                    ' Existing persons are not overwritten, only reported.
                    MessageBox.Show("高管:" & dr2("高管姓名") & "已存在,任职单位为:" & dr2("申请单位") & dr2("单位"), "提示")
                End If
            Next
        End If
        GlobalProperties.DataTables("高管库初录").DataRows.Clear(True)
    End Sub
    '数据录入窗体中 删除数据按钮  Click事件
    Public Sub Click_4db39488(ByVal e As Foxtable.ControlEventArgs)
        Dim result As DialogResult
        result = MessageBox.Show("删除记录后将无法恢复,确定删除吗?", "删除确认", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If result = System.Windows.Forms.DialogResult.Yes Then
            ' The deletion is saved immediately, so it cannot be undone; a current row in 数据 is
            ' required.
            GlobalProperties.Tables("数据").Current.Delete()
            GlobalProperties.DataTables("数据").Save()
        End If
    End Sub
    '打开机构设立数码证件窗体的按钮  Click事件
    Public Sub Click_4dde2690(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("机构设立数码证件").Open()
    End Sub
    '机构录入窗体里面的编号Validating事件，用于检查是否有重复编号
    Public Sub Validating_4faf1a6f(ByVal e As Foxtable.ControlEventArgs)
        Dim sql As New SQLCommand
        Dim t As String
        ' Counts stored 机构 rows whose 编号 equals the typed value, with single quotes doubled to
        ' keep the value inside the SQL literal; the count arrives as text in t.
        sql.CommandText = "SELECT count(编号) FROM {机构} WHERE 编号='" & Replace(e.Sender.Value & "", "'", "''") & "'"
        t = sql.ExecuteScalar()
        ' A count of 1 is accepted only when it is the current row's own number, so a number
        ' stored on another row is rejected. An empty value is rejected too. Clearing it and
        ' cancelling keeps focus in the box.
        If t > 1 Or (t = 1 AndAlso (GlobalProperties.Tables("机构").Current Is Nothing OrElse e.Sender.Value <> GlobalProperties.Tables("机构").Current("编号"))) Or e.Sender.Value Is Nothing Then
            MessageBox.Show("编号不能重复或为空!", "提示")
            e.Sender.Value = Nothing
            e.Cancel = True
        End If
    End Sub
    '报表上报的报表中添加按钮  Click事件
    Public Sub Click_4fe5111a(ByVal e As Foxtable.ControlEventArgs) '数据录入窗体中 添加数据按钮  Click 事件
        ' Unlike the 机构 add button, there is no empty-编号 check here; unnumbered 数据 rows are
        ' removed by the close handler.
        GlobalProperties.Tables("数据").AddNew()
        e.Form.Controls("textbox1").[Select]()
    End Sub
    '窗体中 Click事件
    Public Sub Click_4ffaa5f2(ByVal e As Foxtable.ControlEventArgs)
        With GlobalProperties.Tables("数据")
            .Position += 1
        End With
    End Sub
    '许可受理之不理窗体  Click事件
    Public Sub Click_503a0432(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("许可受理之不理").Close()
    End Sub
    '机构录入窗体中删除按钮  Click事件
    Public Sub Click_50433f72(ByVal e As Foxtable.ControlEventArgs)
        Dim result As DialogResult
        result = MessageBox.Show("删除记录后将无法恢复,确定删除吗?", "删除确认", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If result = System.Windows.Forms.DialogResult.Yes Then
            ' Same confirm, delete and save sequence as the 数据 delete button, applied to 机构.
            GlobalProperties.Tables("机构").Current.Delete()
            GlobalProperties.DataTables("机构").Save()
        End If

    End Sub
    '安保条件录入窗体中点击确认按钮时的Click事件
    Public Sub Click_51a3680a(ByVal e As Foxtable.ControlEventArgs)
        Dim s1 As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("安保条件表").Controls("ComboBox1")
        Dim s2, s3, s4, s5, s6, s7, s8, s9, s10, s11, s12, s13 As Foxtable.WinForm.ComboBox
        Dim v1 As String = s1.Value
        s2 = GlobalProperties.Forms("安保条件表").Controls("ComboBox2")
        s3 = GlobalProperties.Forms("安保条件表").Controls("ComboBox3")
        s4 = GlobalProperties.Forms("安保条件表").Controls("ComboBox4")
        s5 = GlobalProperties.Forms("安保条件表").Controls("ComboBox5")
        s6 = GlobalProperties.Forms("安保条件表").Controls("ComboBox6")
        s7 = GlobalProperties.Forms("安保条件表").Controls("ComboBox7")
        s8 = GlobalProperties.Forms("安保条件表").Controls("ComboBox8")
        s9 = GlobalProperties.Forms("安保条件表").Controls("ComboBox9")
        s10 = GlobalProperties.Forms("安保条件表").Controls("ComboBox10")
        s11 = GlobalProperties.Forms("安保条件表").Controls("ComboBox11")
        s12 = GlobalProperties.Forms("安保条件表").Controls("ComboBox12")
        s13 = GlobalProperties.Forms("安保条件表").Controls("ComboBox13")
        Dim v2 As String = s2.Value
        Dim v3 As String = s3.Value
        Dim v4 As String = s4.Value
        Dim v5 As String = s5.Value
        Dim v6 As String = s6.Value
        Dim v7 As String = s7.Value
        Dim v8 As String = s8.Value
        Dim v9 As String = s9.Value
        Dim v10, v11, v12, v13 As String
        v10 = s10.Value
        v11 = s11.Value
        v12 = s12.Value
        v13 = s13.Value
        ' Any of the thirteen choices left empty blocks the write and keeps the form open.
        If v1 Is Nothing Or v2 Is Nothing Or v3 Is Nothing Or v4 Is Nothing Or v5 Is Nothing Or v6 Is Nothing Or v7 Is Nothing Or v8 Is Nothing Or v9 Is Nothing Or v10 Is Nothing Or v11 Is Nothing Or v12 Is Nothing Or v13 Is Nothing Then
            MessageBox.Show("数据填写不完整,请检查!", "提示")
        Else
            Dim dr As Foxtable.Row
            dr = GlobalProperties.Tables("机构").Current
            ' Choices are joined in ComboBox1 to ComboBox13 order with no separator, e.g. A, B, …
            ' M give ABCDEFGHIJKLM; the form closes only after this write.
            dr.Item("安保条件") = v1 & v2 & v3 & v4 & v5 & v6 & v7 & v8 & v9 & v10 & v11 & v12 & v13
            GlobalProperties.Forms("安保条件表").Close()
        End If

    End Sub
    '报告制高管材料审批点击按钮时的Click事件
    Public Sub Click_51bd2d4a(ByVal e As Foxtable.ControlEventArgs)
        If Not GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath & "Template\高管\报告制初审.xls") Then
            MessageBox.Show("模板文件不存在!", "提示")
            Exit Sub
        End If
        Dim dr As Foxtable.Row, dr1 As Foxtable.Row
        dr = GlobalProperties.Tables("报表").Current
        dr1 = GlobalProperties.Tables("高管文件").Current
        ' When 注册 is n, the template's CRC must equal the value in the 高管文件 current row's 报告制初审
        ' field, or no report is built.
        If dr.Item("注册") = "n" Then
            If EncryptFunction.CRCCheckFile(GlobalProperties.ProjectPath & "Template\高管\报告制初审.xls") <> dr1.Item("报告制初审") Then
                MessageBox.Show("模板文件被篡改,生成报表失败!", "报表输出")
                Exit Sub
            End If
        End If
        ' Build fills the template and the result goes to Results\报告制高管初审材料.xls, which the later
        ' steps reopen.
        Dim B As New Foxtable.XLS.Book(GlobalProperties.ProjectPath & "Template\高管\报告制初审.xls")
        B.Build()
        B.Save(GlobalProperties.ProjectPath & "Results\报告制高管初审材料.xls")
        If dr.Item("注册") = "n" Then
            Dim app As New Microsoft.Office.Interop.Excel.Application
            Dim book As Microsoft.Office.Interop.Excel.Workbook
            Dim sheet As Microsoft.Office.Interop.Excel.Worksheet
            book = app.Workbooks.Open(GlobalProperties.ProjectPath & "Results\报告制高管初审材料.xls")
            For Each sheet In book.Worksheets
                ' pwBytes(8) declares nine bytes, which Base64 turns into a 12-character password;
                ' each sheet gets its own random password that is never stored, so this code
                ' cannot unprotect the sheets again.
                Dim pwBytes(8) As Byte
                Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
                    rng.GetBytes(pwBytes)
                End Using
                Dim s As String = Convert.ToBase64String(pwBytes)
                sheet.Protect(s)
            Next
            ' The workbook is saved and Excel quit before the file is launched, so the opened copy
            ' already carries the protection.
            book.Save()
            app.Quit()
        End If
        Dim proc As New Foxtable.Process()
        proc.File = GlobalProperties.ProjectPath & "Results\报告制高管初审材料.xls"
        proc.Start()
    End Sub
    '报表上报的报表中删除按钮  Click事件
    Public Sub Click_51ebbe3c(ByVal e As Foxtable.ControlEventArgs)
        Dim result As DialogResult
        result = MessageBox.Show("删除记录后将无法恢复,确定删除吗?", "删除确认", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If result = System.Windows.Forms.DialogResult.Yes Then
            GlobalProperties.Tables("数据").Current.Delete()
            GlobalProperties.DataTables("数据").Save()
        End If

    End Sub
    '窗体中 开始更新按钮  Click事件
    Public Sub Click_53989487(ByVal e As Foxtable.ControlEventArgs)
        Dim s1 As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox1")
        Dim v1 As String = s1.Value
        Dim s2 As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox1")
        Dim v2 As String = s2.Value
        ' No year means nothing is updated; TextBox1 may be empty.
        If v2 = Nothing Then
            MessageBox.Show("请选择数据年度!", "提示")
            Exit Sub
        End If
        Dim dr1 As Foxtable.DataRow

        ' Every 机构更新 row is stamped with the chosen year first, including rows that later fail to
        ' match.
        For Each dr1 In GlobalProperties.DataTables("机构更新").DataRows
            dr1.Item("数据属期") = v2
        Next
        Dim dr2, dr3 As Foxtable.DataRow
        For Each dr2 In GlobalProperties.DataTables("机构更新").DataRows
            ' Rows match on 申请单位, 单位 and 许可证号; a match receives the seven figures, the year and
            ' TextBox1's text as 更新标志, while the staging row records the outcome, e.g. year Y
            ' gives Y更新成功 or Y失败.
            dr3 = GlobalProperties.DataTables("机构库").Find("申请单位='" & Replace(dr2.Item("申请单位") & "", "'", "''") & "'and 单位='" & Replace(dr2.Item("单位") & "", "'", "''") & "'and 许可证号='" & Replace(dr2.Item("许可证号") & "", "'", "''") & "'")
            If dr3 IsNot Nothing Then
                dr3.Item("存款余额") = dr2.Item("存款余额")
                dr3.Item("贷款余额") = dr2.Item("贷款余额")
                dr3.Item("不良贷款") = dr2.Item("不良贷款")
                dr3.Item("不良率") = dr2.Item("不良率")
                dr3.Item("累放贷款") = dr2.Item("累放贷款")
                dr3.Item("当年下甩") = dr2.Item("当年下甩")
                dr3.Item("下甩率") = dr2.Item("下甩率")
                dr3.Item("数据属期") = v2
                dr3.Item("更新标志") = v1
                dr2.Item("更新标志") = v2 + "更新成功"
            Else
                dr2.Item("更新标志") = v2 + "失败"
                MessageBox.Show(dr2.Item("申请单位") & dr2.Item("单位") & "许可证号:" & dr2.Item("许可证号") & ",没有找到对应机构,更新失败!", "更新失败")
            End If

        Next
        ' 机构库 is not saved here; AfterClose_56ad3ac0 saves it when that form closes.
        MessageBox.Show("本次更新完成,请查看更新详情!", "提示")
        GlobalProperties.Forms("更新确认").Close()
    End Sub
    '数据录入窗体里面的编号Validating事件，用于检查是否有重复编号
    Public Sub Validating_53dc741d(ByVal e As Foxtable.ControlEventArgs)
        Dim sql As New SQLCommand
        Dim t As String
        ' Same rule as the 机构 check: quotes doubled, a count of 1 is allowed for the current row's
        ' own number only, and empty values are refused.
        sql.CommandText = "SELECT count(编号) FROM {数据} WHERE 编号='" & Replace(e.Sender.Value & "", "'", "''") & "'"
        t = sql.ExecuteScalar()
        If t > 1 Or (t = 1 AndAlso (GlobalProperties.Tables("数据").Current Is Nothing OrElse e.Sender.Value <> GlobalProperties.Tables("数据").Current("编号"))) Or e.Sender.Value Is Nothing Then
            MessageBox.Show("编号不能重复或为空!", "提示")
            e.Sender.Value = Nothing
            e.Cancel = True
        End If
    End Sub
    '家庭成员窗体中的textbox19 Enter事件
    Public Sub Enter_5455a2f9(ByVal e As Foxtable.ControlEventArgs)
        Dim s19 As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("家庭成员").Controls("textBox19")
        ' The list is rebuilt from 设置's 政治面貌 column each time the box gains focus, so changes to
        ' 设置 appear without reopening the form.
        s19.ComboList = GlobalProperties.DataTables("设置").GetComboListString("政治面貌", "", "")
    End Sub
    '简历窗体载入事件
    Public Sub AfterLoad_566ec8cb(ByVal e As Foxtable.FormEventArgs)
        Dim dr As Foxtable.Row = GlobalProperties.Tables("数据").Current
        Dim txtBox As Foxtable.WinForm.TextBox
        ' Each of the six 简历 fields holds four "|"-separated parts so the split yields the 24
        ' pieces read below, e.g. six values like "a|b|c|d" give 24. Missing pieces show empty.
        Dim [resume] As String = dr.Item("简历1") & "|" & dr.Item("简历2") & "|" & dr.Item("简历3") & "|" & dr.Item("简历4") & "|" & dr.Item("简历5") & "|" & dr.Item("简历6")
        Dim sa() As String = [resume].Split("|"c)
        ' The array is fixed at 24 elements, so extra pieces are cut off; a field with five parts
        ' instead of four shifts every later piece one box along.
        ReDim Preserve sa(23)
        Dim i As Integer
        For i = 0 To 23
            ' Piece i goes to TextBox(i+1), e.g. sa(4), the first piece of 简历2, lands in TextBox5.
            txtBox = e.Form.Controls("TextBox" & (i + 1))
            txtBox.Value = sa(i)
        Next
    End Sub
    '机构查询窗体关闭时的保存事件
    Public Sub AfterClose_56ad3ac0(ByVal e As Foxtable.FormEventArgs)
        ' Saves 机构库 edits, including any made by the 更新确认 update handler.
        GlobalProperties.DataTables("机构库").Save()
    End Sub
    '机构查询窗体中 更新按钮的Click事件
    Public Sub Click_5820d657(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("更新确认").Open()
    End Sub
    '机构录入窗体中添加按钮的Click事件
    Public Sub Click_597f4b3c(ByVal e As Foxtable.ControlEventArgs)
        ' With no rows there is no current row to check, so the first row is added without the 编号
        ' test.
        If GlobalProperties.Tables("机构").Rows.Count = 0 Then
            GlobalProperties.Tables("机构").AddNew()
            Return
        End If
        Dim dr As Foxtable.Row = GlobalProperties.Tables("机构").Current
        ' A new row is refused while the current row still lacks a 编号, so blank rows do not pile
        ' up.
        If dr.Item("编号") = Nothing Then
            MessageBox.Show("编号不能为空!", "提示")
            e.Form.Controls("textbox1").[Select]()
        Else
            GlobalProperties.Tables("机构").AddNew()
            e.Form.Controls("textbox1").[Select]()
        End If
    End Sub
    '机构统计窗体中的ComboBox1 Enter事件
    Public Sub Enter_59a90e3e(ByVal e As Foxtable.ControlEventArgs)
        Dim s1 As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("机构统计").Controls("ComboBox1")
        ' The 申请单位 list is rebuilt from 机构库 on each entry, so newly added units appear.
        s1.ComboList = GlobalProperties.DataTables("机构库").GetComboListString("申请单位", "", "")
    End Sub
End Module
