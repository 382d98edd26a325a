Imports System.Collections.Concurrent
Imports System.IO
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helpers: runs each test body on one UI thread, starts the program on a copy of the project the
''' way App.exe does, and answers the dialogs the program shows (message boxes, file dialogs, sign-in).
''' </summary>
Public Module Ui
    Private ReadOnly Work As New BlockingCollection(Of Action)
    Private ReadOnly UiThread As Thread = StartThread()
    Private ReadOnly Answers As New Queue(Of Action(Of Form))
    Private ReadOnly Seen As New HashSet(Of Form)
    Private Pump As Windows.Forms.Timer
    Private AnswerFailure As Exception

    ''' <summary>The text of every message box shown since the session started, in order.</summary>
    Public ReadOnly Messages As New List(Of String)
    Public Folder As String
    Public Window As Form

    Private Function StartThread() As Thread
        Dim t As New Thread(Sub()
                                For Each a In Work.GetConsumingEnumerable()
                                    a()
                                Next
                            End Sub) With {.IsBackground = True}
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        Return t
    End Function

    ''' <summary>Runs the body on the UI thread and rethrows what it throws.</summary>
    Public Sub Run(body As Action)
        Dim failure As Exception = Nothing
        Using done As New ManualResetEventSlim
            Work.Add(Sub()
                         Try
                             AnswerFailure = Nothing
                             body()
                             If AnswerFailure IsNot Nothing Then Throw AnswerFailure
                         Catch ex As Exception
                             failure = ex
                         End Try
                         done.Set()
                     End Sub)
            done.Wait()
        End Using
        If failure IsNot Nothing Then ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    ''' <summary>Copies the project to a new folder and starts it through the program's start, signed in as the user.</summary>
    Public Sub Start(Optional user As String = "申请人", Optional folder As String = Nothing)
        If folder Is Nothing Then
            folder = Path.Combine(Path.GetTempPath(), "app-test-" & Guid.NewGuid().ToString("N"))
            CopyDir(ProjectSource(), folder)
        End If
        Ui.Folder = folder
        ' The file dialogs fall back to the desktop folder when the one they remember is gone.
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))
        Answers.Clear()
        Messages.Clear()
        Seen.Clear()
        Answer(SignIn(user))
        Window = Foxtable.Host.Start(folder, GetType(UserCode))
        Window.Show()
    End Sub

    Private Function ProjectSource() As String
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(dir, "App", "Project"))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return Path.Combine(dir, "App", "Project")
    End Function

    Private Sub CopyDir(src As String, dst As String)
        Directory.CreateDirectory(dst)
        For Each f In Directory.GetFiles(src)
            File.Copy(f, Path.Combine(dst, Path.GetFileName(f)))
        Next
        For Each d In Directory.GetDirectories(src)
            CopyDir(d, Path.Combine(dst, Path.GetFileName(d)))
        Next
    End Sub

    ''' <summary>Queues answers for the next dialogs, in the order they will show.</summary>
    Public Sub Answer(ParamArray acts() As Action(Of Form))
        If Pump Is Nothing Then
            Pump = New Windows.Forms.Timer With {.Interval = 50}
            AddHandler Pump.Tick, AddressOf Answering
            Pump.Start()
        End If
        For Each a In acts
            Answers.Enqueue(a)
        Next
    End Sub

    Private Sub Answering(sender As Object, e As EventArgs)
        For Each f In Application.OpenForms.Cast(Of Form).ToList()
            If Not f.Modal OrElse Not f.Visible OrElse Seen.Contains(f) Then Continue For
            Seen.Add(f)
            Dim field = f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
            If field IsNot Nothing Then Messages.Add(CStr(field.GetValue(f)))
            If Answers.Count > 0 Then
                Try
                    Answers.Dequeue()(f)
                Catch ex As Exception
                    AnswerFailure = ex
                    f.DialogResult = DialogResult.Cancel
                End Try
            Else
                f.DialogResult = DialogResult.Cancel
            End If
        Next
    End Sub

    Public ReadOnly Yes As Action(Of Form) = Sub(f) f.DialogResult = DialogResult.Yes
    Public ReadOnly No As Action(Of Form) = Sub(f) f.DialogResult = DialogResult.No
    Public ReadOnly OK As Action(Of Form) = Sub(f) f.DialogResult = DialogResult.OK

    Public Function SignIn(user As String) As Action(Of Form)
        Return Sub(f)
                   Dim list = f.Controls.OfType(Of ListBox).First()
                   Assert.Contains(user, list.Items.Cast(Of String))
                   list.SelectedItem = user
                   f.DialogResult = DialogResult.OK
               End Sub
    End Function

    ''' <summary>Types the file name into an open or save dialog and presses its button.</summary>
    Public Function FileName(name As String) As Action(Of Form)
        Return Sub(f)
                   Dim dialog = f.GetType().GetField("owner", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f)
                   Dim t = GetType(FileDialog)
                   CType(t.GetField("fileNameComboBox", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(dialog), ComboBox).Text = name
                   CType(t.GetField("openSaveButton", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(dialog), Button).PerformClick()
               End Sub
    End Function

    ''' <summary>Lets the windows run until the condition holds, at most the given seconds.</summary>
    Public Function WaitFor(condition As Func(Of Boolean), Optional seconds As Double = 5) As Boolean
        Dim until = Date.Now.AddSeconds(seconds)
        While Not condition() AndAlso Date.Now < until
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        Return condition()
    End Function

    ''' <summary>The control of that name on the window (searched through all its children).</summary>
    Public Function Find(Of T As Control)(parent As Control, name As String) As T
        Return CType(parent.Controls.Find(name, True).OfType(Of T).First(), T)
    End Function

    ''' <summary>The binding source behind the grid of the main window, or of the open project form.</summary>
    Public Function GridOf(Optional form As String = Nothing) As BindingSource
        Dim owner As Control = If(form Is Nothing, Window, Application.OpenForms(form))
        Return CType(owner.Controls.OfType(Of DataGridView).First().DataSource, BindingSource)
    End Function

    ''' <summary>Adds a row in the grid, then types the values (column, value, column, value...) into it.</summary>
    Public Sub AddRow(grid As BindingSource, ParamArray values() As Object)
        grid.CurrencyManager.AddNew() ' as the grid does: the new row becomes current
        TypeIn(grid, values)
    End Sub

    ''' <summary>Types the values (column, value, ...) into the grid's current row.</summary>
    Public Sub TypeIn(grid As BindingSource, ParamArray values() As Object)
        Dim row = CType(grid.Current, DataRowView)
        For i = 0 To values.Length - 1 Step 2
            row(CStr(values(i))) = If(values(i + 1), DBNull.Value)
        Next
        grid.EndEdit()
    End Sub

    ''' <summary>Picks the item from the drop-down list of the project form's box, as a user does.</summary>
    Public Sub Pick(form As String, box As String, item As String)
        Dim combo = CType(Foxtable.Forms(form).Controls(box), ComboBox)
        combo.SelectedIndex = combo.Items.IndexOf(item)
    End Sub

    ''' <summary>Clicks the button of that name on the project form, as a user does.</summary>
    Public Sub Click(form As String, button As String)
        CType(Foxtable.Forms(form).Controls(button), Button).PerformClick()
    End Sub

    ''' <summary>Selects the ribbon tab and clicks its item group › item.</summary>
    Public Sub Ribbon(tab As String, group As String, item As String)
        Dim page = Find(Of TabPage)(Window, tab)
        CType(page.Parent, TabControl).SelectedTab = page
        Find(Of Button)(Find(Of GroupBox)(page, group), item).PerformClick()
    End Sub
End Module
