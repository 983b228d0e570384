''' <summary>
''' The SQL Server stand-in of stubs/SqlServer, started on a port with a data file and stopped on
''' Dispose.
''' </summary>
Public Class StandIn
    Implements IDisposable

    ReadOnly Server As Process
    ReadOnly DataFile As String

    Public Sub New(port As Integer, dataFile As String)
        Me.DataFile = dataFile
        Server = Process.Start(New ProcessStartInfo("mono", "SqlServer.exe " & port & " """ & dataFile & """") With {
            .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory, .UseShellExecute = False, .RedirectStandardOutput = True})
        Server.StandardOutput.ReadLine() ' written once it listens
    End Sub

    Public Function Table(name As String) As DataTable
        Dim data As New DataSet
        data.ReadXml(DataFile)
        Return data.Tables(name)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
        Server.WaitForExit()
        Server.Dispose()
    End Sub

End Class
