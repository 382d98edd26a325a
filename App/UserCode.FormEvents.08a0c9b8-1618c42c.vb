' Handles button clicks, form loads, one validation and one form close for forms built on Foxtable
' tables. Most click handlers act on the current row of a named table. They check its approval
' conditions, search forward for a typed value, add or delete rows, or open other forms. Two
' exports fill a spreadsheet template and open the saved file; one of them also compares the
' template's CRC with a stored value and protects each sheet. Option Compare Text makes every
' string comparison here case-insensitive, including the y/n and condition-pattern checks.
Option Compare Text
Imports System
Imports System.Data
Imports System.Math
Imports System.Windows.Forms
Imports Foxtable
Imports Foxtable.Events
Imports C1.C1Excel
Partial Public Module UserCode


    ''' <summary>
    ''' Sets 审核 on the current 机构 row to y or n by comparing the stored answer string with a
    ''' required pattern as one whole string. A single differing character fails the check. A 申请事项
    ''' value other than the four named ones falls through every branch with no message and no
    ''' change.
    ''' </summary>
    Public Sub Click_08a0c9b8(ByVal e As Foxtable.ControlEventArgs)
        Dim r As Row = Tables("机构").Current
        If r("申请事项") = "机构更名" Or r("申请事项") = "机构终止" Then
            MessageBox.Show("机构更名或机构终止业务无须条件审核!", "提示")
            Return
        End If
        If r("申请事项") = "机构设立" Then
            If r("设立条件") = "是是是是是是" Then
                MessageBox.Show("恭喜,审核通过!", "审核")
                r("审核") = "y"
            Else
                MessageBox.Show("请注意,审核未能通过!", "审核")
                r("审核") = "n"
            End If
        End If
        If r("申请事项") = "机构更址" Then
            ' The required pattern holds thirteen answers and expects 否 in the sixth position, so
            ' a 是 there also fails the check.
            If r("安保条件") = "是是是是是否是是是是是是是" Then
                MessageBox.Show("恭喜,审核通过!", "审核")
                r("审核") = "y"
            Else
                MessageBox.Show("请注意,审核未能通过!", "审核")
                r("审核") = "n"
            End If
        End If

       
    End Sub

    Public Sub Click_08fc62a3(ByVal e As Foxtable.ControlEventArgs)
        Dim tb As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox18")
        If tb.Value = Nothing Then
            MessageBox.Show("请输入查询条件!")
            Return
        End If
        Dim t As Table = CurrentTable
        ' The search starts at the row after the selected one, so clicking again moves on to the
        ' next match instead of finding the same row. It searches CurrentTable, not a named table.
        Dim i As Integer = t.Find(CStr(tb.Value), t.RowSel + 1, "编号", False, False, True)
        If i > -1 Then
            t.Position = i
        Else
            MessageBox.Show("无此记录!")
        End If
    End Sub

    Public Sub Click_0a9e92b4(ByVal e As Foxtable.ControlEventArgs)
        Dim tb As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox13")
        If tb.Value = Nothing Then
            MessageBox.Show("请输入查询条件!")
            Return
        End If
        Dim t As Table = Tables("机构更新")
        ' Same forward search as the 编号 lookup, but on 机构更新 by 许可证号 and read from TextBox13.
        Dim i As Integer = t.Find(CStr(tb.Value), t.RowSel + 1, "许可证号", False, False, True)
        If i > -1 Then
            t.Position = i
        Else
            MessageBox.Show("无此记录!")
        End If
    End Sub


    Public Sub Click_0ab524b5(ByVal e As Foxtable.ControlEventArgs)
        Dim t As Table = Tables("机构")
        ' An empty table gets its first row without checks. Otherwise a new row is refused until
        ' the current row has a 编号, and focus moves to textbox1 so it can be filled in.
        If t.Rows.Count = 0 Then
            t.AddNew()
        Else
            Dim r As Row = t.Current
            If r("编号") = Nothing Then
                MessageBox.Show("编号不能为空!", "提示")
                e.Form.Controls("textbox1").Select()
                Return
            End If
            t.AddNew()
            e.Form.Controls("textbox1").Select()
        End If
    End Sub

    Public Sub Click_0d262100(ByVal e As Foxtable.ControlEventArgs)
        Dim tb As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox18")
        If tb.Value = Nothing Then
            MessageBox.Show("请输入查询条件!")
            Return
        End If
        Dim t As Table = Tables("高管库")
        ' Same forward search, on 高管库 by 单位. It reads the same TextBox18 as the 编号 and 拟任人姓名
        ' lookups.
        Dim i As Integer = t.Find(CStr(tb.Value), t.RowSel + 1, "单位", False, False, True)
        If i > -1 Then
            t.Position = i
        Else
            MessageBox.Show("无此记录!")
        End If
    End Sub

 

    Public Sub Click_0d3cf2d9(ByVal e As Foxtable.ControlEventArgs)
        With Tables("机构更新")
            ' Moves the 机构更新 selection up by one row.
            .Position = .Position - 1
        End With
    End Sub

    Public Sub Click_0d48d5dc(ByVal e As Foxtable.ControlEventArgs)
        Dim book As New Foxtable.XLS.Book(ProjectPath & "Template\机构\业务台帐.xls")
        book.Build()
        ' The template builds every business sheet; removing these three leaves only the 更名
        ' ledger. The output path is shared with the other ledger export and is overwritten.
        book.Sheets.Remove("设立")
        book.Sheets.Remove("更址")
        book.Sheets.Remove("终止")
        book.Save(ProjectPath & "Results\机构业务台帐.xls")
        ' Launches the saved file so the user sees the result immediately.
        Dim OpenExcel As New Process
        OpenExcel.File = ProjectPath & "Results\机构业务台帐.xls"
        OpenExcel.Start()
    End Sub

    Public Sub AfterLoad_0e7c1273(ByVal e As Foxtable.FormEventArgs)
        Dim r As Row = Tables("数据").Current
        Dim str As String = r("任职资格审核表")
        If r.IsNull("任职资格审核表") = False Then
            ' Copies characters 0 to 17 into ComboBox1 to ComboBox18 in order, so the stored
            ' string must hold at least 18 characters. For example, character 0 fills ComboBox1
            ' and character 17 fills ComboBox18.
            For i = 0 To 17
                Dim combo As Foxtable.WinForm.ComboBox = Forms("任职资格审核表").Controls("ComboBox" & i + 1)
                combo.Value = str.Substring(i, 1)
            Next

        End If
    End Sub


    Public Sub Click_0ed84dee(ByVal e As Foxtable.ControlEventArgs)
        Dim mb As DialogResult = MessageBox.Show("删除记录后将无法恢复,确定删除吗?", "删除确认", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If mb = Windows.Forms.DialogResult.Yes Then
            ' The deletion is written to the data source right after confirmation rather than left
            ' pending.
            Tables("机构").Current.Delete()
            DataTables("机构").Save()
        End If
    End Sub

    Public Sub Click_0fb293e6(ByVal e As Foxtable.ControlEventArgs)
        Forms("现场勘查情况").Open()
    End Sub


    Public Sub Click_10686c09(ByVal e As Foxtable.ControlEventArgs)
        Forms("设立条件表").Open()
    End Sub

    Public Sub Validating_10da0049(ByVal e As Foxtable.ControlEventArgs)
        Dim cmd As New Foxtable.SQLCommand
        ' Counts stored rows with the entered 编号, doubling single quotes so the value stays one
        ' SQL string literal.
        cmd.CommandText = "SELECT count(编号) FROM {数据} WHERE 编号='" & Replace(CStr(e.Sender.Value), "'", "''") & "'"
        Dim count As String = cmd.ExecuteScalar()
        ' The entry is rejected when another stored row has this number (the current row holds it
        ' only when it is unchanged), or when the value is empty.
        If count > 1 Or (count = 1 AndAlso (Tables("数据").Current Is Nothing OrElse e.Sender.Value <> Tables("数据").Current("编号"))) Or e.Sender.Value Is Nothing Then
            MessageBox.Show("编号不能重复或为空!", "提示")
            ' Clearing the value and cancelling keeps the user in the control until an accepted
            ' number is entered.
            e.Sender.Value = Nothing
            e.Cancel = True

        End If
    End Sub

    Public Sub Click_10dd843f(ByVal e As Foxtable.ControlEventArgs)
        ' Stops before anything is built if the template is missing.
        If Not FileSys.FileExists(ProjectPath & "Template\机构\初审.xls") Then
            MessageBox.Show("模板文件不存在!", "提示")
            Return
        End If
        Dim r As Row = Tables("报表").Current
        Dim c As Row = Tables("机构文件").Current
        '====防止模板文件被篡改
        If r("注册") = "n" Then
            ' The CRC check only runs when 注册 is n. It compares the template against the 初审 field
            ' of the current 机构文件 row.
            If EncryptFunction.CRCCheckFile(ProjectPath & "Template\机构\初审.xls") <> c("初审") Then
                MessageBox.Show("模板文件被篡改,生成报表失败!", "报表输出")
                Return
            End If
        End If

        Dim x As New Foxtable.XLS.Book(ProjectPath & "Template\机构\初审.xls")
        x.Build()
        x.Save(ProjectPath & "Results\机构初审.xls")
        If r("注册") = "n" Then
            ' When 注册 is n, the saved workbook is reopened through Excel automation so that each
            ' sheet can be protected before the file is launched.
            Dim MyExcel As Microsoft.Office.Interop.Excel.Application = New Microsoft.Office.Interop.Excel.ApplicationClass
            Dim MyBook As Microsoft.Office.Interop.Excel.Workbook = MyExcel.Workbooks.Open(ProjectPath & "Results\机构初审.xls")
            For Each MySheet As Microsoft.Office.Interop.Excel.Worksheet In MyBook.Worksheets
                ' pwBytes(8) declares nine bytes, which Base64 turns into a 12-character password.
                ' Each sheet gets its own random password, and the password is kept nowhere after
                ' this loop.
                Dim pwBytes(8) As Byte
                Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider
                    rng.GetBytes(pwBytes)
                End Using
                Dim pw As String = Convert.ToBase64String(pwBytes)
                MySheet.Protect(pw)  '设置工作表保护
            Next
            ' The workbook is saved and Excel is quit before the launch below, so the opened file
            ' already carries the protection.
            MyBook.Save()
            MyExcel.Quit()
        End If
        Dim OpenExcel As New Process
        OpenExcel.File = ProjectPath & "Results\机构初审.xls"
        OpenExcel.Start()
    End Sub

    Public Sub Click_111c20ce(ByVal e As Foxtable.ControlEventArgs)
        Dim mb As DialogResult = MessageBox.Show("删除记录后将无法恢复,确定删除吗?", "删除确认", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If mb = Windows.Forms.DialogResult.Yes Then
            Tables("机构库").Current.Delete()
            DataTables("机构库").Save()
        End If
    End Sub

    Public Sub Click_12502304(ByVal e As Foxtable.ControlEventArgs)
        Dim tb As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox18")
        If tb.Value = Nothing Then
            MessageBox.Show("请输入查询条件!")
            Return
        End If
        Dim t As Table = CurrentTable
        Dim i As Integer = t.Find(CStr(tb.Value), t.RowSel + 1, "拟任人姓名", False, False, True)
        If i > -1 Then
            t.Position = i
        Else
            MessageBox.Show("无此记录!")
        End If
    End Sub

    Public Sub AfterLoad_13113b6e(ByVal e As Foxtable.FormEventArgs)
        Dim r As Row = Tables("数据").Current
        Dim str As String = r("承诺书")
        If r.IsNull("承诺书") = False Then
            ' Same as the 任职资格审核表 loader, but moves twelve characters into ComboBox1 to ComboBox12
            ' of the 承诺书 form, so the stored string must hold at least twelve.
            For i = 0 To 11
                Dim combo As Foxtable.WinForm.ComboBox = Forms("承诺书").Controls("ComboBox" & i + 1)
                combo.Value = str.Substring(i, 1)
            Next

        End If
    End Sub

    Public Sub Click_1440e3b2(ByVal e As Foxtable.ControlEventArgs)
        Dim mb As DialogResult = MessageBox.Show("删除记录后将无法恢复,确定删除吗?", "删除确认", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If mb = Windows.Forms.DialogResult.Yes Then
            ' As with the other delete buttons, the removal of the current 数据 row is saved at
            ' once.
            Tables("数据").Current.Delete()
            DataTables("数据").Save()
        End If
    End Sub

    Public Sub Click_14e34e64(ByVal e As Foxtable.ControlEventArgs)
        Dim book As New Foxtable.XLS.Book(ProjectPath & "Template\机构\业务台帐.xls")
        book.Build()
        ' Same template and output file as the other ledger export, but this keeps only the 终止
        ' sheet.
        book.Sheets.Remove("设立")
        book.Sheets.Remove("更址")
        book.Sheets.Remove("更名")
        book.Save(ProjectPath & "Results\机构业务台帐.xls")
        Dim OpenExcel As New Process
        OpenExcel.File = ProjectPath & "Results\机构业务台帐.xls"
        OpenExcel.Start()
    End Sub

    Public Sub AfterClose_1618c42c(ByVal e As Foxtable.FormEventArgs)
        ' Saves pending 高管库 edits when the form closes, so changes made on it persist without a
        ' separate save step.
        DataTables("高管库").Save()
    End Sub
End Module
