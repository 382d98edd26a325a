Imports System.IO

''' <summary>The 高管 (数据) forms, and the ribbon's tabs and form buttons.</summary>
Public Class ManagerFormTests
    ''' <summary>
    ''' Fifteen 无 answers: the 任职状态意见表 value that passes the state check, while one 有 in the last
    ''' place fails it.
    ''' </summary>
    Private Const None15 = "无无无无无无无无无无无无无无无"
    ''' <summary>
    ''' Eighteen 任职资格审核表 answers, used where the qualification check must pass.
    ''' </summary>
    Private Const Qualified18 = "是是是是是是是是否否否否否否否否否否"

    Private Shared Function Box(form As String, name As String) As Control
        Return CType(Foxtable.Forms(form).Controls(name), Control)
    End Function

    Private Shared Function Cur(col As String) As Object
        ' Reads the current row of the 数据 table, the row the 高管 forms edit; tests check saved
        ' values here rather than in the form boxes.
        Return Foxtable.GlobalProperties.Tables("数据").Current(col)
    End Function

    Private Shared Function Shown(form As String) As Boolean
        ' A form that is open but hidden counts as not shown, so the close checks also pass when a
        ' form hides itself instead of closing.
        Dim f = Application.OpenForms(form)
        Return f IsNot Nothing AndAlso f.Visible
    End Function

    ''' <summary>Closes the project form with its window's close box.</summary>
    Private Shared Sub CloseForm(form As String)
        ' Closing the real window runs the form's closing code, which several tests depend on
        ' (filters restored, rows dropped, position reset); a form that is not open makes this
        ' throw NullReferenceException.
        Application.OpenForms(form).Close()
    End Sub

    Private Shared Sub SelectTab(name As String)
        ' Setting SelectedTab on the window's first tab control raises the same tab change that a
        ' click would.
        Dim tabs = Window.Controls.OfType(Of TabControl).First()
        tabs.SelectedTab = tabs.TabPages(name)
    End Sub

    ''' <summary>Adds rows on the main grid, one per value of the column.</summary>
    Private Shared Sub Rows(col As String, ParamArray values() As String)
        For Each v In values
            AddRow(GridOf(), col, v)
        Next
    End Sub

    <Fact>
    Public Sub TabSwitchOpensMainFormAndSetsMainTable()
        Run(Sub()
                Start()
                ' Selecting 机构业务 must both open 机构主窗口 and point the main grid and the current
                ' table at 机构.
                SelectTab("机构业务")
                Assert.True(Shown("机构主窗口"))
                Assert.Equal("机构", CType(GridOf().DataSource, DataTable).TableName)
                Assert.Equal("机构", Foxtable.GlobalProperties.CurrentTable.Name)
                ' 主窗口 is closed first, so selecting 高管业务 has to reopen it rather than find it
                ' still open.
                CloseForm("主窗口")
                SelectTab("高管业务")
                Assert.True(Shown("主窗口"))
                Assert.Equal("数据", Foxtable.GlobalProperties.MainTable.Name)
            End Sub)
    End Sub

    ''' <summary>Every ribbon button that opens a form, as tab/group/item=form; each role clicks those it may use. xt and 业务台帐 close by their own buttons.</summary>
    <Fact>
    Public Sub RibbonButtonsOpenTheirForms()
        ' Entries are split on spaces, then on / and =, so no name may contain a space, slash or
        ' equals sign; each entry gives the tab, group, item and the form it must show.
        Dim items = ("高管业务/核准制/准入申请=核准制数据 高管业务/核准制/材料初审=初审 高管业务/核准制/许可受理=受理 高管业务/核准制/许可审批=受理 " &
            "高管业务/报告制/备案申报=报告制数据 高管业务/报告制/材料初审=报告制初审 高管业务/报告制/许可登记=报告制备案 高管业务/高管库/高管维护=高管维护 " &
            "高管业务/高管库/高管统计=高管统计 高管业务/高管库/审批人更新=审批人更新 高管业务/查询统计/台帐=台帐 高管业务/查询统计/任职条件=任职条件 " &
            "高管业务/数据交换/上报数据导出=上报数据导出 机构业务/申请/机构设立=机构设立 机构业务/申请/机构更名=机构更名 机构业务/申请/机构更址=机构更址 " &
            "机构业务/申请/机构终止=机构终止 机构业务/行政许可/材料初审=材料初审 机构业务/行政许可/许可受理=许可受理 机构业务/行政许可/许可审批=许可审批 " &
            "机构业务/机构库/机构表=机构表 机构业务/机构库/更新方式=更新方式 机构业务/机构库/机构统计=机构统计 机构业务/查询统计/业务台帐=业务台帐 " &
            "机构业务/数据交换/导出上报数据=导出上报数据 系统管理/系统/系统设置=设置 系统管理/系统/xt=xt").Split(" "c)
        ' Collects each item that any role could open; the count check after the loop fails if an
        ' item is disabled for all three roles.
        Dim opened As New HashSet(Of String)
        Run(Sub()
                For Each user In {"申请人", "初审人", "许可人"}
                    Start(user)
                    For Each item In items
                        Dim p = item.Split("/"c, "="c)
                        ' An item a role cannot use is skipped for that role only.
                        If Not Foxtable.GlobalProperties.RibbonTabs(p(0)).Groups(p(1)).Items(p(2)).Enabled Then Continue For
                        Ribbon(p(0), p(1), p(2))
                        Assert.True(Shown(p(3)), item)
                        ' xt and 业务台帐 are closed by their own buttons, the rest by their window,
                        ' and each must end up not shown.
                        Select Case p(3)
                            Case "xt" : Click("xt", "关闭")
                            Case "业务台帐" : Click("业务台帐", "返回")
                            Case Else : CloseForm(p(3))
                        End Select
                        Assert.False(Shown(p(3)), item)
                        opened.Add(item)
                    Next
                Next
            End Sub)
        Assert.Equal(items.Length, opened.Count)
    End Sub

    <Theory>
    <InlineData("审批人更新", "TextBox5", "查询单位", "申请单位")>
    <InlineData("核准制数据", "TextBox18", "查询", "拟任人姓名")>
    Public Sub FindGoesToTheNextMatchEachClick(form As String, field As String, button As String, col As String)
        Run(Sub()
                Start()
                ' Rows 北, 东甲, 西, 东乙, so the matches for 东 are at positions 1 and 3.
                Rows(col, "北", "东甲", "西", "东乙")
                ' 审批人更新 is an item of 高管库, while 核准制数据 opens from 核准制/准入申请.
                Ribbon("高管业务", If(form = "审批人更新", "高管库", "核准制"), If(form = "审批人更新", form, "准入申请"))
                GridOf(form).Position = 0
                ' With the query box empty, the click only asks for a condition.
                Click(form, button)
                Assert.Equal("请输入查询条件!", Messages.Last)
                Box(form, field).Text = "东"
                ' Each click moves to the next match after the current row: first 东甲, then 东乙; a
                ' third click finds none, reports 无此记录 and leaves the position at 3.
                Click(form, button)
                Assert.Equal("东甲", Cur(col))
                Click(form, button)
                Assert.Equal("东乙", Cur(col))
                Click(form, button)
                Assert.Equal("无此记录!", Messages.Last)
                Assert.Equal(3, GridOf(form).Position)
            End Sub)
    End Sub

    ''' <summary>The entry forms show only their filing type from the last row and give new rows that type; closing shows all again, and the 报告制 ones drop rows without 编号.</summary>
    <Theory>
    <InlineData("申请人", "核准制", "准入申请", "核准制数据", "核准制", 4)>
    <InlineData("初审人", "核准制", "材料初审", "初审", "核准制", 4)>
    <InlineData("许可人", "核准制", "许可受理", "受理", "核准制", 4)>
    <InlineData("申请人", "报告制", "备案申报", "报告制数据", "报告", 3)>
    <InlineData("许可人", "报告制", "许可登记", "报告制备案", "报告", 3)>
    Public Sub EntryFormsFilterTheirTypeWhileOpen(user As String, group As String, item As String, form As String, kind As String, left As Integer)
        Run(Sub()
                Start(user)
                ' Rows of kinds 核准制, 报告, 报告, 核准制; the form must show only the two of its own kind,
                ' whatever the kind of the current row.
                Rows("上报性质", "核准制", "报告", "报告", "核准制")
                ' The last row becomes current and loses its 编号; the 报告制 forms drop it on close,
                ' leaving 3 rows, while the 核准制 forms leave all 4.
                GridOf().Position = 3
                TypeIn(GridOf(), "编号", Nothing)
                ' 高管审批 and daorushibie are set to values the form must replace, so the asserts
                ' after opening show that the form wrote its kind and sjlr.
                Foxtable.GlobalProperties.Tables("报表").Current("高管审批") = If(kind = "报告", "核准制", "报告")
                Foxtable.Vars("daorushibie") = "ggdr"
                Ribbon("高管业务", group, item)
                Assert.Equal(2, GridOf(form).Count)
                ' Position 1 is the second row of the filtered view, the last row of that kind.
                Assert.Equal(1, GridOf(form).Position)
                Assert.All(Enumerable.Range(0, 2), Sub(i) Assert.Equal(kind, CType(GridOf(form).Item(i), DataRowView)("上报性质")))
                Assert.Equal(kind, Foxtable.GlobalProperties.Tables("报表").Current("高管审批"))
                Assert.Equal("sjlr", Foxtable.GlobalProperties.Vars("daorushibie"))
                CloseForm(form)
                Assert.Equal(left, GridOf().Count)
            End Sub)
    End Sub

    <Fact>
    Public Sub NumberHeldTwiceOrEmptyIsRefusedAndFocusStays()
        Run(Sub()
                Start()
                ' Numbers g1, g1, g3, g2; the form opens on the last row, so TextBox1 shows g2.
                Rows("编号", "g1", "g1", "g3", "g2")
                Ribbon("高管业务", "核准制", "准入申请")
                Dim f = Application.OpenForms("核准制数据")
                Dim tb = Box("核准制数据", "TextBox1")
                Assert.Equal("g2", tb.Text)
                ' g1 and g3 belong to other rows and an empty number is never allowed; leaving the
                ' box must show the message, keep the focus in TextBox1 and clear it.
                For Each typed In {"g1", "g3", ""}
                    tb.Focus()
                    tb.Text = typed
                    Box("核准制数据", "TextBox18").Focus()
                    Assert.Equal("编号不能重复或为空!", Messages.Last)
                    Assert.Same(tb, f.ActiveControl)
                    Assert.Equal("", tb.Text)
                Next
                ' The row's own number g2 and a new g4 are both accepted: no message beyond the
                ' three earlier ones, the focus moves on, and 编号 takes the typed value.
                For Each typed In {"g2", "g4"}
                    tb.Focus()
                    tb.Text = typed
                    Box("核准制数据", "TextBox18").Focus()
                    Assert.Equal(3, Messages.Count)
                    Assert.Equal("TextBox18", f.ActiveControl.Name)
                    Assert.Equal(typed, Cur("编号"))
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub PreviousAndNextRefuseARecordWithoutNumber()
        Run(Sub()
                Start()
                Rows("拟任人姓名", "甲", "乙", "丙")
                Ribbon("高管业务", "核准制", "准入申请")
                ' The form opens on 丙, the last row; two clicks on 按钮3 step back to 甲, and 下一条
                ' then moves to 乙.
                Click("核准制数据", "按钮3")
                Click("核准制数据", "按钮3")
                Assert.Equal("甲", Cur("拟任人姓名"))
                Click("核准制数据", "下一条")
                Assert.Equal("乙", Cur("拟任人姓名"))
                ' With 编号 cleared on 乙, both moves are refused with the same message and the
                ' record stays; these two are the only messages, so the earlier moves raised none.
                TypeIn(GridOf(), "编号", Nothing)
                Click("核准制数据", "下一条")
                Click("核准制数据", "按钮3")
                Assert.Equal({"编号不能为空!", "编号不能为空!"}, Messages)
                Assert.Equal("乙", Cur("拟任人姓名"))
            End Sub)
    End Sub

    <Fact>
    Public Sub DeleteAsksAndKeepsTheRowOnNo()
        Run(Sub()
                Start()
                Rows("拟任人姓名", "甲", "乙")
                Ribbon("高管业务", "核准制", "准入申请")
                ' The form opens on the last row, 乙, whose 编号 is noted so the saved file can be
                ' checked later.
                Dim gone = CStr(Cur("编号"))
                ' No must leave both rows; the prompt's text is checked after the Yes.
                Answer(No)
                Click("核准制数据", "删除")
                Assert.Equal(2, GridOf().Count)
                Answer(Yes)
                Click("核准制数据", "删除")
                Assert.Equal("删除记录后将无法恢复,确定删除吗?", Messages.Last)
                Assert.Equal(1, GridOf().Count)
                ' The deletion is already written to Data/数据.xml: the file no longer has 乙's
                ' number but still has 甲.
                Dim saved = File.ReadAllText(Path.Combine(Folder, "Data", "数据.xml"))
                Assert.DoesNotContain(gone, saved)
                Assert.Contains("甲", saved)
            End Sub)
    End Sub

    <Fact>
    Public Sub DropDownListsComeFromSettingsOnEnter()
        ' Each entry is a form, a combo box and the expected items joined by |; entries are split
        ' on spaces, so none may contain one.
        Dim lists = {"核准制数据 ComboBox2 信用社", "核准制数据 ComboBox5 中共党员|民主党派|群众", "核准制数据 ComboBox6 汉族|回族|满族",
                     "核准制数据 ComboBox7 研究生|大学本科|大学专科|中专", "核准制数据 ComboBox9 理事长|主任|副主任|监事长",
                     "报告制数据 ComboBox5 中共党员|民主党派|群众", "报告制数据 ComboBox6 汉族|回族|满族",
                     "报告制数据 ComboBox7 研究生|大学本科|大学专科|中专", "报告制数据 ComboBox9 理事长|主任|副主任|监事长"}
        Run(Sub()
                Start()
                Ribbon("高管业务", "核准制", "准入申请")
                Ribbon("高管业务", "报告制", "备案申报")
                Box("报告制数据", "TextBox1").Text = "b1"
                For Each l In lists
                    Dim p = l.Split(" "c)
                    Dim combo = CType(Box(p(0), p(1)), ComboBox)
                    ' Focus only moves to a control on the active form, so each combo's form is
                    ' activated before the box is entered and its list read.
                    combo.FindForm().Activate()
                    combo.Focus()
                    Assert.Equal(p(2), String.Join("|", combo.Items.Cast(Of String)))
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub ResumeAndFamilyArePackedWithBarsAndLoadBack()
        Run(Sub()
                Start()
                Ribbon("高管业务", "核准制", "准入申请")
                ' 增加记录 gives a new empty row, so the resume dialog opens blank.
                Click("核准制数据", "增加记录")
                Click("核准制数据", "拟任人简历")
                Assert.Equal("", Box("拟任人简历", "TextBox1").Text)
                ' The 24 boxes are saved four to a field, field k holding boxes 4k−3 to 4k joined
                ' by |.
                For Each i In {1, 2, 3, 4, 24}
                    Box("拟任人简历", "TextBox" & i).Text = "j" & i
                Next
                Click("拟任人简历", "确定")
                Assert.False(Shown("拟任人简历"))
                ' 简历1 gets boxes 1 to 4; 简历3 gets boxes 9 to 12, all empty, so three bars; 简历6
                ' gets boxes 21 to 24, with only the last one set.
                Assert.Equal("j1|j2|j3|j4", Cur("简历1"))
                Assert.Equal("|||", Cur("简历3"))
                Assert.Equal("|||j24", Cur("简历6"))
                Click("核准制数据", "拟任人简历")
                Assert.Equal("j3", Box("拟任人简历", "TextBox3").Text)
                Assert.Equal("j24", Box("拟任人简历", "TextBox24").Text)
                Click("拟任人简历", "退出")

                ' Family members take five boxes a field: TextBox4 is the fourth slot of 成员1, and
                ' TextBox20 is the fifth slot of 成员4 (boxes 16 to 20).
                Click("核准制数据", "家庭成员")
                Box("家庭成员", "TextBox1").Text = "张父"
                Box("家庭成员", "textBox4").Text = "群众"
                Box("家庭成员", "TextBox20").Text = "农民"
                Click("家庭成员", "确定")
                Assert.Equal("张父|||群众|", Cur("成员1"))
                Assert.Equal("||||农民", Cur("成员4"))
                Click("核准制数据", "家庭成员")
                Assert.Equal("群众", Box("家庭成员", "TextBox4").Text)
                Assert.Equal("农民", Box("家庭成员", "TextBox20").Text)
                Click("家庭成员", "关闭")
                Assert.False(Shown("家庭成员"))
                ' Clearing 简历6 and 成员4 to null must empty only their boxes on reopen, while resume
                ' box 3 and member box 4 keep their values.
                TypeIn(GridOf(), "简历6", Nothing, "成员4", Nothing)
                Click("核准制数据", "拟任人简历")
                Click("核准制数据", "家庭成员")
                Assert.Equal({"j3", "", "群众", ""}, {Box("拟任人简历", "TextBox3").Text, Box("拟任人简历", "TextBox24").Text, Box("家庭成员", "TextBox4").Text, Box("家庭成员", "TextBox20").Text})
            End Sub)
    End Sub

    <Fact>
    Public Sub FirstRowOfAnEmptyTableHasTheGridCursor()
        Run(Sub()
                Start()
                Ribbon("高管业务", "核准制", "准入申请")
                Click("核准制数据", "增加记录")
                ' Both the form's Table1 grid and the main window's first grid must have row 0
                ' current; a grid without a current cell gives Nothing and fails.
                For Each grid In {Find(Of DataGridView)(Application.OpenForms("核准制数据"), "Table1"), Window.Controls.OfType(Of DataGridView).First()}
                    Assert.Equal(0, grid.CurrentCell?.RowIndex)
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub AwardsAndIncumbentAreKeptOnTheRecord()
        Run(Sub()
                Start()
                ' The row starts with 嘉奖 in 奖罚情况2, which the dialog shows in TextBox2.
                Rows("奖罚情况2", "嘉奖")
                Ribbon("高管业务", "核准制", "准入申请")
                Click("核准制数据", "奖罚情况")
                Assert.Equal("嘉奖", Box("奖罚情况", "TextBox2").Text)
                Box("奖罚情况", "TextBox1").Text = "记功"
                ' Clearing TextBox2 must save 奖罚情况2 as null, not as an empty string.
                Box("奖罚情况", "TextBox2").Text = ""
                Click("奖罚情况", "确定")
                Assert.False(Shown("奖罚情况"))
                Assert.Equal("记功", Cur("奖罚情况1"))
                Assert.Null(Cur("奖罚情况2"))
                Click("核准制数据", "现任高管")
                ' TextBox1 is saved to 现任姓名 and TextBox3 to 现任拟任职务; reopening shows the saved
                ' name.
                Box("拟任职机构现任高管情况", "TextBox1").Text = "李四"
                Box("拟任职机构现任高管情况", "TextBox3").Text = "主任"
                Click("拟任职机构现任高管情况", "设置现任高管")
                Assert.False(Shown("拟任职机构现任高管情况"))
                Assert.Equal("李四", Cur("现任姓名"))
                Assert.Equal("主任", Cur("现任拟任职务"))
                Click("核准制数据", "现任高管")
                Assert.Equal("李四", Box("拟任职机构现任高管情况", "TextBox1").Text)
                Click("拟任职机构现任高管情况", "关闭")
                Assert.False(Shown("拟任职机构现任高管情况"))
            End Sub)
    End Sub

    ''' <summary>A checklist is saved as one answer per box, only when every box is answered, and loads back for its own record only; the next record takes the same picks.</summary>
    <Theory>
    <InlineData("申请人", "准入申请", "核准制数据", "录入任职状态调查表", "任职状态意见表", 15, "按钮4", "无")>
    <InlineData("初审人", "材料初审", "初审", "任职资格审核表", "任职资格审核表", 18, "确定", "是")>
    <InlineData("申请人", "准入申请", "核准制数据", "承诺书", "承诺书", 12, "确定", "否")>
    Public Sub ChecklistNeedsEveryAnswer(user As String, item As String, form As String, opener As String, dialog As String, n As Integer, save As String, answer As String)
        Run(Sub()
                Start(user)
                Rows("拟任人姓名", "甲", "乙")
                Ribbon("高管业务", "核准制", item)
                GridOf(form).Position = 0
                Click(form, opener)
                ' Every box but the last is answered, so saving must refuse and keep the dialog
                ' open.
                For i = 1 To n - 1
                    Pick(dialog, "ComboBox" & i, answer)
                Next
                Click(dialog, save)
                Assert.Equal("数据填写不完整,请检查!", Messages.Last)
                Assert.True(Shown(dialog))
                Pick(dialog, "combobox" & n, answer)
                Click(dialog, save)
                Assert.False(Shown(dialog))
                ' The column named after the dialog holds one character per box, the first
                ' character of the answer: 15 无, 18 是 or 12 否.
                Assert.Equal(New String(answer(0), n), Cur(dialog))
                GridOf(form).Position = 1
                Click(form, opener)
                ' The second record opens with empty boxes; it is then answered in full and saved
                ' the same way.
                Assert.Equal("", Box(dialog, "ComboBox1").Text)
                For i = 1 To n
                    Pick(dialog, "ComboBox" & i, answer)
                Next
                Click(dialog, save)
                Assert.Equal(New String(answer(0), n), Cur(dialog))
                ' Back on the first record, its own saved answers load.
                GridOf(form).Position = 0
                Click(form, opener)
                Assert.Equal(answer, Box(dialog, "ComboBox" & n).Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub StateCheckPassesOnlyOnFifteenNone()
        Run(Sub()
                Start("初审人")
                ' A row with fifteen 无 passes; changing the last answer to 有 fails, and the two
                ' results are the only messages.
                Rows("任职状态意见表", None15)
                Ribbon("高管业务", "核准制", "材料初审")
                Click("初审", "任职状态审核")
                TypeIn(GridOf(), "任职状态意见表", "无无无无无无无无无无无无无无有")
                Click("初审", "任职状态审核")
                Assert.Equal({"恭喜,任职状态审核通过!", "请注意,任职状态审核未能通过!"}, Messages)
            End Sub)
    End Sub

    ''' <summary>申请人 gets three tests (学历, 年限, 任职状态), the others five (plus 任职资格 and 调档).</summary>
    <Theory>
    <InlineData("申请人", "准入申请", "核准制数据", "否", "y", 3, "学历", "中专")>
    <InlineData("许可人", "许可受理", "受理", "是", "ok", 5, "调档结果", "否")>
    Public Sub QualificationCheckAgainstTheLevelStandard(user As String, item As String, form As String, archive As String, pass As String, tests As Integer, failCol As String, failValue As String)
        Run(Sub()
                Start(user)
                ' Builds a row meant to pass every test: 大学专科, 8 years of which 3 in finance,
                ' fifteen 无, the eighteen answers and a 调档结果 set per role.
                AddRow(GridOf(), "学历", "大学专科", "经济工作年限", 8, "其中金融年限", 3, "任职状态意见表", None15, "任职资格审核表", Qualified18, "调档结果", archive)
                Ribbon("高管业务", "核准制", item)
                Click(form, "资质审核")
                Click("资质审核", "按钮5")
                Assert.Equal("恭喜!资质审核通过!", Messages.Last)
                ' 审核结果 takes the role's pass mark: y for 申请人, ok for 许可人.
                Assert.Equal(pass, Cur("审核结果"))
                Dim report = Box("资质审核", "TextBox1").Text
                ' The report has one line with a colon per test plus one more, so 4 lines for 申请人
                ' and 6 for 许可人.
                Assert.Equal(tests + 1, report.Split(ChrW(10)).Count(Function(l) l.Contains(":")))
                ' With 拟任级别 cleared, the 学历 test fails.
                TypeIn(GridOf(), "拟任级别", Nothing)
                Click("资质审核", "按钮5")
                Assert.Equal("请注意!资质审核未能通过!", Messages.Last)
                Assert.Contains("学    历:未能通过", Box("资质审核", "TextBox1").Text)
                ' 信用社 is restored and one value is made to fail: 中专 for 学历 (申请人) or 否 for 调档结果
                ' (许可人); 审核结果 then becomes n.
                TypeIn(GridOf(), "拟任级别", "信用社")
                TypeIn(GridOf(), failCol, failValue)
                Click("资质审核", "按钮5")
                Assert.Equal("请注意!资质审核未能通过!", Messages.Last)
                Assert.Equal("n", Cur("审核结果"))
                ' 个案 rows are not checked: only a message appears, and 审核结果 keeps its last value.
                TypeIn(GridOf(), "个案", "是")
                Click("资质审核", "按钮5")
                Assert.Equal("个案无需审核!", Messages.Last)
                Assert.Equal("n", Cur("审核结果"))
                Click("资质审核", "关闭")
                Assert.False(Shown("资质审核"))
            End Sub)
    End Sub

    ''' <summary>受理 posts an approved 核准制 case (机构库 date = 批复日期); 报告制数据 posts any filing (机构库 date = 申请日期).</summary>
    <Theory>
    <InlineData("许可人", "核准制", "许可受理", "受理", "更新高管库", "核准制", "批复日期")>
    <InlineData("申请人", "报告制", "备案申报", "报告制数据", "增加高管", "报告", "申请日期")>
    Public Sub PostingFillsTheRegisters(user As String, group As String, item As String, form As String, button As String, kind As String, dateCol As String)
        Run(Sub()
                Start(user)
                AddRow(GridOf(), "上报性质", kind, "拟任人姓名", "张三", "拟任职单位", "东社", "拟任职务", "主任", "现任姓名", "李四",
                       "批复日期", #5/1/2020#, "申请日期", #3/1/2020#)
                Ribbon("高管业务", group, item)
                ' A 核准制 case may be posted only after its 批复结果 is 核准.
                If kind = "核准制" Then
                    Click(form, button)
                    Assert.Equal("该申请尚末核准,暂时不能更新!", Messages.Last)
                    TypeIn(GridOf(form), "批复结果", "核准")
                End If
                Click(form, button)
                ' Posting needs a 机构表 row whose 单位 matches 拟任职单位 (东社), which is added next.
                Assert.Equal("无此机构,如果是新设机构请先在机构设立中操作!!!", Messages.Last)
                Ribbon("机构业务", "机构库", "机构表")
                AddRow(GridOf("机构表"), "申请单位", "示例农村信用合作联社", "单位", "东社")
                ' Two Yes answers: the post fills the first 机构库 row and adds one 高管库 row, with the
                ' incumbent 李四 as predecessor and 批复日期 as the leaving date in both cases.
                Answer(Yes, Yes)
                Click(form, button)
                Dim branch = Foxtable.GlobalProperties.DataTables("机构库").DataRows(0)
                Assert.Equal("张三", branch("拟任人姓名"))
                Assert.Equal(Cur(dateCol), branch("批复日期"))
                Assert.Equal("高管增加成功!", Messages.Last)
                Dim managers = Foxtable.GlobalProperties.DataTables("高管库")
                Assert.Equal(1, managers.DataRows.Count)
                Assert.Equal("李四", managers.DataRows(0)("前任姓名"))
                Assert.Equal(#5/1/2020#, managers.DataRows(0)("前任离任时间"))
                ' Posting again with No as the second answer updates without adding, so 高管库 keeps
                ' one row.
                Answer(Yes, No)
                Click(form, button)
                Assert.Equal("数据更新完成!", Messages.Last)
                Assert.Equal(1, managers.DataRows.Count)
            End Sub)
    End Sub

    <Fact>
    Public Sub SettingsFormStartsOnTheFirstRow()
        Run(Sub()
                Start()
                Ribbon("系统管理", "系统", "系统设置")
                Assert.Equal("设置", Foxtable.GlobalProperties.CurrentTable.Name)
                ' Position 3 is left on close; reopening must start at row 0.
                GridOf("设置").Position = 3
                CloseForm("设置")
                Ribbon("系统管理", "系统", "系统设置")
                Assert.Equal(0, GridOf("设置").Position)
            End Sub)
    End Sub

    <Fact>
    Public Sub LevelStandardsAreAddedAndDeletedAfterYes()
        Run(Sub()
                Start()
                Ribbon("高管业务", "查询统计", "任职条件")
                ' 按钮2 adds a standard and makes it current, position 1 of 2; No keeps it, Yes
                ' deletes it and leaves the 信用社 row, and both deletes ask the same question.
                Click("任职条件", "按钮2")
                Assert.Equal(2, GridOf("任职条件").Count)
                Assert.Equal(1, GridOf("任职条件").Position)
                Answer(No)
                Click("任职条件", "删除")
                Assert.Equal(2, GridOf("任职条件").Count)
                Answer(Yes)
                Click("任职条件", "删除")
                Assert.Equal({"真的要删除这条记录吗?", "真的要删除这条记录吗?"}, Messages)
                Assert.Equal(1, GridOf("任职条件").Count)
                Assert.Equal("信用社", CType(GridOf("任职条件").Item(0), DataRowView)("拟任级别"))
            End Sub)
    End Sub
End Class
