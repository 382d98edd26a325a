' These handlers serve Foxtable forms working on the 机构, 报表, 数据 and file-record tables, using the
' current row and position of each table. Report buttons fill an Excel template from the Template
' folder, save it under Results and open it. When the current 报表 row has 注册 equal to "n" (Option
' Compare Text makes "N" match too), the template's CRC must first equal a value stored in a
' file-record row. The saved sheets are then locked through Excel interop. Other handlers step or
' search table positions, open named forms, preview an image for printing, export one record as an
' encrypted file, or validate 编号 for uniqueness.
Option Compare Text
Imports System
Imports System.Data
Imports System.Math
Imports System.Windows.Forms
Imports Foxtable
Imports Foxtable.Interface
Imports Microsoft.Office.Interop.Excel
Imports Foxtable.WinForm

Partial Public Module UserCode

#Region "按钮Button2的Click事件"
    '在此处写代码，或者按下F1查看帮助
    Public Sub Click_e16e04d6(ByVal e As Foxtable.ControlEventArgs)
        Dim mBook As New Foxtable.XLS.Book(GlobalProperties.ProjectPath & "Template\机构\业务台帐.xls")

        mBook.Build()
        ' The sheets are removed after Build, so the template is processed whole and only the
        ' saved ledger lacks the 设立, 更名 and 终止 sheets.
        mBook.Sheets.Remove("设立")
        mBook.Sheets.Remove("更名")
        mBook.Sheets.Remove("终止")
        mBook.Save(GlobalProperties.ProjectPath & "Results\机构业务台帐.xls")

        ' Starting a process on the saved path opens the workbook in whatever program is
        ' associated with .xls files.
        Dim mPs As New Process
        mPs.File = GlobalProperties.ProjectPath & "Results\机构业务台帐.xls"
        mPs.Start()

    End Sub

#End Region

#Region "按钮Button6的Click事件"
    '在此处写代码，或者按下F1查看帮助
    Public Sub Click_e1ddd7ae(ByVal e As Foxtable.ControlEventArgs)
        Dim cRow As Row
        cRow = GlobalProperties.Tables("机构").Current
        ' An empty or null 编号 blocks moving on. Focus goes back to textbox1 in both branches so
        ' entry can continue.
        If cRow.Item("编号") = Nothing Then
            MessageBox.Show("编号不能为空!", "提示")
            e.Form.Controls("textbox1").Select()
        Else
            GlobalProperties.Tables("机构").Position += 1
            e.Form.Controls("textbox1").Select()

        End If
    End Sub

#End Region

