' Event handlers for several Foxtable forms fill and check rows in the 数据, 机构 and 报表 tables, open
' and close related forms, and build two Excel documents from templates. Both document builders
' write text into column 1 of a sheet and split long paragraphs into lines of at most 58 bytes in
' the system default encoding, carrying a running row index from one paragraph to the next. Each
' builder saves into the Results folder and then opens the file. Most handlers act on the current
' row of a named table, so the user must select the right record before clicking.
Option Compare Text
Imports System.Text
Imports Foxtable

Partial Public Module UserCode
	'报表生成
Public Sub Click_7fcfaf61(ByVal e As Foxtable.ControlEventArgs)
 
' The template must exist before the checksum test or the load below; a missing file ends the
' handler with only a message.
If Not Foxtable.GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath &"Template\高管\补正.xls") Then
MessageBox.Show("模板文件不存在!","提示")
return
End If
 
Dim R1 As Row=Tables("报表").Current
Dim R2 As Foxtable.Row=Tables("高管文件").Current
' When 注册 is "n", the template's CRC must equal the value stored in the current 高管文件 row's 补正
' column, or nothing is generated.
If R1("注册")="n" Then
If EncryptFunction.CRCCheckFile(GlobalProperties.ProjectPath &"Template\高管\补正.xls")<>R2("补正") Then
MessageBox.Show("模板文件被篡改,生成报表失败!","报表输出")
Return
End If
End If
Dim x As New XLS.Book(GlobalProperties.ProjectPath &"Template\高管\补正.xls")
Dim Row As Row=Tables("数据").Current
' Start is the last row written; the first paragraph line goes to row 4, under the unit name,
' title and document-number rows 0 to 3.
Dim Start As Short = 3

Dim s As String
Dim Sheet1 As Xls.Sheet
Dim sArr As Byte()

Sheet1=x.Sheets("通知书")

Sheet1(0, 1).Value =Row("使用单位")
Sheet1(1, 1).Value ="行政许可事项申请材料补正通知书"
Sheet1(2, 1).Value ="【"&Row("补正通知书字")&"】第"&Row("补正通知书号")&"号"
Sheet1(3, 1).Value =Row("申请单位")&":"
s="    你社《关于对"&Row("拟任人姓名")&"同志进行任职资格审查的请示("&Row("申请文号")&")收悉."
' sArr holds s as default-encoding bytes, so a line is cut by byte count, not character count.
sArr=Encoding.Default.GetBytes(s.ToCharArray())
Dim i As Int32
' The loop bound only caps the passes; each pass writes one or two rows, and Exit For ends it once
' the rest fits in 58 bytes.
For i = 0 To 10000
	If  Text.Encoding.Default.GetBytes(s).length <= 58 Then
        Start+=1
        Sheet1(Start, 1).Value = s
		Exit For
	Else
        Start+=1
		' Decoding the first 58 bytes gives the next line; in a two-byte encoding that is 29
		' Chinese characters.
		Dim sTemp As String = Text.Encoding.Default.GetChars(sArr, 0, 58)
		' If byte 58 falls inside a two-byte character, the decoded text ends in a character that
		' is not in s, so IndexOf returns -1 and the line is cut at 57 bytes instead.
		If s.IndexOf(sTemp) = -1 Then sTemp = Text.Encoding.Default.GetChars(sArr, 0, 57)
        Sheet1(Start, 1).Value = sTemp
		' Removing the written chunk from s, then re-encoding it, leaves the remaining text for
		' the next pass.
		s = s.Replace(sTemp, "")
        sArr=Encoding.Default.GetBytes(s.ToCharArray())
		If  Text.Encoding.Default.GetBytes(s).length <= 58 Then 
            Start+=1
            Sheet1(Start, 1).Value = s
			Exit For
		End If 
	End If 
Next

