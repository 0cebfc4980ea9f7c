Imports System.IO
Imports System.Reflection

''' <summary>
''' Drives the program's windows as a person would: each queued step waits for a window with the
''' given title and then acts on it. A Windows Forms timer runs the steps, since its ticks go on
''' inside the modal loops of ShowDialog and MessageBox.Show.
''' </summary>
Public Module Ui
    Private ReadOnly Steps As New Queue(Of KeyValuePair(Of String, Action(Of Form)))
    Private WithEvents StepTimer As New Timer With {.Interval = 50}
    Private LastProgress As Date
    Private Candidate As Form
    Private CandidateSince As Date
    Public ReadOnly Property Unanswered As New List(Of String)
    ''' <summary>The text of each window that Click answered, in order.</summary>
    Public ReadOnly Property Messages As New List(Of String)

    ''' <summary>Queues an action for the next window titled <paramref name="title"/>.</summary>
    Public Sub OnWindow(title As String, act As Action(Of Form))
        Steps.Enqueue(New KeyValuePair(Of String, Action(Of Form))(title, act))
        LastProgress = Date.UtcNow
        StepTimer.Start()
    End Sub

    ''' <summary>Queues a click on the button with this text in the window with this title.</summary>
    Public Sub Click(title As String, buttonText As String)
        OnWindow(title, Sub(f)
                            ' Mono's message box draws its text, which it keeps in a private field.
                            Dim text = f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                            Messages.Add(If(text IsNot Nothing, CStr(text.GetValue(f)), String.Join(" ", All(Of Label)(f).Select(Function(l) l.Text))))
                            Find(Of Button)(f, buttonText).PerformClick()
                        End Sub)
    End Sub

    ''' <summary>Answers the open or save file dialog with this title with a full path.</summary>
    Public Sub ChooseFile(title As String, path As String)
        OnWindow(title, Sub(f)
                            All(Of ComboBox)(f).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = path
                            All(Of Button)(f).First(Function(b) b.Text = "Open" OrElse b.Text = "Save").PerformClick()
                        End Sub)
    End Sub

    Public ReadOnly Property Pending As Integer
        Get
            Return Steps.Count
        End Get
    End Property

    Private Sub OnTick(sender As Object, e As EventArgs) Handles StepTimer.Tick
        Dim open = Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible).ToList()
        If Steps.Count > 0 Then
            Dim target = open.LastOrDefault(Function(f) f.Text = Steps.Peek().Key)
            If target IsNot Nothing Then
                ' A window is answered once it has been up a moment, when its modal loop runs.
                If target IsNot Candidate Then
                    Candidate = target
                    CandidateSince = Date.UtcNow
                End If
                If (Date.UtcNow - CandidateSince).TotalMilliseconds < 150 Then Return
                Candidate = Nothing
                Dim [step] = Steps.Dequeue()
                LastProgress = Date.UtcNow
                ' Posted, so this tick ends first and the next ticks can answer the windows the
                ' action opens.
                target.BeginInvoke(New MethodInvoker(Sub()
                                                         Try
                                                             [step].Value.Invoke(target)
                                                         Catch ex As Exception
                                                             Unanswered.Add(target.Text & ": " & ex.Message)
                                                         End Try
                                                     End Sub))
                Return
            End If
        End If
        ' A window that no step answers would block the test for ever: note it and close it.
        If (Date.UtcNow - LastProgress).TotalSeconds > 15 AndAlso open.Count > 0 Then
            Dim last = open.Last()
            Unanswered.Add(last.Text & ": " & String.Join(" | ", All(Of Label)(last).Select(Function(l) l.Text)))
            LastProgress = Date.UtcNow
            last.Close()
        End If
    End Sub

    ''' <summary>Runs the message loop until the condition holds, at most for the given seconds.</summary>
    Public Function WaitUntil(condition As Func(Of Boolean), Optional seconds As Integer = 30) As Boolean
        Dim deadline = Date.UtcNow.AddSeconds(seconds)
        While Not condition()
            If Date.UtcNow > deadline Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return True
    End Function

    ''' <summary>
    ''' Application.Exit may leave a quit message that would end the next modal loop of the tests: a
    ''' throwaway modal window takes it, or closes itself when there is none.
    ''' </summary>
    Public Sub TakeQuitMessage()
        Using f As New Form With {.ShowInTaskbar = False, .Text = "quit"}, closer As New Timer With {.Interval = 300}
            AddHandler closer.Tick, Sub() f.Close()
            closer.Start()
            f.ShowDialog()
        End Using
    End Sub

    Public Sub Reset()
        Steps.Clear()
        Unanswered.Clear()
        Messages.Clear()
        For Each f In Application.OpenForms.Cast(Of Form)().ToList()
            f.Close()
        Next
    End Sub

    Public Function All(Of T As Control)(root As Control) As List(Of T)
        Dim found As New List(Of T)
        For Each c As Control In root.Controls
            If TypeOf c Is T Then found.Add(DirectCast(c, T))
            found.AddRange(All(Of T)(c))
        Next
        Return found
    End Function

    ''' <summary>The first control of this type with this text (any text when Nothing).</summary>
    Public Function Find(Of T As Control)(root As Control, Optional text As String = Nothing) As T
        Dim hit = All(Of T)(root).FirstOrDefault(Function(c) text Is Nothing OrElse c.Text = text)
        If hit Is Nothing Then Throw New InvalidOperationException($"No {GetType(T).Name} '{text}' in '{root.Text}'")
        Return hit
    End Function

    ''' <summary>A menu item of the form's main menu, at any depth, by its text.</summary>
    Public Function MenuItem(form As Form, text As String) As ToolStripMenuItem
        Dim search As Func(Of ToolStripItemCollection, ToolStripMenuItem) =
            Function(items)
                For Each item In items.OfType(Of ToolStripMenuItem)()
                    If item.Text = text Then Return item
                    Dim inner = search(item.DropDownItems)
                    If inner IsNot Nothing Then Return inner
                Next
                Return Nothing
            End Function
        Return search(form.MainMenuStrip.Items)
    End Function

    ''' <summary>Reads a private field of a form, such as one of its text boxes.</summary>
    Public Function Field(Of T)(owner As Object, name As String) As T
        Dim info = owner.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
        Return DirectCast(info.GetValue(owner), T)
    End Function

    ''' <summary>Calls a private method of a form, as its menu item or button handler would.</summary>
    Public Function Invoke(owner As Object, name As String, ParamArray args As Object()) As Object
        Dim info = owner.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public)
        Return info.Invoke(owner, args)
    End Function

    ''' <summary>Empties the data folder that Storage uses, so each test starts as a first run.</summary>
    Public Sub ClearData()
        Dim folder = Storage.GetAppDataFolder()
        For Each f In Directory.GetFiles(folder)
            File.Delete(f)
        Next
        For Each d In Directory.GetDirectories(folder)
            Directory.Delete(d, True)
        Next
    End Sub
End Module

''' <summary>Points the data folder at a fresh temporary folder before Storage is first used.</summary>
<SetUpFixture>
Public Class DataFolderSetup
    <OneTimeSetUp>
    Public Sub UseTemporaryDataFolder()
        Dim folder = Path.Combine(Path.GetTempPath(), "sbt-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", folder)
    End Sub
