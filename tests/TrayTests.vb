Imports System.IO
Imports System.Reflection
Imports System.ServiceProcess

''' <summary>
''' The jobs of the tray program, run against the service control manager's stand-in (stubs/),
''' whose service folder each test gets new. One class, so the tests run one at a time.
''' </summary>
Public Class TrayTests
    Implements IDisposable

    ''' <summary>
    ''' Path of the state file for the service named TekTape, in a folder made new for each test;
    ''' every ServiceController for that name reads and writes this file, including those in a
    ''' TTManager.exe process started by RunProgram.
    ''' </summary>
    Private ReadOnly ServiceFile As String

    Public Sub New()
        ' The folder name carries a GUID in "N" form (32 hex digits, no dashes), so each test
        ' starts with no service file, which means no service is installed until SetService writes
        ' one.
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "ttmanager-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sFolder)
        ' The variable is set for the whole process, so StateFile resolves the service here both
        ' in this process and in the processes that RunProgram starts.
        Environment.SetEnvironmentVariable("SCM_STUB_DIR", sFolder)
        ServiceFile = Path.Combine(sFolder, "TekTape")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deletes the folder recursively, service file included; the folder is recovered from
        ' ServiceFile because it is not kept in a field of its own.
        Directory.Delete(Path.GetDirectoryName(ServiceFile), True)
    End Sub

    ''' <summary>
    ''' Writes the enum name, such as "Running", which is the text that Refresh trims and parses
    ''' back with Enum.Parse.
    ''' </summary>
    Private Sub SetService(status As ServiceControllerStatus)
        File.WriteAllText(ServiceFile, status.ToString())
    End Sub

    ''' <summary>
    ''' Reads the raw file without Refresh's rewrite, so a StartPending or StopPending left by Start
    ''' or Stop stays visible here instead of turning into Running or Stopped.
    ''' </summary>
    Private Function ServiceState() As String
        Return File.ReadAllText(ServiceFile)
    End Function

    ''' <summary>
    ''' The form as the program's start makes it and as Load leaves it for an installed service.
    ''' Load's tray branch can't run in the test host, whose arguments Load takes for the elevated
    ''' copy's, so this does what that branch does; the started program is tested as a process.
    ''' </summary>
    Private Shared Function CreateTray() As TTManager
        Dim form As New TTManager()
        form.ShowServiceStatus()
        ' The private field is set by reflection after ShowServiceStatus has run.
        GetType(TTManager).GetField("ServiceInstalled", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(form, True)
        Return form
    End Function

    ''' <summary>
    ''' Runs the action and answers the message boxes that it shows, in turn, with the buttons
    ''' named; returns their texts, which Mono's message box keeps in its field msgbox_text.
    ''' </summary>
    Private Shared Function AnswerMessageBoxes(action As Action, ParamArray buttons() As String) As List(Of String)
        Dim texts As New List(Of String)
        Dim answered As New List(Of Form)
        ' A Windows Forms timer ticks on the UI thread, so its handler gets to run while the
        ' action waits in a modal message box's message loop, about every 100 ms.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                ' Matches by type name and skips boxes already clicked, so a box still closing is
                ' not answered twice.
                Dim box As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso Not answered.Contains(f))
                ' Stops once every named button is used; with "Yes", "OK" the first box gets Yes,
                ' the second OK, and a third would stay open.
                If box Is Nothing OrElse texts.Count = buttons.Length Then Return
                answered.Add(box)
                ' The text is added before the click, so texts.Count - 1 indexes this box's
                ' button: the first box gets buttons(0).
                texts.Add(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                ' Ampersands are removed so that an access-key label such as "&Yes" matches "Yes";
                ' First throws if no button on the box has the name.
                box.Controls.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = buttons(texts.Count - 1)).PerformClick()
            End Sub
        timer.Start()
        Try
            action()
        Finally
            ' Disposing stops the timer, so no later tick answers boxes outside this call.
            timer.Dispose()
        End Try
        Return texts
    End Function

    Private Shared Function RunProgram(arguments As String) As Process
        Dim info As New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TTManager.exe"), arguments)
        ' With shell execute off, the process is started directly and inherits this process's
        ' environment, SCM_STUB_DIR included.
        info.UseShellExecute = False
        Return Process.Start(info)
    End Function

    <Fact>
    Public Sub ProgramStartsIntoTheTray()
        SetService(ServiceControllerStatus.Running)
        Using program As Process = RunProgram("")
            ' Success here means the program is still running after 4 seconds; it is then killed
            ' so that it does not outlive the test.
            Dim exited As Boolean = program.WaitForExit(4000)
            If Not exited Then program.Kill()
            Assert.False(exited, "the tray program ended at start")
        End Using
    End Sub

    <Fact>
    Public Sub TrayShowsTheServiceState()
        SetService(ServiceControllerStatus.Running)
        Using form As TTManager = CreateTray()
            Assert.Equal("TekTape Service is started.", form.TrayIcon.Text)
            Assert.Equal("Stop service", form.ServiceOperation.Text)
            ' Same, not Equal: the tray must show the form's own StartIcon object.
            Assert.Same(GetType(TTManager).GetField("StartIcon", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), form.TrayIcon.Icon)
            Assert.True(form.LaunchWebConsoleToolStripMenuItem.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub TimerRepaintsAChangeAndNotInstalledDisablesTheItem()
        SetService(ServiceControllerStatus.Running)
        Using form As TTManager = CreateTray()
            SetService(ServiceControllerStatus.Stopped)
            ' The loop pumps messages so that timer ticks can run, for up to 5 seconds; the
            ' asserts then report whatever state was reached.
            form.Timer.Enabled = True
            Dim deadline As Date = Date.Now.AddSeconds(5)
            While form.ServiceOperation.Text <> "Start service" AndAlso Date.Now < deadline
                Application.DoEvents()
            End While
            Assert.Equal("TekTape Service is stopped", form.TrayIcon.Text)
            Assert.Equal("Start service", form.ServiceOperation.Text)
            Assert.False(form.LaunchWebConsoleToolStripMenuItem.Enabled)

            ' With no file, StateFile throws InvalidOperationException on the next status read,
            ' which is the not-installed case.
            File.Delete(ServiceFile)
            form.ShowServiceStatus()
            Assert.Equal("TekTape Service is not installed", form.TrayIcon.Text)
            Assert.False(form.ServiceOperation.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ServiceItemStartsAndStopsTheService()
        SetService(ServiceControllerStatus.Stopped)
        Using form As TTManager = CreateTray()
            form.ServiceOperation.PerformClick()
            Assert.Equal("TekTape Service is being started.", form.TrayIcon.Text)
            ' After Start the file holds StartPending; the first Refresh returns that and rewrites
            ' the file to Running, so this later read sees Running.
            form.ShowServiceStatus()
            Assert.Equal("TekTape Service is started.", form.TrayIcon.Text)

            form.ServiceOperation.PerformClick()
            Assert.Equal("TekTape Service is being stopped.", form.TrayIcon.Text)
            form.ShowServiceStatus()
            Assert.Equal("TekTape Service is stopped", form.TrayIcon.Text)

            ' The service fails to start and is back at Stopped by the next tick.
            form.ServiceOperation.PerformClick()
            ' Overwrites the pending state before any read, so the next Refresh returns Stopped
            ' without passing through Running.
            SetService(ServiceControllerStatus.Stopped)
            form.ShowServiceStatus()
            Assert.Equal("Cannot start TekTape Service. See application log for details.", form.TrayIcon.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ElevatedCopyStartsOrStopsTheServiceAndEnds()
        SetService(ServiceControllerStatus.Stopped)
        Using program As Process = RunProgram("Start")
            ' True means the copy ended within 15 seconds instead of staying in the tray.
            Assert.True(program.WaitForExit(15000))
        End Using
        ' The raw file still holds StartPending, so Start was called and no Refresh has run after
        ' it.
        Assert.Equal("StartPending", ServiceState())
        Using program As Process = RunProgram("Stop")
            Assert.True(program.WaitForExit(15000))
        End Using
        Assert.Equal("StopPending", ServiceState())
    End Sub

    <Fact>
    Public Sub WebConsoleReadsTheShippedFileAndHandsTheAddressOn()
        SetService(ServiceControllerStatus.Running)
        Using form As TTManager = CreateTray()
            Dim texts As List(Of String) = AnswerMessageBoxes(AddressOf form.LaunchWebConsoleToolStripMenuItem.PerformClick, "OK")
            ' Mono's hand-off of a URL to the browser fails here (shared/NOTES.md); a missing or
            ' unreadable INI file would fail before it, with another message.
            Assert.Equal({"Cannot find the specified file"}, texts)
        End Using
    End Sub

    <Fact>
    Public Sub IniRules()
        Using form As New TTManager()
            Dim sGetINI As MethodInfo = GetType(TTManager).GetMethod("sGetINI", BindingFlags.NonPublic Or BindingFlags.Instance)
            ' Splits a |-separated string into lines and calls sGetINI for section "HTTP" with
            ' default "8080"; the last flag asks for a numeric value.
            Dim read = Function(lines As String, key As String, numeric As Boolean) sGetINI.Invoke(form, New Object() {lines.Split("|"c), "HTTP", key, "8080", numeric})
            ' "[ Http ]" and "httpserverPORT = 9090" still match, so section and key are compared
            ' without case and without the spaces around them.
            Assert.Equal("9090", read("[ Http ]|httpserverPORT = 9090", "HTTPServerPort", True))
            ' Only the first = separates key and value.
            Assert.Equal("a=b", read("[HTTP]|ServerCert=a=b", "ServerCert", False))
            ' An empty value, a non-numeric one such as "80a", or a key found only under another
            ' section all give the default.
            Assert.Equal("8080", read("[HTTP]|HTTPServerPort=", "HTTPServerPort", True))
            Assert.Equal("8080", read("[HTTP]|HTTPServerPort=80a", "HTTPServerPort", True))
            Assert.Equal("8080", read("[Other]|HTTPServerPort=9090|[HTTP]", "HTTPServerPort", True))
            ' A 5000-character value comes back cut to 4096 characters.
            Assert.Equal(4096, read("[HTTP]|ServerCert=" & New String("x"c, 5000), "ServerCert", False).Length)
        End Using
    End Sub

    <Fact>
    Public Sub RebuildCountersIsRefusedWhileRunningThenRecreatesTheCategory()
        ' Removing any leftover category lets the next check show that the refusal created
        ' nothing.
        If PerformanceCounterCategory.Exists("TekTape") Then PerformanceCounterCategory.Delete("TekTape")
        SetService(ServiceControllerStatus.Running)
        Using form As TTManager = CreateTray()
            Assert.Equal({"Re-build service counters?", "Stop TekTape service first."}, AnswerMessageBoxes(AddressOf form.CreateCountersToolStripMenuItem.PerformClick, "Yes", "OK"))
            Assert.False(PerformanceCounterCategory.Exists("TekTape"))

            SetService(ServiceControllerStatus.Stopped)
            Assert.Equal({"Re-build service counters?", "Counters are re-builded."}, AnswerMessageBoxes(AddressOf form.CreateCountersToolStripMenuItem.PerformClick, "Yes", "OK"))
            ' Deleted afterwards so that a later run starts without the category.
            Assert.Equal(8, New PerformanceCounterCategory("TekTape").GetCounters().Length)
            PerformanceCounterCategory.Delete("TekTape")
        End Using
    End Sub

    <Fact>
    Public Sub ExitClosesTheForm()
        SetService(ServiceControllerStatus.Running)
        Dim form As TTManager = CreateTray()
        ' The click disposes the form, so no Using is needed.
        form.ExitMenu.PerformClick()
        Assert.True(form.IsDisposed)
    End Sub
End Class
