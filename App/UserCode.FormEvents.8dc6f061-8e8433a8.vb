' Builds two Chinese application documents as Excel files from Excel templates and then opens
' them, and also offers a code lookup for the current table. Each generator works the same way. It
' checks that the template exists. When the 注册 field of the current 报表 row is "n", it also
' compares the template's checksum with a value stored in a files table. It then fills column 1 of
' fixed sheets from the current row of a data table, wrapping long paragraphs by byte count across
' rows, and saves the result under Results. When 注册 is "n", the saved sheets are
' password-protected through Excel automation before the file is opened. Option Compare Text makes
' comparisons such as = "n" and > "" case-insensitive and textual.
Option Compare Text
Imports Foxtable
Imports Microsoft.Office.Interop
Imports C1.C1Report

Partial Public Module UserCode

		''' <summary>
		''' Finds the next row whose 编号 matches the text typed into TextBox5 and moves the current
		''' table's position to it.
		''' </summary>
		Sub Click_8dc6f061(ByVal e As Foxtable.ControlEventArgs)
'%UC%<Click(TextBox5)>
			 
Dim Tb As WinForm.TextBox
Tb = e.Form.Controls("TextBox5")
' An empty search box stops here, so Find is never called with no value.
If Tb.Value = Nothing Then
	MessageBox.Show ("请输入查询条件!")
	Exit Sub
End If

Dim T As Table = GlobalProperties.CurrentTable
Dim r As Integer
' The search starts one row below the current selection, so clicking again moves on to later
' matches instead of finding the same row. Find returns -1 when there is no match.
r = T.Find (tb.Value, T.RowSel + 1, "编号",False,False,True)
If r > -1 Then
	T.Position = r
Else
	MessageBox.Show("无此记录!")
End If
		End Sub

		''' <summary>
		''' Builds 高管报告材料.xls from the 报告制高管申报 template. It fills the 报告 sheet and then the 承诺书
		''' sheet from the current 数据 row.
		''' </summary>
		Sub Click_8e430d46(ByVal e As Foxtable.ControlEventArgs)
'%UC%<Click(高管列表_高管申报, "高管列表")>
			 
If FileSys.FileExists (ProjectPath & "Template\高管\报告制高管申报.xls") = False Then
	MessageBox.Show ("模板文件不存在!", "提示")
	Exit Sub
End If
'--------------------读入报表信息------------------
Dim Row,Row1 As Row
Row = Tables("报表").Current
Row1 = Tables("高管文件").Current
' The checksum is only enforced when 注册 is "n"; otherwise any template content is accepted.
If Row.[Item]("注册") = "n" AndAlso EncryptFunction.CRCCheckFile (ProjectPath & "Template\高管\报告制高管申报.xls") <> Row1.[Item]("报告制高管申报") Then
    MessageBox.Show ("模板文件被篡改,生成报表失败!", "报表输出")
	Exit Sub
End If
'-------------------生成Excel文件--------------------
Dim Mybook As XLS.Book
Mybook = New XLS.Book (ProjectPath & "Template\高管\报告制高管申报.xls")
'填充数据
Dim Sheet As XLS.Sheet
Sheet = Mybook.Sheets("报告")
Dim t1,t2,t3,t0,t5,t6 As String
Dim strs(),strs1(),strs3(),strs5(),strs6(),strs0() As Byte
Dim Currentrow As Short
Dim r As Row
r = Tables("数据").Current
Dim pp,pp1,pp2,pp3,pp5,pp6,pp0 As String
' Each paragraph write increments Currentrow before writing, so the first report line lands in row
' 5.
Currentrow = 4

