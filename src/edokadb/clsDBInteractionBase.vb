Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Runtime.InteropServices


Namespace edokadb

    '*--------------------------------------------------------------------------
    ' FUNKTION:         clsDBInteractionBase
    ' ZWECK:            Base class for all DB class
    '                   
    '
    ' PARAMETER:        
    '                   
    '
    '--------------------------------------------------------------------------
    Partial Public MustInherit Class clsDBInteractionBase
        Implements IDisposable
        Implements ICommonDBAccess

#Region "Variablen"

        '
        ' Implementation which is inherited from the ICommonDBAccess
        '
        ' Every class that inherits from this class has got access to the connection object SCOMainConnection
        '
        ' Every class that inherits from this class has got access to an ErrorCode object IErrorCode
        '

        '
        ' Accessible from all derivative classes
        '

        '
        ' Database connection which is needed when working with the database
        '
        Protected m_scoMainConnection           As SqlConnection

        '
        ' Accessible from all derivative classes
        '

        '
        ' Contains the error code returned from a stored procedure call
        '
        Protected m_iErrorCode                  As SqlTypes.SqlInt32
        '
        ' Accessible from all derivative classes
        ' 
        ' Boolean with wich we handle the connection object SCOMainConnection
        Protected m_bMainConnectionIsCreatedLocal As Boolean


        ' Die Implementierung einer IDisposable-Schnittstelle
        ' Wird als wichtig gehalten
        ' 
        ' Explizise Freigabe von Ressourcen
        Protected m_cpMainConnectionProvider As clsConnectionProvider

        '
        ' Connectionstring for m_cpMainConnectionProvider
        Private m_sConnectionString             As String

        '
        ' Var to check if the class is disposed or not
        '
        Private m_bIsDisposed                   As Boolean
#End Region

