' Stand-in for the indexing program EDKB01 that the service runs: it appends one line with the
' time and its command line to EDKB01.log beside it and exits with 0.
Imports System.IO

Module EDKB01

    Function Main() As Integer
        File.AppendAllText(Path.Combine(Path.GetDirectoryName(Reflection.Assembly.GetEntryAssembly.Location), "EDKB01.log"), String.Format("{0:yyyy-MM-dd HH:mm:ss} {1}{2}", Now, Environment.CommandLine, Environment.NewLine))
        Return 0
    End Function

End Module