Sheet1(Start+1, 1).Value ="    根据《中华人民共和国行政许可法》,《中华人民共和国银行"
Sheet1(Start+2, 1).Value ="业监督管理法》,《中国银行业监督管理委员会农村中小金融机构"
Sheet1(Start+3, 1).Value ="行政许可事项实施办法》等规定,你社需在三个月内一次性向我局"
Sheet1(Start+4, 1).Value ="补充以下申请材料:"
Sheet1(Start+5, 1).Value ="    一,"&Row("补正1")&"."
' After this, Start points at the row of item one, so optional items two and three go directly
' below it.
Start+=5
	' Items two and three are added only when their fields are non-empty, so the closing text
	' moves up when they are blank.
	If Row("补正2")>"" Then
	Start+=1
	Sheet1(Start, 1).Value ="    二,"&Row("补正2")&"."
	End If 
	
	If Row("补正3")>"" Then
	Start+=1
	Sheet1(Start, 1).Value ="    三,"&Row("补正3")&"."
	End If 

Sheet1(Start+1, 1).Value ="    你社未在补正通知书发出之日起三个月内提交补充材料的,我"
Sheet1(Start+2, 1).Value ="局对此行政事项将不予受理."
Sheet1(Start+3, 1).Value ="    特此公告"
' Start+4 is skipped, which leaves one blank row above the signature.
Sheet1(Start+5, 1).Value ="           "&Row("使用单位")
Sheet1(Start+6, 1).Value ="                        "&Format(Row("补正日期"),"yyyy年M月d日")


x.Build() ' generate spreadsheet
x.Save(GlobalProperties.ProjectPath &"Results\机构补正.xls")


' For the "n" case, Excel is started through COM and every sheet is protected with a random
' 12-character password that is not stored anywhere.
If R1("注册")="n" Then
Dim app As Object
Dim book As Object

app=CreateObject("Excel.Application")
book=app.Workbooks.open(GlobalProperties.ProjectPath &"Results\机构补正.xls")

For Each sheet As Object In book.Worksheets
Dim password as String = Foxtable.Rand.NextString(12)
sheet.Protect(password)
Next sheet

book.Save()
app.quit()
End If
 

' Opens the saved workbook with the program the system assigns to .xls files.
Dim p As New Foxtable.Process()
p.File = GlobalProperties.ProjectPath &"Results\机构补正.xls"
p.Start()
End Sub
	
	
	#Region "高管"
	
	#Region "筛选"
	'设置筛选
Public Sub AfterLoad_804092d5(ByVal e As Foxtable.FormEventArgs)
    ' While the form is open, the 数据 table shows only 核准制 rows; AfterClose clears this filter.
    Tables("数据").Filter = "[上报性质] ='核准制'"
    Tables("报表").Current("高管审批") = "核准制"
    Vars("daorushibie") = "sjlr"
    ' Moves to the last visible row; with no rows this sets the position to -1.
    Tables("数据").Position =Tables("数据").Rows.Count-1
End Sub
	
	'取消筛选
Public Sub AfterClose_804092d5(ByVal e As Foxtable.FormEventArgs)
    ' Clears the filter that AfterLoad set, so other views see every row again.
    Tables("数据").Filter = ""
End Sub
	
	#End Region
	
	'新增
Public Sub Click_80cd7a6d(ByVal e As Foxtable.ControlEventArgs)
 Tables("数据").AddNew()
 ' Puts focus on textbox1 so typing starts in the new row.
 e.Form.Controls("textbox1").Select()
End Sub
	
Public Sub Validating_815867ac(ByVal e As Foxtable.ControlEventArgs)
Dim com As New Foxtable.SQLCommand()
' Doubling single quotes keeps a typed quote from ending the SQL string literal.
com.CommandText = "SELECT count(编号) FROM {数据} WHERE 编号='"&Replace("" & e.Sender.Value, "'", "''")&"'"
Dim NoNum As String = com.ExecuteScalar()
	' A count of 1 passes only for the current row's own number; another match, or no value, is rejected.
	If NoNum>1 Or (NoNum=1 AndAlso (Tables("数据").Current Is Nothing OrElse e.Sender.Value <> Tables("数据").Current("编号"))) Or e.Sender.Value Is Nothing Then
	MessageBox.Show("编号不能重复或为空!","提示")
	' Clearing the value and setting Cancel keeps focus in the control until a valid number is
	' entered.
	e.Sender.Value = Nothing
	e.Cancel = True
	End If
End Sub
	
