' Holds the service settings read from parameters.cfg in the entry assembly's folder.
' Loadparameters reads nine lines in a fixed order through the module-level reader oread, takes
' the text after "=" with ParamValue, and assigns each property. The two interval setters turn
' minutes into milliseconds. Load errors are returned as the exception message, not thrown.
Imports System.IO

Public Class ClsParameters
    Private m_applicationid As String
    Private m_watchdirectory As String
    Private m_SaveDir As String
    Private m_paramsedkb01 As String
    Private m_timerintervall As Integer
    Private m_Wait_Before_Start_EDKB01 As Integer
    Private m_MailadresseOK As String
    Private m_MailadresseNOK As String
    Private m_SaveDirError As String
    Private m_pathtemp As String
    Private m_cmddatei As String
    Private m_copystat As String
    Private m_Zeitintervall As Integer

    Public Property ApplicationID() As String
        Get
            Return m_applicationid
        End Get
        Set(ByVal Value As String)
            m_applicationid = Value
        End Set

    End Property
    Public Property WatchDirectory() As String
        Get
            Return m_watchdirectory
        End Get
        Set(ByVal Value As String)
            m_watchdirectory = Value
        End Set
    End Property
    Public Property SaveDir() As String
        Get
            Return m_SaveDir
        End Get
        Set(ByVal Value As String)
            m_SaveDir = Value
        End Set
    End Property
    Public Property ParamsEDKB01() As String
        Get
            Return m_paramsedkb01
        End Get
        Set(ByVal Value As String)
            m_paramsedkb01 = Value
        End Set
    End Property
    Public Property TimerIntervall() As Integer
        Get
            Return m_timerintervall
        End Get
        Set(ByVal Value As Integer)
            ' The input is in minutes and is stored in milliseconds, so 5 becomes 300000. Above
            ' 35791 minutes the Integer product overflows. Assigning the getter's value back
            ' multiplies it by 60000 again.
            m_timerintervall = Value * 60 * 1000
        End Set
    End Property
    Public Property Wait_Before_Start_EDKB01() As Integer
        Get
            Return m_Wait_Before_Start_EDKB01
        End Get
        Set(ByVal Value As Integer)
            ' Uses the same minutes-to-milliseconds rule as TimerIntervall.
            m_Wait_Before_Start_EDKB01 = Value * 60 * 1000
        End Set
    End Property

    Public Property MailAdresseOK() As String
        Get
            Return m_MailadresseOK
        End Get
        Set(ByVal Value As String)
            m_MailadresseOK = Value
        End Set
    End Property

    Public Property MailAdresseNOK() As String
        Get
            Return m_MailadresseNOK
        End Get
        Set(ByVal Value As String)
            m_MailadresseNOK = Value
        End Set
    End Property

    Public Property SaveDirError() As String
        Get
            Return m_SaveDirError
        End Get
        Set(ByVal Value As String)
            m_SaveDirError = Value
        End Set
    End Property

    Public Property PathTemp() As String
        Get
            Return m_pathtemp
        End Get
        Set(ByVal Value As String)
            m_pathtemp = Value
        End Set
    End Property

    Public Property CMDDatei() As String
        Get
            Return m_cmddatei
        End Get
        Set(ByVal Value As String)
            m_cmddatei = Value
        End Set
    End Property

    Public Property CMDCopyStat() As String
        Get
            Return m_copystat
        End Get
        Set(ByVal Value As String)
            m_copystat = Value
        End Set
    End Property
    Public Property Zeitintervall() As Integer
        Get
            Return m_Zeitintervall
        End Get
        Set(ByVal Value As Integer)
            m_Zeitintervall = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns "" on success, or the exception message on failure. The lines in the file must
    ''' follow the assignment order below. PathTemp, CMDDatei, CMDCopyStat and Zeitintervall are
    ''' never read here.
    ''' </summary>
    Public Function Loadparameters() As String
        Try

            oread = File.OpenText(ApplicationPath() & "parameters.cfg")
            Me.ApplicationID = ParamValue(oread.ReadLine)
            Me.WatchDirectory = ParamValue(oread.ReadLine)
            Me.SaveDir = ParamValue(oread.ReadLine)
            Me.ParamsEDKB01 = ParamValue(oread.ReadLine)
            ' CInt throws on a non-numeric value. The Catch then ends the load, and the properties
            ' assigned before it keep their new values.
            Me.TimerIntervall = CInt(ParamValue(oread.ReadLine))
            Me.Wait_Before_Start_EDKB01 = CInt(ParamValue(oread.ReadLine))
            Me.MailAdresseOK = ParamValue(oread.ReadLine)
            Me.MailAdresseNOK = ParamValue(oread.ReadLine)
            Me.SaveDirError = ParamValue(oread.ReadLine)
            oread.Close()
            Return ""
        Catch ex As Exception
            ' oread is module-level, so after a failed open it can still refer to an earlier
            ' reader rather than Nothing.
            If Not oread Is Nothing Then oread.Close()
            Return ex.Message
        End Try
    End Function

    Private Function ParamValue(ByVal sinput As String) As String
        Dim nameValue() As String
        nameValue = Split(sinput, "=")
        ' Returns the text between the first and second "=", so "SaveDir=D:\out" gives "D:\out". A
        ' line without "=" throws IndexOutOfRangeException, and Loadparameters reports that
        ' message.
        Return nameValue(1)
    End Function

End Class