'--------------------填写报告--------------------
t1 = "    根据四项制度要求及工作需要,经" & r.[Item]("申请单位") & "党委办公会议研究决定,将" & r.[Item]("拟任人姓名") & "同志变动到" & r.[Item]("申请单位") & r.[Item]("拟任职单位") & "任" & r.[Item]("拟任职务") & "职务."
' Lines are wrapped by their size in Encoding.Default bytes, so a double-byte character uses two
' of the 58 allowed per row. For example, a 130-byte paragraph fills row 5 with bytes 0–57 and row
' 6 with the next 58. That leaves 14 bytes, which ends the loop and goes to row 7.
strs= System.text.Encoding.Default.GetBytes(t1.ToCharArray())
Dim s As Integer = 0
While System.text.Encoding.Default.GetBytes ( t1).Length > 58
	Currentrow = Currentrow + 1
    pp = New String(System.text.Encoding.Default.GetChars(strs, 0, 58))
	' If the 58-byte cut splits a multi-byte character, the decoded piece no longer occurs in the
	' text. The loop then retries with a 57-byte cut.
	If t1.IndexOf (pp)=-1 Then
		pp =New String(System.text.Encoding.Default.GetChars(strs, 0,57))
	End If
	Sheet(Currentrow,1).Value = pp
	' Removing the written piece shrinks the text, and the bytes are re-encoded on the next line
	' so the next slice starts from the remainder.
	t1 = t1.Replace(pp, "")
	strs= System.text.Encoding.Default.GetBytes(t1.ToCharArray())
    s = s + 1
    ' The counter bounds the loop at 10000 passes in case the text stops getting shorter.
    If s>10000 Then
        Exit While
    End If
End While
Currentrow = Currentrow + 1
Sheet(Currentrow,1).Value = t1

' Political status is optional. When it is present it is wrapped in commas; otherwise the sentence
' ends at the ethnicity.
If r.[Item]("政治面貌") > "" Then
	pp3 = "," & r.[Item]("政治面貌") & ","
Else
	pp3 = "."
End If

If r.[Item]("专业技术职称") > "" Then
	pp2 = "," & r.[Item]("专业技术职称") & "."
Else
	pp2 = "."
End If

' 原职任职时间 is formatted as a Chinese year-month-day date. The sentence chains the applicant's name,
' personal details and previous appointment.
t2 = "    " & r.[Item]("拟任人姓名") & "," & r.[Item]("性别") & "," & r.[Item]("出生年月") & "出生," & r.[Item]("民族") & pp3 & r.[Item]("学历") & "学历" & pp2 & "经" & r.[Item]("使用单位") & "批准,该同志于" & Format(r.[Item]("原职任职时间"), "yyyy年M月d日") & "由" & r.[Item]("申请单位") & "任命为" & r.[Item]("原任职单位")&r.[Item]("原任职务") & "职务."
strs1= System.text.Encoding.Default.GetBytes(t2.ToCharArray())
Dim s1 As Integer = 0
While System.text.Encoding.Default.GetBytes ( t2).Length > 58
	Currentrow = Currentrow + 1
    pp1 = New String(System.text.Encoding.Default.GetChars(strs1, 0, 58))
	If t2.IndexOf (pp1)=-1 Then
		pp1 =New String(System.text.Encoding.Default.GetChars(strs1, 0,57))
	End If
	Sheet(Currentrow,1).Value = pp1
	t2 = t2.Replace(pp1, "")
	strs1= System.text.Encoding.Default.GetBytes(t2.ToCharArray())
    s1 = s1 + 1
    If s1>10000 Then
        Exit While
    End If
End While
Currentrow = Currentrow + 1
Sheet(Currentrow,1).Value = t2

