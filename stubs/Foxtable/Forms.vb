' Stand-in for the host program's project forms (Foxtable.Form, Foxtable.WinForm): each form of
' Project.xml is a plain Windows Forms window with the grid of its table and its named controls, whose
' events raise the project's handlers.
Imports System.Xml.Linq
Imports WF = System.Windows.Forms

Namespace Foxtable

    Public Class FormCollection
        Friend ReadOnly Items As New Dictionary(Of String, Form)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>The project's form of that name, built on first use, open or not.</summary>
        Default Public ReadOnly Property Item(name As String) As Form
            Get
                If Not Items.ContainsKey(name) Then
                    Dim def = Host.Doc.Root.Elements("Form").FirstOrDefault(Function(f) String.Equals(f.@Name, name, StringComparison.OrdinalIgnoreCase))
                    If def Is Nothing Then Throw New KeyNotFoundException("没有窗口: " & name)
                    Items(name) = New Form(def)
                End If
                Return Items(name)
            End Get
        End Property
    End Class

    Public Class Form
        Friend ReadOnly Def As XElement
        Friend ReadOnly Window As New WF.Form With {.Width = 900, .Height = 600}
        Friend ReadOnly Table As Table
        Private ReadOnly Named As New Dictionary(Of String, WF.Control)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(def As XElement)
            Me.Def = def
            Window.Text = def.@Name
            Window.Name = def.@Name
            Dim panel As New WF.FlowLayoutPanel With {.Dock = WF.DockStyle.Fill, .AutoScroll = True}
            Window.Controls.Add(panel)
            If def.@Table IsNot Nothing Then
                Table = GlobalProperties.Tables(def.@Table)
                ' Rows are added through the forms' own buttons or the Insert key: Mono's grid fails when a
                ' row is added on its new-row line to a source that two grids show.
                Dim grid As New WF.DataGridView With {.Name = "Table1", .Dock = WF.DockStyle.Top, .Height = 250, .TabIndex = 0, .AllowUserToAddRows = False, .DataSource = Table.Source}
                AddHandler grid.KeyDown, Sub(s, e) If e.KeyCode = WF.Keys.Insert Then Table.AddNew()
                Table.Follow(grid)
                Window.Controls.Add(grid)
                panel.TabIndex = 1
            End If
            For Each c In def.Elements()
                Dim ctl As WF.Control
                Select Case c.Name.LocalName
                    Case "TextBox" : ctl = If(c.@Multiline = "true", New WinForm.TextBox With {.Multiline = True, .Width = 300, .Height = 160}, New WinForm.TextBox)
                    Case "ComboBox" : ctl = New WinForm.ComboBox With {.RowsOf = c.@Rows, .Shows = c.@Shows, .ComboList = c.@List}
                    Case Else : ctl = New WF.Button With {.Text = If(c.@Text, c.@Name), .AutoSize = True}
                End Select
                ctl.Name = c.@Name
                If Not TypeOf ctl Is WF.Button Then panel.Controls.Add(New WF.Label With {.Text = If(c.@Field, c.@Name), .AutoSize = True})
                panel.Controls.Add(ctl)
                Named(ctl.Name) = ctl
                ' Bound first, so that a pick is in its column before the control's own handlers run.
                If c.@Field IsNot Nothing Then Bind(ctl, c.@Field)
                Dim click = c.@Click, enter = c.@Enter, validating = c.@Validating, changed = c.@SelectedIndexChanged
                If click IsNot Nothing Then AddHandler ctl.Click, Sub() Host.Raise(click, New ControlEventArgs(Me, ctl))
                If enter IsNot Nothing Then AddHandler ctl.Enter, Sub() Host.Raise(enter, New ControlEventArgs(Me, ctl))
                If changed IsNot Nothing Then AddHandler CType(ctl, WF.ComboBox).SelectedIndexChanged, Sub() Host.Raise(changed, New ControlEventArgs(Me, ctl))
                If validating IsNot Nothing Then
                    AddHandler ctl.Validating, Sub(s, e)
                                                   Dim args As New ControlEventArgs(Me, ctl)
                                                   Host.Raise(validating, args)
                                                   e.Cancel = args.Cancel
                                               End Sub
                End If
            Next
            AddHandler Window.Activated, Sub() If Table IsNot Nothing Then GlobalProperties.CurrentTable = Table
            AddHandler Window.FormClosing, Sub(s, e)
                                               If e.CloseReason <> WF.CloseReason.UserClosing Then Return
                                               e.Cancel = True
                                               Close()
                                           End Sub
        End Sub

        ''' <summary>The box shows its column of the current row; a pick, or a new value when the box is left, is written back.</summary>
        Private Sub Bind(box As WF.Control, field As String)
            box.Tag = field
            AddHandler Table.Source.PositionChanged, Sub() ShowField(box)
            AddHandler Table.Source.ListChanged, Sub() ShowField(box)
            AddHandler box.Validated, Sub() Store(box)
            If TypeOf box Is WF.ComboBox Then AddHandler CType(box, WF.ComboBox).SelectedIndexChanged, Sub() If Not Showing Then Store(box)
        End Sub

        Private Sub Store(box As WF.Control)
            Dim field = CStr(box.Tag)
            If Table.Current IsNot Nothing AndAlso CStr(If(Table.Current(field), "")) <> box.Text Then Table.Current(field) = box.Text
        End Sub

        ''' <summary>True while the form itself puts values in its boxes, which are no picks.</summary>
        Private Showing As Boolean

        Private Sub ShowField(box As WF.Control)
            Showing = True
            box.Text = If(Table.Current Is Nothing, "", CStr(If(Table.Current(CStr(box.Tag)), "")))
            Showing = False
        End Sub

        ''' <summary>The control of that name, whatever the case of its letters.</summary>
        Public ReadOnly Property Controls(name As String) As Object
            Get
                Return Named(name)
            End Get
        End Property

        ''' <summary>Shows the form, at (x, y) when given (kept on the screen), then raises AfterLoad.</summary>
        Public Sub Open(Optional x As Integer = -1, Optional y As Integer = -1)
            If Table IsNot Nothing Then GlobalProperties.CurrentTable = Table
            If Window.Visible Then
                Window.Activate()
                Return
            End If
            If x >= 0 AndAlso y >= 0 Then
                Dim screen = WF.Screen.PrimaryScreen.WorkingArea
                Window.StartPosition = WF.FormStartPosition.Manual
                Window.Location = New Drawing.Point(Math.Min(x, screen.Right - Window.Width), Math.Min(y, screen.Bottom - Window.Height))
            End If
            Showing = True
            For Each combo In Named.Values.OfType(Of WinForm.ComboBox)()
                combo.LoadRows()
            Next
            Showing = False
            For Each box In Named.Values.Where(Function(c) c.Tag IsNot Nothing)
                ShowField(box)
            Next
            Window.Show()
            Host.Raise(Def.@AfterLoad, New FormEventArgs(Me))
        End Sub

        ''' <summary>Hides the form, then raises AfterClose; what was typed or picked in unbound boxes is cleared, as the host builds the form anew at its next Open.</summary>
        Public Sub Close()
            If Not Window.Visible Then Return
            Window.Hide()
            Host.Raise(Def.@AfterClose, New FormEventArgs(Me))
            For Each typed In Named.Values.Where(Function(c) (TypeOf c Is WinForm.TextBox OrElse TypeOf c Is WinForm.ComboBox) AndAlso c.Tag Is Nothing)
                If TypeOf typed Is WF.ComboBox Then CType(typed, WF.ComboBox).SelectedIndex = -1
                typed.Text = ""
            Next
        End Sub
    End Class

    Namespace WinForm

        Public Class TextBox
            Inherits WF.TextBox

            ''' <summary>The text, or Nothing when the box is empty.</summary>
            Public Property Value As Object
                Get
                    Return If(Text = "", Nothing, Text)
                End Get
                Set(value As Object)
                    Text = If(value Is Nothing, "", CStr(value))
                End Set
            End Property
        End Class

        Public Class ComboBox
            Inherits WF.ComboBox
            Friend RowsOf As String
            Friend Shows As String
            Private Rows As New List(Of DataRow)

            Public Property Value As Object
                Get
                    Return If(Text = "", Nothing, Text)
                End Get
                Set(value As Object)
                    Text = If(value Is Nothing, "", CStr(value))
                End Set
            End Property

            ''' <summary>The list, its items separated by "|".</summary>
            Public Property ComboList As String
                Get
                    Return String.Join("|", Items.Cast(Of Object))
                End Get
                Set(value As String)
                    Dim keep = Text
                    Items.Clear()
                    If value <> "" Then Items.AddRange(value.Split("|"c))
                    Text = keep
                End Set
            End Property

            ''' <summary>The chosen row of the table the list shows, or Nothing.</summary>
            Public Shadows ReadOnly Property SelectedItem As Object
                Get
                    If SelectedIndex < 0 OrElse SelectedIndex >= Rows.Count Then Return Nothing
                    Return Rows(SelectedIndex)
                End Get
            End Property

            Friend Sub LoadRows()
                If RowsOf Is Nothing Then Return
                Rows = GlobalProperties.DataTables(RowsOf).DataRows.ToList()
                Dim keep = Text
                Items.Clear()
                Items.AddRange(Rows.Select(Function(r) CStr(If(r(Shows), ""))).ToArray())
                Text = keep
            End Sub
        End Class

    End Namespace

End Namespace
