' Form event handlers for a Foxtable project that work on the current rows of the tables 机构, 报表,
' 机构文件, 数据 and 机构库. Two handlers fill an Excel template from the current 机构 row, save the result
' under Results and open it; the request handler can also check the template's CRC and protect the
' saved sheets. Both wrap each long paragraph into successive rows of column 1, up to 58 encoded
' bytes per row, with a shared row counter i so later lines land below the wrapped text. The other
' handlers check 编号 for uniqueness, audit conditions into 审核, copy an approved address into 机构库,
' move between 数据 rows, and add or delete rows. Option Compare Text makes the string comparisons
' case-insensitive, so 注册 = "n" also matches "N".
Option Compare Text
Imports Foxtable

Partial Public Module UserCode

    ''' <summary>
    ''' Runs only if the template exists, then checks it, fills sheet 申请 from the current 机构 row,
    ''' saves to Results\机构设立申请.xls, may protect it, and opens it.
    ''' </summary>
    Sub Click_d9b204ca(ByVal e As Foxtable.ControlEventArgs) '设立申请函生成
        If Not FileSys.FileExists(ProjectPath & "Template\机构\设立申请.xls") Then MessageBox.Show("模板文件不存在!", "提示") : Return
        Dim D As Foxtable.Row = Tables("报表").Current               '新增机构
        Dim J As Foxtable.Row = Tables("机构文件").Current
        ' The CRC of the template file must equal the value stored in 设立申请 of the current 机构文件
        ' row. Otherwise nothing is written. When 注册 is not "n", the check is skipped.
        If D.Item("注册") = "n" AndAlso CRCCheckFile(ProjectPath & "Template\机构\设立申请.xls") <> J.Item("设立申请") Then
            MessageBox.Show("模板文件被篡改,生成报表失败!", "报表输出") : Return   '只在新增机构操作时实施完整性检验
        End If
        Dim xlBook As New Foxtable.XLS.Book(ProjectPath & "Template\机构\设立申请.xls")
        Dim a As Foxtable.Row = Tables("机构").Current               '新增机构
        ' Rows 1 and 2 take the title and addressee. Each body row pre-increments i, so the first
        ' paragraph starts at row 3.
        Dim i As Int16 = 2
        Dim xlSheet As Foxtable.XLS.Sheet = xlBook.Sheets("申请")
        xlSheet(1, 1).Value = "关于" & a.Item("申请单位") & a.Item("拟设立机构名称") & "开业的请示"
        xlSheet(2, 1).Value = a.Item("使用单位") & ":"
        Dim C As String = "    根据业务发展及金融服务需要,经" & a.Item("申请单位") & "党委办公会议研究决定,拟设立" & a.Item("申请单位") & a.Item("拟设立机构名称") & "."
        Dim bin() As Byte
        ' bin always holds the encoded bytes of the text still to be written. It is rebuilt after
        ' every cut, so byte offset 0 is always the start of the remaining text.
        bin = System.Text.Encoding.Default.GetBytes(C.ToCharArray)
        Dim x As Integer
        ' The loop writes one chunk per pass and leaves once the remainder fits in 58 bytes. The
        ' 10000 bound only caps the number of passes. Example with two-byte Chinese characters: 40
        ' characters make 80 bytes, so the first 58 bytes (29 characters) go to row 3, and the
        ' last 11 characters (22 bytes) go to row 4.
        For x = 0 To 10000
            If System.Text.Encoding.Default.GetBytes(C).Length <= 58 Then
                i = i + 1
                xlSheet(i, 1).Value = C
                Exit For
            Else
                i = i + 1
                Dim S As String = New String(System.Text.Encoding.Default.GetChars(bin, 0, 58))' 这里计算58个字节所表示的所有字符(包括汉字和英文)的长度
                If C.IndexOf(S) = -1 Then ' 汉字2个字节,英文一个字节.如果最后一个是汉字,则会出现长度达不到指定长度的情况,因为少了一个字节,装不进去.所以再包含一个字节,看新字符串长度是否相等
                    S = New String(System.Text.Encoding.Default.GetChars(bin, 0, 57))
                End If
                xlSheet(i, 1).Value = S
                ' Deleting the written chunk from C makes the next pass start at the unwritten
                ' text. The bytes are then re-encoded to match.
                C = C.Replace(S, "")
                bin = System.Text.Encoding.Default.GetBytes(C.ToCharArray)
                ' Writes the remainder as soon as it fits, in the same pass, so the outer test
                ' only matters for text that was short from the start.
                If System.Text.Encoding.Default.GetBytes(C).Length <= 58 Then
                    i = i + 1
                    xlSheet(i, 1).Value = C
                    Exit For
                End If
            End If
        Next


        ' The second paragraph is wrapped the same way and continues from the row where the first
        ' one ended.
        Dim B As String = "    目前, " & a.Item("申请单位") & a.Item("拟设立机构名称") & "筹建工作已近尾声.经" & a.Item("申请单位") & "党委办公会议研究决定,拟对" & a.Item("申请单位") & a.Item("拟设立机构名称") & "对外挂牌营业."
        Dim bin2() As Byte
        bin2 = System.Text.Encoding.Default.GetBytes(B.ToCharArray)
        Dim z As Integer
        For z = 0 To 10000
            If System.Text.Encoding.Default.GetBytes(B).Length <= 58 Then
                i = i + 1
                xlSheet(i, 1).Value = B
                Exit For
            Else
                i = i + 1
                Dim F As String = New String(System.Text.Encoding.Default.GetChars(bin2, 0, 58))
                If B.IndexOf(F) = -1 Then
                    F = New String(System.Text.Encoding.Default.GetChars(bin2, 0, 57))
                End If
                xlSheet(i, 1).Value = F
                B = B.Replace(F, "")
                bin2 = System.Text.Encoding.Default.GetBytes(B.ToCharArray)
                If System.Text.Encoding.Default.GetBytes(B).Length <= 58 Then
                    i = i + 1
                    xlSheet(i, 1).Value = B
                    Exit For
                End If
            End If
        Next
        ' After the last body row at i, the closing sentence goes at i+1, row i+2 stays blank, the
        ' applicant goes at i+3 and the formatted 申请日期 at i+4.
        xlSheet(i + 1, 1).Value = "    以上事项,提呈" & a.Item("使用单位简称") & "行政许可."
        xlSheet(i + 3, 1).Value = "                   " & a.Item("申请单位")
        xlSheet(i + 4, 1).Value = "                        " & Format(a.Item("申请日期"), "yyyy年M月d日")
        ' Build fills the template before Save writes the file. The Excel step below reopens that
        ' saved file, so the save must come first.
        xlBook.Build()
        xlBook.Save(ProjectPath & "Results\机构设立申请.xls")
        ' Sheet protection uses the same 注册 = "n" condition as the integrity check, so only those
        ' outputs are locked.
        If D.Item("注册") = "n" Then
            Dim a1 As New Microsoft.Office.Interop.Excel.Application
            Dim wb As Microsoft.Office.Interop.Excel.Workbook
            wb = a1.Workbooks.Open(ProjectPath & "Results\机构设立申请.xls")
            For Each Sheet As Microsoft.Office.Interop.Excel.Worksheet In wb.Worksheets
                ' Each worksheet gets its own random 12-character password, and this code does not
                ' keep any of them.
                Dim password As String = Foxtable.Rand.NextString(12) '密码是随机数,可以手工指定一个值
                Sheet.Protect(password) '设置工作表保护密码.
            Next
            ' Saves the workbook in place before Quit, so the protected version replaces the file
            ' that is opened below.
            wb.Save()
            a1.Quit()
        End If

        ' Starting a Process on the .xls path opens it in the application Windows associates with
        ' that file type.
        Dim p As New Foxtable.Process
        p.File = ProjectPath & "Results\机构设立申请.xls"
        p.Start()
    End Sub
    ''' <summary>
    ''' Closes 更新方式 before opening 机构更新, so the two forms are never shown together by this click.
    ''' </summary>
    Sub Click_dab39ff0(ByVal e As Foxtable.ControlEventArgs)
        Forms("更新方式").Close()
        Forms("机构更新").Open()
    End Sub
    Sub Validating_db5934ad(ByVal e As Foxtable.ControlEventArgs)
        Dim sqlCmd As New SQLCommand
        ' Doubling single quotes keeps the value inside the SQL string literal. Appending "" turns
        ' a Nothing value into an empty string.
        sqlCmd.CommandText = "SELECT count(编号) FROM {数据} WHERE 编号='" & Replace(e.Sender.Value & "", "'", "''") & "'"
        Dim count As String = sqlCmd.ExecuteScalar
        ' A count of 1 is accepted only when the match is the row being edited. Two or more
        ' matches, or an empty value, is rejected. Cancelling keeps focus on the control.
        If count > 1 Or (count = 1 AndAlso (Tables("数据").Current Is Nothing OrElse e.Sender.Value <> Tables("数据").Current("编号"))) Or e.Sender.Value Is Nothing Then MessageBox.Show("编号不能重复或为空!", "提示") : e.Sender.Value = Nothing : e.Cancel = True
    End Sub
    ''' <summary>
    ''' Sets 审核 to "y" or "n" from a fixed answer string, depending on 申请事项. Any other 申请事项 leaves
    ''' 审核 unchanged.
    ''' </summary>
    Sub Click_dbc34e17(ByVal e As Foxtable.ControlEventArgs) '条件审核
        Dim J As Foxtable.Row = Tables("机构").Current
        ' Renaming and termination requests return before any check, so their 审核 is never changed
        ' here.
        If (J.Item("申请事项") = "机构更名" Or J.Item("申请事项") = "机构终止") Then
            MessageBox.Show("机构更名或机构终止业务无须条件审核!", "提示")
            Return
        End If
        If J.Item("申请事项") = "机构设立" Then
            ' A set-up request passes only when 设立条件 is exactly six 是 characters. Any single 否, or
            ' a different length, gives "n".
            If J.Item("设立条件") = "是是是是是是" Then
                MessageBox.Show("恭喜,审核通过!", "审核")
                J.Item("审核") = "y"
            Else
                MessageBox.Show("请注意,审核未能通过!", "审核")
                J.Item("审核") = "n"
            End If
        End If
        If J.Item("申请事项") = "机构更址" Then
            ' A relocation request passes only on exact equality with this 13-character pattern,
            ' which has 否 in the sixth place. A string of thirteen 是 characters is therefore
            ' rejected.
            If J.Item("安保条件") = "是是是是是否是是是是是是是" Then
                MessageBox.Show("恭喜,审核通过!", "审核")
                J.Item("审核") = "y"
            Else
                MessageBox.Show("请注意,审核未能通过!", "审核")
                J.Item("审核") = "n"
            End If
        End If
    End Sub
    ''' <summary>
    ''' Fills sheet 文件 of the reply template and writes one title paragraph plus four numbered
    ''' paragraphs. It saves to Results\机构批复.xls and opens the file. Unlike the request handler, it
    ''' has no existence, CRC or protection step.
    ''' </summary>
    Sub Click_dc345950(ByVal e As Foxtable.ControlEventArgs) '终止批复生成
        Dim xlBook As New Foxtable.XLS.Book(ProjectPath & "Template\机构\批复.xls")
        Dim a As Foxtable.Row = Tables("机构").Current
        ' Rows 1 to 3 hold the recipient, title and addressee, so wrapped text starts at row 4.
        Dim i As Int16 = 3
        Dim xlSheet As Foxtable.XLS.Sheet = xlBook.Sheets("文件")
        xlSheet(1, 1).Value = a.Item("使用单位")
        xlSheet(2, 1).Value = "关于" & a.Item("申请单位") & a.Item("拟设立机构名称") & "机构终止的批复"
        xlSheet(3, 1).Value = a.Item("申请单位") & ":"
        Dim C As String = "    你联社《关于" & a.Item("申请单位") & a.Item("拟设立机构名称") & "终止营业的请示》(" & a.Item("申请文件编号") & ")收悉.根据《中国银行业监督管理委员会农村中小金融机构行政许可事项实施办法》有关规定,现批复如下:"
        Dim bin() As Byte
        bin = System.Text.Encoding.Default.GetBytes(C.ToCharArray)
        Dim x As Integer
        For x = 0 To 10000
            If System.Text.Encoding.Default.GetBytes(C).Length <= 58 Then
                i = i + 1
                xlSheet(i, 1).Value = C
                Exit For
            Else
                i = i + 1
                Dim S As String = New String(System.Text.Encoding.Default.GetChars(bin, 0, 58))' 这里计算58个字节所表示的所有字符(包括汉字和英文)的长度
                If C.IndexOf(S) = -1 Then ' 汉字2个字节,英文一个字节.如果最后一个是汉字,则会出现长度达不到指定长度的情况,因为少了一个字节,装不进去.所以再包含一个字节,看新字符串长度是否相等
                    S = New String(System.Text.Encoding.Default.GetChars(bin, 0, 57))
                End If
                xlSheet(i, 1).Value = S
                C = C.Replace(S, "")
                bin = System.Text.Encoding.Default.GetBytes(C.ToCharArray)
                If System.Text.Encoding.Default.GetBytes(C).Length <= 58 Then
                    i = i + 1
                    xlSheet(i, 1).Value = C
                    Exit For
                End If
            End If
        Next


        ' Paragraphs 一 to 四 reuse the same 58-byte wrapping, and each one continues from the row
        ' left by the one before.
        Dim B As String = "    一,同意" & a.Item("申请单位") & a.Item("拟设立机构名称") & "终止营业,机构退出市场;终止后将" & a.Item("申请单位") & a.Item("拟设立机构名称") & "经营的业务并入" & a.Item("申请单位") & a.Item("并入机构") & ",人员由你联社统一分配."
        Dim bin2() As Byte
        bin2 = System.Text.Encoding.Default.GetBytes(B.ToCharArray)
        Dim z As Integer
        For z = 0 To 10000
            If System.Text.Encoding.Default.GetBytes(B).Length <= 58 Then
                i = i + 1
                xlSheet(i, 1).Value = B
                Exit For
            Else
                i = i + 1
                Dim F As String = New String(System.Text.Encoding.Default.GetChars(bin2, 0, 58))
                If B.IndexOf(F) = -1 Then
                    F = New String(System.Text.Encoding.Default.GetChars(bin2, 0, 57))
                End If
                xlSheet(i, 1).Value = F
                B = B.Replace(F, "")
                bin2 = System.Text.Encoding.Default.GetBytes(B.ToCharArray)
                If System.Text.Encoding.Default.GetBytes(B).Length <= 58 Then
                    i = i + 1
                    xlSheet(i, 1).Value = B
                    Exit For
                End If
            End If
        Next

        Dim N As String = "    二,你联社应认真组织相关的业务交接及稽核审计工作,妥善处理网点终止营业后的清理及善后工作."
        Dim bin3() As Byte
        bin3 = System.Text.Encoding.Default.GetBytes(N.ToCharArray)
        Dim y As Integer
        For y = 0 To 10000
            If System.Text.Encoding.Default.GetBytes(N).Length <= 58 Then
                i = i + 1
                xlSheet(i, 1).Value = N
                Exit For
            Else
                i = i + 1
                Dim N1 As String = New String(System.Text.Encoding.Default.GetChars(bin3, 0, 58))
                If N.IndexOf(N1) = -1 Then
                    N1 = New String(System.Text.Encoding.Default.GetChars(bin3, 0, 57))
                End If
                xlSheet(i, 1).Value = N1
                N = N.Replace(N1, "")
                bin3 = System.Text.Encoding.Default.GetBytes(N.ToCharArray)
                If System.Text.Encoding.Default.GetBytes(N).Length <= 58 Then
                    i = i + 1
                    xlSheet(i, 1).Value = N
                    Exit For
                End If
            End If
        Next

        Dim D As String = "    三,为方便广大客户办理各项业务,你联社要在指定新闻媒介公告" & a.Item("申请单位") & a.Item("拟设立机构名称") & "机构终止情况,防止出现不良影响;同时在" & a.Item("申请单位") & a.Item("拟设立机构名称") & "原址设立永久公告牌,维护客户合法权益."
        Dim bin4() As Byte
        bin4 = System.Text.Encoding.Default.GetBytes(D.ToCharArray)
        Dim Y1 As Integer
        For Y1 = 0 To 10000
            If System.Text.Encoding.Default.GetBytes(D).Length <= 58 Then
                i = i + 1
                xlSheet(i, 1).Value = D
                Exit For
            Else
                i = i + 1
                Dim D1 As String = New String(System.Text.Encoding.Default.GetChars(bin4, 0, 58))
                If D.IndexOf(D1) = -1 Then
                    D1 = New String(System.Text.Encoding.Default.GetChars(bin4, 0, 57))
                End If
                xlSheet(i, 1).Value = D1
                D = D.Replace(D1, "")
                bin4 = System.Text.Encoding.Default.GetBytes(D.ToCharArray)
                If System.Text.Encoding.Default.GetBytes(D).Length <= 58 Then
                    i = i + 1
                    xlSheet(i, 1).Value = D
                    Exit For
                End If
            End If
        Next
        
        Dim L As String = "    四,你联社应在接到批复文件后10日内将" & a.Item("申请单位") & a.Item("拟设立机构名称") & "金融许可证(附新闻媒介公告收据复印件)缴回" & a.Item("使用单位简称") & ",并到工商行政管理部门办理注销登记."
        Dim bin5() As Byte
        bin5 = System.Text.Encoding.Default.GetBytes(L.ToCharArray)
        Dim Y2 As Integer
        For Y2 = 0 To 10000
            If System.Text.Encoding.Default.GetBytes(L).Length <= 58 Then
                i = i + 1
                xlSheet(i, 1).Value = L
                Exit For
            Else
                i = i + 1
                Dim L1 As String = New String(System.Text.Encoding.Default.GetChars(bin5, 0, 58))
                If L.IndexOf(L1) = -1 Then
                    L1 = New String(System.Text.Encoding.Default.GetChars(bin5, 0, 57))
                End If
                xlSheet(i, 1).Value = L1
                L = L.Replace(L1, "")
                bin5 = System.Text.Encoding.Default.GetBytes(L.ToCharArray)
                If System.Text.Encoding.Default.GetBytes(L).Length <= 58 Then
                    i = i + 1
                    xlSheet(i, 1).Value = L
                    Exit For
                End If
            End If
        Next
        ' 此复 goes one row below the last paragraph, and the 批复日期 goes two rows below that.
        xlSheet(i + 1, 1).Value = "    此复."
        xlSheet(i + 3, 1).Value = "                        " & Format(a.Item("批复日期"), "yyyy年M月d日")
        xlBook.Build()
        xlBook.Save(ProjectPath & "Results\机构批复.xls")
        Dim p As New Foxtable.Process
        p.File = ProjectPath & "Results\机构批复.xls"
        p.Start()
    End Sub
    ''' <summary>
    ''' Adds an empty row to 数据 and moves focus to textbox1 so the user can type the new row's
    ''' values directly.
    ''' </summary>
    Sub Click_dc4f128a(ByVal e As Foxtable.ControlEventArgs) '增补现任高管情况
        Tables("数据").AddNew()
        e.Form.Controls("textbox1").Select()
    End Sub
    ''' <summary>
    ''' Writes the three text boxes into the current 数据 row and closes the form. Nothing is saved to
    ''' the database here.
    ''' </summary>
    Sub Click_dc79da32(ByVal e As Foxtable.ControlEventArgs) '设置现任高管
        Dim sjr As Foxtable.Row = Tables("数据").Current
        Dim t1 As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox1")
        Dim t2 As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox2")
        Dim t3 As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox3")
        sjr.Item("现任姓名") = t1.Value
        sjr.Item("现任拟任职部门") = t2.Value
        sjr.Item("现任拟任职务") = t3.Value
        Forms("拟任职机构现任高管情况").Close()
    End Sub
    Sub Click_dcaf4ce4(ByVal e As Foxtable.ControlEventArgs)
        With Tables("数据")
            ' Moves the current 数据 row down by one position.
            .Position = .Position + 1
        End With
    End Sub

    Sub Click_ddb71970(ByVal e As Foxtable.ControlEventArgs) '现任高管情况
        Dim t As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox5")
        If t.Value = Nothing Then  '查询
            MessageBox.Show("请输入查询条件!")
            Exit Sub
        End If
        Dim tb As Foxtable.Table = CurrentTable
        ' The search starts at the row after the selection, so repeated clicks step through later
        ' matches in the 编号 column. p is -1 when there is no match, and the position then stays
        ' unchanged.
        Dim p As Integer = tb.Find(t.Value, tb.RowSel + 1, "编号", False, False, True)       '定位到查询字段
        If p > -1 Then
            tb.Position = p
        Else
            MessageBox.Show("无此记录!")
        End If
    End Sub
    Sub Click_ddecec45(ByVal e As Foxtable.ControlEventArgs)
        Dim J As Foxtable.Row = Tables("机构").Current
        ' Only a 批复结果 of exactly 核准 (ignoring case) allows the update. Any other value, including
        ' empty, stops here.
        If J.Item("批复结果") <> "核准" Then
            MessageBox.Show("该申请尚未核准,暂时不能更新!", "数据更新")
        Else
            ' Finds the 机构库 row whose 申请单位 and 单位 match the current 机构 row, with quotes doubled as
            ' in the SQL check. Only 机构地址 and 批复日期 are copied, and nothing is saved here.
            Dim z As Foxtable.DataRow = DataTables("机构库").Find("申请单位='" & Replace(J.Item("申请单位") & "", "'", "''") & "'and 单位='" & Replace(J.Item("拟设立机构名称") & "", "'", "''") & "'")
            If z Is Nothing = False Then
                z("机构地址") = J.Item("变更后住所")
                z("批复日期") = J.Item("批复日期")
                MessageBox.Show("《" & J.Item("拟设立机构名称") & "》营业住所变更成功!!!", "数据更新")
            Else
                MessageBox.Show("拟更址机构不存在!", "数据更新")
            End If

        End If
    End Sub
    Sub Click_de5b90da(ByVal e As Foxtable.ControlEventArgs)
        ' Only a Yes answer deletes the row. Saving 数据 at once writes the deletion to the
        ' database, so it cannot be undone from the form.
        Dim s As DialogResult = MessageBox.Show("删除记录后将无法恢复,确定删除吗?", "删除确认", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If s = Windows.Forms.DialogResult.Yes Then
            Tables("数据").Current.Delete()
            DataTables("数据").Save()
        End If
    End Sub

End Module