#Region "按钮Button7的Click事件"
    '在此处写代码，或者按下F1查看帮助
    Public Sub Click_e24b8ae0(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Tables("机构").Position += 1
    End Sub

#End Region

#Region "按钮Button11的Click事件"
    '在此处写代码，或者按下F1查看帮助
    Public Sub Click_e2adce8e(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("机构终止方案").Open()
    End Sub

#End Region
#Region "按钮Button15的Click事件"
    '在此处写代码，或者按下F1查看帮助
    Public Sub Click_e8012932(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("离任审计表").Open()
    End Sub

#End Region

#Region "按钮Button640的Click事件"
    '在此处写代码，或者按下F1查看帮助
    Public Sub Click_e2c81132(ByVal e As Foxtable.ControlEventArgs)
        If Not GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath & "Template\高管\报告制高管批复.xls") Then
            MessageBox.Show("模板文件不存在!", "提示")
            Return
        End If
        Dim cRow As Row
        Dim mBook As XLS.Book, fRow As Row
        cRow = GlobalProperties.Tables("报表").Current
        fRow = GlobalProperties.Tables("高管文件").Current

        ' This gate and the one after saving read the same 注册 value. Unregistered use gets both
        ' the CRC check and the sheet locking, and registered use gets neither.
        If cRow.Item("注册") = "n" Then
            ' The CRC is compared with the column named after the template in the current 高管文件
            ' row. A mismatch returns before any output file is written.
            If EncryptFunction.CRCCheckFile(GlobalProperties.ProjectPath & "Template\高管\报告制高管批复.xls") <> fRow.Item("报告制高管批复") Then
                MessageBox.Show("模板文件被篡改,生成报表失败!", "报表输出")
                Return
            End If
        End If
        mBook = New XLS.Book(GlobalProperties.ProjectPath & "Template\高管\报告制高管批复.xls")
        mBook.Build()
        mBook.Save(GlobalProperties.ProjectPath & "Results\高管批复材料.xls")


        ' The saved file is reopened through Excel interop so each worksheet can be protected with
        ' its own fresh 12-character random password. The passwords are not stored anywhere in
        ' this code.
        If cRow.Item("注册") = "n" Then
            Dim myWorkbook As Microsoft.Office.Interop.Excel.Workbook
            Dim app As Microsoft.Office.Interop.Excel.Application
            app = New Microsoft.Office.Interop.Excel.Application
            myWorkbook = app.Workbooks.Open(GlobalProperties.ProjectPath & "Results\高管批复材料.xls")
            Dim s As String
            For Each ws As Worksheet In myWorkbook.Worksheets
                s = Rand.NextString(12)
                ws.Protect(s)
            Next
            myWorkbook.Save()
            ' Excel quits only after Save, so the protected copy is on disk before Process opens
            ' it.
            app.Quit()
        End If

        Dim mPs As New Process
        mPs.File = GlobalProperties.ProjectPath & "Results\高管批复材料.xls"
        mPs.Start()
    End Sub

#End Region
#Region "按钮Button16的Click事件"
    '在此处写代码，或者按下F1查看帮助
    Public Sub Click_e8ee1724(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("新任高管审查表格").Open()
    End Sub

#End Region


#Region "按钮Button29的Click事件"
    '在此处写代码，或者按下F1查看帮助
    Public Sub Click_e435b93e(ByVal e As Foxtable.ControlEventArgs)
        Dim cRow As Row
        cRow = GlobalProperties.Tables("数据").Current
        ' Only the 数据 row is checked for a 编号. The search below runs on whichever table is
        ' current.
        If cRow.Item("编号") = Nothing Then
            MessageBox.Show("编号不能为空!", "提示")

        Else
            Dim mControl1 As WinForm.TextBox
            mControl1 = e.Form.Controls("TextBox18")
            If mControl1.Value = Nothing Then
                MessageBox.Show("请输入查询条件!")
            Else
                With GlobalProperties.CurrentTable
                    Dim r As Integer
                    ' The search starts at the row after the selection, so each click moves to the
                    ' next match. For example, with RowSel 4 the search starts at row 5. A result
                    ' of -1 means nothing was found.
                    r = GlobalProperties.CurrentTable.Find(mControl1.Value, .RowSel + 1, "编号", False, , True)
                    If r > -1 Then .Position = r Else MessageBox.Show("无此记录!")
                End With
            End If
        End If
    End Sub

#End Region

#Region "按钮Button41的Click事件"
    '在此处写代码，或者按下F1查看帮助
    Public Sub Click_e48b916f(ByVal e As Foxtable.ControlEventArgs)
        Dim mControl As WinForm.TextBox
        mControl = e.Form.Controls("TextBox13")

        If mControl.Value = Nothing Then
            MessageBox.Show("请输入查询条件!")
        Else
            With GlobalProperties.Tables("机构更新")
                Dim r As Integer
                ' The same stepping search runs on 机构更新, matching column 单位 against TextBox13.
                r = .Find(mControl.Value, .RowSel + 1, "单位", False, , True)
                If r > -1 Then .Position = r Else MessageBox.Show("无此记录!")
            End With
        End If
    End Sub
#End Region

#Region "按钮Button640的Click事件"
    '在此处写代码，或者按下F1查看帮助
    Public Sub Click_e55d4db3(ByVal e As Foxtable.ControlEventArgs)
        ' Builds a one-page preview. A one-cell table, 180 wide and 120 high at X 16, Y 40, holds
        ' the centred image named by 数码学历证 from Attachments\ins. A caption of 申请单位 and 拟任人姓名
        ' follows it.
        Dim pd As New PrintDoc()
        Dim cRow As Row
        Dim rend As New C1.C1Preview.RenderImage()
        Dim RenderText As New C1.C1Preview.RenderText()
        cRow = GlobalProperties.Tables("数据").Current

        Dim rtab As New C1.C1Preview.RenderTable()
        rend.Image = GlobalProperties.GetImage(GlobalProperties.ProjectPath & "Attachments\ins\" & cRow.Item("数码学历证"))

        rend.Style.ImageAlign.AlignHorz = C1.C1Preview.ImageAlignHorzEnum.Center
        rend.Style.ImageAlign.AlignVert = C1.C1Preview.ImageAlignVertEnum.Center
        pd.Body.Children.Add(rtab)


        rtab.Rows.Count = 1
        rtab.Cols.Count = 1
        rtab.Width = 180
        rtab.Height = 120
        rtab.Style.GridLines.All = New C1.C1Preview.LineDef()
        rtab.Y = 40
        rtab.X = 16

        rtab.Cells(0, 0).RenderObject = rend

        RenderText.Text = cRow.Item("申请单位") & "  " & cRow.Item("拟任人姓名")
        ' The top padding of 160 equals the table's lower edge, which is Y 40 plus height 120.
        RenderText.Style.Padding.Top = 160
        RenderText.Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Center
        pd.Body.Children.Add(RenderText)

        pd.Preview()
    End Sub

#End Region


#Region "按钮Button26的Click事件"
    '在此处写代码，或者按下F1查看帮助
    Public Sub Click_ea9eedf3(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("许可受理之补正").Open()
    End Sub

#End Region

#Region "按钮Button30的Click事件"
    '在此处写代码，或者按下F1查看帮助
    '导出数据按钮程序
    Public Sub Click_eae58bef(ByVal e As Foxtable.ControlEventArgs)
        Dim cRow As Row, vCode As String

        cRow = GlobalProperties.Tables("数据").Current
        ' The check code hashes 编号, 拟任级别 and 拟任人姓名 separately, joins the three digests and hashes
        ' the result. It is saved before export so the exported row carries it.
        vCode = EncryptFunction.MD5Encrypt(EncryptFunction.MD5Encrypt(cRow.Item("编号")) & EncryptFunction.MD5Encrypt(cRow.Item("拟任级别")) & EncryptFunction.MD5Encrypt(cRow.Item("拟任人姓名")))
        cRow.Item("导入校对") = vCode '将设定的具有校验性的字符串，显示到隐藏文本
        GlobalProperties.DataTables("数据").Save() '将结果转存到数据表

        ' The Template folder is the staging place for the temporary mdb, so the export cannot run
        ' without it.
        If Not GlobalProperties.FileSys.DirectoryExists(GlobalProperties.ProjectPath & "Template") Then
            MessageBox.Show("系统文件被删除或篡改,无法导出数据!", "警告")
            Return
        End If
        ' A leftover staging mdb is deleted permanently so the export starts from no file.
        If GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath & "Template\mdb.mdb") Then GlobalProperties.FileSys.DeleteFile(GlobalProperties.ProjectPath & "Template\mdb.mdb", FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)

        Dim str1 As String
        str1 = cRow.Item("编号")

        Dim mDialog As New SaveFileDialog
        mDialog.Filter = "导出数据|*.pyh"


        ' If the dialog is cancelled nothing is exported, but the check code has already been
        ' saved.
        If mDialog.ShowDialog = DialogResult.OK Then
            Dim e2 As New Foxtable.Exporter
            e2.SourceTableName = "数据"
            e2.FilePath = GlobalProperties.ProjectPath & "Template\mdb.mdb"
            ' Only rows whose 编号 equals the current one are exported. Single quotes are doubled so
            ' the literal stays intact: A'1 becomes 'A''1'.
            e2.Filter = "[编号]= '" & Replace(str1, "'", "''") & "'" '下面为查询方案的条件

            e2.Export()

            ' The staging mdb is encrypted into the chosen .pyh file and then deleted, leaving
            ' only the encrypted copy.
            EncryptFunction.EncryptFile(GlobalProperties.ProjectPath & "Template\mdb.mdb", mDialog.FileName, "ENCRYPTION_KEY_PLACEHOLDER")
            If GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath & "Template\mdb.mdb") Then GlobalProperties.FileSys.DeleteFile(GlobalProperties.ProjectPath & "Template\mdb.mdb", FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)

            MessageBox.Show("编号为:" & str1 & "的数据已导出到" & mDialog.FileName)
        End If
    End Sub
#End Region

#Region "按钮Button13的Click事件"
    '在此处写代码，或者按下F1查看帮助
    Public Sub Click_eb056440(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("查看准备数据").Open()
    End Sub

#End Region

#Region "按钮Button34的Click事件"
    '在此处写代码，或者按下F1查看帮助
    Public Sub Click_eb727b24(ByVal e As Foxtable.ControlEventArgs)
        Dim cRow As Row
        cRow = GlobalProperties.Tables("机构").Current
        If cRow.Item("编号") = Nothing Then
            MessageBox.Show("编号不能为空!", "提示")

        Else
            Dim mControl1 As WinForm.TextBox
            mControl1 = e.Form.Controls("TextBox8")
            If mControl1.Value = Nothing Then
                MessageBox.Show("请输入查询条件!")
            Else
                ' The same stepping search as the 数据 handler, but here the 编号 check is on the
                ' current 机构 row.
                With GlobalProperties.CurrentTable
                    Dim r As Integer
                    r = GlobalProperties.CurrentTable.Find(mControl1.Value, .RowSel + 1, "编号", False, , True)
                    If r > -1 Then .Position = r Else MessageBox.Show("无此记录!")
                End With
            End If
        End If
    End Sub
#End Region

#Region "按钮Button41的Click事件"
    '在此处写代码，或者按下F1查看帮助
    Public Sub Click_eb88d78c(ByVal e As Foxtable.ControlEventArgs)
        Dim mControl As WinForm.TextBox
        mControl = e.Form.Controls("TextBox13")

        If mControl.Value = Nothing Then
            MessageBox.Show("请输入查询条件!")
        Else
            ' The stepping search by 单位, run on 机构库.
            With GlobalProperties.Tables("机构库")
                Dim r As Integer
                r = .Find(mControl.Value, .RowSel + 1, "单位", False, , True)
                If r > -1 Then .Position = r Else MessageBox.Show("无此记录!")
            End With
        End If
    End Sub
#End Region

#Region "编号Validating事件"
    '在此处写代码，或者按下F1查看帮助
    '对控件 "编号"的数据验证进行设置后，当用户修改控件内容时，将会执行此事件代码
    '通过将 e.Cancel 设置为 True 可以取消对控件内容的修改
    '可以在下面的代码中通过 e.Sender.Value 访问修改后的内容
    Public Sub Validating_ebe509d3(ByVal e As Foxtable.ControlEventArgs)
        Dim cmd As New Foxtable.SQLCommand
        ' Counts stored 机构 rows with the entered 编号. Quotes are doubled so the value stays one SQL
        ' literal.
        cmd.CommandText = "SELECT count(编号) FROM {机构} WHERE 编号='" & Replace(Convert.ToString(e.Sender.Value), "'", "''") & "'"
        Dim str As String = cmd.ExecuteScalar()
        ' A count of 1 is allowed only for the current row's own 编号; any other match is a
        ' duplicate. An empty value is rejected as well.
        If str > 1 Or (str = 1 AndAlso (Tables("机构").Current Is Nothing OrElse e.Sender.Value <> Tables("机构").Current("编号"))) Or e.Sender.Value Is Nothing Then
            System.Windows.Forms.MessageBox.Show("编号不能重复或为空!", "提示")
            ' The value is cleared and e.Cancel is set, so a duplicate or empty 编号 is not kept.
            e.Sender.Value = Nothing
            e.Cancel = True
        End If
    End Sub

#End Region


#Region "按钮Button16的Click事件"
    '在此处写代码，或者按下F1查看帮助
    Public Sub Click_ec6addd3(ByVal e As Foxtable.ControlEventArgs)
        If Not GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath & "Template\机构\不予受理.xls") Then
            MessageBox.Show("模板文件不存在!", "提示")
            Return
        End If
        Dim cRow As Row
        Dim mBook As XLS.Book, fRow As Row
        cRow = GlobalProperties.Tables("报表").Current
        fRow = GlobalProperties.Tables("机构文件").Current

        If cRow.Item("注册") = "n" Then
            If EncryptFunction.CRCCheckFile(GlobalProperties.ProjectPath & "Template\机构\不予受理.xls") <> fRow.Item("不予受理") Then
                MessageBox.Show("模板文件被篡改,生成报表失败!", "报表输出")
                Return
            End If
        End If
        mBook = New XLS.Book(GlobalProperties.ProjectPath & "Template\机构\不予受理.xls")
        Dim cRow1 As Row
        cRow1 = GlobalProperties.Tables("机构").Current
        Dim y As String
        ' The year of 不予受理日期 goes into the document number, giving 【year】第N号.
        y = cRow1.Item("不予受理日期").year
        ' Rows 0 to 3 hold the header. Each body write increments first, so the body starts at row
        ' 4.
        Dim mRowPos As Int16 = 3
        Dim mSheet As XLS.Sheet
        mSheet = mBook.Sheets("通知书")
        mSheet(0, 1).Value = cRow1.Item("使用单位")
        mSheet(1, 1).Value = "行政许可事项不予受理通知书"
        mSheet(2, 1).Value = "【" & y & "】" & "第" & cRow1.Item("不予受理号") & "号"
        mSheet(3, 1).Value = cRow1.Item("申请单位") & ":"

        Dim str As String
        str = "    你社《关于" & cRow1.Item("申请单位") & cRow1.Item("拟设立机构名称") & cRow1.Item("申请事项") & "的请示》(" & cRow1.Item("申请文件编号") & ")收悉,由于你社所报行政许可事项" & cRow1.Item("不予受理原因") & ",根据《中华人民共和国行政许可法》,《中华人民共和国银行业监督管理法》,《中华人民共和国商业银行法》以及《中国银行业监督管理委员会农村中小金融机构行政许可事项实施办法》规定,我局不受理该项申请."
        ' The body is wrapped into lines of at most 58 bytes in the system default encoding. In a
        ' double-byte code page a Chinese character takes 2 bytes, so a line holds about 29 of
        ' them.
        Dim MyBytes1() As Byte = System.Text.Encoding.Default.GetBytes(str.ToCharArray)
        Dim Str0 As String
        Dim i As Integer = 0
        Do
            If System.Text.Encoding.Default.GetBytes(str).Length <= 58 Then
                mRowPos += 1
                mSheet(mRowPos, 1).Value = str
                Exit Do
            Else
                mRowPos += 1
                ' If the 58-byte cut splits a double-byte character, the decoded chunk no longer
                ' occurs in the text. The chunk is then retaken at 57 bytes so it ends on a whole
                ' character.
                Str0 = New String(System.Text.Encoding.Default.GetChars(MyBytes1, 0, 58))

                If str.IndexOf(Str0) = -1 Then

                    Str0 = New String(System.Text.Encoding.Default.GetChars(MyBytes1, 0, 57))
                End If


                mSheet(mRowPos, 1).Value = Str0
                ' The written chunk is removed from the remaining text, and the bytes are
                ' recomputed for the next pass.
                str = str.Replace(Str0, "")
                MyBytes1 = System.Text.Encoding.Default.GetBytes(str.ToCharArray)
                Str0 = ""
                ' A remainder of 58 bytes or less goes on the next row and ends the loop.
                If System.Text.Encoding.Default.GetBytes(str).Length <= 58 Then
                    mRowPos += 1
                    mSheet(mRowPos, 1).Value = str
                    Exit Do
                End If
            End If
            i = i + 1
            ' After 10000 passes the handler stops without building or saving the workbook.
            If i > 10000 Then
                MessageBox.Show("循环次数太多!")
                Return
            End If
        Loop While True
        ' The closing lines follow the last body row: 特此通知 at +1, a blank row at +2, the issuer at
        ' +3 and the date at +4.
        mSheet(mRowPos + 1, 1).Value = "    特此通知"

        mSheet(mRowPos + 3, 1).Value = "         " & cRow1.Item("使用单位")
        ' The date is formatted as year, month and day with Chinese unit characters and no leading
        ' zeros.
        mSheet(mRowPos + 4, 1).Value = "                        " & Format(cRow1.Item("不予受理日期"), "yyyy年M月d日")

        mBook.Build()
        mBook.Save(GlobalProperties.ProjectPath & "Results\机构不予受理.xls")
        ' The same random-password sheet protection as the senior-manager report, under the same
        ' 注册 condition.
        If cRow.Item("注册") = "n" Then
            Dim myWorkbook As Microsoft.Office.Interop.Excel.Workbook
            Dim app As Microsoft.Office.Interop.Excel.Application
            app = New Microsoft.Office.Interop.Excel.Application
            myWorkbook = app.Workbooks.Open(GlobalProperties.ProjectPath & "Results\机构不予受理.xls")
            Dim s As String
            For Each ws As Worksheet In myWorkbook.Worksheets
                s = Rand.NextString(12)
                ws.Protect(s)
            Next
            myWorkbook.Save()
            app.Quit()
        End If

        Dim mPs As New Process
        mPs.File = GlobalProperties.ProjectPath & "Results\机构不予受理.xls"
        mPs.Start()
    End Sub

#End Region

End Module
