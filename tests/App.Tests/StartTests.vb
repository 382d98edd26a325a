''' <summary>The start, the roles on the ribbon and the users dialog.</summary>
Public Class StartTests

    ''' <summary>
    ''' Walks each tab page of the main window's first TabControl, each GroupBox inside the page's
    ''' first child and each Button inside that box's first child, and returns "page/box/button" for
    ''' every disabled one, so buttons nested at any other depth are not seen.
    ''' </summary>
    Private Shared Function Greyed() As String()
        Dim tabs = Window.Controls.OfType(Of TabControl).First()
        Return (From page In tabs.TabPages.Cast(Of TabPage), box In page.Controls(0).Controls.OfType(Of GroupBox), b In box.Controls(0).Controls.OfType(Of Button)
                Where Not b.Enabled Select page.Name & "/" & box.Name & "/" & b.Name).ToArray()
    End Function

    <Fact>
    Public Sub StartOpensMainFormAndStatusBar()
        Run(Sub()
                Start("申请人")
                Assert.True(Application.OpenForms("主窗口").Visible)
                Dim status = Window.Controls.OfType(Of StatusStrip).First()
                ' The third status item is filled in after the window shows, so messages are
                ' pumped until it has text; after five seconds WaitFor returns false and the
                ' assert fails.
                Assert.True(WaitFor(Function() status.Items(2).Text <> ""))
                Assert.Equal("用户: 申请人    总行数: 0    当前行: 0", status.Items(0).Text)
                Assert.Equal("制作:蓝河科技", status.Items(2).Text)
            End Sub)
    End Sub

    <Theory>
    <InlineData("申请人", "高管业务/核准制/材料初审 高管业务/核准制/许可受理 高管业务/核准制/许可审批 高管业务/报告制/材料初审 高管业务/报告制/许可登记 机构业务/行政许可/材料初审 机构业务/行政许可/许可受理 机构业务/行政许可/许可审批")>
    <InlineData("初审人", "高管业务/核准制/准入申请 高管业务/核准制/许可受理 高管业务/核准制/许可审批 高管业务/报告制/备案申报 高管业务/报告制/许可登记 机构业务/申请/机构设立 机构业务/申请/机构更名 机构业务/申请/机构更址 机构业务/申请/机构终止 机构业务/行政许可/许可受理 机构业务/行政许可/许可审批")>
    <InlineData("许可人", "高管业务/核准制/准入申请 高管业务/核准制/材料初审 高管业务/报告制/备案申报 高管业务/报告制/材料初审 机构业务/申请/机构设立 机构业务/申请/机构更名 机构业务/申请/机构更址 机构业务/申请/机构终止 机构业务/行政许可/材料初审")>
    Public Sub RolesGreyWhatLoadUserSettingNames(user As String, expected As String)
        Run(Sub()
                Start(user)
                ' Both sides are sorted, so only the set of greyed paths is compared; the expected
                ' string is split on single spaces.
                Assert.Equal(expected.Split(" "c).OrderBy(Function(s) s), Greyed().OrderBy(Function(s) s))
                Assert.False(Window.Controls.OfType(Of Label).First().Visible)
            End Sub)
    End Sub

    <Fact>
    Public Sub AddedUserSignsInWithTheRoleOfItsName()
        Run(Sub()
                Start("许可人")
                ' The answer must be queued before the ribbon click, because the users dialog is
                ' modal and blocks that click until the timer answers it.
                Answer(Sub(f)
                           ' 初审人 is deleted and added back next to 访客, so both accounts have just
                           ' been made by this dialog.
                           Find(Of ListBox)(f, "List").SelectedItem = "初审人"
                           Find(Of Button)(f, "删除").PerformClick()
                           Find(Of TextBox)(f, "NameBox").Text = "访客"
                           Find(Of Button)(f, "增加").PerformClick()
                           Find(Of TextBox)(f, "NameBox").Text = "初审人"
                           Find(Of Button)(f, "增加").PerformClick()
                           Find(Of Button)(f, "确定").PerformClick()
                       End Sub)
                Ribbon("系统管理", "系统", "用户管理")
                ' Passing Folder reuses the same project copy, so the sign-in list holds the users
                ' the dialog saved.
                Start("初审人", Folder)
                ' Eleven is the number of greyed paths the 初审人 row of the role test expects.
                Assert.Equal(11, Greyed().Length)
                Start("访客", Folder)
                Assert.All(Window.Controls.OfType(Of TabControl).First().TabPages.Cast(Of TabPage), Sub(p) Assert.False(p.Enabled))
            End Sub)
    End Sub
End Class