Public Sub SelectedIndexChanged_81aea534(ByVal e As Foxtable.ControlEventArgs)
Dim R As Foxtable.Row=Tables("机构").Current
Dim C As Foxtable.WinForm.ComboBox=e.Form.Controls("ComboBox1")
' Looks up the 机构库 row whose 单位 matches the combo text; quotes are doubled for the filter
' expression.
Dim d1 As Foxtable.DataRow = DataTables("机构库").Find("单位 = '"& Replace("" & C.Value, "'", "''")& "'")
' With no match, 并入机构地址 keeps its previous value.
If d1 Is Nothing Then
Exit Sub
End If
R("并入机构地址")=d1("机构地址")
End Sub
	
	#Region "机构设立审批回馈"
	
Public Sub Click_81cf8791(ByVal e As Foxtable.ControlEventArgs)
Dim R As Foxtable.Row=Tables("机构").Current
' Only the value "y" opens the feedback form; any other value, including empty, shows the refusal.
If R("审核")="y" Then
GlobalProperties.Forms("机构设立审批回馈").Open()
Else
MessageBox.Show("还未进行审核或审核未能通过,暂时不能审批!","提示")
End If
End Sub
	
	
	#End Region
	
Public Sub Click_81e69cc6(ByVal e As Foxtable.ControlEventArgs)
' Steps back one row in the 机构 table.
Tables("机构").Position-=1
End Sub

Public Sub Click_821087bc(ByVal e As Foxtable.ControlEventArgs)

Dim x As New Foxtable.XLS.Book(GlobalProperties.ProjectPath &"Template\机构\批复.xls")
Dim Current As Row=Tables("机构").Current
' i is the last row written; rows 1 to 3 hold the unit, title and addressee, so the first
' paragraph starts at row 4.
Dim i As UInt16 = 3

Dim s1 As String
Dim s2 As String
Dim s3 As String
Dim s4 As String
Dim s5 As String
Dim Sheet1 As Xls.Sheet
Dim sArr1 As Byte()
Dim sArr2 As Byte()
Dim sArr3 As Byte()
Dim sArr4 As Byte()
Dim sArr5 As Byte()



Sheet1=x.Sheets("文件")

Sheet1(1, 1).Value =Current("使用单位")
Sheet1(2, 1).Value ="关于"&Current("申请单位")&Current("拟设立机构名称")&"变更住所的批复"
Sheet1(3, 1).Value =Current("申请单位")&":"

s1="    你联社《关于"&Current("申请单位")&Current("拟设立机构名称")&"变更住所的请示》("&Current("申请文件编号")&")收悉.根据《中国银行业监督管理委员会农村中小金融机构行政许可事项实施办法》有关规定,现批复如下:"
sArr1=Encoding.Default.GetBytes(s1.ToCharArray())
Dim j As Int32
' Same 58-byte line splitting as the notice builder; each of the five paragraphs continues from
' the row where the previous one ended.
For j = 0 To 10000

	If  Text.Encoding.Default.GetBytes(s1).length <= 58 Then
        i = i + 1
        Sheet1(i, 1).Value = s1
		Exit For
	Else
        i = i + 1
		Dim sTemp1 As String = Text.Encoding.Default.GetChars(sArr1, 0, 58)
		If s1.IndexOf(sTemp1) = -1 Then sTemp1 = Text.Encoding.Default.GetChars(sArr1, 0, 57)
        Sheet1(i, 1).Value = sTemp1
		s1 = s1.Replace(sTemp1, "")
        sArr1=Encoding.Default.GetBytes(s1.ToCharArray())
		If  Text.Encoding.Default.GetBytes(s1).length <= 58 Then 
            i = i + 1
            Sheet1(i, 1).Value = s1
			Exit For
		End If 
	End If 
Next

' Paragraph one states the old and new addresses taken from the current 机构 row.
s2="    一,同意"&Current("申请单位")&Current("拟设立机构名称")&"住所由"&Current("变更前住所")&"变更为"&Current("变更后住所")&"."
sArr2=Encoding.Default.GetBytes(s2.ToCharArray())
Dim j2 As Int32
For j2 = 0 To 10000
	If Text.Encoding.Default.GetBytes(s2).length <= 58 Then
        i = i + 1
        Sheet1(i, 1).Value = s2
		Exit For
	Else
        i = i + 1
		Dim sTemp2 As String = Text.Encoding.Default.GetChars(sArr2, 0, 58)
		If s2.IndexOf(sTemp2) = -1 Then sTemp2 = Text.Encoding.Default.GetChars(sArr2, 0, 57)
        Sheet1(i, 1).Value = sTemp2
		s2 = s2.Replace(sTemp2, "")
        sArr2=Encoding.Default.GetBytes(s2.ToCharArray())
		If Text.Encoding.Default.GetBytes(s2).length <= 58 Then 
            i = i + 1
            Sheet1(i, 1).Value = s2
			Exit For
		End If 
	End If 
