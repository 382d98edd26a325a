' Sets up the interface once a user has signed in: the main form opens, ribbon tabs, groups and
' items are disabled according to the account name, and a timer routine keeps the status bar in
' step with the current table. The routines share only the host's GlobalProperties and RibbonMenu
' state. Option Compare Text makes every user-name comparison below case-insensitive.
Option Compare Text
Imports Foxtable

Partial Public Module UserCode

    '自动打开主窗口
    Sub AfterOpenProject()
        ' Any account whose Type is not 0 has table captions hidden; Type 0 keeps them as they
        ' are.
        If GlobalProperties.User.Type <> 0 Then
            GlobalProperties.TableCaptionVisible = False
        End If
        GlobalProperties.Forms("主窗口").Open()

    End Sub

    '权限
    Sub LoadUserSetting()
        '不同用户调用不同ribbon
        If GlobalProperties.User.Name = "申请人" Then
            '隐藏申请人不能使用的选项卡
            GlobalProperties.RibbonTabs("高管业务").Groups("核准制").Items("材料初审").Enabled = False
            GlobalProperties.RibbonTabs("高管业务").Groups("核准制").Items("许可受理").Enabled = False
            GlobalProperties.RibbonTabs("高管业务").Groups("核准制").Items("许可审批").Enabled = False
            GlobalProperties.RibbonTabs("高管业务").Groups("报告制").Items("许可登记").Enabled = False
            GlobalProperties.RibbonTabs("高管业务").Groups("报告制").Items("材料初审").Enabled = False
            '隐藏整个行政许可选项卡
            GlobalProperties.RibbonTabs("机构业务").Groups("行政许可").Enabled = False
        End If
        '初审人账户
        If GlobalProperties.User.Name = "初审人" Then
            ' The three name checks are separate If blocks, but a name can match only one of them,
            ' so only one set of items is disabled.
            GlobalProperties.RibbonTabs("高管业务").Groups("核准制").Items("准入申请").Enabled = False
            GlobalProperties.RibbonTabs("高管业务").Groups("核准制").Items("许可受理").Enabled = False
            GlobalProperties.RibbonTabs("高管业务").Groups("核准制").Items("许可审批").Enabled = False
            GlobalProperties.RibbonTabs("高管业务").Groups("报告制").Items("备案申报").Enabled = False
            GlobalProperties.RibbonTabs("高管业务").Groups("报告制").Items("许可登记").Enabled = False
            GlobalProperties.RibbonTabs("机构业务").Groups("行政许可").Items("许可审批").Enabled = False
            GlobalProperties.RibbonTabs("机构业务").Groups("行政许可").Items("许可受理").Enabled = False
            GlobalProperties.RibbonTabs("机构业务").Groups("申请").Enabled = False

        End If
        '许可人账户
        If GlobalProperties.User.Name = "许可人" Then
            GlobalProperties.RibbonTabs("高管业务").Groups("核准制").Items("准入申请").Enabled = False
            GlobalProperties.RibbonTabs("高管业务").Groups("核准制").Items("材料初审").Enabled = False
            GlobalProperties.RibbonTabs("高管业务").Groups("报告制").Items("备案申报").Enabled = False
            GlobalProperties.RibbonTabs("高管业务").Groups("报告制").Items("材料初审").Enabled = False
            GlobalProperties.RibbonTabs("机构业务").Groups("行政许可").Items("材料初审").Enabled = False
            ' As for 初审人, the whole 申请 group is disabled rather than single items.
            GlobalProperties.RibbonTabs("机构业务").Groups("申请").Enabled = False
        End If
        '除申请人、初审人、许可人账户外，隐藏所有选项卡
        If GlobalProperties.User.Name <> "许可人" And GlobalProperties.User.Name <> "申请人" And GlobalProperties.User.Name <> "初审人" Then
            ' Reached by every other name, including an empty one, and these lines disable the
            ' three tabs themselves rather than their items.
            GlobalProperties.RibbonTabs("高管业务").Enabled = False
            GlobalProperties.RibbonTabs("机构业务").Enabled = False
            GlobalProperties.RibbonTabs("系统管理").Enabled = False
        End If


    End Sub

    ''' <summary>
    ''' For example, a 25-row current table positioned on its first row gives "用户: 申请人    总行数: 25
    ''' 当前行: 1".
    ''' </summary>
    Sub Timer_计划1()
        'OnTimer事件代码(此行代码不可删除)

        '状态栏内容更新
        Dim Text As String '创建一个变量Text，类型为String
        With GlobalProperties.CurrentTable '使用当前表

            Text = "用户: " & GlobalProperties.User.Name '　将用户名赋予Text。&是连接字符串的意思
            Text += "    总行数: "
            ' Position counts from 0, hence the +1 for display.
            Text += .Rows.Count & "    当前行: " & (.Position + 1) '将行数和当前行号转换为字符串后，连到Text后面
        End With
        RibbonMenu.StatusBar.Message1 = Text 'Message1是状态栏上的第一个内容，显示文本Text
        RibbonMenu.StatusBar.Message3 = "制作:蓝河科技"

    End Sub
End Module