t3 = "    根据《银监会农村中小金融机构行政许可事项实施办法》相关规定," & r.[Item]("拟任人姓名") & "同志拟新任职务的任职资格条件,职务名称,职责,权限与其目前拥有的有效任职资格条件,职务名称,职责,权限相同,不存在不符合任职资格条件的情形."
strs3= System.text.Encoding.Default.GetBytes(t3.ToCharArray())
Dim s3 As Integer = 0
While System.text.Encoding.Default.GetBytes ( t3).Length > 58
	Currentrow = Currentrow + 1
    ' pp3 is reused here as the wrap buffer; its earlier value was already consumed by t2.
    pp3 = New String(System.text.Encoding.Default.GetChars(strs3, 0, 58))
	If t3.IndexOf (pp3)=-1 Then
		pp3 =New String(System.text.Encoding.Default.GetChars(strs3, 0,57))
	End If
	Sheet(Currentrow,1).Value = pp3
	t3 = t3.Replace(pp3, "")
	strs3= System.text.Encoding.Default.GetBytes(t3.ToCharArray())
    s3 = s3 + 1
    If s3>10000 Then
        Exit While
    End If
End While
Currentrow = Currentrow + 1
Sheet(Currentrow,1).Value = t3

Currentrow = Currentrow + 1
Sheet(Currentrow,1).Value ="    特此报告"

' Skipping to +3 leaves two blank rows between the closing phrase and the signing unit.
Currentrow = Currentrow + 3
Sheet(Currentrow,1).Value = "                         " & r.[Item]("申请单位")
Currentrow = Currentrow + 1
Sheet(Currentrow,1).Value = "                          " & Format(r.[Item]("申请日期"), "yyyy年M月d日")


'--------------------填写承诺书--------------------
Sheet = Mybook.Sheets("承诺书")
' The commitment sheet has its own layout, so the row counter restarts at 2 and text begins in row
' 3.
Currentrow = 2
t5 = "    作为" & r.[Item]("申请单位") & r.[Item]("拟任职单位") & r.[Item]("拟任职务") & "人选,依据国家法律,法规和农村信用社章程规定,本人作如下承诺:"
strs5= System.text.Encoding.Default.GetBytes(t5.ToCharArray())
Dim s5 As Integer = 0
While System.text.Encoding.Default.GetBytes ( t5).Length > 58
	Currentrow = Currentrow + 1
    pp5 = New String(System.text.Encoding.Default.GetChars(strs5, 0, 58))
	If t5.IndexOf (pp5)=-1 Then
		pp5 =New String(System.text.Encoding.Default.GetChars(strs5, 0,57))
	End If
	Sheet(Currentrow,1).Value = pp5
	t5 = t5.Replace(pp5, "")
	strs5= System.text.Encoding.Default.GetBytes(t5.ToCharArray())
    s5 = s5 + 1
    If s5>10000 Then
        Exit While
    End If
End While
Currentrow = Currentrow + 1
Sheet(Currentrow,1).Value = t5

t6 = "    一,本人同意作为" & r.[Item]("申请单位") & r.[Item]("拟任职单位") & r.[Item]("拟任职务") & "拟任人选."
strs6= System.text.Encoding.Default.GetBytes(t6.ToCharArray())
Dim s6 As Integer = 0
While System.text.Encoding.Default.GetBytes ( t6).Length > 58
	Currentrow = Currentrow + 1
    pp6 = New String(System.text.Encoding.Default.GetChars(strs6, 0, 58))
	If t6.IndexOf (pp6)=-1 Then
		pp6 =New String(System.text.Encoding.Default.GetChars(strs6, 0,57))
	End If
	Sheet(Currentrow,1).Value = pp6
	t6 = t6.Replace(pp6, "")
	strs6= System.text.Encoding.Default.GetBytes(t6.ToCharArray())
    s6 = s6 + 1
    If s6>10000 Then
        Exit While
    End If
End While
Currentrow = Currentrow + 1
Sheet(Currentrow,1).Value = t6

