Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>The 机构 side: the 机构 forms, 机构库 and 机构更新, used as a user does.</summary>
Public Class BranchFormTests

    ''' <summary>Starts the program as the user and opens the form from the 机构业务 tab.</summary>
    Private Shared Function Open(user As String, group As String, form As String) As BindingSource
        ' Returns the opened form's BindingSource. Callers add rows through it and set Position on
        ' it, and the assertions then read the same position back through Branch.
        Start(user)
        Ribbon("机构业务", group, form)
        Return GridOf(form)
    End Function

    ''' <summary>
    ''' The control comes back as Object. Callers can therefore set .Value or read .ComboList
    ''' late-bound, or assign it straight to a TextBox or ComboBox variable.
    ''' </summary>
    Private Shared Function Box(form As String, name As String) As Object
        Return Foxtable.Forms(form).Controls(name)
    End Function

    ''' <summary>
    ''' Matches both the form name and Visible. A form that was closed, or that is open but hidden,
    ''' gives False, which is how the tests check that a dialog went away.
    ''' </summary>
    Private Shared Function Shown(form As String) As Boolean
        Return Application.OpenForms.Cast(Of Form).Any(Function(f) f.Name = form AndAlso f.Visible)
    End Function

    ''' <summary>
    ''' Joins the column's values in DataRows order with commas. For example, rows K1 and K2 give
    ''' "K1,K2", and the 更新标志 check relies on three empty cells giving ",,".
    ''' </summary>
    Private Shared Function Rows(table As String, col As String) As String
        Return String.Join(",", Foxtable.DataTables(table).DataRows.Select(Function(r) CStr(r(col))))
    End Function

    ''' <summary>
    ''' Reads the table's stored XML under Folder\Data. Assertions on it therefore check what
    ''' reached disk, not what the in-memory table holds.
    ''' </summary>
    Private Shared Function Saved(table As String) As String
        Return File.ReadAllText(Path.Combine(Folder, "Data", table & ".xml"))
    End Function

    ''' <summary>
    ''' The 机构 table as the forms see it. Its Position, Filter, Rows and Current follow whatever the
    ''' open 机构 form is showing.
    ''' </summary>
    Private Shared ReadOnly Property Branch As Foxtable.Table
        Get
            Return Foxtable.Tables("机构")
        End Get
    End Property

    ''' <summary>Four rows, the 2nd and 4th matching the term; from the 1st row, two clicks find them, a third finds none.</summary>
    Private Shared Sub SearchSteps(form As String, button As String, field As String, term As String, Optional kind As String = Nothing)
        ' The grid is the one Open already returned for this form. The rows below are appended to
        ' whatever it holds.
        Dim grid = GridOf(form)
        ' For i = 0 to 3 the rows are B0 乙社, A1 甲社, B2 乙社, A3 甲社, with 申请事项 alternating 机构设立 and
        ' 机构更名 unless kind is given. So "A", "甲" and "更名" each match only rows 1 and 3.
        For i = 0 To 3
            AddRow(grid, "编号", If(i Mod 2 = 0, "B", "A") & i, "申请单位", If(i Mod 2 = 0, "乙社", "甲社"), "申请事项", If(kind, If(i Mod 2 = 0, "机构设立", "机构更名")))
        Next
        ' Starts on row 0, which does not match. The first search then shows that it begins after
        ' the current row.
        grid.Position = 0
        ' With the search field still empty, the button only prompts and does not move.
        Click(form, button)
        Assert.Equal("请输入查询条件!", Messages.Last())
        Box(form, field).Value = term
        Click(form, button)
        ' Row 0 is skipped and the first match after it is row 1.
        Assert.Equal(1, Branch.Position)
        Click(form, button)
        ' The next click searches after row 1 and lands on row 3.
        Assert.Equal(3, Branch.Position)
        Click(form, button)
        ' There is no match after row 3 and the search does not wrap to row 1. The position stays
        ' on the last match.
        Assert.Equal("无此记录!", Messages.Last())
        Assert.Equal(3, Branch.Position)
    End Sub

    ''' <summary>
    ''' Each case gives the user, the 机构业务 group, the form, its search button and a term. All four
    ''' forms take the term in TextBox5.
    ''' </summary>
    <Theory>
    <InlineData("初审人", "行政许可", "材料初审", "查询编号", "A")>
    <InlineData("许可人", "行政许可", "许可受理", "查询", "甲")>
    <InlineData("许可人", "行政许可", "许可审批", "查询事项", "更名")>
    <InlineData("申请人", "数据交换", "导出上报数据", "查询单位", "甲")>
    Public Sub ProcessingFormFindsNextMatch(user As String, group As String, form As String, button As String, term As String)
        Run(Sub()
                Open(user, group, form)
                ' The result of Open is not kept, because SearchSteps fetches the same grid again
                ' through GridOf.
                SearchSteps(form, button, "TextBox5", term)
            End Sub)
    End Sub

    ''' <summary>
    ''' Entry forms keep their term in TextBox8. The button name differs per form, and one is still
    ''' a default control name.
    ''' </summary>
    <Theory>
    <InlineData("机构设立", "查询单位", "甲")>
    <InlineData("机构更名", "查询编号", "A")>
    <InlineData("机构更址", "查询单位", "甲")>
    <InlineData("机构终止", "Button34", "A")>
    Public Sub EntryFormFindsNextMatchOnlyFromANumberedRow(form As String, button As String, term As String)
        Run(Sub()
                Dim grid = Open("申请人", "申请", form)
                ' The form name is passed as kind so that all four rows carry the form's own 申请事项.
                ' These forms show only their own type (see the filter test below).
                SearchSteps(form, button, "TextBox8", term, form)
                ' The fifth row has no 编号 and becomes current at position 4.
                AddRow(grid, "编号", Nothing)
                Click(form, button)
                ' Searching from an unnumbered row is refused before any search happens, and the
                ' position stays on that row.
                Assert.Equal("编号不能为空!", Messages.Last())
                Assert.Equal(4, Branch.Position)
            End Sub)
    End Sub

    <Theory>
    <InlineData("机构设立")>
    <InlineData("机构更名")>
    <InlineData("机构更址")>
    <InlineData("机构终止")>
    Public Sub EntryFormFiltersItsTypeAndDropsUnnumberedRowsOnClose(form As String)
        Run(Sub()
                Dim grid = Open("申请人", "申请", form)
                ' The row added without values keeps the form's own 申请事项 and survives closing, so
                ' it counts as numbered.
                AddRow(grid)
                ' A row of another type (其他), used to show the filter hiding it while open and
                ' showing it again after close.
                AddRow(grid, "申请事项", "其他")
                ' An unnumbered row of the form's type, which closing must drop.
                AddRow(grid, "编号", Nothing)
                ' Opening an entry form writes its name into 报表.机构审批 on the current row.
                Assert.Equal(form, Foxtable.Tables("报表").Current("机构审批"))
                ' While the form is open the filter leaves only its own type: the default row and
                ' the unnumbered row. The 其他 row is hidden.
                Assert.Equal(form & "," & form, String.Join(",", Branch.Rows.Cast(Of DataRowView).Select(Function(r) r("申请事项"))))
                ' Closing through Application.OpenForms runs the form's own closing code, as a
                ' user closing the window would.
                Application.OpenForms(form).Close()
                Assert.False(Shown(form))
                Assert.Equal("", Branch.Filter)
                ' After close the filter is cleared and the unnumbered row is gone, leaving the
                ' default row and the 其他 row.
                Assert.Equal(form & ",其他", String.Join(",", Branch.Rows.Cast(Of DataRowView).Select(Function(r) r("申请事项"))))
                ' The saved file holds two <编号> elements, one per remaining row, so closing also
                ' stored the table.
                Assert.Equal(2, Regex.Matches(Saved("机构"), "<编号>").Count)
            End Sub)
    End Sub

    <Fact>
    Public Sub ExportFormShowsEveryTypeFromTheLastRow()
        Run(Sub()
                Dim grid = Open("申请人", "申请", "机构更名")
                ' Three rows: two with the form's type (机构更名) and one 机构设立 between them.
                AddRow(grid)
                AddRow(grid, "申请事项", "机构设立")
                AddRow(grid)
                ' Moves back to row 0, so that the check at the end shows the export form moving
                ' to the last row itself.
                grid.Position = 0
                ' The variable is set to "ggdr" first, so the final check proves that opening the
                ' export form writes "sjlr".
                Foxtable.Vars("daorushibie") = "ggdr"
                Ribbon("机构业务", "数据交换", "导出上报数据")
                ' The export form clears the type filter, so all three rows, of both types, are
                ' visible.
                Assert.Equal("", Branch.Filter)
                Assert.Equal(3, Branch.Rows.Count)
                ' Position 2 is the last of the three rows, not the row 0 set before opening.
                Assert.Equal(2, Branch.Position)
                Assert.Equal("sjlr", Foxtable.Vars("daorushibie"))
            End Sub)
    End Sub

    <Theory>
    <InlineData("机构设立")>
    <InlineData("机构更名")>
    <InlineData("机构更址")>
    <InlineData("机构终止")>
    Public Sub EntryFormRefusesANumberHeldTwiceOrEmpty(form As String)
        Run(Sub()
                Dim grid = Open("申请人", "申请", form)
                ' X is held twice, W once and V once. The last row added, holding V, stays current
                ' for the checks below.
                AddRow(grid, "编号", "X")
                AddRow(grid, "编号", "X")
                AddRow(grid, "编号", "W")
                AddRow(grid, "编号", "V")
                Dim number As TextBox = Box(form, "TextBox1"), other As TextBox = Box(form, "TextBox8")
                Dim window = Application.OpenForms(form)
                ' X is a duplicate, W belongs to another row and "" is empty, so each must be
                ' rejected.
                For Each typed In {"X", "W", ""}
                    number.Focus()
                    number.Text = typed
                    ' Moving focus away from TextBox1 is what triggers the 编号 check.
                    other.Focus()
                    Assert.Equal("编号不能重复或为空!", Messages.Last())
                    ' On rejection focus is forced back into TextBox1 and its text is cleared, so
                    ' the user must type again.
                    Assert.Same(number, window.ActiveControl)
                    Assert.Equal("", number.Text)
                Next
                ' V is the current row's own 编号 and Y is unused, so both pass.
                For Each typed In {"V", "Y"}
                    number.Focus()
                    number.Text = typed
                    other.Focus()
                    Assert.Same(other, window.ActiveControl)
                    ' The count stays at the three rejections above, so an accepted value raises
                    ' no message and focus moves on.
                    Assert.Equal(3, Messages.Count)
                Next
            End Sub)
    End Sub

    <Theory>
    <InlineData("机构设立", "下一条")>
    <InlineData("机构更名", "下一条")>
    <InlineData("机构更址", "Button6")>
    <InlineData("机构终止", "增加记录")>
    Public Sub EntryFormStepsOnlyFromANumberedRow(form As String, [next] As String)
        Run(Sub()
                Dim grid = Open("申请人", "申请", form)
                ' Two default rows. Row 1, added last, is current.
                AddRow(grid)
                AddRow(grid)
                Click(form, "上一条")
                Assert.Equal(0, Branch.Position)
                Click(form, [next])
                Assert.Equal(1, Branch.Position)
                ' Emptying row 1's 编号 makes it unnumbered, so any step away from it must be
                ' refused.
                TypeIn(grid, "编号", Nothing)
                Click(form, "上一条")
                ' Stepping back from an unnumbered row gives 编号不能为空 and the position stays at 1.
                Assert.Equal("编号不能为空!", Messages.Last())
                Assert.Equal(1, Branch.Position)
                ' Row 0 is numbered, so stepping forward from it is allowed even though row 1 is
                ' not.
                grid.Position = 0
                Click(form, [next])
                Assert.Equal(1, Branch.Position)
                ' Stepping forward from unnumbered row 1 is refused as well.
                Click(form, [next])
                Assert.Equal(1, Branch.Position)
                ' The only two messages are the refusals at 上一条 and at the second forward click.
                ' The moves from numbered rows raised none.
                Assert.Equal(2, Messages.Count)
            End Sub)
    End Sub

    <Fact>
    Public Sub DeleteAsksAndRemovesOnYesOnly()
        Run(Sub()
                Dim grid = Open("申请人", "申请", "机构终止")
                AddRow(grid, "编号", "K1")
                AddRow(grid, "编号", "K2")
                ' Answer presets the reply to the next confirmation, so the click below sees No
                ' without any dialog blocking.
                Answer(No)
                ' 删除 acts on the current row, which is K2, the last one added.
                Click("机构终止", "删除")
                Assert.Equal("删除记录后将无法恢复,确定删除吗?", Messages.Last())
                ' With No, both rows are still there.
                Assert.Equal("K1,K2", Rows("机构", "编号"))
                Answer(Yes)
                Click("机构终止", "删除")
                Assert.Equal("K1", Rows("机构", "编号"))
                ' With Yes, K2 is removed and is absent from the saved XML, so deleting also
                ' stores the table.
                Assert.DoesNotContain("K2", Saved("机构"))
            End Sub)
    End Sub

    ''' <summary>
    ''' The length of answers is the checklist's ComboBox count: 6 for 设立条件表 and 13 for 安保条件表. Each
    ''' character is one combo's answer.
    ''' </summary>
    <Theory>
    <InlineData("机构设立", "设立条件表", "确定", "设立条件", "是是是是是否")>
    <InlineData("机构更址", "安保条件表", "确认", "安保条件", "是是是是是否是是是是是是否")>
    Public Sub ChecklistStoresEveryAnswerAndLoadsThemBack(form As String, list As String, ok As String, col As String, answers As String)
        Run(Sub()
                Dim grid = Open("申请人", "申请", form)
                AddRow(grid)
                Click(form, list)
                Assert.True(Shown(list))
                ' Fills ComboBox1 through ComboBox(n−1) and leaves the last one empty, to provoke
                ' the completeness check.
                For i = 1 To answers.Length - 1
                    Pick(list, "ComboBox" & i, answers(i - 1))
                Next
                Click(list, ok)
                Assert.Equal("数据填写不完整,请检查!", Messages.Last())
                Assert.True(Shown(list))
                ' The refused confirmation leaves the checklist open and the column unset.
                Assert.Null(Branch.Current(col))
                ' Filling the last combo makes the set complete.
                Pick(list, "ComboBox" & answers.Length, answers.Substring(answers.Length - 1))
                Click(list, ok)
                Assert.False(Shown(list))
                ' The stored value is the answers concatenated in combo order, for example
                ' "是是是是是否" for the six 设立 answers.
                Assert.Equal(answers, Branch.Current(col))
                Click(form, list)
                ' Reopening on the same row loads each stored character back into ComboBox1
                ' through ComboBoxn.
                Assert.Equal(answers, String.Concat(Enumerable.Range(1, answers.Length).Select(Function(i) Box(list, "ComboBox" & i).Value)))
                ' 关闭 closes without storing anything.
                Click(list, "关闭")
                Assert.False(Shown(list))
                AddRow(grid)
                Click(form, list)
                ' On a new row the combos start empty, so the values come from the current row and
                ' not from the last form state.
                Assert.Null(Box(list, "ComboBox1").Value)
                For i = 1 To answers.Length
                    Pick(list, "ComboBox" & i, answers(i - 1))
                Next
                Click(list, ok)
                ' The new row gets its own stored answers.
                Assert.Equal(answers, Branch.Current(col))
            End Sub)
    End Sub

    <Fact>
    Public Sub ChecklistsOpenOnlyForTheirType()
        Run(Sub()
                ' A 机构更名 row on 材料初审, which matches neither checklist's type.
                AddRow(Open("初审人", "行政许可", "材料初审"), "申请事项", "机构更名")
                Click("材料初审", "设立条件表")
                Assert.Equal("非机构设立申请,无须应用此项!", Messages.Last())
                Click("材料初审", "安保条件表")
                Assert.Equal("非机构更址申请,无须应用此项!", Messages.Last())
                ' Each checklist button refuses with its own type in the message, and neither form
                ' opens.
                Assert.False(Shown("设立条件表") OrElse Shown("安保条件表"))
            End Sub)
    End Sub

    <Theory>
    <InlineData("机构设立", "设立条件", "是是是是是是", "y", "恭喜,审核通过!")>
    <InlineData("机构设立", "设立条件", "是是是是是否", "n", "请注意,审核未能通过!")>
    <InlineData("机构更址", "安保条件", "是是是是是否是是是是是是是", "y", "恭喜,审核通过!")>
    <InlineData("机构更址", "安保条件", "是是是是是是是是是是是是是", "n", "请注意,审核未能通过!")>
    <InlineData("机构终止", "设立条件", "是是是是是是", Nothing, "机构更名或机构终止业务无须条件审核!")>
    Public Sub ConditionCheckSetsTheReview(kind As String, col As String, answers As String, review As String, message As String)
        Run(Sub()
                ' The row carries the matter and its stored checklist answers. 条件审核 reads them
                ' from the current row.
                AddRow(Open("许可人", "行政许可", "许可受理"), "申请事项", kind, col, answers)
                Click("许可受理", "条件审核")
                ' In these cases, 机构设立 passes only with all six 是. 机构更址 passes with 否 in the sixth
                ' place and fails with all 是, so the sixth 安保 answer is expected to be 否.
                Assert.Equal(message, Messages.Last())
                ' 审核 becomes y or n by the result. 机构终止 is not checked and leaves 审核 empty.
                Assert.Equal(review, Branch.Current("审核"))
            End Sub)
    End Sub

    <Fact>
    Public Sub ApprovalFeedbackOpensOnlyAfterAPassedReview()
        Run(Sub()
                Dim grid = Open("许可人", "行政许可", "许可审批")
                ' 审核 n counts as not passed, so 审批 must refuse.
                AddRow(grid, "申请事项", "机构更名", "审核", "n")
                Click("许可审批", "审批")
                Assert.Equal("还未进行审核或审核未能通过,暂时不能审批!", Messages.Last())
                Assert.False(Shown("机构设立审批回馈"))
                ' Setting 审核 to y on the same row is enough to unlock 审批.
                TypeIn(grid, "审核", "y")
                Click("许可审批", "审批")
                Assert.True(Shown("机构设立审批回馈"))
                ' For a 机构更名 row, TextBox2 on the feedback form is disabled.
                Assert.False(Box("机构设立审批回馈", "TextBox2").Enabled)
                Click("机构设立审批回馈", "关闭")
                Assert.False(Shown("机构设立审批回馈"))
                TypeIn(grid, "申请事项", "机构设立")
                Click("许可审批", "审批")
                ' For 机构设立 the same form opens with TextBox2 enabled, so the field depends on the
                ' row's 申请事项.
                Assert.True(Box("机构设立审批回馈", "TextBox2").Enabled)
            End Sub)
    End Sub

    <Theory>
    <InlineData("机构更址", "变更前住所")>
    <InlineData("机构终止", "并入机构地址")>
    Public Sub AddressIsPickedFromTheBranchRegister(form As String, col As String)
        Run(Sub()
                Start("申请人")
                Ribbon("机构业务", "机构库", "机构表")
                ' Two register entries. The address combo on the entry form lists their 单位 in this
                ' order.
                AddRow(GridOf("机构表"), "单位", "甲社", "机构地址", "甲路1号")
                AddRow(GridOf("机构表"), "单位", "乙社", "机构地址", "乙路2号")
                Ribbon("机构业务", "申请", form)
                AddRow(GridOf(form))
                Dim combo As ComboBox = Box(form, "ComboBox1")
                Assert.Equal({"甲社", "乙社"}, combo.Items.Cast(Of String))
                ' Picking 乙社, the second item.
                combo.SelectedIndex = 1
                ' The picked unit's 机构地址 is copied into the form's address column.
                Assert.Equal("乙路2号", Branch.Current(col))
                ' Only 机构终止 also writes the unit name into 并入机构. 机构更址 leaves it empty.
                Assert.Equal(If(form = "机构终止", "乙社", Nothing), Branch.Current("并入机构"))
            End Sub)
    End Sub

    <Fact>
    Public Sub ApprovedChangesArePostedToTheBranchRegister()
        Run(Sub()
                Dim grid = Open("许可人", "行政许可", "许可审批")
                Dim register = Foxtable.DataTables("机构库")
                ' 拟设立机构名称 becomes the register's 单位. The other fields are copied across when the
                ' row is posted.
                AddRow(grid, "申请事项", "机构设立", "拟设立机构名称", "新社", "许可证号", "B001", "机构地址", "一路1号", "邮编", "100000", "拟设机构负责人", "张三")
                Click("许可审批", "设立更新")
                ' Without 批复结果 核准 nothing is posted.
                Assert.Equal("该申请尚未核准,暂时不能更新!", Messages.Last())
                Assert.Equal(0, register.DataRows.Count)
                TypeIn(grid, "批复结果", "核准")
                Click("许可审批", "设立更新")
                Dim row = register.DataRows(0)
                ' Maps the fields: 申请单位 is the fixed unit name, 邮编 becomes 邮政编码 and 拟设机构负责人
                ' becomes 拟任人姓名.
                Assert.Equal("示例农村信用合作联社|新社|B001|一路1号|100000|张三", String.Join("|", {"申请单位", "单位", "许可证号", "机构地址", "邮政编码", "拟任人姓名"}.Select(Function(c) row(c))))
                Click("许可审批", "设立更新")
                ' A second post is refused because 单位 新社 already exists in the register.
                Assert.Equal("该名称已存在于机构库中或已完成更新!!!", Messages.Last())
                ' The rename row finds the register entry through 拟设立机构名称 (the old name).
                AddRow(grid, "申请事项", "机构更名", "拟设立机构名称", "新社", "变更后名称", "新名社", "批复结果", "核准")
                Click("许可审批", "更名更新")
                ' The new name goes into 单位 and the old one into 更名单位.
                Assert.Equal("新名社|新社", row("单位") & "|" & row("更名单位"))
                Click("许可审批", "更名更新")
                ' Repeating the rename finds no 单位 新社 any more, so it is refused.
                Assert.Equal("拟更名机构不存在或已更名完成!", Messages.Last())
                ' The move row must use the current name, 新名社, to find the entry.
                AddRow(grid, "申请事项", "机构更址", "拟设立机构名称", "新名社", "变更后住所", "二路2号", "批复结果", "核准")
                Click("许可审批", "更址更新")
                Assert.Equal("二路2号", row("机构地址"))
                AddRow(grid, "申请事项", "机构终止", "拟设立机构名称", "新名社", "批复结果", "核准")
                ' Termination asks first. With No, the register keeps its one row.
                Answer(No)
                Click("许可审批", "终止更新")
                Assert.Equal("更新后该机构将从机构库中移除,继续吗?", Messages.Last())
                Assert.Equal(1, register.DataRows.Count)
                Answer(Yes)
                Click("许可审批", "终止更新")
                ' With Yes the entry is removed from the register.
                Assert.Equal(0, register.DataRows.Count)
                Click("许可审批", "终止更新")
                ' A second termination finds nothing to remove.
                Assert.Equal("该机构不存在或已从机构库中移除!", Messages.Last())
            End Sub)
    End Sub

    <Fact>
    Public Sub ManagerRegisterIsKeptAndSearched()
        Run(Sub()
                Start("申请人")
                Ribbon("高管业务", "高管库", "高管维护")
                Dim grid = GridOf("高管维护")
                For Each person In {"甲联社,一社,张三", "乙联社,二社,李四", "甲联社,三社,张五"}
                    ' 新增 adds a row and makes it current, so TypeIn fills the new row.
                    Click("高管维护", "新增")
                    Dim v = person.Split(","c)
                    TypeIn(grid, "申请单位", v(0), "单位", v(1), "高管姓名", v(2))
                Next
                Click("高管维护", "高管返回")
                ' Each 高管返回 steps one row back, from row 2 to row 0.
                Click("高管维护", "高管返回")
                Assert.Equal(0, grid.Position)
                Click("高管维护", "查询姓名")
                Assert.Equal("请输入查询条件!", Messages.Last())
                Box("高管维护", "TextBox18").Value = "张"
                Click("高管维护", "查询姓名")
                ' 查询姓名 searches after the current row. Row 0 also holds 张, but the search lands on
                ' row 2.
                Assert.Equal(2, grid.Position)
                Click("高管维护", "查询姓名")
                ' There is no 张 after row 2, and the search does not wrap.
                Assert.Equal("无此记录!", Messages.Last())
                Click("高管维护", "高管返回")
                Click("高管维护", "按钮")
                ' 高管返回 moves to row 1 and 按钮 steps forward to row 2 again.
                Assert.Equal(2, grid.Position)
                grid.Position = 0
                Box("高管维护", "TextBox18").Value = "乙"
                Click("高管维护", "查询单位")
                ' 查询单位 searches 申请单位, where only row 1 holds 乙.
                Assert.Equal(1, grid.Position)
                Box("高管维护", "TextBox18").Value = "三"
                Click("高管维护", "查询机构")
                ' 查询机构 searches 单位, so 三 finds 三社 on row 2.
                Assert.Equal(2, grid.Position)
                For Each pair In {"ComboBox2:汉族|回族|满族", "ComboBox3:研究生|大学本科|大学专科|中专", "ComboBox5:理事长|主任|副主任|监事长"}
                    Dim combo = Box("高管维护", pair.Split(":"c)(0))
                    ' The choice list is filled when the combo receives focus, not earlier.
                    combo.Focus()
                    Assert.Equal(pair.Split(":"c)(1), combo.ComboList)
                Next
                Application.OpenForms("高管维护").Close()
                ' Closing the form stored the 高管库 table, including the last person.
                Assert.Contains("张五", Saved("高管库"))
            End Sub)
    End Sub

    ''' <summary>Opens 机构表 and adds the branches (申请单位,单位,许可证号) with its 新增 button.</summary>
    Private Shared Function Register(ParamArray branches() As String) As BindingSource
        Ribbon("机构业务", "机构库", "机构表")
        Dim grid = GridOf("机构表")
        For Each b In branches
            Click("机构表", "新增")
            Dim v = b.Split(","c)
            ' TypeIn writes into the current row, which 新增 has just made the new one.
            TypeIn(grid, "申请单位", v(0), "单位", v(1), "许可证号", v(2))
        Next
        Return grid
    End Function

    <Fact>
    Public Sub BranchRegisterIsKeptAndSearched()
        Run(Sub()
                Start("申请人")
                ' Two rows under 甲联社 after one under 乙联社. This lets the unit search show one hit,
                ' then the next.
                Dim grid = Register("乙联社,一社,L1", "甲联社,二社,L2", "甲联社,三社,L3")
                grid.Position = 0
                Click("机构表", "查询单位")
                Assert.Equal("请输入查询条件!", Messages.Last())
                Box("机构表", "TextBox13").Value = "甲"
                Click("机构表", "查询单位")
                ' 查询单位 searches 申请单位 after the current row, so row 0 (乙联社) is skipped and row 1 is
                ' hit.
                Assert.Equal(1, grid.Position)
                Click("机构表", "查询单位")
                Assert.Equal(2, grid.Position)
                Click("机构表", "查询单位")
                Assert.Equal("无此记录!", Messages.Last())
                grid.Position = 0
                Box("机构表", "TextBox13").Value = "L3"
                ' The same TextBox13 field serves all three searches. 查询许可证 matches 许可证号.
                Click("机构表", "查询许可证")
                Assert.Equal(2, grid.Position)
                grid.Position = 0
                Box("机构表", "TextBox13").Value = "二"
                ' Button41 matches 单位, so 二 finds 二社 on row 1.
                Click("机构表", "Button41")
                Assert.Equal(1, grid.Position)
                Answer(No)
                ' 删除 asks first and acts on the current row 1 (L2).
                Click("机构表", "删除")
                Assert.Equal("L1,L2,L3", Rows("机构库", "许可证号"))
                Answer(Yes)
                Click("机构表", "删除")
                Assert.Equal("L1,L3", Rows("机构库", "许可证号"))
                Click("机构表", "新增")
                ' A row with only 单位 set. Closing must still store it.
                TypeIn(grid, "单位", "四社")
                Application.OpenForms("机构表").Close()
                Assert.Contains("四社", Saved("机构库"))
            End Sub)
    End Sub

    <Fact>
    Public Sub UpdateSheetIsPreparedFromTheRegister()
        Run(Sub()
                Start("申请人")
                Register("甲联社,一社,L1", "甲联社,二社,L2")
                Ribbon("机构业务", "机构库", "更新方式")
                ' 直接更新 closes the chooser and leaves 机构更新 open with its existing rows.
                Click("更新方式", "直接更新")
                Assert.False(Shown("更新方式"))
                Dim grid = GridOf("机构更新")
                ' A stale row, used to show that preparing from the register replaces it.
                AddRow(grid, "单位", "旧社")
                Application.OpenForms("机构更新").Close()
                Ribbon("机构业务", "机构库", "更新方式")
                Click("更新方式", "从机构库准备")
                Assert.False(Shown("更新方式"))
                Assert.True(Shown("机构更新"))
                ' 从机构库准备 rebuilds the sheet from the register: the stale 旧社 row is gone and the
                ' rows follow register order.
                Assert.Equal("一社,二社", Rows("机构更新", "单位"))
                Assert.Equal("L1,L2", Rows("机构更新", "许可证号"))
                TypeIn(grid, "贷款余额", 200, "不良贷款", 5, "累放贷款", 400, "当年下甩", 1)
                ' 不良率 = 不良贷款 / 贷款余额 × 100 = 5 / 200 × 100 = 2.5.
                Assert.Equal(2.5, Foxtable.Tables("机构更新").Current("不良率"))
                ' 下甩率 = 当年下甩 / 累放贷款 × 100 = 1 / 400 × 100 = 0.25.
                Assert.Equal(0.25, Foxtable.Tables("机构更新").Current("下甩率"))
                Box("机构更新", "TextBox13").Value = "L2"
                Click("机构更新", "查询许可证")
                Assert.Equal(1, grid.Position)
                Click("机构更新", "上一条")
                Assert.Equal(0, grid.Position)
                Click("机构更新", "下一条")
                Assert.Equal(1, grid.Position)
                Box("机构更新", "TextBox13").Value = "一"
                Click("机构更新", "Button41")
                ' From row 1, a search for 一 finds nothing after it, since 一社 is row 0, and it
                ' does not wrap.
                Assert.Equal("无此记录!", Messages.Last())
                ' At position −1 the search starts before row 0 and so can find it.
                grid.Position = -1
                Click("机构更新", "Button41")
                Assert.Equal(0, grid.Position)
            End Sub)
    End Sub

    <Fact>
    Public Sub UpdateIsAppliedToMatchingBranches()
        Run(Sub()
                Start("申请人")
                Register("甲联社,一社,L1", "甲联社,二社,L2")
                Ribbon("机构业务", "机构库", "更新方式")
                Click("更新方式", "从机构库准备")
                Dim grid = GridOf("机构更新")
                grid.Position = 0
                ' Only the first prepared row gets figures. 不良率 is derived from them.
                TypeIn(grid, "存款余额", 900, "贷款余额", 200, "不良贷款", 5)
                ' A row whose unit and licence match nothing in the register, used for the failure
                ' path.
                AddRow(grid, "申请单位", "甲联社", "单位", "无此社", "许可证号", "L9")
                Click("机构更新", "更新")
                Assert.True(Shown("更新确认"))
                Click("更新确认", "开始更新")
                Assert.Equal("请选择数据年度!", Messages.Last())
                ' Without a year nothing is updated, and every 更新标志 stays empty.
                Assert.Equal(",,", Rows("机构更新", "更新标志"))
                Box("更新确认", "ComboBox1").Value = "2024"
                Box("更新确认", "TextBox1").Value = "2024年报"
                Click("更新确认", "开始更新")
                ' The failure message names 申请单位, 单位 and 许可证号 of the unmatched row. It comes
                ' before the completion message.
                Assert.Equal({"甲联社无此社许可证号:L9,没有找到对应机构,更新失败!", "本次更新完成,请查看更新详情!"}, Messages.Skip(Messages.Count - 2))
                Assert.False(Shown("更新确认"))
                ' Each 机构更新 row is flagged with the chosen year plus 更新成功 or 失败.
                Assert.Equal("2024更新成功,2024更新成功,2024失败", Rows("机构更新", "更新标志"))
                Assert.Equal("2024,2024,2024", Rows("机构更新", "数据属期"))
                Dim first = Foxtable.DataTables("机构库").DataRows(0)
                ' The matched register row receives the figures, the derived 不良率, the year as 数据属期
                ' and TextBox1's text as 更新标志.
                Assert.Equal("900|200|5|2.5|2024|2024年报", String.Join("|", {"存款余额", "贷款余额", "不良贷款", "不良率", "数据属期", "更新标志"}.Select(Function(c) first(c))))
                ' Both matched register rows carry TextBox1's text, including the second one,
                ' which had no figures typed.
                Assert.Equal("2024年报,2024年报", Rows("机构库", "更新标志"))
            End Sub)
    End Sub

    <Fact>
    Public Sub UpdateFlagsAreViewedByUnit()
        Run(Sub()
                Start("申请人")
                ' Registered with B联社 first, so the ordering check below is not just insertion
                ' order.
                Register("B联社,一社,L1", "A联社,二社,L2")
                Click("机构表", "更新标志")
                Assert.True(Shown("查看更新标志"))
                ' The flag view lists rows ordered by 申请单位, A联社 before B联社.
                Assert.Equal("A联社,B联社", String.Join(",", GridOf("查看更新标志").Cast(Of DataRowView).Select(Function(r) r("申请单位"))))
            End Sub)
    End Sub
End Class
