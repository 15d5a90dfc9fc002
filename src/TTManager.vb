' A hidden form living in the notification area that lets the user watch, start and stop a single
' Windows service, open its web console and rebuild its performance counters. On load it either
' acts on a "Start" or "Stop" command-line argument and exits, or shows the tray icon and polls
' the service every five seconds through ShowServiceStatus. OldStat holds the last status the tray
' has shown, and start or stop requests set it to a pending value so the next poll can tell a
' failed request from a normal change. Without administrator rights, start and stop are handed to
' a second elevated copy of this same executable, which takes the command-line path.
Imports System.ServiceProcess
Imports System.DirectoryServices.ActiveDirectory
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Text.RegularExpressions
Imports System.DirectoryServices

Public Class TTManager

    ''' <summary>
    ''' Settings file read by the web console launcher; it is looked up beside the executable, not
    ''' in the working directory.
    ''' </summary>
    Private ReadOnly sINIFile As String = My.Application.Info.DirectoryPath + "\TekTape.ini"
    Private ReadOnly StopIcon As Icon = New Icon(Me.GetType().Assembly.GetManifestResourceStream("TTManager.ttm-tray-s.ico"))
    Private ReadOnly StartIcon As Icon = New Icon(Me.GetType().Assembly.GetManifestResourceStream("TTManager.ttm-tray-r.ico"))
    ''' <summary>
    ''' Last status drawn in the tray, or a pending status written by a start/stop request;
    ''' ShowServiceStatus redraws only when the real status differs from it. Its default of zero
    ''' matches no real status, so the first read takes the change branch.
    ''' </summary>
    Private OldStat As ServiceProcess.ServiceControllerStatus
    ''' <summary>
    ''' Set once at load, only when the first status read did not report the service as missing; it
    ''' gates polling and the start/stop menu.
    ''' </summary>
    Private ServiceInstalled As Boolean = False

    ' Test if Process has administrative rights.
    Public Function IsAdministrator() As Boolean
        ' The thread principal is checked for the built-in Administrators role; if the cast or
        ' check throws a SystemException, membership in the domain's Domain Admins group is tried
        ' instead. Any other failure leaves the result False.
        Dim bResult As Boolean = False
        Try
            If DirectCast(Threading.Thread.CurrentPrincipal, WindowsPrincipal).IsInRole(WindowsBuiltInRole.Administrator) = True Then
                bResult = True
            End If
        Catch ex As System.SystemException
            Try
                ' Check if Domain Admin
                If IsDomainAdmin(WindowsIdentity.GetCurrent) = True Then
                    bResult = True
                End If
            Catch
            End Try
        Catch
        End Try
        ' The role check runs again whatever the first outcome; it can only turn the result True,
        ' and its errors are ignored.
        Try
            If DirectCast(Threading.Thread.CurrentPrincipal, WindowsPrincipal).IsInRole(WindowsBuiltInRole.Administrator) = True Then
                bResult = True
            End If
        Catch
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Builds the Domain Admins SID from the domain's own SID, read from its objectSid attribute,
    ''' and asks whether the identity holds it. Throws if the domain cannot be reached;
    ''' IsAdministrator absorbs that.
    ''' </summary>
    Private Function IsDomainAdmin(identity As WindowsIdentity) As Boolean
        Using adsEntry As DirectoryEntry = Domain.GetDomain(New DirectoryContext(DirectoryContextType.Domain, getDomainName())).GetDirectoryEntry()
            Dim sidBytes As Byte() = CType(adsEntry.Properties("objectSid").Value, Byte())
            Dim domainSID As New SecurityIdentifier(sidBytes, 0)
            Dim domainAdmins As New SecurityIdentifier(WellKnownSidType.AccountDomainAdminsSid, domainSID)
            Dim principal As New WindowsPrincipal(identity)
            Return principal.IsInRole(domainAdmins)
        End Using
    End Function

    Private Function getDomainName() As String
        Dim ip As Net.NetworkInformation.IPGlobalProperties = Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties()
        Return ip.DomainName
    End Function

    Private Sub TTManager_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The form only hosts the tray icon and its menu, so it is never shown.
        Me.Visible = False
        ' A "Start" or "Stop" argument means this copy was launched elevated by Operation; it
        ' performs the request and exits without a tray icon. Any other argument also exits
        ' without action.
        If Environment.GetCommandLineArgs().Length > 1 Then
            If Environment.GetCommandLineArgs()(1) = "Stop" Then
                ServiceController.Stop()
                OldStat = ServiceProcess.ServiceControllerStatus.StopPending
            ElseIf Environment.GetCommandLineArgs()(1) = "Start" Then
                ServiceController.Start()
                OldStat = ServiceProcess.ServiceControllerStatus.StartPending
            End If
            Application.Exit()
            Exit Sub
        End If
        ' A second tray instance closes itself; an elevated copy with arguments has already exited
        ' above, so it never counts against this check.
        If Process.GetProcessesByName(Process.GetCurrentProcess().ProcessName).Length > 1 Then
            Me.Close()
            Exit Sub
        End If
        TrayIcon.Visible = True
        ShowServiceStatus()
        ' ShowServiceStatus sets this exact text when the service lookup throws
        ' InvalidOperationException; polling starts and ServiceInstalled is set only when that did
        ' not happen.
        If Not TrayIcon.Text = "TekTape Service is not installed" Then
            Timer.Interval = 5000
            Timer.Enabled = True
            ServiceInstalled = True
        End If
    End Sub

    Private Sub TTManager_FormClosing(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.FormClosing
        ' Disposing the NotifyIcon removes it from the notification area; ExitMenu_Click also
        ' disposes it.
        TrayIcon.Dispose()
    End Sub

    Private Sub Timer_Tick(ByVal Sender As System.Object, ByVal e As System.EventArgs) Handles Timer.Tick
        If ServiceInstalled Then
            ShowServiceStatus()
        End If
    End Sub

    ''' <summary>
    ''' Reads the current status and updates the menu item text and image, the tray icon, the
    ''' tooltip and the console item. A pending OldStat that lands on the opposite settled state
    ''' means the request failed: OldStat = StopPending with status Running gives the "Cannot stop"
    ''' tooltip. Pending states match neither Select case, so the display and OldStat stay as they
    ''' were until a settled state appears.
    ''' </summary>
    Public Sub ShowServiceStatus()
        ' Code in "Try ... Catch ... End Try" block - quick workaround for end-user
        Try
            ' Refresh is needed because ServiceController caches Status from its previous read.
            ServiceController.Refresh()
            If Not OldStat = ServiceController.Status Then
                Select Case ServiceController.Status
                    Case ServiceProcess.ServiceControllerStatus.Running
                        ServiceOperation.Text = "Stop service"
                        ServiceOperation.Image = ImageList.Images(1)
                        TrayIcon.Icon = StartIcon
                        If OldStat = ServiceProcess.ServiceControllerStatus.StopPending Then
                            TrayIcon.Text = "Cannot stop TekTape Service. See application log for details."
                        Else
                            TrayIcon.Text = "TekTape Service is started."
                        End If
                        OldStat = ServiceProcess.ServiceControllerStatus.Running
                        LaunchWebConsoleToolStripMenuItem.Enabled = True

                    Case ServiceProcess.ServiceControllerStatus.Stopped
                        ServiceOperation.Text = "Start service"
                        ServiceOperation.Image = ImageList.Images(0)
                        TrayIcon.Icon = StopIcon
                        If OldStat = ServiceProcess.ServiceControllerStatus.StartPending Then
                            TrayIcon.Text = "Cannot start TekTape Service. See application log for details."
                        Else
                            TrayIcon.Text = "TekTape Service is stopped"
                        End If
                        OldStat = ServiceProcess.ServiceControllerStatus.Stopped
                        LaunchWebConsoleToolStripMenuItem.Enabled = False
                End Select
            Else
                ' Same status as last recorded: only redraw while the tooltip still shows the bare
                ' name text tested here, which the change branch replaces.
                If ServiceController.Status = ServiceProcess.ServiceControllerStatus.Running AndAlso TrayIcon.Text = "TekTape" Then
                    ServiceOperation.Text = "Stop service"
                    ServiceOperation.Image = ImageList.Images(1)
                    TrayIcon.Icon = StartIcon
                    TrayIcon.Text = "TekTape Service is running"
                    LaunchWebConsoleToolStripMenuItem.Enabled = True
                ElseIf ServiceController.Status = ServiceProcess.ServiceControllerStatus.Stopped AndAlso TrayIcon.Text = "TekTape" Then
                    ServiceOperation.Text = "Start service"
                    ServiceOperation.Image = ImageList.Images(0)
                    TrayIcon.Icon = StopIcon
                    TrayIcon.Text = "TekTape Service is stopped"
                    LaunchWebConsoleToolStripMenuItem.Enabled = False
                End If
            End If
        Catch ex As InvalidOperationException
            TrayIcon.Text = "TekTape Service is not installed"
            ServiceOperation.Enabled = False
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ExitMenu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ExitMenu.Click
        TrayIcon.Dispose()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Chooses start or stop from the menu text, which ShowServiceStatus keeps in step with the
    ''' last status seen, and acts only when a fresh read confirms the matching settled state;
    ''' otherwise it just redraws.
    ''' </summary>
    Private Sub ServiceOperation_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ServiceOperation.Click
        If ServiceInstalled Then
            If ServiceOperation.Text.StartsWith("Start") Then
                ServiceController.Refresh()
                If ServiceController.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                    TrayIcon.Text = "TekTape service is being started."
                    ServiceMgmt("StartService")
                End If
            Else
                ServiceController.Refresh()
                If ServiceController.Status = ServiceProcess.ServiceControllerStatus.Running Then
                    TrayIcon.Text = "TekTape service is being stopped."
                    ServiceMgmt("StopService")
                End If
            End If
            ' If the service is still pending, this draw changes nothing and the settled state
            ' appears on a later timer tick.
            ShowServiceStatus()
        Else
            MsgBox("TekTape Service is not installed...", MsgBoxStyle.Exclamation, "TekTape")
        End If
    End Sub

    ''' <summary>
    ''' Administrators control the service directly and mark OldStat pending so the next read can
    ''' report a failed request; others go through Operation, which relaunches this executable
    ''' elevated. Errors from Start or Stop are shown in a message box with line breaks flattened to
    ''' spaces.
    ''' </summary>
    Private Sub ServiceMgmt(status As String)
        Try
            If status = "StartService" Then
                TrayIcon.Text = "TekTape Service is being started."
                If IsAdministrator() = True Then
                    ServiceController.Start()
                    OldStat = ServiceProcess.ServiceControllerStatus.StartPending
                Else
                    Operation("Start")
                End If
            Else
                TrayIcon.Text = "TekTape Service is being stopped."
                If IsAdministrator() = True Then
                    ServiceController.Stop()
                    OldStat = ServiceProcess.ServiceControllerStatus.StopPending
                Else
                    Operation("Stop")
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message.Replace(vbCrLf, " "), MsgBoxStyle.Exclamation, "TekTape")
        End Try
    End Sub

    ''' <summary>
    ''' Starts this same executable with "Start" or "Stop" through the shell's runas verb, which
    ''' raises an elevation prompt; the new copy handles the argument in TTManager_Load and exits.
    ''' If the prompt is refused or the launch fails, the user sees "Access is denied."
    ''' </summary>
    Private Sub Operation(Parameter As String)
        Try
            Dim info As New ProcessStartInfo()
            info.UseShellExecute = True
            info.WorkingDirectory = Environment.CurrentDirectory
            info.FileName = Application.ExecutablePath
            info.Arguments = Parameter
            info.Verb = "runas"
            Process.Start(info)
            If Parameter = "Stop" Then
                OldStat = ServiceProcess.ServiceControllerStatus.StopPending
            End If
        Catch ex As Exception
            MsgBox("Access is denied.", MsgBoxStyle.Exclamation, "TekTape")
        End Try
    End Sub

    ''' <summary>
    ''' Opens the web console in the default browser: over HTTPS to the host named in the configured
    ''' server certificate when it is found in the local machine store, otherwise over HTTP to
    ''' loopback. The port comes from HTTPServerPort in the [HTTP] section, defaulting to 8080 when
    ''' missing, empty or not numeric.
    ''' </summary>
    Private Sub LaunchWebConsoleToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LaunchWebConsoleToolStripMenuItem.Click
        Try
            Dim arrCfg() As String = File.ReadAllLines(sINIFile)
            Dim sHTTPPort As String = sGetINI(arrCfg, "HTTP", "HTTPServerPort", 8080, True)
            Dim sCertID As String = sGetINI(arrCfg, "HTTP", "ServerCert", "", False)
            Dim oCert As X509Certificate2 = Nothing
            Dim IsCertValid As Boolean = True
            Dim SearchPattern As String = ""
            ' Group 2 captures the CN (or, in the next pattern, O) value. Since '=' is outside the
            ' character class, greedy matching backs off to the last ", " before the next
            ' attribute: "CN=*.corp.local, O=Org" gives "*.corp.local".
            Dim regExSubjCN As New Regex("(CN=)([\w|\s|\.|\d|\\|\-|,|\*|_|""]+)(,\s|$)")
            Dim regExSubjOU As New Regex("(O=)([\w|\s|\.|\d|\\|\-|,|\*|_|""]+)(,\s|$)")

            If Not String.IsNullOrEmpty(sCertID) Then 'Certificate ID is configured
                Try
                    Using oStore As New X509Store(StoreLocation.LocalMachine)
                        oStore.Open(OpenFlags.ReadOnly)
                        ' FindByThumbprint with validOnly True returns only certificates that pass
                        ' validation, so an untrusted or expired certificate leads to the HTTP
                        ' fallback.
                        If oStore.Certificates.Find(X509FindType.FindByThumbprint, sCertID, True).Count > 0 Then 'Certificate with certID is found
                            oCert = oStore.Certificates.Find(X509FindType.FindByThumbprint, sCertID, True)(0)
                            If regExSubjCN.Match(oCert.Subject).Success Then
                                SearchPattern = regExSubjCN.Match(oCert.SubjectName.Name).Groups(2).Value
                            ElseIf regExSubjOU.Match(oCert.Subject).Success Then
                                SearchPattern = regExSubjOU.Match(oCert.SubjectName.Name).Groups(2).Value
                            End If
                        Else
                            IsCertValid = False
                        End If
                    End Using
                Catch
                    ' Any store or lookup error also falls back to HTTP.
                    IsCertValid = False
                End Try
            Else 'Certificate ID is not configured
                IsCertValid = False
            End If
            If IsCertValid Then
                Dim sHostName As String = Environment.MachineName.ToLowerInvariant()
                ' A wildcard name becomes a concrete host: with machine name SRV01 and CN
                ' "*.corp.local", the host is "srv01.corp.local".
                If SearchPattern.StartsWith("*.") Then 'If web-certificate is wildcard replace wildcard part with current machine name in format 'hostname.domain.local'
                    SearchPattern = SearchPattern.Replace("*.", sHostName + ".")
                End If
                Process.Start("https://" & SearchPattern & If(sHTTPPort = 443, "", ":" & sHTTPPort) & "/") 'Browse web-console by secured connection using web-certificate
            Else
                Process.Start("http://127.0.0.1:" & sHTTPPort & "/")
            End If
        Catch ex As Exception
            ' A missing settings file or a failed browser launch ends here.
            MsgBox(ex.Message.Replace(vbCrLf, " "), MsgBoxStyle.Exclamation, "TekTape")
        End Try

    End Sub

    ''' <summary>
    ''' Finds Key in Section of the INI lines, both case-insensitive, and returns the first value
    ''' found, trimmed and cut to 4096 characters. Returns sDefault when the section or key is
    ''' absent, the value is empty, or Numeric is set and the value is not numeric. Example: "[ HTTP
    ''' ]" then "httpserverport = 8443" gives "8443" for HTTP/HTTPServerPort.
    ''' </summary>
    Private Function sGetINI(ByVal arr() As String, ByVal Section As String, ByVal Key As String, ByVal sDefault As String, ByVal Numeric As Boolean) As String
        Dim regExKeyVal As Regex = New Regex("=")
        Dim keyVal As String = sDefault
        Dim sect As Boolean = False
        Section = Section.ToLowerInvariant()
        Key = Key.ToLowerInvariant()
        For Each line As String In arr
            ' A header line opens a section; brackets and all spaces are stripped before
            ' comparing, so "[ HTTP ]" matches "http". Keys count only while their section is
            ' open.
            If Regex.Match(line, "^\s*\[.*\]\s*$").Success Then
                If Section = line.Replace("[", "").Replace("]", "").Replace(" ", "").ToLowerInvariant() Then
                    sect = True
                Else
                    sect = False
                End If
            ElseIf sect AndAlso line.Contains("=") Then
                ' Splits at the first '=' only, so a value may itself contain '='.
                If Key = regExKeyVal.Split(line, 2)(0).Trim().ToLowerInvariant() Then
                    keyVal = regExKeyVal.Split(line, 2)(1).Trim()
                    If keyVal <> "" Then
                        If keyVal.Length > 4096 Then
                            keyVal = keyVal.Substring(0, 4096)
                        End If
                        If (Numeric AndAlso Not IsNumeric(keyVal)) Then
                            keyVal = sDefault
                        End If
                    Else
                        keyVal = sDefault
                    End If
                    ' The first matching key wins, even when its value was replaced by the
                    ' default.
                    Exit For
                End If
            End If
        Next 'line
        Return keyVal
    End Function

    ''' <summary>
    ''' After confirmation, and only while the service is not running, deletes the counter category
    ''' if present and recreates it with eight 64-bit item counters. Creating or deleting a category
    ''' needs administrative rights; any failure is shown in a message box.
    ''' </summary>
    Private Sub CreateCountersToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CreateCountersToolStripMenuItem.Click
        If MsgBox("Re-build service counters?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "TekTape") = MsgBoxResult.Yes Then
            ServiceController.Refresh()
            ' Only Running blocks the rebuild; a pending state passes through.
            If ServiceController.Status = ServiceProcess.ServiceControllerStatus.Running Then
                MsgBox("Stop TekTape service first.", MsgBoxStyle.Exclamation, "TekTape")
                Exit Sub
            End If
            Try
                If PerformanceCounterCategory.Exists("TekTape") = True Then
                    ' Releases this process's shared counter resources before the category is
                    ' deleted.
                    PerformanceCounter.CloseSharedResources()
                    PerformanceCounterCategory.Delete("TekTape")
                End If
                ' Checked again so creation is skipped if the delete did not take effect.
                If PerformanceCounterCategory.Exists("TekTape") = False Then
                    Dim Counters As New System.Diagnostics.CounterCreationDataCollection
                    Dim Counter1 As New System.Diagnostics.CounterCreationData
                    Counter1.CounterName = "Number of Active Sessions"
                    Counter1.CounterHelp = "Total number of active SIP calls (INVITE)"
                    Counter1.CounterType = System.Diagnostics.PerformanceCounterType.NumberOfItems64
                    Counters.Add(Counter1)
                    Dim Counter2 As New System.Diagnostics.CounterCreationData
                    Counter2.CounterName = "Used Memory"
                    Counter2.CounterHelp = "Used Memory (KBytes)"
                    Counter2.CounterType = System.Diagnostics.PerformanceCounterType.NumberOfItems64
                    Counters.Add(Counter2)
                    Dim Counter3 As New System.Diagnostics.CounterCreationData
                    Counter3.CounterName = "Number of SIP Requests Received"
                    Counter3.CounterHelp = "Total number of SIP Requests Received"
                    Counter3.CounterType = System.Diagnostics.PerformanceCounterType.NumberOfItems64
                    Counters.Add(Counter3)
                    Dim Counter4 As New System.Diagnostics.CounterCreationData
                    Counter4.CounterName = "SIP Requests Receive Rate"
                    Counter4.CounterHelp = "SIP Requests Receive Rate"
                    Counter4.CounterType = System.Diagnostics.PerformanceCounterType.NumberOfItems64
                    Counters.Add(Counter4)
                    Dim Counter5 As New System.Diagnostics.CounterCreationData
                    Counter5.CounterName = "Number of SCCP Requests Received"
                    Counter5.CounterHelp = "Total number of SCCP Requests Received"
                    Counter5.CounterType = System.Diagnostics.PerformanceCounterType.NumberOfItems64
                    Counters.Add(Counter5)
                    Dim Counter6 As New System.Diagnostics.CounterCreationData
                    Counter6.CounterName = "SCCP Requests Receive Rate"
                    Counter6.CounterHelp = "SCCP Requests Receive Rate"
                    Counter6.CounterType = System.Diagnostics.PerformanceCounterType.NumberOfItems64
                    Counters.Add(Counter6)
                    Dim Counter7 As New System.Diagnostics.CounterCreationData
                    Counter7.CounterName = "Number of Successful Calls"
                    Counter7.CounterHelp = "Total number of Successful Calls"
                    Counter7.CounterType = System.Diagnostics.PerformanceCounterType.NumberOfItems64
                    Counters.Add(Counter7)
                    Dim Counter8 As New System.Diagnostics.CounterCreationData
                    Counter8.CounterName = "Number of Failed Calls"
                    Counter8.CounterHelp = "Total number of Failed Calls"
                    Counter8.CounterType = System.Diagnostics.PerformanceCounterType.NumberOfItems64
                    Counters.Add(Counter8)
                    ' SingleInstance: the category holds one unnamed instance of each counter.
                    PerformanceCounterCategory.Create("TekTape", "TekTape performance counters", System.Diagnostics.PerformanceCounterCategoryType.SingleInstance, Counters)
                End If
                MsgBox("Counters are re-builded.", MsgBoxStyle.Information, "TekTape")
            Catch ex As Exception
                MsgBox(ex.Message.Replace(vbCrLf, " "), MsgBoxStyle.Exclamation, "TekTape")
            End Try
        End If

    End Sub

End Class