Next

s3="    二,为方便广大客户及时办理各项业务,你联社要在指定新闻媒介公告"&Current("申请单位")&Current("拟设立机构名称")&"变更住所情况;同时在"&Current("申请单位")&Current("拟设立机构名称")&"原址处设立永久性公告牌,维护客户合法权益."
sArr3=Encoding.Default.GetBytes(s3.ToCharArray())
Dim j3 As Int32
For j3 = 0 To 10000
	If Text.Encoding.Default.GetBytes(s3).length <= 58 Then
        i = i + 1
        Sheet1(i, 1).Value = s3
		Exit For
	Else
        i = i + 1
		Dim sTemp3 As String = Text.Encoding.Default.GetChars(sArr3, 0, 58)
		If s3.IndexOf(sTemp3) = -1 Then sTemp3 = Text.Encoding.Default.GetChars(sArr3, 0, 57)
        Sheet1(i, 1).Value = sTemp3
		s3 = s3.Replace(sTemp3, "")
        sArr3=Encoding.Default.GetBytes(s3.ToCharArray())
		If Text.Encoding.Default.GetBytes(s3).length <= 58 Then 
            i = i + 1
            Sheet1(i, 1).Value = s3
			Exit For
		End If 
	End If 
Next

s4="    三,请你联社按照《金融许可证管理办法》的有关规定,在接到批复文件后10日内将"&Current("申请单位")&Current("拟设立机构名称")&"原金融许可证缴回"&Current("使用单位简称")&",换发新的金融许可证."
sArr4=Encoding.Default.GetBytes(s4.ToCharArray())
Dim j4 As Int32
For j4 = 0 To 10000
	If Text.Encoding.Default.GetBytes(s4).length <= 58 Then
        i = i + 1
        Sheet1(i, 1).Value = s4
		Exit For
	Else
        i = i + 1
		Dim sTemp4 As String = Text.Encoding.Default.GetChars(sArr4, 0, 58)
		If s4.IndexOf(sTemp4) = -1 Then sTemp4 = Text.Encoding.Default.GetChars(sArr4, 0, 57)
        Sheet1(i, 1).Value = sTemp4
		s4 = s4.Replace(sTemp4, "")
        sArr4=Encoding.Default.GetBytes(s4.ToCharArray())
		If Text.Encoding.Default.GetBytes(s4).length <= 58 Then 
            i = i + 1
            Sheet1(i, 1).Value = s4
			Exit For
		End If 
	End If 
Next

s5="    四,你联社应于批复之日起6个月内完成上述变更并向监管部门报告相关情况.未在规定期限内完成变更的,本批复失效,由"&Current("使用单位简称")&"办理注销手续.涉及工商?税务登记变更等法定程序的,你联社应在完成相关变更手续后1个月内向"&Current("使用单位简称")&"报告."
sArr5=Encoding.Default.GetBytes(s5.ToCharArray())
Dim j5 As Int32
For j5 = 0 To 10000

	If Text.Encoding.Default.GetBytes(s5).length <= 58 Then
        i = i + 1
        Sheet1(i, 1).Value = s5
		Exit For
	Else
        i = i + 1
		Dim sTemp5 As String = Text.Encoding.Default.GetChars(sArr5, 0, 58)
		If s5.IndexOf(sTemp5) = -1 Then sTemp5 = Text.Encoding.Default.GetChars(sArr5, 0, 57)
        Sheet1(i, 1).Value = sTemp5
		s5 = s5.Replace(sTemp5, "")
        sArr5=Encoding.Default.GetBytes(s5.ToCharArray())
		If Text.Encoding.Default.GetBytes(s5).length <= 58 Then 
            i = i + 1
            Sheet1(i, 1).Value = s5
			Exit For
		End If 
	End If 
Next

' The closing line follows the last paragraph directly, and the date sits two rows lower, leaving
' one blank row.
Sheet1(i+1, 1).Value ="    此复."
Sheet1(i+3, 1).Value ="                        "&Format(Current("批复日期"),"yyyy年M月d日")

