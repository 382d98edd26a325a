' Two form button handlers. The first builds an approval document from the 批复.xls template. It
' checks that the template exists and, when 注册 is "n", that the template's CRC matches a stored
' value. It then word-wraps paragraphs built from the current 数据 row into both the 批复Y and 批复N
' sheets, keeps the one sheet that matches 批复结果, saves the workbook to Results and opens it. The
' second handler moves the current table to the next row whose 申请单位 matches TextBox5. Option
' Compare Text makes the = string tests here case-insensitive, so 注册 values "n" and "N" both
' count.
Option Compare Text
Imports Foxtable
Imports Foxtable.Events
Imports Foxtable.Global
Imports System.Web.Mail
Imports System.Windows.Forms
Imports Foxtable.CommandEx
Imports System.IO
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Foxtable.Extension
Imports Foxtable.IO
Imports Foxtable.Report
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.VisualBasic
Imports Foxtable.Web.Client


Partial Public Module UserCode
    Public Sub Click_1860e131(ByVal e As Foxtable.ControlEventArgs)
        If Not GlobalProperties.FileSys.FileExists(ProjectPath & "Template\高管\批复.xls") Then
            MessageBox.Show("模板文件不存在!", "提示")
            Exit Sub
        End If
        Dim t1 As Foxtable.Row = Tables("报表").Current
        Dim t2 As Foxtable.Row = Tables("高管文件").Current
        ' When 注册 is "n", the template's CRC must equal the 批复 field of the current 高管文件 row. A
        ' mismatch stops the handler before any workbook is opened or written.
        If t1("注册") = "n" Then
            If Foxtable.EncryptFunction.CRCCheckFile(Global.Foxtable.GlobalProperties.ProjectPath + "Template\高管\批复.xls") <> t2("批复") Then
                MessageBox.Show("模板文件被篡改,生成报表失败!", "报表输出")
                Exit Sub
            End If
        End If
        Dim book As New Foxtable.XLS.Book(ProjectPath & "Template\高管\批复.xls")
        Dim t3 As Foxtable.Row = Tables("数据").Current
        '定义模板处理的起始行
        Dim rowIndex As Int16 = 3
        ' rowIndex starts at 3 and is incremented before every write, so the first wrapped line
        ' lands in row 4 and rowIndex ends on the last row written.
        Dim sheet As Foxtable.XLS.Sheet = book.Sheets("批复Y")
        Dim strY As String = "    你联社《关于对" & t3("拟任人姓名") & "同志进行任职资格审查的请示》(" & t3("申请文号") & ")收悉."
        ' The byte buffer mirrors strY in the default ANSI encoding. It is rebuilt after every
        ' cut, so byte offset 0 always points at the unwritten remainder.
        Dim bufferY As Byte() = System.Text.Encoding.Default.GetBytes(strY.ToCharArray)
        Dim j As Integer
        ' The text is wrapped by bytes rather than characters, at most 58 bytes per row. The 10000
        ' bound only caps the loop, because each pass either exits or removes a chunk.
        For j = 0 To 10000
            Dim len As Integer = System.Text.Encoding.Default.GetBytes(strY).Length
            If len <= 58 Then
                rowIndex += 1
                sheet(rowIndex, 1).Value = strY
                Exit For
            Else
                rowIndex += 1
                Dim buffer1 = System.Text.Encoding.Default.GetChars(bufferY, 0, 58)
                Dim s1 As String = New String(buffer1)
                ' If the cut at 58 bytes splits a double-byte character, the decoded chunk ends in
                ' a character not found in strY, so IndexOf fails and the cut falls back to 57
                ' bytes. On a double-byte code page, four spaces plus 27 two-byte characters is
                ' exactly 58 bytes and is taken whole. With five leading single-byte characters,
                ' byte 58 is the first half of a character, so 57 bytes (five plus 26 characters)
                ' are written instead.
                If strY.IndexOf(s1) = -1 Then
                    Dim buffer2 = System.Text.Encoding.Default.GetChars(bufferY, 0, 57)
                    Dim s2 As String = New String(buffer2)
                    sheet(rowIndex, 1).Value = s2
                    ' Replace removes the written chunk from the remainder, and the next pass
                    ' works on what is left.
                    strY = strY.Replace(s2, "")
                    bufferY = System.Text.Encoding.Default.GetBytes(strY.ToCharArray)
                Else
                    sheet(rowIndex, 1).Value = s1
                    strY = strY.Replace(s1, "")
                    bufferY = System.Text.Encoding.Default.GetBytes(strY.ToCharArray)
                End If
                ' Checking the remainder here writes the final short line in the same pass instead
                ' of waiting for another iteration.
                len = System.Text.Encoding.Default.GetBytes(strY).Length
                If len <= 58 Then
                    rowIndex += 1
                    sheet(rowIndex, 1).Value = strY
                    Exit For
                End If
            End If
        Next
        ' The second paragraph is wrapped the same way and continues directly below the first,
        ' because rowIndex is not reset.
        Dim strY1 As String = "    根据《中国银行业监督管理委员会农村中小金融机构行政许可事项实施办法》有关规定,经审核,核准" & t3("拟任人姓名") & t3("申请单位") & t3("拟任职单位") & t3("拟任职务") & "的任职资格.该高管人员应自批复之日起3个月内到任,并向监管部门报告到任情况.未在上述规定期限内到任的,本批复失效,由" & t3("使用单位简称") & "办理注销手续."
        Dim bufferY1 As Byte() = System.Text.Encoding.Default.GetBytes(strY1.ToCharArray)
        For j = 0 To 10000
            Dim len As Integer = System.Text.Encoding.Default.GetBytes(strY1).Length
            If len <= 58 Then
                rowIndex += 1
                sheet(rowIndex, 1).Value = strY1
                Exit For
            Else
                rowIndex += 1
                Dim buffer1 = System.Text.Encoding.Default.GetChars(bufferY1, 0, 58)
                Dim s1 As String = New String(buffer1)
                If strY1.IndexOf(s1) = -1 Then
                    Dim buffer2 = System.Text.Encoding.Default.GetChars(bufferY1, 0, 57)
                    Dim s2 As String = New String(buffer2)
                    sheet(rowIndex, 1).Value = s2
                    strY1 = strY1.Replace(s2, "")
                    bufferY1 = System.Text.Encoding.Default.GetBytes(strY1.ToCharArray)
                Else
                    sheet(rowIndex, 1).Value = s1
                    strY1 = strY1.Replace(s1, "")
                    bufferY1 = System.Text.Encoding.Default.GetBytes(strY1.ToCharArray)
                End If
                len = System.Text.Encoding.Default.GetBytes(strY1).Length
                If len <= 58 Then
                    rowIndex += 1
                    sheet(rowIndex, 1).Value = strY1
                    Exit For
                End If
            End If
        Next
        ' The closing line goes one row below the last paragraph line and the date two rows
        ' further, leaving one blank row between them.
        sheet(rowIndex + 1, 1).Value = "    此复"
        sheet(rowIndex + 3, 1).Value = "                        " & Format(t3("批复日期"), "yyyy年M月d日")

        ' The rejection sheet is filled with the same wrapping, using its own row counter that
        ' also starts at 3.
        Dim rowIndex1 As Int16 = 3
        Dim sheet1 As Foxtable.XLS.Sheet = book.Sheets("批复N")
        Dim strN As String = "    你社《关于对" & t3("拟任人姓名") & "同志进行任职资格审查的请示》(" & t3("申请文号") & ")收悉."
        Dim bufferN As Byte() = System.Text.Encoding.Default.GetBytes(strN.ToCharArray)
        Dim i As Integer
        For i = 0 To 10000
            Dim len As Integer = System.Text.Encoding.Default.GetBytes(strN).Length
            If len <= 58 Then
                rowIndex1 += 1
                sheet1(rowIndex1, 1).Value = strN
                Exit For
            Else
                rowIndex1 += 1
                Dim buffer1 = System.Text.Encoding.Default.GetChars(bufferN, 0, 58)
                Dim s1 As String = New String(buffer1)
                If strN.IndexOf(s1) = -1 Then
                    Dim buffer2 = System.Text.Encoding.Default.GetChars(bufferN, 0, 57)
                    Dim s2 As String = New String(buffer2)
                    sheet1(rowIndex1, 1).Value = s2
                    strN = strN.Replace(s2, "")
                    bufferN = System.Text.Encoding.Default.GetBytes(strN.ToCharArray)
                Else
                    sheet1(rowIndex1, 1).Value = s1
                    strN = strN.Replace(s1, "")
                    bufferN = System.Text.Encoding.Default.GetBytes(strN.ToCharArray)
                End If
                len = System.Text.Encoding.Default.GetBytes(strN).Length
                If len <= 58 Then
                    rowIndex1 += 1
                    sheet1(rowIndex1, 1).Value = strN
                    Exit For
                End If
            End If
        Next
        ' This paragraph continues on sheet1 below the first rejection paragraph, because
        ' rowIndex1 carries over.
        Dim strN1 As String = "    依据《黑龙江银监局金融机构董事(理事)和高级管理人员任职资格准入规程》,《中国银行业监督管理委员会黑龙江监管局金融机构董事(理事)和高级管理人员任职资格考试管理办法》的相关规定,鉴于" & t3("拟任人姓名") & "未能通过我局统一组织的高级管理人员任职资格考试,经" & t3("使用单位简称") & "研究,认定" & t3("拟任人姓名") & "不具有与拟任职务相适应的知识,不熟悉经济金融法律法规;对" & t3("拟任人姓名") & "拟任" & t3("申请单位") & t3("拟任职单位") & t3("拟任职务") & "的任职资格审核申请不予行政许可,且一年内不再受理其任职资格审核申请.在此期间," & t3("申请单位") & "不得任命或变相以其他职务名称任命,授权" & t3("拟任人姓名") & "实际履行高级管理人员职权."
        Dim bufferN1 As Byte() = System.Text.Encoding.Default.GetBytes(strN1.ToCharArray)
        For i = 0 To 10000
            Dim len As Integer = System.Text.Encoding.Default.GetBytes(strN1).Length
            If len <= 58 Then
                rowIndex1 += 1
                sheet1(rowIndex1, 1).Value = strN1
                Exit For
            Else
                rowIndex1 += 1
                Dim buffer1 = System.Text.Encoding.Default.GetChars(bufferN1, 0, 58)
                Dim s1 As String = New String(buffer1)
                If strN1.IndexOf(s1) = -1 Then
                    Dim buffer2 = System.Text.Encoding.Default.GetChars(bufferN1, 0, 57)
                    Dim s2 As String = New String(buffer2)
                    sheet1(rowIndex1, 1).Value = s2
                    strN1 = strN1.Replace(s2, "")
                    bufferN1 = System.Text.Encoding.Default.GetBytes(strN1.ToCharArray)
                Else
                    sheet1(rowIndex1, 1).Value = s1
                    strN1 = strN1.Replace(s1, "")
                    bufferN1 = System.Text.Encoding.Default.GetBytes(strN1.ToCharArray)
                End If
                len = System.Text.Encoding.Default.GetBytes(strN1).Length
                If len <= 58 Then
                    rowIndex1 += 1
                    sheet1(rowIndex1, 1).Value = strN1
                    Exit For
                End If
            End If
        Next
        sheet1(rowIndex1 + 1, 1).Value = "    此复"
        sheet1(rowIndex1 + 3, 1).Value = "                        " & Format(t3("批复日期"), "yyyy年M月d日")
        ' Build runs only after both sheets are filled, and only then is one of them dropped.
        book.Build()

        ' Only the exact value 核准 (case-insensitive) keeps 批复Y. Any other value, including empty,
        ' keeps 批复N.
        If t3("批复结果") = "核准" Then
            book.Sheets.Remove("批复N")
        Else
            book.Sheets.Remove("批复Y")
        End If
        book.Save(ProjectPath & "Results\批复材料.xls")
        ' When 注册 is "n", the saved file is reopened in Excel and each worksheet is protected with
        ' its own random 12-character password, held only in strpwd.
        If t1("注册") = "n" Then
            Dim app As New Excel.Application
            Dim wb As Excel.Workbook = app.Workbooks.Open(ProjectPath & "Results\批复材料.xls")
            Dim strpwd As String
            For Each ws As Excel.Worksheet In wb.Worksheets
                strpwd = Rand.NextString(12)
                ws.Protect(strpwd)
            Next
            wb.Save()
            app.Quit()
        End If
        ' The saved workbook is opened with whatever program the system associates with .xls
        ' files.
        Dim p As New Foxtable.Process
        p.File = ProjectPath & "Results\批复材料.xls"
        p.Start()
    End Sub
    Public Sub Click_188cf352(ByVal e As Foxtable.ControlEventArgs)
        ' An empty or unset text box stops the search with a prompt.
        Dim tb As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox5")
        If tb.Value = Nothing Then
            MessageBox.Show("请输入查询条件!")
            Exit Sub
        End If
        With CurrentTable
            ' The search starts at the row after the current selection, so repeated clicks step
            ' through successive matches in 申请单位. A result below 0 means no match was found.
            Dim rowindex As Integer = .Find(tb.Value, .RowSel + 1, "申请单位", False, False, True)
            If rowindex > -1 Then
                .Position = rowindex
            Else
                MessageBox.Show("无此记录!")
            End If
        End With
    End Sub
End Module
