Imports System.Xml

''' <summary>
''' EDKB20 run as a user runs it: EDKB20.exe with its EDKB20.exe.config and edokaconn.cfg in a folder
''' of its own, started with mono and MONO_IOMAP=all, against the SQL Server stand-in, whose table
''' dokument holds D1 and D2.
''' </summary>
Public Class RunTests
    Implements IDisposable

    ''' <summary>
    ''' This port differs from the 14330 used by InProgramTests, so both classes' servers can listen
    ''' at the same time.
    ''' </summary>
    Const Port = 14331
    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test gets its own root folder, data
    ''' file and server.
    ''' </summary>
    ReadOnly Root As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    ''' <summary>
    ''' The trailing slash matters because ExchangeFile and the tests join file names by plain
    ''' concatenation. The log lines compared below contain these joined paths.
    ''' </summary>
    ReadOnly Edkb09 As String = Directory.CreateDirectory(Path.Combine(Root, "EDKB09")).FullName & "/"
    ReadOnly LogFile As String = Path.Combine(Root, "EDKB20.log")
    ReadOnly Server As StandIn

    Public Sub New()
        ' Seeds the dokument table with D1 and D2. The server creates its mail and journaleintrag
        ' tables empty before it reads this file.
        File.WriteAllText(Path.Combine(Root, "data.xml"), "<edoka><dokument><dokumentid>D1</dokumentid></dokument><dokument><dokumentid>D2</dokumentid></dokument></edoka>")
        Server = New StandIn(Port, Path.Combine(Root, "data.xml"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
        Directory.Delete(Root, True)
    End Sub

    ''' <summary>
    ''' An EDKB09 XML file listing the documents, last written 40 days ago.
    ''' </summary>
    Function ExchangeFile(prefix As String, ParamArray dokumentids() As String) As String
        Dim name = Edkb09 & prefix & "_auftrag.xml"
        File.WriteAllText(name, "<EDKB09>" & String.Concat(dokumentids.Select(Function(id) "<Dokument><Dokumentid>" & id & "</Dokumentid></Dokument>")) & "</EDKB09>")
        ' Forty days is older than the aelter_als=30 that RunEdkb20 writes into the config, so the
        ' file counts as old for the run.
        File.SetLastWriteTime(name, Now.AddDays(-40))
        Return name
    End Function

    ''' <summary>
    ''' Copies EDKB20.exe into an app folder and points edokaconn.cfg at this class's port. It then
    ''' rewrites the config settings in order, so a test argument such as "DebugMode=TRUE" comes
    ''' after the default FALSE and wins. A name that is not in the config gives Nothing from
    ''' SelectSingleNode, and setting its InnerText then throws.
    ''' </summary>
    Sub RunEdkb20(ParamArray settings() As String)
        Dim app = Directory.CreateDirectory(Path.Combine(Root, "app")).FullName
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EDKB20.exe"), Path.Combine(app, "EDKB20.exe"), True)
        File.WriteAllText(Path.Combine(app, "edokaconn.cfg"), "Data Source=127.0.0.1," & Port & ";User ID=edkb20;Password=edkb20")
        Dim config As New XmlDocument
        config.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EDKB20.exe.config"))
        For Each setting In {"Path_to_EDKB09=" & Edkb09, "LogFile=" & LogFile, "aelter_als=30", "DebugMode=FALSE", "Use_Create_Date=FALSE",
                             "Use_Modified_Date=TRUE", "WriteLog=TRUE", "MailEmpfaenger=betrieb@edoka.test"}.Concat(settings)
            ' pair(1) keeps only the text up to a second "=". None of the values used here
            ' contains one.
            Dim pair = setting.Split("="c)
            config.SelectSingleNode("//setting[@name='" & pair(0) & "']/value").InnerText = pair(1)
        Next
        config.Save(Path.Combine(app, "EDKB20.exe.config"))

        ' Standard error is read to its end before WaitForExit, so the child cannot block on a
        ' full pipe. The text it holds becomes the message of the failed assertion.
        Dim start As New ProcessStartInfo("mono", "EDKB20.exe") With {.WorkingDirectory = app, .UseShellExecute = False, .RedirectStandardError = True}
        ' MONO_IOMAP=all lets Mono map Windows-style paths, with backslashes or differing case,
        ' onto this file system.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using edkb20 = Process.Start(start)
            Dim errors = edkb20.StandardError.ReadToEnd()
            edkb20.WaitForExit()
            Assert.True(edkb20.ExitCode = 0, errors)
        End Using
    End Sub

    <Fact>
    Public Sub Run_deletes_old_files_whose_documents_are_all_in_EDOKA_and_mails_the_report()
        ' 111 lists only documents held in dokument, so it should be removed together with its
        ' attachment and folder. 222 lists D9, which is missing, so 222 and its attachment stay.
        ' 1111_beilage.pdf starts with "111" but not with "111_", so it stays too.
        Dim complete = ExchangeFile("111", "D1", "D2")
        File.WriteAllText(Edkb09 & "111_beilage.pdf", "")
        File.WriteAllText(Directory.CreateDirectory(Edkb09 & "111").FullName & "/seite.tif", "")
        Dim incomplete = ExchangeFile("222", "D1", "D9")
        File.WriteAllText(Edkb09 & "222_beilage.pdf", "")
        File.WriteAllText(Edkb09 & "1111_beilage.pdf", "")
        Dim unreadable = ExchangeFile("333", "D1")
        File.WriteAllText(unreadable, "<EDKB09><Dokument>")
        ' Rewriting the file set its write time to now, so the time is set back again to keep the
        ' file old.
        File.SetLastWriteTime(unreadable, Now.AddDays(-40))

        RunEdkb20()

        Assert.False(File.Exists(complete))
        Assert.False(File.Exists(Edkb09 & "111_beilage.pdf"))
        Assert.False(Directory.Exists(Edkb09 & "111"))
        Assert.True(File.Exists(incomplete))
        Assert.True(File.Exists(Edkb09 & "222_beilage.pdf"))
        Assert.True(File.Exists(Edkb09 & "1111_beilage.pdf"))
        Assert.True(File.Exists(unreadable))
        Dim log = File.ReadAllText(LogFile)
        Assert.Contains("Start EDKB20", log)
        Assert.Contains("Datei gelöscht:" & complete, log)
        Assert.Contains("Datei gelöscht:" & Edkb09 & "111_beilage.pdf", log)
        Assert.Contains("Directory gelöscht: " & Edkb09 & "111", log)
        Assert.Contains("Nicht alle Dokumente in EDOKA - keine Löschung durchgeführt: " & incomplete, log)
        Assert.Contains("Datei nicht geprüft:" & unreadable, log)
        Assert.Contains("EDKB20 Ende", log)
        ' Server.Table reads the data file, which the server writes after each change, so the mail
        ' is already there when the run has ended.
        Dim mail = Server.Table("mail").Rows.Cast(Of DataRow).Single()
        Assert.Equal("betrieb@edoka.test", mail("recipients"))
        ' Only 111 is processed correctly, while 222 and 333 are not. The report is therefore
        ' expected to give Jobreturn 1 and a count of 1.
        Assert.Contains("Jobreturn: 1" & vbCrLf & "Anzahl korrekt verarbeitet: 1", CStr(mail("body")))
    End Sub

    <Fact>
    Public Sub DebugMode_young_files_date_settings_and_WriteLog_keep_files_or_the_log()
        Dim old = ExchangeFile("111", "D1")

        ' In debug mode the run logs the deletion but keeps the file and reports Jobreturn 0.
        RunEdkb20("DebugMode=TRUE")
        Assert.True(File.Exists(old))
        Assert.Contains("Jobreturn: 0", CStr(Server.Table("mail").Rows(0)("body")))
        Assert.Contains("Datei gelöscht:" & old, File.ReadAllText(LogFile))

        ' The log is removed between runs, so each assertion sees only the lines of the next run.
        File.Delete(LogFile)
        ' With both date settings FALSE, no age is checked and nothing is deleted or logged as
        ' deleted.
        RunEdkb20("Use_Modified_Date=FALSE")
        Assert.True(File.Exists(old))
        Assert.DoesNotContain("gelöscht", File.ReadAllText(LogFile))

        File.Delete(LogFile)
        ' The file was created moments ago and now also has a write time five days back. It is
        ' younger than 30 days by either date, so it stays.
        File.SetLastWriteTime(old, Now.AddDays(-5))
        RunEdkb20("Use_Create_Date=TRUE", "WriteLog=FALSE")
        Assert.True(File.Exists(old))
        Assert.False(File.Exists(LogFile))
        ' All three runs share this test's server and data file, so each run adds one mail, giving
        ' three.
        Assert.Equal(3, Server.Table("mail").Rows.Count)
    End Sub

End Class
