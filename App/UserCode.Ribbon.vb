Option Compare Text
Imports Foxtable

Partial Public Module UserCode
    ''' <summary>
    ''' Selecting this tab opens the main window and makes 数据 the main table. The handler for the
    ''' other tab does the same for 机构 with its own window.
    ''' </summary>
    Public Sub SelectTab_6fd43938(ByVal e As Foxtable.RibbonTabEventArgs)
        Forms!主窗口.Open()
        MainTable = Tables!数据
    End Sub
    Public Sub Click_214f485f(ByVal e As Foxtable.RibbonButtonEventArgs)
        Syscmd.Project.Users()
    End Sub
    Public Sub Click_417d45a4(ByVal e As Foxtable.RibbonButtonEventArgs)
        ' Saves every loaded table in turn, so pending edits in any of them are written, not only
        ' those in the current table.
        Dim dt As DataTable
        For Each dt In DataTables
            dt.Save
        Next
    End Sub
    Public Sub Click_66710765(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("报告制初审").Open()
    End Sub
    Public Sub Click_08bae3ec(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("机构终止").Open()
    End Sub
    Public Sub Click_0b74710c(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("审批人更新").Open()
    End Sub 
    Public Sub SelectTab_ad91b88c(ByVal e As Foxtable.RibbonTabEventArgs)
        ' Same pattern as the first tab handler, but it opens the 机构 window and makes 机构 the main
        ' table.
        Forms!机构主窗口.Open()
        MainTable = Tables!机构
    End Sub
    Public Sub Click_10810da6(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("机构设立").Open()
    End Sub
    Public Sub Click_1620f5b3(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("机构更址").Open()
    End Sub
    Public Sub Click_27f6c26e(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("机构表").Open()
    End Sub
    Public Sub Click_2ffb14bb(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("受理").Open()
    End Sub
    Public Sub Click_039c037f(ByVal e As Foxtable.RibbonButtonEventArgs)
        ' Opens the same 受理 form as the handler above.
        Forms("受理").Open()
    End Sub
    Public Sub Click_34b4c2c5(ByVal e As Foxtable.RibbonButtonEventArgs)
        Dim drel As DialogResult
        ' The warning comes first. Answering No, or cancelling the file dialog, leaves every table
        ' untouched.
        drel = MessageBox.Show("数据恢复将破坏现有数据库,继续吗?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.question)
        If drel = DialogResult.Yes Then
            Dim ofd As New OpenFileDialog
            ofd.Filter = "备份文件|*.mdbc"
            If ofd.ShowDialog() = DialogResult.OK Then
                Dim mdbcPATH As String       '加码文件路径               
                Dim mdbPATH As String      '打开文件路径
                mdbcPATH = ofd.FileName
                ' Backup files are named by adding "c" to an .mdb path, so trimming trailing "c"
                ' characters gives the decrypted path. For example, backup.mdbc becomes
                ' backup.mdb.
                mdbPATH = mdbcPATH.TrimEnd("c"c)
                ' Decrypts into that path, beside the chosen file. The key must match the one the
                ' backup button encrypts with.
                EncryptFunction.DecryptFile(mdbcPATH, mdbPATH, "<BACKUP_KEY>")
                ' All four tables are emptied before merging, so the restored rows replace the
                ' current data instead of being added to it.
                DataTables!数据.DataRows.Clear(True)
                DataTables!机构.DataRows.Clear(True)
                DataTables!高管库.DataRows.Clear(True)
                DataTables!机构库.DataRows.Clear(True)
                '加载上报数据
                Dim mr As Merger
                ' Each of the four mergers copies one table of the same name from the decrypted
                ' file. They share the path and password and differ only in table names.
                mr = New Merger()
                mr.SourcePath = mdbPATH
                mr.PassWord = "<DB_PASSWORD>"
                mr.SourceTableName = "数据"
                mr.DataTableName = "数据"
                mr.Merge()
                '加载机构信息
                Dim mr1 As Merger
                mr1 = New Merger()
                mr1.SourcePath = mdbPATH
                mr1.PassWord = "<DB_PASSWORD>"
                mr1.SourceTableName = "机构"
                mr1.DataTableName = "机构"
                mr1.Merge()
                '加载高管库信息
                Dim mr2 As Merger
                mr2 = New Merger()
                mr2.SourcePath = mdbPATH
                mr2.PassWord = "<DB_PASSWORD>"
                mr2.SourceTableName = "高管库"
                mr2.DataTableName = "高管库"
                mr2.Merge()
                '加载机构库信息
                Dim mr3 As Merger
                mr3 = New Merger()
                mr3.SourcePath = mdbPATH
                mr3.PassWord = "<DB_PASSWORD>"
                mr3.SourceTableName = "机构库"
                mr3.DataTableName = "机构库"
                mr3.Merge()
                ' The decrypted copy is removed once all four merges finish, leaving only the
                ' encrypted file on disk.
                FileSys.DeleteFile(mdbPATH)
                Dim dtl As DataTable
                ' Saving afterwards writes the cleared and merged rows of every table.
                For Each dtl In DataTables
                    dtl.Save()
                Next
                MessageBox.Show("数据导入成功!")
            End If
        End If

    End Sub
    Public Sub Click_3d24d756(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("许可审批").Open()
    End Sub
    Public Sub Click_4519d2c1(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("更新方式").Open()
    End Sub
    Public Sub Click_4799c265(ByVal e As Foxtable.RibbonButtonEventArgs)
        ' With this flag set to "ggdr", DataRowAdding_机构 and DataRowAdding_数据 return at once.
        ' Merged rows then keep their imported values instead of getting defaults and a new
        ' number.
        Vars("daorushibie") = "ggdr"
        ' The verification table is emptied so that its current row after the merge comes from the
        ' chosen file.
        DataTables("导入验证").DataRows.Clear(True)
        ' Work stops before any file is touched if the Template folder is absent.
        If Not FileSys.DirectoryExists(ProjectPath & "Template") Then
            MessageBox.Show("系统文件被篡改或丢失,无法导入数据!", "警告")
            Return
        End If
        ' A leftover decrypted file from an earlier run is deleted so that decryption writes a
        ' fresh one.
        If FileSys.FileExists(ProjectPath & "Template\mdb.mdb") Then
            FileSys.DeleteFile(ProjectPath & "Template\mdb.mdb")
        End If
        Dim ofd As OpenFileDialog = New OpenFileDialog
        ofd.Filter = "导入数据|*.pyh"
        If ofd.ShowDialog() = DialogResult.OK Then
            ' The selected .pyh file is decrypted into a fixed working path, Template\mdb.mdb.
            ' Every later step reads that path, and each exit path deletes it.
            EncryptFunction.DecryptFile(ofd.FileName, ProjectPath & "Template\mdb.mdb", "<IMPORT_KEY>")
            '加载验证信息
            Dim nmr As Merger
            nmr = New Merger
            nmr.SourcePath = ProjectPath & "Template\mdb.mdb"
            nmr.SourceTableName = "机构"
            nmr.DataTableName = "导入验证"
            ' The source table 机构 is merged into 导入验证 only, so the checks below run before 机构
            ' itself changes.
            nmr.Merge()
            Dim st_code As Foxtable.Row
            Dim st_ifcc As String
            ' Only the current row of 导入验证 is checked and looked up, not every merged row.
            st_code = Tables("导入验证").Current
            ' The check value is the MD5 of the joined MD5s of 编号, 申请事项 and 申请单位. The file is
            ' accepted only if its own 导入校对 column holds exactly that string.
            st_ifcc = EncryptFunction.MD5Encrypt(EncryptFunction.MD5Encrypt(st_code("编号")) & EncryptFunction.MD5Encrypt(st_code("申请事项")) & EncryptFunction.MD5Encrypt(st_code("申请单位")))
            If st_code("导入校对") <> st_ifcc Then
                MessageBox.Show("该数据本系统无法识别!", "警告", MessageBoxButtons.OK)
                If FileSys.FileExists(ProjectPath & "Template\mdb.mdb") Then
                    FileSys.DeleteFile(ProjectPath & "Template\mdb.mdb")
                End If
                Return
            End If
            ' Single quotes are doubled so that a number containing an apostrophe stays a valid
            ' quoted literal in both the Find and the DeleteFor filters.
            Dim codeStr As String = Replace(st_code("编号") & "", "'", "''")
            Dim dr As DataRow
            dr = DataTables("机构").Find("编号 ='" & codeStr & "'")
            If dr IsNot Nothing Then
                ' A row already marked "y" in 更新 is never replaced. The import ends and the
                ' working file is removed.
                If dr("更新") = "y" Then
                    MessageBox.Show("编号为:" & st_code("编号") & "的数据存在,且已用于更新关联数据库,不能导入!", "提示")
                    If FileSys.FileExists(ProjectPath & "Template\mdb.mdb") Then
                        FileSys.DeleteFile(ProjectPath & "Template\mdb.mdb")
                    End If
                    Return
                End If
                Dim result As DialogResult
                result = MessageBox.Show("编号为:" & st_code("编号") & "的数据已存在,是否覆盖原数据?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.question)
                If result = Windows.Forms.DialogResult.yes Then
                    '删除已存在的数据
                    DataTables("机构").DeleteFor("[编号]='" & codeStr & "'")
                    '导入新数据
                    Dim bmr As Merger
                    ' To overwrite, every row with this number has just been deleted, and now the
                    ' whole source table is merged into 机构.
                    bmr = New Merger
                    bmr.SourcePath = ProjectPath & "Template\mdb.mdb"
                    bmr.SourceTableName = "机构"
                    bmr.DataTableName = "机构"
                    bmr.Merge()
                    If FileSys.FileExists(ProjectPath & "Template\mdb.mdb") Then
                        FileSys.DeleteFile(ProjectPath & "Template\mdb.mdb")
                    End If
                    MessageBox.Show("数据覆盖成功!", "提示")
                Else
                    ' Declining the overwrite only removes the working file, so 机构 stays as it
                    ' was.
                    If FileSys.FileExists(ProjectPath & "Template\mdb.mdb") Then
                        FileSys.DeleteFile(ProjectPath & "Template\mdb.mdb")
                    End If
                End If
            Else
                '导入新数据
                Dim bmr As Merger
                ' When no row shares the number, the source table is merged straight in and no
                ' message is shown.
                bmr = New Merger
                bmr.SourcePath = ProjectPath & "Template\mdb.mdb"
                bmr.SourceTableName = "机构"
                bmr.DataTableName = "机构"
                bmr.Merge()
                If FileSys.FileExists(ProjectPath & "Template\mdb.mdb") Then
                    FileSys.DeleteFile(ProjectPath & "Template\mdb.mdb")
                End If
            End If
        End If

    End Sub
    Public Sub Click_4a3cde66(ByVal e As Foxtable.RibbonButtonEventArgs)
        ' Everything is saved before exporting, so the backup includes current edits.
        DataTables.Save
        Dim d As Date = date.today
        Dim dstr As String = Format(d, "yyyyMMdd")

        Dim dt As date = date.now
        ' The date and time strings are computed once, giving a fixed name of the form
        ' yyyyMMdd-HHmmss.mdb for this run.
        Dim tstr As String = Format(dt, "HHmmss")

        Dim master_mdb As String
        Dim mdb As String

        Dim backup = New String() {"数据", "机构","机构库","高管库"}
        Dim temp As String
        For Each temp In backup
            Dim em As Exporter = New Exporter
            em.SourceTableName = temp
            ' Every export in the loop targets the same backup\ file path, because the name was
            ' fixed before the loop.
            em.FilePath = ProjectPath & "backup\" & dstr & "-" & tstr & ".mdb"
            em.PassWord = "<DB_PASSWORD>"
            em.Export()
            master_mdb = em.FilePath
            ' mdb is the encrypted path: the export path plus "c", the form the restore button
            ' trims back.
            mdb = master_mdb & "c"
        Next
        ' Encryption runs once, after the loop, on the last export path. The plain .mdb is then
        ' deleted, and the message shows the encrypted path.
        EncryptFunction.EncryptFile(master_mdb, mdb, "<BACKUP_KEY>")
        FileSys.DeleteFile(master_mdb)
        MessageBox.Show("备份数据保存成功!" & mdb)
    End Sub
    Public Sub Click_60df34e1(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("材料初审").Open()
    End Sub
    Public Sub Click_bbbccb4a(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("核准制数据").Open()
    End Sub
    Public Sub Click_c6f6f323(ByVal e As Foxtable.RibbonButtonEventArgs)
        Dim Pr As Process = New Process()
        ' Starts the shell on the 法规 folder under Attachments, which opens it with the system's
        ' default handler.
        Pr.File = ProjectPath & "Attachments\法规"
        Pr.Start()
    End Sub
    Public Sub Click_ad6c5feb(ByVal e As Foxtable.RibbonButtonEventArgs)
        Dim result As DialogResult
        ' Two confirmations are needed. No on the first returns at once, and only Yes on the
        ' second clears the tables.
        result = MessageBox.Show("系统初始化将清除现有数据,请谨慎操作,建议备份数据后再执行此操作,是否继续?", "系统初始化", MessageBoxButtons.YesNo, MessageBoxIcon.question)
        If result = Windows.Forms.DialogResult.No Then
            Return
        End If
        result = MessageBox.Show("系统初始化将清除现有数据,请谨慎操作,请再次确认?", "再次确认", MessageBoxButtons.YesNo, MessageBoxIcon.question)
        If result = Windows.Forms.DialogResult.Yes Then
            ' The same four tables that the backup and restore handle are emptied here.
            DataTables("机构").DataRows.Clear(True)
            DataTables("数据").DataRows.Clear(True)
            DataTables("机构库").DataRows.Clear(True)
            DataTables("高管库").DataRows.Clear(True)
            MessageBox.Show("系统初始化完成!", "系统初始化")
        End If

    End Sub
    Public Sub Click_71815333(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("机构更名").Open()
    End Sub
    Public Sub Click_74cee6f5(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("设置").Open()
    End Sub
    Public Sub Click_7079a6de(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("报告制数据").Open()
    End Sub
    Public Sub Click_94364f0b(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("业务台帐").Open()
    End Sub
    Public Sub Click_94a1c95c(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("高管维护").Open()
    End Sub
    Public Sub Click_a138ef8d(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("台帐").Open()
    End Sub
    Public Sub Click_b3904fa9(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("初审").Open()
    End Sub
    Public Sub Click_cd4b5bc8(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("xt").Open()
    End Sub
    Public Sub Click_6c65b9d8(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("报告制备案").Open()
    End Sub
    Public Sub Click_ed79369f(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("机构统计").Open()
    End Sub
    Public Sub Click_d9770d15(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("上报数据导出").Open()
    End Sub
    Public Sub Click_62848c12(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("导出上报数据").Open()
    End Sub
    Public Sub Click_f5be329a(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("任职条件").Open()
    End Sub
    Public Sub Click_6b9078e8(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("高管统计").Open()
    End Sub
    Public Sub Click_dbe478f6(ByVal e As Foxtable.RibbonButtonEventArgs)
        Dim Pr As Process = New Process()
        ' Opens 说明.doc from the project folder with its associated program.
        Pr.File = ProjectPath & "说明.doc"
        Pr.Start()
    End Sub

    ''' <summary>
    ''' Follows the same steps as the .pyh import but accepts .pyk files and targets 数据, with the
    ''' same flag, working file and cleanup on every exit path.
    ''' </summary>
    Public Sub Click_c1ecbd32(ByVal e As Foxtable.RibbonButtonEventArgs)
        Vars("daorushibie") = "ggdr"
        DataTables("导入验证").DataRows.Clear(True)
        If Not FileSys.DirectoryExists(ProjectPath & "Template") Then
            MessageBox.Show("系统文件被篡改或丢失,无法导入数据!", "警告")
            Return
        End If
        If FileSys.FileExists(ProjectPath & "Template\mdb.mdb") Then
            FileSys.DeleteFile(ProjectPath & "Template\mdb.mdb")
        End If
        Dim ofd As OpenFileDialog = New OpenFileDialog
        ' Only .pyk files are offered, which keeps this import apart from the 机构 import that takes
        ' .pyh.
        ofd.Filter = "导入数据|*.pyk"
        If ofd.ShowDialog() = DialogResult.OK Then
            EncryptFunction.DecryptFile(ofd.FileName, ProjectPath & "Template\mdb.mdb", "<IMPORT_KEY>")
            '加载验证信息
            Dim nmr As Merger
            nmr = New Merger
            nmr.SourcePath = ProjectPath & "Template\mdb.mdb"
            nmr.SourceTableName = "数据"
            nmr.DataTableName = "导入验证"
            nmr.Merge()
            Dim st_code As Foxtable.Row
            Dim st_ifcc As String
            st_code = Tables("导入验证").Current
            ' Uses the same nested MD5 scheme as the 机构 import, but over 编号, 拟任级别 and 拟任人姓名. A
            ' mismatch rejects the file and deletes the working copy.
            st_ifcc = EncryptFunction.MD5Encrypt(EncryptFunction.MD5Encrypt(st_code("编号")) & EncryptFunction.MD5Encrypt(st_code("拟任级别")) & EncryptFunction.MD5Encrypt(st_code("拟任人姓名")))
            If st_code("导入校对") <> st_ifcc Then
                MessageBox.Show("该数据本系统无法识别!", "警告", MessageBoxButtons.OK)
                If FileSys.FileExists(ProjectPath & "Template\mdb.mdb") Then
                    FileSys.DeleteFile(ProjectPath & "Template\mdb.mdb")
                End If
                Return
            End If
            ' Quotes are doubled here for the Find and DeleteFor filters on 数据, as in the 机构
            ' import.
            Dim codeStr As String = Replace(st_code("编号") & "", "'", "''")
            Dim dr As DataRow
            dr = DataTables("数据").Find("编号 ='" & codeStr & "'")
            If dr IsNot Nothing Then
                ' A matching 数据 row already used to update linked data (更新 = "y") blocks the
                ' import entirely.
                If dr("更新") = "y" Then
                    MessageBox.Show("编号为:" & st_code("编号") & "的数据存在,且已用于更新关联数据库,不能导入!", "提示")
                    If FileSys.FileExists(ProjectPath & "Template\mdb.mdb") Then
                        FileSys.DeleteFile(ProjectPath & "Template\mdb.mdb")
                    End If
                    Return
                End If
                Dim result As DialogResult
                result = MessageBox.Show("编号为:" & st_code("编号") & "的数据已存在,是否覆盖原数据?", "提示", MessageBoxButtons.YesNo, MessageBoxIcon.question)
                If result = Windows.Forms.DialogResult.yes Then
                    '删除已存在的数据
                    DataTables("数据").DeleteFor("[编号]='" & codeStr & "'")
                    '导入新数据
                    Dim bmr As Merger
                    ' Rows with this number were deleted just above, and now the whole 数据 source
                    ' table is merged in, followed by a success message.
                    bmr = New Merger
                    bmr.SourcePath = ProjectPath & "Template\mdb.mdb"
                    bmr.SourceTableName = "数据"
                    bmr.DataTableName = "数据"
                    bmr.Merge()
                    If FileSys.FileExists(ProjectPath & "Template\mdb.mdb") Then
                        FileSys.DeleteFile(ProjectPath & "Template\mdb.mdb")
                    End If
                    MessageBox.Show("数据覆盖成功!", "提示")
                Else
                    If FileSys.FileExists(ProjectPath & "Template\mdb.mdb") Then
                        FileSys.DeleteFile(ProjectPath & "Template\mdb.mdb")
                    End If
                End If
            Else
                '导入新数据
                Dim bmr As Merger
                ' When the number is new, the table is merged directly and the working file is
                ' deleted, with no confirmation shown.
                bmr = New Merger
                bmr.SourcePath = ProjectPath & "Template\mdb.mdb"
                bmr.SourceTableName = "数据"
                bmr.DataTableName = "数据"
                bmr.Merge()
                If FileSys.FileExists(ProjectPath & "Template\mdb.mdb") Then
                    FileSys.DeleteFile(ProjectPath & "Template\mdb.mdb")
                End If
            End If
        End If
    End Sub
    Public Sub Click_fa9d54d5(ByVal e As Foxtable.RibbonButtonEventArgs)
        Forms("许可受理").Open()
    End Sub
End Module
