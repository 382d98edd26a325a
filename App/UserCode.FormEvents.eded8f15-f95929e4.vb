' Event handlers for Foxtable forms and buttons, sharing state only through GlobalProperties
' tables, forms and Vars. Some copy form controls into the current 数据 row or back. Some search the
' current table and move to the next match. Two fill Excel templates: they check the template's
' CRC, wrap a long paragraph into sheet rows by byte length, save into Results, optionally protect
' every sheet through Excel interop, then open the file. The load and close handlers set and clear
' the 机构 filter. Option Compare Text makes string comparisons such as drReport("注册") = "n"
' case-insensitive.
Option Compare Text
Imports System.Windows.Forms
Imports Foxtable

Partial Public Module UserCode

    ''' <summary>
    ''' Packs four groups of five controls into the 成员1 to 成员4 columns of the current 数据 row, then
    ''' closes 家庭成员. The relation controls are ComboBoxes even though they are named TextBox4,
    ''' TextBox9, TextBox14 and TextBox19.
    ''' </summary>
    Public Sub Click_eded8f15(ByVal e As Foxtable.ControlEventArgs)

        Dim dr As Foxtable.Row = GlobalProperties.Tables("数据").Current
        Dim tbName As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox1")
        Dim tbSex As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox2")
        Dim tbNation As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox3")
        Dim tbRelation As Foxtable.WinForm.ComboBox = e.Form.Controls("TextBox4")
        Dim tbWork As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox5")
        Dim tbName1 As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox6")
        Dim tbSex1 As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox7")
        Dim tbNation1 As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox8")
        Dim tbRelation1 As Foxtable.WinForm.ComboBox = e.Form.Controls("TextBox9")
        Dim tbWork1 As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox10")
        Dim tbName2 As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox11")
        Dim tbSex2 As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox12")
        Dim tbNation2 As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox13")
        Dim tbRelation2 As Foxtable.WinForm.ComboBox = e.Form.Controls("TextBox14")
        Dim tbWork2 As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox15")
        Dim tbName3 As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox16")
        Dim tbSex3 As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox17")
        Dim tbNation3 As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox18")
        Dim tbRelation3 As Foxtable.WinForm.ComboBox = e.Form.Controls("TextBox19")
        Dim tbWork3 As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox20")

        ' Each column gets five fields joined by "|" in the order name, sex, nation, relation,
        ' work. Empty controls still leave their separators, so an all-empty group is stored as
        ' "||||".
        dr("成员1") = tbName.Value & "|" & tbSex.Value & "|" & tbNation.Value & "|" & tbRelation.Value & "|" & tbWork.Value
        dr("成员2") = tbName1.Value & "|" & tbSex1.Value & "|" & tbNation1.Value & "|" & tbRelation1.Value & "|" & tbWork1.Value
        dr("成员3") = tbName2.Value & "|" & tbSex2.Value & "|" & tbNation2.Value & "|" & tbRelation2.Value & "|" & tbWork2.Value
        dr("成员4") = tbName3.Value & "|" & tbSex3.Value & "|" & tbNation3.Value & "|" & tbRelation3.Value & "|" & tbWork3.Value

        ' The form is closed only after all four columns are written.
        GlobalProperties.Forms("家庭成员").Close()
    End Sub

    ''' <summary>
    ''' Fills the rename-application template from the current 机构 row, saves it as
    ''' Results\机构更名申请.xls and opens it.
    ''' </summary>
    Public Sub Click_eec21d45(ByVal e As Foxtable.ControlEventArgs)

        ' Stops before reading any table if the template is absent.
        If Not GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath & "Template\机构\更名申请.xls") Then
            MessageBox.Show("模板文件不存在!", "提示")
            Return
        End If

        Dim drReport As Foxtable.Row = GlobalProperties.Tables("报表").Current
        Dim dr1 As Foxtable.Row = GlobalProperties.Tables("机构文件").Current
        '检查模版文件是否被动过
        If drReport("注册") = "n" Then
            ' Runs only when 注册 is "n". The template's CRC must equal the value stored in the 更名申请
            ' column of the current 机构文件 row, and a mismatch aborts before anything is written.
            If Foxtable.EncryptFunction.CRCCheckFile(GlobalProperties.ProjectPath & "Template\机构\更名申请.xls") <> dr1("更名申请") Then
                MessageBox.Show("模板文件被篡改,生成报表失败!", "报表输出")
                Return
            End If
        End If
        Dim book As New Foxtable.XLS.Book(GlobalProperties.ProjectPath & "Template\机构\更名申请.xls")
        Dim dr As Foxtable.Row = GlobalProperties.Tables("机构").Current
        ' Starts at 2 because rows 1 and 2 hold the title and addressee, and the loop increments
        ' before each write, so the body begins at row 3.
        Dim rowindex As Int16 = 2
        Dim sht As Foxtable.XLS.Sheet
        Dim str As String
        sht = book.Sheets("申请")
        sht(1, 1).Value = "关于" & dr("申请单位") & dr("拟设立机构名称") & "变更名称的请示"
        sht(2, 1).Value = dr("使用单位") & ":"
        str = "    为使营业网点名称规范化,便于日常管理,经" & dr("申请单位") & "党委办公会议研究决定,拟将" & dr("申请单位") & dr("拟设立机构名称") & "变更为" & dr("申请单位") & dr("变更后名称") & "."
        ' Lengths are measured in bytes of the system default encoding, so a character that
        ' encodes to two bytes counts as two toward the 58-byte row limit.
        Dim bt() As Byte = System.Text.Encoding.Default.GetBytes(str.ToCharArray)
        Dim strtemp As String
        Dim i As Integer = 0
        'i<10000 跳出死循环
        While i <= 10000
            If System.Text.Encoding.Default.GetBytes(str).Length <= 58 Then
                rowindex = rowindex + 1
                sht(rowindex, 1).Value = str
                Exit While
            Else
                rowindex = rowindex + 1
                ' Decodes the first 58 bytes. If that cut splits a multi-byte character, the
                ' decoded chunk no longer matches the start of str, IndexOf returns -1, and 57
                ' bytes are taken instead.
                strtemp = New String(System.Text.Encoding.Default.GetChars(bt, 0, 58))
                If str.IndexOf(strtemp) = -1 Then
                    strtemp = New String(System.Text.Encoding.Default.GetChars(bt, 0, 57))
                End If
                sht(rowindex, 1).Value = strtemp
                ' Replace removes the chunk text from str, every occurrence of it, so the next
                ' pass works on what is left.
                str = str.Replace(strtemp, "")
                ' The byte buffer is rebuilt from the shortened string so the next 58-byte slice
                ' starts at the remainder.
                bt = System.Text.Encoding.Default.GetBytes(str.ToCharArray)
                ' A remainder that fits goes on the following row and ends the loop. An empty
                ' remainder still writes an empty cell.
                If System.Text.Encoding.Default.GetBytes(str).Length <= 58 Then
                    rowindex = rowindex + 1
                    sht(rowindex, 1).Value = str
                    Exit While
                End If
            End If
            i = i + 1
        End While

        ' The closing lines are placed relative to the last body row, leaving row rowindex+2
        ' blank.
        sht(rowindex + 1, 1).Value = "    以上事项,提呈" & dr("使用单位简称") & "行政许可."
        sht(rowindex + 3, 1).Value = "                   " & dr("申请单位")
        sht(rowindex + 4, 1).Value = "                        " & Format(dr("申请日期"), "yyyy年M月d日")

        ' Build must run before Save; the output overwrites any earlier file at the same path.
        book.Build()
        book.Save(GlobalProperties.ProjectPath & "Results\机构更名申请.xls")

        ' Same 注册 test as the CRC check: each sheet of the saved file is reopened in Excel and
        ' protected.
        If drReport("注册") = "n" Then
            Dim xlsApp As Microsoft.Office.Interop.Excel.Application
            Dim xlsbook As Microsoft.Office.Interop.Excel.Workbook
            Dim pwd As String
            Dim xlsWorksheet As Microsoft.Office.Interop.Excel.Worksheet
            xlsApp = New Microsoft.Office.Interop.Excel.Application
            xlsbook = xlsApp.Workbooks.Open(GlobalProperties.ProjectPath & "Results\机构更名申请.xls")
            For Each xlsWorksheet In xlsbook.Worksheets
                ' A fresh 12-character random password is used per sheet and is not stored
                ' anywhere.
                pwd = Foxtable.Rand.NextString(12)
                xlsWorksheet.Protect(pwd)
            Next
            ' Saves the protected workbook in place, then Quit ends the Excel instance started
            ' above.
            xlsbook.Save()
            xlsApp.Quit()
        End If

        ' Opens the result with whatever program the system associates with .xls.
        Dim prs As New Foxtable.Process
        prs.File = GlobalProperties.ProjectPath & "Results\机构更名申请.xls"
        prs.Start()
    End Sub

    ''' <summary>
    ''' Searches the 编号 column of the current table for TextBox5's value, starting at the row after
    ''' the selection, so repeated clicks step to later matches.
    ''' </summary>
    Public Sub Click_efe579c7(ByVal e As Foxtable.ControlEventArgs)
        Dim tb As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox5")
        ' An empty textbox also compares equal to Nothing, so blank input stops here too.
        If tb.Value = Nothing Then
            MessageBox.Show("请输入查询条件!")
            Exit Sub
        End If
        Dim index As Integer
        With GlobalProperties.CurrentTable
            index = .Find(tb.Value, .RowSel + 1, "编号", False, False, True)
            ' Find returns -1 when nothing matches, and the position is then left unchanged.
            If index > -1 Then
                .Position = index
            Else
                MessageBox.Show("无此记录!")
            End If
        End With
    End Sub

    ''' <summary>
    ''' Spreads the 任职状态意见表 string of the current 数据 row over ComboBox1 to ComboBox15 of that form,
    ''' one character each. A null value leaves the combos untouched.
    ''' </summary>
    Public Sub Click_f09d198a(ByVal e As Foxtable.ControlEventArgs)
        Dim dr As Foxtable.Row = GlobalProperties.Tables("数据").Current
        Dim myvalue As String = dr("任职状态意见表")
        If dr.IsNull("任职状态意见表") Then
        Else
            Dim combo1 As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox1")
            Dim combo2 As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox2")
            Dim combo3 As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox3")
            Dim combo4 As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox4")
            Dim combo5 As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox5")
            Dim combo6 As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox6")
            Dim combo7 As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox7")
            Dim combo8 As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox8")
            Dim combo9 As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox9")
            Dim combo10 As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox10")
            Dim combo11 As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox11")
            Dim combo12 As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox12")
            Dim combo13 As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox13")
            Dim combo14 As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox14")
            Dim combo15 As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox15")

            ' Character n, counted from 0, goes to ComboBox n+1; with "10…", ComboBox1 gets "1"
            ' and ComboBox2 gets "0". A string shorter than 15 characters makes Substring throw.
            combo1.Value = myvalue.Substring(0, 1)
            combo2.Value = myvalue.Substring(1, 1)
            combo3.Value = myvalue.Substring(2, 1)
            combo4.Value = myvalue.Substring(3, 1)
            combo5.Value = myvalue.Substring(4, 1)
            combo6.Value = myvalue.Substring(5, 1)
            combo7.Value = myvalue.Substring(6, 1)
            combo8.Value = myvalue.Substring(7, 1)
            combo9.Value = myvalue.Substring(8, 1)
            combo10.Value = myvalue.Substring(9, 1)
            combo11.Value = myvalue.Substring(10, 1)
            combo12.Value = myvalue.Substring(11, 1)
            combo13.Value = myvalue.Substring(12, 1)
            combo14.Value = myvalue.Substring(13, 1)
            combo15.Value = myvalue.Substring(14, 1)

        End If
    End Sub

    ''' <summary>
    ''' Deletes the current 数据 row only after the user answers Yes.
    ''' </summary>
    Public Sub Click_f0c20d34(ByVal e As Foxtable.ControlEventArgs)
        Dim id As System.Windows.Forms.DialogResult = MessageBox.Show("删除记录后将无法恢复,确定删除吗?", "删除确认", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If id = Windows.Forms.DialogResult.Yes Then
            GlobalProperties.Tables("数据").Current.Delete()
            ' Saving the DataTable right away writes the deletion to the data source.
            GlobalProperties.DataTables("数据").Save()
        Else
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' On load, limits 机构 to 机构设立 entries, records that choice in the current 报表 row, focuses
    ''' textbox1 and sets the daorushibie variable.
    ''' </summary>
    Public Sub AfterLoad_f1907ac8(ByVal e As Foxtable.FormEventArgs)

        ' The filter is cleared first, then replaced.
        GlobalProperties.Tables("机构").Filter = ""
        GlobalProperties.Tables("机构").Filter = "[申请事项] ='机构设立'"
        Dim dr As Foxtable.Row = GlobalProperties.Tables("报表").Current
        dr("机构审批") = "机构设立"
        e.Form.Controls("textbox1").Select()
        GlobalProperties.Vars("daorushibie") = "sjlr"
    End Sub

    ''' <summary>
    ''' On close, deletes every 机构 row whose 编号 is null, then removes the filter. DeleteFor runs on
    ''' the DataTable, so rows hidden by the filter are included.
    ''' </summary>
    Public Sub AfterClose_f1907ac8(ByVal e As Foxtable.FormEventArgs)

        GlobalProperties.DataTables("机构").DeleteFor("编号 is null")
        GlobalProperties.Tables("机构").Filter = ""
    End Sub

    ''' <summary>
    ''' Same as the 机构设立 load handler, but for 机构更名.
    ''' </summary>
    Public Sub AfterLoad_f19508b1(ByVal e As Foxtable.FormEventArgs)
        GlobalProperties.Tables("机构").Filter = ""
        GlobalProperties.Tables("机构").Filter = "[申请事项] ='机构更名'"
        Dim dr As Foxtable.Row = GlobalProperties.Tables("报表").Current
        dr("机构审批") = "机构更名"
        e.Form.Controls("textbox1").Select()
        GlobalProperties.Vars("daorushibie") = "sjlr"
    End Sub

    ''' <summary>
    ''' Same cleanup as the other close handler: 编号-less 机构 rows are deleted and the filter is
    ''' removed.
    ''' </summary>
    Public Sub AfterClose_f19508b1(ByVal e As Foxtable.FormEventArgs)

        GlobalProperties.DataTables("机构").DeleteFor("编号 is null")
        GlobalProperties.Tables("机构").Filter = ""
    End Sub

    ''' <summary>
    ''' Copies the three 奖罚情况 columns of the current 数据 row into TextBox1 to TextBox3 when the form
    ''' loads.
    ''' </summary>
    Public Sub AfterLoad_f2034586(ByVal e As Foxtable.FormEventArgs)

        Dim drdata As Foxtable.Row = GlobalProperties.Tables("数据").Current
        Dim tb1 As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox1")
        Dim tb2 As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox2")
        Dim tb3 As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox3")

        tb1.Value = drdata("奖罚情况1")
        tb2.Value = drdata("奖罚情况2")
        tb3.Value = drdata("奖罚情况3")
    End Sub

    ''' <summary>
    ''' Builds the 业务台帐 template without a CRC check or protection, and keeps only the sheets other
    ''' than 更名, 更址 and 终止.
    ''' </summary>
    Public Sub Click_f2ff9a1d(ByVal e As Foxtable.ControlEventArgs)
        Dim book As Foxtable.XLS.Book
        book = New Foxtable.XLS.Book(GlobalProperties.ProjectPath & "Template\机构\业务台帐.xls")
        book.Build()
        ' The sheets are removed after Build, so they are dropped from the saved output.
        book.Sheets.Remove("更名")
        book.Sheets.Remove("更址")
        book.Sheets.Remove("终止")
        book.Save(GlobalProperties.ProjectPath & "Results\机构业务台帐.xls")
        Dim prs As New Foxtable.Process
        prs.File = GlobalProperties.ProjectPath & "Results\机构业务台帐.xls"
        prs.Start()
    End Sub

    Public Sub Click_f4730d7c(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("拟任人简历").Open()
    End Sub

    ''' <summary>
    ''' Same 编号 search as the TextBox5 handler, reading TextBox18.
    ''' </summary>
    Public Sub Click_f4e8071a(ByVal e As Foxtable.ControlEventArgs)
        Dim tb As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox18")
        If tb.Value = Nothing Then
            MessageBox.Show("请输入查询条件!")
            Exit Sub
        End If
        Dim index As Integer
        With GlobalProperties.CurrentTable
            index = .Find(tb.Value, .RowSel + 1, "编号", False, False, True)
            If index > -1 Then
                .Position = index
            Else
                MessageBox.Show("无此记录!")
            End If
        End With

    End Sub

    Public Sub Click_f5258a07(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("更新确认").Close()
    End Sub

    ''' <summary>
    ''' Requires the current 机构 row to have a 编号, then searches the 申请单位 column of the current
    ''' table, which need not be 机构.
    ''' </summary>
    Public Sub Click_f562ef64(ByVal e As Foxtable.ControlEventArgs)
        Dim dr As Foxtable.Row = GlobalProperties.Tables("机构").Current
        If dr("编号") = Nothing Then
            MessageBox.Show("编号不能为空!", "提示")
            Exit Sub
        End If
        Dim tb As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox8")
        If tb.Value = Nothing Then
            MessageBox.Show("请输入查询条件!")
            Exit Sub
        End If

        Dim index As Integer
        With GlobalProperties.CurrentTable
            ' The search starts below the selected row, so repeated clicks move to later matches.
            index = .Find(tb.Value, .RowSel + 1, "申请单位", False, False, True)
            If index > -1 Then
                .Position = index
            Else
                MessageBox.Show("无此记录!")
            End If
        End With
    End Sub

    Public Sub Click_f7c6c347(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("安保条件表").Close()
    End Sub

    ''' <summary>
    ''' Builds the acceptance notice from the current 数据 row through the same check, wrap, save,
    ''' protect and open steps as the rename application. The template is 高管\受理.xls and the CRC
    ''' comes from the 受理 column of 高管文件.
    ''' </summary>
    Public Sub Click_f95929e4(ByVal e As Foxtable.ControlEventArgs)
        If Not GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath & "Template\高管\受理.xls") Then
            MessageBox.Show("模板文件不存在!", "提示")
            Return
        End If
        Dim drReport As Foxtable.Row = GlobalProperties.Tables("报表").Current
        Dim dr1 As Foxtable.Row = GlobalProperties.Tables("高管文件").Current
        '检查模版文件是否被动过
        If drReport("注册") = "n" Then
            If Foxtable.EncryptFunction.CRCCheckFile(GlobalProperties.ProjectPath & "Template\高管\受理.xls") <> dr1("受理") Then
                MessageBox.Show("模板文件被篡改,生成报表失败!", "报表输出")
                Return
            End If
        End If
        Dim book As New Foxtable.XLS.Book(GlobalProperties.ProjectPath & "Template\高管\受理.xls")
        Dim dr As Foxtable.Row = GlobalProperties.Tables("数据").Current
        ' Starts at 4, so the wrapped body begins on row 5, below the template's fixed header
        ' rows.
        Dim rowindex As Int16 = 4
        Dim sht As Foxtable.XLS.Sheet
        Dim str As String

        sht = book.Sheets("通知书")
        str = "    你社《关于对" & dr("拟任人姓名") & "同志进行任职资格审查的请示》(" & dr("申请文号") & ")收悉.根据《中华人民共和国行政许可法》,《中华人民共和国银行业监督管理法》,《中华人民共和国商业银行法》以及《中国银行业监督管理委员会农村中小金融机构行政许可事项实施办法》等规定,我局从即日起受理你社上述申请."

        ' Byte lengths again use the default encoding, with the same 58-byte limit and 57-byte
        ' fallback.
        Dim bt() As Byte = System.Text.Encoding.Default.GetBytes(str.ToCharArray)
        Dim strtemp As String
        Dim i As Integer = 0
        'i<10000 跳出死循环
        While i <= 10000
            If System.Text.Encoding.Default.GetBytes(str).Length <= 58 Then
                rowindex = rowindex + 1
                sht(rowindex, 1).Value = str
                Exit While
            Else
                rowindex = rowindex + 1
                strtemp = New String(System.Text.Encoding.Default.GetChars(bt, 0, 58))
                If str.IndexOf(strtemp) = -1 Then
                    strtemp = New String(System.Text.Encoding.Default.GetChars(bt, 0, 57))
                End If
                sht(rowindex, 1).Value = strtemp
                str = str.Replace(strtemp, "")
                bt = System.Text.Encoding.Default.GetBytes(str.ToCharArray)
                If System.Text.Encoding.Default.GetBytes(str).Length <= 58 Then
                    rowindex = rowindex + 1
                    sht(rowindex, 1).Value = str
                    Exit While
                End If
            End If
            i = i + 1
        End While
        ' The closing and date lines follow the last body row, with one blank row between them.
        sht(rowindex + 1, 1).Value = "    特此通知"
        sht(rowindex + 3, 1).Value = "                        " & Format(dr("受理日期"), "yyyy年M月d日")

        book.Build()
        book.Save(GlobalProperties.ProjectPath & "Results\受理材料.xls")

        ' Protects each sheet of Results\受理材料.xls with an unsaved random password when 注册 is "n".
        If drReport("注册") = "n" Then
            Dim xlsApp As Microsoft.Office.Interop.Excel.Application
            Dim xlsbook As Microsoft.Office.Interop.Excel.Workbook
            Dim pwd As String
            Dim xlsWorksheet As Microsoft.Office.Interop.Excel.Worksheet
            xlsApp = New Microsoft.Office.Interop.Excel.Application
            xlsbook = xlsApp.Workbooks.Open(GlobalProperties.ProjectPath & "Results\受理材料.xls")
            For Each xlsWorksheet In xlsbook.Worksheets
                pwd = Foxtable.Rand.NextString(12)
                xlsWorksheet.Protect(pwd)
            Next
            xlsbook.Save()
            xlsApp.Quit()
        End If
        ' Opens the saved notice with the associated program.
        Dim prs As New Foxtable.Process
        prs.File = GlobalProperties.ProjectPath & "Results\受理材料.xls"
        prs.Start()
    End Sub

End Module
