' Loads the edoka connection string once, from the first line of edokaconn.cfg in the program
' folder, into conn_edoka; a read failure is only logged.
Imports System.IO
Imports EDKB20.edokadb

Public Class DB_Connection

    Shared Sub New()
        Try
            oread = File.OpenText(appPath & "edokaconn.cfg")
            sConnectionString_edoka = oread.ReadLine
            oread.Close()
            conn_edoka.sConnectionString = sConnectionString_edoka
        Catch ex As Exception
            write_log("edokaconn.cfg nicht gelesen: " & ex.Message)
        End Try

    End Sub

End Class
