Option Compare Text
Imports Foxtable
Imports Foxtable.Font
Imports System.Windows.Forms

Partial Public Module UserCode
	

 	''' <summary>
 	''' Moving to the next 机构 row is allowed only once the current row has a 编号, so a blank record
 	''' cannot be left behind. Focus returns to textbox1 in both branches, so typing can go on
 	''' without clicking back into the form.
 	''' </summary>
 	Public Sub Click_59ba1c1a(ByVal e As Foxtable.ControlEventArgs)
		'请在此处添加Button或者ComboBox的Click事件代码
        Dim r As Foxtable.Row
		r = Tables("机构").Current
		If r.Item("编号") = Nothing Then
			MessageBox.Show ("编号不能为空!","提示")
            e.Form.Controls("textbox1").Select()
		Else
			Tables("机构").Position = Tables("机构").Position + 1
            e.Form.Controls("textbox1").Select()
		End If
	End Sub	
	
 
	
	''' <summary>
	''' Searches the 编号 column of whichever table is current, starting one row after the selection,
	''' so pressing the button again moves on to the next match. A result of -1 means no match was
	''' found, and the position is left unchanged.
	''' </summary>
	Public Sub Click_5a74e445(ByVal e As Foxtable.ControlEventArgs)
		'请在此处添加Button或者ComboBox的Click事件代码
		Dim ctl2 As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox5")
		If ctl2.Value Is Nothing Then
			MessageBox.Show ("请输入查询条件!") 
		Else        
			'In this procedure, the table is searched
			'for the string value of Text property of the TextBox.
			Dim index2 As Integer
			With CurrentTable
				index2 = .Find(ctl2.Value, .RowSel + 1, "编号", False, False, True)
			    

				If index2 > - 1 Then
					.Position = index2
				Else
					MessageBox.Show ("无此记录!")
				End If
			End With
		End If
	End Sub
	
		
	''' <summary>
	''' The list is rebuilt from the 政治面貌 values in 设置 each time textBox14 is entered, so values
	''' added while the form is open are offered.
	''' </summary>
	Public Sub Enter_5b3c67a3(ByVal e As Foxtable.ControlEventArgs)
		'请在此处添加ComboBox的Enter事件代码
		Dim ctl As Foxtable.WinForm.ComboBox = Forms("家庭成员").Controls("textBox14")
	             ctl.ComboList = DataTables("设置").GetComboListString("政治面貌", "", "")
	End Sub
	
 
	
	''' <summary>
	''' This is the same stepping search as above, but it matches the text in the 申请事项 column
	''' instead of 编号.
	''' </summary>
	Public Sub Click_5b5129d8(ByVal e As Foxtable.ControlEventArgs)
		'请在此处添加Button或者ComboBox的Click事件代码
        Dim ctl As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox5")
		If ctl.Value Is Nothing Then
			MessageBox.Show ("请输入查询条件!") 
		Else        
			'In this procedure, the table is searched
			'for the string value of Text property of the TextBox.
			Dim index As Integer
			With CurrentTable
				index = .Find(ctl.Value, .RowSel + 1, "申请事项", False, False, True)
				If index > - 1 Then
					.Position = index
				Else
					MessageBox.Show ("无此记录!")
				End If
			End With
		End If
    End Sub

	
	''' <summary>
	''' Only a Yes answer deletes the current 拟任级别标准 row. This method does not call Save afterwards.
	''' </summary>
	Public Sub Click_5b6aa56f(ByVal e As Foxtable.ControlEventArgs)
		'请在此处添加Button或者ComboBox的Click事件代码
		Dim Result As DialogResult         
		Result = MessageBox.Show ("真的要删除这条记录吗?", "删除确认", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
		If Result = DialogResult.Yes Then
			Tables("拟任级别标准").Current.Delete 
		End If    
	End Sub
	
	
	''' <summary>
	''' The 编号 search from TextBox8 runs only while the current 机构 row has a 编号. Otherwise the user
	''' is told to fill it in first, and no search is made.
	''' </summary>
	Public Sub Click_5b7bc4ea(ByVal e As Foxtable.ControlEventArgs)
		'请在此处添加Button或者ComboBox的Click事件代码
		Dim r As Foxtable.Row
		r = Tables("机构").Current
		If r.Item("编号") = Nothing Then
			MessageBox.Show ("编号不能为空!","提示")
		Else
             Dim ctl As Foxtable.WinForm.TextBox = e.Form.Controls("TextBox8")
            If ctl.Value Is Nothing Then
            MessageBox.Show ("请输入查询条件!") 
            Else        
			'In this procedure, the table is searched
			'for the string value of Text property of the TextBox.
			Dim index As Integer
			With CurrentTable
				index = .Find(ctl.Value, .RowSel + 1, "编号", False, False, True)
				If index > - 1 Then
					.Position = index
				Else
					MessageBox.Show ("无此记录!")
				End If
			End With
            End If
		End If

    End Sub

	
	''' <summary>
	''' Builds a print preview with a one-cell table that holds the image named in the current 机构
	''' row's 房产证 field, taken from Attachments\smp. A caption line with 申请单位 and 申请事项 goes below
	''' it.
	''' </summary>
	Public Sub Click_5c8bb693(ByVal e As Foxtable.ControlEventArgs)
		'请在此处添加Button或者ComboBox的Click事件代码
		Dim Pdoc As New PrintDoc
        Dim Page As C1.C1Preview.RenderImage
        Dim RT As C1.C1Preview.RenderText
		Dim Table As New C1.C1Preview.RenderTable
		Page = New C1.C1Preview.RenderImage

        Dim DR As Row
        DR = Tables("机构").Current

		Page.Image = GetImage (ProjectPath & "Attachments\smp\" & DR.Item("房产证"))
		Page.Style.ImageAlign.AlignHorz = C1.C1Preview.ImageAlignHorzEnum.Center
		Page.Style.ImageAlign.AlignVert = C1.C1Preview.ImageAlignVertEnum.Center
		
		Pdoc.Body.Children.Add (Table)
		Table.Rows.Count = 1
		Table.Cols.Count = 1
		Table.Width = 180
		Table.Height = 120
		Table.Style.GridLines.All = New C1.C1Preview.LineDef 
		Table.Y = 40
		Table.X = 16
		Table.Cells (0, 0).RenderObject = Page

        RT = New C1.C1Preview.RenderText
        RT.Text = DR.Item("申请单位") & "  " & DR.Item("申请事项")
        ' The top padding of 160 puts the caption just below the framed image. The table starts at
        ' Y 40 and is 120 high, and 40 + 120 = 160.
        RT.Style.Padding.Top = 160
        RT.Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Center
        Pdoc.Body.Children.Add(RT)
		Pdoc.Preview
     
	End Sub
    
	
	Public Sub Click_5c918b13(ByVal e As Foxtable.ControlEventArgs)
		'请在此处添加Button或者ComboBox的Click事件代码
		With Tables("机构")
			.Position = .Position + 1
		End With
	End Sub
	
	
	Public Sub Click_5f8f52c8(ByVal e As Foxtable.ControlEventArgs)
		'请在此处添加Button或者ComboBox的Click事件代码
		Forms("奖罚情况").Open(Integer.MaxValue, Integer.MaxValue)
	End Sub
	
	Public Sub Click_ec3c3226(ByVal e As Foxtable.ControlEventArgs)
		Forms("拟任职机构现任高管情况").Open()
	End Sub
	
	
	
	''' <summary>
	''' Only a request whose 批复结果 is 核准 changes 机构库. The branch is looked up by 申请单位 together with
	''' its current name, 拟设立机构名称.
	''' </summary>
	Public Sub Click_60702818(ByVal e As Foxtable.ControlEventArgs)
		'请在此处添加Button或者ComboBox的Click事件代码
		Dim dr As DataRow
		Dim CR As Row
		CR = Tables("机构").Current

        Dim ctl As Object
        ctl = Forms("comp").Controls("TextBox14")
		If CR.Item("批复结果") <> "核准" Then
			MessageBox.Show ("该申请尚未核准,暂时不能更新!","数据更新")
		Else
			dr = DataTables("机构库").Find("申请单位='" & Replace(CR.Item("申请单位") & "", "'", "''") & "'and 单位='" & Replace(CR.Item("拟设立机构名称") & "", "'", "''") & "'")
			' A found row is renamed. Once 单位 holds the new name, the same lookup fails, so a
			' second click reports that the branch does not exist or has already been renamed.
			If dr Is Nothing = False Then        
				' The old name is copied into 更名单位 before 单位 is overwritten, so the previous name
				' is kept on the row.
				dr.Item("更名单位") = dr.Item("单位") 
                dr.Item("单位") = CR.Item("变更后名称")
                dr.Item("批复日期") = CR.Item("批复日期")
				MessageBox.Show (CR.Item("拟设立机构名称") & "已成功更名为" & CR.Item("变更后名称") & "!!!","数据更新")
			Else
				MessageBox.Show ("拟更名机构不存在或已更名完成!","数据更新")
			End If
		End If
	End Sub
    
	
	
	''' <summary>
	''' This is the same guarded step forward as for 机构, applied to the 数据 table.
	''' </summary>
	Public Sub Click_60a7ffbb(ByVal e As Foxtable.ControlEventArgs)
		'请在此处添加Button或者ComboBox的Click事件代码
		Dim r As Foxtable.Row
		r = Tables("数据").Current
		If r.Item("编号") = Nothing Then
			MessageBox.Show ("编号不能为空!","提示")
			e.Form.Controls("textbox1").Select()
		Else
			Tables("数据").Position = Tables("数据").Position + 1
			e.Form.Controls("textbox1").Select()		
		End If

	End Sub
	
	
	
	''' <summary>
	''' Writes the 机构更新 table to an Access file chosen by the user. The password set on the exporter
	''' protects that file.
	''' </summary>
	Public Sub Click_614d6dd4(ByVal e As Foxtable.ControlEventArgs)
		'请在此处添加Button或者ComboBox的Click事件代码
        Dim dlg As New SaveFileDialog
        dlg.Filter = "access|*.mdb"

        If dlg.ShowDialog = DialogResult.OK Then
            Dim exp As New Foxtable.Exporter
            exp.SourceTableName = "机构更新"
            exp.PassWord = "<export-password>"
            exp.FilePath = dlg.FileName
            exp.Export()
            MessageBox.Show("数据导出到:" & dlg.FileName, "导出数据")
        End If

	End Sub
	
 

    ''' <summary>
    ''' Imports one encrypted package of 数据 records. The package is decrypted into Template\mdb.mdb
    ''' and merged into 导入验证 for checking; only after the check passes is it merged into 数据. The
    ''' flag daorushibie is set to "ggdr" to mark this import path.
    ''' </summary>
    Public Sub Click_633ab380(ByVal e As Foxtable.ControlEventArgs)
        '请在此处添加Button或者ComboBox的Click事件代码

        Vars.Var("daorushibie") = "ggdr"
        ' The check table is emptied so that only rows from this file are examined.
        DataTables("导入验证").DataRows.Clear(True)
        If FileSys.DirectoryExists(ProjectPath & "Template") = False Then
            MessageBox.Show("系统文件被篡改或丢失,无法导入数据!", "警告")
            Exit Sub
        End If
        ' An earlier decrypted file is removed before a new one is written to the same path.
        If FileSys.FileExists(ProjectPath & "Template\mdb.mdb") Then
            FileSys.DeleteFile(ProjectPath & "Template\mdb.mdb", Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
        End If

        Dim dlg As New OpenFileDialog
        dlg.Filter = "导入数据|*.pyh"

        If dlg.ShowDialog = DialogResult.OK Then

            Dim Password As String = "<import-password>"
            DecryptFile(dlg.FileName, ProjectPath & "Template\mdb.mdb", Password)

            Dim mer As New Merger
            mer.SourcePath = ProjectPath & "Template\mdb.mdb"
            mer.SourceTableName = "数据"
            mer.DataTableName = "导入验证"
            mer.Merge()

            ' Only the current row of 导入验证 is checked.
            Dim CRow As Row = Tables("导入验证").Current
            ' The check value is the MD5 of three MD5 strings joined in order: MD5(编号) & MD5(拟任级别)
            ' & MD5(拟任人姓名). It must equal the 导入校对 column stored in the file.
            Dim SYSVAL As String = MD5Encrypt(MD5Encrypt(CRow.Item("编号")) & MD5Encrypt(CRow.Item("拟任级别")) & MD5Encrypt(CRow.Item("拟任人姓名")))

            ' On a mismatch, nothing reaches 数据, and the decrypted file is deleted before the
            ' method exits.
            If CRow.Item("导入校对") <> SYSVAL Then
                MessageBox.Show("该数据本系统无法识别!", "警告")
                If FileSys.FileExists(ProjectPath & "Template\mdb.mdb") Then
                    FileSys.DeleteFile(ProjectPath & "Template\mdb.mdb", Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
                End If
                Exit Sub
            End If
            Dim DR As DataRow
            DR = DataTables("数据").Find("编号 ='" & Replace(CRow.Item("编号") & "", "'", "''") & "'")


            If DR Is Nothing = False Then
                ' A record already marked 更新 = "y" is never overwritten, because it has been used
                ' to update related data.
                If DR.Item("更新") = "y" Then
                    MessageBox.Show("编号为:" & CRow.Item("编号") & "的数据存在,且已用于更新关联数据库,不能导入!", "提示")
                    If FileSys.FileExists(ProjectPath & "Template\mdb.mdb") Then
                        FileSys.DeleteFile(ProjectPath & "Template\mdb.mdb", Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
                    End If
                Else
                Dim result As DialogResult
                result = MessageBox.Show("编号为:" & CRow.Item("编号") & "的数据已存在,是否覆盖原数据?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                If result = DialogResult.Yes Then
                    ' The existing rows with this 编号 are deleted first, so the merge replaces the
                    ' record instead of adding a duplicate. The merge copies every row of the
                    ' source 数据 table.
                    DataTables("数据").DeleteFor("[编号]='" & Replace(CRow.Item("编号") & "", "'", "''") & "'")
                    Dim mer2 As New Merger
                    mer2.SourcePath = ProjectPath & "Template\mdb.mdb"
                    mer2.SourceTableName = "数据"
                    mer2.DataTableName = "数据"
                    mer2.Merge()

                    If FileSys.FileExists(ProjectPath & "Template\mdb.mdb") Then
                        FileSys.DeleteFile(ProjectPath & "Template\mdb.mdb", Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
                    End If
                    MessageBox.Show("数据覆盖成功!", "提示")
                    Else
                        If FileSys.FileExists(ProjectPath & "Template\mdb.mdb") Then
                            FileSys.DeleteFile(ProjectPath & "Template\mdb.mdb", Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
                        End If
                    End If
                End If
                Else
                ' When no row with this 编号 exists, the package is merged straight into 数据 with no
                ' question. In every branch the decrypted file is deleted afterwards.
                Dim mer1 As New Merger
                mer1.SourcePath = ProjectPath & "Template\mdb.mdb"
                mer1.SourceTableName = "数据"
                mer1.DataTableName = "数据"
                mer1.Merge()
                If FileSys.FileExists(ProjectPath & "Template\mdb.mdb") Then
                    FileSys.DeleteFile(ProjectPath & "Template\mdb.mdb", Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
                End If
            End If
        End If

    End Sub

 
	
	
	''' <summary>
	''' Steps back one 机构 row, but only when the current row has a 编号.
	''' </summary>
	Public Sub Click_645b6095(ByVal e As Foxtable.ControlEventArgs)
		'请在此处添加Button或者ComboBox的Click事件代码
		Dim r As Foxtable.Row
		r = Tables("机构").Current
		If r.Item("编号") = Nothing Then
			MessageBox.Show ("编号不能为空!","提示")
			e.Form.Controls("textbox1").Select()
		Else
			Tables("机构").Position = Tables("机构").Position - 1
			e.Form.Controls("textbox1").Select()
		End If
	End Sub
	
	
	''' <summary>
	''' Steps back one 机构 row without checking 编号.
	''' </summary>
	Public Sub Click_64b58004(ByVal e As Foxtable.ControlEventArgs)
		'请在此处添加Button或者ComboBox的Click事件代码
		With Tables("机构")
			.Position = .Position - 1
		End With
	End Sub
 
	
	
	''' <summary>
	''' Uses the same duplicate rule as the other 编号 checks. For example, if "A01" is stored only on
	''' the current row, the count is 1 and the value matches the row's own 编号, so it passes. If
	''' "A01" is stored on another row, the count is also 1 but the value differs from the current
	''' 编号, so it is cleared and focus stays in the box.
	''' </summary>
	Public Sub Validating_6503b85c(ByVal e As Foxtable.ControlEventArgs)
		'请在此处添加TextBox或者ComboBox的Validating事件代码
		Dim cmd As SQLCommand

		cmd = New SQLCommand
		cmd.CommandText = "SELECT count(编号) FROM {数据} WHERE 编号='" & Replace(e.Sender.Value & "", "'", "''") & "'"
		
		Dim count As String
		count = cmd.ExecuteScalar 
		
		If count > 1 Or (count = 1 AndAlso (Tables("数据").Current Is Nothing OrElse e.Sender.Value <> Tables("数据").Current("编号"))) Or e.Sender.Value Is Nothing Then
			MessageBox.Show ("编号不能重复或为空!","提示")
			e.Sender.Value = Nothing
			e.Cancel = True 
		End If

		
	End Sub
	
	
	''' <summary>
	''' Forwards the click to one of the buttons g1 to g4 according to 申请事项. The four values are
	''' distinct, so at most one fires, and any other value does nothing.
	''' </summary>
	Public Sub Click_65d35664(ByVal e As Foxtable.ControlEventArgs)
		'请在此处添加Button或者ComboBox的Click事件代码

        Dim DR As Row
        DR = Tables("机构").Current
        If DR.Item("申请事项") = "机构设立" Then
            e.Form.Controls("g1").PerformClick()
        End If
        If DR.Item("申请事项") = "机构更名" Then
            e.Form.Controls("g2").PerformClick()
        End If
        If DR.Item("申请事项") = "机构更址" Then
            e.Form.Controls("g3").PerformClick()
        End If
        If DR.Item("申请事项") = "机构终止" Then
            e.Form.Controls("g4").PerformClick()
        End If

	End Sub

End Module
