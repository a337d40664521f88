' Stand-in for the maker's bms journal library, with only the members that EDKB01ZV calls.
' The journal is a text file beside the program: one line per entry with time, job, entry
' type and text. A journal that can't be written throws, as the real one does without its
' connection.
Imports System.IO

Namespace bms

    Public Class Logging

        Private m_sPfad As String
        Private m_eJob As Common.Common.JobType

        Public Sub New(ByVal iApplikation As Integer, ByVal eJob As Common.Common.JobType)
            m_eJob = eJob
            m_sPfad = Path.Combine(Path.GetDirectoryName(GetType(Logging).Assembly.Location), "Journal_" & eJob.ToString & ".txt")
        End Sub

        Public Sub Start()
            Log("Journal Start", Common.Common.JournalEntryType.Information)
        End Sub

        Public Sub Ende()
            Log("Journal Ende", Common.Common.JournalEntryType.Information)
        End Sub

        ''' <summary>
        ''' Takes a Common.JournalEntryType or any enum of the same values.
        ''' </summary>
        Public Sub Log(ByVal sText As String, ByVal iTyp As Integer)
            SyncLock GetType(Logging)
                File.AppendAllText(m_sPfad, String.Format("{0:yyyy-MM-dd HH:mm:ss} {1} {2}: {3}{4}", Now, m_eJob, CType(iTyp, Common.Common.JournalEntryType), sText, Environment.NewLine))
            End SyncLock
        End Sub

    End Class

End Namespace
