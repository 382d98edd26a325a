Option Compare Text

Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    ''' <summary>
    ''' 单击中文文书[终止申请]按钮时发生
    ''' </summary>
    Public Sub Click_66714f8e(ByVal e As Foxtable.ControlEventArgs)
        ' Every later step reads this template, so a missing file stops the handler here before
        ' XLS.Book tries to open it.
        If Not FileSys.FileExists(GlobalProperties.ProjectPath & "Template\机构\终止申请.xls") Then
            MessageBox.Show("模板文件不存在!", "提示")
            Exit Sub
        End If
        ' The current row of 报表 holds the 注册 flag, and the current row of 机构文件 holds the stored
        ' CRC values, one column per template name.
        Dim OperRow As Row = Tables("报表").Current
        Dim FileRow As Row = Tables("机构文件").Current
        ' Option Compare Text makes this match ignore case, so "N" also triggers the check. When
        ' it applies, the template's CRC must equal the value stored under 终止申请. Those stored
        ' values are filled the same way Click_720617c4 fills 高管文件.
        If OperRow("注册") = "n" Then
            If EncryptFunction.CRCCheckFile(GlobalProperties.ProjectPath & "Template\机构\终止申请.xls") <> FileRow("终止申请") Then
                MessageBox.Show("模板文件被篡改,生成报表失败!", "报表输出")
                Exit Sub
            End If
        End If

        Dim ExcelBook As New XLS.Book(GlobalProperties.ProjectPath & "Template\机构\终止申请.xls")
        ' All field values for both sheets come from the current row of 机构.
        Dim R As Row = Tables("机构").Current


        Dim Index As Int16 '报表位置
        ' Rows 1 and 2 hold the title and addressee. Index is incremented before each write, so
        ' the wrapped body starts at row 3.
        Index = 2

        Dim Sheet As XLS.Sheet '定义页
        Sheet = ExcelBook.Sheets("申请")
        '单元格赋值
        Sheet(1, 1).Value = "关于" & R("申请单位") & R("拟设立机构名称") & "机构终止的请示"
        Sheet(2, 1).Value = R("使用单位") & ":"
        Dim tempstr1 As String

        tempstr1 = "    为优化网点设置,节约运营成本,经" & R("申请单位") & "党委办公会议研究决定,拟终止" & _
                        R("申请单位") & R("拟设立机构名称") & "营业,退出市场.其相关业务并入" & _
                        R("申请单位") & R("并入机构") & "."
        '声明列表
        Dim ArrStr() As Byte = System.Text.Encoding.Default.GetBytes(tempstr1.ToCharArray())
        Dim strin As String
        Dim intbreaktag As Int32
        ' This loop wraps the text. Each pass puts at most 58 bytes, in the system default
        ' encoding where a Chinese character takes more than one byte, into the next row and
        ' removes that text from the string, until the rest fits one row. Example: a 130-byte
        ' paragraph fills rows 3 and 4 with 58 bytes each and puts the last 14 bytes in row 5,
        ' leaving Index at 5. The 10000 bound only caps the number of passes.
        For intbreaktag = 0 To 10000
            If System.Text.Encoding.Default.GetBytes(tempstr1).Length <= 58 Then
                Index = Index + 1
                Sheet(Index, 1).Value = tempstr1
                Exit For
            Else
                Index = Index + 1
                strin = System.Text.Encoding.Default.GetChars(ArrStr, 0, 58)
                ' If the 58th byte splits a multi-byte character, the decoded piece ends in a
                ' character that is not in the string. IndexOf then returns -1, and the piece is
                ' decoded again from 57 bytes.
                If tempstr1.IndexOf(strin) = -1 Then
                    strin = System.Text.Encoding.Default.GetChars(ArrStr, 0, 57)
                End If
                Sheet(Index, 1).Value = strin
                tempstr1 = tempstr1.Replace(strin, "")
                ' The byte array is rebuilt from the shortened string because the next GetChars
                ' reads from its first byte.
                ArrStr = System.Text.Encoding.Default.GetBytes(tempstr1.ToCharArray())
                ' A remainder that now fits is written in this same pass. This means the test at
                ' the top of the loop only decides anything on the first pass.
                If System.Text.Encoding.Default.GetBytes(tempstr1).Length <= 58 Then
                    Index = Index + 1
                    Sheet(Index, 1).Value = tempstr1
                    Exit For
                End If
            End If
        Next

        ' Index now names the last body row. The closing sentence follows it directly, Index + 2
        ' stays blank, and the applicant and date go in the two rows below.
        Sheet(Index + 1, 1).Value = "    以上事项,提呈" & R("使用单位简称") & "行政许可."


        Sheet(Index + 3, 1).Value = "                   " & R("申请单位")
        Sheet(Index + 4, 1).Value = "                        " & Format(R("申请日期"), "yyyy年M月d日")


        Dim Sheet2 As XLS.Sheet '定义页
        Sheet2 = ExcelBook.Sheets("决议")
        ' The resolution sheet uses the same counter, restarted so that its body begins at row 4.
        Index = 3

        Dim tempstr2 As String
        tempstr2 = "    根据市场需求及广泛的分析论证,经" & R("申请单位") & _
                        "党委研究," & R("申请单位") & "第" & R("理事会名称") & _
                        "届理事会第" & R("理事会次") & _
                        "次会议表决,通过了" & R("申请单位") & R("拟设立机构名称") & _
                        "机构终止的决议.会议应到理事     人,实到理事    人."

        Dim ArrStr2() As Byte = System.Text.Encoding.Default.GetBytes(tempstr2.ToCharArray())
        Dim strin2 As String
        Dim intbreaktag2 As Int32
        ' This uses the same 58-byte wrapping as the request sheet, with its own buffers and
        ' writing to Sheet2.
        For intbreaktag2 = 0 To 10000
            If System.Text.Encoding.Default.GetBytes(tempstr2).Length <= 58 Then
                Index = Index + 1
                Sheet2(Index, 1).Value = tempstr2
                Exit For
            Else
                Index = Index + 1
                strin2 = System.Text.Encoding.Default.GetChars(ArrStr2, 0, 58)
                If tempstr2.IndexOf(strin2) = -1 Then
                    strin2 = System.Text.Encoding.Default.GetChars(ArrStr2, 0, 57)
                End If
                Sheet2(Index, 1).Value = strin2
                tempstr2 = tempstr2.Replace(strin2, "")
                ArrStr2 = System.Text.Encoding.Default.GetBytes(tempstr2.ToCharArray())
                If System.Text.Encoding.Default.GetBytes(tempstr2).Length <= 58 Then
                    Index = Index + 1
                    Sheet2(Index, 1).Value = tempstr2
                    Exit For
                End If
            End If
        Next

        ' Each vote-count line is followed by a signature line, then three empty rows left for
        ' signatures before the next block.
        Sheet2(Index + 1, 1).Value = "同意理事会本项决议的理事人数:    人"
        Sheet2(Index + 2, 1).Value = "签字:"
        Sheet2(Index + 6, 1).Value = "不同意理事会本项决议的理事人数:    人"
        Sheet2(Index + 7, 1).Value = "签字:"
        Sheet2(Index + 11, 1).Value = "对理事会本项决议弃权的理事人数:    人"
        Sheet2(Index + 12, 1).Value = "签字:"


        ' Build runs before Save so the file written to Results holds the filled report. The
        ' template under Template is only read.
        ExcelBook.Build()
        ExcelBook.Save(GlobalProperties.ProjectPath & "Results\机构终止申请.xls")
        ' In the "n" case, the saved file is reopened through Excel COM interop. Each worksheet is
        ' protected with its own random 12-character password, which this code keeps nowhere. This
        ' step needs Excel installed, and Quit closes that Excel instance after the save.
        If OperRow("注册") = "n" Then
            Dim App As New Microsoft.Office.Interop.Excel.Application
            Dim Book As Microsoft.Office.Interop.Excel.Workbook
            Book = App.Workbooks.Open(GlobalProperties.ProjectPath & "Results\机构终止申请.xls")
            ' 连续对各个工作表设置保护密码
            For Each tSheet As Microsoft.Office.Interop.Excel.Worksheet In Book.Worksheets
                Dim strPwd As String = Rand.NextString(12)
                tSheet.Protect(Password:=strPwd)
            Next
            Book.Save()
            App.Quit()
        End If

        ' Opens the result file with whatever program the system associates with .xls.
        Dim ps As New Process
        ps.File = GlobalProperties.ProjectPath & "Results\机构终止申请.xls"
        ps.Start()
    End Sub

    ''' <summary>
    ''' 单击主页设定[增加记录]按钮时发生
    ''' </summary>
    Public Sub Click_66f5c0d4(ByVal e As Foxtable.ControlEventArgs)
        ' An empty table has no current row to check, so the first record is added without the 编号
        ' test.
        If Tables("数据").Rows.Count = 0 Then
            Tables("数据").AddNew()
            e.Form.Controls("textbox1").Select()
            Exit Sub
        End If
        Dim R As Row = Tables("数据").Current
        ' A further row is only added once the current row has a 编号, so rows without one are not
        ' added one after another.
        If R("编号") = Nothing Then
            MessageBox.Show("编号不能为空!", "提示")
            e.Form.Controls("textbox1").Select()
            Exit Sub
        End If
        Tables("数据").AddNew()
        e.Form.Controls("textbox1").Select()
    End Sub

    ''' <summary>
    ''' 单击拟任人姓名[查询]按钮时发生
    ''' </summary>
    Public Sub Click_677302ee(ByVal e As Foxtable.ControlEventArgs)
        Dim tbox As WinForm.TextBox
        tbox = e.Form.Controls("TextBox18")
        ' An empty box is rejected before searching.
        If tbox.Value = Nothing Then
            MessageBox.Show("请输入查询条件!")
            Exit Sub
        End If

        With CurrentTable
            Dim i As Integer
            ' The search starts one row below the selected row. This lets repeated clicks move on
            ' to the next row whose 拟任人姓名 matches. A result of -1 means no row was found.
            i = .Find(tbox.Value, .RowSel + 1, "拟任人姓名", False, False, True)
            If i > -1 Then
                .Position = i
            Else
                MessageBox.Show("无此记录!")
            End If
        End With
    End Sub

    ''' <summary>
    ''' 单击主页设定[增加记录]按钮时发生
    ''' </summary>
    Public Sub Click_689cbc29(ByVal e As Foxtable.ControlEventArgs)
        Dim R As Row = Tables("机构").Current
        ' This handler adds no row. After the current 编号 is checked, it moves the 机构 selection to
        ' the following row.
        If R("编号") = Nothing Then
            MessageBox.Show("编号不能为空!", "提示")
            e.Form.Controls("textbox1").Select()
        Else
            Tables("机构").Position += 1
            e.Form.Controls("textbox1").Select()
        End If
    End Sub

    ''' <summary>
    ''' 单击[设立数码证件登记表]按钮时发生
    ''' </summary>
    Public Sub Click_69810d07(ByVal e As Foxtable.ControlEventArgs)
        Forms("机构设立数码证件").Open(Int32.MaxValue, Int32.MaxValue)
    End Sub

    ''' <summary>
    ''' 单击[返回]按钮时发生
    ''' </summary>
    Public Sub Click_6b9420cc(ByVal e As Foxtable.ControlEventArgs)
        Forms("业务台帐").Close()
    End Sub

    ''' <summary>
    ''' 进入拟任职务时发生
    ''' </summary>
    Public Sub Enter_6d5b8396(ByVal e As Foxtable.ControlEventArgs)
        Dim com As WinForm.ComboBox = Forms("核准制数据").Controls("ComboBox9")
        ' The list is rebuilt from 设置 every time the control is entered, so changes to the 职务
        ' entries appear without reopening the form.
        com.ComboList = DataTables("设置").GetComboListString("职务", "", "")
    End Sub

    ''' <summary>
    ''' 单击[删除联系人]按钮时发生
    ''' </summary>
    Public Sub Click_6e661590(ByVal e As Foxtable.ControlEventArgs)
        Dim FrmResult As DialogResult
        FrmResult = MessageBox.Show("删除记录后将无法恢复,确定删除吗?", "删除确认", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If FrmResult = DialogResult.Yes Then
            Tables("机构").Current.Delete()
            ' Saving right after Delete writes the removal to the data source at once, which is
            ' what the prompt's warning about recovery refers to.
            DataTables("机构").Save()
        End If
    End Sub

    ''' <summary>
    ''' 单击[补正]按钮时发生
    ''' </summary>
    Public Sub Click_6f04f891(ByVal e As Foxtable.ControlEventArgs)
        If Not FileSys.FileExists(GlobalProperties.ProjectPath & "Template\机构\补正.xls") Then
            MessageBox.Show("模板文件不存在!", "提示")
            Exit Sub
        End If
        Dim OperRow As Row = Tables("报表").Current
        Dim FileRow As Row = Tables("机构文件").Current
        ' This is the same template CRC check as the termination request, compared against the 补正
        ' column.
        If OperRow("注册") = "n" Then
            If EncryptFunction.CRCCheckFile(GlobalProperties.ProjectPath & "Template\机构\补正.xls") <> FileRow("补正") Then
                MessageBox.Show("模板文件被篡改,生成报表失败!", "报表输出")
                Exit Sub
            End If
        End If

        Dim ExcelBook As New XLS.Book(GlobalProperties.ProjectPath & "Template\机构\补正.xls")
        Dim R As Row = Tables("机构").Current

        Dim Index As Int16 '报表位置
        ' Rows 0 to 3 hold the issuing unit, the title, the document number and the addressee, so
        ' the wrapped body starts at row 4.
        Index = 3

        Dim Sheet As XLS.Sheet '定义页
        Sheet = ExcelBook.Sheets("通知书")
        '单元格赋值
        Sheet(0, 1).Value = R("使用单位")
        Sheet(1, 1).Value = "行政许可事项申请材料补正通知书"
        Sheet(2, 1).Value = "【" & R("补正通知书字") & "】第" & R("补正通知书号") & "号"


        Sheet(3, 1).Value = R("申请单位") & ":"

        Dim tempstr1 As String

        tempstr1 = "    你社《关于" & R("申请单位") & R("拟设立机构名称") & _
                        R("申请事项") & "的请示》(" & R("申请文件编号") & ")收悉."
        '声明列表
        Dim ArrStr() As Byte = System.Text.Encoding.Default.GetBytes(tempstr1.ToCharArray())
        Dim strin As String
        Dim intbreaktag As Int32
        ' This uses the same 58-byte wrapping as Click_66714f8e, with 57 bytes taken when the cut
        ' would split a character.
        For intbreaktag = 0 To 10000
            If System.Text.Encoding.Default.GetBytes(tempstr1).Length <= 58 Then
                Index = Index + 1
                Sheet(Index, 1).Value = tempstr1
                Exit For
            Else
                Index = Index + 1
                strin = System.Text.Encoding.Default.GetChars(ArrStr, 0, 58)
                If tempstr1.IndexOf(strin) = -1 Then
                    strin = System.Text.Encoding.Default.GetChars(ArrStr, 0, 57)
                End If
                Sheet(Index, 1).Value = strin
                tempstr1 = tempstr1.Replace(strin, "")
                ArrStr = System.Text.Encoding.Default.GetBytes(tempstr1.ToCharArray())
                If System.Text.Encoding.Default.GetBytes(tempstr1).Length <= 58 Then
                    Index = Index + 1
                    Sheet(Index, 1).Value = tempstr1
                    Exit For
                End If
            End If
        Next

        ' The fixed legal text is already broken into four rows, placed right after the wrapped
        ' paragraph.
        Sheet(Index + 1, 1).Value = "    根据《中华人民共和国行政许可法》,《中华人民共和国银行"
        Sheet(Index + 2, 1).Value = "业监督管理法》,《中国银行业监督管理委员会农村中小金融机构"
        Sheet(Index + 3, 1).Value = "行政许可事项实施办法》等规定,你社需在三个月内一次性向我局"
        Sheet(Index + 4, 1).Value = "补充以下申请材料:"
        Sheet(Index + 5, 1).Value = "    一," & R("补正1") & "."
        ' Index moves to the row of item one so that optional items two and three follow it
        ' without gaps.
        Index = Index + 5
        ' Under text comparison any non-empty string sorts after "", so an item is written only
        ' when its field has text. If 补正2 is empty and 补正3 is not, item three takes the row right
        ' after item one but keeps its label 三.
        If R("补正2") > "" Then
            Index = Index + 1
            Sheet(Index, 1).Value = "    二," & R("补正2") & "."
        End If
        If R("补正3") > "" Then
            Index = Index + 1
            Sheet(Index, 1).Value = "    三," & R("补正3") & "."
        End If

        ' The closing lines are placed relative to the last item row, so they move up one or two
        ' rows when optional items are missing.
        Sheet(Index + 1, 1).Value = "    你社未在补正通知书发出之日起三个月内提交补充材料的,我"
        Sheet(Index + 2, 1).Value = "局对此行政事项将不予受理."
        Sheet(Index + 3, 1).Value = "    特此通知"
        Sheet(Index + 5, 1).Value = "           " & R("使用单位")
        Sheet(Index + 6, 1).Value = "                        " & Format(R("补正日期"), "yyyy年M月d日")


        ExcelBook.Build()
        ExcelBook.Save(GlobalProperties.ProjectPath & "Results\机构补正.xls")
        ' The same per-sheet random-password protection is applied as in the termination request.
        If OperRow("注册") = "n" Then
            Dim App As New Microsoft.Office.Interop.Excel.Application
            Dim Book As Microsoft.Office.Interop.Excel.Workbook
            Book = App.Workbooks.Open(GlobalProperties.ProjectPath & "Results\机构补正.xls")
            ' 连续对各个工作表设置保护密码
            For Each tSheet As Microsoft.Office.Interop.Excel.Worksheet In Book.Worksheets
                Dim strPwd As String = Rand.NextString(12)
                tSheet.Protect(Password:=strPwd)
            Next
            Book.Save()
            App.Quit()
        End If

        Dim ps As New Process
        ps.File = GlobalProperties.ProjectPath & "Results\机构补正.xls"
        ps.Start()
    End Sub

    ''' <summary>
    ''' 单击董[高管返回]按钮时发生
    ''' </summary>
    Public Sub Click_70b1b6e8(ByVal e As Foxtable.ControlEventArgs)
        With Tables("高管库")
            ' Moves the 高管库 selection back by one row.
            .Position -= 1
        End With
    End Sub

    ''' <summary>
    ''' 单击[设定]按钮时发生
    ''' </summary>
    Public Sub Click_714a68bb(ByVal e As Foxtable.ControlEventArgs)
        Dim R As Row = Tables("数据").Current
        ' 任职状态意见表 holds one character per option. Characters 0 through 14 go to ComboBox1 through
        ' ComboBox15 in that order.
        Dim ss As String = R("任职状态意见表")
        If R.IsNull("任职状态意见表") Then
            Exit Sub
        End If
        Dim com1 As WinForm.ComboBox = Forms("任职状态意见表").Controls("ComboBox1")
        Dim com2 As WinForm.ComboBox = Forms("任职状态意见表").Controls("ComboBox2")
        Dim com3 As WinForm.ComboBox = Forms("任职状态意见表").Controls("ComboBox3")
        Dim com4 As WinForm.ComboBox = Forms("任职状态意见表").Controls("ComboBox4")
        Dim com5 As WinForm.ComboBox = Forms("任职状态意见表").Controls("ComboBox5")
        Dim com6 As WinForm.ComboBox = Forms("任职状态意见表").Controls("ComboBox6")
        Dim com7 As WinForm.ComboBox = Forms("任职状态意见表").Controls("ComboBox7")
        Dim com8 As WinForm.ComboBox = Forms("任职状态意见表").Controls("ComboBox8")
        Dim com9 As WinForm.ComboBox = Forms("任职状态意见表").Controls("ComboBox9")
        Dim com10 As WinForm.ComboBox = Forms("任职状态意见表").Controls("ComboBox10")
        Dim com11 As WinForm.ComboBox = Forms("任职状态意见表").Controls("ComboBox11")
        Dim com12 As WinForm.ComboBox = Forms("任职状态意见表").Controls("ComboBox12")
        Dim com13 As WinForm.ComboBox = Forms("任职状态意见表").Controls("ComboBox13")
        Dim com14 As WinForm.ComboBox = Forms("任职状态意见表").Controls("ComboBox14")
        Dim com15 As WinForm.ComboBox = Forms("任职状态意见表").Controls("ComboBox15")

        ' Substring throws ArgumentOutOfRangeException when the text has fewer than 15 characters,
        ' so a shorter value stops the handler after filling only the first boxes.
        com1.Value = ss.Substring(0, 1)
        com2.Value = ss.Substring(1, 1)
        com3.Value = ss.Substring(2, 1)
        com4.Value = ss.Substring(3, 1)
        com5.Value = ss.Substring(4, 1)
        com6.Value = ss.Substring(5, 1)
        com7.Value = ss.Substring(6, 1)
        com8.Value = ss.Substring(7, 1)
        com9.Value = ss.Substring(8, 1)
        com10.Value = ss.Substring(9, 1)
        com11.Value = ss.Substring(10, 1)
        com12.Value = ss.Substring(11, 1)
        com13.Value = ss.Substring(12, 1)
        com14.Value = ss.Substring(13, 1)
        com15.Value = ss.Substring(14, 1)

    End Sub

    ''' <summary>
    ''' 单击[[高管][承诺书]]按钮时发生
    ''' </summary>
    Public Sub Click_7200de1f(ByVal e As Foxtable.ControlEventArgs)
        Forms("承诺书").Open(Int32.MaxValue, Int32.MaxValue)
    End Sub

    ''' <summary>
    ''' 单击[计算模板文件Crc]按钮时发生
    ''' </summary>
    Public Sub Click_720617c4(ByVal e As Foxtable.ControlEventArgs)
        ' Each column of 高管文件 names one template file under Template\高管. That file's CRC is
        ' written into the same column of the current row. These are the kind of stored values the
        ' report handlers compare against when 注册 is "n".
        For Each Col As DataCol In DataTables("高管文件").DataCols
            Dim CRC As String
            CRC = EncryptFunction.CRCCheckFile(GlobalProperties.ProjectPath & "Template\高管\" & Col.Name & ".xls")
            Tables("高管文件").Current(Col.Name) = CRC
        Next
    End Sub

    ''' <summary>
    ''' 窗体载入后发生
    ''' </summary>
    Public Sub AfterLoad_73289426(ByVal e As Foxtable.FormEventArgs)
        Tables("设置").Position = 0 '初始化设置表,不然选择申请单位标识就需要从28选到41个选项
    End Sub

End Module
