Option Compare Text
Imports Foxtable

Partial Public Module UserCode
''' <summary>
''' Fills the 批复.xls template with data from the current 机构 row and writes two sheets: 公告 and 文件.
''' Long paragraphs are wrapped into one cell per row. The file is saved to Results, its sheets are
''' protected when 注册 is "n", and it is then opened.
''' </summary>
Public Sub Click_192ce328(ByVal e As Foxtable.ControlEventArgs)
If Not GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath & "Template\机构\批复.xls") Then
MessageBox.Show("模板文件不存在!", "提示")
Exit Sub
End If
Dim yyzz As Foxtable.Row
yyzz=GlobalProperties.Tables("报表").Current
Dim jgwj As Foxtable.Row
jgwj=GlobalProperties.Tables("机构文件").Current
' The template's CRC is compared with the value stored in the current 机构文件 row only when 注册 on the
' current 报表 row is "n". Otherwise the template is used unchecked.
If yyzz("注册")="n" Then
If EncryptFunction.CRCCheckFile(GlobalProperties.ProjectPath & "Template\机构\批复.xls")<>jgwj("批复") Then
MessageBox.Show("模板文件被篡改,生成报表失败!", "报表输出")
Exit Sub
End If
End If
Dim Book As New Foxtable.XLS.Book(GlobalProperties.ProjectPath & "Template\机构\批复.xls")
Dim row As Foxtable.Row
row=GlobalProperties.Tables("机构").Current
Dim row_num As Int16
' row_num is increased before each write, so the first wrapped line of the notice lands in row 3.
row_num=2
Dim sheet_2 As Foxtable.XLS.Sheet
sheet_2=Book.Sheets("公告")
Dim str As String
str="    经" & row("使用单位") & "批准," & row("申请单位") & row("拟设立机构名称") & "成立并将开业,现将有关事项公告如下:"
Dim by() As Byte
' Width is measured in bytes of the system default encoding, not in characters. On a code page
' where each Chinese character takes two bytes, a 58-byte line holds 29 Chinese characters.
by=System.Text.Encoding.Default.GetBytes(str.ToCharArray)
' The 10000 bound only caps the loop. Each pass writes one or two rows and exits as soon as the
' remainder fits in 58 bytes.
For i As Integer=0 To 10000
If System.Text.Encoding.Default.GetBytes(str).Length<=58 Then
row_num=row_num+1
sheet_2(row_num,1).Value=str
Exit For
Else
row_num=row_num+1
Dim piece As String
' The first 58 bytes are decoded back to text. If byte 58 cuts a two-byte character in half, the
' decoded piece may end in a fallback character that is not in str. IndexOf then returns -1, and
' the piece is taken from 57 bytes instead.
piece=New String(System.Text.Encoding.Default.GetChars(by,0,58))
If str.IndexOf(piece)=-1 Then
piece=New String(System.Text.Encoding.Default.GetChars(by,0,57))
End If
sheet_2(row_num,1).Value=piece
' The written piece is removed from str, and the byte array is rebuilt from what is left, so the
' next pass splits the remainder.
str=str.Replace(piece,"")
by=System.Text.Encoding.Default.GetBytes(str.ToCharArray)
' Worked example for a 100-byte notice. Row 3 gets the first 58 bytes. The 42-byte remainder fits,
' so it goes to row 4 and the loop ends.
If System.Text.Encoding.Default.GetBytes(str).Length<=58 Then
row_num=row_num+1
sheet_2(row_num,1).Value=str
Exit For
Else
End If
End If
Next
' The fixed lines follow the last wrapped row. In the 100-byte example they fill rows 5 to 11, row
' 12 stays blank, and the signature and date go in rows 13 and 14.
sheet_2(row_num+1,1).Value="    机构名称:"&row("申请单位")& row("拟设立机构名称")
sheet_2(row_num+2,1).Value="    机构编码:"& row("许可证号")
sheet_2(row_num+3,1).Value="    批准成立日期:"&row("批复日期")
sheet_2(row_num+4,1).Value="    营业地址:"& row("机构地址")
sheet_2(row_num+5,1).Value="    邮政编码:"&row("邮编")
sheet_2(row_num+6,1).Value="    联系电话:"& row("电话号码")
sheet_2(row_num+7,1).Value="    特此公告"
sheet_2(row_num+9,1).Value="                    " & row("申请单位")
' The approval date is formatted with a Chinese year/month/day pattern without zero padding.
sheet_2(row_num+10,1).Value="                        " & Format(row("批复日期"),"yyyy年M月d日")
' On the 文件 sheet, rows 1 to 3 hold the issuer, title and addressee. The first paragraph therefore
' starts at row 4.
row_num=3
Dim sheet As Foxtable.XLS.Sheet
sheet=Book.Sheets("文件")
sheet(1,1).Value=row("使用单位")
sheet(2,1).Value="关于"& row("申请单位")&row("拟设立机构名称")&"开业的批复"
sheet(3,1).Value=row("申请单位")&":"
Dim str_1 As String
Dim str_3 As String
Dim str_2 As String
Dim str_4 As String
Dim str_5 As String
Dim str_6 As String
Dim str_7 As String
'================================================================================
str_1="    你联社《关于" & row("申请单位") & row("拟设立机构名称") & "开业的请示》(" & row("申请文件编号") & ")和《关于对" & row("拟设机构负责人") & "同志进行任职资格审查的请示》(" & row("负责人任职文号") & ")收悉.根据《中国银行业监督管理委员会农村中小金融机构行政许可事项实施办法》有关规定,现批复如下:"
' This is the same 58-byte wrapping loop as for the notice. row_num carries over from block to
' block, so each clause starts on the row after the previous one ends.
Dim by_1() As Byte
by_1=System.Text.Encoding.Default.GetBytes(str_1.ToCharArray)
For i As Integer=0 To 10000
If System.Text.Encoding.Default.GetBytes(str_1).Length<=58 Then
row_num=row_num+1
sheet(row_num,1).Value=str_1
Exit For
Else
row_num=row_num+1
Dim piece As String
piece=New String(System.Text.Encoding.Default.GetChars(by_1,0,58))
If str_1.IndexOf(piece)=-1 Then
piece=New String(System.Text.Encoding.Default.GetChars(by_1,0,57))
End If
sheet(row_num,1).Value=piece
str_1=str_1.Replace(piece,"")
by_1=System.Text.Encoding.Default.GetBytes(str_1.ToCharArray)
If System.Text.Encoding.Default.GetBytes(str_1).Length<=58 Then
row_num=row_num+1
sheet(row_num,1).Value=str_1
Exit For
Else
End If
End If
Next
'================================================================================
str_2="    一,同意" & row("申请单位") & row("拟设立机构名称") & "开业,核发金融许可证."
Dim by_2() As Byte
by_2=System.Text.Encoding.Default.GetBytes(str_2.ToCharArray)
For i As Integer=0 To 10000
If System.Text.Encoding.Default.GetBytes(str_2).Length<=58 Then
row_num=row_num+1
sheet(row_num,1).Value=str_2
Exit For
Else
row_num=row_num+1
Dim piece As String
piece=New String(System.Text.Encoding.Default.GetChars(by_2,0,58))
If str_2.IndexOf(piece)=-1 Then
piece=New String(System.Text.Encoding.Default.GetChars(by_2,0,57))
End If
sheet(row_num,1).Value=piece
str_2=str_2.Replace(piece,"")
by_2=System.Text.Encoding.Default.GetBytes(str_2.ToCharArray)
If System.Text.Encoding.Default.GetBytes(str_2).Length<=58 Then
row_num=row_num+1
sheet(row_num,1).Value=str_2
Exit For
Else
End If
End If
Next
'================================================================================
'================================================================================
str_3="    二," & row("拟设立机构名称") & "不具法人资格,作为" &row("申请单位") & "的分支机构,接受其行业管理."
Dim by_3() As Byte
by_3=System.Text.Encoding.Default.GetBytes(str_3.ToCharArray)
For i As Integer=0 To 10000
If System.Text.Encoding.Default.GetBytes(str_3).Length<=58 Then
row_num=row_num+1
sheet(row_num,1).Value=str_3
Exit For
Else
row_num=row_num+1
Dim piece As String
piece=New String(System.Text.Encoding.Default.GetChars(by_3,0,58))
If str_3.IndexOf(piece)=-1 Then
piece=New String(System.Text.Encoding.Default.GetChars(by_3,0,57))
End If
sheet(row_num,1).Value=piece
str_3=str_3.Replace(piece,"")
by_3=System.Text.Encoding.Default.GetBytes(str_3.ToCharArray)
If System.Text.Encoding.Default.GetBytes(str_3).Length<=58 Then
row_num=row_num+1
sheet(row_num,1).Value=str_3
Exit For
Else
End If
End If
Next
'================================================================================
str_4="    三,核准" & row("拟设机构负责人") & row("拟设立机构名称") & "主任的任职资格,核定该信用社住所为" &row("机构地址") & "."
Dim by_4() As Byte
by_4=System.Text.Encoding.Default.GetBytes(str_4.ToCharArray)
For i As Integer=0 To 10000
If System.Text.Encoding.Default.GetBytes(str_4).Length<=58 Then
row_num=row_num+1
sheet(row_num,1).Value=str_4
Exit For
Else
row_num=row_num+1
Dim piece As String
piece=New String(System.Text.Encoding.Default.GetChars(by_4,0,58))
If str_4.IndexOf(piece)=-1 Then
piece=New String(System.Text.Encoding.Default.GetChars(by_4,0,57))
End If
sheet(row_num,1).Value=piece
str_4=str_4.Replace(piece,"")
by_4=System.Text.Encoding.Default.GetBytes(str_4.ToCharArray)
If System.Text.Encoding.Default.GetBytes(str_4).Length<=58 Then
row_num=row_num+1
sheet(row_num,1).Value=str_4
Exit For
Else
End If
End If
Next
'================================================================================
'================================================================================
str_5="    四,核定该信用社业务范围为:办理存贷款,国内结算业务;办理个人储蓄业务;代理其他银行的"& _
"金融业务;代理收付款项及受托代办保险业务;买卖政府债券,代理发行,代理兑付,承销政府"& _
"债券;办理经银行业监督管理机构批准的其他业务."
Dim by_5() As Byte
by_5=System.Text.Encoding.Default.GetBytes(str_5.ToCharArray)
For i As Integer=0 To 10000
If System.Text.Encoding.Default.GetBytes(str_5).Length<=58 Then
row_num=row_num+1
sheet(row_num,1).Value=str_5
Exit For
Else
row_num=row_num+1
Dim piece As String
piece=New String(System.Text.Encoding.Default.GetChars(by_5,0,58))
If str_5.IndexOf(piece)=-1 Then
piece=New String(System.Text.Encoding.Default.GetChars(by_5,0,57))
End If
sheet(row_num,1).Value=piece
str_5=str_5.Replace(piece,"")
by_5=System.Text.Encoding.Default.GetBytes(str_5.ToCharArray)
If System.Text.Encoding.Default.GetBytes(str_5).Length<=58 Then
row_num=row_num+1
sheet(row_num,1).Value=str_5
Exit For
Else
End If
End If
Next
'================================================================================
str_6="    五,请你联社自接到本批复之日起10日内持此文及其他相关材料,到" & row("使用单位简称") &  _
"领取金融许可证.并到工商行政管理及税务部门办理开业登记,完成登记手续后1个月内向" & row("使用单位简称") & "报告相关情况."
Dim by_6() As Byte
by_6=System.Text.Encoding.Default.GetBytes(str_6.ToCharArray)
For i As Integer=0 To 10000
If System.Text.Encoding.Default.GetBytes(str_6).Length<=58 Then
row_num=row_num+1
sheet(row_num,1).Value=str_6
Exit For
Else
row_num=row_num+1
Dim piece As String
piece=New String(System.Text.Encoding.Default.GetChars(by_6,0,58))
If str_6.IndexOf(piece)=-1 Then
piece=New String(System.Text.Encoding.Default.GetChars(by_6,0,57))
End If
sheet(row_num,1).Value=piece
str_6=str_6.Replace(piece,"")
by_6=System.Text.Encoding.Default.GetBytes(str_6.ToCharArray)
If System.Text.Encoding.Default.GetBytes(str_6).Length<=58 Then
row_num=row_num+1
sheet(row_num,1).Value=str_6
Exit For
Else
End If
End If
Next
'================================================================================
str_7="    六,你联社应当自领取营业执照之日起6个月内完成上述机构开业并向监管部门报告相关" & _
"情况.如未能按期开业,应当在开业期限届满前1个月向" & row("使用单位简称") & _
"提交开业延期申请,开业延期的最长期限为3个月.未在规定时限内开业的,原开业核准文件失" & _
"效,由" & row("使用单位简称") & "办理开业许可注销手续."
Dim by_7() As Byte
by_7=System.Text.Encoding.Default.GetBytes(str_7.ToCharArray)
For i As Integer=0 To 10000
If System.Text.Encoding.Default.GetBytes(str_7).Length<=58 Then
row_num=row_num+1
sheet(row_num,1).Value=str_7
Exit For
Else
row_num=row_num+1
Dim piece As String
piece=New String(System.Text.Encoding.Default.GetChars(by_7,0,58))
If str_7.IndexOf(piece)=-1 Then
piece=New String(System.Text.Encoding.Default.GetChars(by_7,0,57))
End If
sheet(row_num,1).Value=piece
str_7=str_7.Replace(piece,"")
by_7=System.Text.Encoding.Default.GetBytes(str_7.ToCharArray)
If System.Text.Encoding.Default.GetBytes(str_7).Length<=58 Then
row_num=row_num+1
sheet(row_num,1).Value=str_7
Exit For
Else
End If
End If
Next
'================================================================================
'================================================================================
sheet(row_num+1,1).Value="    此复."
sheet(row_num+3,1).Value="                        " & Format(row("批复日期"),"yyyy年M月d日")
' Build fills the template from the tables. The three directory sheets are then removed, so the
' saved file holds only the sheets kept for this reply.
Book.Build()
Book.Sheets.Remove("更名目录")
Book.Sheets.Remove("更址目录")
Book.Sheets.Remove("终止目录")
Book.Save(GlobalProperties.ProjectPath & "Results\机构批复.xls")
' When 注册 is "n", the saved file is reopened in Excel through Office interop and each worksheet is
' protected. Each sheet gets a random 12-character password that the shown code does not keep.
If yyzz("注册")="n" Then
Dim app As New Microsoft.Office.Interop.Excel.Application
Dim Mybook1 As Microsoft.Office.Interop.Excel.Workbook
Dim Mysheet1 As Microsoft.Office.Interop.Excel.Worksheet
Mybook1 = app.Workbooks.Open(GlobalProperties.ProjectPath & "Results\机构批复.xls")
For Each Mysheet1 In Mybook1.Worksheets
Dim pwd As String = Rand.NextString(12)
Mysheet1.Protect(pwd)
Next
' The protected workbook is saved over the same Results file before Excel is closed.
Mybook1.Save()
app.Quit()
End If
' Opens the finished workbook with the program associated with its file type.
Dim pr As New Foxtable.Process
pr.File=GlobalProperties.ProjectPath & "Results\机构批复.xls"
pr.Start
End Sub

''' <summary>
''' The 民族 list is rebuilt from 设置 each time the control is entered, so edits to 设置 show without
''' reopening the form.
''' </summary>
Public Sub Enter_1a73d8f7(ByVal e As Foxtable.ControlEventArgs)
Dim cboMinZu As Foxtable.WinForm.ComboBox
cboMinZu = GlobalProperties.Forms("报告制数据").Controls("ComboBox6")
cboMinZu.ComboList=GlobalProperties.DataTables("设置").GetComboListString("民族", "", "")
End Sub

''' <summary>
''' Moves 机构 to the next row only when the current row has a 编号. Either way, focus goes back to
''' textbox1 for further entry.
''' </summary>
Public Sub Click_1d33d304(ByVal e As Foxtable.ControlEventArgs)
Dim row As Foxtable.Row
row = GlobalProperties.Tables("机构").Current
If row("编号")=Nothing Then
MessageBox.Show("编号不能为空!","提示")
e.Form.Controls("textbox1").Select
Exit Sub
End If
GlobalProperties.Tables("机构").Position = GlobalProperties.Tables("机构").Position + 1
e.Form.Controls("textbox1").Select
End Sub

''' <summary>
''' Imports one encrypted .pyh record into 机构. The file is first decrypted to a temporary mdb.mdb
''' and checked in the staging table 导入验证. It is then merged as new data, merged as an overwrite, or
''' refused. The temporary file is deleted on every path once it has been read.
''' </summary>
Public Sub Click_1e4f5567(ByVal e As Foxtable.ControlEventArgs)
' Marks the session as being in import mode. The form load handlers set this variable back to
' "sjlr".
GlobalProperties.Vars.Var("daorushibie")="ggdr"
' The staging table is emptied so the check below only sees rows from the chosen file.
GlobalProperties.DataTables("导入验证").DataRows.Clear(True)
If Not GlobalProperties.FileSys.DirectoryExists(GlobalProperties.ProjectPath & "Template") Then
MessageBox.Show("系统文件被篡改或丢失,无法导入数据!", "警告")
Exit Sub
End If
' Any leftover mdb.mdb is removed so the decrypt step writes a fresh file.
If GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath & "Template\mdb.mdb") Then
GlobalProperties.FileSys.DeleteFile(GlobalProperties.ProjectPath & "Template\mdb.mdb",Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
End If
Dim Dialog  As New System.Windows.Forms.OpenFileDialog
Dialog.Filter="导入数据|*.pyh"
If Dialog.ShowDialog()=System.Windows.Forms.DialogResult.OK Then
EncryptFunction.DecryptFile(Dialog.FileName, GlobalProperties.ProjectPath & "Template\mdb.mdb","foxggad")
' The data is merged into 导入验证 first, so 机构 is not touched until the record passes the check.
Dim mg17 As New Foxtable.Merger()
Dim row17 As Foxtable.DataRow
mg17.SourcePath=GlobalProperties.ProjectPath & "Template\mdb.mdb"
mg17.SourceTableName="机构"
mg17.DataTableName="导入验证"
mg17.Merge()
Dim currentRow As Foxtable.Row
currentRow = GlobalProperties.Tables("导入验证").Current
Dim str1 As String '-- 用于判断文件是否被篡改   
' This is the same nested MD5 of 编号, 申请事项 and 申请单位 that the export handler stores in 导入校对. It only
' matches if those three fields have not changed since export.
str1 = EncryptFunction.MD5Encrypt( EncryptFunction.MD5Encrypt( currentRow("编号")) & EncryptFunction.MD5Encrypt(currentRow("申请事项")) & EncryptFunction.MD5Encrypt(currentRow("申请单位")) )
' On a mismatch, the temporary file is deleted and the import stops, leaving 机构 as it was.
If currentRow("导入校对")<>str1 Then
MessageBox.Show("该数据本系统无法识别!", "警告")
If GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath & "Template\mdb.mdb") Then
GlobalProperties.FileSys.DeleteFile(GlobalProperties.ProjectPath & "Template\mdb.mdb",Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
End If
Exit Sub
End If
' Looks for an existing 机构 row with the same 编号. Quotes are doubled so the number stays one
' literal in the filter.
row17 = GlobalProperties.DataTables("机构").Find("编号 ='"&("" & currentRow("编号")).Replace("'","''")&"'", "", 0)
If Not row17 Is Nothing Then
' A row already marked 更新 = "y" is never overwritten.
If row17("更新")="y" Then
MessageBox.Show("编号为:"&currentRow("编号")&"的数据存在,且已用于更新关联数据库,不能导入!","提示")
If GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath & "Template\mdb.mdb") Then
GlobalProperties.FileSys.DeleteFile(GlobalProperties.ProjectPath & "Template\mdb.mdb",Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
End If
Exit Sub
Else
Dim result1 As DialogResult
result1=MessageBox.Show("编号为:"&currentRow("编号")&"的数据已存在,是否覆盖原数据?","提示",MessageBoxButtons.YesNo, MessageBoxIcon.Question)
' On Yes, every 机构 row with that 编号 is deleted before the merge, so the imported copy replaces
' them rather than sitting beside them.
If result1 = DialogResult.Yes Then
GlobalProperties.DataTables("机构").DeleteFor("[编号]='"& ("" & currentRow("编号")).Replace("'","''") &"'")
Dim Mg1 As New Merger
Mg1.SourcePath=GlobalProperties.ProjectPath & "Template\mdb.mdb"
Mg1.SourceTableName="机构"
Mg1.DataTableName="机构"
Mg1.Merge()
If GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath & "Template\mdb.mdb") Then
GlobalProperties.FileSys.DeleteFile(GlobalProperties.ProjectPath & "Template\mdb.mdb",Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
End If
MessageBox.Show("数据覆盖成功!", "提示")
ElseIf GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath & "Template\mdb.mdb") Then
GlobalProperties.FileSys.DeleteFile(GlobalProperties.ProjectPath & "Template\mdb.mdb",Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
End If
End If
Else
' With no existing row for this 编号, the decrypted table is merged straight into 机构.
Dim Mg1 As New Merger
Mg1.SourcePath=GlobalProperties.ProjectPath & "Template\mdb.mdb"
Mg1.SourceTableName="机构"
Mg1.DataTableName="机构"
Mg1.Merge()
If GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath & "Template\mdb.mdb") Then
GlobalProperties.FileSys.DeleteFile(GlobalProperties.ProjectPath & "Template\mdb.mdb",Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
End If
End If
End If
End Sub

''' <summary>
''' This is the same refresh of the 民族 list, applied to ComboBox6 on the 核准制数据 form.
''' </summary>
Public Sub Enter_1ed2b88b(ByVal e As Foxtable.ControlEventArgs)
Dim cboMinZu As Foxtable.WinForm.ComboBox
cboMinZu = GlobalProperties.Forms("核准制数据").Controls("ComboBox6")
cboMinZu.ComboList=GlobalProperties.DataTables("设置").GetComboListString("民族", "", "")
End Sub

End Module
