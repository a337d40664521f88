Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Runs the built EDKB01ZV.exe through stubs/run-service.sh under a fixed clock, in a scratch
''' folder with its own copy of the program and its own parameters.cfg. Dispose stops it.
''' </summary>
Public Class ServiceRun
    Implements IDisposable

    ' tests/bin/<Configuration>/net48, two levels below the project's root and its src/bin
    Private Shared ReadOnly TestDir As String = Path.GetDirectoryName(New Uri(GetType(ServiceRun).Assembly.CodeBase).LocalPath)
    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(TestDir, "..", "..", "..", ".."))
    Private Shared ReadOnly ProgramDir As String = Path.Combine(Root, "src", "bin", New DirectoryInfo(TestDir).Parent.Name, "net48")

    Public ReadOnly Work As String = Path.Combine(Path.GetTempPath(), "edkb01zv-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Prog As String = Path.Combine(Work, "prog")
    Public ReadOnly WatchDir, SaveDir, ErrorDir As String
    Private m_Service As Process

    ''' <summary>
    ''' With index, the folders are those of the shipped parameters.cfg, laid out as
    ''' run-service.sh does; else plain absolute folders in the scratch folder.
    ''' </summary>
    Public Sub New(ByVal index As Boolean, Optional ByVal minutes As Integer = 60)
        Directory.CreateDirectory(Prog)
        For Each f In Directory.GetFiles(ProgramDir).Where(Function(n) Not n.EndsWith(".txt") AndAlso Not n.EndsWith(".log"))
            File.Copy(f, Path.Combine(Prog, Path.GetFileName(f)))
        Next
        Dim names = If(index, {"D:\EDOKA\EDKB01\", "D:\EDOKA\Sicherung\", "D:\EDOKA\Fehler\"}, {Work & "/watch/", Work & "/save/", Work & "/error/"})
        WatchDir = Path.Combine(Work, names(0))
        SaveDir = Path.Combine(Work, names(1).Replace("\", "/"))
        ErrorDir = Path.Combine(Work, names(2).Replace("\", "/"))
        For Each d In {WatchDir, SaveDir, ErrorDir}
            Directory.CreateDirectory(d)
        Next
        File.WriteAllLines(Path.Combine(Prog, "parameters.cfg"), {"ApplicationID=EDKB01ZV", "WatchDirectory=" & names(0), "SaveDir=" & names(1), "ParamsEDKB01=EDKB01.exe", "TimerIntervall=" & minutes, "Wait_Before_Start_EDKB01=0", "MailAdresseOK=ok@localhost", "MailAdresseNOK=nok@localhost", "SaveDirError=" & names(2)})
    End Sub

    Public Sub Start(Optional ByVal clock As String = "@2026-12-15 11:00:00")
        m_Service = Process.Start(New ProcessStartInfo("faketime", String.Format("-f ""{0}"" sh ""{1}/stubs/run-service.sh"" ""{2}"" ""{3}""", clock, Root, Work, Prog)) With {.UseShellExecute = False})
    End Sub

    ''' <summary>
    ''' Starts the service and waits until it watches its folder.
    ''' </summary>
    Public Sub StartWatching(Optional ByVal clock As String = "@2026-12-15 11:00:00")
        Start(clock)
        Assert.True(WaitFor(Function() Journal.Contains("Überwachung gestartet...")), Journal)
    End Sub

    Public ReadOnly Property Journal As String
        Get
            Return ReadIfThere(Path.Combine(Prog, "Journal_EDKB01ZV.txt"))
        End Get
    End Property

    ''' <summary>
    ''' The journal was ended and started again.
    ''' </summary>
    Public ReadOnly Property Restarted As Boolean
        Get
            Return Text.RegularExpressions.Regex.Matches(Journal, "Journal Start").Count = 2
        End Get
    End Property

    Public Shared Function ReadIfThere(ByVal file As String) As String
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function

    ''' <summary>
    ''' Polls until the condition holds or the time is up; returns the condition's last value.
    ''' </summary>
    Public Shared Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 30) As Boolean
        Dim ende = Now.AddSeconds(seconds)
        Do Until condition() OrElse Now > ende
            Thread.Sleep(200)
        Loop
        Return condition()
    End Function

    ''' <summary>
    ''' Sends SIGTERM, as the service control manager's stop, and waits for the end.
    ''' </summary>
    Public Sub [Stop]()
        Dim lock = Path.Combine(Work, "EDKB01ZV.lock")
        If m_Service Is Nothing OrElse m_Service.HasExited OrElse Not WaitFor(Function() ReadIfThere(lock).Trim <> "", 10) Then Return
        Dim pid = ReadIfThere(lock).Trim
        Process.Start("kill", pid).WaitForExit()
        If Not m_Service.WaitForExit(20000) Then Process.Start("kill", "-9 " & pid).WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
        Try
            Directory.Delete(Work, True)
        Catch ex As IOException
        End Try
    End Sub

End Class

''' <summary>
''' Takes the mails sent to 127.0.0.1:2525, the SMTP server of the program's App.config, and
''' keeps each one's text.
''' </summary>
Public Class SmtpListener
    Implements IDisposable

    Public ReadOnly Mails As New List(Of String)
    Private ReadOnly m_Listener As New TcpListener(IPAddress.Loopback, 2525)

    Public Sub New()
        m_Listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        m_Listener.Start()
        Dim t As New Thread(AddressOf Accept) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub Accept()
        Try
            Do
                Using client = m_Listener.AcceptTcpClient, stream = client.GetStream, reader As New StreamReader(stream), writer As New StreamWriter(stream)
                    writer.NewLine = vbCrLf
                    writer.AutoFlush = True
                    writer.WriteLine("220 localhost")
                    Dim mail As String = Nothing
                    Dim line = reader.ReadLine
                    Do Until line Is Nothing OrElse line.StartsWith("QUIT")
                        If mail Is Nothing Then
                            If line.StartsWith("DATA") Then mail = ""
                            writer.WriteLine(If(line.StartsWith("DATA"), "354 go on", "250 OK"))
                        ElseIf line = "." Then
                            SyncLock Mails
                                Mails.Add(mail)
                            End SyncLock
                            mail = Nothing
                            writer.WriteLine("250 OK")
                        Else
                            mail &= line & vbLf
                        End If
                        line = reader.ReadLine
                    Loop
                    If line IsNot Nothing Then writer.WriteLine("221 bye")
                End Using
            Loop
        Catch ex As Exception
            ' the listener was stopped
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Listener.Stop()
    End Sub

End Class
