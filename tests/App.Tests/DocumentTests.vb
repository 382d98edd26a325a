Imports System.IO
Imports System.Text
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel

''' <summary>Documents from the Excel templates (CRC check, XLS.Book, sheet protection, opening).</summary>
Public Class DocumentTests
    Implements IDisposable

    ' A desktop opener that only notes what it is handed, first on the PATH.
    Private Shared ReadOnly Bin As String = Path.Combine(Path.GetTempPath(), "opener-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The file the fake opener appends each argument to, one line per call.
    ''' </summary>
    Private Shared ReadOnly Opened As String = Path.Combine(Bin, "opened")
    ''' <summary>
    ''' Read per instance so that Dispose puts back exactly the PATH seen before this test.
    ''' </summary>
    Private ReadOnly OldPath As String = Environment.GetEnvironmentVariable("PATH")
    ''' <summary>
    ''' The applicant unit name that the expected texts below are built from.
    ''' </summary>
    Private Const Unit = "示例农村信用合作联社"

    Public Sub New()
        Directory.CreateDirectory(Bin)
        ' The script only appends its first argument to Opened. It is named xdg-open so the
        ' program's open call reaches it and no desktop application starts.
        File.WriteAllText(Path.Combine(Bin, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" >> """ & Opened & """" & vbLf)
        ' It must be executable before PATH lookup can use it. Waiting ensures this before any
        ' click.
        Process.Start("chmod", "+x """ & Path.Combine(Bin, "xdg-open") & """").WaitForExit()
        ' The folder goes first on the PATH, so this script is found before any real opener.
        Environment.SetEnvironmentVariable("PATH", Bin & ":" & OldPath)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deleting the folder also removes Opened, so the next test's constructor starts with an
        ' empty record.
        Environment.SetEnvironmentVariable("PATH", OldPath)
        Directory.Delete(Bin, True)
    End Sub

    ''' <summary>Signs in and clicks the ribbon item: "user/tab/group/item".</summary>
    Private Shared Sub Go(item As String)
        ' For example, "申请人/高管业务/核准制/准入申请" signs in as 申请人 and clicks 高管业务 › 核准制 › 准入申请. Fewer
        ' than four parts makes the indexing throw.
        Dim p = item.Split("/"c)
        Start(p(0))
        Ribbon(p(1), p(2), p(3))
    End Sub

    Private Shared Sub AssertHanded(file As String)
        ' ReadAllLines compares whole lines, so a path that is only a prefix of a handed one does
        ' not count.
        Assert.True(WaitFor(Function() IO.File.Exists(Opened) AndAlso IO.File.ReadAllLines(Opened).Contains(file)), "not opened: " & file)
    End Sub

    ''' <summary>The result file once the opener got it; its sheets are the ones named, protected or not.</summary>
    Private Shared Function Doc(name As String, sheets As String, Optional locked As Boolean = True) As HSSFWorkbook
        Dim file = Path.Combine(Folder, "Results", name & ".xls")
        ' Waiting for the hand-off first means the program has finished writing the file before it
        ' is read.
        AssertHanded(file)
        Dim wb As HSSFWorkbook
        Using s = IO.File.OpenRead(file)
            ' The workbook is read while the Using block holds the stream, so the file is closed
            ' again before the assertions.
            wb = New HSSFWorkbook(s)
        End Using
        Dim all = Enumerable.Range(0, wb.NumberOfSheets).Select(Function(i) wb.GetSheetAt(i)).ToList()
        ' The exact ordered list of sheet names must match, so an extra or leftover sheet fails.
        Assert.Equal(sheets, String.Join(",", all.Select(Function(x) x.SheetName)))
        ' Every sheet's protection must equal locked, True by default.
        Assert.All(all, Sub(x) Assert.Equal(locked, x.Protect))
        Return wb
    End Function

    Private Shared Function Cell(s As ISheet, row As Integer, Optional col As Integer = 1) As String
        ' Nothing comes back when the row or cell is absent. Column 1 by default is the second
        ' column, zero-based.
        Return s.GetRow(row)?.GetCell(col)?.ToString()
    End Function

    ''' <summary>Column 1 from the row down to the row holding the end text (row stops there), joined; no row over 58 GBK bytes.</summary>
    Private Shared Function Lines(s As ISheet, ByRef row As Integer, [end] As String) As String
        Dim text = ""
        While Cell(s, row) <> [end]
            ' A byte count of at least 1 means no empty row may appear before the end text. A
            ' sheet without the end text runs into a missing row, and the count call fails on
            ' Nothing.
            Assert.InRange(Encoding.Default.GetByteCount(Cell(s, row)), 1, 58)
            text &= Cell(s, row)
            row += 1
        End While
        Return text
    End Function

    ''' <summary>The rows listed from the given one down to the first empty one, each its columns first to last joined by "|".</summary>
    Private Shared Function Listed(s As ISheet, row As Integer, first As Integer, last As Integer) As String()
        Dim rows As New List(Of String)
        ' A missing or empty first column ends the list, because Nothing compares equal to "" in
        ' VB.
        While Cell(s, row, first) <> ""
            ' For example, Listed(s, 4, 1, 2) turns a row into "城关社|城关社甲".
            rows.Add(String.Join("|", Enumerable.Range(first, last - first + 1).Select(Function(c) Cell(s, row, c))))
            row += 1
        End While
        Return rows.ToArray()
    End Function

    <Fact>
    Public Sub ApplicationPackFillsMarksAndThreeSheets()
        Run(Sub()
                Go("申请人/高管业务/核准制/准入申请")
                ' A 简历 value has four |-separated parts (start, end, place, post) and a 成员 value
                ' has five (name, sex, nation, relation, job). The Nothing entries check empty
                ' slots.
                AddRow(GridOf("核准制数据"), "拟任人姓名", "张三", "拟任职单位", "城关社", "拟任职务", "主任", "理事会届", "三", "理事会次", "五", "社代会届", "二", "社代会次", "四",
                       "申请日期", #3/1/2024#, "简历1", "2001|2005|城关社|会计", "成员2", "李花|女|汉族|妻子|教师", "简历6", Nothing, "成员4", Nothing)
                Click("核准制数据", "生成申请材料")
                Dim wb = Doc("高管申请材料", "3,4,5")
                Dim s = wb.GetSheet("3"), r = 5
                ' Filled slots read start至end在place任post. Unfilled or Nothing 简历 slots read "至在任",
                ' and 成员 slots give their name and job cells or empty cells.
                Assert.Equal({"2001至2005在城关社任会计", "至在任", "", "李花", "教师", "至在任", ""}, {Cell(s, 0, 3), Cell(s, 1, 3), Cell(s, 6, 3), Cell(s, 11, 3), Cell(s, 15, 3), Cell(s, 5, 3), Cell(s, 25, 3)})
                ' The 理事 counts are left as four-space blanks for hand-filling. 届 and 次 come from
                ' 理事会届 and 理事会次.
                Assert.Equal("    根据工作需要,经" & Unit & "党委办公会议提名," & Unit & "三届五次会议研究决定,聘任张三同志任城关社主任.会议应到理事    人,实到理事    人.",
                             Lines(s, r, "同意理事会本项决议的理事人数:    人"))
                ' The row right after the end text holds the signature label.
                Assert.Equal("签字:", Cell(s, r + 1))
                r = 3
                ' Sheet 5's text starts at row 3 and uses the 社代会 session numbers.
                Assert.StartsWith("    本人经" & Unit & "二届四次社员代表大会议审议", Lines(wb.GetSheet("5"), r, "    二,本人无数额较大且到期未偿还债务."))
            End Sub)
    End Sub

    <Fact>
    Public Sub AcceptanceNotice()
        Run(Sub()
                Go("许可人/高管业务/核准制/许可受理")
                AddRow(GridOf("受理"), "拟任人姓名", "张三", "申请文号", "信联发[2024]7号", "受理日期", #5/6/2024#)
                Click("受理", "受理通知书")
                Dim s = Doc("受理材料", "通知书").GetSheet("通知书"), r = 5
                Dim t = Lines(s, r, "    特此通知")
                Assert.StartsWith("    你社《关于对张三同志进行任职资格审查的请示》(信联发[2024]7号)收悉.根据", t)
                Assert.EndsWith("我局从即日起受理你社上述申请.", t)
                ' The date line is two rows below 特此通知, indented by 24 spaces and written in 年月日
                ' form.
                Assert.Equal(Space(24) & "2024年5月6日", Cell(s, r + 2))
            End Sub)
    End Sub

    <Fact>
    Public Sub CorrectionNoticeListsTheItemsGivenThroughLateBoundExcel()
        Run(Sub()
                Go("许可人/高管业务/核准制/许可受理")
                ' 补正2 is left out, so the listed items keep their slot numbers.
                AddRow(GridOf("受理"), "拟任人姓名", "张三", "申请文号", "7号", "补正通知书号", "3", "补正日期", #5/6/2024#, "补正1", "身份证复印件", "补正3", "学历证明")
                Click("受理", "补正通知书")
                Dim s = Doc("机构补正", "通知书").GetSheet("通知书"), r = 4
                ' The number is written as 【year】第n号 from 补正通知书号.
                Assert.Equal({"示例银行业监督管理分局", "【2024】第3号", Unit & ":"}, {Cell(s, 0), Cell(s, 2), Cell(s, 3)})
                Assert.Equal("    你社《关于对张三同志进行任职资格审查的请示(7号)收悉.", Lines(s, r, "    根据《中华人民共和国行政许可法》,《中华人民共和国银行"))
                ' Items are numbered by their field slot (一 and 三), not by list position. 特此公告
                ' sits four rows after the first item.
                Assert.Equal({"    一,身份证复印件.", "    三,学历证明.", "    特此公告"}, {Cell(s, r + 4), Cell(s, r + 5), Cell(s, r + 8)})
                ' The date is eleven rows below the paragraph's end row.
                Assert.Equal(Space(24) & "2024年5月6日", Cell(s, r + 11))
            End Sub)
    End Sub

    <Theory>
    <InlineData("初审人/高管业务/核准制/材料初审", "初审", "生成")>
    <InlineData("许可人/高管业务/核准制/许可受理", "受理", "导出")>
    Public Sub FirstReviewWritesTheAgeAtApplication(item As String, form As String, button As String)
        Run(Sub()
                Go(item)
                AddRow(GridOf(form), "出生年月", "1980.05", "申请日期", #3/1/2024#)
                Click(form, button)
                ' Row 5, column 4 holds the age in whole years from 出生年月 to 申请日期, here 44. Both
                ' buttons produce the same file.
                Assert.Equal("44", Cell(Doc("高管初审材料", "10").GetSheet("10"), 5, 4))
            End Sub)
    End Sub

    <Theory>
    <InlineData("核准", "批复Y", "    你联社", "有关规定,经审核,核准张三" & Unit & "城关社主任的任职资格.")>
    <InlineData("不予核准", "批复N", "    你社", "对张三拟任" & Unit & "城关社主任的任职资格审核申请不予行政许可")>
    Public Sub ApprovalKeepsTheSheetOfTheDecision(result As String, sheet As String, head As String, fragment As String)
        Run(Sub()
                Go("许可人/高管业务/核准制/许可审批")
                AddRow(GridOf("受理"), "拟任人姓名", "张三", "申请文号", "信发7号", "拟任职单位", "城关社", "拟任职务", "主任", "批复日期", #6/1/2024#, "批复结果", result)
                Click("受理", "生成批复")
                ' Only the sheet of the decision stays: 批复Y for 核准 and 批复N for 不予核准.
                Dim s = Doc("批复材料", sheet).GetSheet(sheet), r = 4
                Dim t = Lines(s, r, "    此复")
                Assert.StartsWith(head & "《关于对张三同志进行任职资格审查的请示》(信发7号)收悉.", t)
                Assert.Contains(fragment, t)
                Assert.Equal(Space(24) & "2024年6月1日", Cell(s, r + 2))
            End Sub)
    End Sub

    <Theory>
    <InlineData("考试申请表", "高管考试申请表", "申请表")>
    <InlineData("成绩单导出", "高管考试成绩表", "成绩表")>
    Public Sub ExamFormsListTheCandidatesOfTheExamDate(button As String, file As String, sheet As String)
        Run(Sub()
                Go("许可人/高管业务/核准制/许可受理")
                AddRow(GridOf("受理"), "拟任人姓名", "赵六", "上报性质", "报告")
                AddRow(GridOf("受理"), "拟任人姓名", "钱七")
                ' Without an exam date on the current row, generating throws, yet the table keeps
                ' its two rows.
                Assert.ThrowsAny(Of Exception)(Sub() Click("受理", button))
                Assert.Equal(2, Foxtable.DataTables("数据").DataRows.Count())
                AddRow(GridOf("受理"), "拟任人姓名", "张三", "性别", "男", "考试日期", #4/2/2024#, "使用单位简称", "甲分局")
                AddRow(GridOf("受理"), "拟任人姓名", "李四", "性别", "男", "考试日期", #5/2/2024#, "使用单位简称", "甲分局")
                ' 王五, added last, is current. Its exam date is shared with the first new row and
                ' not with the second.
                AddRow(GridOf("受理"), "拟任人姓名", "王五", "性别", "女", "考试日期", #4/2/2024#, "使用单位简称", "甲分局")
                Click("受理", button)
                Dim s = Doc(file, sheet, False).GetSheet(sheet)
                Assert.Equal({"示例银行业监督管理分局", "申请单位(公章):甲分局"}, {Cell(s, 1), Cell(s, 3)})
                ' Only candidates with the current row's exam date are listed, in table order,
                ' from row 6.
                Assert.Equal({"张三|男", "王五|女"}, Listed(s, 6, 1, 2))
                ' All five rows remain in insertion order after generating.
                Assert.Equal({"赵六", "钱七", "张三", "李四", "王五"}, Foxtable.DataTables("数据").DataRows.Select(Function(r) r("拟任人姓名")))
            End Sub)
    End Sub

    <Fact>
    Public Sub FilingReportAndCommitment()
        Run(Sub()
                Go("申请人/高管业务/报告制/备案申报")
                AddRow(GridOf("报告制数据"), "拟任人姓名", "王五", "拟任职单位", "城关社", "拟任职务", "主任", "性别", "男", "出生年月", "1975.03", "民族", "汉族", "学历", "大学本科",
                       "专业技术职称", "经济师", "原职任职时间", #1/2/2019#, "原任职单位", "东关社", "原任职务", "副主任", "申请日期", #3/1/2024#)
                Click("报告制数据", "高管申报")
                Dim wb = Doc("高管报告材料", "报告,承诺书")
                Dim s = wb.GetSheet("报告"), r = 5
                ' 出生年月 is printed as typed, and 原职任职时间 is written in 年月日 form.
                Assert.Contains("将王五同志变动到" & Unit & "城关社任主任职务.    王五,男,1975.03出生,汉族.大学本科学历,经济师.经示例银行业监督管理分局批准,该同志于2019年1月2日由" & Unit & "任命为东关社副主任职务.",
                                Lines(s, r, "    特此报告"))
                ' Here the date sits four rows below 特此报告 and is indented 26 spaces.
                Assert.Equal(Space(26) & "2024年3月1日", Cell(s, r + 4))
                r = 3
                Assert.StartsWith("    作为" & Unit & "城关社主任人选", Lines(wb.GetSheet("承诺书"), r, "    二,本人无数额较大且到期未偿还债务."))
            End Sub)
    End Sub

    <Theory>
    <InlineData("初审人/高管业务/报告制/材料初审", "报告制初审", "材料审批", "报告制高管初审材料", "拟任人姓名")>
    <InlineData("许可人/高管业务/报告制/许可登记", "报告制备案", "Button640", "高管批复材料", "拟任人姓名")>
    <InlineData("初审人/机构业务/行政许可/材料初审", "材料初审", "初审材料", "机构初审", "拟设立机构名称")>
    Public Sub DocumentsOfTheCurrentRecord(item As String, form As String, button As String, file As String, col As String)
        Run(Sub()
                Go(item)
                ' The second row is added last and is current, so the document must show it and
                ' not the first.
                AddRow(GridOf(form), col, "城关社")
                AddRow(GridOf(form), col, "东关社")
                Click(form, button)
                Dim s = Doc(file, "Sheet1").GetSheet("Sheet1")
                ' Only column 1 of the first five rows is searched for the name.
                Dim values = Enumerable.Range(0, 5).Select(Function(r) Cell(s, r)).ToList()
                Assert.Contains("东关社", values)
                Assert.DoesNotContain("城关社", values)
            End Sub)
    End Sub

    <Theory>
    <InlineData("机构设立", "设立申请函生成", "申请", "开业的请示", "研究决定,拟设立" & Unit & "城关社.")>
    <InlineData("机构更名", "更名申请", "申请", "变更名称的请示", "拟将" & Unit & "城关社变更为" & Unit & "城北社.")>
    <InlineData("机构更址", "更址申请", "申请", "变更住所的请示", "城关社住所由甲路1号变更为乙路2号.")>
    <InlineData("机构终止", "终止申请", "申请,决议", "机构终止的请示", "其相关业务并入" & Unit & "东关社.")>
    Public Sub ApplicationLetterOfEachMatter(form As String, button As String, sheets As String, title As String, fragment As String)
        Run(Sub()
                Go("申请人/机构业务/申请/" & form)
                ' One row holds every field, so each matter's letter shows which fields it reads.
                AddRow(GridOf(form), "拟设立机构名称", "城关社", "变更后名称", "城北社", "变更前住所", "甲路1号", "变更后住所", "乙路2号", "并入机构", "东关社", "申请日期", #3/1/2024#)
                Click(form, button)
                ' The file name is the form name plus 申请. 机构终止 also keeps a 决议 sheet.
                Dim s = Doc(form & "申请", sheets).GetSheet("申请"), r = 3
                Assert.Equal({"关于" & Unit & "城关社" & title, "示例银行业监督管理分局:"}, {Cell(s, 1), Cell(s, 2)})
                Assert.Contains(fragment, Lines(s, r, "    以上事项,提呈示例分局行政许可."))
            End Sub)
    End Sub

    <Fact>
    Public Sub BranchAcceptanceListsTheMaterialsOfTheMatter()
        Run(Sub()
                Go("许可人/机构业务/行政许可/许可受理")
                AddRow(GridOf("许可受理"), "申请事项", "机构更址", "拟设立机构名称", "城关社", "申请文件编号", "信联发3号", "受理日期", #3/5/2024#)
                Click("许可受理", "受理通知书")
                Dim wb = Doc("机构受理", "存根,通知书")
                ' The 存根 sheet lists the materials required for the row's 申请事项.
                Assert.StartsWith("1,申请文件;2,拟变更营业场所", Cell(wb.GetSheet("存根"), 10, 2))
                Dim s = wb.GetSheet("通知书"), r = 5
                Assert.StartsWith("    你社《关于" & Unit & "城关社机构更址的请示》(信联发3号)收悉.    根据", Lines(s, r, "    特此通知"))
                Assert.Equal(Space(24) & "2024年3月5日", Cell(s, r + 2))
            End Sub)
    End Sub

    <Fact>
    Public Sub BranchCorrectionNotice()
        Run(Sub()
                Go("许可人/机构业务/行政许可/许可受理")
                ' No 申请事项 is set, and the letter then names 机构设立.
                AddRow(GridOf("许可受理"), "拟设立机构名称", "城关社", "申请文件编号", "信联发3号", "补正通知书号", "9", "补正日期", #3/5/2024#, "补正1", "营业执照", "补正2", "章程")
                Click("许可受理", "补正")
                Dim s = Doc("机构补正", "通知书").GetSheet("通知书"), r = 4
                Assert.Equal("【2024】第9号", Cell(s, 2))
                Assert.Equal("    你社《关于" & Unit & "城关社机构设立的请示》(信联发3号)收悉.", Lines(s, r, "    根据《中华人民共和国行政许可法》,《中华人民共和国银行"))
                Assert.Equal({"    一,营业执照.", "    二,章程.", "    特此通知"}, {Cell(s, r + 4), Cell(s, r + 5), Cell(s, r + 8)})
                Assert.Equal(Space(24) & "2024年3月5日", Cell(s, r + 11))
            End Sub)
    End Sub

    <Fact>
    Public Sub BranchRefusalNoticeGivesTheReason()
        Run(Sub()
                Go("许可人/机构业务/行政许可/许可受理")
                AddRow(GridOf("许可受理"), "拟设立机构名称", "城关社", "不予受理日期", #3/5/2024#, "不予受理号", "2", "不予受理原因", "材料不全")
                Click("许可受理", "Button16")
                Dim s = Doc("机构不予受理", "通知书").GetSheet("通知书"), r = 4
                Assert.Equal("【2024】第2号", Cell(s, 2))
                Assert.Contains("由于你社所报行政许可事项材料不全,根据", Lines(s, r, "    特此通知"))
                ' In the refusal notice the date is three rows below 特此通知.
                Assert.Equal(Space(24) & "2024年3月5日", Cell(s, r + 3))
            End Sub)
    End Sub

    <Theory>
    <InlineData("机构设立", "设立目录", "开业的批复")>
    <InlineData("机构更名", "更名目录", "变更名称的批复")>
    <InlineData("机构更址", "更址目录", "变更住所的批复")>
    <InlineData("机构终止", "终止目录", "机构终止的批复")>
    Public Sub ApprovalKeepsTheListOfTheMatter(matter As String, list As String, title As String)
        Run(Sub()
                Go("许可人/机构业务/行政许可/许可审批")
                AddRow(GridOf("许可审批"), "申请事项", matter, "拟设立机构名称", "城关社", "批复日期", #7/1/2024#)
                Click("许可审批", "生成批复")
                ' Of the 目录 sheets, only the one for the row's matter remains, next to 公告 and 文件,
                ' all protected.
                Dim s = Doc("机构批复", "公告,文件," & list).GetSheet("文件")
                Assert.Equal({"示例银行业监督管理分局", "关于" & Unit & "城关社" & title, Unit & ":"}, {Cell(s, 1), Cell(s, 2), Cell(s, 3)})
            End Sub)
    End Sub

    <Theory>
    <InlineData("机构设立", "设立批复", "开业的批复")>
    <InlineData("机构更名", "显示拟任人拟任高管报告", "变更名称的批复")>
    <InlineData("机构更址", "更址批复", "变更住所的批复")>
    <InlineData("机构终止", "终止批复生成", "机构终止的批复")>
    Public Sub PlainApprovalKeepsEverySheetUnprotected(form As String, button As String, title As String)
        Run(Sub()
                Go("申请人/机构业务/申请/" & form)
                AddRow(GridOf(form), "拟设立机构名称", "城关社", "批复日期", #7/1/2024#)
                Click(form, button)
                ' Generated from the entry forms, the approval keeps all six sheets, none
                ' protected.
                Dim s = Doc("机构批复", "公告,文件,设立目录,更名目录,更址目录,终止目录", False).GetSheet("文件")
                Assert.Equal("关于" & Unit & "城关社" & title, Cell(s, 2))
            End Sub)
    End Sub

    <Theory>
    <InlineData("高管业务", "高管库", "高管维护", "高管统计", "高管", "高管库", "高管姓名")>
    <InlineData("机构业务", "机构库", "机构表", "机构统计", "机构", "机构库", "许可证号")>
    Public Sub UnitStatisticsNeedAUnitAndListItsRows(tab As String, group As String, entry As String, form As String, sheet As String, table As String, col As String)
        Run(Sub()
                Start("申请人")
                Ribbon(tab, group, entry)
                For Each u In {"城关社", "东关社", "西关社"}
                    ' One unit is placed under another 申请单位, so it must be left out of the
                    ' statistics.
                    AddRow(GridOf(entry), "申请单位", If(u = "东关社", "乙联社", Unit), "单位", u, col, u & "甲")
                Next
                ' Data are stored before generating. The final check shows LoadFilter back to
                ' empty afterwards.
                Ribbon("系统管理", "数据", "保存数据")
                Ribbon(tab, group, form)
                Click(form, "生成")
                ' Without a unit exactly one message appears and no file is written.
                Assert.Equal({"请选择单位!"}, Messages)
                Assert.False(File.Exists(Path.Combine(Folder, "Results", "机构高管统计.xls")))
                Foxtable.Forms(form).Controls("ComboBox1").Value = Unit
                Click(form, "生成")
                Dim s = Doc("机构高管统计", sheet).GetSheet(sheet)
                Assert.Equal("单位:" & Unit, Cell(s, 2))
                ' Only units under the chosen 申请单位 are listed, from row 4.
                Assert.Equal({"城关社|城关社甲", "西关社|西关社甲"}, Listed(s, 4, 1, 2))
                Assert.Equal("", Foxtable.DataTables(table).LoadFilter)
            End Sub)
    End Sub

    <Theory>
    <InlineData("核准制", "2024", "核准制台帐", "甲|城关社")>
    <InlineData("报告制", "2023", "报告制台帐", "丁|东关社")>
    Public Sub LedgerNeedsYearAndTypeAndListsTheApplicationsOfBoth(kind As String, year As String, sheet As String, expected As String)
        Run(Sub()
                Go("申请人/高管业务/核准制/准入申请")
                AddRow(GridOf("核准制数据"), "拟任人姓名", "甲", "拟任职单位", "城关社", "批复日期", #5/6/2024#)
                ' Rows of other years and kinds, so that the ledger must filter by both.
                AddRow(GridOf("核准制数据"), "拟任人姓名", "乙", "拟任职单位", "城关社", "批复日期", #5/6/2023#)
                Ribbon("高管业务", "报告制", "备案申报")
                AddRow(GridOf("报告制数据"), "拟任人姓名", "丙", "拟任职单位", "东关社", "批复日期", #6/1/2024#)
                AddRow(GridOf("报告制数据"), "拟任人姓名", "丁", "拟任职单位", "东关社", "业务年度", "2023")
                Ribbon("高管业务", "查询统计", "台帐")
                Click("台帐", "生成台帐")
                Foxtable.Forms("台帐").Controls("ComboBox1").Value = year
                Click("台帐", "生成台帐")
                ' One click per missing choice: year first, then kind, and nothing more.
                Assert.Equal({"请输入统计年度!", "请选择上报性质!"}, Messages)
                Foxtable.Forms("台帐").Controls("ComboBox2").Value = kind
                Click("台帐", "生成台帐")
                ' One row per case, columns 2–3 from row 1. Rows of the other kind or year are
                ' left out.
                Assert.Equal({expected}, Listed(Doc("高管业务台帐", sheet, False).GetSheet(sheet), 1, 2, 3))
                Assert.Equal("", Foxtable.DataTables("数据").LoadFilter)
            End Sub)
    End Sub

    <Theory>
    <InlineData("设立台帐", "设立", "城关社,东关社")>
    <InlineData("更名台帐", "更名", "南关社")>
    <InlineData("Button2", "更址", "西关社")>
    <InlineData("终止台帐", "终止", "")>
    Public Sub BranchLedgerKeepsTheSheetOfItsButtonAndListsItsMatter(button As String, sheet As String, expected As String)
        Run(Sub()
                Start("申请人")
                ' Each matter's rows are entered through its own entry form. There is no 终止 row.
                For Each entry In {"机构设立|城关社", "机构设立|东关社", "机构更名|南关社", "机构更址|西关社"}
                    Dim p = entry.Split("|"c)
                    Ribbon("机构业务", "申请", p(0))
                    AddRow(GridOf(p(0)), "拟设立机构名称", p(1))
                Next
                Ribbon("机构业务", "查询统计", "业务台帐")
                Click("业务台帐", button)
                ' Each button keeps only its own matter's sheet. With no rows the list is empty
                ' and joins to "".
                Assert.Equal(expected, String.Join(",", Listed(Doc("机构业务台帐", sheet, False).GetSheet(sheet), 1, 3, 3)))
            End Sub)
    End Sub

    <Theory>
    <InlineData("申请人/高管业务/核准制/准入申请", "核准制数据", "生成申请材料", "高管/高管申请", "高管申请材料")>
    <InlineData("许可人/高管业务/核准制/许可受理", "受理", "受理通知书", "高管/受理", "受理材料")>
    <InlineData("许可人/高管业务/核准制/许可受理", "受理", "补正通知书", "高管/补正", "机构补正")>
    <InlineData("初审人/高管业务/核准制/材料初审", "初审", "生成", "高管/高管初审", "高管初审材料")>
    <InlineData("许可人/高管业务/核准制/许可审批", "受理", "生成批复", "高管/批复", "批复材料")>
    <InlineData("申请人/高管业务/报告制/备案申报", "报告制数据", "高管申报", "高管/报告制高管申报", "高管报告材料")>
    <InlineData("初审人/高管业务/报告制/材料初审", "报告制初审", "材料审批", "高管/报告制初审", "报告制高管初审材料")>
    <InlineData("许可人/高管业务/报告制/许可登记", "报告制备案", "Button640", "高管/报告制高管批复", "高管批复材料")>
    <InlineData("申请人/高管业务/高管库/高管统计", "高管统计", "生成", "高管/机构高管", "机构高管统计")>
    <InlineData("申请人/机构业务/机构库/机构统计", "机构统计", "生成", "高管/机构高管", "机构高管统计")>
    <InlineData("申请人/高管业务/查询统计/台帐", "台帐", "生成台帐", "高管/业务台帐", "高管业务台帐")>
    <InlineData("申请人/机构业务/申请/机构设立", "机构设立", "设立申请函生成", "机构/设立申请", "机构设立申请")>
    <InlineData("申请人/机构业务/申请/机构更名", "机构更名", "更名申请", "机构/更名申请", "机构更名申请")>
    <InlineData("申请人/机构业务/申请/机构更址", "机构更址", "更址申请", "机构/更址申请", "机构更址申请")>
    <InlineData("申请人/机构业务/申请/机构终止", "机构终止", "终止申请", "机构/终止申请", "机构终止申请")>
    <InlineData("许可人/机构业务/行政许可/许可受理", "许可受理", "受理通知书", "机构/受理", "机构受理")>
    <InlineData("许可人/机构业务/行政许可/许可受理", "许可受理", "补正", "机构/补正", "机构补正")>
    <InlineData("许可人/机构业务/行政许可/许可受理", "许可受理", "Button16", "机构/不予受理", "机构不予受理")>
    <InlineData("初审人/机构业务/行政许可/材料初审", "材料初审", "初审材料", "机构/初审", "机构初审")>
    <InlineData("许可人/机构业务/行政许可/许可审批", "许可审批", "g1", "机构/批复", "机构批复")>
    <InlineData("许可人/机构业务/行政许可/许可审批", "许可审批", "g2", "机构/批复", "机构批复")>
    <InlineData("许可人/机构业务/行政许可/许可审批", "许可审批", "g3", "机构/批复", "机构批复")>
    <InlineData("许可人/机构业务/行政许可/许可审批", "许可审批", "g4", "机构/批复", "机构批复")>
    Public Sub MissingOrChangedTemplateWritesNothing(item As String, form As String, button As String, template As String, file As String)
        Run(Sub()
                Go(item)
                ' Templates live in Template under the group folder named in the template
                ' parameter.
                Dim t = Path.Combine(Folder, "Template", template & ".xls")
                Dim bytes = IO.File.ReadAllBytes(t)
                ' With the template deleted, the first click must refuse.
                IO.File.Delete(t)
                Click(form, button)
                ' The file comes back with one extra zero byte, so its content no longer matches
                ' the stored check value.
                IO.File.WriteAllBytes(t, bytes.Concat({CByte(0)}).ToArray())
                Click(form, button)
                ' Exactly these two messages, one per click.
                Assert.Equal({"模板文件不存在!", "模板文件被篡改,生成报表失败!"}, Messages)
                ' Neither click left a result file.
                Assert.False(IO.File.Exists(Path.Combine(Folder, "Results", file & ".xls")))
            End Sub)
    End Sub

    <Fact>
    Public Sub CrcButtonsStoreWhatTheTemplatesGive()
        Run(Sub()
                Go("许可人/系统管理/系统/xt")
                ' Lists "table.column=value" for each column of the current row of 高管文件 and 机构文件.
                Dim values = Function() {"高管文件", "机构文件"}.SelectMany(Function(n) Foxtable.DataTables(n).DataCols.Select(Function(c) n & "." & c.Name & "=" & Foxtable.Tables(n).Current(c.Name))).ToList()
                Dim shipped = values()
                ' Appending a space changes only the 受理 template.
                IO.File.AppendAllText(Path.Combine(Folder, "Template", "高管", "受理.xls"), " ")
                Click("xt", "计算模板文件Crc")
                Click("xt", "更新文件列表中的CRC值")
                Dim now = values()
                ' There are 19 entries across both tables.
                Assert.Equal(19, now.Count)
                ' Only the 受理 entry changed after recomputing and storing.
                Assert.Equal({"高管文件.受理="}, shipped.Except(now).Select(Function(v) v.Substring(0, v.IndexOf("=") + 1)))
                ' Every stored value ends in digits.
                Assert.All(now, Sub(v) Assert.Matches("=\d+$", v))
                Ribbon("高管业务", "核准制", "许可受理")
                AddRow(GridOf("受理"), "拟任人姓名", "张三")
                Click("受理", "受理通知书")
                Doc("受理材料", "通知书")
                ' The changed template now passes the check, with no message.
                Assert.Empty(Messages)
            End Sub)
    End Sub

    <Fact>
    Public Sub HelpButtonsOpenTheRulesFolderAndTheManual()
        Run(Sub()
                Start("申请人")
                Ribbon("系统管理", "帮助", "法规")
                Ribbon("系统管理", "帮助", "使用说明")
                ' Both help items hand their target to the opener: the 法规 folder and the manual.
                AssertHanded(Path.Combine(Folder, "Attachments", "法规"))
                AssertHanded(Path.Combine(Folder, "说明.doc"))
                Assert.True(Directory.Exists(Path.Combine(Folder, "Attachments", "法规")) AndAlso File.Exists(Path.Combine(Folder, "说明.doc")))
            End Sub)
    End Sub

End Class
