' Holds process-wide state: the program folder, command-line arguments, two connection providers,
' a shared reader and various counters and tables. It also has helpers that write timestamped
' messages to the Windows event log. DB_Connection fills sConnectionString_edoka and conn_edoka
' through oread. PrintOut adds a yyyyMMddHHmmss prefix and passes the text to PrintLog.
Imports System
Imports System.Data
Imports System.IO
Imports EDKB20.edokadb

Module Globals

    Public Applikationsdaten As DataTable
    Public AppldataRow As Integer

    ''' <summary>
    ''' Ends with a backslash so file names such as edokaconn.cfg can be appended directly.
    ''' </summary>
    Public appPath As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly().Location) + "\"
    Public args() As String = System.Environment.GetCommandLineArgs()

    Public conn_edoka As clsConnectionProvider = New clsConnectionProvider
    Public sConnectionString_edoka As String

    Public conn_journale_Mail As clsConnectionProvider = New clsConnectionProvider

    Public MailBody As String
    Public DivFnkt As New clsDivFnkt
    Public Params As New ClsParameters
    Public DokumentID As String
    Public ColdDokumentID As String
    Public xFehler As Integer = 0
    Public Warning As Integer = 0
    Public ApplData As DataTable = New DataTable
    Private EVLog As System.Diagnostics.EventLog = New EventLog("Log_EDKB08")
    Public KeyNr As Long
    Public temp_indexdaten As DataTable
    Public oread As StreamReader

    Sub PrintOut(ByVal s As String)
        PrintLog(Format(Now, "yyyyMMddHHmmss") + ": " + s, EventLogEntryType.Information)
    End Sub

    Sub PrintOut(ByVal s As String, ByVal LogEntryType As EventLogEntryType)
        PrintLog(Format(Now, "yyyyMMddHHmmss") + ": " + s, LogEntryType)
    End Sub

    ''' <summary>
    ''' Sets the source to "EDKB20" on the Log_EDKB08 log before each write. WriteEntry tries to
    ''' register the source if it is not registered yet, and this needs sufficient rights.
    ''' </summary>
    Public Sub PrintLog(ByVal message As String, Optional ByVal LogEntryType As System.Diagnostics.EventLogEntryType = EventLogEntryType.Information)
        EVLog.Source = "EDKB20"
        EVLog.WriteEntry(message, LogEntryType)
    End Sub

End Module
