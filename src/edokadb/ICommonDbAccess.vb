' Declares a contract of five data methods: three report success as a Boolean, and two return rows
' as a DataTable.
Option Strict On
Option Explicit On

Imports System.Data
Imports System.Data.SqlClient
Namespace edokadb
    Public Interface ICommonDBAccess
        Function Insert() As Boolean
        Function Update() As Boolean
        Function Delete() As Boolean
        Function SelectOne() As DataTable
        Function SelectAll() As DataTable
    End Interface
End Namespace
