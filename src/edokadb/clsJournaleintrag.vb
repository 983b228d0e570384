' Maps one journal-entry row onto the five pr_Journaleintrag stored procedures. Each method builds
' a SqlCommand whose parameters take the current field values. When the base class owns the
' connection, the method opens and closes it itself; otherwise it joins the provider's pending
' transaction. Each method then reads the @iErrorCode output and throws on any non-zero code, and
' every failure is rethrown wrapped with the class and method name. Callers set the properties
' first: Insert writes the new entry number back into the object, and SelectOne loads the row
' found into the fields.
Option Strict On
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Namespace edokadb

''' <summary>
''' m_scoMainConnection, m_bMainConnectionIsCreatedLocal, m_cpMainConnectionProvider and
''' m_iErrorCode are used here without being declared, so they come from the base class.
''' </summary>
Public Class clsJournaleintrag : Inherits clsDBInteractionBase

    ''' <summary>
    ''' SqlTypes are used so each field can hold SQL NULL. A Null field value is sent to the
    ''' procedures as NULL.
    ''' </summary>
    Private m_daDatumzeit As SqlTypes.SqlDateTime
    Private m_iJournalnr As SqlTypes.SqlInt32
    ''' <summary>
    ''' The entry key. Update, Delete and SelectOne send it as their non-nullable input.
    ''' </summary>
    Private m_iJournaleintragnr As SqlTypes.SqlInt32
    Private m_sEintrag As SqlTypes.SqlString

    Public Sub New()
        MyBase.new()
    End Sub

    Public Overrides Function Insert() As Boolean

        Dim myCommand As New SqlClient.SqlCommand

        myCommand.CommandText = "dbo.[pr_Journaleintrag_Insert]"
        myCommand.CommandType = CommandType.StoredProcedure
        myCommand.Connection = m_scoMainConnection

        Try
            ' Constructor arguments are name, type, size, direction, nullable, precision, scale,
            ' source column, row version and value. Only the name, type, direction and value
            ' matter for a stored procedure call.
            myCommand.Parameters.Add( _
                New SqlClient.SqlParameter("@ijournalnr", SqlDbType.Int, 4, _
                ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, m_iJournalnr))

            myCommand.Parameters.Add( _
                New SqlClient.SqlParameter("@seintrag", SqlDbType.VarChar, 2048, _
                ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_sEintrag))

            myCommand.Parameters.Add( _
                New SqlClient.SqlParameter("@dadatumzeit", SqlDbType.DateTime, 8, _
                ParameterDirection.Input, True, 23, 3, "", DataRowVersion.Proposed, m_daDatumzeit))

            ' The procedure fills this output with the new entry number, which is copied into the
            ' field after execution.
            myCommand.Parameters.Add( _
                New SqlClient.SqlParameter("@ijournaleintragnr", SqlDbType.Int, 4, _
                ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, m_iJournaleintragnr))

            myCommand.Parameters.Add( _
                New SqlClient.SqlParameter("@iErrorCode", SqlDbType.Int, 4, _
                ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, m_iErrorCode))

            ' A locally created connection is opened here and closed in Finally. A shared
            ' connection must already be open; the command only joins its transaction when one is
            ' pending, otherwise it runs without one.
            If m_bMainConnectionIsCreatedLocal Then
                m_scoMainConnection.Open()
            Else
                ' only assign a transaction if the created object is part of a composite one
                If m_cpMainConnectionProvider.bIsTransactionPending Then
                    myCommand.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
                End If
            End If

            myCommand.ExecuteNonQuery()
            ' get output params
            Me.m_iJournaleintragnr = (CType(myCommand.Parameters("@ijournaleintragnr").Value, SqlTypes.SqlInt32))
            Me.m_iErrorCode = (CType(myCommand.Parameters("@iErrorCode").Value, SqlTypes.SqlInt32))

            ' SqlInt32.Equals is false when either side is NULL, so a NULL error code also throws.
            If Not m_iErrorCode.Equals(New SqlTypes.SqlInt32(0)) Then
                Throw New System.Exception("Stored Procedure 'pr_Journaleintrag_Insert' reported the ErrorCode: " & m_iErrorCode.ToString)
            End If
            Return True

            ' es ist eine Exception aufgetreten: 
        Catch ex As Exception
            ' This also catches the error-code exception above, so the procedure's code appears in
            ' the inner exception's message.
            Throw New System.Exception("clsJournaleintrag::Insert::Error occured.", ex)
        Finally
            ' Only a connection this object opened is closed; a provider's connection stays open
            ' for further calls in its transaction.
            If m_bMainConnectionIsCreatedLocal Then
                m_scoMainConnection.Close()
            End If
            myCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Every column is overwritten with the current field values, Nulls included. The object should
    ''' therefore be fully loaded, for example by SelectOne, before Update.
    ''' </summary>
    Public Overrides Function Update() As Boolean

        Dim myCommand As New SqlClient.SqlCommand

        myCommand.CommandText = "dbo.[pr_Journaleintrag_Update]"
        myCommand.CommandType = CommandType.StoredProcedure
        myCommand.Connection = m_scoMainConnection

        Try
            myCommand.Parameters.Add( _
                New SqlClient.SqlParameter("@ijournaleintragnr", SqlDbType.Int, 4, _
                ParameterDirection.Input, False, 10, 0, "", DataRowVersion.Proposed, m_iJournaleintragnr))

            myCommand.Parameters.Add( _
                New SqlClient.SqlParameter("@ijournalnr", SqlDbType.Int, 4, _
                ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, m_iJournalnr))

            myCommand.Parameters.Add( _
                New SqlClient.SqlParameter("@seintrag", SqlDbType.VarChar, 2048, _
                ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_sEintrag))

            myCommand.Parameters.Add( _
                New SqlClient.SqlParameter("@dadatumzeit", SqlDbType.DateTime, 8, _
                ParameterDirection.Input, True, 23, 3, "", DataRowVersion.Proposed, m_daDatumzeit))

            myCommand.Parameters.Add( _
                New SqlClient.SqlParameter("@iErrorCode", SqlDbType.Int, 4, _
                ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, m_iErrorCode))

            If m_bMainConnectionIsCreatedLocal Then
                m_scoMainConnection.Open()
            Else
                ' only assign a transaction if the created object is part of a composite one
                If m_cpMainConnectionProvider.bIsTransactionPending Then
                    myCommand.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
                End If
            End If

            myCommand.ExecuteNonQuery()
            ' get output params
            Me.m_iErrorCode = (CType(myCommand.Parameters("@iErrorCode").Value, SqlTypes.SqlInt32))

            If Not m_iErrorCode.Equals(New SqlTypes.SqlInt32(0)) Then
                Throw New System.Exception("Stored Procedure 'pr_Journaleintrag_Update' reported the ErrorCode: " & m_iErrorCode.ToString)
            End If
            Return True

            ' es ist eine Exception aufgetreten: 
        Catch ex As Exception
            Throw New System.Exception("clsJournaleintrag::Update::Error occured.", ex)
        Finally
            If m_bMainConnectionIsCreatedLocal Then
                m_scoMainConnection.Close()
            End If
            myCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Only the key is sent; the other fields play no part.
    ''' </summary>
    Public Overrides Function Delete() As Boolean

        Dim myCommand As New SqlClient.SqlCommand

        myCommand.CommandText = "dbo.[pr_Journaleintrag_Delete]"
        myCommand.CommandType = CommandType.StoredProcedure
        myCommand.Connection = m_scoMainConnection

        Try
            myCommand.Parameters.Add( _
                New SqlClient.SqlParameter("@ijournaleintragnr", SqlDbType.Int, 4, _
                ParameterDirection.Input, False, 10, 0, "", DataRowVersion.Proposed, m_iJournaleintragnr))

            myCommand.Parameters.Add( _
                New SqlClient.SqlParameter("@iErrorCode", SqlDbType.Int, 4, _
                ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, m_iErrorCode))

            If m_bMainConnectionIsCreatedLocal Then
                m_scoMainConnection.Open()
            Else
                ' only assign a transaction if the created object is part of a composite one
                If m_cpMainConnectionProvider.bIsTransactionPending Then
                    myCommand.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
                End If
            End If

            myCommand.ExecuteNonQuery()
            ' get output params
            Me.m_iErrorCode = (CType(myCommand.Parameters("@iErrorCode").Value, SqlTypes.SqlInt32))

            If Not m_iErrorCode.Equals(New SqlTypes.SqlInt32(0)) Then
                Throw New System.Exception("Stored Procedure 'pr_Journaleintrag_Delete' reported the ErrorCode: " & m_iErrorCode.ToString)
            End If
            Return True

            ' es ist eine Exception aufgetreten: 
        Catch ex As Exception
            Throw New System.Exception("clsJournaleintrag::Delete::Error occured.", ex)
        Finally
            If m_bMainConnectionIsCreatedLocal Then
                m_scoMainConnection.Close()
            End If
            myCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' On success the returned table has the row, and its values are also copied into this object's
    ''' fields.
    ''' </summary>
    Public Overrides Function SelectOne() As System.Data.DataTable

        Dim myCommand As New SqlClient.SqlCommand

        myCommand.CommandText = "dbo.[pr_Journaleintrag_SelectOne]"
        myCommand.CommandType = CommandType.StoredProcedure
        Dim myTable As New DataTable("Journaleintrag")
        Dim myAdapter As New SqlDataAdapter(myCommand)
        myCommand.Connection = m_scoMainConnection

        Try
            myCommand.Parameters.Add( _
                New SqlClient.SqlParameter("@ijournaleintragnr", SqlDbType.Int, 4, _
                ParameterDirection.Input, False, 10, 0, "", DataRowVersion.Proposed, m_iJournaleintragnr))

            myCommand.Parameters.Add( _
                New SqlClient.SqlParameter("@iErrorCode", SqlDbType.Int, 4, _
                ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, m_iErrorCode))

            If m_bMainConnectionIsCreatedLocal Then
                m_scoMainConnection.Open()
            Else
                ' only assign a transaction if the created object is part of a composite one
                If m_cpMainConnectionProvider.bIsTransactionPending Then
                    myCommand.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
                End If
            End If

            ' The connection is already open here, so Fill leaves it open. The output parameter
            ' can be read after Fill because Fill has closed its reader by then.
            myAdapter.Fill(myTable)
            ' get output params
            Me.m_iErrorCode = (CType(myCommand.Parameters("@iErrorCode").Value, SqlTypes.SqlInt32))

            If Not m_iErrorCode.Equals(New SqlTypes.SqlInt32(0)) Then
                Throw New System.Exception("Stored Procedure 'pr_Journaleintrag_SelectOne' reported the ErrorCode: " & m_iErrorCode.ToString)
            End If
            ' When no row matches, the fields keep their previous values and an empty table is
            ' returned. Each DBNull column becomes the matching SqlTypes Null.
            If myTable.Rows.Count > 0 Then
                ' The key column is cast without a DBNull check.
                Me.m_iJournaleintragnr = New SqlInt32(CType(myTable.Rows(0).Item("journaleintragnr"), Integer))
                If myTable.Rows(0).Item("journalnr") Is System.DBNull.Value Then
                    m_iJournalnr = SqlTypes.SqlInt32.Null
                Else
                    Me.m_iJournalnr = New SqlInt32(CType(myTable.Rows(0).Item("journalnr"), Integer))
                End If
                If myTable.Rows(0).Item("eintrag") Is System.DBNull.Value Then
                    m_sEintrag = SqlTypes.SqlString.Null
                Else
                    Me.m_sEintrag = New SqlString(CType(myTable.Rows(0).Item("eintrag"), String))
                End If
                If myTable.Rows(0).Item("datumzeit") Is System.DBNull.Value Then
                    m_daDatumzeit = SqlTypes.SqlDateTime.Null
                Else
                    Me.m_daDatumzeit = New SqlDateTime(CType(myTable.Rows(0).Item("datumzeit"), Date))
                End If
            End If
            Return myTable
            ' es ist eine Exception aufgetreten: 
        Catch ex As Exception
            Throw New System.Exception("clsJournaleintrag::SelectOne::Error occured.", ex)
        Finally
            If m_bMainConnectionIsCreatedLocal Then
                m_scoMainConnection.Close()
            End If
            myCommand.Dispose()
            myAdapter.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns every row and changes none of this object's fields.
    ''' </summary>
    Public Overrides Function SelectAll() As System.Data.DataTable

        Dim myCommand As New SqlClient.SqlCommand

        myCommand.CommandText = "dbo.[pr_Journaleintrag_SelectAll]"
        myCommand.CommandType = CommandType.StoredProcedure
        Dim myTable As New DataTable("Journaleintrag")
        Dim myAdapter As New SqlDataAdapter(myCommand)
        myCommand.Connection = m_scoMainConnection

        Try
            myCommand.Parameters.Add( _
                New SqlClient.SqlParameter("@iErrorCode", SqlDbType.Int, 4, _
                ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, m_iErrorCode))


            If m_bMainConnectionIsCreatedLocal Then
                m_scoMainConnection.Open()
            Else
                ' only assign a transaction if the created object is part of a composite one
                If m_cpMainConnectionProvider.bIsTransactionPending Then
                    myCommand.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
                End If
            End If

            myAdapter.Fill(myTable)
            ' get output params
            Me.m_iErrorCode = (CType(myCommand.Parameters("@iErrorCode").Value, SqlTypes.SqlInt32))

            If Not m_iErrorCode.Equals(New SqlTypes.SqlInt32(0)) Then
                Throw New System.Exception("Stored Procedure 'pr_Journaleintrag_SelectAll' reported the ErrorCode: " & m_iErrorCode.ToString)
            End If

            Return myTable
            ' es ist eine Exception aufgetreten: 
        Catch ex As Exception
            Throw New System.Exception("clsJournaleintrag::SelectAll::Error occured.", ex)
        Finally
            If m_bMainConnectionIsCreatedLocal Then
                m_scoMainConnection.Close()
            End If
            myCommand.Dispose()
            myAdapter.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' The setter rejects Null with ArgumentOutOfRangeException because the key is a required input
    ''' for Update, Delete and SelectOne.
    ''' </summary>
    Public Property iJournaleintragnr() As SqlTypes.SqlInt32
        Get
            Return m_iJournaleintragnr
        End Get
        Set(ByVal Value As SqlTypes.SqlInt32)
            If Value.IsNull Then
                Throw New ArgumentOutOfRangeException("iJournaleintragnr", "iJournaleintragnr can't be NULL")
            Else
                m_iJournaleintragnr = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike the key, this field and the ones below accept Null.
    ''' </summary>
    Public Property iJournalnr() As SqlTypes.SqlInt32
        Get
            Return m_iJournalnr
        End Get
        Set(ByVal Value As SqlTypes.SqlInt32)
            m_iJournalnr = Value
        End Set
    End Property

    Public Property sEintrag() As SqlTypes.SqlString
        Get
            Return m_sEintrag
        End Get
        Set(ByVal Value As SqlTypes.SqlString)
            m_sEintrag = Value
        End Set
    End Property

    Public Property daDatumzeit() As SqlTypes.SqlDateTime
        Get
            Return m_daDatumzeit
        End Get
        Set(ByVal Value As SqlTypes.SqlDateTime)
            m_daDatumzeit = Value
        End Set
    End Property

End Class
End Namespace
