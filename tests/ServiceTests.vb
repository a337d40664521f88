Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' The jobs of the service, each run as the program under mono-service. One class, so that the
''' runs and the mail port 2525 are never shared.
''' </summary>
Public Class ServiceTests

    Private Shared Function Files(ByVal folder As String) As String()
        ' Returns bare file names, so the assertions can match them with patterns like
        ' "^\d{14}_zvdaten\.txt$".
        Return Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)).ToArray
    End Function

    ''' <summary>
    ''' Delivers zvdaten.txt to a service that must not handle it.
    ''' </summary>
    Private Shared Sub AssertDeliveryNotBackedUp(ByVal run As ServiceRun)
        ' Appending works because the non-index WatchDir ends in a slash. No journal line marks a
        ' delivery that is left alone, so the check waits a fixed second and then expects an empty
        ' save folder.
        File.WriteAllText(run.WatchDir & "zvdaten.txt", "")
        Threading.Thread.Sleep(1000)
        Assert.Empty(Files(run.SaveDir))
    End Sub

    <Fact>
    Public Sub Start_OpensJournalTimerWatcherAndEventLog()
        Using run As New ServiceRun(False)
            run.StartWatching()
            ' [\s\S]* spans line breaks, so this checks that the four entries appear in this
            ' order, with anything between them.
            Assert.Matches("Journal Start[\s\S]*EDKB01ZV gestartet[\s\S]*Timer Initialisiert[\s\S]*Überwachung gestartet\.\.\.", run.Journal)
            ' Events are read from every file under the run's eventlog folder in the scratch
            ' folder.
            Dim events = Directory.GetFiles(Path.Combine(run.Work, "eventlog"), "*", SearchOption.AllDirectories).Select(Function(f) File.ReadAllText(f))
            Assert.Contains(events, Function(e) e.Contains("EDKB01ZV gestartet"))
        End Using
    End Sub

    <Fact>
    Public Sub Delivery_IsCopiedToSaveDirWithTimePrefix()
        Using run As New ServiceRun(False)
            ' zvi.txt is present before the start. The test at 469 delivers without it and expects
            ' no backup.
            File.WriteAllText(run.WatchDir & "zvi.txt", "")
            run.StartWatching()
            File.WriteAllText(run.WatchDir & "zvdaten.txt", "")
            Assert.True(ServiceRun.WaitFor(Function() run.Journal.Contains("zvdaten.txt gesichert")), run.Journal)
            ' The prefix is checked only as fourteen digits, not against the fixed clock.
            Assert.Matches("^\d{14}_zvdaten\.txt$", Assert.Single(Files(run.SaveDir)))
        End Using
    End Sub

    ''' <summary>
    ''' Delivers zvIndex.txt at the fixed index path, with two zvi*.txt files in the folder and,
    ''' if marker, HostIndex.ok; returns once the handler has finished or logged an error.
    ''' </summary>
    Private Shared Function DeliverIndex(ByVal clock As String, ByVal marker As Boolean) As ServiceRun
        Dim run As New ServiceRun(True)
        ' The index WatchDir ends in a backslash, which is no path separator here, so names are
        ' joined with Path.Combine rather than appended.
        File.WriteAllText(Path.Combine(run.WatchDir, "zvi.txt"), "")
        File.WriteAllText(Path.Combine(run.WatchDir, "zvi2.txt"), "")
        If marker Then File.WriteAllText(Path.Combine(run.WatchDir, "HostIndex.ok"), "")
        run.StartWatching(clock)
        File.WriteAllText(Path.Combine(run.WatchDir, "zvIndex.txt"), "Index")
        ' Two outcomes end the wait: the journal restarts (two "Journal Start" lines) on success,
        ' or "Fehler:" appears on failure. This lets the success and failure tests share the
        ' helper.
        Assert.True(ServiceRun.WaitFor(Function() run.Restarted OrElse run.Journal.Contains("Fehler:")), run.Journal)
        Return run
    End Function

    <Fact>
    Public Sub IndexDelivery_RunsIndexingBacksUpMailsAndRestartsJournal()
        ' The listener opens port 2525 before the service could send mail. Using disposes the run
        ' first and the listener last.
        Using mail As New SmtpListener, run = DeliverIndex("@2026-12-15 11:00:00", True)
            ' Waited for again because DeliverIndex may also return on an error.
            Assert.True(ServiceRun.WaitFor(Function() run.Restarted), run.Journal)
            ' A single line in EDKB01.log means the indexing program ran once, with ParamsEDKB01's
            ' EDKB01.exe on its command line.
            Assert.Contains("EDKB01.exe", Assert.Single(File.ReadAllLines(Path.Combine(run.Prog, "EDKB01.log"))))
            Assert.Single(Files(run.SaveDir), Function(f) f.EndsWith("_zvIndex.txt"))
            Assert.Contains(Files(run.SaveDir), Function(f) f.EndsWith("_HostIndex.ok"))
            Dim sent = Assert.Single(mail.Mails)
            Assert.Contains("To: ok@localhost", sent)
            ' EDKB01.exe ends with exit code 0, and the mail reports that code as "Return 0".
            Assert.Contains("EDKB01ZV - Return 0: ", sent)
            ' The literal \n matches the journal's line ends. Each .* takes a line's time and job
            ' prefix, so the journal must end, start again and watch directly after the marker is
            ' deleted.
            Assert.Matches("HostIndex\.ok gelöscht[\s\S]*Journal Ende\n.*Journal Start\n.*Überwachung gestartet\.\.\.", run.Journal)
            Assert.DoesNotContain("Fehler:", run.Journal)
        End Using
    End Sub

    ''' <summary>
    ''' Starts with a one-minute timer, a clock running ten times fast and a zvdaten.txt left over.
    ''' </summary>
    Private Shared Function WithLeftover(ByVal clock As String) As ServiceRun
        ' The timer is one minute. With a clock string ending in x10, faketime runs ten times
        ' fast, so the check comes about six real seconds after the start.
        Dim run As New ServiceRun(False, 1)
        File.WriteAllText(run.WatchDir & "zvdaten.txt", "")
        run.StartWatching(clock)
        Return run
    End Function

    <Fact>
    Public Sub NoDataCheck_MovesLeftoversToSaveDirErrorAndRestartsJournal()
        Using run = WithLeftover("@2026-12-15 11:00:00 x10")
            Assert.True(ServiceRun.WaitFor(Function() run.Journal.Contains("Innerhalb der letzten 1 Minuten wurden keine ZV-Daten angeliefert")), run.Journal)
            ' only after a full minute from the start
            Assert.Contains(" 11:01:", Regex.Match(run.Journal, ".*Innerhalb.*").Value)
            Assert.True(ServiceRun.WaitFor(Function() run.Restarted), run.Journal)
            Assert.Empty(Files(run.WatchDir))
            ' The leftover leaves the watch folder and lands in SaveDirError under the same
            ' time-prefixed name.
            Assert.Matches("^\d{14}_zvdaten\.txt$", Assert.Single(Files(run.ErrorDir)))
        End Using
    End Sub

    <Fact>
    Public Sub Stop_LogsAndEndsJournal_ThenNothingIsHandled()
        Using run As New ServiceRun(False)
            ' With zvi.txt present, a missing backup after the stop can only come from the stop
            ' itself.
            File.WriteAllText(run.WatchDir & "zvi.txt", "")
            run.StartWatching()
            run.Stop()
            ' $ requires "Journal Ende" to be the last journal line, with nothing written after
            ' the stop.
            Assert.Matches("Service gestoppt\n.*Journal Ende\n$", run.Journal)
            AssertDeliveryNotBackedUp(run)
        End Using
    End Sub

    <Fact>
    Public Sub Install_RunsTheProjectInstallerUnderTheServicesOwnName()
        Using run As New ServiceRun(False)
            ' installutil runs in the program copy, and exit code 0 plus "OnAfterInstall" in its
            ' output show the installer ran to its end.
            Dim installutil = Process.Start(New ProcessStartInfo("mono", "/usr/lib/mono/4.5/installutil.exe EDKB01ZV.exe") With {.WorkingDirectory = run.Prog, .UseShellExecute = False, .RedirectStandardOutput = True})
            Dim output = installutil.StandardOutput.ReadToEnd
            installutil.WaitForExit()
            Assert.Equal(0, installutil.ExitCode)
            Assert.Contains("OnAfterInstall", output)
        End Using
        Using installer As New ProjectInstaller, service As New Service1
            Assert.Equal(service.ServiceName, installer.EDKB01ZV.ServiceName)
        End Using
    End Sub

    <Fact>
    Public Sub Delivery_WithoutIndexFile_IsNotBackedUp_AndTheNoDataCheckGoesOn()
        Using run As New ServiceRun(False, 1)
            run.StartWatching("@2026-12-15 11:00:00 x10")
            File.WriteAllText(run.WatchDir & "zvdaten.txt", "")
            ' "wird angeliefert" shows the watcher saw the file. The save folder must still be
            ' empty a second later, and the no-data entry must still follow.
            Assert.True(ServiceRun.WaitFor(Function() run.Journal.Contains("wird angeliefert")), run.Journal)
            Threading.Thread.Sleep(1000)
            Assert.Empty(Files(run.SaveDir))
            Assert.True(ServiceRun.WaitFor(Function() run.Journal.Contains("Innerhalb der letzten 1 Minuten")), run.Journal)
        End Using
    End Sub

    <Fact>
    Public Sub IndexDelivery_BeforeNine_KeepsMarker()
        Using mail As New SmtpListener, run = DeliverIndex("@2026-12-15 08:00:00", True)
            ' At 08:00 the journal still ends, but no "gelöscht" entry appears, so HostIndex.ok
            ' stays. At 11:00 it is deleted (see 417).
            Assert.Contains("Journal Ende", run.Journal)
            Assert.DoesNotContain("gelöscht", run.Journal)
        End Using
    End Sub

    <Fact>
    Public Sub IndexDelivery_WithoutMarker_LogsErrorAndSendsNoMail()
        Using mail As New SmtpListener, run = DeliverIndex("@2026-12-15 11:00:00", False)
            ' Without HostIndex.ok the handler logs an error, sends no mail and does not restart
            ' the journal.
            Assert.Contains("Fehler:", run.Journal)
            Threading.Thread.Sleep(1000)
            Assert.Empty(mail.Mails)
            Assert.DoesNotContain("Journal Ende", run.Journal)
        End Using
    End Sub

    <Fact>
    Public Sub IndexDelivery_WithoutMailServer_LogsErrorAndStillRestartsJournal()
        ' Nothing listens on port 2525 here, so sending fails. The error is logged before "Journal
        ' Ende", and the journal is still restarted.
        Using run = DeliverIndex("@2026-12-15 11:00:00", True)
            Assert.True(ServiceRun.WaitFor(Function() run.Restarted), run.Journal)
            Assert.Matches("Fehler:[\s\S]*Journal Ende", run.Journal)
        End Using
    End Sub

    <Fact>
    Public Sub NoDataCheck_OutsideDayHours_MovesNothing()
        Using run = WithLeftover("@2026-12-15 19:00:00 x10")
            ' Eight real seconds at x10 are about eighty fake seconds, past the one-minute timer.
            ' At 19:00 no entry is written and the leftover stays.
            Threading.Thread.Sleep(8000)
            Assert.DoesNotContain("Innerhalb", run.Journal)
            Assert.Single(Files(run.WatchDir))
        End Using
    End Sub

    <Fact>
    Public Sub Start_WithUnwritableJournal_WritesErrorTxtAndWatchesNothing()
        Using run As New ServiceRun(False)
            ' A folder under the journal's file name makes every append throw, so the run is
            ' started with Start rather than StartWatching, which would wait for a journal entry.
            Directory.CreateDirectory(Path.Combine(run.Prog, "Journal_EDKB01ZV.txt"))
            File.WriteAllText(run.WatchDir & "zvi.txt", "")
            run.Start()
            Dim errorTxt = Path.Combine(run.Prog, "Error.txt")
            Assert.True(ServiceRun.WaitFor(Function() ServiceRun.ReadIfThere(errorTxt).Contains("BMS-Connection / XML:")))
            AssertDeliveryNotBackedUp(run)
        End Using
    End Sub

End Class
