Imports System.Data.SqlClient
Imports EDKB01ZV.edokadb

''' <summary>
''' The database base class, through a minimal class that inherits it, as the program's table
''' classes would.
''' </summary>
Public Class DbInteractionTests

    Private Class Table
        Inherits clsDBInteractionBase

        Public ReadOnly Property Connection As SqlConnection
            Get
                Return m_scoMainConnection
            End Get
        End Property
    End Class

    <Fact>
    Public Sub OwnConnection_AndProvidersConnection()
        ' Declared outside the Using block so that its Disposed event can still be checked after
        ' the table has been disposed.
        Dim own As SqlConnection
        Dim ownDisposed = False
        Using table As New Table
            Assert.Equal(CInt(LLBLError.AllOk), table.iErrorCode.Value)
            ' Without a provider, the connection string set on the table goes to the table's own
            ' connection, as the next lines check.
            table.sConnectionString = "Data Source=own;Initial Catalog=edoka"
            own = table.Connection
            Assert.Equal("Data Source=own;Initial Catalog=edoka", own.ConnectionString)
            ' The handler is attached before End Using, so the assertion after the block shows
            ' that disposing the table disposes the connection it owns.
            AddHandler own.Disposed, Sub() ownDisposed = True
        End Using
        Assert.True(ownDisposed)

        conn_edoka.sConnectionString = "Data Source=edoka;Initial Catalog=edoka"
        Dim sharedDisposed = False
        ' This handler shows that disposing a table that uses the provider leaves the provider's
        ' connection undisposed, and its connection string stays unchanged.
        AddHandler conn_edoka.scoDBConnection.Disposed, Sub() sharedDisposed = True
        Using table As New Table
            table.cpMainConnectionProvider = conn_edoka
            ' Assert.Same shows the table uses the provider's connection object itself, not a copy
            ' of it.
            Assert.Same(conn_edoka.scoDBConnection, table.Connection)
            Assert.Equal("Data Source=edoka;Initial Catalog=edoka", table.Connection.ConnectionString)
        End Using
        Assert.False(sharedDisposed)
        Assert.Equal("Data Source=edoka;Initial Catalog=edoka", conn_edoka.sConnectionString)
    End Sub

    <Fact>
    Public Sub NothingAsProvider_Throws()
        Using table As New Table
            ' Assigning Nothing as the provider must throw ArgumentNullException.
            Assert.Throws(Of ArgumentNullException)(Sub() table.cpMainConnectionProvider = Nothing)
        End Using
    End Sub

    <Fact>
    Public Sub BaseOperations_AreNotImplemented()
        Using table As New Table
            ' The table overrides none of the five operations, so each call must throw
            ' NotImplementedException from the base class.
            Assert.Throws(Of NotImplementedException)(Sub() table.Insert())
            Assert.Throws(Of NotImplementedException)(Sub() table.Update())
            Assert.Throws(Of NotImplementedException)(Sub() table.Delete())
            Assert.Throws(Of NotImplementedException)(Sub() table.SelectOne())
            Assert.Throws(Of NotImplementedException)(Sub() table.SelectAll())
        End Using
    End Sub

End Class
