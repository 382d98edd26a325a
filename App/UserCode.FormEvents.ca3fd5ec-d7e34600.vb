' Handles clicks and focus entry on several forms that work with the 机构 tables. The handlers
' export 机构库 to an encrypted file, add or step through rows in 机构 and 数据, search 机构库 or the
' current table, and fill combo lists from 设置. The two report handlers share one flow: check that
' the template exists, and if the current 报表 row's 注册 is "n", compare the template's CRC with a
' value stored in a file table. They then fill and build the workbook, save it under Results,
' protect every sheet with a random password when 注册 is "n", and open the file. Option Compare
' Text makes the string equality tests below, such as 审核 = "y", ignore case.
Option Compare Text
Imports Foxtable

Partial Public Module UserCode

    Public Sub Click_ca3fd5ec(ByVal e As Foxtable.ControlEventArgs)
        ' Saves pending edits to 机构库 before the Exporter reads that table.
        DataTables("机构库").Save()
        If Not FileSys.DirectoryExists(ProjectPath + "Template") Then
            MessageBox.Show("系统文件被删除或篡改,无法导出数据!", "警告")
            Exit Sub
        End If
        ' A leftover mdb.mdb from an earlier run is removed so the export writes a new file at the
        ' same path.
        If FileSys.FileExists(ProjectPath + "Template\mdb.mdb") Then
            FileSys.DeleteFile(ProjectPath + "Template\mdb.mdb", FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
        End If
        Dim fd As New SaveFileDialog
        fd.Filter = "导出数据|*.jgk"
        If fd.ShowDialog() = DialogResult.OK Then
            ' The data is first written to a plain mdb inside Template, then EncryptFile writes an
            ' encrypted copy to the path the user chose. The plain mdb is then deleted, so only
            ' the encrypted file is left outside the project.
            Dim ex As New Exporter
            ex.SourceTableName = "机构库"    '设置导出的源数据表名
            ex.FilePath = Foxtable.GlobalProperties.ProjectPath + "Template\mdb.mdb"  '设置导出的文件名
            ex.Export()
            EncryptFunction.EncryptFile(ProjectPath + "Template\mdb.mdb", fd.FileName, "foxggad") '导出已经加密过镜像
            If FileSys.FileExists(ProjectPath + "Template\mdb.mdb") Then
                FileSys.DeleteFile(ProjectPath + "Template\mdb.mdb", FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
            End If
            MessageBox.Show("机构更新数据已导出到:" & fd.FileName)
        End If

    End Sub

    Public Sub Click_ca8d33dc(ByVal e As Foxtable.ControlEventArgs)
        ' The approval-feedback form opens only when the current 机构 row's 审核 equals "y". Because
        ' of Option Compare Text, "Y" also passes.
        Dim ro As Row = GlobalProperties.Tables("机构").Current
        If ro("审核") = "y" Then
        Forms("机构设立审批回馈").Open(Integer.MaxValue, Integer.MaxValue)
        Else :messagebox.Show("还未进行审核或审核未能通过,暂时不能审批!","提示") 
        End If
    End Sub

    Public Sub Click_cb263ef1(ByVal e As Foxtable.ControlEventArgs)
Forms("拟任职机构现任高管情况").Close()
    End Sub

    Public Sub Click_cb30664c(ByVal e As Foxtable.ControlEventArgs)
        Dim tb As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox18")
        If tb.Value = Nothing Then
            MessageBox.Show("请输入查询条件!")
            Exit Sub
        End If
        Dim dt As Foxtable.Table = GlobalProperties.CurrentTable
        ' The search starts at the row after RowSel, so each click moves on to the next row whose
        ' 拟任人姓名 matches, in whatever table is current. A result of -1 means no match was found
        ' from that point on.
        Dim index As Integer = dt.Find(tb.Value, dt.RowSel + 1, "拟任人姓名")
        If index > -1 Then
            dt.Position = index
        Else
            MessageBox.Show("无此记录!")
        End If
        dt = Nothing
    End Sub

    Public Sub Click_cbca900d(ByVal e As Foxtable.ControlEventArgs)
Forms("机构设立审批回馈").Open(Integer.MaxValue, Integer.MaxValue)
    End Sub

    Public Sub Click_ccefedd9(ByVal e As Foxtable.ControlEventArgs)
    ' An empty table gets its first row at once. Otherwise a new row is added only when the
    ' current row already has a 编号, so no row can be left without a number. In both branches focus
    ' returns to textbox1.
    If Tables("机构").Rows.Count = 0 Then
    Tables("机构").AddNew
    Else 
    Dim ro as Foxtable.Row = Tables("机构").Current
    If ro("编号") = Nothing  Then
    MessageBox.Show("编号不能为空!","提示")
    e.Form.Controls("textbox1").Select
    else 
         Tables("机构").AddNew
         e.Form.Controls("textbox1").Select 
         end if
    End If
    End Sub

    Public Sub Click_cdca946b(ByVal e As Foxtable.ControlEventArgs)
     Dim ro as Foxtable.Row = Tables("机构").Current
    ' The same 编号 guard as for adding: the cursor cannot leave a row whose 编号 is empty. When 编号 is
    ' filled, the position moves up one row.
    If ro("编号") = Nothing  Then
    MessageBox.Show("编号不能为空!","提示")
    e.Form.Controls("textbox1").Select
    else 
    Tables("机构").Position =Tables("机构").Position -1
    e.Form.Controls("textbox1").Select 
    end if
    End Sub

    Public Sub Click_ce0d1655(ByVal e As Foxtable.ControlEventArgs)
        Dim tb As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox13")
        If tb.Value = Nothing Then
            MessageBox.Show("请输入查询条件!")
            Exit Sub
        End If
        Dim dt As Foxtable.Table = GlobalProperties.Tables("机构库")
        ' Works like the search on 拟任人姓名, but always searches 机构库 on the 许可证号 column, starting
        ' after the selected row.
        Dim index As Integer = dt.Find(tb.Value, dt.RowSel + 1, "许可证号")
        If index > -1 Then
            dt.Position = index
        Else
            MessageBox.Show("无此记录!")
        End If
        dt = Nothing
    End Sub

    Public Sub Click_cf29b97e(ByVal e As Foxtable.ControlEventArgs)
    Dim ro as Foxtable.Row = Tables("机构").Current
    ' Same logic as Click_cdca946b.
    If ro("编号") = Nothing  Then
    MessageBox.Show("编号不能为空!","提示")
    e.Form.Controls("textbox1").Select
    else 
    Tables("机构").Position =Tables("机构").Position -1
    e.Form.Controls("textbox1").Select 
    end if
    End Sub

    Public Sub Click_d08d310e(ByVal e As Foxtable.ControlEventArgs)
        If Not FileSys.FileExists(ProjectPath + "Template\机构\受理.xls") Then
            MessageBox.Show("模板文件不存在!", "提示")
            Exit Sub
        End If
        Dim str, pText As String
        Dim sheet As Foxtable.XLS.Sheet
        Dim preSheet As Foxtable.XLS.Sheet
        Dim tex As Byte()
        Dim pText1 As Byte()
        ' The 报表 row's 注册 decides whether the CRC check and the sheet locking apply. The current
        ' 机构文件 row holds the expected CRC in its 受理 column.
        Dim ro As Foxtable.Row = Tables("报表").Current
        Dim dr2 As Foxtable.Row = GlobalProperties.Tables("机构文件").Current
        If ro("注册") = "n" Then
            If EncryptFunction.CRCCheckFile(ProjectPath + "Template\机构\受理.xls") <> dr2("受理") Then
                MessageBox.Show("模板文件被篡改,生成报表失败!", "报表输出")
                Exit Sub
            End If
        End If
        Dim book As New Foxtable.XLS.Book(ProjectPath + "Template\机构\受理.xls")
        preSheet = book.Sheets("存根")
        Dim row1 As Row = Tables("机构").Current
        ' Cell (10,2) of the 存根 sheet gets the list of documents required for the row's 申请事项. For
        ' any other 申请事项 the cell keeps the template's content.
        If row1("申请事项") = "机构设立" Then preSheet(10, 2).Value = "1,申请文件;2,理事会决议;3,可行性研究报告;4,省,市联社相关批件;5,所属联社近2年的经营管理情况报告;6,主要管理制度和业务授权书;7,拨付营运资金原始凭证的复印件;8,从业人员基本情况及名册;9,营业场所所有权或使用权的证明材料;10,公安,消防部门出具的安全,消防设施合格证明;11,申请人联系方式."
        If row1("申请事项") = "机构更名" Then preSheet(10, 2).Value = "1,申请文件;2,因行政区划变动变更名称的,需要提供行政区划变动文件;3,工商行政管理部门出具的企业名称预先核准通知书;4,申请人联系方式."
        If row1("申请事项") = "机构更址" Then preSheet(10, 2).Value = "1,申请文件;2,拟变更营业场所的所有权或使用权的证明材料;3,公安,消防部门出具的安全,消防设施合格证明;4,申请人联系方式."
        If row1("申请事项") = "机构终止" Then preSheet(10, 2).Value = "1,申请文件;2,董事(理事)会同意机构终止的决议;3,机构终止方案;4,机构终止小组成员名单,简历和职责;5,停止吸收存款公告样式;6,申请人联系方式."
        ' rowNo is increased before every write, so the first line of text lands in row 5.
        Dim rowNo As Short = 4 '行号
        sheet = book.Sheets("通知书")
        str = "    你社《关于" & row1("申请单位") & row1("拟设立机构名称") & row1("申请事项") & "的请示》(" & row1("申请文件编号") & ")收悉."

        ' Splits str into lines of at most 58 bytes in the system default encoding, writing one
        ' line per sheet row. For example, a 130-byte str writes 58 bytes (or 57 after a split
        ' character) to row 5 and leaves 72 bytes. Since 72 is more than 58, the loop runs again
        ' and writes 58 bytes to row 6. The last 14 bytes then pass the check after the Replace
        ' and go to row 7.
        tex = System.Text.Encoding.Default.GetBytes(str.ToCharArray)       '开始将str分段成小于59个字节的字符串
        Dim i As Integer = 0
        Do While True
            If System.Text.Encoding.Default.GetBytes(str).Length <= 58 Then
                rowNo = rowNo + 1
                sheet(rowNo, 1).Value = str '赋值
                Exit Do
            End If
            rowNo = rowNo + 1
            ' A 58-byte cut can fall inside a two-byte character. The decoded text then no longer
            ' occurs in str, so the cut is retried at 57 bytes.
            pText = New String(System.Text.Encoding.Default.GetChars(tex, 0, 58)) '取58个字节转成字符串
            If str.IndexOf(pText) = -1 Then
                pText = New String(System.Text.Encoding.Default.GetChars(tex, 0, 57))   '取57个字节转成字符串
            End If

            sheet(rowNo, 1).Value = pText       '赋值
            ' Removing the chunk from str and re-encoding the rest keeps tex aligned with the text
            ' still to be written.
            str = str.Replace(pText, "")   '将已经取出的字符串内容替换为空
            tex = System.Text.Encoding.Default.GetBytes(str.ToCharArray)  '将剩余已经替换为空的字符串再重新转为Byte数组

            If System.Text.Encoding.Default.GetBytes(str).Length <= 58 Then
                rowNo = rowNo + 1
                sheet(rowNo, 1).Value = str '赋值
                Exit Do
            End If
            ' Caps the loop at 10000 passes, so it stops even if the removal never shortens str.
            i = i + 1   '防止出现死循环
            If i > 10000 Then
                Exit Do
            End If
        Loop


        ' The fixed legal text is split the same way, continuing from the row where the first
        ' paragraph ended.
        Dim str1 As String = "    根据《中华人民共和国行政许可法》,《中华人民共和国银行业监督管理法》,《中国银行业监督管理委员会农村中小金融机构行政许可事项实施办法》等规定,我局从即日起受理你社上述申请."
        pText1 = System.Text.Encoding.Default.GetBytes(str1.ToCharArray)       '开始将str1分段成小于59个字节的字符串
        Dim j As Integer = 0
        Do While True
            If System.Text.Encoding.Default.GetBytes(str1).Length <= 58 Then
                rowNo = rowNo + 1
                sheet(rowNo, 1).Value = str1 '赋值
                Exit Do
            End If
            rowNo = rowNo + 1
            pText = New String(System.Text.Encoding.Default.GetChars(pText1, 0, 58)) '取58个字节转成字符串
            If str1.IndexOf(pText) = -1 Then
                pText = New String(System.Text.Encoding.Default.GetChars(pText1, 0, 57))   '取57个字节转成字符串
            End If

            sheet(rowNo, 1).Value = pText       '赋值
            str1 = str1.Replace(pText, "")   '将已经取出的字符串内容替换为空
            pText1 = System.Text.Encoding.Default.GetBytes(str1.ToCharArray)  '将剩余已经替换为空的字符串再重新转为Byte数组

            If System.Text.Encoding.Default.GetBytes(str1).Length <= 58 Then
                rowNo = rowNo + 1
                sheet(rowNo, 1).Value = str1 '赋值
                Exit Do
            End If
            j = j + 1   '防止出现死循环
            If j > 10000 Then
                Exit Do
            End If
        Loop
        ' The closing line goes one row below the last text row and the date three rows below it.
        ' The date is formatted as year, month and day without leading zeros.
        sheet(rowNo + 1, 1).Value = "    特此通知"
        sheet(rowNo + 3, 1).Value = "                        " & Format(row1("受理日期"), "yyyy年M月d日")
        ' Build is called after all cells are filled; the result then overwrites Results\机构受理.xls.
        book.Build()
        book.Save(ProjectPath + "Results\机构受理.xls")
        If ro("注册") = "n" Then
            ' When 注册 is "n", the saved file is reopened in Excel and each worksheet is protected
            ' with its own random 12-character password. These passwords are not stored anywhere.
            ' The workbook is saved and Excel quits before the file is opened for the user.
            Dim myExcel As New Microsoft.Office.Interop.Excel.ApplicationClass
            Dim myBook As Microsoft.Office.Interop.Excel.Workbook = myExcel.Workbooks.Open(ProjectPath + "Results\机构受理.xls")
            Dim mySheet As Microsoft.Office.Interop.Excel.Worksheet
            Dim myPass As String
            For Each mySheet In myBook.Worksheets
                myPass = Rand.NextString(12)
                mySheet.Protect (myPass)
            Next
            myBook.Save()
            myExcel.Quit()
        End If
        Dim pro As New Foxtable.Process
        pro.File = ProjectPath + "Results\机构受理.xls"
        pro.Start()
    End Sub

    Public Sub Click_d12bbec8(ByVal e As Foxtable.ControlEventArgs)
        ' A Yes answer deletes the current 机构 row and saves the table at once, which is why the
        ' prompt warns that the deletion cannot be undone.
        Dim d As DialogResult = MessageBox.Show("删除记录后将无法恢复,确定删除吗?", "删除确认", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If d = DialogResult.Yes Then
            GlobalProperties.Tables("机构").Current.Delete()   '删除记录
            DataTables("机构").Save()
        End If
    End Sub

    Public Sub Click_d2ef8208(ByVal e As Foxtable.ControlEventArgs)
        With Tables("数据")
            ' Moves the 数据 table's cursor up one row.
            .Position -= 1
        End With
    End Sub

    Public Sub Enter_d3509cf6(ByVal e As Foxtable.ControlEventArgs)
        ' The list is rebuilt each time the control gets focus, so changes made in 设置 appear the
        ' next time the field is entered. The values come from the 政治面貌 column of 设置.
        Dim b As Foxtable.WinForm.ComboBox = Forms("家庭成员").Controls("textBox9")
        b.ComboList = DataTables("设置").GetComboListString("政治面貌", "", "")
    End Sub

    Public Sub Enter_d3619376(ByVal e As Foxtable.ControlEventArgs)
        Dim b As Foxtable.WinForm.ComboBox = Forms("报告制数据").Controls("ComboBox5")
        b.ComboList = DataTables("设置").GetComboListString("政治面貌", "", "")
    End Sub

    Public Sub Enter_d3a32ad4(ByVal e As Foxtable.ControlEventArgs)
        Dim b As Foxtable.WinForm.ComboBox = Forms("高管维护").Controls("ComboBox3")
        ' Same refresh on entry, taking values from the 学历 column of 设置.
        b.ComboList = DataTables("设置").GetComboListString("学历", "", "")
    End Sub

    Public Sub Click_d3de9766(ByVal e As Foxtable.ControlEventArgs)
        With Tables("数据")
            .Position -= 1
        End With
    End Sub

    Public Sub Enter_d5d4fdf1(ByVal e As Foxtable.ControlEventArgs)
        Dim b As Foxtable.WinForm.ComboBox = Forms("报告制数据").Controls("ComboBox9")
        ' Same refresh on entry, taking values from the 职务 column of 设置.
        b.ComboList = DataTables("设置").GetComboListString("职务", "", "")
    End Sub

    Public Sub Click_d7e34600(ByVal e As Foxtable.ControlEventArgs)
        If Not FileSys.FileExists(ProjectPath + "Template\高管\机构高管.xls") Then
            MessageBox.Show("模板文件不存在!", "提示")
            Exit Sub
        End If
        Dim ro As Foxtable.Row = Tables("报表").Current
        Dim dr2 As Foxtable.Row = GlobalProperties.Tables("高管文件").Current
        If ro("注册") = "n" Then
            If EncryptFunction.CRCCheckFile(ProjectPath + "Template\高管\机构高管.xls") <> dr2("机构高管") Then
                MessageBox.Show("模板文件被篡改,生成报表失败!", "报表输出")
                Exit Sub
            End If
        End If
        Dim cm As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox1")
        If cm.Value = Nothing Then
            MessageBox.Show("请选择单位!", "提示")
            Exit Sub
        End If
        ' Reloads 机构库 with only the rows whose 申请单位 equals the chosen unit, so the report is built
        ' from that unit's records. Single quotes in the value are doubled so it stays inside the
        ' quoted literal.
        Foxtable.GlobalProperties.DataTables("机构库").LoadFilter = "[申请单位]='" & CStr(cm.Value).Replace("'", "''") & "'"
        Foxtable.GlobalProperties.DataTables("机构库").Load(True)
        Dim myBook As New Foxtable.XLS.Book(ProjectPath + "Template\高管\机构高管.xls")
        Dim fileName As String = ProjectPath + "Results\机构高管统计.xls"
        Dim sheet As Foxtable.XLS.Sheet = myBook.Sheets("机构")
        sheet(2, 1).Value = "单位:" & cm.Value
        myBook.Build()
        ' After Build, the 高管 sheet is removed, so the saved file holds only the remaining sheets.
        myBook.Sheets.remove("高管")
        myBook.save(fileName)
        If ro("注册") = "n" Then
            Dim myExcel As New Microsoft.Office.Interop.Excel.ApplicationClass
            Dim myBook1 As Microsoft.Office.Interop.Excel.Workbook = myExcel.Workbooks.Open(ProjectPath + "Results\机构高管统计.xls")
            Dim mySheet As Microsoft.Office.Interop.Excel.Worksheet
            Dim myPass As String
            For Each mySheet In myBook1.Worksheets
                myPass = Rand.NextString(12)
                mySheet.Protect (myPass)
            Next
            myBook1.Save()
            myExcel.Quit()
        End If
        Dim pro As New Foxtable.Process
        pro.File = fileName
        pro.Start()
        ' Clearing LoadFilter and reloading brings back every 机构库 row, undoing the filter applied
        ' for the report.
        Foxtable.GlobalProperties.DataTables("机构库").LoadFilter = ""
        Foxtable.GlobalProperties.DataTables("机构库").Load(True)
    End Sub

End Module
