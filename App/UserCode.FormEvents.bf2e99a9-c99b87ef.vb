Option Compare Text

Imports System
Imports System.Math
Imports Foxtable
Imports System.IO
Imports System.Runtime.InteropServices


Partial Public Module UserCode

    ''' <summary>
    ''' Export button for the current 机构 row, following the same flow as the 数据 export. Here the
    ''' check code hashes 编号, 申请事项 and 申请单位, and the output uses the .pyh extension.
    ''' </summary>
    Public Sub Click_bf2e99a9(ByVal e As Foxtable.ControlEventArgs)    '按钮[导出数据]的Click事件代码写在本过程内
        Dim bianhao As String
        Dim sfd As SaveFileDialog
        Dim mr As Row = Tables("机构").Current

        ' Applied to these String results, + concatenates the three hashes before the outer MD5 is
        ' taken.
        Dim checkCode As String = EncryptFunction.MD5Encrypt(EncryptFunction.MD5Encrypt(mr("编号")) + EncryptFunction.MD5Encrypt(mr("申请事项")) + EncryptFunction.MD5Encrypt(mr("申请单位")))
        mr("导入校对") = checkCode
        DataTables("机构").Save()
        '检查文件是否存在
        If Not GlobalProperties.FileSys.DirectoryExists(GlobalProperties.ProjectPath & "Template") Then
            MessageBox.Show("系统文件被删除或篡改,无法导出数据!", "警告")
            Exit Sub
        Else
            If GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath & "Template\mdb.mdb") Then
                GlobalProperties.FileSys.DeleteFile(GlobalProperties.ProjectPath & "Template\mdb.mdb", FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
            End If
        End If
        ' The number is captured after the save, while the current row is still the one just
        ' stamped. It becomes the export filter below.
        bianhao = Tables("机构").Current.Item("编号")
        sfd = New SaveFileDialog
        sfd.Filter = "导出数据|*.pyh"
        If sfd.ShowDialog() = DialogResult.OK Then
            Dim tExp As New Exporter
            tExp.SourceTableName = "机构"
            tExp.FilePath = GlobalProperties.ProjectPath & "Template\mdb.mdb"
            '过滤指定条件的行
            tExp.Filter = "[编号]= '" & bianhao & "'"
            tExp.Export()
            ' The plain temporary database is encrypted into the user's chosen file, and then the
            ' temporary file is deleted.
            EncryptFunction.EncryptFile(GlobalProperties.ProjectPath & "Template\mdb.mdb", sfd.FileName, "ENCRYPTION_KEY_PLACEHOLDER")
            If GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath & "Template\mdb.mdb") Then
                GlobalProperties.FileSys.DeleteFile(GlobalProperties.ProjectPath & "Template\mdb.mdb", FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
            End If
            MessageBox.Show("编号为:" & bianhao & "的数据已导出到" & sfd.FileName)
        End If
    End Sub

    ''' <summary>
    ''' Steps the 机构 table back one row.
    ''' </summary>
    Public Sub Click_bf5d7718(ByVal e As Foxtable.ControlEventArgs)    '按钮[上一条]的Click事件代码写在本过程内
        Tables("机构").Position = Tables("机构").Position - 1
    End Sub


    ''' <summary>
    ''' New button. It adds a 数据 row only when the table is empty or the current row already has a
    ''' 编号, so rows without a number do not pile up. Either way focus moves to textbox1 so the
    ''' number can be typed.
    ''' </summary>
    Public Sub Click_c0085abc(ByVal e As Foxtable.ControlEventArgs)    '按钮[新增]的Click事件代码写在本过程内
        If Tables("数据").Rows.Count = 0 Then
            Tables("数据").AddNew()
            e.Form.Controls("textbox1").Select()
        Else
            Dim mr = Tables("数据").Current
            If mr("编号") = Nothing Then
                MessageBox.Show("编号不能为空!", "提示")
                e.Form.Controls("textbox1").Select()
            Else
                Tables("数据").AddNew()
                e.Form.Controls("textbox1").Select()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills the 高管初审 template with the applicant's age and saves it under Results. It then locks
    ''' every sheet through Excel and opens the result.
    ''' </summary>
    Public Sub Click_c320638b(ByVal e As Foxtable.ControlEventArgs)    '按钮[导出]的Click事件代码写在本过程内
        Dim book As New XLS.Book(GlobalProperties.ProjectPath + "Template\高管\高管初审.xls")
        Dim path As String = GlobalProperties.ProjectPath & "Results\高管初审材料.xls"
        Dim sheet As XLS.Sheet = book.Sheets("10")
        With Tables("数据").Current
            ' The birth year comes from the first four characters of the 出生年月 text. Age is
            ' applyYear minus birthYear, using years only, so someone born in December who applies
            ' the next January gets 1.
            Dim birthYear As Int16 = .Item("出生年月").SubString(0, 4)
            Dim applyYear As Int16 = .Item("申请日期").Year
            Dim age As Int16 = applyYear - birthYear
            sheet(5, 4).Value = age
        End With

        ' Build applies the written cells to the template before Save writes the new file to path.
        book.Build()
        book.Save(path)
        ' The saved file is reopened through Excel interop to protect each sheet. Each sheet gets
        ' its own random 12-character password that is never stored, so no kept password exists to
        ' remove the protection later.
        Dim app As Microsoft.Office.Interop.Excel.Application = New Microsoft.Office.Interop.Excel.Application
        Dim xlBook As Microsoft.Office.Interop.Excel.Workbook
        xlBook = app.Workbooks.Open(path)

        Dim xSheet As Microsoft.Office.Interop.Excel.Worksheet
        Dim pwd As String
        For Each xSheet In xlBook.Worksheets
            pwd = Rand.NextString(12)
            xSheet.Protect(pwd)
        Next

        xlBook.Save()
        app.Quit()
        ' Starting a Process on the file path opens the workbook in its associated program.
        Dim p As New Process
        p.File = path
        p.Start()
    End Sub

    ''' <summary>
    ''' Exports the whole 高管库 table, with no row filter, to an encrypted .ggk file. It uses the same
    ''' temporary mdb.mdb steps as the other exports.
    ''' </summary>
    Public Sub Click_c40bf6ef(ByVal e As Foxtable.ControlEventArgs)    '按钮[数据导出]的Click事件代码写在本过程内
        DataTables("高管库").Save()
        '检查文件是否存在
        If Not GlobalProperties.FileSys.DirectoryExists(GlobalProperties.ProjectPath & "Template") Then
            MessageBox.Show("系统文件被删除或篡改,无法导出数据!", "警告")
            Exit Sub
        Else
            If GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath & "Template\mdb.mdb") Then
                GlobalProperties.FileSys.DeleteFile(GlobalProperties.ProjectPath & "Template\mdb.mdb", FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
            End If
        End If
        Dim sfd As New SaveFileDialog
        sfd.Filter = "导出数据|*.ggk"
        If sfd.ShowDialog() = DialogResult.OK Then
            Dim tExp As New Exporter
            tExp.SourceTableName = "高管库"
            tExp.FilePath = GlobalProperties.ProjectPath & "Template\mdb.mdb"
            tExp.Export()
            EncryptFunction.EncryptFile(GlobalProperties.ProjectPath & "Template\mdb.mdb", sfd.FileName, "ENCRYPTION_KEY_PLACEHOLDER")
            If GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath & "Template\mdb.mdb") Then
                GlobalProperties.FileSys.DeleteFile(GlobalProperties.ProjectPath & "Template\mdb.mdb", FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
            End If
            MessageBox.Show("机构更新数据已导出到:" & sfd.FileName)
        End If
    End Sub

    ''' <summary>
    ''' Duplicate-or-empty check on 编号 for the 机构 table. It works the same way as the 数据 validator:
    ''' a count of 1 is accepted only for the current row's own unchanged number.
    ''' </summary>
    Public Sub Validating_c41a64ce(ByVal e As Foxtable.ControlEventArgs)     '表格控件[编号]的Validating事件代码写在这里。
        Dim cmd As New SQLCommand
        cmd.CommandText = "SELECT count(编号) FROM {机构} WHERE 编号='" & Replace(e.Sender.Value & "", "'", "''") & "'"
        Dim v As String = cmd.ExecuteScalar()
        If v > 1 Or (v = 1 AndAlso (Tables("机构").Current Is Nothing OrElse e.Sender.Value <> Tables("机构").Current("编号"))) Or e.Sender.Value Is Nothing Then
            MessageBox.Show("编号不能重复或为空!", "提示")
            e.Sender.Value = Nothing
            e.Cancel = True
        End If

    End Sub

    ''' <summary>
    ''' Generate button. It builds the same age workbook as the export button, but adds two steps
    ''' when the current 报表 row's 注册 is "n": the template is checked against the CRC stored in 高管文件,
    ''' and the output sheets are protected. Other 注册 values skip both steps.
    ''' </summary>
    Public Sub Click_c459e0fd(ByVal e As Foxtable.ControlEventArgs)    '按钮[生成]的Click事件代码写在本过程内
        If Not GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath & "Template\高管\高管初审.xls") Then
            MessageBox.Show("模板文件不存在!", "提示")
        Else
            Dim rp = Tables("报表").Current
            Dim rr = Tables("高管文件").Current
            If (rp("注册") = "n") Then
                ' A CRC that differs from the value in the 高管初审 column of the current 高管文件 row
                ' stops generation before any output is written.
                If EncryptFunction.CRCCheckFile(GlobalProperties.ProjectPath & "Template\高管\高管初审.xls") <> rr("高管初审") Then
                    MessageBox.Show("模板文件被篡改,生成报表失败!", "报表输出")
                    Exit Sub
                End If
            End If
            Dim book As New XLS.Book(GlobalProperties.ProjectPath & "Template\高管\高管初审.xls")
            Dim path As String = GlobalProperties.ProjectPath & "Results\高管初审材料.xls"
            Dim sheet As XLS.Sheet = book.Sheets("10")
            With Tables("数据").Current
                Dim birthYear As Int16 = .Item("出生年月").SubString(0, 4)
                Dim applyYear As Int16 = .Item("申请日期").Year
                Dim age As Int16 = applyYear - birthYear
                sheet(5, 4).Value = age
            End With

            book.Build()
            book.Save(path)
            If rp("注册") = "n" Then
                Dim app As Microsoft.Office.Interop.Excel.Application = New Microsoft.Office.Interop.Excel.Application
                Dim xlBook As Microsoft.Office.Interop.Excel.Workbook
                xlBook = app.Workbooks.Open(path)
                Dim xSheet As Microsoft.Office.Interop.Excel.Worksheet
                Dim pwd As String
                For Each xSheet In xlBook.Worksheets
                    pwd = Rand.NextString(12)
                    xSheet.Protect(pwd)
                Next
                xlBook.Save()
                app.Quit()
            End If
            Dim p As New Process
            p.File = path
            p.Start()
        End If
    End Sub

    ''' <summary>
    ''' Runs when the 报告 form opens. It shows only 数据 rows whose 上报性质 is 报告, records 报告 in the
    ''' shared 报表 row, puts the cursor in textbox1, and sets daorushibie to sjlr.
    ''' </summary>
    Public Sub AfterLoad_c4bc5523(ByVal e As Foxtable.FormEventArgs)     '表格[数据]的AfterLoad事件代码在这里，窗体每次加载时都会运行此处的代码。
        GlobalProperties.Tables("数据").Filter = ""
        GlobalProperties.Tables("数据").Filter = "[上报性质] ='报告'"
        Dim r = GlobalProperties.Tables("报表").Current
        r("高管审批") = "报告"
        e.Form.Controls("textbox1").Select()
        GlobalProperties.Vars.Var("daorushibie") = "sjlr"
    End Sub

    ''' <summary>
    ''' Deletes 数据 rows left without a 编号, such as rows added by 新增 but never filled in. It then
    ''' removes the filter so other forms see every row.
    ''' </summary>
    Public Sub AfterClose_c4bc5523(ByVal e As Foxtable.FormEventArgs)     '表格[数据]的AfterClose事件代码在这里，窗体每次关闭后都会运行此处的代码。
        DataTables("数据").DeleteFor("编号 is null")
        GlobalProperties.Tables("数据").Filter = ""
    End Sub


    Public Sub Click_c5cecb0a(ByVal e As Foxtable.ControlEventArgs)    '按钮[查找]的Click事件代码写在本过程内
        Dim tb As WinForm.TextBox = e.Form.Controls("TextBox5")
        If tb.Value = Nothing Then
            MessageBox.Show("请输入查询条件!")
            Exit Sub
        End If
        With CurrentTable
            ' The search matches TextBox5's text in the 拟任职单位 column of the focused table,
            ' starting after the selected row. The last three arguments are passed as False,
            ' False, True.
            Dim sel As Integer = .Find(tb.Value, .RowSel + 1, "拟任职单位", False, False, True)
            If sel > -1 Then
                .Position = sel
            Else
                MessageBox.Show("无此记录!")
            End If
        End With
    End Sub

    ''' <summary>
    ''' Same 15-character fill of the 任职状态意见表 combo boxes, with one difference: a null value exits
    ''' immediately.
    ''' </summary>
    Public Sub Click_c5d5af62(ByVal e As Foxtable.ControlEventArgs)    '按钮[填写]的Click事件代码写在本过程内
        Dim sr As Row = GlobalProperties.Tables("数据").Current
        Dim stl As String = sr("任职状态意见表")
        If sr.IsNull("任职状态意见表") Then
            Exit Sub
        Else
            Dim CB1 As WinForm.ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox1")
            Dim CB2 As WinForm.ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox2")
            Dim CB3 As WinForm.ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox3")
            Dim CB4 As WinForm.ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox4")
            Dim CB5 As WinForm.ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox5")
            Dim CB6 As WinForm.ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox6")
            Dim CB7 As WinForm.ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox7")
            Dim CB8 As WinForm.ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox8")
            Dim CB9 As WinForm.ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox9")
            Dim CB10 As WinForm.ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox10")
            Dim CB11 As WinForm.ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox11")
            Dim CB12 As WinForm.ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox12")
            Dim CB13 As WinForm.ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox13")
            Dim CB14 As WinForm.ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox14")
            Dim CB15 As WinForm.ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox15")
            CB1.Value = stl.Substring(0, 1)
            CB2.Value = stl.Substring(1, 1)
            CB3.Value = stl.Substring(2, 1)
            CB4.Value = stl.Substring(3, 1)
            CB5.Value = stl.Substring(4, 1)
            CB6.Value = stl.Substring(5, 1)
            CB7.Value = stl.Substring(6, 1)
            CB8.Value = stl.Substring(7, 1)
            CB9.Value = stl.Substring(8, 1)
            CB10.Value = stl.Substring(9, 1)
            CB11.Value = stl.Substring(10, 1)
            CB12.Value = stl.Substring(11, 1)
            CB13.Value = stl.Substring(12, 1)
            CB14.Value = stl.Substring(13, 1)
            CB15.Value = stl.Substring(14, 1)
        End If

    End Sub

    ''' <summary>
    ''' 机构库 is sorted by 申请单位 before the 查看更新标志 form that shows it opens.
    ''' </summary>
    Public Sub Click_c6526b6a(ByVal e As Foxtable.ControlEventArgs)    '按钮[更新标志]的Click事件代码写在本过程内
        GlobalProperties.Tables("机构库").Sort = "申请单位"
        GlobalProperties.Forms("查看更新标志").Open()
    End Sub

    Public Sub Click_c793e24f(ByVal e As Foxtable.ControlEventArgs)    '按钮[数据]的Click事件代码写在本过程内
        GlobalProperties.Forms("查看准备数据").Open()
    End Sub

    ''' <summary>
    ''' Runs when the 机构终止 form opens. It limits 机构 to rows whose 申请事项 is 机构终止, stores that mode in
    ''' 报表's 机构审批 column, focuses textbox1, and sets daorushibie to sjlr.
    ''' </summary>
    Public Sub AfterLoad_c7a5635b(ByVal e As Foxtable.FormEventArgs)     '表格[机构]的AfterLoad事件代码在这里，窗体每次加载时都会运行此处的代码。
        GlobalProperties.Tables("机构").Filter = ""
        GlobalProperties.Tables("机构").Filter = "[申请事项] ='机构终止'"
        Dim r = GlobalProperties.Tables("报表").Current
        r("机构审批") = "机构终止"
        e.Form.Controls("textbox1").Select()
        GlobalProperties.Vars.Var("daorushibie") = "sjlr"

    End Sub

    ''' <summary>
    ''' Removes 机构 rows that never received a 编号, then clears the filter.
    ''' </summary>
    Public Sub AfterClose_c7a5635b(ByVal e As Foxtable.FormEventArgs)     '表格[机构]的AfterClose事件代码在这里，窗体每次关闭后都会运行此处的代码。
        DataTables("机构").DeleteFor("编号 is null")
        GlobalProperties.Tables("机构").Filter = ""
    End Sub

    ''' <summary>
    ''' Update button. It finds the 机构库 entry for the current 数据 row's applicant and 拟任职单位, and
    ''' after confirmation it updates or adds the matching 高管库 record.
    ''' </summary>
    Public Sub Click_c957f8dd(ByVal e As Foxtable.ControlEventArgs)    '按钮[开始更新]的Click事件代码写在本过程内
        Dim rs = Tables("数据").Current
        Dim tm As DataRow
        tm = DataTables("机构库").Find("申请单位 = '" & Replace(rs("申请单位") & "", "'", "''") & "'and 单位 = '" & Replace(rs("拟任职单位") & "", "'", "''") & "'")
        If tm IsNot Nothing Then
            If MessageBox.Show(tm("单位") & "上次更新时间是:" & tm("批复日期") & ",现任高管是:" & tm("拟任人姓名") & ",更新吗?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                ' Only a Yes here records the new person and date as the institution's head. A No
                ' still goes on to the 高管库 update below.
                If MessageBox.Show("该高管是否为该单位负责人?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    tm("拟任人姓名") = rs("拟任人姓名")
                    tm("批复日期") = rs("申请日期")
                End If
                Dim gm As DataRow
                ' The 高管库 record is keyed on three columns: applicant unit, unit and post.
                gm = DataTables("高管库").Find("申请单位 = '" & Replace(rs("申请单位") & "", "'", "''") & "'and 单位 = '" & Replace(rs("拟任职单位") & "", "'", "''") & "'and 拟任职务 = '" & Replace(rs("拟任职务") & "", "'", "''") & "'")
                If gm IsNot Nothing Then
                    gm("高管姓名") = rs("拟任人姓名")
                    gm("性别") = rs("性别")
                    gm("出生年月") = rs("出生年月")
                    gm("民族") = rs("民族")
                    gm("学历") = rs("学历")
                    gm("批复日期") = rs("批复日期")
                    gm("手机号码") = rs("手机号码")
                    ' The outgoing holder's details come from the 现任 columns. 批复日期 serves both as
                    ' the new approval date and as the predecessor's leaving time.
                    gm("前任姓名") = rs("现任姓名")
                    gm("前任离任时间") = rs("批复日期")
                    gm("前任现职部门") = rs("现任拟任职部门")
                    gm("前任现职务") = rs("现任拟任职务")
                    MessageBox.Show("数据更新完成!", "提示")
                Else
                    ' Filler copies by position, the nth source column into the nth target column.
                    ' For example, 拟任职单位 goes to 单位, 拟任人姓名 to 高管姓名, and the second 批复日期 to 前任离任时间.
                    ' The filter restricts the copy to the current 编号.
                    Dim f As New Filler
                    f.SourceTable = GlobalProperties.DataTables("数据")
                    f.SourceCols = "申请单位,拟任职单位,拟任人姓名,性别,出生年月,民族,学历,拟任职务,批复日期,手机号码,现任姓名,批复日期,现任拟任职部门,现任拟任职务"
                    f.DataTable = GlobalProperties.DataTables("高管库")
                    f.DataCols = "申请单位,单位,高管姓名,性别,出生年月,民族,学历,拟任职务,批复日期,手机号码,前任姓名,前任离任时间,前任现职部门,前任现职务"
                    f.Filter = "[编号]='" & rs("编号") & "'"
                    f.Fill()
                    MessageBox.Show("高管增加成功!", "提示")
                End If
            End If
        Else

            MessageBox.Show("无此机构,如果是新设机构请先在机构设立中操作!!!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Hand)
        End If
    End Sub

    ''' <summary>
    ''' Adds a 数据 row with no check on the current row's number, then puts the cursor in textbox1.
    ''' </summary>
    Public Sub Click_c99b87ef(ByVal e As Foxtable.ControlEventArgs)    '按钮[新增]的Click事件代码写在本过程内
        Tables("数据").AddNew()
        e.Form.Controls("textbox1").Select()

    End Sub

End Module
