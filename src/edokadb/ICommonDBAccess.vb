' Contract for record classes: insert, update and delete that return Boolean, plus selecting one
' row or all rows as a DataTable.
Imports System.Data

Namespace edokadb

Public Interface ICommonDBAccess

    Function Insert() As Boolean
    Function Update() As Boolean
    Function Delete() As Boolean
    Function SelectOne() As DataTable
    Function SelectAll() As DataTable

End Interface
End Namespace
