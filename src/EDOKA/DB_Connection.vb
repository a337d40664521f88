' Reads the first line of edokaconn.cfg once, before first use, as conn_edoka's connection string.
Imports System.IO

Namespace EDOKA

Public Class DB_Connection


    Shared Sub New()
        oread = File.OpenText(ApplicationPath() & "edokaconn.cfg")
        sConnectionString_edoka = oread.ReadLine
        oread.Close()
        conn_edoka.sConnectionString = sConnectionString_edoka
    End Sub
End Class
End Namespace
