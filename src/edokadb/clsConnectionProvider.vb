Imports System.Data.SqlClient

Namespace edokadb

    '*--------------------------------------------------------------------------
    ' FUNKTION:         clsConnectionProvider
    ' ZWECK:            Holds one connection that several DB classes share
    '                   through clsDBInteractionBase.cpMainConnectionProvider
    '--------------------------------------------------------------------------
    Public Class clsConnectionProvider

        '
        ' The shared connection; the provider owns it
        '
        Private m_scoDBConnection As New SqlConnection

        Public ReadOnly Property scoDBConnection() As SqlConnection
            Get
                Return m_scoDBConnection
            End Get
        End Property

        '
        ' Reads and writes the connection string of the shared connection
        '
        Public Property sConnectionString() As String
            Get
                Return m_scoDBConnection.ConnectionString
            End Get
            Set(ByVal Value As String)
                m_scoDBConnection.ConnectionString = Value
            End Set
        End Property

    End Class

End Namespace