Currentrow = Currentrow + 1
Sheet(Currentrow,1).Value ="    二,本人无数额较大且到期未偿还债务."
Currentrow = Currentrow + 1
' This fixed clause is split by hand across two rows instead of going through the wrapping loop.
Sheet(Currentrow,1).Value ="    三,本人无违法违纪行为,不良记录和其他不适宜担任农村信用"
Currentrow = Currentrow + 1
Sheet(Currentrow,1).Value ="社高级管理人员的行为."
t0 = "    四,本人承诺向" & r.[Item]("申请单位") & "披露的有关本人个人资料全部真实,完整且不存在虚假或重大遗漏,否则将承担相应的法律责任."
strs0= System.text.Encoding.Default.GetBytes(t0.ToCharArray())
Dim s0 As Integer = 0
While System.text.Encoding.Default.GetBytes ( t0).Length > 58
	Currentrow = Currentrow + 1
    pp0 = New String(System.text.Encoding.Default.GetChars(strs0, 0, 58))
	If t0.IndexOf (pp0)=-1 Then
		pp0 =New String(System.text.Encoding.Default.GetChars(strs0, 0,57))
	End If
	Sheet(Currentrow,1).Value = pp0
	t0 = t0.Replace(pp0, "")
	strs0= System.text.Encoding.Default.GetBytes(t0.ToCharArray())
    s0 = s0 + 1
    If s0>10000 Then
        Exit While
    End If
End While
Currentrow = Currentrow + 1
Sheet(Currentrow,1).Value = t0

t0 = "    五,经银行业监督管理机构审批任职后,本人保证严格依据法律和章程的规定,切实,公正,勤勉地履行高级管理人员的职责和义务."
strs0= System.text.Encoding.Default.GetBytes(t0.ToCharArray())
' t0 and strs0 are reused for the fifth clause, but the loop gets a fresh counter so the earlier
' passes do not count toward the 10000 limit.
Dim s00 As Integer = 0
While System.text.Encoding.Default.GetBytes ( t0).Length > 58
	Currentrow = Currentrow + 1
    pp0 = New String(System.text.Encoding.Default.GetChars(strs0, 0, 58))
	If t0.IndexOf (pp0)=-1 Then
		pp0 =New String(System.text.Encoding.Default.GetChars(strs0, 0,57))
	End If
	Sheet(Currentrow,1).Value = pp0
	t0 = t0.Replace(pp0, "")
	strs0= System.text.Encoding.Default.GetBytes(t0.ToCharArray())
    s00 = s00 + 1
    If s00>10000 Then
        Exit While
    End If
End While
Currentrow = Currentrow + 1
Sheet(Currentrow,1).Value = t0


Currentrow = Currentrow + 2
Sheet(Currentrow,1).Value ="                         承诺人签字:"
Currentrow = Currentrow + 2
Sheet(Currentrow,1).Value = "                          " & Format(r.[Item]("申请日期"), "yyyy年M月d日")


' Build is called before Save so the filled cells are written into the saved workbook.
Mybook.Build
Mybook.Save (ProjectPath & "Results\高管报告材料.xls")
' For 注册 "n", the saved file is reopened in Excel, and each worksheet is protected and saved again
' before Excel quits.
If Row.[Item]("注册") = "n" Then
	Dim app As Excel.Application = New Excel.Application
	Dim book As Excel.Workbook
	book = app.Workbooks.Open (ProjectPath & "Results\高管报告材料.xls")
	Dim upass As String
	Dim sh As Excel.Worksheet
	For Each sh In book.Worksheets
		' Each sheet gets its own random 12-character password, and none of them is stored
		' anywhere.
		upass = Foxtable.Rand.NextString (12)
		sh.Protect(Password:=upass)
	Next
	book.Save
	app.Quit
End If
' Opening the file through Process hands it to whatever program is registered for .xls files.
Dim p As Foxtable.Process = New Foxtable.Process
p.File = ProjectPath & "Results\高管报告材料.xls"
p.Start
		End Sub

		''' <summary>
		''' Builds 机构更址申请.xls from the 更址申请 template using the current 机构 row. It follows the same
		''' template check, wrapping, protection and open steps as the executive report.
		''' </summary>
		Sub Click_8e8433a8(ByVal e As Foxtable.ControlEventArgs)
'%UC%<Click(机构列表_更址申请, "机构列表")>
			 
