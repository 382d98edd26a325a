Option Compare Text

Imports Foxtable
Imports Foxtable.WinForm

Partial Public Module UserCode
    ''' <summary>
    ''' Validating handler for the 编号 entry on the 数据 form. It counts the stored rows that already
    ''' hold the typed value and refuses to let focus leave when the number would duplicate another
    ''' row's number or is empty.
    ''' </summary>
    Public Sub Validating_a1825e39(ByVal e As Foxtable.ControlEventArgs)
        '光标离开时触发事件，如检查输入的内容是否正确
        '控件参数中Sender为控件本身对象，如e.Sender.Value可以获取控件的值
        '将e.Cancel赋值为True可以禁止离开
        '赋值取消离开后可制定重新获取焦点的控件，形如:
        '    e.NewFocus=e.Form.Controls("要获取焦点的控件名称")   
        Dim YSelect As New SQLCommand

        ' Each single quote is doubled, so O'Neil becomes O''Neil and stays inside the SQL string
        ' literal. Appending "" turns a Nothing value into an empty string before Replace runs.
        YSelect.CommandText = ("SELECT count(编号) FROM {数据} WHERE 编号='" & Replace(e.Sender.Value & "", "'", "''") & "'")
        ' The count comes back from ExecuteScalar and is held as a String. The numeric comparisons
        ' below rely on Visual Basic's implicit conversion.
        Dim count As String = YSelect.ExecuteScalar
        ' A count of 1 is accepted only when the single stored row is the current row and it still
        ' carries the same number, for example when row A with 编号 X is left at X. A count of 2 or
        ' more, a count of 1 that belongs to another row or arrives with no current row, or a
        ' Nothing value is rejected.
        If (count > 1) Or (count = 1 AndAlso (Tables("数据").Current Is Nothing OrElse e.Sender.Value <> Tables("数据").Current("编号"))) Or (e.Sender.Value Is Nothing) Then
            MessageBox.Show("编号不能重复或为空!", "提示")
            ' The value is cleared and Cancel is set, so the control keeps focus until a different
            ' number is typed.
            e.Sender.Value = Nothing
            e.Cancel = True
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Builds a print preview of the current 数据 row's photo. The photo sits in a bordered one-cell
    ''' table, and the applicant unit and person's name are centred below it.
    ''' </summary>
    Public Sub Click_a3e6f3f2(ByVal e As Foxtable.ControlEventArgs)
        '单击事件

        Dim doc As New PrintDoc()
        Dim table As New C1.C1Preview.RenderTable()

        Dim img As New C1.C1Preview.RenderImage()
        ' The current row supplies both the image file name and the caption text. Nothing here
        ' checks that a row is selected.
        Dim R As Row = Foxtable.GlobalProperties.Tables("数据").Current
        ' The 照片 column holds a file name relative to Attachments\ins under the project folder.
        img.Image = GlobalProperties.GetImage(GlobalProperties.ProjectPath & "Attachments\ins\" & R("照片"))
        img.Style.ImageAlign.AlignHorz = C1.C1Preview.ImageAlignHorzEnum.Center
        img.Style.ImageAlign.AlignVert = C1.C1Preview.ImageAlignVertEnum.Center

        doc.Body.Children.Add(table)
        table.Rows.Count = 1
        table.Cols.Count = 1
        ' The 60 by 80 box placed at X 75, Y 70 gives a portrait-shaped frame for the photo.
        table.Width = 60
        table.Height = 80
        table.Style.GridLines.All = New C1.C1Preview.LineDef()
        table.Y = 70
        table.X = 75
        ' The image goes inside the single cell, so the grid lines set above draw a frame around
        ' it. The image is centred both ways within that frame.
        table.Cells(0, 0).RenderObject = img

        Dim text As New C1.C1Preview.RenderText()
        text.Text = R("申请单位") & "  " & R("拟任人姓名")
        ' The caption is a separate body child from the table. The top padding of 140 is what
        ' places it below the framed photo.
        text.Style.Padding.Top = 140
        text.Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Center
        doc.Body.Children.Add(text)


        doc.Preview()


    End Sub

    ''' <summary>
    ''' Moves the 数据 table to the next row. Setting da to Nothing only drops the local reference.
    ''' </summary>
    Public Sub Click_a455c08e(ByVal e As Foxtable.ControlEventArgs)
        '单击事件

        Dim da As Foxtable.Table = GlobalProperties.Tables("数据")
        da.Position += 1
        da = Nothing

    End Sub

    ''' <summary>
    ''' Runs when the 核准制 data form opens. It shows only 数据 rows whose 上报性质 is 核准制, writes the same
    ''' mode into the current 报表 row, and sets the shared variable daorushibie to sjlr.
    ''' </summary>
    Public Sub AfterLoad_a47c379a(ByVal e As Foxtable.FormEventArgs)
        '打开窗体后触发事件
        Foxtable.GlobalProperties.Tables("数据").Filter = "[上报性质] ='核准制'"
        ' The current 报表 row is shared state. The 报告 form's AfterLoad writes 报告 into the same 高管审批
        ' column, so the form opened most recently decides its value.
        Foxtable.GlobalProperties.Tables("报表").Current("高管审批") = "核准制"
        Foxtable.GlobalProperties.Vars("daorushibie") = "sjlr"

        Dim da As Foxtable.Table = GlobalProperties.Tables("数据")
        ' The position becomes Rows.Count - 1, the last row index after the filter is applied.
        ' With no rows this gives -1.
        da.Position = da.Rows.Count - 1
        da = Nothing


    End Sub

    ''' <summary>
    ''' Removes the filter on close, so other forms using the 数据 table see every row again.
    ''' </summary>
    Public Sub AfterClose_a47c379a(ByVal e As Foxtable.FormEventArgs)
        '关闭窗体后触发事件
        Foxtable.GlobalProperties.Tables("数据").Filter = ""
    End Sub

    ''' <summary>
    ''' Search button for the 机构库 table. It looks for the next row whose 申请单位 matches the text in
    ''' TextBox13, so repeated clicks step through successive matches.
    ''' </summary>
    Public Sub Click_a591ce9f(ByVal e As Foxtable.ControlEventArgs)
        '单击事件
        Dim Text As TextBox = e.Form.Controls("TextBox13")
        Dim i As Integer
        If Text.Value = Nothing Then
            MessageBox.Show("请输入查询条件!")
        Else
            Dim dt As Table = GlobalProperties.Tables("机构库")
            ' The search starts at RowSel + 1, which skips the row already selected. Find returns
            ' the matching row index, or -1 when no later row matches.
            i = dt.Find(Text.Value, dt.RowSel + 1, "申请单位")
            If i > -1 Then
                dt.Position = i
            Else
                MessageBox.Show("无此记录!")
            End If
            dt = Nothing
        End If
    End Sub

    Public Sub Click_a65546df(ByVal e As Foxtable.ControlEventArgs)
        '单击事件
        GlobalProperties.Forms("机构终止方案").Close()
    End Sub

    ''' <summary>
    ''' Advances 数据 by one row, then empties TextBox1. The order means the blank value appears
    ''' against the row just moved to.
    ''' </summary>
    Public Sub Click_ab0408e0(ByVal e As Foxtable.ControlEventArgs)
        '单击事件
        Foxtable.GlobalProperties.Tables("数据").Position += 1

        Dim text As TextBox
        text = e.Form.Controls("TextBox1")
        text.Value = ""

    End Sub

    ''' <summary>
    ''' Rebuilds the ComboBox2 list on 高管维护 from the 民族 column of 设置 each time the box gains focus.
    ''' Edits to 设置 therefore show up without reopening the form.
    ''' </summary>
    Public Sub Enter_ade7f7b1(ByVal e As Foxtable.ControlEventArgs)
        '获取焦点时触发事件
        '控件参数中Sender为控件本身对象，如e.Sender.Value可以获取控件的值
        Dim combo As ComboBox = GlobalProperties.Forms("高管维护").Controls("ComboBox2")

        '以下是动态设定ComboBox的列表值.如不需要动态设定可将此段代码删除
        '方法1：使用GetComboListString方法获取以分号分隔的内容字符串，其中两个参数分别为作为ComboBox值和文字的字段名
        '         也可以直接使用类似"1;a|2;b|3;c"的分号分隔字符串
        combo.ComboList = GlobalProperties.DataTables("设置").GetComboListString("民族")
    End Sub

    ''' <summary>
    ''' Same step-through search as the 机构库 search, with two differences. It runs on whichever table
    ''' currently has focus (CurrentTable), and it matches the 编号 column against TextBox5.
    ''' </summary>
    Public Sub Click_af9e0db9(ByVal e As Foxtable.ControlEventArgs)
        '单击事件

        Dim Text As TextBox = e.Form.Controls("TextBox5")
        Dim i As Integer
        If Text.Value = Nothing Then
            MessageBox.Show("请输入查询条件!")
        Else
            Dim dt As Table = GlobalProperties.CurrentTable
            i = dt.Find(Text.Value, dt.RowSel + 1, "编号")
            If i > -1 Then
                dt.Position = i
            Else
                MessageBox.Show("无此记录!")
            End If
            dt = Nothing
        End If
    End Sub

    Public Sub Click_b1bffeac(ByVal e As Foxtable.ControlEventArgs)
        '单击事件
        GlobalProperties.Forms("任职资格审核表").Close()
    End Sub

    ''' <summary>
    ''' Spreads the current 数据 row's 任职状态意见表 string across the fifteen combo boxes of the 任职状态意见表
    ''' form, one character per box.
    ''' </summary>
    Public Sub Click_b1c9be66(ByVal e As Foxtable.ControlEventArgs)
        '单击事件
        Dim R As Row = GlobalProperties.Tables("数据").Current
        Dim y As String
        ' y is read before the null check. When the column is null, the empty Then branch leaves
        ' every combo box unchanged.
        y = R("任职状态意见表")

        If R.IsNull("任职状态意见表") Then
        Else
            Dim combo1 As ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox1")
            Dim combo2 As ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox2")
            Dim combo3 As ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox3")
            Dim combo4 As ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox4")
            Dim combo5 As ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox5")
            Dim combo6 As ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox6")
            Dim combo7 As ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox7")
            Dim combo8 As ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox8")
            Dim combo9 As ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox9")
            Dim combo10 As ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox10")
            Dim combo11 As ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox11")
            Dim combo12 As ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox12")
            Dim combo13 As ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox13")
            Dim combo14 As ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox14")
            Dim combo15 As ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox15")

            ' Character n-1 goes into ComboBox n, so a value starting "ABC" puts A in ComboBox1
            ' and B in ComboBox2. The string needs at least 15 characters, or Substring throws
            ' ArgumentOutOfRangeException.
            combo1.Value = y.Substring(0, 1)
            combo2.Value = y.Substring(1, 1)
            combo3.Value = y.Substring(2, 1)
            combo4.Value = y.Substring(3, 1)
            combo5.Value = y.Substring(4, 1)
            combo6.Value = y.Substring(5, 1)
            combo7.Value = y.Substring(6, 1)
            combo8.Value = y.Substring(7, 1)
            combo9.Value = y.Substring(8, 1)
            combo10.Value = y.Substring(9, 1)
            combo11.Value = y.Substring(10, 1)
            combo12.Value = y.Substring(11, 1)
            combo13.Value = y.Substring(12, 1)
            combo14.Value = y.Substring(13, 1)
            combo15.Value = y.Substring(14, 1)
        End If

    End Sub

    Public Sub Click_b2a71995(ByVal e As Foxtable.ControlEventArgs)
        '单击事件
        GlobalProperties.Forms("xt").Close()

    End Sub


    ''' <summary>
    ''' Export button for the current 数据 row. It stamps the row with a check code and saves, exports
    ''' only that row into a temporary Access file under Template, encrypts that file to the .pyk
    ''' path the user picks, then deletes the temporary file.
    ''' </summary>
    Public Sub Click_b2a840f7(ByVal e As Foxtable.ControlEventArgs)


        Dim R As Row = Foxtable.GlobalProperties.Tables("数据").Current
        Dim bh As String
        '增加不可改变的校对码到R中
        Dim strCode As String = EncryptFunction.MD5Encrypt(EncryptFunction.MD5Encrypt(R("编号")) & EncryptFunction.MD5Encrypt(R("拟任级别")) & EncryptFunction.MD5Encrypt(R("拟任人姓名")))
        R("导入校对") = strCode
        ' The save writes the new 导入校对 value back before the row is exported.
        Foxtable.GlobalProperties.DataTables("数据").Save()

        ' Without the Template folder there is nowhere to build the temporary file, so the export
        ' stops with a warning.
        If Not GlobalProperties.FileSys.DirectoryExists(GlobalProperties.ProjectPath & "Template") Then
            MessageBox.Show("系统文件被删除或篡改,无法导出数据!", "警告")
            Exit Sub
        End If

        If GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath & "Template\mdb.mdb") Then
            ' A leftover mdb.mdb from an earlier run is deleted permanently, so Exporter starts
            ' from a fresh file.
            GlobalProperties.FileSys.DeleteFile(GlobalProperties.ProjectPath & "Template\mdb.mdb", FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
        End If

        '获取将要导出的编号，然后导出数据,要先获取，不然导完后编号就变了
        bh = GlobalProperties.Tables("数据").Current("编号")

        Dim dlg As New SaveFileDialog
        dlg.Filter = ("导出数据|*.pyk")
        If dlg.ShowDialog = Windows.Forms.DialogResult.OK Then
            Dim Exporter As New Exporter()
            Exporter.SourceTableName = "数据"
            Exporter.FilePath = Foxtable.GlobalProperties.ProjectPath & "Template\mdb.mdb"
            ' The filter limits the export to the row numbered bh. Quotes are doubled the same way
            ' as in the validation handler.
            Exporter.Filter = "[编号]= '" & Replace(bh, "'", "''") & "'"
            Exporter.Export()

            '加密导出的当期文件
            EncryptFunction.EncryptFile(Foxtable.GlobalProperties.ProjectPath & "Template\mdb.mdb", dlg.FileName, "foxggad")

            '删除导出的临时文件

            If GlobalProperties.FileSys.FileExists(GlobalProperties.ProjectPath & "Template\mdb.mdb") Then
                ' Removing the temporary file after encryption leaves only the encrypted copy at
                ' dlg.FileName.
                GlobalProperties.FileSys.DeleteFile(GlobalProperties.ProjectPath & "Template\mdb.mdb", FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)
            End If

            MessageBox.Show("编号为:" & bh & "的数据已导出到" & dlg.FileName)
        End If

    End Sub

    Public Sub Click_b43cda39(ByVal e As Foxtable.ControlEventArgs)
        '单击事件
        GlobalProperties.Forms("更新确认").Open()

    End Sub

    ''' <summary>
    ''' Same preview layout as the photo button, but for the 数码身份证 image. It uses a wider 100 by 60
    ''' box at X 60, Y 60, and a top padding of 130 so the caption sits under the shorter frame.
    ''' </summary>
    Public Sub Click_b52d54c3(ByVal e As Foxtable.ControlEventArgs)
        '单击事件


        Dim doc As New PrintDoc()
        Dim table As New C1.C1Preview.RenderTable()

        Dim img As New C1.C1Preview.RenderImage()
        Dim R As Row = Foxtable.GlobalProperties.Tables("数据").Current
        img.Image = GlobalProperties.GetImage(GlobalProperties.ProjectPath & "Attachments\ins\" & R("数码身份证"))
        img.Style.ImageAlign.AlignHorz = C1.C1Preview.ImageAlignHorzEnum.Center
        img.Style.ImageAlign.AlignVert = C1.C1Preview.ImageAlignVertEnum.Center

        doc.Body.Children.Add(table)
        table.Rows.Count = 1
        table.Cols.Count = 1
        table.Width = 100
        table.Height = 60
        table.Style.GridLines.All = New C1.C1Preview.LineDef()
        table.Y = 60
        table.X = 60
        table.Cells(0, 0).RenderObject = img


        Dim text As New C1.C1Preview.RenderText()
        text.Text = R("申请单位") & "  " & R("拟任人姓名")
        text.Style.Padding.Top = 130
        text.Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Center
        doc.Body.Children.Add(text)
        doc.Preview()

    End Sub

    ''' <summary>
    ''' Requires the current 机构 row to have a 编号 before any search. It then searches the focused
    ''' table's 申请单位 column for TextBox8's text, starting after the selected row.
    ''' </summary>
    Public Sub Click_b531e634(ByVal e As Foxtable.ControlEventArgs)
        '单击事件

        Dim R1 As Row = Foxtable.GlobalProperties.Tables("机构").Current

        If R1("编号") = Nothing Then
            MessageBox.Show("编号不能为空!", "提示")
            Exit Sub
        End If

        Dim Text As TextBox = e.Form.Controls("TextBox8")
        Dim i As Integer
        If Text.Value = Nothing Then
            MessageBox.Show("请输入查询条件!")
        Else
            Dim dt As Table = GlobalProperties.CurrentTable
            i = dt.Find(Text.Value, dt.RowSel + 1, "申请单位")
            If i > -1 Then
                dt.Position = i
            Else
                MessageBox.Show("无此记录!")
            End If
            dt = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Import button. It empties 机构更新 and then merges the 机构更新 table from the chosen
    ''' password-protected Access file, so the table ends up holding only the imported rows.
    ''' </summary>
    Public Sub Click_b5fbfe2b(ByVal e As Foxtable.ControlEventArgs)
        '单击事件

        Dim dlg As New System.Windows.Forms.OpenFileDialog
        dlg.Filter = "Access文件|*.mdb"
        If dlg.ShowDialog = System.Windows.Forms.DialogResult.OK Then

            ' Clearing first means the merge replaces the previous contents instead of adding to
            ' them.
            GlobalProperties.DataTables("机构更新").DataRows.Clear(True)
            Dim m As New Merger
            m.SourcePath = dlg.FileName
            m.PassWord = "ndgx/09!90"
            m.SourceTableName = "机构更新"
            m.DataTableName = "机构更新"
            m.Merge()
        End If
    End Sub

    ''' <summary>
    ''' Removes the 机构库 entry that matches the current 机构 row. This happens only when 批复结果 is 核准 and
    ''' the user confirms.
    ''' </summary>
    Public Sub Click_b82116d5(ByVal e As Foxtable.ControlEventArgs)
        '单击事件

        Dim R As Row = Foxtable.GlobalProperties.Tables("机构").Current
        If R("批复结果") <> "核准" Then
            MessageBox.Show("该申请尚未核准,暂时不能更新!", "数据更新")
            Exit Sub
        End If
        ' The match is on 申请单位 plus 单位 equal to 拟设立机构名称. DeleteFor reuses the same condition, so
        ' the row found is removed along with any other rows sharing that pair.
        Dim orow As DataRow = GlobalProperties.DataTables("机构库").Find("申请单位='" & Replace(R("申请单位") & "", "'", "''") & "'and 单位='" & Replace(R("拟设立机构名称") & "", "'", "''") & "'")
        If orow IsNot Nothing Then
            Dim result As DialogResult = MessageBox.Show("更新后该机构将从机构库中移除,继续吗?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If result = DialogResult.Yes Then
                GlobalProperties.DataTables("机构库").DeleteFor("申请单位='" & Replace(R("申请单位") & "", "'", "''") & "'and 单位='" & Replace(R("拟设立机构名称") & "", "'", "''") & "'")
                MessageBox.Show("《" & R("拟设立机构名称") & "》已从机构库中移除!", "数据更新")
            End If
        Else
            MessageBox.Show("该机构不存在或已从机构库中移除!", "数据更新")
        End If
    End Sub

    ''' <summary>
    ''' Appends a blank row to the 高管库 table.
    ''' </summary>
    Public Sub Click_b89e76a3(ByVal e As Foxtable.ControlEventArgs)
        '单击事件
        GlobalProperties.Tables("高管库").AddNew()
    End Sub

    Public Sub Click_b9aa02e6(ByVal e As Foxtable.ControlEventArgs)
        '单击事件
        Foxtable.GlobalProperties.Tables("数据").Position += 1
    End Sub

    ''' <summary>
    ''' Refills the 高管统计 ComboBox1 list from the 申请单位 column of 高管库 on every focus, so newly added
    ''' units appear in the list.
    ''' </summary>
    Public Sub Enter_b9b178e8(ByVal e As Foxtable.ControlEventArgs)
        '获取焦点时触发事件
        '控件参数中Sender为控件本身对象，如e.Sender.Value可以获取控件的值
        Dim combo As ComboBox = GlobalProperties.Forms("高管统计").Controls("ComboBox1")

        '以下是动态设定ComboBox的列表值.如不需要动态设定可将此段代码删除
        '方法1：使用GetComboListString方法获取以分号分隔的内容字符串，其中两个参数分别为作为ComboBox值和文字的字段名
        '         也可以直接使用类似"1;a|2;b|3;c"的分号分隔字符串
        combo.ComboList = GlobalProperties.DataTables("高管库").GetComboListString("申请单位")
    End Sub

    ''' <summary>
    ''' Refills the 核准制数据 ComboBox2 list from the 拟任级别 column of 拟任级别标准 each time the box gains
    ''' focus.
    ''' </summary>
    Public Sub Enter_b9c51afe(ByVal e As Foxtable.ControlEventArgs)
        '获取焦点时触发事件
        '控件参数中Sender为控件本身对象，如e.Sender.Value可以获取控件的值
        Dim combo As ComboBox = GlobalProperties.Forms("核准制数据").Controls("ComboBox2")

        '以下是动态设定ComboBox的列表值.如不需要动态设定可将此段代码删除
        '方法1：使用GetComboListString方法获取以分号分隔的内容字符串，其中两个参数分别为作为ComboBox值和文字的字段名
        '         也可以直接使用类似"1;a|2;b|3;c"的分号分隔字符串
        combo.ComboList = GlobalProperties.DataTables("拟任级别标准").GetComboListString("拟任级别")
    End Sub

    Public Sub Click_bc0ef43d(ByVal e As Foxtable.ControlEventArgs)
        '单击事件
        Foxtable.GlobalProperties.Tables("数据").Position += 1
    End Sub

    ''' <summary>
    ''' Requires a 编号 on the current 数据 row. It then searches the focused table's 拟任人姓名 column for
    ''' TextBox18's text, starting after the selected row.
    ''' </summary>
    Public Sub Click_bc3aaed4(ByVal e As Foxtable.ControlEventArgs)
        '单击事件
        Dim R1 As Row = Foxtable.GlobalProperties.Tables("数据").Current
        If R1("编号") = Nothing Then
            MessageBox.Show("编号不能为空!", "提示")
            Exit Sub
        End If

        Dim Text As TextBox = e.Form.Controls("TextBox18")
        Dim i As Integer
        If Text.Value = Nothing Then
            MessageBox.Show("请输入查询条件!")
        Else
            Dim dt As Table = GlobalProperties.CurrentTable
            i = dt.Find(Text.Value, dt.RowSel + 1, "拟任人姓名")
            If i > -1 Then
                dt.Position = i
            Else
                MessageBox.Show("无此记录!")
            End If
            dt = Nothing
        End If

    End Sub

    Public Sub Click_be5608fe(ByVal e As Foxtable.ControlEventArgs)
        '单击事件
        Foxtable.GlobalProperties.Forms("许可受理之不理").Open()
    End Sub

    ''' <summary>
    ''' Does the same as the other 任职状态意见表 fill handler. A null column is skipped, and a value of at
    ''' least 15 characters is split one character per box into ComboBox1 to ComboBox15.
    ''' </summary>
    Public Sub Click_bf1d0b27(ByVal e As Foxtable.ControlEventArgs)
        '单击事件
        Dim R As Row = GlobalProperties.Tables("数据").Current
        Dim y As String
        y = R("任职状态意见表")

        If R.IsNull("任职状态意见表") Then
        Else
            Dim combo1 As ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox1")
            Dim combo2 As ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox2")
            Dim combo3 As ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox3")
            Dim combo4 As ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox4")
            Dim combo5 As ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox5")
            Dim combo6 As ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox6")
            Dim combo7 As ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox7")
            Dim combo8 As ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox8")
            Dim combo9 As ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox9")
            Dim combo10 As ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox10")
            Dim combo11 As ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox11")
            Dim combo12 As ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox12")
            Dim combo13 As ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox13")
            Dim combo14 As ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox14")
            Dim combo15 As ComboBox = GlobalProperties.Forms("任职状态意见表").Controls("ComboBox15")

            combo1.Value = y.Substring(0, 1)
            combo2.Value = y.Substring(1, 1)
            combo3.Value = y.Substring(2, 1)
            combo4.Value = y.Substring(3, 1)
            combo5.Value = y.Substring(4, 1)
            combo6.Value = y.Substring(5, 1)
            combo7.Value = y.Substring(6, 1)
            combo8.Value = y.Substring(7, 1)
            combo9.Value = y.Substring(8, 1)
            combo10.Value = y.Substring(9, 1)
            combo11.Value = y.Substring(10, 1)
            combo12.Value = y.Substring(11, 1)
            combo13.Value = y.Substring(12, 1)
            combo14.Value = y.Substring(13, 1)
            combo15.Value = y.Substring(14, 1)
        End If
    End Sub

    ''' <summary>
    ''' On load, spreads the current 数据 row's member names across the form's controls TextBox1 to
    ''' TextBox20.
    ''' </summary>
    Public Sub AfterLoad_bf1eaa70(ByVal e As Foxtable.FormEventArgs)
        '打开窗体后触发事件

        Dim R As Row = GlobalProperties.Tables("数据").Current
        Dim m As String

        ' The four 成员 columns are joined with |, so names already separated by | inside a column
        ' end up in one flat list. For example, "a|b" plus "c" plus two empty columns gives
        ' "a|b|c||", which splits into a, b, c, "", "".
        m = R("成员1") & "|" & R("成员2") & "|" & R("成员3") & "|" & R("成员4")
        Dim mcy() As String = m.Split("|")
        ' The array is resized to exactly 20 elements, indices 0 to 19, so the loop can index
        ' every slot. The added slots are Nothing, and any names past the twentieth are dropped.
        ReDim Preserve mcy(19)

        Dim i As Integer
        For i = 0 To 19
            Dim CCtrlname As String = "TextBox" & i + 1

            ' A control named TextBoxN can be either a text box or a combo box. The type test
            ' decides which wrapper receives the value.
            If TypeOf e.Form.Controls(CCtrlname) Is TextBox Then
                Dim TB As TextBox

                TB = e.Form.Controls("TextBox" & i + 1)

                TB.Value = mcy(i)


            Else

                Dim CM As ComboBox

                CM = e.Form.Controls("TextBox" & i + 1)

                CM.Value = mcy(i)
            End If


        Next
    End Sub


End Module
