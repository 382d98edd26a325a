' Event handlers for several Foxtable forms, each acting on the current row of a named table (机构,
' 数据, 报表, 高管文件) and on that form's controls. Several columns of 数据 hold one character per combo
' box: the AfterLoad handlers spread them into ComboBox1, ComboBox2 and so on, and the audit
' buttons compare them with fixed strings. The two report buttons fill an Excel template, save the
' output under Results so the template is left untouched, and open the output file. Option Compare
' Text makes every = comparison of strings here case-insensitive, so "n" also matches "N".
Option Compare Text
Imports Foxtable
Imports Foxtable.GlobalProperties

Partial Public Module UserCode

    ''' <summary>
    ''' The check passes only when 安保条件 equals the fixed 13-character string exactly; any other
    ''' value counts as a failure. Either way the outcome is stored in 审核 as y or n, so the current
    ''' 机构 row is changed on every click.
    ''' </summary>
    Public Sub Click_334bfa9a(ByVal e As Foxtable.ControlEventArgs)
        Dim row = Tables("机构").Current '定位到机构表的当前行
        If row("安保条件") = "是是是是是否是是是是是是是" Then
            MessageBox.Show("恭喜,审核通过!", "审核") '使用MessageBox控件弹出消息框
            row("审核") = "y" ''将安保审核单选框的值赋值为y
        Else
            MessageBox.Show("请注意,审核未能通过!", "审核") '使用MessageBox控件弹出消息框
            row("审核") = "n" '将安保审核单选框的值赋值为n
        End If
    End Sub

    ''' <summary>
    ''' Copies three fields of the current 数据 row into the form's text boxes; nothing here writes
    ''' edits back to the row.
    ''' </summary>
    Public Sub AfterLoad_33660738(ByVal e As Foxtable.FormEventArgs)
        Dim row = Tables("数据").Current '定位到数据库的当前行
        Dim txt1 As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox1") '将窗体中的TextBox1控件赋值给变量txt1
        Dim txt2 As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox2") '将窗体中的TextBox2控件赋值给变量txt2
        Dim txt3 As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox3") '将窗体中的TextBox3控件赋值给变量txt3
        txt1.Value = row("现任姓名") '将数据库中现任姓名的值赋值给txt1
        txt2.Value = row("现任拟任职部门") '将数据库中现任拟任职部门的值赋值给txt2
        txt3.Value = row("现任拟任职务") '将数据库中现任拟任职务的值赋值给txt3
    End Sub
    Public Sub Click_33952ae7(ByVal e As Foxtable.ControlEventArgs)
        Forms("材料补正").Open(Integer.MaxValue, Integer.MaxValue)
    End Sub
    Public Sub Click_346abb14(ByVal e As Foxtable.ControlEventArgs)
        Forms("资质审核").Open(Integer.MaxValue, Integer.MaxValue)
    End Sub
    ''' <summary>
    ''' Does the same thing as Click_346abb14, so either control opens 资质审核.
    ''' </summary>
    Public Sub Click_351b8172(ByVal e As Foxtable.ControlEventArgs)
        Forms("资质审核").Open(Integer.MaxValue, Integer.MaxValue)
    End Sub
    Public Sub AfterLoad_354071ea(ByVal e As Foxtable.FormEventArgs)
        ' Clearing the filter first makes Rows.Count cover the whole table, so the next step
        ' selects the last of all rows and not the last visible one.
        Tables("机构").Filter = ""
        With Tables("机构")
            .Position = .Rows.Count - 1
        End With
        ' Sets a global variable that other code can read after this form loads.
        Vars.Var("daorushibie") = "sjlr"
    End Sub

    Public Sub Click_3624c0fd(ByVal e As Foxtable.ControlEventArgs)
        With Tables("数据")
            ' Steps back one row in 数据; Click_3923252b is the matching forward step.
            .Position = .Position - 1
        End With
    End Sub
    ''' <summary>
    ''' Builds the approval reply from the current 机构 row. Title lines go in column 1 of rows 1–3,
    ''' then six paragraphs are wrapped into consecutive rows below, then the closing and the date.
    ''' The result is saved under Results and opened.
    ''' </summary>
    Public Sub Click_363c1e2b(ByVal e As Foxtable.ControlEventArgs)
        Dim book As New Foxtable.XLS.Book(GlobalProperties.ProjectPath & "Template\机构\批复.xls") '加载模板文件
        Dim row = Tables("机构").Current '定位到机构表的当前行

        Dim sht1 = book.Sheets("文件") '定位到文件表
        sht1(1, 1).Value = row("使用单位") '在单元格中输出使用单位
        sht1(2, 1).Value = "关于" & row("申请单位") & row("拟设立机构名称") & "开业的批复" '在单元格中输出标题
        sht1(3, 1).Value = row("申请单位") & ":" '在单元格中输出申请单位
        ' Shared row cursor for all six paragraphs: each block increments it before writing, so
        ' each paragraph continues directly under the previous one and the block order sets the
        ' row order.
        Dim startrow As Short = 3 '定位到第3行

        Dim a As String '定义变量a
        a = "    你联社《关于" & row("申请单位") & row("拟设立机构名称") & "开业的请示》(" & row("申请文件编号") & ")和《关于对" & row("拟设机构负责人") & "同志进行任职资格审查的请示》(" & row("负责人任职文号") & ")收悉." & _
            "根据《中国银行业监督管理委员会农村中小金融机构行政许可事项实施办法》有关规定,现批复如下:" '将字符串赋值给变量a
        ' Lengths are measured in bytes of the system default code page. In a double-byte Chinese
        ' code page a Chinese character is 2 bytes and an ASCII comma or space is 1, so the
        ' 58-byte limit is about 29 Chinese characters per row.
        Dim arrByte As Byte() = System.Text.Encoding.Default.GetBytes(a.ToCharArray()) '将a转换为Char类型数组，再取得其字节数组
        ''将中文根据一行最大的字节数为58进行分行，判断结尾如果是半个中文,则舍弃该字符,从下一个开始
        For i As Integer = 0 To 10000 '定义循环
            ' Each pass writes one row, or two on the last pass. The loop ends through Exit For
            ' once the remaining text fits in 58 bytes; the 10000 bound only caps the number of
            ' passes.
            If System.Text.Encoding.Default.GetBytes(a).Length <= 58 Then '判断a读取中文的字节数是否小于等于58
                '如果读取中文的字节数小于等于58则直接输出到excel
                startrow += 1 '将行数加1
                sht1(startrow, 1).Value = a '将a的值输出到excel中
                Exit For
            Else
                startrow += 1 '将行数加1
                Dim c As String '定义变量c为String类型
                ' Decodes the first 58 bytes as the next row. For example, if the text starts with
                ' 5 one-byte characters followed by Chinese, 5 + 2×26 = 57 bytes, so byte 58 is
                ' the first half of the 27th Chinese character and decodes to a character that
                ' does not occur in a.
                c = New String(System.Text.Encoding.Default.GetChars(arrByte, 0, 58)) '将arrByte变量的值转换为Char类型的数组，取长度为58并赋值给变量
                ' That broken-character case is detected because the decoded chunk is then not
                ' found in a, and the chunk is re-cut at 57 bytes so it ends on a whole character.
                If a.IndexOf(c) = -1 Then '如果a中不包含c字符则执行以下代码
                    c = New String(System.Text.Encoding.Default.GetChars(arrByte, 0, 57)) '将筛选出来的中文字节个数减少为57个
                End If
                sht1(startrow, 1).Value = c '将c的值输出到excel中
                ' Removes the written chunk so the remaining text starts with the unwritten part.
                ' arrByte must be rebuilt next, or the following slice would still start at the
                ' old beginning.
                a = a.Replace(c, "") '第二行开始的读取赋值
                arrByte = System.Text.Encoding.Default.GetBytes(a.ToCharArray()) '再次获取字节数组
                ' The last piece is written here directly; without this the next pass would only
                ' repeat the same fits-in-58-bytes test.
                If System.Text.Encoding.Default.GetBytes(a).Length <= 58 Then '如果中文的字节数小于等于58的情况下将直接退出循环
                    startrow += 1 '将行数加1
                    sht1(startrow, 1).Value = a '将a的值输出到excel中
                    Exit For
                End If
            End If
        Next

        Dim b As String '定义变量b
        ' Paragraph one uses the same 58-byte wrapping, continuing from the current startrow.
        b = "    一,同意" & row("申请单位") & row("拟设立机构名称") & "开业,核发金融许可证." '将字符串赋值给变量b
        Dim arrByte1 As Byte() = System.Text.Encoding.Default.GetBytes(b.ToCharArray()) '将b转换为Char类型数组，再取得其字节数组
        ''将中文根据一行最大的字节数为58进行分行，判断结尾如果是半个中文,则舍弃该字符,从下一个开始
        For i As Integer = 0 To 10000 '定义循环
            If System.Text.Encoding.Default.GetBytes(b).Length <= 58 Then '判断b读取中文的字节数是否小于等于58
                '如果读取中文的字节数小于等于58则直接输出到excel
                startrow += 1 '将行数加1
                sht1(startrow, 1).Value = b '将b的值输出到excel中
                Exit For
            Else
                startrow += 1 '将行数加1
                Dim d As String '定义变量d为String类型
                d = New String(System.Text.Encoding.Default.GetChars(arrByte1, 0, 58)) '将arrByte1变量的值转换为Char类型的数组，取长度为58并赋值给变量
                If b.IndexOf(d) = -1 Then '如果b中不包含d字符则执行以下代码
                    d = New String(System.Text.Encoding.Default.GetChars(arrByte1, 0, 57)) '将筛选出来的中文字节个数减少为57个
                End If
                sht1(startrow, 1).Value = d '将d的值输出到excel中
                b = b.Replace(d, "") '第二行开始的读取赋值
                arrByte1 = System.Text.Encoding.Default.GetBytes(b.ToCharArray()) '再次获取字节数组
                If System.Text.Encoding.Default.GetBytes(b).Length <= 58 Then '如果中文的字节数小于等于58的情况下将直接退出循环
                    startrow += 1 '将行数加1
                    sht1(startrow, 1).Value = b '将b的值输出到excel中
                    Exit For
                End If
            End If
        Next

        Dim c1 As String '定义变量c1
        ' Paragraph two, wrapped the same way; e1 is the chunk cut from c1.
        c1 = "    二," & row("拟设立机构名称") & "不具法人资格,作为" & row("申请单位") & "的分支机构,接受其行业管理." '将字符串赋值给变量c1
        Dim arrByte2 As Byte() = System.Text.Encoding.Default.GetBytes(c1.ToCharArray()) '将c1转换为Char类型数组，再取得其字节数组
        ''将中文根据一行最大的字节数为58进行分行，判断结尾如果是半个中文,则舍弃该字符,从下一个开始
        For i As Integer = 0 To 10000 '定义循环
            If System.Text.Encoding.Default.GetBytes(c1).Length <= 58 Then '判断c1读取中文的字节数是否小于等于58
                '如果读取中文的字节数小于等于58则直接输出到excel
                startrow += 1 '将行数加1
                sht1(startrow, 1).Value = c1 '将c1的值输出到excel中
                Exit For
            Else
                startrow += 1 '将行数加1
                Dim e1 As String '定义变量e1为String类型
                e1 = New String(System.Text.Encoding.Default.GetChars(arrByte2, 0, 58)) '将arrByte2变量的值转换为Char类型的数组，取长度为58并赋值给变量
                If c1.IndexOf(e1) = -1 Then '如果c1中不包含e1字符则执行以下代码
                    e1 = New String(System.Text.Encoding.Default.GetChars(arrByte2, 0, 57)) '将筛选出来的中文字节个数减少为57个
                End If
                sht1(startrow, 1).Value = e1 '将e1的值输出到excel中
                c1 = c1.Replace(e1, "") '第二行开始的读取赋值
                arrByte2 = System.Text.Encoding.Default.GetBytes(c1.ToCharArray()) '再次获取字节数组
                If System.Text.Encoding.Default.GetBytes(c1).Length <= 58 Then '如果中文的字节数小于等于58的情况下将直接退出循环
                    startrow += 1 '将行数加1
                    sht1(startrow, 1).Value = c1 '将c1的值输出到excel中
                    Exit For
                End If
            End If
        Next

        Dim d1 As String '定义变量d1
        ' Paragraph three inserts the responsible person, the institution name and the address
        ' from the row.
        d1 = "    三,核准" & row("拟设机构负责人") & row("拟设立机构名称") & "主任的任职资格,核定该信用社住所为" & row("机构地址") & "." '将字符串赋值给变量d1
        Dim arrByte3 As Byte() = System.Text.Encoding.Default.GetBytes(d1.ToCharArray()) '将d1转换为Char类型数组，再取得其字节数组
        ''将中文根据一行最大的字节数为58进行分行，判断结尾如果是半个中文,则舍弃该字符,从下一个开始
        For i As Integer = 0 To 10000 '定义循环
            If System.Text.Encoding.Default.GetBytes(d1).Length <= 58 Then '判断d1读取中文的字节数是否小于等于58
                '如果读取中文的字节数小于等于58则直接输出到excel
                startrow += 1 '将行数加1
                sht1(startrow, 1).Value = d1 '将d1的值输出到excel中
                Exit For
            Else
                startrow += 1 '将行数加1
                Dim e2 As String '定义变量e2为String类型
                e2 = New String(System.Text.Encoding.Default.GetChars(arrByte3, 0, 58)) '将arrByte3变量的值转换为Char类型的数组，取长度为58并赋值给变量
                If d1.IndexOf(e2) = -1 Then '如果d1中不包含e2字符则执行以下代码
                    e2 = New String(System.Text.Encoding.Default.GetChars(arrByte3, 0, 57)) '将筛选出来的中文字节个数减少为57个
                End If
                sht1(startrow, 1).Value = e2 '将e2的值输出到excel中
                d1 = d1.Replace(e2, "") '第二行开始的读取赋值
                arrByte3 = System.Text.Encoding.Default.GetBytes(d1.ToCharArray()) '再次获取字节数组
                If System.Text.Encoding.Default.GetBytes(d1).Length <= 58 Then '如果中文的字节数小于等于58的情况下将直接退出循环
                    startrow += 1 '将行数加1
                    sht1(startrow, 1).Value = d1 '将d1的值输出到excel中
                    Exit For
                End If
            End If
        Next

        Dim d2 As String '定义变量d2
        ' Paragraph four is fixed text, so its row count depends only on its byte length.
        d2 = "    四,核定该信用社业务范围为:办理存贷款,国内结算业务;办理个人储蓄业务;代理其他银行的金融业务;代理收付款项及受托代办保险业务;买卖政府债券,代理发行,代理兑付,承销政府债券;办理经银行业监督管理机构批准的其他业务." '将字符串赋值给变量d2
        Dim arrByte4 As Byte() = System.Text.Encoding.Default.GetBytes(d2.ToCharArray()) '将d2转换为Char类型数组，再取得其字节数组
        ''将中文根据一行最大的字节数为58进行分行，判断结尾如果是半个中文,则舍弃该字符,从下一个开始
        For i As Integer = 0 To 10000 '定义循环
            If System.Text.Encoding.Default.GetBytes(d2).Length <= 58 Then '判断d2读取中文的字节数是否小于等于58
                '如果读取中文的字节数小于等于58则直接输出到excel
                startrow += 1 '将行数加1
                sht1(startrow, 1).Value = d2 '将d2的值输出到excel中
                Exit For
            Else
                startrow += 1 '将行数加1
                Dim e3 As String '定义变量e3为String类型
                e3 = New String(System.Text.Encoding.Default.GetChars(arrByte4, 0, 58)) '将arrByte4变量的值转换为Char类型的数组，取长度为58并赋值给变量
                If d2.IndexOf(e3) = -1 Then '如果d2中不包含e3字符则执行以下代码
                    e3 = New String(System.Text.Encoding.Default.GetChars(arrByte4, 0, 57)) '将筛选出来的中文字节个数减少为57个
                End If
                sht1(startrow, 1).Value = e3 '将e3的值输出到excel中
                d2 = d2.Replace(e3, "") '第二行开始的读取赋值
                arrByte4 = System.Text.Encoding.Default.GetBytes(d2.ToCharArray()) '再次获取字节数组
                If System.Text.Encoding.Default.GetBytes(d2).Length <= 58 Then '如果中文的字节数小于等于58的情况下将直接退出循环
                    startrow += 1 '将行数加1
                    sht1(startrow, 1).Value = d2 '将d2的值输出到excel中
                    Exit For
                End If
            End If
        Next

        Dim d3 As String '定义变量d3
        ' Paragraph five inserts 使用单位简称 twice.
        d3 = "    五,请你联社自接到本批复之日起10日内持此文及其他相关材料,到" & row("使用单位简称") & "领取金融许可证.并到工商行政管理及税务部门办理开业登记,完成登记手续后1个月内向" & row("使用单位简称") & "报告相关情况." '将字符串赋值给变量d3
        Dim arrByte5 As Byte() = System.Text.Encoding.Default.GetBytes(d3.ToCharArray()) '将d3转换为Char类型数组，再取得其字节数组
        ''将中文根据一行最大的字节数为58进行分行，判断结尾如果是半个中文,则舍弃该字符,从下一个开始
        For i As Integer = 0 To 10000 '定义循环
            If System.Text.Encoding.Default.GetBytes(d3).Length <= 58 Then '判断d3读取中文的字节数是否小于等于58
                '如果读取中文的字节数小于等于58则直接输出到excel
                startrow += 1 '将行数加1
                sht1(startrow, 1).Value = d3 '将d3的值输出到excel中
                Exit For
            Else
                startrow += 1 '将行数加1
                Dim e4 As String '定义变量e4为String类型
                e4 = New String(System.Text.Encoding.Default.GetChars(arrByte5, 0, 58)) '将arrByte5变量的值转换为Char类型的数组，取长度为58并赋值给变量
                If d3.IndexOf(e4) = -1 Then '如果d3中不包含e4字符则执行以下代码
                    e4 = New String(System.Text.Encoding.Default.GetChars(arrByte5, 0, 57)) '将筛选出来的中文字节个数减少为57个
                End If
                sht1(startrow, 1).Value = e4 '将e4的值输出到excel中
                d3 = d3.Replace(e4, "") '第二行开始的读取赋值
                arrByte5 = System.Text.Encoding.Default.GetBytes(d3.ToCharArray()) '再次获取字节数组
                If System.Text.Encoding.Default.GetBytes(d3).Length <= 58 Then '如果中文的字节数小于等于58的情况下将直接退出循环
                    startrow += 1 '将行数加1
                    sht1(startrow, 1).Value = d3 '将d3的值输出到excel中
                    Exit For
                End If
            End If
        Next

        Dim d4 As String '定义变量d4
        ' Paragraph six, the last one wrapped; startrow then points at its final row.
        d4 = "    六,你联社应当自领取营业执照之日起6个月内完成上述机构开业并向监管部门报告相关情况.如未能按期开业,应当在开业期限届满前1个月向" & row("使用单位简称") & "提交开业延期申请,开业延期的最长期限为3个月.未在规定时限内开业的,原开业核准文件失效,由" & row("使用单位简称") & "办理开业许可注销手续." '将字符串赋值给变量d4
        Dim arrByte6 As Byte() = System.Text.Encoding.Default.GetBytes(d4.ToCharArray()) '将d4转换为Char类型数组，再取得其字节数组
        ''将中文根据一行最大的字节数为58进行分行，判断结尾如果是半个中文,则舍弃该字符,从下一个开始
        For i As Integer = 0 To 10000 '定义循环
            If System.Text.Encoding.Default.GetBytes(d4).Length <= 58 Then '判断d4读取中文的字节数是否小于等于58
                '如果读取中文的字节数小于等于58则直接输出到excel
                startrow += 1 '将行数加1
                sht1(startrow, 1).Value = d4 '将d4的值输出到excel中
                Exit For
            Else
                startrow += 1 '将行数加1
                Dim e5 As String '定义变量e5为String类型
                e5 = New String(System.Text.Encoding.Default.GetChars(arrByte6, 0, 58)) '将arrByte6变量的值转换为Char类型的数组，取长度为58并赋值给变量
                If d4.IndexOf(e5) = -1 Then '如果d4中不包含e5字符则执行以下代码
                    e5 = New String(System.Text.Encoding.Default.GetChars(arrByte6, 0, 57)) '将筛选出来的中文字节个数减少为57个
                End If
                sht1(startrow, 1).Value = e5 '将e5的值输出到excel中
                d4 = d4.Replace(e5, "") '第二行开始的读取赋值
                arrByte6 = System.Text.Encoding.Default.GetBytes(d4.ToCharArray()) '再次获取字节数组
                If System.Text.Encoding.Default.GetBytes(d4).Length <= 58 Then '如果中文的字节数小于等于58的情况下将直接退出循环
                    startrow += 1 '将行数加1
                    sht1(startrow, 1).Value = d4 '将d4的值输出到excel中
                    Exit For
                End If
            End If
        Next

        ' The closing goes right below the last paragraph row. The date goes at startrow + 3,
        ' leaving startrow + 2 empty.
        sht1(startrow + 1, 1).Value = "    此复." '将字符串输出到excel中
        ' M and d in the format have no leading zeros, so single-digit months and days print as
        ' one digit.
        sht1(startrow + 3, 1).Value = "                        " & Format(row("批复日期"), "yyyy年M月d日") '将字符串输出到excel中

        '输出到结果文件夹，可避免用户误修改模板
        book.Build() '输出数据
        ' Saving to the same Results path overwrites the previous reply each time.
        book.Save(ProjectPath & "Results\机构批复.xls") '将输出的数据保存到"Results\"结果文件夹中
        Dim p As New Foxtable.Process() '创建进程
        p.File = ProjectPath & "Results\机构批复.xls" '要打开的文件
        p.Start() '启动进程打开文件
    End Sub
    ''' <summary>
    ''' Exports the senior-staff report for the unit chosen in ComboBox1. It checks the template,
    ''' loads only that unit's 高管库 rows, fills and saves the template output, can lock the sheets,
    ''' opens the file, and then reloads 高管库 without a filter.
    ''' </summary>
    Public Sub Click_36c833da(ByVal e As Foxtable.ControlEventArgs)
        Dim row = Tables("报表").Current
        Dim row1 = Tables("高管文件").Current

        '不存在模板文件时弹出警告
        If Not GlobalProperties.FileSys.FileExists(ProjectPath & "Template\高管\机构高管.xls") Then
            MessageBox.Show("模板文件不存在!", "提示")
            Return
        End If


        ' The CRC check runs only when 注册 of the current 报表 row is "n". The template's checksum
        ' must equal the value in 机构高管 of the current 高管文件 row, or no report is made.
        If row("注册") = "n" Then
            If Foxtable.EncryptFunction.CRCCheckFile(ProjectPath & "Template\高管\机构高管.xls") <> row1("机构高管") Then '检查模板文件的CRC校验值和已记录的是否一致
                MessageBox.Show("模板文件被篡改,生成报表失败!", "报表输出")
                Return
            End If
        End If
        Dim ComboBox1 As Foxtable.WinForm.ComboBox = e.Form.Controls("ComboBox1")
        If ComboBox1.Value = Nothing Then
            MessageBox.Show("请选择单位!", "提示")
            Return
        Else
            ' Single quotes in the unit name are doubled so a name with an apostrophe keeps the
            ' filter expression valid.
            DataTables("高管库").LoadFilter = "[申请单位]='" & Convert.ToString(ComboBox1.Value).Replace("'", "''") & "'" '提前加载根据条件数据到高管库
            DataTables("高管库").Load(True) '等待加载完毕

            Dim Book As New Foxtable.XLS.Book(ProjectPath & "Template\高管\机构高管.xls") '加载模板文件
            Const myFileName As String = "机构高管统计.xls"   ' 定义输出的文件名
            Dim myPath As String '定义输出文件路径
            myPath = GlobalProperties.ProjectPath & "Results\" & myFileName '指定到结果文件夹中
            Dim sheet3 = Book.Sheets("高管")
            sheet3(2, 1).Value = "单位:" & ComboBox1.Value
            Book.Build() '输出数据
            ' The 机构 sheet is removed after Build and before Save, so it is absent from the saved
            ' output.
            Book.Sheets.Remove("机构")
            Book.Save(myPath)   ' 保存到结果文件夹

            ' The same 注册 = "n" condition as the CRC check also decides whether the saved
            ' workbook's sheets are locked. This goes through Excel automation, so Excel must be
            ' available.
            If row("注册") = "n" Then
                Dim oXls As New Microsoft.Office.Interop.Excel.ApplicationClass
                Dim oWb As Microsoft.Office.Interop.Excel.Workbook = oXls.Workbooks.Open(ProjectPath & "Results\机构高管统计.xls")
                For Each sht As Microsoft.Office.Interop.Excel.Worksheet In oWb.Worksheets
                    ' pwdBytes(8) declares 9 elements. Nine random bytes give a 12-character
                    ' Base64 password, and each sheet gets its own password.
                    Dim pwdBytes(8) As Byte
                    Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
                        rng.GetBytes(pwdBytes)
                    End Using
                    Dim password As String = Convert.ToBase64String(pwdBytes)
                    ' The password is not stored anywhere after Protect, so nothing in this code
                    ' can unprotect the sheet later.
                    sht.Protect(password)
                Next
                oWb.Save()
                oXls.Quit()
            End If

            Dim myProcess As New Foxtable.Process() '创建进程
            myProcess.File = myPath '要打开的文件
            myProcess.Start() '启动进程打开文件
            ' Clears the unit filter and reloads all of 高管库, so later users of the table see every
            ' row again.
            DataTables("高管库").LoadFilter = ""
            DataTables("高管库").Load(True) '等待加载完毕
        End If
    End Sub
    Public Sub AfterLoad_377a3562(ByVal e As Foxtable.FormEventArgs)
        Dim row = Tables("数据").Current
        ' Each character of 离任审计表 is the value of one combo box. The value is read before the null
        ' check; when the field is null, the combo boxes are left as they are.
        Dim a As String = row("离任审计表")
        If Not row.IsNull("离任审计表") Then
            ' The loop runs for i from 0 to 10, which fills ComboBox1 to ComboBox11. A stored
            ' string shorter than 11 characters makes Substring throw.
            For i As Byte = 0 To 10
                Dim combox As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("离任审计表").Controls("ComboBox" & i + 1)
                combox.Value = a.Substring(i, 1)
            Next
        End If
    End Sub
    Public Sub Click_3923252b(ByVal e As Foxtable.ControlEventArgs)
        With Tables("数据")
            .Position = .Position + 1
        End With
    End Sub
    Public Sub Click_392a43c5(ByVal e As Foxtable.ControlEventArgs)
        Dim row = Tables("数据").Current
        ' Passes only when all 15 characters of 任职状态意见表 are 无. Unlike the 安保 check, this only
        ' shows a message and writes nothing back.
        If row("任职状态意见表") = "无无无无无无无无无无无无无无无" Then
            MessageBox.Show("恭喜,任职状态审核通过!", "审核")
        Else
            MessageBox.Show("请注意,任职状态审核未能通过!", "审核")
        End If
    End Sub
    Public Sub Click_3a5a83e3(ByVal e As Foxtable.ControlEventArgs)
        Forms("许可受理之受理").Open(Integer.MaxValue, Integer.MaxValue)
    End Sub
    Public Sub Click_3b164018(ByVal e As Foxtable.ControlEventArgs)
        Forms("设立条件表").Close()
    End Sub
    Public Sub Enter_3b2e85f8(ByVal e As Foxtable.ControlEventArgs)
        Dim cbx As Foxtable.WinForm.ComboBox = Forms("报告制数据").Controls("ComboBox9")
        ' The list is rebuilt from the 职务 column of 设置 each time the control is entered, with
        ' empty filter and sort arguments, so changes made in 设置 appear without reopening the
        ' form.
        cbx.ComboList = DataTables("设置").GetComboListString("职务", "", "")
    End Sub
    Public Sub Click_3bf1501f(ByVal e As Foxtable.ControlEventArgs)
        Dim txt As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox5")
        If txt.Value = Nothing Then
            MessageBox.Show("请输入查询条件!")
        Else
            With CurrentTable
                ' The search starts at the row after the selection. If the selection is on row 4,
                ' the search begins at row 5, so each click moves on to the next match. It
                ' searches CurrentTable, so whichever table is active must have a 申请事项 column.
                Dim Index As Integer = .Find(txt.Value, .RowSel + 1, "申请事项", False, False, True)
                If Index > -1 Then
                    .Position = Index
                Else
                    MessageBox.Show("无此记录!")
                End If
            End With
        End If
    End Sub
    Public Sub AfterLoad_3cf5b20d(ByVal e As Foxtable.FormEventArgs)
        Dim row = Tables("数据").Current
        Dim a As String = row("任职状态意见表")
        If Not row.IsNull("任职状态意见表") Then
            ' Same unpacking as the 离任审计表 form, but over 15 characters into ComboBox1 to
            ' ComboBox15; this is the value Click_392a43c5 checks.
            For i As Byte = 0 To 14
                Dim combox As Foxtable.WinForm.ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox" & i + 1)
                combox.Value = a.Substring(i, 1)
            Next
        End If
    End Sub
    Public Sub AfterLoad_3e192915(ByVal e As Foxtable.FormEventArgs)
        Dim txt As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox2")
        Dim row = Tables("机构").Current
        ' TextBox2 can be edited only for the 机构设立 and 机构升格 application types; every other type
        ' disables it.
        If row("申请事项") = "机构设立" Or row("申请事项") = "机构升格" Then
            txt.Enabled = True
        Else
            txt.Enabled = False
        End If
    End Sub
    Public Sub Click_3e31f37f(ByVal e As Foxtable.ControlEventArgs)
        Dim row = Tables("数据").Current
        ' Identical to Click_392a43c5, so both controls run the same check.
        If row("任职状态意见表") = "无无无无无无无无无无无无无无无" Then
            MessageBox.Show("恭喜,任职状态审核通过!", "审核")
        Else
            MessageBox.Show("请注意,任职状态审核未能通过!", "审核")
        End If
    End Sub
    Public Sub Click_3e94294e(ByVal e As Foxtable.ControlEventArgs)
        Dim Result As DialogResult = MessageBox.Show("删除记录后将无法恢复,确定删除吗?", "删除确认", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If Result = DialogResult.Yes Then
            Tables("数据").Current.Delete()
            ' Saving right after Delete writes the deletion to the data source at once, which is
            ' why the prompt warns that the record cannot be restored.
            DataTables("数据").Save()
        End If
    End Sub
End Module
