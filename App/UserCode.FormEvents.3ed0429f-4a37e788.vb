' Event handlers for a Foxtable form set, all working on the current rows of the project's tables.
' The longest handler fills an XLS reply template from the current 机构 row. It wraps four
' paragraphs into sheet rows of at most 58 bytes each, then saves the file and starts it. The
' other handlers move the row pointer, check that 编号 is unique, search forward for matching rows,
' copy appointee data into 机构库 and 高管库, and store CRC values for template files. Option Compare
' Text makes string comparisons such as the 编号 check in Validating case-insensitive.
Option Compare Text
Imports System.Windows.Forms
Imports Foxtable
Imports Foxtable.XLS
Imports System.IO

Partial Public Module UserCode

    '地址:显示拟任人拟任高管报告.Click
    Public Sub Click_3ed0429f(ByVal e As Foxtable.ControlEventArgs)

        ' str holds the remaining text of paragraph one; str1, str2 and str4 are reused as buffers
        ' for the chunk just cut from whichever paragraph is being wrapped.
        Dim str, str1, str2, str4 As String
        Dim Str3 As String
        Dim Str5 As String
        Dim bytes as byte()
        Dim bytes1 as byte()
        Dim bytes2 as byte()
        Dim bytes3 as byte()
        
        ' Rows 1 to 3 of the 文件 sheet are header cells filled directly; body text starts on row 4.
        Dim Filebook As New XLS.Book(GlobalProperties.ProjectPath & "Template\机构\批复.xls")
        ' Every cell value below is read from this current row.
        Dim Row As Row = GlobalProperties.Tables("机构").Current
        ' x is the last sheet row written. Each wrapped line first increments it and then writes,
        ' so the first body line lands on row 4.
        Dim x as Short  = 3
        Dim Sheet As Sheet = Filebook.Sheets("文件")
        Sheet(1, 1).Value = Row("使用单位")
        Sheet(2, 1).Value = "关于" & Row("申请单位") & Row("拟设立机构名称") & "变更名称的批复"
        Sheet(3, 1).Value = Row("申请单位") & ":"
        
        str = "    你联社《关于" & Row("申请单位") & Row("拟设立机构名称") & "变更名称的请示》(" & Row("申请文件编号") & ")收悉.根据《中国银行业监督管理委员会农村中小金融机构行政许可事项实施办法》有关规定,现批复如下:"
         
        ' bytes is the remaining paragraph in the system default encoding, where a wide character
        ' may take more than one byte. It is re-encoded after each chunk is removed, so offset 0
        ' is always the start of the unwritten text.
        bytes = System.Text.Encoding.Default.GetBytes(str.ToCharArray)
        	
        ' The loop exits through Exit For as soon as the remainder fits in 58 bytes; the 0 to
        ' 10000 range only caps the number of passes. Example: a 100-byte paragraph writes a
        ' 58-byte chunk on row 4 and the 42-byte remainder on row 5.
        For j As Integer = 0 To 10000
           If System.Text.Encoding.Default.GetBytes(str).Length <= 58 then
               x = x + 1
               Sheet(x,1).Value = str
               Exit For
           Else
               x = x + 1
               ' Decoding exactly 58 bytes can cut a multi-byte character in half, and the decoded
               ' text then does not occur in str. In that case the check below retries with 57
               ' bytes, so the chunk ends on a whole character.
               str1 = New String(System.Text.Encoding.Default.GetChars(bytes, 0, 58))
               If str.IndexOf(str1) = -1 Then
                   str1 = New String(System.Text.Encoding.Default.GetChars(bytes, 0, 57))
               End If
               Sheet(x,1).Value = str1
               ' Removing the written chunk leaves str holding only the text still to be placed.
               str = str.Replace(str1, "")
               bytes = System.Text.Encoding.Default.GetBytes(str.ToCharArray)
               ' If the remainder now fits, it is written in the same pass and the loop ends, so
               ' no extra iteration is needed.
               If System.Text.Encoding.Default.GetBytes(str).Length <= 58 then
                   x = x + 1
                   Sheet(x,1).Value = str
                   Exit For
               End If
           End If
       Next

    ' The second paragraph is wrapped the same way, continuing from the row where the first one
    ' ended.
    Str3 = "    一,同意" & Row("申请单位") & Row("拟设立机构名称") & "名称变更为" & Row("申请单位") & Row("变更后名称") & "."
   
    bytes1 = System.Text.Encoding.Default.GetBytes(Str3.ToCharArray)
        	
        For j As Integer = 0 To 10000
           If System.Text.Encoding.Default.GetBytes(Str3).Length <= 58 then
               x = x + 1
               Sheet(x,1).Value = Str3
               Exit For
           Else
               x = x + 1
               str1 = New String(System.Text.Encoding.Default.GetChars(bytes1, 0, 58))
               If Str3.IndexOf(str1) = -1 Then
                   str1 = New String(System.Text.Encoding.Default.GetChars(bytes1, 0, 57))
               End If
               Sheet(x,1).Value = str1
               Str3 = Str3.Replace(str1, "")
               bytes1 = System.Text.Encoding.Default.GetBytes(Str3.ToCharArray)
               If System.Text.Encoding.Default.GetBytes(Str3).Length <= 58 then
                   x = x + 1
                   Sheet(x,1).Value = Str3
                   Exit For
               End If
           End If
       Next

    ' The third paragraph is wrapped the same way, again continuing at x.
    str4 = "    二,为方便广大客户及时办理各项业务,你联社要在指定新闻媒介公告" & Row("申请单位") & Row("拟设立机构名称") & "变更名称情况;同时在该机构住所处设立机构名称变更永久公告牌,维护客户合法权益."
   
    bytes2 = System.Text.Encoding.Default.GetBytes(str4.ToCharArray)
        	
        For j As Integer = 0 To 10000
           If System.Text.Encoding.Default.GetBytes(str4).Length <= 58 then
               x = x + 1
               Sheet(x,1).Value = str4
               Exit For
           Else
               x = x + 1
               str2 = New String(System.Text.Encoding.Default.GetChars(bytes2, 0, 58))
               If str4.IndexOf(str2) = -1 Then
                   str2 = New String(System.Text.Encoding.Default.GetChars(bytes2, 0, 57))
               End If
               Sheet(x,1).Value = str2
               str4 = str4.Replace(str2, "")
               bytes2 = System.Text.Encoding.Default.GetBytes(str4.ToCharArray)
               If System.Text.Encoding.Default.GetBytes(str4).Length <= 58 then
                   x = x + 1
                   Sheet(x,1).Value = str4
                   Exit For
               End If
           End If
       Next

    ' The fourth paragraph is wrapped the same way. In its loop, str4 is reused as the chunk
    ' buffer because the third paragraph it held has already been written.
    Str5 = "    三,请你联社按照《金融许可证管理办法》的有关规定,在接到批复文件后10日内将" & Row("申请单位") & Row("拟设立机构名称") & "原金融许可证缴回" & Row("使用单位简称") & ",换发新的金融许可证.并持" & Row("使用单位简称") & "批复文件到工商行政管理部门办理机构变更登记."
   
    bytes3 = System.Text.Encoding.Default.GetBytes(Str5.ToCharArray)
        	
        For j As Integer = 0 To 10000
           If System.Text.Encoding.Default.GetBytes(Str5).Length <= 58 then
               x = x + 1
               Sheet(x,1).Value = Str5
               Exit For
           Else
               x = x + 1
               str4 = New String(System.Text.Encoding.Default.GetChars(bytes3, 0, 58))
               If Str5.IndexOf(str4) = -1 Then
                   str4 = New String(System.Text.Encoding.Default.GetChars(bytes3, 0, 57))
               End If
               Sheet(x,1).Value = str4
               Str5 = Str5.Replace(str4, "")
               bytes3 = System.Text.Encoding.Default.GetBytes(Str5.ToCharArray)
               If System.Text.Encoding.Default.GetBytes(Str5).Length <= 58 then
                   x = x + 1
                   Sheet(x,1).Value = Str5
                   Exit For
               End If
           End If
       Next

       ' The closing line goes directly under the last body row. The date goes two rows further
       ' down, leaving one blank row between them.
       Sheet(x+1,1).Value = "    此复."
       Sheet(x+3,1).Value = "                        " & Format(Row("批复日期"), "yyyy年M月d日")
       
        ' Build fills the template before Save writes it to Results; the saved file is then
        ' started with a Process.
        Filebook.Build()

        '保存文件
        Filebook.Save(GlobalProperties.ProjectPath + "Results\机构批复.xls")

        '生成报表
        Dim proc As New Foxtable.Process
        proc.File = GlobalProperties.ProjectPath + "Results\机构批复.xls"
        proc.Start()

    End Sub

    '地址:上一条.Click
    Public Sub Click_3f07b716(ByVal e As Foxtable.ControlEventArgs)
        ' Moves the 数据 table's current row back by one.
        GlobalProperties.Tables("数据").Position -= 1
    End Sub

    '地址:编号.Validating
    Public Sub Validating_3f0a8a0d(ByVal e As Foxtable.ControlEventArgs)
        Dim cmd As New SQLCommand
        ' Counts rows in the 数据 source whose 编号 equals the entered value; single quotes are
        ' doubled so the value stays a valid SQL literal.
        cmd.CommandText = "SELECT count(编号) FROM {数据} WHERE 编号='" & Replace(CStr(e.Sender.Value), "'", "''") & "'"
        ' ExecuteScalar's count is kept as a string, and the comparisons below convert it back to
        ' a number.
        Dim str As String = cmd.ExecuteScalar
        ' A number stored on one row is accepted only when that row is the current one. On
        ' rejection the field is cleared and Cancel keeps the focus on it.
        If (str > 1) Or (str = 1 AndAlso (Tables("数据").Current Is Nothing OrElse e.Sender.Value <> Tables("数据").Current("编号"))) Or (e.Sender.Value Is Nothing) Then
            MessageBox.Show("编号不能重复或为空!", "提示")
            e.Sender.Value = Nothing
            e.Cancel = True
        End If
    End Sub

    '地址:查看选择单位变更前住所的数据.Click
    Public Sub Click_3f2491f7(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("查看报告制数据").Open()
    End Sub

    '地址:ComboBox1.SelectedIndexChanged
    Public Sub SelectedIndexChanged_3f57e0ae(ByVal e As Foxtable.ControlEventArgs)
        '获取窗体中的控件对象
        Dim Combo As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox1")
        ' The address of the combo's selected row is copied into the current 机构 row; nothing
        ' changes when no item is selected.
        Dim Row As Row = GlobalProperties.Tables("机构").Current
        Dim r As DataRow   '用于缓存从数据表中查找到的一行
        r = Combo.SelectedItem
        If r IsNot Nothing Then
            Row("变更前住所") = r("机构地址")
        End If
    End Sub

    '地址:上一条.Click(1)
    Public Sub Click_3f6cdad9(ByVal e As Foxtable.ControlEventArgs)
        ' Moves the 机构 table's current row back by one.
        GlobalProperties.Tables("机构").Position -= 1
    End Sub

    '地址:家庭成员.Click
    Public Sub Click_4020014e(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("家庭成员").Open()
    End Sub

    '地址:查询.Click
    Public Sub Click_4024f1a4(ByVal e As Foxtable.ControlEventArgs)
        '获取窗体中的控件对象
        Dim Box As Foxtable.WinForm.Textbox = e.Form.Controls("TextBox5")

        If Box.Value = Nothing Then
            MessageBox.Show("请输入查询条件!")
            Exit Sub
        End If

        ' Searches whichever table is current, not a fixed one.
        Dim t As Table = GlobalProperties.CurrentTable
        Dim r As Integer

        ' The search starts one row after the selected row, so repeated clicks step through
        ' successive matches in 申请单位. Find returns -1 when no further row matches.
        r = t.Find(Box.Value, t.RowSel + 1, "申请单位")
        If r > -1 Then t.Position = r Else MessageBox.Show("无此记录!")
    End Sub

    '地址:查询.Click(1)
    Public Sub Click_415cfe6a(ByVal e As Foxtable.ControlEventArgs)
        '获取窗体中的控件对象
        Dim Box As Foxtable.WinForm.Textbox = e.Form.Controls("TextBox5")

        If Box.Value = Nothing Then
            MessageBox.Show("请输入查询条件!")
            Exit Sub
        End If

        Dim t As Table = GlobalProperties.CurrentTable
        Dim r As Integer

        ' Same forward search on 申请单位 as the handler above.
        r = t.Find(Box.Value, t.RowSel + 1, "申请单位")
        If r > -1 Then t.Position = r Else MessageBox.Show("无此记录!")
    End Sub

    '地址:查询.Click(2)
    Public Sub Click_425af92e(ByVal e As Foxtable.ControlEventArgs)
        '获取窗体中的控件对象
        Dim Box As Foxtable.WinForm.Textbox = e.Form.Controls("TextBox18")
        Dim Row As Row = GlobalProperties.Tables("数据").Current

        ' A search is refused until the current 数据 row has a 编号.
        If Row("编号") = Nothing Then
            MessageBox.Show("编号不能为空!", "提示")
            Exit Sub
        End If

        If Box.Value = Nothing Then
            MessageBox.Show("请输入查询条件!")
            Exit Sub
        End If

        Dim t As Table = GlobalProperties.CurrentTable
        Dim r As Integer

        ' Forward search on 拟任人姓名, starting after the selected row.
        r = t.Find(Box.Value, t.RowSel + 1, "拟任人姓名")
        If r > -1 Then t.Position = r Else MessageBox.Show("无此记录!")
    End Sub

    '地址:下一条.Click
    Public Sub Click_42650528(ByVal e As Foxtable.ControlEventArgs)
        ' Moves the 数据 table's current row forward by one.
        GlobalProperties.Tables("数据").Position += 1
    End Sub

    '地址:关闭许可受理之受理.Click
    Public Sub Click_42bde4cb(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("许可受理之受理").Close()
    End Sub

    '地址:上一条.Click(2)
    Public Sub Click_4686bcc2(ByVal e As Foxtable.ControlEventArgs)
        ' Moves the 数据 table's current row back by one.
        GlobalProperties.Tables("数据").Position -= 1
    End Sub

    '地址:增加高管.Click
    Public Sub Click_4690583f(ByVal e As Foxtable.ControlEventArgs)
        Dim Row As Row = GlobalProperties.Tables("数据").Current '缓存当前行对象
        ' Looks up the institution in 机构库 by 申请单位 and 拟任职单位. The & "" turns a null cell into an
        ' empty string before quotes are doubled.
        Dim r As DataRow = GlobalProperties.DataTables("机构库").Find("申请单位 = '" & Replace(Row("申请单位") & "", "'", "''") & "'and 单位 = '" & Replace(Row("拟任职单位") & "", "'", "''") & "'")
        If r Is Nothing = False Then
            Dim Result As DialogResult
            Result = MessageBox.Show(r("单位") & "上次更新时间是:" & r("批复日期") & ",现任高管是:" & r("拟任人姓名") & ",更新吗?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If Result = DialogResult.Yes Then
                Dim result_fh As DialogResult
                result_fh = MessageBox.Show("该高管是否为该单位负责人?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                ' The institution's current head and its update date change only when the user
                ' confirms that this appointee heads the unit.
                If result_fh = DialogResult.Yes Then
                    r("拟任人姓名") = Row("拟任人姓名")
                    r("批复日期") = Row("申请日期")
                End If
                ' Looks up the position in 高管库 by institution, unit and post. If it exists, that
                ' row is overwritten with the new appointee, and the previous holder moves into
                ' the 前任 columns.
                Dim r1 As DataRow = GlobalProperties.DataTables("高管库").Find("申请单位 = '" & Replace(Row("申请单位") & "", "'", "''") & "'and 单位 = '" & Replace(Row("拟任职单位") & "", "'", "''") & "'and 拟任职务 = '" & Replace(Row("拟任职务") & "", "'", "''") & "'")
                If r1 Is Nothing = False Then
                    r1("高管姓名") = Row("拟任人姓名")
                    r1("性别") = Row("性别")
                    r1("出生年月") = Row("出生年月")
                    r1("民族") = Row("民族")
                    r1("学历") = Row("学历")
                    r1("批复日期") = Row("批复日期")
                    r1("手机号码") = Row("手机号码")
                    r1("前任姓名") = Row("现任姓名")
                    ' The predecessor's leaving date is set to the new appointee's approval date.
                    r1("前任离任时间") = Row("批复日期")
                    r1("前任现职部门") = Row("现任拟任职部门")
                    r1("前任现职务") = Row("现任拟任职务")
                    MessageBox.Show("数据更新完成!", "提示")
                Else
                    ' If no row exists for the post, Filler copies source columns to target
                    ' columns pairwise by position, only from 数据 rows with this 编号. 批复日期 appears
                    ' twice in SourceCols, so it fills both 批复日期 and 前任离任时间.
                    Dim f As New Filler
                    f.SourceTable = GlobalProperties.DataTables("数据")
                    f.SourceCols = "申请单位,拟任职单位,拟任人姓名,性别,出生年月,民族,学历,拟任职务,批复日期,手机号码,现任姓名,批复日期,现任拟任职部门,现任拟任职务"
                    f.DataTable = GlobalProperties.DataTables("高管库")
                    f.DataCols = "申请单位,单位,高管姓名,性别,出生年月,民族,学历,拟任职务,批复日期,手机号码,前任姓名,前任离任时间,前任现职部门,前任现职务"
                    f.Filter = "[编号]='" & Row("编号") & "'"
                    f.Fill()
                    MessageBox.Show("高管增加成功!", "提示")
                End If
            End If
        Else
            ' With no matching institution, nothing is written.
            MessageBox.Show("无此机构,如果是新设机构请先在机构设立中操作!!!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
    End Sub

    '地址:查询.Click(3)
    Public Sub Click_46a8996c(ByVal e As Foxtable.ControlEventArgs)
        '获取窗体中的控件对象
        Dim Box As Foxtable.WinForm.Textbox = e.Form.Controls("TextBox18")
        Dim Row As Row = GlobalProperties.Tables("数据").Current

        If Row("编号") = Nothing Then
            MessageBox.Show("编号不能为空!", "提示")
            Exit Sub
        End If

        If Box.Value = Nothing Then
            MessageBox.Show("请输入查询条件!")
            Exit Sub
        End If

        Dim t As Table = GlobalProperties.CurrentTable
        Dim r As Integer

        ' Forward search on 编号, starting after the selected row.
        r = t.Find(Box.Value, t.RowSel + 1, "编号")
        If r > -1 Then t.Position = r Else MessageBox.Show("无此记录!")
    End Sub

    '地址:更新文件列表中的CRC值.Click
    Public Sub Click_4748d2ff(ByVal e As Foxtable.ControlEventArgs)
        ' Each column name in 机构文件 names a template file in Template\机构. Its CRC is stored in the
        ' column of the same name on the current row.
        For Each col As DataCol In GlobalProperties.DataTables("机构文件").DataCols
            Dim crc As String = EncryptFunction.CRCCheckFile(GlobalProperties.ProjectPath & "Template\机构\" & col.Name & ".xls")
            GlobalProperties.Tables("机构文件").Current.Item(col.Name) = crc
        Next
    End Sub

    '地址:退出.Click
    Public Sub Click_4748fe1d(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("拟任人简历").Close()
    End Sub

    '地址:增加高管.Click(1)
    Public Sub Click_48ddf4f6(ByVal e As Foxtable.ControlEventArgs)
        ' Same flow as the other 增加高管 handler: confirm, optionally update the institution head,
        ' then update or add the 高管库 row.
        Dim Row As Row = GlobalProperties.Tables("数据").Current '缓存当前行对象
        Dim r As DataRow = GlobalProperties.DataTables("机构库").Find("申请单位 = '" & Replace(Row("申请单位") & "", "'", "''") & "'and 单位 = '" & Replace(Row("拟任职单位") & "", "'", "''") & "'")
        If r Is Nothing = False Then
            Dim Result As DialogResult
            Result = MessageBox.Show(r("单位") & "上次更新时间是:" & r("批复日期") & ",现任高管是:" & r("拟任人姓名") & ",更新吗?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If Result = DialogResult.Yes Then
                Dim result_fh As DialogResult
                result_fh = MessageBox.Show("该高管是否为该单位负责人?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                If result_fh = DialogResult.Yes Then
                    r("拟任人姓名") = Row("拟任人姓名")
                    r("批复日期") = Row("申请日期")
                End If
                ' Finds the existing post row by institution, unit and post, just as in the other
                ' 增加高管 handler.
                Dim r1 As DataRow = GlobalProperties.DataTables("高管库").Find("申请单位 = '" & Replace(Row("申请单位") & "", "'", "''") & "'and 单位 = '" & Replace(Row("拟任职单位") & "", "'", "''") & "'and 拟任职务 = '" & Replace(Row("拟任职务") & "", "'", "''") & "'")
                If r1 Is Nothing = False Then
                    r1("高管姓名") = Row("拟任人姓名")
                    r1("性别") = Row("性别")
                    r1("出生年月") = Row("出生年月")
                    r1("民族") = Row("民族")
                    r1("学历") = Row("学历")
                    r1("批复日期") = Row("批复日期")
                    r1("手机号码") = Row("手机号码")
                    r1("前任姓名") = Row("现任姓名")
                    r1("前任离任时间") = Row("批复日期")
                    r1("前任现职部门") = Row("现任拟任职部门")
                    r1("前任现职务") = Row("现任拟任职务")
                    MessageBox.Show("数据更新完成!", "提示")
                Else
                    Dim f As New Filler
                    f.SourceTable = GlobalProperties.DataTables("数据")
                    f.SourceCols = "申请单位,拟任职单位,拟任人姓名,性别,出生年月,民族,学历,拟任职务,批复日期,手机号码,现任姓名,批复日期,现任拟任职部门,现任拟任职务"
                    f.DataTable = GlobalProperties.DataTables("高管库")
                    f.DataCols = "申请单位,单位,高管姓名,性别,出生年月,民族,学历,拟任职务,批复日期,手机号码,前任姓名,前任离任时间,前任现职部门,前任现职务"
                    ' Only 数据 rows whose 编号 matches the current row are copied into 高管库.
                    f.Filter = "[编号]='" & Row("编号") & "'"
                    f.Fill()
                    MessageBox.Show("高管增加成功!", "提示")
                End If
            End If
        Else
            MessageBox.Show("无此机构,如果是新设机构请先在机构设立中操作!!!", "提示", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
    End Sub

    '地址:查询.Click(4)
    Public Sub Click_491a9b11(ByVal e As Foxtable.ControlEventArgs)
        '获取窗体中的控件对象
        Dim Box As Foxtable.WinForm.Textbox = e.Form.Controls("TextBox5")

        ' An empty search box stops the search before Find is called.
        If Box.Value = Nothing Then
            MessageBox.Show("请输入查询条件!")
            Exit Sub
        End If

        Dim t As Table = GlobalProperties.CurrentTable
        Dim r As Integer

        ' Same forward search on 申请单位 as the other 查询 handlers.
        r = t.Find(Box.Value, t.RowSel + 1, "申请单位")
        If r > -1 Then t.Position = r Else MessageBox.Show("无此记录!")
    End Sub

    '地址:安保条件表.Click
    Public Sub Click_49803eee(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("安保条件表").Open()
    End Sub

    '地址:关闭不予受理.Click
    Public Sub Click_4a37e788(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("不予受理").Close()
    End Sub

End Module