End Class

''' <summary>Base of every test class: empty data, no queued steps, no windows left open.</summary>
Public MustInherit Class UiTest
    <SetUp>
    Public Sub StartClean()
        Ui.Reset()
        Ui.ClearData()
        UiTheme.SetTheme(UiTheme.AppTheme.Light)
    End Sub

    ''' <summary>Saves the data and shows the main window on it, as Program does after the gate.</summary>
    Protected Shared Function OpenMain(data As TrackerData) As MainForm
        Storage.Save(data)
        Dim main As New MainForm()
        main.Show()
        Return main
    End Function

    ''' <summary>
    ''' Opens the main window as Program.Main does after the licence gate, with the start-up update
    ''' check answered No.
    ''' </summary>
    Protected Shared Function OpenMainAfterStart(data As TrackerData) As MainForm
        StandIn.SetRelease("99.0.0", {1})
        UpdateService.StartupCheckRequested = True
        Ui.Click("Update available", "No")
        Dim main = OpenMain(data)
        Assert.That(Ui.WaitUntil(Function() Ui.Pending = 0), [Is].True)
        Return main
    End Function

    ''' <summary>A saved account with all four credentials.</summary>
    Protected Shared Function NewAccount(displayName As String, Optional platform As Platform = Platform.Steam) As Account
        Return New Account(platform, displayName.ToLowerInvariant() & "@example.com", displayName) With {
            .PlatformPassword = displayName & "-pass", .ActivisionEmail = displayName.ToLowerInvariant() & "@atvi.example",
            .ActivisionPassword = displayName & "-atvi"}
    End Function

    Private WindowManager As Process

    ''' <summary>Runs a window manager (Debian's openbox) on the display until the test ends, as on a desktop.</summary>
    Protected Sub StartWindowManager()
        WindowManager = Process.Start("openbox")
        Threading.Thread.Sleep(1000)
    End Sub

    <TearDown>
    Public Sub CheckSteps()
        Dim pending = Ui.Pending
        Dim unanswered = String.Join("; ", Ui.Unanswered)
        Ui.Reset()
        If WindowManager IsNot Nothing Then
            WindowManager.Kill()
            WindowManager.WaitForExit()
            WindowManager = Nothing
        End If
        Assert.That(unanswered, [Is].Empty, "windows no step answered, or steps that failed")
        Assert.That(pending, [Is].EqualTo(0), "steps never reached")
    End Sub
End Class
