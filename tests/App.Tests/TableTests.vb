''' <summary>Tables, rows and the table events (UserCode.TableEvents.*.vb).</summary>
Public Class TableTests

    ''' <summary>
    ''' Two-digit year taken once per test run; in 2024 the first high row is numbered "g0124001".
    ''' </summary>
    Private Shared ReadOnly YY As String = Format(Today, "yy")

    ''' <summary>
    ''' Reads the current row straight from the Foxtable table, not through a grid's binding source.
    ''' </summary>
    Private Shared Function Cur(table As String) As Foxtable.Row
        Return Foxtable.Tables(table).Current
    End Function

    <Fact>
    Public Sub NewHighRowIsNumberedAndFilledFromSettings()
        Run(Sub()
                Start()
                Ribbon("高管业务", "核准制", "准入申请")
                Click("核准制数据", "增加记录")
                Dim no = "g01" & YY
                Dim r = Cur("数据")
                ' Compared as arrays, so a mismatch shows every defaulted field at once; 业务年度 is
                ' today's four-digit year.
                Assert.Equal({no & "001", "核准制", "示例农村信用合作联社", "联系人", "0000-0000000", "||||", "|||", "否", "信用社", Format(Today, "yyyy")},
                             {r("编号"), r("上报性质"), r("申请单位"), r("申请人联系人"), r("申请人联系人员电话"), r("成员4"), r("简历6"), r("个案"), r("拟任级别"), r("业务年度")})
                ' Each file name is its one-letter prefix, the row's 编号 and ".jpg", and 数码证件 joins
                ' the same four names with CRLF in this order.
                Dim files = {"p", "s", "x", "z"}.Select(Function(p) p & no & "001.jpg").ToArray()
                Assert.Equal(files, {r("照片"), r("数码身份证"), r("数码学历证"), r("数码职称证")})
                Assert.Equal(String.Join(vbCrLf, files), r("数码证件"))
                Click("核准制数据", "增加记录")
                Assert.Equal(no & "002", Cur("数据")("编号"))
                ' The second row is renumbered to 003, so the number derived for the third row
                ' collides with it, the message is shown and 编号 is left as a single space.
                TypeIn(GridOf("核准制数据"), "编号", no & "003")
                Click("核准制数据", "增加记录")
                Assert.Equal("自动生成的编号:" & no & "003,系统中已经存在.这是由于编号空缺造成的.请检查!", Messages.Last())
                Assert.Equal(" ", Cur("数据")("编号"))
                ' With this variable set to "ggdr", the added row gets no 编号, 上报性质 or 成员1;
                ' DataRows(3) is the fourth row.
                Foxtable.Vars("daorushibie") = "ggdr"
                Click("核准制数据", "增加记录")
                Dim last = Foxtable.DataTables("数据").DataRows(3)
                Assert.Equal({Nothing, Nothing, Nothing}, {last("编号"), last("上报性质"), last("成员1")})
            End Sub)
    End Sub

    <Fact>
    Public Sub NewBranchRowIsNumberedAndGuardVerdictAndYearsFollow()
        Run(Sub()
                Start()
                Ribbon("机构业务", "申请", "机构设立")
                Click("机构设立", "新增")
                Dim r = Cur("机构")
                ' The 房产证 name is "f", the row's 编号 and ".jpg".
                Assert.Equal({"j01" & YY & "001", "机构设立", "示例省农村信用社联合社", "示例分局", "fj01" & YY & "001.jpg"},
                             {r("编号"), r("申请事项"), r("上级单位"), r("使用单位简称"), r("房产证")})
                Dim grid = GridOf("机构设立")
                ' A 安保条件 string of thirteen characters with one 否 gives the verdict 是, and each
                ' date's year fills its document field as text.
                TypeIn(grid, "安保条件", "是是是是是否是是是是是是是", "补正日期", #2021-03-04#, "受理日期", #2022-05-06#, "不予受理日期", #2023-07-08#)
                Assert.Equal({"是", "2021", "2022", "2023"}, {r("安保结论"), r("补正通知书字"), r("受理通知书字"), r("不予受理字")})
                TypeIn(grid, "补正日期", Nothing, "受理日期", Nothing, "不予受理日期", Nothing)
                Assert.Equal({Nothing, Nothing, Nothing}, {r("补正通知书字"), r("受理通知书字"), r("不予受理字")})
                ' With all thirteen characters 是, the verdict becomes 否; clearing the string
                ' clears it.
                TypeIn(grid, "安保条件", "是是是是是是是是是是是是是")
                Assert.Equal("否", r("安保结论"))
                TypeIn(grid, "安保条件", Nothing)
                Assert.Null(r("安保结论"))
            End Sub)
    End Sub

    <Fact>
    Public Sub HighRowDerivesEducationScoreLedgerYearAndExamDate()
        Run(Sub()
                Start()
                Dim grid = Window.Controls.OfType(Of DataGridView).First()
                ' The protected OnKeyDown is called by reflection with Insert, so a row is added
                ' as a key press on the main grid would add it.
                GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(grid, {New KeyEventArgs(Keys.Insert)})
                Assert.Equal("g01" & YY & "001", Cur("数据")("编号"))
                ' 大学本科 gives 学历基数 2, 批复日期 gives 台帐年度 "2023", and 考试日期 keeps only the date of
                ' 考试日期及时间.
                TypeIn(GridOf(), "学历", "大学本科", "批复日期", #2023-03-04#, "考试日期及时间", #2024-06-07 09:30#)
                Dim r = Cur("数据")
                Assert.Equal({2, "2023", #2024-06-07#}, {r("学历基数"), r("台帐年度"), r("考试日期")})
                TypeIn(GridOf(), "补正日期", #2021-03-04#, "受理日期", #2022-05-06#, "不予受理日期", #2023-07-08#)
                Assert.Equal({"2021", "2022", "2023"}, {r("补正通知书字"), r("受理通知书字"), r("不予受理字")})
                TypeIn(GridOf(), "批复日期", Nothing, "考试日期及时间", Nothing, "补正日期", Nothing, "受理日期", Nothing, "不予受理日期", Nothing)
                Assert.Equal({Nothing, Nothing, Nothing, Nothing, Nothing}, {r("台帐年度"), r("考试日期"), r("补正通知书字"), r("受理通知书字"), r("不予受理字")})
                ' Clearing 编号 clears all five file-name fields built from it.
                TypeIn(GridOf(), "编号", Nothing)
                Assert.Equal({Nothing, Nothing, Nothing, Nothing, Nothing}, {r("照片"), r("数码身份证"), r("数码学历证"), r("数码职称证"), r("数码证件")})
            End Sub)
    End Sub

    <Fact>
    Public Sub ReportFilingRowsGetBAndTheirOwnCount()
        Run(Sub()
                Start()
                Ribbon("高管业务", "核准制", "准入申请")
                Click("核准制数据", "增加记录")
                Ribbon("高管业务", "报告制", "备案申报")
                Click("报告制数据", "新增")
                ' The 核准制 row takes g…001, yet the 报告制 row is still b…001, so each kind is counted
                ' separately.
                Assert.Equal({"b01" & YY & "001", "报告"}, {Cur("数据")("编号"), Cur("数据")("上报性质")})
            End Sub)
    End Sub

    <Fact>
    Public Sub BranchUpdateRatiosRoundHalfUp()
        Run(Sub()
                Start()
                Ribbon("机构业务", "机构库", "更新方式")
                Click("更新方式", "直接更新")
                AddRow(GridOf("机构更新"), "贷款余额", 100.0, "不良贷款", 12.345, "累放贷款", 8.0, "当年下甩", 1.0)
                ' 12.345 / 100 × 100 is expected as 12.35, the half rounded up; 1 / 8 × 100 gives
                ' 下甩率 12.5.
                Assert.Equal(12.35, Cur("机构更新")("不良率"))
                Assert.Equal(12.5, Cur("机构更新")("下甩率"))
            End Sub)
    End Sub

    <Fact>
    Public Sub SavedRowsComeBackAndInitialisationEmptiesOnSecondYes()
        ' Row counts of the four tables each test step touches.
        Dim counts = Function() {"数据", "机构", "机构库", "高管库"}.Select(Function(t) Foxtable.DataTables(t).DataRows.Count).ToArray()
        Run(Sub()
                Start()
                AddRow(GridOf(), "学历", "研究生", "批复日期", #2023-03-04#)
                TypeIn(GridOf(), "拟任人姓名", "张三")
                Ribbon("机构业务", "申请", "机构设立")
                Click("机构设立", "新增")
                Ribbon("机构业务", "机构库", "机构表")
                Click("机构表", "新增")
                Ribbon("高管业务", "高管库", "高管维护")
                Click("高管维护", "新增")
                Ribbon("系统管理", "数据", "保存数据")
                ' Starting again on the same folder reloads from disk, so only saved rows come
                ' back.
                Start("申请人", Folder)
                Dim r = Foxtable.DataTables("数据").DataRows(0)
                Assert.Equal({"g01" & YY & "001", "张三", 1, #2023-03-04#}, {r("编号"), r("拟任人姓名"), r("学历基数"), r("批复日期")})
                Assert.Equal({1, 1, 1, 1}, counts())
                ' Answering No to the first confirmation leaves every table untouched.
                Answer(No)
                Ribbon("系统管理", "数据", "系统初始化")
                Assert.Equal({1, 1, 1, 1}, counts())
                ' Initialization needs two Yes answers, and the restart proves the emptied tables
                ' were written to disk.
                Answer(Yes, Yes)
                Ribbon("系统管理", "数据", "系统初始化")
                Assert.Equal("系统初始化完成!", Messages.Last())
                Start("申请人", Folder)
                Assert.Equal({0, 0, 0, 0}, counts())
            End Sub)
    End Sub
End Class