#Region "Construction / Destruction"

        Public Sub New()
            MyBase.New()

            ' initialize base class variables
            InitClass()
        End Sub

        '
        ' Gives the object its own connection, which Dispose closes
        '
        Private Sub InitClass()
            m_scoMainConnection = New SqlConnection
            m_bMainConnectionIsCreatedLocal = True
            m_iErrorCode = New SqlInt32(LLBLError.AllOk)
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Geerbt von der Schnittstelle IDispos
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Dispose() Implements System.IDisposable.Dispose

            ' Other code is placed in the protected bIsDisposing version of Dispose
            '
            ' Call out to both managed and unmanaged code
            '
            Dispose(True)

            '
            ' The GarbageCollector(GC) is told not to run the destruktor(finializer)
            '
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' geerbt von der Schnittstelle IDisposable
        ''' <param name="bIsDisposing">Wahrheitswert um Systemressourcen freizugeben</param>
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overridable Sub Dispose(ByVal bIsDisposing As Boolean)


            ' Test whether or not the object is already "disposed" 
            ' (that is, whether or not its resources have been freed). 
            If Not Me.m_bIsDisposed Then

                ' Only the True path releases anything. With False, or on any repeated call, the
                ' outer check or this test skips the release and just sets the disposed flag, so
                ' calling Dispose twice is harmless.
                If bIsDisposing Then
                    '
                    ' Dispose only managed resources and the Connection-Object
                    If m_bMainConnectionIsCreatedLocal Then
                        ' If a connection on a local Object was created then Dispose it
                        m_scoMainConnection.Close()
                        ' A connection taken from a provider leaves the flag False and is never
                        ' closed here; it is only dropped below, because the provider owns it.
                        m_scoMainConnection.Dispose()
                        ' To be sure, to avoid accidentially Disposing, as soon as the Connection Object passed
                        ' from a class a parameter
                        m_bMainConnectionIsCreatedLocal = True

                    End If

                    ' The ConnectionProviderObject may never be disposed.
                    ' At least the ConnectionProvider will invoke the "Dispose" Method in its Destructor 
                    ' Method (com. finalizer)
                    ' The deletion of this object isn`t called, because if an EXCEPTION is thrown in the Provider 
                    ' Dispose Method the GC would not collect the object. So we have to set this 
                    ' object manually to NOTHING


                    m_cpMainConnectionProvider = Nothing
                    ' Call Dispose on child objects such as a DataSet, DataTable, 
                    ' or Components that expose a public Dispose method. 
                    m_scoMainConnection = Nothing
                End If

                ' Release unmanaged resources. If disposing is false,  
                ' only the following code is executed. 
                ' Set a flag to indicate that this object is disposed. 
                ' 
            End If
            ' Note that this is not thread safe. 
            Me.m_bIsDisposed = True

        End Sub
        '
        ' This is a TEMPLATE METHOD DESIGN PATTERN which may be used when implementing 
        ' any other Data Access Object zB. one for SQL Server or Oracle

        Public Overridable Function Insert() As Boolean Implements ICommonDBAccess.Insert
            ' The base versions of Insert, Delete, Update, SelectOne and SelectAll all throw. A
            ' derived class must override each operation it offers, or callers get
            ' NotImplementedException.
            Throw New NotImplementedException

        End Function

        Public Overridable Function Delete() As Boolean Implements ICommonDBAccess.Delete
            Throw New NotImplementedException

        End Function

        Public Overridable Function Update() As Boolean Implements ICommonDBAccess.Update
            Throw New NotImplementedException

        End Function

        Public Overridable Function SelectOne() As DataTable Implements ICommonDBAccess.SelectOne
            Throw New NotImplementedException

        End Function

        Public Overridable Function SelectAll() As DataTable Implements ICommonDBAccess.SelectAll
            Throw New NotImplementedException

        End Function

#End Region

#Region "Properties"
        '
        ' Write the DB-Connection which will be a class to serve
        ' 
        Public WriteOnly Property cpMainConnectionProvider() As clsConnectionProvider
            Set(ByVal Value As clsConnectionProvider)

                ' Rejecting Nothing first leaves the current connection untouched when the call
                ' fails.
                If Value Is Nothing Then
                    ' we may not received an empty/emtpy string
                    Throw New ArgumentNullException("cpMainConnectionProvider", _
                      "Nothing passed as value to this property which is not allowed.")
                End If

                '
                ' remove any existing Connection
                '
                If Not m_scoMainConnection Is Nothing Then
                    ' Only a connection this object created is closed. One taken from a provider
                    ' may still be in use by others, so it is just dereferenced.
                    If m_bMainConnectionIsCreatedLocal Then

                        m_scoMainConnection.Close()
                        m_scoMainConnection.Dispose()

                    End If

                    m_scoMainConnection = Nothing
                End If

                m_cpMainConnectionProvider = Value
                '
                ' When a COnnectionprovider is used then copy the Connectionobject
                ' to the local Connectionobject
                '
                m_scoMainConnection = m_cpMainConnectionProvider.scoDBConnection
                ' Ownership stays with the provider. False keeps Dispose and a later provider swap
                ' from closing the shared connection.
                m_bMainConnectionIsCreatedLocal = False
            End Set
        End Property

        '
        ' Errorcode which gets returned from a call to a stored procedure
        ' 
        Public ReadOnly Property iErrorCode() As SqlInt32
            Get
                ' SqlInt32 can hold Null. Check IsNull before reading Value if no stored procedure
                ' result has been written yet.
                Return m_iErrorCode
            End Get
        End Property

        '
        ' Write the Main Connection String 
        ' 
        Public Property sConnectionString() As String
            Get
                Return (m_sConnectionString)
            End Get

            Set(ByVal Value As String)
                ' Changing the string on an open SqlConnection throws InvalidOperationException.
                ' With no connection yet this throws NullReferenceException, and the field above
                ' keeps the new value anyway. After a provider is assigned, this rewrites the
                ' provider's own connection, so every class sharing it sees the change.
                m_sConnectionString = Value
                '
                ' Don`t create a new Connection object
                ' but reuse the existing one and change
                ' its connection string
                m_scoMainConnection.ConnectionString = m_sConnectionString

            End Set
        End Property


#End Region

    End Class

End Namespace
