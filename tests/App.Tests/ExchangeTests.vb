Imports System.IO
Imports System.Security.Cryptography

''' <summary>Encrypted export and import of applications and libraries, 机构更新 files, backup and restore.</summary>
Public Class ExchangeTests
    ' The key strings exactly as the handlers write them.
    Private Const Literal = "foxggad"
    ''' <summary>
    ''' Per the export cases below, Placeholder is the key of the 核准制 and 导出上报数据 exports and Literal
    ''' the key of the rest; the library exports use one or the other according to the table.
    ''' </summary>
    Private Const Placeholder = "ENCRYPTION_KEY_PLACEHOLDER"

    ''' <summary>
    ''' Splits a tab/group/item path and clicks that ribbon button; a path with fewer than three
    ''' parts throws IndexOutOfRangeException, and parts past the third are ignored.
    ''' </summary>
    Private Shared Sub Go(item As String)
        Dim p = item.Split("/"c)
        Ribbon(p(0), p(1), p(2))
    End Sub

    ''' <summary>
    ''' Every exchange test ends by asserting that no file exists at this path once the import or
    ''' export is over.
    ''' </summary>
    Private Shared Function TempMdb() As String
        Return Path.Combine(Folder, "Template", "mdb.mdb")
    End Function

    ''' <summary>The database file inside an exchange file, decrypted with the key, and read.</summary>
    Private Shared Function Opened(file As String, key As String) As DataSet
        ' Writes the plain database next to the file with .mdb appended, so out.pyk gives
        ' out.pyk.mdb; Exported hands that path back for re-encryption.
        Foxtable.EncryptFunction.DecryptFile(file, file & ".mdb", key)
        Dim db As New DataSet
        ' ReadSchema builds the tables and columns from the schema inside the XML, so callers can
        ' index Tables by name and compare typed values.
        db.ReadXml(file & ".mdb", XmlReadMode.ReadSchema)
        Return db
    End Function

    ''' <summary>Adds an application in the grid of its export form, exports it with the form's button
    ''' (上报数据导出: 数据, .pyk; 导出上报数据: 机构, .pyh) and gives back the database file inside.</summary>
    Private Shared Function Exported(table As String, ParamArray values() As Object) As String
        ' Any table other than 数据 takes the 机构 branch of each choice below.
        Dim form = If(table = "数据", "上报数据导出", "导出上报数据")
        Go(If(table = "数据", "高管业务/数据交换/", "机构业务/数据交换/") & form)
        AddRow(GridOf(form), values)
        Dim file = Path.Combine(Folder, If(table = "数据", "out.pyk", "out.pyh"))
        Answer(FileName(file))
        Click(form, "导出数据")
        ' The DataSet is dropped; the call is made for the decrypted copy it leaves at file &
        ' ".mdb".
        Opened(file, If(table = "数据", Literal, Placeholder))
        Return file & ".mdb"
    End Function

    Private Shared Function Encrypted(db As String, key As String, ext As String) As String
        ' The name is fixed per extension, so a later call with the same ext replaces the file;
        ' the library test finds the import file by this name.
        Dim file = Path.Combine(Folder, "in." & ext)
        Foxtable.EncryptFunction.EncryptFile(db, file, key)
        Return file
    End Function

    Private Shared Function Snapshot() As String()
        ' Builds one string per table, in this fixed order, with rows joined by ; and column
        ' values by a comma; comparing two snapshots therefore checks the row order and every
        ' column of all four tables.
        Return {"数据", "机构", "高管库", "机构库"}.Select(Function(t) String.Join(";", Foxtable.DataTables(t).DataRows.Select(
            Function(r) String.Join(",", Foxtable.DataTables(t).DataCols.Select(Function(c) CStr(r(c.Name))))))).ToArray()
    End Function

    <Theory>
    <InlineData("高管业务/数据交换/上报数据导出", "上报数据导出", "导出数据", "pyk", Literal)>
    <InlineData("高管业务/核准制/准入申请", "核准制数据", "Button30", "pyh", Placeholder)>
    <InlineData("机构业务/申请/机构设立", "机构设立", "导出", "pyh", Literal)>
    <InlineData("机构业务/数据交换/导出上报数据", "导出上报数据", "导出数据", "pyh", Placeholder)>
    Public Sub ExportOneApplication(item As String, form As String, button As String, ext As String, key As String)
        Run(Sub()
                Start()
                Go(item)
                Dim grid = GridOf(form)
                ' Two rows are added so that Assert.Single below proves only the grid's current
                ' row goes into the file, not the whole table.
                AddRow(grid)
                AddRow(grid)
                Dim row = CType(grid.Current, DataRowView)
                Dim file = Path.Combine(Folder, "out." & ext)
                Answer(FileName(file))
                Click(form, button)
                Dim exported = Assert.Single(Opened(file, key).Tables(row.Row.Table.TableName).Rows.Cast(Of DataRow))
                Assert.Equal(row("编号"), exported("编号"))
                ' 导入校对 holds a 32-character value before export and must arrive in the file
                ' unchanged.
                Assert.Equal(32, CStr(row("导入校对")).Length)
                Assert.Equal(row("导入校对"), exported("导入校对"))
                Assert.Equal("编号为:" & CStr(row("编号")) & "的数据已导出到" & file, Messages.Last())
                Assert.False(IO.File.Exists(TempMdb()))
            End Sub)
    End Sub

    <Theory>
    <InlineData("高管业务/数据交换/上报数据导入", Nothing, "数据", "<IMPORT_KEY>", "pyk")>
    <InlineData("高管业务/核准制/材料初审", "初审", "数据", "<import-password>", "pyh")>
    <InlineData("机构业务/数据交换/上报数据导入", Nothing, "机构", "<IMPORT_KEY>", "pyh")>
    <InlineData("机构业务/行政许可/材料初审", "材料初审", "机构", Literal, "pyh")>
    Public Sub ImportAddsAnApplicationOfAnotherInstallation(item As String, form As String, table As String, key As String, ext As String)
        Run(Sub()
                Start("初审人")
                Dim db = Exported(table)
                ' The export is re-encrypted with the key the importing side is given; the row
                ' itself is unchanged.
                Dim file = Encrypted(db, key, ext)
                ' Start runs a second time before the import; the count of 1 below only holds if
                ' the exported row is not already in the table that the import fills.
                Start("初审人")
                Answer(FileName(file))
                Go(item)
                ' With no form, the ribbon item itself runs the import; otherwise the opened
                ' form's 导入数据 button does.
                If form IsNot Nothing Then Click(form, "导入数据")
                ' The imported 编号 is read from the current row of 导入验证 and must then exist in the
                ' target table.
                Dim code = Foxtable.Tables("导入验证").Current("编号")
                Assert.NotNull(Foxtable.DataTables(table).Find("编号 = '" & code & "'"))
                Assert.Equal(1, Foxtable.DataTables(table).DataRows.Count)
                Assert.Empty(Messages)
                Assert.False(IO.File.Exists(TempMdb()))
            End Sub)
    End Sub

    <Theory>
    <InlineData(False, True, "张三", "数据覆盖成功!")>
    <InlineData(False, False, "李四", "是否覆盖原数据?")>
    <InlineData(True, Nothing, "李四", "该数据本系统无法识别!")>
    Public Sub ImportOfAnExistingNumberChecksTheFileAndAsks(tamper As Boolean, overwrite As Boolean?, name As String, message As String)
        Run(Sub()
                Start()
                Dim db = Exported("数据", "拟任人姓名", "张三")
                ' The decrypted database is XML text (see Opened), so a plain replace swaps the
                ' name while everything else, 导入校对 included, keeps its exported value.
                If tamper Then IO.File.WriteAllText(db, IO.File.ReadAllText(db).Replace("张三", "王五"))
                Dim file = Encrypted(db, "<IMPORT_KEY>", "pyk")
                ' The local row changes after export, so the surviving name shows the outcome: Yes
                ' brings 张三 back, No keeps 李四 with the question as the last message, and the
                ' tampered file gets no answer and ends with 无法识别.
                TypeIn(GridOf("上报数据导出"), "拟任人姓名", "李四")
                Answer(FileName(file))
                If overwrite.HasValue Then Answer(If(overwrite.Value, Yes, No))
                Go("高管业务/数据交换/上报数据导入")
                Assert.Equal(name, Assert.Single(Foxtable.DataTables("数据").DataRows)("拟任人姓名"))
                Assert.EndsWith(message, Messages.Last())
                Assert.False(IO.File.Exists(TempMdb()))
            End Sub)
    End Sub

    <Fact>
    Public Sub ImportWithoutTemplateFolderIsRefused()
        Run(Sub()
                Start()
                ' Without the Template folder, the import refusal must be the only message raised.
                Directory.Delete(Path.Combine(Folder, "Template"), True)
                Go("机构业务/数据交换/上报数据导入")
                Assert.Equal({"系统文件被篡改或丢失,无法导入数据!"}, Messages)
            End Sub)
    End Sub

    <Fact>
    Public Sub FileMadeWithAnotherKeyIsNotImported()
        Run(Sub()
                Start()
                Exported("数据")
                ' Picks the export as made, still under Literal and not re-encrypted with the
                ' import key; decryption throws, and neither 导入验证 nor 数据 gains a row.
                Answer(FileName(Path.Combine(Folder, "out.pyk")))
                Assert.Throws(Of CryptographicException)(Sub() Go("高管业务/数据交换/上报数据导入"))
                Assert.Equal(0, Foxtable.DataTables("导入验证").DataRows.Count)
                Assert.Equal(1, Foxtable.DataTables("数据").DataRows.Count)
                Assert.False(IO.File.Exists(TempMdb()))
            End Sub)
    End Sub

    <Theory>
    <InlineData("高管业务/高管库/高管维护", "数据导出", "导入高管库初录", "高管库", "高管姓名", "ggk", Placeholder, "高管:乙已存在,任职单位为:联社乙")>
    <InlineData("机构业务/机构库/机构表", "导出", "导入", "机构库", "许可证号", "jgk", Literal, "机构库中许可证号:乙已存在,单位名称为:联社乙")>
    Public Sub LibraryExportsAndImportsBackSkippingDuplicates(item As String, export As String, import As String, table As String, col As String, ext As String, key As String, duplicate As String)
        Run(Sub()
                Start()
                Go(item)
                Dim form = item.Split("/"c).Last()
                Dim grid = GridOf(form)
                AddRow(grid, "申请单位", "联社", "单位", "甲", col, "甲")
                AddRow(grid, "申请单位", "联社", "单位", "乙", col, "乙")
                Dim file = Path.Combine(Folder, "lib." & ext)
                Answer(FileName(file))
                Click(form, export)
                Assert.Equal("机构更新数据已导出到:" & file, Messages.Last())
                Assert.Equal({"甲", "乙"}, Opened(file, key).Tables(table).Rows.Cast(Of DataRow).Select(Function(r) r(col)))
                ' Re-encrypts the decrypted export with Literal into in.<ext>, the file the import
                ' below is answered with.
                Encrypted(file & ".mdb", Literal, ext)
                ' Deleting 甲 locally makes the import add 甲 back after 乙 and report 乙, which is
                ' still present, as a duplicate.
                grid.RemoveAt(0)
                Answer(FileName(Path.Combine(Folder, "in." & ext)))
                Click(form, import)
                Assert.Equal({"乙", "甲"}, Foxtable.DataTables(table).DataRows.Select(Function(r) r(col)))
                Assert.Equal(duplicate, Messages.Last())
                ' The 初录 table named after the library must hold no rows after the import.
                Assert.Equal(0, Foxtable.DataTables(table & "初录").DataRows.Count)
                Assert.False(IO.File.Exists(TempMdb()))
            End Sub)
    End Sub

    <Fact>
    Public Sub BranchUpdatesGoToADatabaseFileAndComeBack()
        Run(Sub()
                Start()
                Go("机构业务/机构库/更新方式")
                Click("更新方式", "直接更新")
                Dim grid = GridOf("机构更新")
                AddRow(grid, "单位", "甲", "存款余额", 100.5)
                AddRow(grid, "单位", "乙")
                Dim file = Path.Combine(Folder, "update.mdb")
                Answer(FileName(file))
                Click("机构更新", "导出")
                Assert.Equal("数据导出到:" & file, Messages.Last())
                ' 丙 is added after export, so its absence after import shows the file's rows
                ' replace the table instead of merging; 乙 has no 存款余额, which adds nothing after
                ' the space.
                AddRow(grid, "单位", "丙")
                Answer(FileName(file))
                Click("机构更新", "导入")
                Assert.Equal({"甲 100.5", "乙 "}, Foxtable.DataTables("机构更新").DataRows.Select(Function(r) r("单位") & " " & r("存款余额")))
            End Sub)
    End Sub

    <Fact>
    Public Sub RestoreBringsBackTheBackup()
        Run(Sub()
                Start()
                AddRow(GridOf(), "拟任人姓名", "张三")
                Go("机构业务/申请/机构设立")
                AddRow(GridOf("机构设立"), "拟设立机构名称", "甲")
                Go("高管业务/高管库/高管维护")
                AddRow(GridOf("高管维护"), "高管姓名", "张三", "批复日期", #5/1/2020#)
                Go("机构业务/机构库/机构表")
                AddRow(GridOf("机构表"), "单位", "甲", "存款余额", 1.5)
                Dim before = Snapshot()
                Go("系统管理/数据/数据备份")
                ' The success message carries the backup path after its fixed text; backslashes
                ' become the platform separator so that the path matches what Directory.GetFiles
                ' returns.
                Dim backup = Messages.Last().Replace("备份数据保存成功!", "").Replace("\"c, Path.DirectorySeparatorChar)
                Assert.Equal({backup}, Directory.GetFiles(Path.Combine(Folder, "backup"), "*.mdb*"))
                AddRow(GridOf("高管维护"), "高管姓名", "李四")
                GridOf("机构表").RemoveAt(0)
                Dim changed = Snapshot(), damaged = Path.Combine(Folder, "damaged.mdbc")
                ' A copy missing its first byte must make the restore throw
                ' CryptographicException, with all four tables left as changed.
                File.WriteAllBytes(damaged, File.ReadAllBytes(backup).Skip(1).ToArray())
                Answer(Yes, FileName(damaged))
                Assert.Throws(Of CryptographicException)(Sub() Go("系统管理/数据/数据恢复"))
                Assert.Equal(changed, Snapshot())
                Answer(Yes, FileName(backup))
                Go("系统管理/数据/数据恢复")
                Assert.Equal("数据导入成功!", Messages.Last())
                ' A good backup returns every table to the earlier snapshot, undoing the added 李四
                ' and the removed 机构表 row.
                Assert.Equal(before, Snapshot())
                ' Restarting as 申请人 on the same folder must load the restored data, so the restore
                ' was saved and not only held in memory.
                Start("申请人", Folder)
                Assert.Equal(before, Snapshot())
            End Sub)
    End Sub
End Class
