' Stand-in for the maker's common library, with only the members that EDKB01ZV calls.
' SendMail sends a real mail through the SMTP server that the program's App.config names.
Imports System.Net.Mail

Namespace Common

    Public Class Common

        Public Enum JobType As Integer
            EDKB01ZV
        End Enum

        Public Enum JournalEntryType As Integer
            Information = 1
            Warning = 2
            [Error] = 3
        End Enum

        ''' <summary>
        ''' Sender, host and port come from mailSettings; throws when the mail can't be sent.
        ''' </summary>
        Public Sub SendMail(ByVal recipient As String, ByVal subject As String, ByVal text As String)
            Using client As New SmtpClient, message As New MailMessage
                message.To.Add(recipient)
                message.Subject = subject
                message.Body = text
                client.Send(message)
            End Using
        End Sub

    End Class

End Namespace
