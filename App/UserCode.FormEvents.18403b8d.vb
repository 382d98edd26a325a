' Builds a branch-closure notice and approval document from an Excel template, filling the "公告"
' and "文件" sheets from the current "机构" row. The output is saved under Results and opened. When
' the current "报表" row's 注册 is "n", the template's checksum must first match the stored value.
' Afterwards every worksheet of the saved file is protected through Excel automation. Long
' paragraphs are wrapped into successive column-1 cells by a byte-width loop that is repeated for
' each paragraph.
Option Compare Text

Imports System.Text
Imports Foxtable
Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Module UserCode


#Region "表"

#Region "机构"

    ''' <summary>
    ''' Takes its data from the current rows of three tables, so those rows must be positioned
    ''' before the click. Nothing is written if the template is missing or fails the checksum.
    ''' </summary>
    Public Sub Click_18403b8d(ByVal e As Foxtable.ControlEventArgs)
        If GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath & "Template\机构\批复.xls") = False Then
            MessageBox.Show("模板文件不存在!", "提示")
            Return
        End If
        Dim r As Foxtable.Row = GlobalProperties.Tables("报表").Current
        Dim pr As Foxtable.Row = GlobalProperties.Tables("机构文件").Current
        ' Option Compare Text makes this comparison case-insensitive, so "N" takes the same path
        ' as "n".
        If r("注册") = "n" Then
            ' The template's CRC is compared with the value in the current "机构文件" row's 批复 column.
            ' Any difference stops generation before the workbook is opened.
            If EncryptFunction.CRCCheckFile(GlobalProperties.ProjectPath & "Template\机构\批复.xls") <> pr("批复") Then
                MessageBox.Show("模板文件被篡改,生成报表失败!", "报表输出")
                Return
            End If
        End If
        '打开模板
        Dim xlsbook As XLS.Book
        xlsbook = New XLS.Book(GlobalProperties.ProjectPath & "Template\机构\批复.xls")


        Dim row As Foxtable.Row = GlobalProperties.Tables("机构").Current
        ' num is the last row written on the notice sheet, so the first wrapped line lands in row
        ' 3. Each write increments it first.
        Dim num As Int16 = 2
        ' rowNum plays the same role on the approval sheet; rows 1 to 3 are filled directly below,
        ' so body text starts at row 4.
        Dim rowNum As Int16 = 3

        Dim str23, str3 As String

        '填充文件1

        Dim sheet1 As XLS.Sheet = xlsbook.Sheets("公告")

        ' Text, including its four leading spaces, is built from row fields. The approval date is
        ' rendered in the template's year-month-day pattern.
        str23 = "    经" & row("使用单位") & "批准," & row("申请单位") & row("拟设立机构名称") & "于" & Format(row("批复日期"), "yyyy年M月d日") & "撤销,现将有关事项公告如下:"

        ' The byte array is the current text in the default ANSI code page. Chunk boundaries are
        ' measured in these bytes, not in characters.
        Dim nowBytes1() As Byte = Encoding.Default.GetBytes(str23.ToCharArray)
        Dim nowNum1 As Int32 = 0
        Dim strSplit1 As String

        ' The counter only caps the loop at 10001 passes. Each pass normally emits one line, and
        ' the loop exits once the remainder fits.
        Do While nowNum1 <= 10000
            ' Text of 58 bytes or fewer goes into a single cell. For example, under a double-byte
            ' code page 29 Chinese characters make 58 bytes and fit on one line.
            If Encoding.Default.GetBytes(str23).Length <= 58 Then
                num = num + 1
                sheet1.Item(num, 1).Value = str23
                Exit Do
            Else
                num = num + 1
                ' The first 58 bytes are decoded as one line. If byte 58 is the first half of a
                ' double-byte character, the decoded text will not occur in the string.
                strSplit1 = New String(Encoding.Default.GetChars(nowBytes1, 0, 58))
                ' If the decoded chunk is not found in the text, 57 bytes are used instead, so a
                ' split character is never written.
                If str23.IndexOf(strSplit1) = -1 Then
                    strSplit1 = New String(Encoding.Default.GetChars(nowBytes1, 0, 57))
                End If
                sheet1.Item(num, 1).Value = strSplit1
                ' Replace removes the emitted chunk text from what is left, and the bytes are
                ' recomputed from the shortened string for the next pass.
                str23 = str23.Replace(strSplit1, "")
                nowBytes1 = Encoding.Default.GetBytes(str23.ToCharArray)
                ' This check writes a remainder that now fits without another pass. For example,
                ' 70 bytes give a 58-byte row and then a 12-byte row, two rows in total.
                If Encoding.Default.GetBytes(str23).Length <= 58 Then
                    num = num + 1
                    sheet1.Item(num, 1).Value = str23
                    Exit Do
                End If
            End If
            nowNum1 = nowNum1 + 1
        Loop

        ' Second paragraph of the notice. It continues from num, so it follows directly below the
        ' first.
        str3 = "    " & row("申请单位") & row("拟设立机构名称") & "正式撤销,原存款等业务并入" & row("申请单位") & row("并入机构") & ",地址:" & row("并入机构地址") & "."

        Dim nowBytes2() As Byte = Encoding.Default.GetBytes(str3.ToCharArray)
        Dim nowNum2 As Int32 = 0
        Dim strSplit2 As String

        Do While nowNum2 <= 10000
            If Encoding.Default.GetBytes(str3).Length <= 58 Then
                num = num + 1
                sheet1.Item(num, 1).Value = str3
                Exit Do
            Else
                num = num + 1
                strSplit2 = New String(Encoding.Default.GetChars(nowBytes2, 0, 58))
                If str3.IndexOf(strSplit2) = -1 Then
                    strSplit2 = New String(Encoding.Default.GetChars(nowBytes2, 0, 57))
                End If
                sheet1.Item(num, 1).Value = strSplit2
                str3 = str3.Replace(strSplit2, "")
                nowBytes2 = Encoding.Default.GetBytes(str3.ToCharArray)
                If Encoding.Default.GetBytes(str3).Length <= 58 Then
                    num = num + 1
                    sheet1.Item(num, 1).Value = str3
                    Exit Do
                End If
            End If
            nowNum2 = nowNum2 + 1
        Loop

        ' Footer rows are placed relative to the last wrapped row. num + 3 is left empty as a gap
        ' before the signature block.
        sheet1.Item(num + 1, 1).Value = "    联系人:" & row("联系人") & "     联系电话:" & row("联系电话")
        sheet1.Item(num + 2, 1).Value = "    特此公告"
        sheet1.Item(num + 4, 1).Value = "                    " & row("申请单位")
        sheet1.Item(num + 5, 1).Value = "                        " & Format(row("批复日期"), "yyyy年M月d日")

        '填充文件2

        Dim sheet2 As XLS.Sheet = xlsbook.Sheets("文件")

        ' Header rows 1 to 3 are short single lines and are written directly, without wrapping.
        sheet2.Item(1, 1).Value = row("使用单位")
        sheet2.Item(2, 1).Value = "关于" & row("申请单位") & row("拟设立机构名称") & "机构终止的批复"
        sheet2.Item(3, 1).Value = row("申请单位") & ":"

        ' str3 is reused for every approval paragraph. Each paragraph gets a fresh byte array and
        ' counter, while rowNum carries on between paragraphs.
        str3 = "    你联社《关于" & row("申请单位") & row("拟设立机构名称") & "终止营业的请示》(" & row("申请文件编号") & ")收悉.根据《中国银行业监督管理委员会农村中小金融机构行政许可事项实施办法》有关规定,现批复如下:"

        Dim nowBytes3() As Byte = Encoding.Default.GetBytes(str3.ToCharArray)
        Dim nowNum3 As Int32 = 0
        Dim strSplit3 As String

        Do While nowNum3 <= 10000
            If Encoding.Default.GetBytes(str3).Length <= 58 Then
                rowNum = rowNum + 1
                sheet2.Item(rowNum, 1).Value = str3
                Exit Do
            Else
                rowNum = rowNum + 1
                strSplit3 = New String(Encoding.Default.GetChars(nowBytes3, 0, 58))
                If str3.IndexOf(strSplit3) = -1 Then
                    strSplit3 = New String(Encoding.Default.GetChars(nowBytes3, 0, 57))
                End If
                sheet2.Item(rowNum, 1).Value = strSplit3
                str3 = str3.Replace(strSplit3, "")
                nowBytes3 = Encoding.Default.GetBytes(str3.ToCharArray)
                If Encoding.Default.GetBytes(str3).Length <= 58 Then
                    rowNum = rowNum + 1
                    sheet2.Item(rowNum, 1).Value = str3
                    Exit Do
                End If
            End If
            nowNum3 = nowNum3 + 1
        Loop

        ' First numbered clause. The applicant and branch names appear several times, which can
        ' push the text across multiple rows.
        str3 = "    一,同意" & row("申请单位") & row("拟设立机构名称") & "终止营业,机构退出市场;终止后将" & row("申请单位") & row("拟设立机构名称") & "经营的业务并入" & row("申请单位") & row("并入机构") & ",人员由你联社统一分配."

        Dim nowBytes4() As Byte = Encoding.Default.GetBytes(str3.ToCharArray)
        Dim nowNum4 As Int32 = 0
        Dim strSplit4 As String

        Do While nowNum4 <= 10000
            If Encoding.Default.GetBytes(str3).Length <= 58 Then
                rowNum = rowNum + 1
                sheet2.Item(rowNum, 1).Value = str3
                Exit Do
            Else
                rowNum = rowNum + 1
                strSplit4 = New String(Encoding.Default.GetChars(nowBytes4, 0, 58))
                If str3.IndexOf(strSplit4) = -1 Then
                    strSplit4 = New String(Encoding.Default.GetChars(nowBytes4, 0, 57))
                End If
                sheet2.Item(rowNum, 1).Value = strSplit4
                str3 = str3.Replace(strSplit4, "")
                nowBytes4 = Encoding.Default.GetBytes(str3.ToCharArray)
                If Encoding.Default.GetBytes(str3).Length <= 58 Then
                    rowNum = rowNum + 1
                    sheet2.Item(rowNum, 1).Value = str3
                    Exit Do
                End If
            End If
            nowNum4 = nowNum4 + 1
        Loop

        ' This clause uses no row fields, so its length and row count stay the same on every run.
        str3 = "    二,你联社应认真组织相关的业务交接及稽核审计工作,妥善处理网点终止营业后的清理及善后工作."

        Dim nowBytes5() As Byte = Encoding.Default.GetBytes(str3.ToCharArray)
        Dim nowNum5 As Int32 = 0
        Dim strSplit5 As String

        Do While nowNum5 <= 10000
            If Encoding.Default.GetBytes(str3).Length <= 58 Then
                rowNum = rowNum + 1
                sheet2.Item(rowNum, 1).Value = str3
                Exit Do
            Else
                rowNum = rowNum + 1
                strSplit5 = New String(Encoding.Default.GetChars(nowBytes5, 0, 58))
                If str3.IndexOf(strSplit5) = -1 Then
                    strSplit5 = New String(Encoding.Default.GetChars(nowBytes5, 0, 57))
                End If
                sheet2.Item(rowNum, 1).Value = strSplit5
                str3 = str3.Replace(strSplit5, "")
                nowBytes5 = Encoding.Default.GetBytes(str3.ToCharArray)
                If Encoding.Default.GetBytes(str3).Length <= 58 Then
                    rowNum = rowNum + 1
                    sheet2.Item(rowNum, 1).Value = str3
                    Exit Do
                End If
            End If
            nowNum5 = nowNum5 + 1
        Loop

        ' Clause three follows the same wrapping as the others, starting one row below where
        ' clause two ended.
        str3 = "    三,为方便广大客户办理各项业务,你联社要在指定新闻媒介公告" & row("申请单位") & row("拟设立机构名称") & "机构终止情况,防止出现不良影响;同时在" & row("申请单位") & row("拟设立机构名称") & "原址设立永久公告牌,维护客户合法权益."

        Dim nowBytes6() As Byte = Encoding.Default.GetBytes(str3.ToCharArray)
        Dim nowNum6 As Int32 = 0
        Dim strSplit6 As String

        Do While nowNum6 <= 10000
            If Encoding.Default.GetBytes(str3).Length <= 58 Then
                rowNum = rowNum + 1
                sheet2.Item(rowNum, 1).Value = str3
                Exit Do
            Else
                rowNum = rowNum + 1
                strSplit6 = New String(Encoding.Default.GetChars(nowBytes6, 0, 58))
                If str3.IndexOf(strSplit6) = -1 Then
                    strSplit6 = New String(Encoding.Default.GetChars(nowBytes6, 0, 57))
                End If
                sheet2.Item(rowNum, 1).Value = strSplit6
                str3 = str3.Replace(strSplit6, "")
                nowBytes6 = Encoding.Default.GetBytes(str3.ToCharArray)
                If Encoding.Default.GetBytes(str3).Length <= 58 Then
                    rowNum = rowNum + 1
                    sheet2.Item(rowNum, 1).Value = str3
                    Exit Do
                End If
            End If
            nowNum6 = nowNum6 + 1
        Loop

        ' The short-name column 使用单位简称 is used here instead of the full 使用单位.
        str3 = "    四,你联社应在接到批复文件后10日内将" & row("申请单位") & row("拟设立机构名称") & "金融许可证(附新闻媒介公告收据复印件)缴回" & row("使用单位简称") & ",并到工商行政管理部门办理注销登记."

        Dim nowBytes7() As Byte = Encoding.Default.GetBytes(str3.ToCharArray)
        Dim nowNum7 As Int32 = 0
        Dim strSplit7 As String

        Do While nowNum7 <= 10000
            If Encoding.Default.GetBytes(str3).Length <= 58 Then
                rowNum = rowNum + 1
                sheet2.Item(rowNum, 1).Value = str3
                Exit Do
            Else
                rowNum = rowNum + 1
                strSplit7 = New String(Encoding.Default.GetChars(nowBytes7, 0, 58))
                If str3.IndexOf(strSplit7) = -1 Then
                    strSplit7 = New String(Encoding.Default.GetChars(nowBytes7, 0, 57))
                End If
                sheet2.Item(rowNum, 1).Value = strSplit7
                str3 = str3.Replace(strSplit7, "")
                nowBytes7 = Encoding.Default.GetBytes(str3.ToCharArray)
                If Encoding.Default.GetBytes(str3).Length <= 58 Then
                    rowNum = rowNum + 1
                    sheet2.Item(rowNum, 1).Value = str3
                    Exit Do
                End If
            End If
            nowNum7 = nowNum7 + 1
        Loop

        ' Closing line and date are offset from the last body row, leaving rowNum + 2 blank.
        sheet2.Item(rowNum + 1, 1).Value = "    此复."
        sheet2.Item(rowNum + 3, 1).Value = "                        " & Format(row("批复日期"), "yyyy年M月d日")

        ' Build runs before the unused directory sheets are removed and the book is saved, so only
        ' the filled sheets reach the output file.
        xlsbook.Build()
        xlsbook.Sheets.Remove("更名目录")
        xlsbook.Sheets.Remove("更址目录")
        xlsbook.Sheets.Remove("设立目录")
        ' The file is saved to a fixed path, so each run overwrites the previous result.
        xlsbook.Save(GlobalProperties.ProjectPath & "Results\机构批复.xls")

        ' Same 注册 test as the checksum gate. Only then is the saved file reopened in Excel for
        ' sheet protection.
        If r("注册") = "n" Then
            Dim xls As Excel.Application
            Dim wb As Excel.Workbook
            Dim pwd As String
            xls = New Excel.ApplicationClass
            wb = xls.Workbooks.Open(GlobalProperties.ProjectPath & "Results\机构批复.xls")
            Dim s As Excel.Worksheet
            For Each s In wb.Worksheets
                ' Each sheet gets its own 12-character password from Rand.NextString. The value
                ' lives only in pwd and is replaced on the next iteration.
                pwd = Rand.NextString(12)
                s.Protect(pwd)
            Next
            ' The workbook must be saved before Quit, or the protection applied to the open copy
            ' is lost.
            wb.Save()
            xls.Quit()
        End If

        ' Starting the saved path opens it with the program associated with .xls files, whether or
        ' not protection was applied.
        Dim prc As New Process
        prc.File = GlobalProperties.ProjectPath & "Results\机构批复.xls"
        prc.Start()
    End Sub

#End Region

#End Region

End Module
