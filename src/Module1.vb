' Deletes aged XML files from the Path_to_EDKB09 folder, together with the files and subfolder
' that share their name prefix. A file is deleted only when every Dokumentid listed in it passes
' db.Check_File. Main logs the settings, runs Get_Files and then sends a mail through db.Sendmail
' with the two module counters Get_Files fills in. With DebugMode set to "TRUE", every step is
' logged but nothing is removed. Logging happens only when WriteLog is "TRUE".
Imports System.IO

Module Module1

    Dim db As New clsDB
    ''' <summary>
    ''' Creating this instance runs the shared constructor of DB_Connection, which puts the
    ''' connection string into conn_edoka.
    ''' </summary>
    Dim conn As New DB_Connection
    ''' <summary>
    ''' Starts at 0. Any failed delete, or any XML that cannot be checked, sets it to 1; the mail
    ''' reports it.
    ''' </summary>
    Dim JobReturn As Integer = 0
    ''' <summary>
    ''' Counts the XML files whose own delete step succeeded; test mode counts them too.
    ''' </summary>
    Dim Counter_Correct As Integer = 0

    Sub Main()

        write_log("Start EDKB20 - Delete EDKB09-Dateien und Verzeichnisse")
        write_log("Verzeichnis: " & My.Settings.Path_to_EDKB09)
        write_log("Daten älter als " & My.Settings.aelter_als.ToString & " Tage")

        Get_Files()

        ' Called after Get_Files so the mail carries final counts. An exception thrown inside
        ' Get_Files ends Main before this call.
        db.Sendmail(My.Settings.MailEmpfaenger, JobReturn, Counter_Correct)
        write_log("EDKB20 Ende")
        write_log("************")
        write_log("")
        write_log("")

    End Sub

    Sub Get_Files()

        ' Lists only top-level files; subfolders are reached through the prefix step below.
        Dim directoryEntries As String() = Directory.GetFiles(My.Settings.Path_to_EDKB09)

        Dim testmode As Boolean

        ' Case-insensitive, so "true" and "True" both switch on test mode.
        If UCase(My.Settings.DebugMode) = "TRUE" Then testmode = True Else testmode = False

        For Each fileName As String In directoryEntries

            Dim extension = Path.GetExtension(fileName)

            If UCase(extension) = ".XML" Then

                Dim Datum_Create As DateTime = File.GetCreationTime(fileName)
                Dim modified As DateTime = File.GetLastWriteTime(fileName)

                Dim to_delete As Boolean = False

                ' Either date rule can select a file; with both off, nothing is deleted. Example:
                ' with aelter_als = 30, a file qualifies when its date is before now minus 30
                ' days.
                If UCase(My.Settings.Use_Create_Date) = "TRUE" And Datum_Create < DateAdd(DateInterval.Day, My.Settings.aelter_als * -1, Now) Then to_delete = True
                If UCase(My.Settings.Use_Modified_Date) = "TRUE" And modified < DateAdd(DateInterval.Day, My.Settings.aelter_als * -1, Now) Then to_delete = True

                If to_delete = True Then
                    ' The XML is only read for files that are old enough. An error from reading it
                    ' or from Check_File keeps the file and makes the job end with errors.
                    If all_documents_in_edoka(fileName) Then

                        Try
                            If testmode = False Then
                                File.Delete(fileName)
                            End If

                            write_log("Datei gelöscht:" & fileName)
                            Counter_Correct += 1
                        Catch ex As Exception
                            write_log("Datei nicht gelöscht:" & fileName & "  " & ex.Message)
                            JobReturn = 1
                        End Try
                        ' The prefix is the part before the first underscore. Example:
                        ' "12345_abc.xml" gives "12345", so the pattern "12345_*.*" also matches
                        ' the XML itself. A name without an underscore keeps its extension, so
                        ' "abc.xml" gives the pattern "abc.xml_*.*".
                        Dim fileNameOnly As String = Path.GetFileName(fileName)
                        Dim stringarray As String() = fileNameOnly.Split("_"c)

                        Dim dir_EDKB09 As DirectoryInfo = New DirectoryInfo(My.Settings.Path_to_EDKB09)
                        Dim fi_array As FileInfo() = dir_EDKB09.GetFiles(stringarray(0) & "_*.*")
                        Dim fi As FileInfo

                        For Each fi In fi_array
                            Try
                                If testmode = False Then
                                    File.Delete(fi.FullName)
                                End If
                                write_log("Datei gelöscht:" & fi.FullName)
                            Catch ex As Exception
                                write_log("Datei nicht gelöscht:" & fi.FullName & "  " & ex.Message)
                                JobReturn = 1
                            End Try
                        Next

                        Try
                            If testmode = False Then
                                ' The folder path is joined without a separator, so Path_to_EDKB09
                                ' must end with one. The subfolder is removed recursively. A
                                ' failure here is logged but leaves JobReturn unchanged.
                                Directory.Delete(My.Settings.Path_to_EDKB09 & stringarray(0), True)
                            End If
                            write_log("Directory gelöscht: " & My.Settings.Path_to_EDKB09 & stringarray(0))
                        Catch ex As Exception
                            write_log("Directory nicht gelöscht: " & My.Settings.Path_to_EDKB09 & stringarray(0))
                        End Try
                    Else
                        write_log("Nicht alle Dokumente in EDOKA - keine Löschung durchgeführt: " & fileName)
                    End If

                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Reads the XML into a DataSet and checks the Dokumentid column of its first table. Every row
    ''' is checked, even after one fails. A table with no rows returns True. A file with no table or
    ''' no Dokumentid column throws, which returns False and sets JobReturn to 1.
    ''' </summary>
    Function all_documents_in_edoka(ByVal filename As String) As Boolean

        all_documents_in_edoka = True
        Dim ds_Workdaten As New DataSet
        Try
            ds_Workdaten.ReadXml(filename)

            For Each daten_row As DataRow In ds_Workdaten.Tables(0).Rows
                If db.Check_File(daten_row("Dokumentid")) = False Then
                    all_documents_in_edoka = False
                End If

            Next
        Catch ex As Exception
            write_log("Datei nicht geprüft:" & filename & "  " & ex.Message)
            JobReturn = 1
            all_documents_in_edoka = False
        End Try


    End Function
    Sub write_log(ByVal s As String)


        ' File number 1 is opened and closed on each call. Each entry carries only the date, and
        ' WriteLine puts the text in quotes.
        If UCase(My.Settings.WriteLog) = "TRUE" Then
            FileOpen(1, My.Settings.LogFile, OpenMode.Append)
            WriteLine(1, Now.ToShortDateString() + " : " + s)
            FileClose(1)
        End If

    End Sub
End Module
