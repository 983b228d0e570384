Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Namespace edokadb

''' <summary>
''' Base of the table classes: each instance has its own connection, made from conn_edoka's
''' connection string, which the table class opens and closes around every call.
''' </summary>
Public MustInherit Class clsDBInteractionBase
    Implements ICommonDBAccess

    Protected m_scoMainConnection As SqlConnection
    Protected m_bMainConnectionIsCreatedLocal As Boolean
    Protected m_cpMainConnectionProvider As clsConnectionProvider
    Protected m_iErrorCode As SqlInt32

    Public Sub New()
        m_scoMainConnection = New SqlConnection(conn_edoka.sConnectionString)
        m_bMainConnectionIsCreatedLocal = True
    End Sub

    Public MustOverride Function Insert() As Boolean Implements ICommonDBAccess.Insert
    Public MustOverride Function Update() As Boolean Implements ICommonDBAccess.Update
    Public MustOverride Function Delete() As Boolean Implements ICommonDBAccess.Delete
    Public MustOverride Function SelectOne() As DataTable Implements ICommonDBAccess.SelectOne
    Public MustOverride Function SelectAll() As DataTable Implements ICommonDBAccess.SelectAll

End Class
End Namespace
