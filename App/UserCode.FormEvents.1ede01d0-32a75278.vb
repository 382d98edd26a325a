' Event handlers for several forms, all working on shared Foxtable tables reached through
' GlobalProperties: 机构 for applications, 数据 for personnel records and 机构库 as the institution
' library. Navigation and search handlers move a table's Position, edit handlers write form values
' into the current row, and report handlers load a filtered 数据, fill an Excel template, open the
' result and then reload all rows. Export and import share the scratch file Template\mdb.mdb under
' ProjectPath, which is deleted before it is written so a leftover copy never feeds the next run.
' Option Compare Text makes every string comparison in this module case-insensitive.
Option Compare Text

Imports Foxtable

Partial Public Module UserCode
    ''' <summary>
    ''' Counts the database rows whose 编号 equals the typed value. Typing A01 while another row
    ''' already holds A01 gives a count of 1 that differs from the current row's number, so the
    ''' value is rejected. Re-typing the current row's own number also gives 1, but it passes.
    ''' </summary>
    Sub Validating_1ede01d0(ByVal e as Foxtable.ControlEventArgs)

        Dim cmd As New SQLCommand
        ' Appending "" turns Nothing into an empty string before Replace. Doubling each apostrophe
        ' keeps the value inside the SQL literal, so O'K becomes 'O''K'.
        cmd.CommandText = "SELECT count(编号) FROM {机构} WHERE 编号='" & Replace(e.Sender.Value & "", "'", "''") & "'"
        ' The count is held as a String, and the comparisons below convert it back to a number.
        Dim s As String = cmd.ExecuteScalar

        ' A number held by two rows, or by one row other than the current one, is rejected. A value
        ' of Nothing is rejected as blank.
        If s > 1 Or (s = 1 AndAlso (GlobalProperties.Tables("机构").Current Is Nothing OrElse e.Sender.Value <> GlobalProperties.Tables("机构").Current("编号"))) Or e.Sender.Value Is Nothing Then

            MessageBox.Show("编号不能重复或为空!", "提示")
            ' The value is cleared and the validation is cancelled, so the control keeps focus
            ' until a valid number is entered.
            e.Sender.Value = Nothing
            e.Cancel = True

        End If

    End Sub

    Sub Click_1f699d11(ByVal e as Foxtable.ControlEventArgs)
        GlobalProperties.Tables("数据").Position = GlobalProperties.Tables("数据").Position + 1
    End Sub

    ''' <summary>
    ''' This previous-row button for 机构 will not leave a row whose 编号 is empty. In either branch it
    ''' returns focus to textbox1, so the number field is ready for editing.
    ''' </summary>
    Sub Click_1fd37740(ByVal e as Foxtable.ControlEventArgs)

        Dim r As Row = GlobalProperties.Tables("机构").Current
        If r("编号") = Nothing Then
            MessageBox.Show("编号不能为空!", "提示")
            e.Form.Controls("textbox1").Select()
        Else
            GlobalProperties.Tables("机构").Position = GlobalProperties.Tables("机构").Position - 1
            e.Form.Controls("textbox1").Select()
        End If

    End Sub

    Sub AfterLoad_1ffeacc0(ByVal e as Foxtable.FormEventArgs)
        ' Clearing the filter makes every 机构 row visible when the form opens. The global
        ' daorushibie receives the same value that AfterLoad_2ad3174c sets.
        GlobalProperties.Tables("机构").Filter = ""
        GlobalProperties.Vars("daorushibie") = "sjlr"
    End Sub

    Sub Click_202b74f9(ByVal e as Foxtable.ControlEventArgs)

        Dim r As Row = GlobalProperties.Tables("机构").Current

        ' Builds a check value in two steps: each of 编号, 申请事项 and 申请单位 goes through MD5Encrypt,
        ' then the three results are joined and passed through it once more.
        Dim code As String = EncryptFunction.MD5Encrypt(EncryptFunction.MD5Encrypt(r("编号")) & EncryptFunction.MD5Encrypt(r("申请事项")) & EncryptFunction.MD5Encrypt(r("申请单位")))

        r("导入校对") = code

        ' The save comes before the export, so the stored row already holds the new 导入校对 value.
        GlobalProperties.DataTables("机构").Save()

        ' The scratch file lives in the Template folder, so a missing folder stops the export
        ' before any dialog opens.
        If GlobalProperties.FileSys.DirectoryExists(GlobalProperties.ProjectPath & "Template") = False Then
            MessageBox.Show("系统文件被删除或篡改,无法导出数据!", "警告")
            Exit Sub
        End If

        If GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath & "Template\mdb.mdb") Then
            GlobalProperties.FileSys.DeleteFile(GlobalProperties.ProjectPath & "Template\mdb.mdb", Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
        End If

        Dim str As String

        ' The number is captured once. It is used both for the export filter and for the closing
        ' message.
        str = GlobalProperties.Tables("机构").Current("编号")

        Dim dlg As New SaveFileDialog

        dlg.Filter = "导出数据|*.pyh"

        If (dlg.ShowDialog() = DialogResult.OK) Then

            Dim exp As New Exporter
            exp.SourceTableName = "机构"
            exp.FilePath = GlobalProperties.ProjectPath & "Template\mdb.mdb"
            ' Only rows with this 编号 are exported. The Validating handler rejects duplicate
            ' numbers, so this is normally a single row.
            exp.Filter = "[编号]= '" & Replace(str & "", "'", "''") & "'"
            exp.Export()

            ' The plain scratch database is encrypted with a fixed key into the chosen .pyh file.
            ' The import handler uses DecryptFile with the same key.
            EncryptFunction.EncryptFile(GlobalProperties.ProjectPath & "Template\mdb.mdb", dlg.FileName, "foxggad")

            ' The unencrypted scratch copy is removed once the encrypted file exists.
            If GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath & "Template\mdb.mdb") Then
                GlobalProperties.FileSys.DeleteFile(GlobalProperties.ProjectPath & "Template\mdb.mdb", Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
            End If

            MessageBox.Show("编号为:" & str & "的数据已导出到" & dlg.FileName)

        End If

    End Sub

    Sub Enter_20846514(ByVal e as Foxtable.ControlEventArgs)
        ' The combo list is rebuilt from the 政治面貌 column of 设置 each time the control is entered,
        ' so changes in 设置 appear without reopening the form.
        Dim cb As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("家庭成员").Controls("textBox4")
        cb.ComboList = GlobalProperties.DataTables("设置").GetComboListString("政治面貌", "", "")
    End Sub

    Sub Click_214c2b16(ByVal e as Foxtable.ControlEventArgs)

        Dim result As DialogResult = MessageBox.Show("删除记录后将无法恢复,确定删除吗?", "删除确认", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        If result = System.Windows.Forms.DialogResult.Yes Then
            ' The deletion is saved at once, so it persists. Answering No leaves the row
            ' untouched.
            GlobalProperties.Tables("数据").Current.Delete()
            GlobalProperties.DataTables("数据").Save()
        End If
    End Sub


    Sub Click_229f9c84(ByVal e as Foxtable.ControlEventArgs)

        Dim r As Row = GlobalProperties.Tables("机构").Current
        ' The search is refused while the current 机构 row has no 编号.
        If r("编号") = Nothing Then
            MessageBox.Show("编号不能为空!", "提示")
        Else

            Dim tb As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox8")
            If tb.Value = Nothing Then
                MessageBox.Show("请输入查询条件!")
                Exit Sub
            End If

            Dim Pos As Integer
            With GlobalProperties.CurrentTable

                ' The search starts one row after RowSel, so repeated clicks step to the next
                ' match below the selected row. When no further row matches, the message is shown
                ' instead.
                Pos = .Find(tb.Value, .RowSel + 1, "编号", False, False, True)

                If Pos > -1 Then
                    .Position = Pos
                Else
                    MessageBox.Show("无此记录!")
                End If

            End With
        End If


    End Sub

    Sub Click_23f8b7ec(ByVal e as Foxtable.ControlEventArgs)

        Dim r As Row = GlobalProperties.Tables("机构").Current
        If r("编号") = Nothing Then
            MessageBox.Show("编号不能为空!", "提示")
        Else
            Dim tb As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox8")
            If tb.Value = Nothing Then
                MessageBox.Show("请输入查询条件!")
                Exit Sub
            End If

            Dim Pos As Integer
            With GlobalProperties.CurrentTable

                ' Works like the 编号 search, but matches on 申请单位 and also starts below the selected
                ' row.
                Pos = .Find(tb.Value, .RowSel + 1, "申请单位", False, False, True)

                If Pos > -1 Then
                    .Position = Pos
                Else
                    MessageBox.Show("无此记录!")
                End If

            End With
        End If
    End Sub

    Sub Click_2444b270(ByVal e as Foxtable.ControlEventArgs)

        ' Clear(True) empties 机构更新 first, so the Filler's three copied columns are not added on
        ' top of an earlier run.
        GlobalProperties.DataTables("机构更新").DataRows.Clear(True)

        Dim fill As New Filler
        fill.SourceTable = GlobalProperties.DataTables("机构库")
        fill.SourceCols = "申请单位,单位,许可证号"
        fill.DataTable = GlobalProperties.DataTables("机构更新")
        fill.DataCols = "申请单位,单位,许可证号"
        fill.Fill()

        ' The form is closed only after 机构更新 has been refilled, so the form opened next shows the
        ' fresh copy.
        GlobalProperties.Forms("更新方式").Close()
        GlobalProperties.Forms("机构更新").Open(Integer.MaxValue, Integer.MaxValue)

    End Sub

    Sub Click_25690699(ByVal e as Foxtable.ControlEventArgs)
        GlobalProperties.Tables("数据").Position = GlobalProperties.Tables("数据").Position - 1
    End Sub

    ''' <summary>
    ''' Six groups of four text boxes, TextBox1 to TextBox24, are each joined with "|" into 简历1 to
    ''' 简历6. For example, boxes holding a, b, empty and d give "a|b||d", because empty boxes keep
    ''' their slot.
    ''' </summary>
    Sub Click_2802053f(ByVal e as Foxtable.ControlEventArgs)

        Dim r As Row = GlobalProperties.Tables("数据").Current

        r("简历1") = Nothing
        For i As Integer = 0 To 3
            Dim t As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox" & (i + 1))
            If i = 0 Then
                r("简历1") = t.Value
            Else
                r("简历1") = r("简历1") & "|" & t.Value
            End If

        Next

        r("简历2") = Nothing
        For i As Integer = 4 To 7
            Dim t As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox" & (i + 1))
            If i = 4 Then
                r("简历2") = t.Value
            Else
                r("简历2") = r("简历2") & "|" & t.Value
            End If

        Next

        r("简历3") = Nothing
        For i As Integer = 8 To 11
            Dim t As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox" & (i + 1))
            If i = 8 Then
                r("简历3") = t.Value
            Else
                r("简历3") = r("简历3") & "|" & t.Value
            End If

        Next

        r("简历4") = Nothing
        For i As Integer = 12 To 15
            Dim t As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox" & (i + 1))
            If i = 12 Then
                r("简历4") = t.Value
            Else
                r("简历4") = r("简历4") & "|" & t.Value
            End If

        Next

        r("简历5") = Nothing
        For i As Integer = 16 To 19
            Dim t As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox" & (i + 1))
            If i = 16 Then
                r("简历5") = t.Value
            Else
                r("简历5") = r("简历5") & "|" & t.Value
            End If

        Next

        r("简历6") = Nothing
        For i As Integer = 20 To 23
            Dim t As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox" & (i + 1))
            If i = 20 Then
                r("简历6") = t.Value
            Else
                r("简历6") = r("简历6") & "|" & t.Value
            End If

        Next

        GlobalProperties.Forms("拟任人简历").Close()

    End Sub

    Sub Click_29355e54(ByVal e as Foxtable.ControlEventArgs)
        Dim tb As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox18")
        If tb.Value = Nothing Then
            MessageBox.Show("请输入查询条件!")
            Exit Sub
        End If

        Dim Pos As Integer
        With GlobalProperties.CurrentTable

            ' Searches whichever table is current by 拟任人姓名, starting below the selected row.
            Pos = .Find(tb.Value, .RowSel + 1, "拟任人姓名", False, False, True)

            If Pos > -1 Then
                .Position = Pos
            Else
                MessageBox.Show("无此记录!")
            End If

        End With
    End Sub

    Sub Click_29c30b33(ByVal e as Foxtable.ControlEventArgs)
        GlobalProperties.Forms("资质审核").Close()
    End Sub

    Sub Enter_29cba503(ByVal e as Foxtable.ControlEventArgs)
        ' Refreshes the ComboBox5 list on 核准制数据 from the same 政治面貌 source each time the control is
        ' entered.
        Dim cb As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("核准制数据").Controls("ComboBox5")
        cb.ComboList = GlobalProperties.DataTables("设置").GetComboListString("政治面貌", "", "")
    End Sub

    Sub Click_2a788945(ByVal e as Foxtable.ControlEventArgs)

        Dim t1, t2, t3 As Foxtable.WinForm.TextBox
        t1 = e.Form.Controls("TextBox1")
        t2 = e.Form.Controls("TextBox2")
        t3 = e.Form.Controls("TextBox3")

        Dim r As Row = GlobalProperties.Tables("数据").Current

        ' The three boxes map one-to-one onto 奖罚情况1 to 奖罚情况3 of the current 数据 row.
        r("奖罚情况1") = t1.Value
        r("奖罚情况2") = t2.Value
        r("奖罚情况3") = t3.Value

        GlobalProperties.Forms("奖罚情况").Close()

    End Sub

    Sub AfterLoad_2ad3174c(ByVal e as Foxtable.FormEventArgs)
        GlobalProperties.Tables("数据").Filter = ""

        ' Count - 1 selects the last row, so newly appended records are shown when the form opens.
        GlobalProperties.Tables("数据").Position = GlobalProperties.Tables("数据").Rows.Count - 1

        GlobalProperties.Vars("daorushibie") = "sjlr"
    End Sub

    Sub Click_2b9a8245(ByVal e as Foxtable.ControlEventArgs)

        Dim r As Row = GlobalProperties.Tables("机构").Current
        ' Only an application whose 申请事项 is exactly 机构设立 may open the condition sheet.
        If r("申请事项") = "机构设立" Then
            GlobalProperties.Forms("设立条件表").Open(Integer.MaxValue, Integer.MaxValue)
        Else
            MessageBox.Show("非机构设立申请,无须应用此项!", "提示")
        End If

    End Sub

    Sub Click_2c0ee289(ByVal e as Foxtable.ControlEventArgs)
        Dim tb As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox18")
        If tb.Value = Nothing Then
            MessageBox.Show("请输入查询条件!")
            Exit Sub
        End If

        Dim Pos As Integer
        ' Unlike the other searches, this one is tied to 高管库 rather than to the current table.
        With GlobalProperties.Tables("高管库")

            Pos = .Find(tb.Value, .RowSel + 1, "高管姓名", False, False, True)

            If Pos > -1 Then
                .Position = Pos
            Else
                MessageBox.Show("无此记录!")
            End If

        End With
    End Sub

    Sub Click_2e061dd8(ByVal e as Foxtable.ControlEventArgs)

        ' The staging table is emptied first, so only rows from the chosen file are checked.
        GlobalProperties.DataTables("机构库初录").DataRows.Clear(True)

        If GlobalProperties.FileSys.DirectoryExists(GlobalProperties.ProjectPath & "Template") = False Then
            MessageBox.Show("系统文件被篡改或丢失,无法导入数据!", "警告")
            Exit Sub
        End If

        '删除已经存在的
        If GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath & "Template\mdb.mdb") Then
            GlobalProperties.FileSys.DeleteFile(GlobalProperties.ProjectPath & "Template\mdb.mdb", Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
        End If

        Dim dlg As New OpenFileDialog

        dlg.Filter = "导入数据|*.jgk"

        If (dlg.ShowDialog() = DialogResult.OK) Then

            ' Decrypts the chosen .jgk file into the scratch database, using the same key the
            ' export uses.
            EncryptFunction.DecryptFile(dlg.FileName, GlobalProperties.ProjectPath & "Template\mdb.mdb", "foxggad")

            Dim m As New Merger

            m.SourcePath = GlobalProperties.ProjectPath & "Template\mdb.mdb"
            m.SourceTableName = "机构库"
            m.DataTableName = "机构库初录"
            ' Merger appends the file's 机构库 table into the staging table 机构库初录. The scratch file
            ' is then deleted.
            m.Merge()

            If GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath & "Template\mdb.mdb") Then
                GlobalProperties.FileSys.DeleteFile(GlobalProperties.ProjectPath & "Template\mdb.mdb", Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
            End If


            ' Each staged row is matched against 机构库 on 许可证号, 申请单位 and 单位. New rows are copied and
            ' saved; existing ones are reported and skipped.
            For Each src As Foxtable.DataRow In GlobalProperties.DataTables("机构库初录").DataRows

                Dim flt As String = "许可证号 ='" & Replace(src("许可证号") & "", "'", "''") & "' and 申请单位='" & Replace(src("申请单位") & "", "'", "''") & "' and 单位='" & Replace(src("单位") & "", "'", "''") & "'"

                Dim rf As Foxtable.DataRow = GlobalProperties.DataTables("机构库").Find(flt, "", 0)

                If rf Is Nothing Then

                    Dim f1 As New Filler
                    f1.SourceTable = GlobalProperties.DataTables("机构库初录")
                    f1.DataTable = GlobalProperties.DataTables("机构库")
                    f1.Filter = flt
                    ' The Filler copies every staged row that matches flt. Two identical staged
                    ' rows are therefore copied together on the first pass, and the later one is
                    ' then reported as existing.
                    f1.Fill()
                    GlobalProperties.DataTables("机构库").Save()

                Else
                    MessageBox.Show("机构库中许可证号:" & rf("许可证号") & "已存在,单位名称为:" & rf("申请单位") & rf("单位"), "提示")

                End If

            Next

        End If

        ' The staging table is also cleared when the dialog is cancelled.
        GlobalProperties.DataTables("机构库初录").DataRows.Clear(True)


    End Sub

    Sub Click_2eed0ee1(ByVal e as Foxtable.ControlEventArgs)
        Dim r As Row = GlobalProperties.Tables("机构").Current

        ' Passes only when 设立条件 equals six 是 characters joined together. Any other value,
        ' including an empty one, sets 审核 to n.
        If r("设立条件") = "是是是是是是" Then
            MessageBox.Show("恭喜,审核通过!", "审核")
            r("审核") = "y"
        Else
            MessageBox.Show("请注意,审核未能通过!", "审核")
            r("审核") = "n"
        End If
    End Sub

    Sub Click_2f9fab44(ByVal e as Foxtable.ControlEventArgs)

        If GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath & "Template\高管\业务台帐.xls") = False Then
            MessageBox.Show("模板文件不存在!", "提示")
            Exit Sub
        End If

        Dim r As Row = GlobalProperties.Tables("报表").Current

        Dim rf As Row = GlobalProperties.Tables("高管文件").Current

        ' The template check runs only when the current 报表 row's 注册 is "n". The file's
        ' CRCCheckFile result must then equal the 业务台帐 value stored in the current 高管文件 row.
        If r("注册") = "n" AndAlso EncryptFunction.CRCCheckFile(GlobalProperties.ProjectPath & "Template\高管\业务台帐.xls") <> rf("业务台帐") Then
            MessageBox.Show("模板文件被篡改,生成报表失败!", "报表输出")
            Exit Sub
        End If

        Dim t1 As String
        Dim t1cb As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox1")
        Dim t2 As String
        Dim t2cb As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox2")
        t1 = t1cb.Value
        t2 = t2cb.Value

        If t1 = Nothing Then
            MessageBox.Show("请输入统计年度!", "提示")
            Exit Sub
        End If

        If t2 = Nothing Then
            MessageBox.Show("请选择上报性质!", "提示")
            Exit Sub
        End If

        ' 核准制 filters by 台帐年度 and removes the 报告制台帐 sheet. 报告制 filters by 业务年度 and 上报性质 and
        ' removes the other sheet. Either way the saved workbook keeps one ledger sheet.
        If t2 = "核准制" Then

            GlobalProperties.DataTables("数据").LoadFilter = "[台帐年度] = '" & Replace(t1, "'", "''") & "'"
            GlobalProperties.DataTables("数据").Load(True)

            Dim bk As New Xls.Book(GlobalProperties.ProjectPath & "Template\高管\业务台帐.xls")

            Dim xlspath As String = GlobalProperties.ProjectPath & "Results\高管业务台帐.xls"

            ' Build runs while 数据 holds only the filtered rows, so the ledger covers just the
            ' chosen year.
            bk.Build()

            bk.Sheets.Remove("报告制台帐")

            ' Both branches write to the same Results path, so each run overwrites the previous
            ' ledger.
            bk.Save(xlspath)

            Dim p As New Foxtable.Process
            p.File = xlspath
            p.Start()


        End If

        If t2 = "报告制" Then
            GlobalProperties.DataTables("数据").LoadFilter = "[业务年度] = '" & Replace(t1, "'", "''") & "' and 上报性质='报告'"
            GlobalProperties.DataTables("数据").Load(True)

            Dim bk As New Xls.Book(GlobalProperties.ProjectPath & "Template\高管\业务台帐.xls")

            Dim xlspath As String = GlobalProperties.ProjectPath & "Results\高管业务台帐.xls"

            bk.Build()

            bk.Sheets.Remove("核准制台帐")

            bk.Save(xlspath)

            Dim p As New Foxtable.Process
            p.File = xlspath
            p.Start()


        End If

        ' Restores the unfiltered 数据 even when 上报性质 matched neither branch.
        GlobalProperties.DataTables("数据").LoadFilter = ""
        GlobalProperties.DataTables("数据").Load(True)
    End Sub

    Sub Click_32a75278(ByVal e as Foxtable.ControlEventArgs)

        Dim r As Row = GlobalProperties.Tables("数据").Current
        ' The current row's 考试日期 is placed in a # date literal. After the reload, the new current
        ' row supplies the values for the form.
        GlobalProperties.DataTables("数据").LoadFilter = "[考试日期] = #" & r("考试日期") & "#"
        GlobalProperties.DataTables("数据").Load(True)
        Dim dr As Row = GlobalProperties.Tables("数据").Current

        Dim bk As New Xls.Book(GlobalProperties.ProjectPath & "Template\高管\考试申请表.xls")

        Dim sht As Xls.Sheet = bk.Sheets("申请表")

        ' Cell (1,1) receives the unit's full name, and cell (3,1) receives a label followed by
        ' its short name.
        sht(1, 1).Value = dr("使用单位")
        sht(3, 1).Value = "申请单位(公章):" & dr("使用单位简称")


        bk.Build()

        bk.Save(GlobalProperties.ProjectPath & "Results\高管考试申请表.xls")

        Dim p As New Foxtable.Process
        p.File = GlobalProperties.ProjectPath & "Results\高管考试申请表.xls"
        p.Start()


        ' Afterwards 数据 is reloaded with all rows, and the last row is selected.
        GlobalProperties.DataTables("数据").LoadFilter = ""
        GlobalProperties.DataTables("数据").Load(True)

        GlobalProperties.Tables("数据").Position = GlobalProperties.Tables("数据").Rows.Count - 1

    End Sub

End Module
