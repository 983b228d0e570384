Imports System.Data.SqlClient

Namespace edokadb

''' <summary>
''' Holds a connection string for the table classes. No transaction is ever started through it, so
''' none is pending.
''' </summary>
Public Class clsConnectionProvider

    Public Property sConnectionString As String
    Public ReadOnly Property bIsTransactionPending As Boolean
    Public ReadOnly Property stCurrentTransaction As SqlTransaction

End Class
End Namespace
