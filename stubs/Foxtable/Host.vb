' Stand-in for the host program itself: it opens a project folder (Project.xml with its users,
' timers, tables, ribbon and forms; rows under Data\), signs a user in, builds the main window with
' the ribbon, a grid of MainTable and a status bar, and calls the project's handlers by name.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Xml.Linq
Imports WF = System.Windows.Forms

Namespace Foxtable

    Public Class Host
        Friend Shared Handlers As Type
        Friend Shared Doc As XDocument
        Friend Shared Window As MainWindow
        Private Shared ReadOnly HandlerAttributes As String() = {"AfterOpenProject", "LoadUserSetting", "Handler", "DataColChanged", "DataRowAdding", "DataRowAdded", "SelectTab", "Click", "Enter", "Validating", "SelectedIndexChanged", "AfterLoad", "AfterClose"}

        ''' <summary>Opens the project folder, signs a user in and returns the main window, or Nothing when no one signs in.</summary>
        Public Shared Function Start(folder As String, handlerType As Type) As WF.Form
            Open(folder, handlerType)
            Dim user = SignInDialog.Ask()
            If user Is Nothing Then Return Nothing
            GlobalProperties.User = user
            Window = New MainWindow(Doc.Root)
            GlobalProperties.MainTable = GlobalProperties.Tables(Doc.Root.@MainTable)
            Raise(Doc.Root.@LoadUserSetting)
            Raise(Doc.Root.@AfterOpenProject)
            Window.Timers.ForEach(Sub(t) t.Start())
            Return Window
        End Function

        Private Shared Sub Open(folder As String, handlerType As Type)
            If Window IsNot Nothing Then Window.Dispose()
            For Each f In GlobalProperties.Forms.Items.Values
                f.Window.Dispose()
            Next
            GlobalProperties.Forms.Items.Clear()
            GlobalProperties.DataTables.Items.Clear()
            GlobalProperties.RibbonTabs.Items.Clear()
            GlobalProperties.Vars.Clear()
            Handlers = handlerType
            GlobalProperties.ProjectPath = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Doc = XDocument.Load(ProjectFile)
            For Each a In Doc.Descendants().Attributes().Where(Function(x) HandlerAttributes.Contains(x.Name.LocalName))
                For Each name In a.Value.Split(","c)
                    If handlerType.GetMethod(name.Trim()) Is Nothing Then Throw New MissingMethodException(handlerType.Name, name)
                Next
            Next
            For Each def In Doc.Root.Elements("Table")
                Dim t As New DataTable(def.@Name) With {.ColChangedHandlers = def.@DataColChanged, .AddingHandler = def.@DataRowAdding, .AddedHandler = def.@DataRowAdded}
                For Each c In def.Elements("Col")
                    t.Base.Columns.Add(c.@Name, System.Type.GetType("System." & c.@Type))
                Next
                GlobalProperties.DataTables.Items(t.Name) = t
                t.Load()
            Next
        End Sub

        Friend Shared ReadOnly Property ProjectFile As String
            Get
                Return GlobalProperties.ProjectPath & "Project.xml"
            End Get
        End Property

        ''' <summary>A Windows path of the code made local.</summary>
        Friend Shared Function LocalPath(p As String) As String
            Return p.Replace("\"c, Path.DirectorySeparatorChar)
        End Function

        ''' <summary>Calls the handlers named (comma-separated) with the event's arguments.</summary>
        Friend Shared Sub Raise(names As String, ParamArray args() As Object)
            If String.IsNullOrEmpty(names) Then Return
            For Each name In names.Split(","c)
                Try
                    Handlers.GetMethod(name.Trim()).Invoke(Nothing, args)
                Catch ex As TargetInvocationException
                    ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
                End Try
            Next
        End Sub

        Friend Shared ReadOnly Property Users As IEnumerable(Of XElement)
            Get
                Return Doc.Root.Element("Users").Elements("User")
            End Get
        End Property
    End Class

    Public Class NamedCollection(Of T)
        Friend ReadOnly Items As New Dictionary(Of String, T)

        Default Public ReadOnly Property Item(name As String) As T
            Get
                Return Items(name)
            End Get
        End Property
    End Class

    ''' <summary>A tab, group or item of the ribbon: Enabled greys its control and what it holds.</summary>
    Public Class RibbonItem
        Friend ReadOnly Control As WF.Control

        Friend Sub New(control As WF.Control)
            Me.Control = control
        End Sub

        Public Property Enabled As Boolean
            Get
                Return Control.Enabled
            End Get
            Set(value As Boolean)
                Control.Enabled = value
            End Set
        End Property
    End Class

    Public Class RibbonGroup
        Inherits RibbonItem
        Public ReadOnly Property Items As New NamedCollection(Of RibbonItem)

        Friend Sub New(box As WF.GroupBox)
            MyBase.New(box)
        End Sub
    End Class

    Public Class RibbonTab
        Inherits RibbonItem
        Public ReadOnly Property Groups As New NamedCollection(Of RibbonGroup)

        Friend Sub New(page As WF.TabPage)
            MyBase.New(page)
        End Sub
    End Class

    ''' <summary>The main window: ribbon, caption and grid of MainTable, status bar, timers.</summary>
    Friend Class MainWindow
        Inherits WF.Form
        Friend ReadOnly Ribbon As New WF.TabControl With {.Dock = WF.DockStyle.Top, .Height = 150}
        Friend ReadOnly Caption As New WF.Label With {.Dock = WF.DockStyle.Top}
        ' No new-row line: Mono's grid fails when a row is added to a source that two grids show. Insert
        ' adds a row to MainTable instead.
        Friend ReadOnly Grid As New WF.DataGridView With {.Dock = WF.DockStyle.Fill, .AllowUserToAddRows = False}
        Friend ReadOnly Messages As WF.ToolStripStatusLabel() = {New WF.ToolStripStatusLabel, New WF.ToolStripStatusLabel, New WF.ToolStripStatusLabel}
        Friend ReadOnly Timers As New List(Of WF.Timer)

        Friend Sub New(root As XElement)
            Text = root.@Name
            Width = 1200
            Height = 700
            Dim status As New WF.StatusStrip
            status.Items.AddRange(Messages)
            Controls.AddRange({Grid, Caption, Ribbon, status})
            For Each tabDef In root.Element("Ribbon").Elements("Tab")
                Dim page As New WF.TabPage(tabDef.@Name) With {.Name = tabDef.@Name, .Tag = tabDef.@SelectTab}
                Dim groups As New WF.FlowLayoutPanel With {.Dock = WF.DockStyle.Fill, .WrapContents = False, .AutoScroll = True}
                page.Controls.Add(groups)
                Dim tab As New RibbonTab(page)
                GlobalProperties.RibbonTabs.Items(page.Name) = tab
                For Each groupDef In tabDef.Elements("Group")
                    Dim box As New WF.GroupBox With {.Name = groupDef.@Name, .Text = groupDef.@Name, .AutoSize = True}
                    Dim items As New WF.FlowLayoutPanel With {.Dock = WF.DockStyle.Fill, .AutoSize = True}
                    box.Controls.Add(items)
                    groups.Controls.Add(box)
                    Dim group As New RibbonGroup(box)
                    tab.Groups.Items(groupDef.@Name) = group
                    For Each itemDef In groupDef.Elements("Item")
                        Dim b As New WF.Button With {.Name = itemDef.@Name, .Text = If(itemDef.@Text, itemDef.@Name), .AutoSize = True}
                        Dim click = itemDef.@Click
                        AddHandler b.Click, Sub() Host.Raise(click, New RibbonButtonEventArgs())
                        items.Controls.Add(b)
                        group.Items.Items(b.Name) = New RibbonItem(b)
                    Next
                Next
                Ribbon.TabPages.Add(page)
            Next
            AddHandler Ribbon.SelectedIndexChanged, Sub() Host.Raise(CStr(Ribbon.SelectedTab.Tag), New RibbonTabEventArgs())
            For Each timerDef In root.Elements("Timer")
                Dim timer As New WF.Timer With {.Interval = CInt(timerDef.@Interval)}
                Dim handler = timerDef.@Handler
                AddHandler timer.Tick, Sub() Host.Raise(handler)
                Timers.Add(timer)
            Next
            AddHandler Activated, Sub() GlobalProperties.CurrentTable = GlobalProperties.MainTable
            AddHandler Grid.KeyDown, Sub(s, e) If e.KeyCode = WF.Keys.Insert Then GlobalProperties.MainTable.AddNew()
        End Sub

        Friend Sub ShowTable(t As Table)
            Grid.DataSource = t.Source
            t.Follow(Grid)
            Caption.Text = t.Name
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Timers.ForEach(Sub(t) t.Dispose())
            MyBase.Dispose(disposing)
        End Sub
    End Class

    ''' <summary>Lists the project's users; the one chosen signs in.</summary>
    Friend Class SignInDialog
        Inherits WF.Form
        Friend ReadOnly List As New WF.ListBox With {.Dock = WF.DockStyle.Fill}

        Friend Sub New()
            Text = "登录"
            Dim ok As New WF.Button With {.Text = "确定", .Dock = WF.DockStyle.Bottom, .DialogResult = WF.DialogResult.OK}
            AcceptButton = ok
            Controls.AddRange({List, ok})
            List.Items.AddRange(Host.Users.Select(Function(u) u.@Name).ToArray())
            If List.Items.Count > 0 Then List.SelectedIndex = 0
        End Sub

        Friend Shared Function Ask() As User
            Using d As New SignInDialog
                If d.ShowDialog() <> WF.DialogResult.OK OrElse d.List.SelectedItem Is Nothing Then Return Nothing
                Dim def = Host.Users.First(Function(u) u.@Name = CStr(d.List.SelectedItem))
                Return New User With {.Name = def.@Name, .Type = CInt(def.@Type)}
            End Using
        End Function
    End Class

    ''' <summary>Adds, renames and removes the project's users and sets their type; 确定 saves Project.xml.</summary>
    Friend Class UsersDialog
        Inherits WF.Form
        Friend ReadOnly List As New WF.ListBox With {.Name = "List", .Dock = WF.DockStyle.Fill}
        Friend ReadOnly NameBox As New WF.TextBox With {.Name = "NameBox"}
        Friend ReadOnly TypeBox As New WF.NumericUpDown With {.Name = "TypeBox", .Maximum = 9}
        Private ReadOnly Users As New XElement(Host.Doc.Root.Element("Users"))

        Friend Sub New()
            Text = "用户管理"
            Dim panel As New WF.FlowLayoutPanel With {.Dock = WF.DockStyle.Bottom, .AutoSize = True}
            panel.Controls.AddRange({NameBox, TypeBox, Command("增加", AddressOf AddUser), Command("改名", AddressOf ChangeUser), Command("删除", AddressOf RemoveUser), Command("确定", AddressOf SaveUsers)})
            Controls.AddRange({List, panel})
            AddHandler List.SelectedIndexChanged, Sub()
                                                      If Selected Is Nothing Then Return
                                                      NameBox.Text = Selected.@Name
                                                      TypeBox.Value = CInt(Selected.@Type)
                                                  End Sub
            ShowUsers()
        End Sub

        Private Function Command(text As String, action As Action) As WF.Button
            Dim b As New WF.Button With {.Text = text, .Name = text}
            AddHandler b.Click, Sub() action()
            Return b
        End Function

        Private ReadOnly Property Selected As XElement
            Get
                If List.SelectedIndex < 0 Then Return Nothing
                Return Users.Elements("User")(List.SelectedIndex)
            End Get
        End Property

        Private Sub ShowUsers()
            List.Items.Clear()
            List.Items.AddRange(Users.Elements("User").Select(Function(u) u.@Name).ToArray())
        End Sub

        Private Sub AddUser()
            If NameBox.Text = "" Then Return
            Users.Add(New XElement("User", New XAttribute("Name", NameBox.Text), New XAttribute("Type", CInt(TypeBox.Value))))
            ShowUsers()
        End Sub

        Private Sub ChangeUser()
            If Selected Is Nothing OrElse NameBox.Text = "" Then Return
            Selected.@Name = NameBox.Text
            Selected.@Type = CInt(TypeBox.Value).ToString()
            ShowUsers()
        End Sub

        Private Sub RemoveUser()
            If Selected Is Nothing Then Return
            Selected.Remove()
            ShowUsers()
        End Sub

        Private Sub SaveUsers()
            Host.Doc.Root.Element("Users").ReplaceWith(Users)
            Host.Doc.Save(Host.ProjectFile)
            Close()
        End Sub
    End Class

End Namespace
