Imports System.Data.SqlClient
Imports EDKB20.edokadb

''' <summary>
''' Journal entries and PrintOut, run inside the program as it joins itself. Globals takes appPath
''' from the entry assembly, so each case runs in an application domain of its own whose entry
''' assembly is this test program, next to EDKB20's edokaconn.cfg.
''' </summary>
Public Class InProgramTests

    ''' <summary>
    ''' Creates a fresh domain whose base is this test folder and runs the empty Main of this test
    ''' program in it. It then runs the scenario there and unloads the domain in Finally, so each
    ''' case starts with the new domain's own shared state.
    ''' </summary>
    Shared Sub RunInProgram(scenario As CrossAppDomainDelegate)
        Dim domain = AppDomain.CreateDomain("EDKB20", Nothing, New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory})
        Try
            ' Executing the assembly first is what makes it the domain's entry assembly.
            ' DoCallBack alone would leave that domain without one.
            domain.ExecuteAssembly(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EDKB20.Tests.exe"))
            domain.DoCallBack(scenario)
        Finally
            AppDomain.Unload(domain)
        End Try
    End Sub

    <Fact>
    Public Sub Journal_entries_insert_select_update_and_delete()
        ' A random, not yet existing data file means the journaleintrag table starts empty for
        ' this case.
        Using New StandIn(14330, Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()))
            RunInProgram(AddressOf JournalRoundTrip)
        End Using
    End Sub

    Shared Sub JournalRoundTrip()
        Dim conn As New DB_Connection
        Dim first As New clsJournaleintrag With {.iJournalnr = 7, .sEintrag = "Start EDKB20", .daDatumzeit = New Date(2026, 12, 1, 8, 30, 0)}
        Dim second As New clsJournaleintrag With {.iJournalnr = 7, .sEintrag = "Ende"}
        first.Insert()
        second.Insert()
        ' The test expects Insert to fill iJournaleintragnr from the output parameter. StandIn
        ' gives the largest key plus one, so the empty table yields 1 and then 2.
        Assert.NotEqual(first.iJournaleintragnr, second.iJournaleintragnr)

        Dim loaded As New clsJournaleintrag With {.iJournaleintragnr = first.iJournaleintragnr}
        loaded.SelectOne()
        Assert.Equal(7, loaded.iJournalnr.Value)
        Assert.Equal("Start EDKB20", loaded.sEintrag.Value)
        Assert.Equal(New Date(2026, 12, 1, 8, 30, 0), loaded.daDatumzeit.Value)

        loaded.sEintrag = "Eintrag geändert"
        loaded.Update()
        Dim reloaded As New clsJournaleintrag With {.iJournaleintragnr = first.iJournaleintragnr}
        reloaded.SelectOne()
        Assert.Equal("Eintrag geändert", reloaded.sEintrag.Value)
        ' Both inserted entries are still present when this runs, so SelectAll must return two
        ' rows.
        Assert.Equal(2, loaded.SelectAll().Rows.Count)

        loaded.Delete()
        Dim rest = loaded.SelectAll()
        Assert.Equal(1, rest.Rows.Count)
        ' Deleting the first entry must leave only the second entry's key.
        Assert.Equal(second.iJournaleintragnr.Value, rest.Rows(0)("journaleintragnr"))
    End Sub

    <Fact>
    Public Sub Journal_errors_come_out_wrapped_and_the_key_rejects_Null()
        RunInProgram(AddressOf JournalErrors)
    End Sub

    ''' <summary>
    ''' No StandIn is started for this case. Insert's SqlException therefore comes from the failed
    ''' connection, and the test expects Insert to wrap it in a plain Exception with a fixed
    ''' message.
    ''' </summary>
    Shared Sub JournalErrors()
        Dim conn As New DB_Connection
        Dim entry As New clsJournaleintrag With {.iJournalnr = 7}
        Dim failure = Assert.Throws(Of Exception)(Function() entry.Insert())
        Assert.Equal("clsJournaleintrag::Insert::Error occured.", failure.Message)
        Assert.IsType(Of SqlException)(failure.InnerException)
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() entry.iJournaleintragnr = SqlTypes.SqlInt32.Null)
    End Sub

    <Fact>
    Public Sub PrintOut_writes_timestamped_entries_to_the_event_log()
        ' With local and a fresh folder, Mono keeps the event log in files there, so each Single
        ' below finds exactly one entry. The domain runs in this process and therefore sees the
        ' variable.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()))
        RunInProgram(AddressOf WriteEntries)
        Dim entries = New EventLog("Log_EDKB08").Entries.Cast(Of EventLogEntry)()
        ' The pattern expects PrintOut to put fourteen digits and ": " before the text. PrintOut
        ' without a type is expected to write an Information entry.
        Assert.Matches("^\d{14}: Warnung aus dem Test$", entries.Single(Function(e) e.EntryType = EventLogEntryType.Warning).Message)
        Assert.Matches("^\d{14}: Info aus dem Test$", entries.Single(Function(e) e.EntryType = EventLogEntryType.Information).Message)
    End Sub

    Shared Sub WriteEntries()
        PrintOut("Warnung aus dem Test", EventLogEntryType.Warning)
        PrintOut("Info aus dem Test")
    End Sub

End Class

Module Program
    ''' <summary>
    ''' The entry point that makes this test program the entry assembly of RunInProgram's domains.
    ''' </summary>
    Sub Main()
    End Sub
End Module
