Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.IO
Imports System.Net.Sockets
Imports System.ServiceProcess
Imports System.Threading

''' <summary>
''' xUnit tests that drive the scheduler service through the Running helper and real processes. Each
''' test that uses Running calls Running.Reset first, so state from an earlier test does not carry
''' over.
''' </summary>
Public Class ServiceTests

    <Fact>
    Public Sub StartLogsAndTheFirstPassUpdatesTheStatus()
        Running.Reset()
        Using s As New Running()
            Assert.Contains(" Started service ", Running.Log())
            ' The status row must already carry today's date when the constructor returns.
            ' Comparing only the date part keeps the time of day out of the check.
            Assert.Equal(Today, CDate(Running.Query("SELECT fSchedulerLastDate FROM tbl_Status WHERE fPK = '18000000000000000000'")).Date)
        End Using
    End Sub

    <Fact>
    Public Sub APassWithoutTheDatabaseLogsThatItCouldNotOpenIt()
        Running.Reset()
        ' The database is removed after Reset but before the service starts, so the first pass
        ' finds no file.
        File.Delete(Running.Database)
        Using s As New Running()
            Assert.Contains(" open Database failed", Running.Log())
        End Using
    End Sub

    <Fact>
    Public Sub PauseStopsThePassesAndContinueStartsThemAgain()
        Running.Reset()
        Using s As New Running()
            s.Host("OnPause")
            ' The wait must outlast the gap between passes, or an unchanged count of one would
            ' prove nothing.
            Thread.Sleep(16000)
            Assert.Equal(1, Running.Passes())
            s.Host("OnContinue")
            ' A second pass shows that Continue restarted the passes.
            s.WaitForPasses(2)
        End Using
    End Sub

    <Fact>
    Public Sub ACallbackDuringAPassLeavesThatPassAlone()
        Running.Reset()
        Running.Zone("Z1", 1, 1, 3, 12, 7)
        Using s As New Running()
            Running.Request("R1", "Z1", 0, 10, 60)
            File.Delete(Running.Tools & "devices")
            ' Replacing the devices file with a named pipe makes any reader block on open until
            ' something writes, which holds the first pass in the middle of R1.
            Process.Start("mkfifo", """" & Running.Tools & "devices""").WaitForExit()
            Dim first As New Thread(AddressOf s.Pass)
            Try
                first.Start()
                ' Polling the log until R1 is being processed ensures the next Pass call really
                ' overlaps the first.
                Do Until Running.Log().Contains(" processing R1")
                    Thread.Sleep(100)
                Loop
                ' This call runs while the first pass is blocked, and it must return, because the
                ' pipe is only written after it.
                s.Pass()
                ' A single line written to the pipe releases the blocked reader so the first pass
                ' can finish and Join returns.
                File.WriteAllText(Running.Tools & "devices", "12" & vbLf)
                first.Join()
            Finally
                ' The pipe is deleted even on failure, so later tests do not meet a FIFO.
                File.Delete(Running.Tools & "devices")
            End Try
            ' R1 ran exactly once, although two passes saw it.
            Assert.Equal(1L, CLng(Running.Column("R1", "fExecuted")))
        End Using
    End Sub

    <Fact>
    Public Sub EachDebugFlagReadsItsOwnColumn()
        Running.Reset()
        ' Only fDatabase is set, so the log lines checked below must come from that flag alone.
        Running.Query("INSERT INTO tbl_Debug (fDetail, fMilestones, fDatabase) VALUES (NULL, 0, 1)")
        Using s As New Running()
            Assert.Contains(" DB = 1", Running.Log())
            s.Pass()
            Assert.Contains(" Debug= ", Running.Log())
            Assert.Contains(" DB open", Running.Log())
        End Using
    End Sub

    <Fact>
    Public Sub TheInstallerInstallsTheServiceAsLocalSystemStartedAutomatically()
        ' The installer is found by reflection as the one type marked RunInstaller(True), and
        ' Single fails if there are none or several.
        Dim type As Type = GetType(ZALDETIA_Scheduler_Service).Assembly.GetTypes().Single(
            Function(t) t.GetCustomAttributes(GetType(RunInstallerAttribute), False).Cast(Of RunInstallerAttribute).Any(Function(a) a.RunInstaller))
        Dim installer As Installer = CType(Activator.CreateInstance(type), Installer)
        Dim service As ServiceInstaller = installer.Installers.OfType(Of ServiceInstaller).Single()
        Assert.Equal(ServiceAccount.LocalSystem, installer.Installers.OfType(Of ServiceProcessInstaller).Single().Account)
        Assert.Equal("ZALDETIA_ZoneDial_Scheduler_Service", service.ServiceName)
        Assert.Equal(ServiceStartMode.Automatic, service.StartType)
    End Sub

    <Fact>
    Public Sub SendMessageDeliversHtmlAndRefusesAnEmptyAddress()
        ' The smtpd DebuggingServer prints each received message to standard output, and -u keeps
        ' that output unbuffered.
        Dim sink As Process = Process.Start(New ProcessStartInfo("python3", "-u -m smtpd -n -c DebuggingServer 127.0.0.1:8025") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        Dim mail As New mySendMail()
        Try
            Dim deadline As DateTime = Now.AddSeconds(10)
            ' The loop polls until the port accepts a connection. After the deadline the filter no
            ' longer matches, so the SocketException propagates.
            Do
                Try
                    Using probe As New TcpClient("127.0.0.1", 8025)
                    End Using
                    Exit Do
                Catch ex As SocketException When Now < deadline
                    Thread.Sleep(100)
                End Try
            Loop
            ' An empty recipient must throw before anything is sent, which is confirmed by the
            ' absence of this subject below.
            Assert.ThrowsAny(Of ArgumentException)(Sub() mail.SendMessage("Not sent", "<b>no</b>", "", "", "", "", "127.0.0.1", 8025, "scheduler@example.com", "secret", False, False))
            File.WriteAllText("zone3.txt", "Zone 3 schedule")
            mail.SendMessage("Zone 3 on", "<b>Zone 3</b> is active", "", "ann@example.com", "bob@example.com", "zone3.txt", "127.0.0.1", 8025, "scheduler@example.com", "secret", False, False)
        Finally
            ' Killing the server ends its output stream, so the ReadToEnd below can return.
            sink.Kill()
        End Try
        Dim received As String = sink.StandardOutput.ReadToEnd()
        Assert.Contains("Subject: Zone 3 on", received)
        Assert.Contains("text/html", received)
        Assert.Contains("<b>Zone 3</b> is active", received)
        Assert.DoesNotContain("Not sent", received)
        Assert.Contains("bob@example.com", received)
        Assert.Contains("zone3.txt", received)
    End Sub
End Class