x.Build() ' generate spreadsheet
x.Save(GlobalProperties.ProjectPath &"Results\机构批复.xls")


Dim p As New Foxtable.Process()
p.File = GlobalProperties.ProjectPath &"Results\机构批复.xls"
p.Start()
End Sub
	
	
	#End Region
	
	#Region "任职资格管理"
	
Public Sub Enter_83ae5a91(ByVal e As Foxtable.ControlEventArgs)
Dim cmbTemp As WinForm.ComboBox=GlobalProperties.Forms("高管维护").Controls("ComboBox5")
' Rebuilds ComboBox5's choices on the 高管维护 form from the 职务 column of 设置 each time the control is
' entered, so new entries appear without reopening the form.
cmbTemp.ComboList=DataTables("设置").GetComboListString("职务", "", "")


End Sub
	
Public Sub Click_851953dd(ByVal e As Foxtable.ControlEventArgs)
GlobalProperties.Forms("机构设立审批回馈").Close()
End Sub
	
Public Sub Click_8685721c(ByVal e As Foxtable.ControlEventArgs)
Dim T As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox1")
Dim T1 As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox2")
Dim T2 As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox3")
Dim T3 As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox4")
Dim T4 As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox5")
Dim T5 As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox6")
Dim T6 As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox7")
Dim T7 As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox8")
Dim T8 As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox9")
Dim T9 As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox10")
Dim T10 As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox11")
Dim T11 As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox12")
Dim T12 As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox13")
Dim T13 As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox14")
Dim T14 As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox15")
Dim T15 As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox16")
Dim T16 As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox17")
Dim T17 As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox18")

Dim AA As String=T.Value
Dim AB As String=T1.Value
Dim AC As String=T2.Value
Dim AD As String=T3.Value
Dim AE As String=T4.Value
Dim AF As String=T5.Value
Dim AG As String=T6.Value
Dim AH As String=T7.Value
Dim AI As String=T8.Value
Dim BA As String=T9.Value
Dim BB As String=T10.Value
Dim BC As String=T11.Value
Dim BD As String=T12.Value
Dim BE As String=T13.Value
Dim BF As String=T14.Value
Dim BG As String=T15.Value
Dim BH As String=T16.Value
Dim BI As String=T17.Value

' All 18 combo boxes must have a value; if any one is empty, nothing is written and the form stays
' open.
If  AA = Nothing  Or AB = Nothing Or AC = Nothing _
Or AD = Nothing Or AE = Nothing Or AF = Nothing Or AG= Nothing _
Or AH = Nothing Or AI = Nothing Or BA = Nothing Or BB = Nothing _
Or BC = Nothing Or BD = Nothing Or BE= Nothing Or BF = Nothing _
Or BG = Nothing Or BH = Nothing Or BI= Nothing Then
MessageBox.Show("数据填写不完整,请检查!","提示")
Else
' The values are joined in order ComboBox1 to ComboBox18 with no separator and stored in the
' current 数据 row, then the form closes.
tables("数据").Current("任职资格审核表") = T.Value & T1.Value & T2.Value & T3.Value & T4.Value & T5.Value & T6.Value & T7.Value & T8.Value _
& T9.Value & T10.Value & T11.Value & T12.Value & T13.Value & T14.Value & T15.Value & T16.Value & T17.Value
GlobalProperties.Forms("任职资格审核表").Close()
End If

End Sub
	
Public Sub Click_86d85d19(ByVal e As Foxtable.ControlEventArgs)
Dim TB1 As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox5")
	If TB1.Value = Nothing Then
	MessageBox.Show("请输入查询条件!")
	Return
	End If
	
Dim T1 As Foxtable.Table = GlobalProperties.CurrentTable
' The search starts at the row after the current selection, so repeated clicks step to later rows
' that match 申请单位.
Dim RowIndex As Integer = T1.Find(TB1.Value, T1.RowSel + 1, "申请单位", False, False, True) '用Find查找
	If RowIndex > -1 Then
	T1.Position = RowIndex '找到了
	Else
	MessageBox.Show("无此记录!")
	End If
T1 = Nothing
End Sub

	#End Region

End Module