If FileSys.FileExists (ProjectPath & "Template\机构\更址申请.xls") = False Then
	MessageBox.Show ("模板文件不存在!", "提示")
	Exit Sub
End If
'--------------------读入报表信息------------------
Dim Row,Row1 As Row
Row = Tables("报表").Current
Row1 = Tables("机构文件").Current
If Row.[Item]("注册") = "n" AndAlso EncryptFunction.CRCCheckFile (ProjectPath & "Template\机构\更址申请.xls") <> Row1.[Item]("更址申请") Then
    MessageBox.Show ("模板文件被篡改,生成报表失败!", "报表输出")
	Exit Sub
End If

'-------------------生成Excel文件--------------------
Dim Mybook As XLS.Book
Mybook = New XLS.Book (ProjectPath & "Template\机构\更址申请.xls")
'填充数据
Dim Sheet As XLS.Sheet
Sheet = Mybook.Sheets("申请")

Dim t1 As String
Dim strs() As Byte
Dim Currentrow As Short
Dim r As Row
r = Tables("机构").Current
Dim pp As String
Currentrow = 2
' The title and addressee go into fixed rows 1 and 2, and the wrapped body then starts at row 3.
Sheet(1,1).Value = "关于" & r.[Item]("申请单位") & r.[Item]("拟设立机构名称") & "变更住所的请示"
Sheet(2,1).Value = r.[Item]("使用单位") & ":"
t1 = "    根据业务发展及金融服务需要,经" & r.[Item]("申请单位") & "党委办公会议研究决定,拟将" & r.[Item]("申请单位") & r.[Item]("拟设立机构名称") & "住所由" & r.[Item]("变更前住所") & "变更为" & r.[Item]("变更后住所") & "."
strs= System.text.Encoding.Default.GetBytes(t1.ToCharArray())
Dim s As Integer = 0
' Same 58-byte wrapping as in the report generator, with a 57-byte fallback when the cut splits a
' character.
While System.text.Encoding.Default.GetBytes ( t1).Length > 58
	Currentrow = Currentrow + 1
    pp = New String(System.text.Encoding.Default.GetChars(strs, 0, 58))
	If t1.IndexOf (pp)=-1 Then
		pp =New String(System.text.Encoding.Default.GetChars(strs, 0,57))
	End If
	Sheet(Currentrow,1).Value = pp
	t1 = t1.Replace(pp, "")
	strs= System.text.Encoding.Default.GetBytes(t1.ToCharArray())
    s = s + 1
    If s>10000 Then
        Exit While
    End If
End While
Currentrow = Currentrow + 1
Sheet(Currentrow,1).Value = t1
Currentrow = Currentrow + 1
Sheet(Currentrow,1).Value = "    以上事项,提呈" & r.[Item]("使用单位简称") & "行政许可."
Currentrow = Currentrow + 3
Sheet(Currentrow,1).Value = "                   " & r.[Item]("申请单位")
Currentrow = Currentrow + 1
Sheet(Currentrow,1).Value = "                        " & Format(r.[Item]("申请日期"), "yyyy年M月d日")


Mybook.Build
Mybook.Save (ProjectPath & "Results\机构更址申请.xls")
' Protection only applies when 注册 is "n"; otherwise the file opens without sheet passwords.
If Row.[Item]("注册") = "n" Then
	Dim app As Excel.Application = New Excel.Application
	Dim book As Excel.Workbook
	book = app.Workbooks.Open (ProjectPath & "Results\机构更址申请.xls")
	Dim upass As String
	Dim sh As Excel.Worksheet
	For Each sh In book.Worksheets
		upass = Foxtable.Rand.NextString (12)
		sh.Protect(Password:=upass)
	Next
	book.Save
	app.Quit
End If
Dim p As Foxtable.Process = New Foxtable.Process
p.File = Foxtable.ProjectPath & "Results\机构更址申请.xls"
p.Start
		End Sub

End Module
