' Event handlers for the project's forms, each reading or moving the current row of a named table.
' One handler fills a spreadsheet template from the current rows of 数据, 报表 and 高管文件, saves it and
' opens it; the others open a form, move or search a table position, load combo boxes from a code
' string, or preview a licence image. The handlers share no state except the global tables, forms
' and variables. Option Compare Text makes the "=" and "<>" string tests case-insensitive, so a 注册
' value of "N" matches "n" as well.
Option Compare Text
Imports Foxtable
Imports System.Windows.Forms

Partial Public Module UserCode
    ''' <summary>
    ''' Opens the 资质审核 form, passing Integer.MaxValue for both arguments.
    ''' </summary>
    Public Sub Click_028def75(ByVal e As Foxtable.ControlEventArgs)
        GlobalProperties.Forms("资质审核").Open(Integer.MaxValue, Integer.MaxValue)

    End Sub
    ''' <summary>
    ''' Builds the application workbook. It checks the template, fills named marks and wraps long
    ''' paragraphs onto sheets 3, 4 and 5. It then saves to Results, locks the sheets in
    ''' unregistered mode and launches the saved file.
    ''' </summary>
    Public Sub Click_040ff544(ByVal e As Foxtable.ControlEventArgs)
        '模板文件存在性
        If Not GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath & "Template\高管\高管申请.xls") Then
            MessageBox.Show("模板文件不存在!", "提示")
            Exit Sub
        End If
        '验证校验
        Dim drp As Row, drm As Row
        ' drp supplies the 注册 flag that switches both the template check and the sheet locking
        ' below; drm supplies the expected checksum of the template.
        drp = GlobalProperties.Tables("报表").Current
        drm = GlobalProperties.Tables("高管文件").Current
        ' The checksum is compared only when 注册 is "n", so in any other mode an edited template is
        ' still used.
        If drp("注册") = "n" AndAlso EncryptFunction.CRCCheckFile(GlobalProperties.ProjectPath & "Template\高管\高管申请.xls") <> drm("高管申请") Then
            MessageBox.Show("模板文件被篡改,生成报表失败!", "报表输出")
            Exit Sub
        End If
        Dim bk As New Xls.Book(GlobalProperties.ProjectPath & "Template\高管\高管申请.xls")
        Dim i, j, k, ivPos As Integer
        Dim rowIndex As Short
        ' Each resume field gives four "|"-separated parts; missing parts stay empty.
        Dim jl1() As String = (GlobalProperties.Tables("数据").Current("简历1") & "").Split("|")
        ' ReDim Preserve to upper bound 3 gives exactly four parts: "2001|2005|A|B|C" keeps 2001,
        ' 2005, A and B, and drops C.
        ReDim Preserve jl1(3)
        bk.Marks.Add("jl1", jl1(0) & "至" & jl1(1) & "在" & jl1(2) & "任" & jl1(3))
        Dim jl2() As String = (GlobalProperties.Tables("数据").Current("简历2") & "").Split("|")
        ReDim Preserve jl2(3)
        bk.Marks.Add("jl2", jl2(0) & "至" & jl2(1) & "在" & jl2(2) & "任" & jl2(3))
        Dim jl3() As String = (GlobalProperties.Tables("数据").Current("简历3") & "").Split("|")
        ReDim Preserve jl3(3)
        bk.Marks.Add("jl3", jl3(0) & "至" & jl3(1) & "在" & jl3(2) & "任" & jl3(3))
        Dim jl4() As String = (GlobalProperties.Tables("数据").Current("简历4") & "").Split("|")
        ReDim Preserve jl4(3)
        bk.Marks.Add("jl4", jl4(0) & "至" & jl4(1) & "在" & jl4(2) & "任" & jl4(3))
        Dim jl5() As String = (GlobalProperties.Tables("数据").Current("简历5") & "").Split("|")
        ReDim Preserve jl5(3)
        bk.Marks.Add("jl5", jl5(0) & "至" & jl5(1) & "在" & jl5(2) & "任" & jl5(3))
        Dim jl6() As String = (GlobalProperties.Tables("数据").Current("简历6") & "").Split("|")
        ReDim Preserve jl6(3)
        bk.Marks.Add("jl6", jl6(0) & "至" & jl6(1) & "在" & jl6(2) & "任" & jl6(3))
        Dim drb As Row = GlobalProperties.Tables("数据").Current
        ' Joining the four member fields and splitting again gives the 20 parts for marks 0 to 19,
        ' five parts in each field; missing parts stay empty.
        Dim cyc As String = drb("成员1") & "|" & drb("成员2") & "|" & drb("成员3") & "|" & drb("成员4")
        Dim cycc() As String = cyc.Split("|"c)
        ' A member field with more than five parts pushes the later fields' parts to higher marks,
        ' and parts past the twentieth are dropped. For example, six parts in 成员1 put 成员2's first
        ' part at mark 6.
        ReDim Preserve cycc(19)
        For i = 0 To 19
            bk.Marks.Add(i, cycc(i))
        Next i
        'sheet3(理事会)
        rowIndex = 4
        Dim sheet30 As Xls.Sheet = bk.Sheets("3")
        Dim strs As String = "    根据工作需要,经" & drb("申请单位") & "党委办公会议提名," & drb("申请单位") & drb("理事会届") & "届" & drb("理事会次") & "次会议研究决定,聘任" & drb("拟任人姓名") & "同志任" & drb("拟任职单位") & drb("拟任职务") & ".会议应到理事    人,实到理事    人."
        ' Wraps the paragraph by encoded byte length rather than character count. With a code page
        ' that stores a Chinese character in two bytes, a 58-byte line holds 29 such characters.
        Dim ch As Byte() = System.Text.Encoding.Default.GetBytes(strs.ToCharArray)
        Dim sp As String
        j = 0
        ' Each pass writes one line, removes it from the remaining text and re-encodes the rest.
        ' The last piece is written once it fits in 58 bytes.
        Do
            If System.Text.Encoding.Default.GetBytes(strs).Length <= 58 Then
                rowIndex = rowIndex + 1
                sheet30(rowIndex, 1).Value = strs
                Exit Do
            Else
                rowIndex = rowIndex + 1
                sp = New String(System.Text.Encoding.Default.GetChars(ch, 0, 58))
                ' If byte 58 splits a two-byte character, the decoded prefix ends in a character
                ' not found in the text. IndexOf then returns -1 and the line is cut at 57 bytes
                ' instead.
                If strs.IndexOf(sp) = -1 Then
                    sp = New String(System.Text.Encoding.Default.GetChars(ch, 0, 57))
                End If
                sheet30(rowIndex, 1).Value = sp
                ' Replace drops the written piece from the text, so the next pass starts on what
                ' was not yet written.
                strs = strs.Replace(sp, "")
                ch = System.Text.Encoding.Default.GetBytes(strs.ToCharArray)
                If System.Text.Encoding.Default.GetBytes(strs).Length <= 58 Then
                    rowIndex = rowIndex + 1
                    sheet30(rowIndex, 1).Value = strs
                    Exit Do
                End If
            End If
            j = j + 1
            ' The counter caps the loop at about 10000 passes, so it ends even if the remaining
            ' text stops shrinking.
            If j > 10000 Then
                Exit Do
            End If
        Loop
        ' The signature block is placed relative to the last paragraph row: offsets 1 and 2, then
        ' 6 and 7, then 11 and 12. This leaves three blank rows before each of the later vote
        ' lines.
        sheet30(rowIndex + 1, 1).Value = "同意理事会本项决议的理事人数:    人"
        sheet30(rowIndex + 2, 1).Value = "签字:"
        sheet30(rowIndex + 6, 1).Value = "不同意理事会本项决议的理事人数:    人"
        sheet30(rowIndex + 7, 1).Value = "签字:"
        sheet30(rowIndex + 11, 1).Value = "对理事会本项决议弃权的理事人数:    人"
        sheet30(rowIndex + 12, 1).Value = "签字:"
        'sheet4(社院代表大会选举)
        Dim sheet40 As Xls.Sheet = bk.Sheets("4")
        ' Sheet 4 repeats the same wrapping scheme from row 5, using the election wording and the
        ' member-representative vote lines.
        rowIndex = 4
        Dim str33 As String = "    根据工作需要," & drb("申请单位") & "党委办公会议提名," & drb("申请单位") & "第" & drb("理事会届") & "届理事会第" & drb("理事会次") & "次会议研究决定,选举" & drb("拟任人姓名") & "同志任" & drb("拟任职单位") & drb("拟任职务") & ".会议应到社员代表    人,实到社员代表    人."
        Dim che As Byte() = System.Text.Encoding.Default.GetBytes(str33.ToCharArray)
        Dim spp As String
        k = 0
        Do
            If System.Text.Encoding.Default.GetBytes(str33).Length <= 58 Then
                rowIndex = rowIndex + 1
                sheet40(rowIndex, 1).Value = str33
                Exit Do
            Else
                rowIndex = rowIndex + 1
                spp = New String(System.Text.Encoding.Default.GetChars(che, 0, 58))
                If str33.IndexOf(spp) = -1 Then
                    spp = New String(System.Text.Encoding.Default.GetChars(che, 0, 57))
                End If
                sheet40(rowIndex, 1).Value = spp
                str33 = str33.Replace(spp, "")
                che = System.Text.Encoding.Default.GetBytes(str33.ToCharArray)
                If System.Text.Encoding.Default.GetBytes(str33).Length <= 58 Then
                    rowIndex = rowIndex + 1
                    sheet40(rowIndex, 1).Value = str33
                    Exit Do
                End If
            End If
            k = k + 1
            If k > 10000 Then
                Exit Do
            End If
        Loop
        sheet40(rowIndex + 1, 1).Value = "同意社员代表大会本项决议的社员代表人数:    人"
        sheet40(rowIndex + 2, 1).Value = "签字:"
        sheet40(rowIndex + 6, 1).Value = "不同意社员代表大会本项决议的社员代表人数:    人"
        sheet40(rowIndex + 7, 1).Value = "签字:"
        sheet40(rowIndex + 11, 1).Value = "对社员代表大会本项决议弃权的社员代表人数:    人"
        sheet40(rowIndex + 12, 1).Value = "签字:"
        'sheet5(承诺函)
        Dim sheet50 As Xls.Sheet = bk.Sheets("5")
        ' The commitment letter starts at row 3. All its paragraphs continue from one shared
        ' rowIndex, so each begins on the row after the previous one.
        rowIndex = 2
        Dim str44 As String = "    本人经" & drb("申请单位") & drb("社代会届") & "届" & drb("社代会次") & "次社员代表大会议审议并履行法定程序,成为" & drb("申请单位") & drb("拟任职单位") & drb("拟任职务") & "拟任人选.现依据国家法律,法规和农村信用社章程规定,作出如下承诺:"
        Dim cha As Byte() = System.Text.Encoding.Default.GetBytes(str44.ToCharArray)
        Dim spa As String
        j = 0
        Do
            If System.Text.Encoding.Default.GetBytes(str44).Length <= 58 Then
                rowIndex = rowIndex + 1
                sheet50(rowIndex, 1).Value = str44
                Exit Do
            Else
                rowIndex = rowIndex + 1
                spa = New String(System.Text.Encoding.Default.GetChars(cha, 0, 58))
                If str44.IndexOf(spa) = -1 Then
                    spa = New String(System.Text.Encoding.Default.GetChars(cha, 0, 57))
                End If
                sheet50(rowIndex, 1).Value = spa
                str44 = str44.Replace(spa, "")
                cha = System.Text.Encoding.Default.GetBytes(str44.ToCharArray)
                If System.Text.Encoding.Default.GetBytes(str44).Length <= 58 Then
                    rowIndex = rowIndex + 1
                    sheet50(rowIndex, 1).Value = str44
                    Exit Do
                End If
            End If
            j = j + 1
            If j > 10000 Then
                Exit Do
            End If
        Loop
        ' Item one is wrapped the same way, because the unit and post names can make it longer
        ' than one line.
        Dim str55 As String = "    一,本人同意作为" & drb("申请单位") & drb("拟任职单位") & drb("拟任职务") & "拟任人选."
        Dim chc As Byte() = System.Text.Encoding.Default.GetBytes(str55.ToCharArray)
        Dim spc As String
        k = 0
        Do
            If System.Text.Encoding.Default.GetBytes(str55).Length <= 58 Then
                rowIndex = rowIndex + 1
                sheet50(rowIndex, 1).Value = str55
                Exit Do
            Else
                rowIndex = rowIndex + 1
                spc = New String(System.Text.Encoding.Default.GetChars(chc, 0, 58))
                If str55.IndexOf(spc) = -1 Then
                    spc = New String(System.Text.Encoding.Default.GetChars(chc, 0, 57))
                End If
                sheet50(rowIndex, 1).Value = spc
                str55 = str55.Replace(spc, "")
                chc = System.Text.Encoding.Default.GetBytes(str55.ToCharArray)
                If System.Text.Encoding.Default.GetBytes(str55).Length <= 58 Then
                    rowIndex = rowIndex + 1
                    sheet50(rowIndex, 1).Value = str55
                    Exit Do
                End If
            End If
            k = k + 1
            If k > 10000 Then
                Exit Do
            End If
        Loop
        ' Items two and three are fixed text written directly. Item three is already split across
        ' two rows.
        rowIndex = rowIndex + 1
        sheet50(rowIndex, 1).Value = "    二,本人无数额较大且到期未偿还债务."
        rowIndex = rowIndex + 1
        sheet50(rowIndex, 1).Value = "    三,本人无违法违纪行为,不良记录和其他不适宜担任农村信用"
        rowIndex = rowIndex + 1
        sheet50(rowIndex, 1).Value = "社高级管理人员的行为."
        ' Items four and five contain field values or long fixed wording, so they go through the
        ' same 58-byte wrapping loop.
        Dim str66 As String = "    四,本人承诺向" & drb("申请单位") & "披露的有关本人个人资料全部真实,完整且不存在虚假或重大遗漏,否则将承担相应的法律责任."
        Dim chd As Byte() = System.Text.Encoding.Default.GetBytes(str66.ToCharArray)
        Dim spd As String
        ivPos = 0
        Do
            If System.Text.Encoding.Default.GetBytes(str66).Length <= 58 Then
                rowIndex = rowIndex + 1
                sheet50(rowIndex, 1).Value = str66
                Exit Do
            Else
                rowIndex = rowIndex + 1
                spd = New String(System.Text.Encoding.Default.GetChars(chd, 0, 58))
                If str66.IndexOf(spd) = -1 Then
                    spd = New String(System.Text.Encoding.Default.GetChars(chd, 0, 57))
                End If
                sheet50(rowIndex, 1).Value = spd
                str66 = str66.Replace(spd, "")
                chd = System.Text.Encoding.Default.GetBytes(str66.ToCharArray)
                If System.Text.Encoding.Default.GetBytes(str66).Length <= 58 Then
                    rowIndex = rowIndex + 1
                    sheet50(rowIndex, 1).Value = str66
                    Exit Do
                End If
            End If
            ivPos = ivPos + 1
            If ivPos > 10000 Then
                Exit Do
            End If
        Loop
        Dim str77 As String = "    五,经银行业监督管理机构审批任职后,本人保证严格依据法律和章程的规定,切实,公正,勤勉地履行高级管理人员的职责和义务."
        Dim che2 As Byte() = System.Text.Encoding.Default.GetBytes(str77.ToCharArray)
        Dim spe As String
        j = 0
        Do
            If System.Text.Encoding.Default.GetBytes(str77).Length <= 58 Then
                rowIndex = rowIndex + 1
                sheet50(rowIndex, 1).Value = str77
                Exit Do
            Else
                rowIndex = rowIndex + 1
                spe = New String(System.Text.Encoding.Default.GetChars(che2, 0, 58))
                If str77.IndexOf(spe) = -1 Then
                    spe = New String(System.Text.Encoding.Default.GetChars(che2, 0, 57))
                End If
                sheet50(rowIndex, 1).Value = spe
                str77 = str77.Replace(spe, "")
                che2 = System.Text.Encoding.Default.GetBytes(str77.ToCharArray)
                If System.Text.Encoding.Default.GetBytes(str77).Length <= 58 Then
                    rowIndex = rowIndex + 1
                    sheet50(rowIndex, 1).Value = str77
                    Exit Do
                End If
            End If
            j = j + 1
            If j > 10000 Then
                Exit Do
            End If
        Loop
        ' The signature and date lines sit two and four rows below the last written paragraph row.
        sheet50(rowIndex + 2, 1).Value = "                         承诺人签字:"
        ' The application date is written in the form 2024年3月5日, with no leading zeros on month or
        ' day.
        sheet50(rowIndex + 4, 1).Value = "                          " & Format(drb("申请日期"), "yyyy年M月d日")
        ' Build fills the template marks before Save writes the workbook to Results, which
        ' overwrites any earlier output of the same name.
        bk.Build()
        bk.Save(GlobalProperties.ProjectPath & "Results\高管申请材料.xls")
        ' In unregistered mode, the saved file is reopened through Excel automation so every
        ' worksheet can be protected.
        If drp("注册") = "n" Then
            Dim app As New Microsoft.Office.Interop.Excel.Application
            Dim msbook = app.Workbooks.Open(GlobalProperties.ProjectPath & "Results\高管申请材料.xls")

            '遍历工作表
            For Each sheet As Microsoft.Office.Interop.Excel.Worksheet In msbook.Worksheets

                '随机生成保护密码
                Dim keyBytes(8) As Byte
                ' Each sheet gets its own key of nine random bytes, which Base64 turns into a
                ' 12-character password. The key is not stored anywhere, so the program cannot
                ' later unprotect the sheets.
                Using rng As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()
                    rng.GetBytes(keyBytes)
                End Using
                Dim key As String = Convert.ToBase64String(keyBytes)

                '保护工作表
                sheet.Protect(key)

            Next

            '保存文件
            msbook.Save()

            '关闭程序
            app.Quit()
        End If
        ' Starts the saved workbook as a separate process, after the Excel automation instance has
        ' quit in unregistered mode.
        Dim prcss As New Foxtable.Process()
        prcss.File = GlobalProperties.ProjectPath & "Results\高管申请材料.xls"
        prcss.Start()
    End Sub
    ''' <summary>
    ''' Clears any filter on 机构 when the form loads, so every row is visible, and sets the global
    ''' variable daorushibie to "sjlr".
    ''' </summary>
    Public Sub AfterLoad_0482deb9(ByVal e As Foxtable.FormEventArgs)
        GlobalProperties.Tables("机构").Filter = ""
        GlobalProperties.Vars("daorushibie") = "sjlr"
    End Sub
    ''' <summary>
    ''' Loads ComboBox1 to ComboBox6 with the first six characters of 设立条件. For example, "ABCDEF"
    ''' puts "A" in ComboBox1 and "F" in ComboBox6.
    ''' </summary>
    Public Sub AfterLoad_048ab90f(ByVal e As Foxtable.FormEventArgs)
        Dim d As Row = GlobalProperties.Tables("机构").Current
        Dim s As String = d("设立条件")
        ' Null values leave the combo boxes untouched. A non-null value needs at least six
        ' characters, or Substring throws.
        If d.IsNull("设立条件") = False Then
            For i As Byte = 0 To 5
                Dim cmb As WinForm.ComboBox = GlobalProperties.Forms("设立条件表").Controls("ComboBox" & i + 1)
                cmb.Value = s.Substring(i, 1)
            Next i
        End If
    End Sub
    ''' <summary>
    ''' Searches 高管库 for the text in TextBox18 within the 申请单位 column.
    ''' </summary>
    Public Sub Click_049f1ce9(ByVal e As Foxtable.ControlEventArgs)
        Dim txt As WinForm.TextBox = e.Form.Controls("TextBox18")
        If txt.Value = Nothing Then
            MessageBox.Show("请输入查询条件!")
            Exit Sub
        End If
        '用Find方法查找
        With GlobalProperties.Tables("高管库")
            ' The search starts one row after the selected row. Repeated clicks therefore step
            ' through further matches, and a miss reports that no record was found.
            Dim i As Integer = .Find(txt.Value, .RowSel + 1, "申请单位", False, False, True)
            If i > -1 Then
                .Position = i
            Else
                MessageBox.Show("无此记录!")
            End If
        End With

    End Sub
    ''' <summary>
    ''' Moves 数据 to its next row.
    ''' </summary>
    Public Sub Click_057acba8(ByVal e As Foxtable.ControlEventArgs)
        With GlobalProperties.Tables("数据")
            .Position += 1
        End With
    End Sub
    ''' <summary>
    ''' Previews the current 机构 row's licence image, centred in a one-cell bordered table, with the
    ''' unit and matter as a caption.
    ''' </summary>
    Public Sub Click_067d2ac6(ByVal e As Foxtable.ControlEventArgs)
        Dim doc As New PrintDoc()
        Dim dr As Row
        Dim tb As New C1.C1Preview.RenderTable()
        Dim img As New C1.C1Preview.RenderImage()
        Dim rtx As C1.C1Preview.RenderText
        dr = GlobalProperties.Tables("机构").Current
        ' The image file name comes from the 金融许可证 field, looked up under Attachments\smp in the
        ' project folder.
        img.Image = GlobalProperties.GetImage(GlobalProperties.ProjectPath & "Attachments\smp\" & dr("金融许可证"))
        img.Style.ImageAlign.AlignHorz = C1.C1Preview.ImageAlignHorzEnum.Center
        img.Style.ImageAlign.AlignVert = C1.C1Preview.ImageAlignVertEnum.Center
        doc.Body.Children.Add(tb)
        tb.Rows.Count = 1
        tb.Cols.Count = 1
        tb.Width = 180
        tb.Height = 120
        tb.Style.GridLines.All = New C1.C1Preview.LineDef
        tb.Y = 40
        tb.X = 16
        tb.Cells(0, 0).RenderObject = img
        rtx = New C1.C1Preview.RenderText
        rtx.Text = dr("申请单位") & "  " & dr("申请事项")
        ' The top padding of 160 equals the table's Y of 40 plus its height of 120, so the caption
        ' lines up with the table's lower edge.
        rtx.Style.Padding.Top = 160
        rtx.Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Center
        doc.Body.Children.Add(rtx)
        doc.Preview()
    End Sub
    ''' <summary>
    ''' Moves 数据 to its previous row; Click_06f57d26 below does the same.
    ''' </summary>
    Public Sub Click_06b1ab9c(ByVal e As Foxtable.ControlEventArgs)
        With GlobalProperties.Tables("数据")
            .Position -= 1
        End With
    End Sub
    Public Sub Click_06f57d26(ByVal e As Foxtable.ControlEventArgs)
        With GlobalProperties.Tables("数据")
            .Position -= 1
        End With
    End Sub
    ''' <summary>
    ''' Performs the same next-match search as Click_049f1ce9, but on whichever table is current and
    ''' in the 拟任人姓名 column.
    ''' </summary>
    Public Sub Click_088e35d1(ByVal e As Foxtable.ControlEventArgs)
        Dim txt As WinForm.TextBox = e.Form.Controls("TextBox18")
        If txt.Value = Nothing Then
            MessageBox.Show("请输入查询条件!")
            Exit Sub
        End If
        '用Find方法查找
        With GlobalProperties.CurrentTable
            Dim i As Integer = .Find(txt.Value, .RowSel + 1, "拟任人姓名", False, False, True)
            If i > -1 Then
                .Position = i
            Else
                MessageBox.Show("无此记录!")
            End If
        End With

    End Sub
End Module
