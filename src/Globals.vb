Imports System.IO
Imports System.Reflection


Module Globals
    Public Params As New ClsParameters
    ''' <summary>
    ''' Shared by Loadparameters and DB_Connection, which each open and close it in turn.
    ''' </summary>
    Public oread As StreamReader
    Public sConnectionString_edoka As String
    Public sConnectionString_journale As String
    Public sConnectionString_ams As String

    'Die von der Befehlszeile eingegebenen Argumente
    Public args() As String = System.Environment.GetCommandLineArgs()
    '
    ' Connection
    '
    Public conn_edoka As edokadb.clsConnectionProvider = New edokadb.clsConnectionProvider
    Public conn_journale As edokadb.clsConnectionProvider = New edokadb.clsConnectionProvider
    Public conn_ams As edokadb.clsConnectionProvider = New edokadb.clsConnectionProvider


    ''' <summary>
    ''' The trailing backslash lets file names be appended directly. Anchoring to the executable's
    ''' folder matters because a service does not start in that folder.
    ''' </summary>
    Public Function ApplicationPath() As String

        ' Remove the name of the file holding the calling code.
        Return Path.GetDirectoryName( _
            [Assembly].GetEntryAssembly.Location) & "\"

    End Function

End Module
