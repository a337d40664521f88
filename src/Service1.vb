Option Strict On
Option Explicit On

Imports System.IO
Imports System.ComponentModel
Imports System.Diagnostics
Imports common.common

''' <summary>
''' Windows service that handles zv*.txt deliveries as they are created and, during daytime
''' hours, reports intervals in which nothing arrived.
''' </summary>
Public Class Service1
    Inherits System.ServiceProcess.ServiceBase
#Region " Component Designer generated code "

    Sub New()
        MyBase.New()

        ' This call is required by the Component Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call

    End Sub

    'UserService overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one user Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    Friend WithEvents chktimer As System.Timers.Timer
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.chktimer = New System.Timers.Timer
        CType(Me.chktimer, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'chktimer
        '
        ' OnStart enables it once the interval from parameters.cfg is set
        Me.chktimer.Enabled = False
        '
        'Service1
        '
        Me.ServiceName = "EDKB01ZV"
        CType(Me.chktimer, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

#End Region

    '***********************************************************************
    ' Variablendeklaration
    '***********************************************************************
    Dim FileWatch As New FileSystemWatcher
    Public m_Log As bms.Logging

    ''' <summary>
    ''' The order matters: the journal must exist before PrintLog can write to it, and
    ''' parameters must be loaded before the timer interval and watched folder can be read.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Add code here to start your service. This method should set things
        ' in motion so your service can do its work.
        Dim DB_Edoka As New EDOKA.DB_Connection

        System.Threading.Thread.Sleep(3000)

        Try
            '****************************************************************
            ' Initialisieren des Journals
            '****************************************************************
            LogInstanz(ENUM_LogStatus._New)
        Catch ex As Exception
            WriteLog("BMS-Connection / XML: " & ex.Message, ApplicationPath() & "Error.txt")
            m_Log = Nothing
            ' Returning here skips parameter loading, timer setup and the watcher, and the
            ' failure is only recorded in Error.txt beside the executable.
            Exit Sub
        End Try

        '****************************************************************
        ' Parameter laden
        '****************************************************************
        Globals.Params.Loadparameters()

        PrintLog("EDKB01ZV gestartet", ENUM_LogTyp.Beide, ENUM_InfoTyp.Typ_Information)

        ''********************************************
        '' D01ZV starten
        ''********************************************
        chktimer.Interval = Globals.Params.TimerIntervall
        ' Each time Enabled goes back to True the interval starts over, so an elapsed tick
        ' means a full interval passed without a handled delivery.
        chktimer.Enabled = True

        PrintLog("Timer Initialisiert", ENUM_LogTyp.Beide, ENUM_InfoTyp.Typ_Information)

        Try
            '****************************************************************
            ' Set up a file watcher to watch for zv*.txt
            '****************************************************************
            FileWatch.Path = Globals.Params.WatchDirectory
            FileWatch.IncludeSubdirectories = False
            FileWatch.Filter = "zv*.txt"
            AddHandler FileWatch.Created, AddressOf OnFileEvent
            FileWatch.EnableRaisingEvents = True

            PrintLog("Überwachung gestartet...", ENUM_LogTyp.Beide, ENUM_InfoTyp.Typ_Information)

        Catch ex As Exception
            ' The service keeps running with only the timer, which still moves leftovers and
            ' logs missing data.
            PrintLog("Fehler bei der Initialisierung des Filewacherobjekts auf " & Globals.Params.WatchDirectory, ENUM_LogTyp.Beide, ENUM_InfoTyp.Typ_Error)
        End Try
    End Sub

    ''' <summary>
    ''' Appends two lines and creates the file if it is missing. Errors are swallowed because
    ''' this is the fallback when the journal itself failed.
    ''' </summary>
    Private Sub WriteLog(ByVal stext As String, ByVal sPfad As String)
        Dim DateiObjekt As FileStream
        Dim Schreiber As StreamWriter
        Try
            DateiObjekt = New FileStream(sPfad, FileMode.Append)
            Schreiber = New StreamWriter(DateiObjekt)
            Schreiber.WriteLine("Fehler: " & CStr(Now))
            Schreiber.WriteLine("Fehlertext:" & stext)
            Schreiber.Close()
        Catch ex As Exception
        End Try
    End Sub

    Function ApplicationPath() As String
        ' The trailing backslash lets a file name be appended directly.
        ApplicationPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly.Location) & "\"
    End Function

    ''' <summary>
    ''' _Restart calls Ende on the current journal, so a journal must already have been created
    ''' with _New. _Close calls it only if there is one.
    ''' </summary>
    Private Sub LogInstanz(ByVal Typ As ENUM_LogStatus)

        Select Case Typ
            Case ENUM_LogStatus._New
                m_Log = New bms.Logging(2, Common.Common.JobType.EDKB01ZV)
                m_Log.Start()
            Case ENUM_LogStatus._Close
                If Not m_Log Is Nothing Then m_Log.Ende()
                m_Log = Nothing
            Case ENUM_LogStatus._Restart
                m_Log.Ende()
                m_Log = Nothing
                m_Log = New bms.Logging(2, Common.Common.JobType.EDKB01ZV)
                m_Log.Start()
                PrintLog("Überwachung gestartet...", ENUM_LogTyp.Beide, ENUM_InfoTyp.Typ_Information)
        End Select
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread once for each created matching file, so several deliveries
    ''' can wait and run concurrently.
    ''' </summary>
    Private Sub OnFileEvent(ByVal source As Object, ByVal e As FileSystemEventArgs)

        Dim objects As DirectoryInfo
        Dim NewTransDocs As FileInfo()
        Dim ReturnDocs As FileInfo()
        Dim file As FileInfo
        Dim retval As Integer
        Try
            ' This stops the no-data check while a delivery is handled. Finally enables it
            ' again, so the interval starts over after each delivery, even one that failed.
            chktimer.Enabled = False

            ' Str puts a leading space before positive numbers, so LTrim is needed here. For
            ' example, 300000 / 60 / 1000 gives "5".
            PrintLog("Datei zvdaten.txt wird angeliefert - " & LTrim(Str(Globals.Params.Wait_Before_Start_EDKB01 / 60 / 1000)) & " Minuten warten", ENUM_LogTyp.Beide, ENUM_InfoTyp.Typ_Information)
            System.Threading.Thread.Sleep(Globals.Params.Wait_Before_Start_EDKB01)

            objects = New DirectoryInfo(Globals.Params.WatchDirectory)
            NewTransDocs = objects.GetFiles("zvi*.txt")
            ReturnDocs = objects.GetFiles("zvc*.txt")

            '**********************************
            ' Index auswerten
            '**********************************
            For Each file In NewTransDocs

                IO.File.Copy(e.FullPath, Globals.Params.SaveDir & Format(Now, "yyyyMMddHHmmss") & "_" & e.Name)
                PrintLog("Datei " & e.FullPath & " gesichert", ENUM_LogTyp.Beide, ENUM_InfoTyp.Typ_Information)

                ' This is an exact, case-sensitive string comparison, so any other drive,
                ' folder or letter case skips indexing, mail and the journal restart.
                If e.FullPath = "D:\EDOKA\EDKB01\zvIndex.txt" Then
                    ' Wait is True, so this handler blocks until the indexing program exits
                    ' before the marker is touched.
                    retval = Shell(Globals.ApplicationPath & Globals.Params.ParamsEDKB01, AppWinStyle.NormalFocus, True)
                    ' If HostIndex.ok is missing, the copy throws and the delete, mail and
                    ' restart are skipped. WatchDirectory must end with a separator.
                    IO.File.Copy(Globals.Params.WatchDirectory & "HostIndex.ok", Globals.Params.SaveDir & Format(Now, "yyyyMMddHHmmss") & "_HostIndex.ok")
                    ' Hour > 8 means from 09:00 onward. Before then the marker stays in the
                    ' folder.
                    If Now.Hour > 8 Then
                        IO.File.Delete(Globals.Params.WatchDirectory & "HostIndex.ok")
                        PrintLog("Datei " & Globals.Params.WatchDirectory & "HostIndex.ok gelöscht", ENUM_LogTyp.Beide, ENUM_InfoTyp.Typ_Information)
                    End If
                    Sendmail(Globals.Params.MailAdresseOK, 0)
                    LogInstanz(ENUM_LogStatus._Restart)
                End If

                ' The delivery is backed up and indexed once, however many zvi*.txt files lie
                ' in the folder.
                Exit For

            Next

        Catch ex As Exception
            PrintLog("Fehler: " & ex.Message, ENUM_LogTyp.Beide, ENUM_InfoTyp.Typ_Error)
        Finally
            chktimer.Enabled = True
        End Try

    End Sub

    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.
        FileWatch.EnableRaisingEvents = False
        chktimer.Enabled = False
        PrintLog("Service gestoppt", ENUM_LogTyp.Beide, ENUM_InfoTyp.Typ_Information)
        LogInstanz(ENUM_LogStatus._Close)
    End Sub

    Public Enum ENUM_LogTyp As Integer
        Eventlog = 1
        Journal = 2
        Beide = 3
    End Enum

    Public Enum ENUM_InfoTyp As Integer
        Typ_Information = 1
        Typ_Error = 3
        Typ_Warning = 2
    End Enum

    Public Sub PrintLog(ByVal message As String, ByVal sTyp As ENUM_LogTyp, ByVal eventmessage As ENUM_InfoTyp)

        ' Journal failures, including a journal that was never created, are swallowed so
        ' logging never throws.
        If sTyp = ENUM_LogTyp.Journal Or sTyp = ENUM_LogTyp.Beide Then
            Try
                m_Log.Log(message, eventmessage)
            Catch ex As Exception
            End Try
        End If

        If sTyp = ENUM_LogTyp.Eventlog Or sTyp = ENUM_LogTyp.Beide Then

            Dim sevent As EventLogEntryType

            Select Case eventmessage
                Case ENUM_InfoTyp.Typ_Information
                    sevent = EventLogEntryType.Information
                Case ENUM_InfoTyp.Typ_Error
                    sevent = EventLogEntryType.Error
                Case ENUM_InfoTyp.Typ_Warning
                    sevent = EventLogEntryType.Warning
            End Select

            Try
                ' Event-Log-Objekt erzeugen:
                Dim EV As New EventLog
                ' Creating the source needs rights to write the registry, and a failure only
                ' drops the event log entry.
                If Not EventLog.SourceExists("EDKB01ZV") Then
                    EventLog.CreateEventSource("EDKB01ZV", "EDKB01ZV")
                End If

                EV.BeginInit()

                ' Eintrag schreiben
                EventLog.WriteEntry("EDKB01ZV", message, sevent)
                EV.EndInit()

            Catch ex As Exception
            End Try
        End If

    End Sub

    Private Sub chktimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles chktimer.Elapsed

        ' Hours 10 through 18 inclusive, so ticks before 10:00 or from 19:00 do nothing.
        If e.SignalTime.Hour > 9 And e.SignalTime.Hour < 19 Then

            CheckErrorDoks()
            ' This writes to the journal only, not the event log, and throws if no journal
            ' exists.
            m_Log.Log("Innerhalb der letzten " & LTrim(Str(Globals.Params.TimerIntervall / 60 / 1000)) & " Minuten wurden keine ZV-Daten angeliefert / " & Format(Now, "yyyyMMddHHmmss"), Common.Common.JournalEntryType.Error)
            '********************************************************
            ' Zurücklegen (zur Sicherheit)
            '********************************************************
            LogInstanz(ENUM_LogStatus._Restart)
        End If
    End Sub

    ''' <summary>
    ''' Moves every zv*.txt file to SaveDirError with a timestamp prefix. The first failure ends
    ''' the loop silently and leaves the remaining files in place.
    ''' </summary>
    Private Sub CheckErrorDoks()
        Dim objects As DirectoryInfo
        Dim reportdokuments As FileInfo()
        Dim File As FileInfo
        Try
            objects = New DirectoryInfo(Globals.Params.WatchDirectory)
            reportdokuments = objects.GetFiles("zv*.txt")

            For Each File In reportdokuments
                ' Datei kopieren
                IO.File.Move(Globals.Params.WatchDirectory & File.Name, Globals.Params.SaveDirError & Format(Now, "yyyyMMddHHmmss") & "_" & File.Name)
                PrintLog("Datei " & Globals.Params.WatchDirectory & File.Name & " gesichert", ENUM_LogTyp.Beide, ENUM_InfoTyp.Typ_Error)
            Next

        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Only msg 0 fills in the texts. Any other value sends empty ones. Returns False after
    ''' logging a send failure.
    ''' </summary>
    Public Function Sendmail(ByVal email As String, ByVal msg As Integer) As Boolean

        Dim EK_Common As New Common.Common
        Dim text As String = ""
        Dim Betreff As String = ""
        Dim body As String = ""

        Select Case msg
            Case 0

                body = "EDKB01ZV - Return 0: EDKB01ZV Erfolgreich beendet / " & Format(Now, "yyyyMMddHHmmss")
                text = "EDKB01ZV - Return 0: EDKB01ZV Erfolgreich beendet."
        End Select

        Try
            '**********************************
            ' Mail versenden
            '**********************************
            EK_Common.SendMail(email, body, text)
            Sendmail = True
        Catch ex As Exception
            '**********************************
            ' Fehler beim Versenden
            '**********************************
            Sendmail = False
            PrintLog("Fehler: " & ex.Message, ENUM_LogTyp.Beide, ENUM_InfoTyp.Typ_Error)
        End Try
    End Function

    Public Enum ENUM_LogStatus As Integer
        ''' <summary>
        ''' A leading underscore makes a name non-CLS-compliant, which is why each member
        ''' carries the attribute.
        ''' </summary>
        <CLSCompliant(False)> _New = 1
        <CLSCompliant(False)> _Close = 2
        <CLSCompliant(False)> _Restart = 3
    End Enum

End Class
