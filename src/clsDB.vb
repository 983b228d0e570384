Imports System.Data.SqlClient

''' <summary>
''' EDOKA's database as EDKB20 needs it: the document check and the report mail, each on its own
''' connection made from conn_edoka's connection string.
''' </summary>
Public Class clsDB

    ''' <summary>
    ''' True when the table dokument holds the document.
    ''' </summary>
    Public Function Check_File(ByVal dokumentid As String) As Boolean
        Using connection As New SqlConnection(conn_edoka.sConnectionString),
              command As New SqlCommand("SELECT COUNT(*) FROM dokument WHERE dokumentid = @dokumentid", connection)
            command.Parameters.AddWithValue("@dokumentid", dokumentid)
            connection.Open()
            Return CInt(command.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>
    ''' Sends the report through SQL Server's Database Mail.
    ''' </summary>
    Public Sub Sendmail(ByVal empfaenger As String, ByVal jobreturn As Integer, ByVal counter As Integer)
        MailBody = "EDKB20 Jobreturn: " & jobreturn & vbCrLf & "Anzahl korrekt verarbeitet: " & counter
        Using connection As New SqlConnection(conn_edoka.sConnectionString),
              command As New SqlCommand("msdb.dbo.sp_send_dbmail", connection)
            command.CommandType = CommandType.StoredProcedure
            command.Parameters.AddWithValue("@recipients", empfaenger)
            command.Parameters.AddWithValue("@subject", "EDKB20 " & If(jobreturn = 0, "ok", "mit Fehlern"))
            command.Parameters.AddWithValue("@body", MailBody)
            connection.Open()
            command.ExecuteNonQuery()
        End Using
    End Sub

End Class
