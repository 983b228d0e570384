' Stand-in for Microsoft SQL Server, which can't run here. It speaks as much TDS 7.4 as Mono's
' System.Data.SqlClient needs (pre-login without encryption, SQL login with any user, RPC requests)
' and serves what EDKB20 sends over the tables of a DataSet XML file:
'   mono SqlServer.exe PORT DATAFILE
' - sp_executesql with "SELECT COUNT(*) FROM table WHERE column = @parameter" (clsDB.Check_File);
' - msdb.dbo.sp_send_dbmail, which keeps each mail in the table mail;
' - dbo.pr_Table_Insert, _Update, _Delete, _SelectOne and _SelectAll over a table whose first
'   column is its key (journaleintrag). A parameter feeds the column whose name it ends with after
'   its type prefix (@ijournalnr: journalnr); an output parameter gets that column of the inserted
'   row, @iErrorCode 0.
' The file is read at start where it exists and written after each change.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' Accepts TCP connections on loopback and gives each one a background thread. Serve reads each TDS
''' message with ReadMessage, answers it according to its packet type, and Send splits the reply
''' into packets. Rpc reads the procedure name and its parameters, reads or changes a table of the
''' shared DataSet while holding a lock on Data, and then writes result rows, output parameters and
''' a done token.
''' </summary>
Module Program

    ReadOnly Data As New DataSet("edoka")
    Dim DataFile As String
    ReadOnly Ansi As Encoding = Encoding.GetEncoding(1252)
    ' Latin1_General_CI_AS: LCID 1033, code page 1252.
    ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H0}

    Class Parameter
        Public Name As String
        Public IsOutput As Boolean
        Public Value As Object
    End Class

    Sub Main(args As String())
        DataFile = Path.GetFullPath(args(1))
        Data.Tables.Add("dokument").Columns.Add("dokumentid")
        With Data.Tables.Add("mail").Columns
            .Add("mailitem_id", GetType(Integer)) : .Add("recipients") : .Add("subject") : .Add("body")
        End With
        With Data.Tables.Add("journaleintrag").Columns
            .Add("journaleintragnr", GetType(Integer)) : .Add("journalnr", GetType(Integer))
            .Add("eintrag") : .Add("datumzeit", GetType(Date))
        End With
        If File.Exists(DataFile) Then Data.ReadXml(DataFile)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1," & args(0) & ", data in " & DataFile)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    Sub Serve(client As TcpClient)
        Using client
            Dim stream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim message = ReadMessage(stream, type)
                    If message Is Nothing Then Exit Do
                    Dim reply As New BinaryWriter(New MemoryStream)
                    Select Case type
                        Case &H12 ' pre-login: VERSION at offset 11, ENCRYPTION at 17 (not supported)
                            reply.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
                        Case &H10
                            Login(reply)
                        Case &H3
                            Try
                                SyncLock Data
                                    Rpc(message, reply)
                                End SyncLock
                            Catch ex As Exception
                                ' The reply built so far is dropped, so only the error goes out.
                                ' Every failure carries the same error number and severity,
                                ' whereas SQL Server gives each kind of error its own number.
                                reply.BaseStream.SetLength(0)
                                ErrorToken(reply, ex.Message)
                            End Try
                        ' SQL batches and every other message type get an error here, whereas SQL
                        ' Server runs a batch.
                        Case Else
                            ErrorToken(reply, "Only RPC requests are served.")
                    End Select
                    Send(stream, CType(reply.BaseStream, MemoryStream).ToArray())
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFully(stream, header) Then Return Nothing
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFully(stream, body) Then Return Nothing
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Function ReadFully(stream As Stream, buffer As Byte()) As Boolean
        Dim done = 0
        While done < buffer.Length
            Dim count = stream.Read(buffer, done, buffer.Length - done)
            If count = 0 Then Return False
            done += count
        End While
        Return True
    End Function

    Sub Send(stream As Stream, payload As Byte())
        Dim offset = 0, number = 1
        Do
            Dim part = Math.Min(4088, payload.Length - offset)
            Dim last = offset + part = payload.Length
            stream.Write(New Byte() {4, If(last, 1, 0), (part + 8) >> 8, (part + 8) And 255, 0, 0, number And 255, 0}, 0, 8)
            stream.Write(payload, offset, part)
            offset += part : number += 1
        Loop Until offset = payload.Length
    End Sub

    Sub Login(w As BinaryWriter)
        EnvChange(w, 1, Encoding.Unicode.GetBytes("edoka"), 5)
        EnvChange(w, 7, Collation, 5)
        Dim name = "SQL Server stand-in"
        w.Write(CByte(&HAD)) : w.Write(CUShort(10 + name.Length * 2))
        w.Write(New Byte() {1, &H74, 0, 0, 4}) : BVarChar(w, name) : w.Write(New Byte() {15, 0, 7, &HD0})
        Done(w, &HFD, 0, 0)
    End Sub

    Sub EnvChange(w As BinaryWriter, type As Byte, value As Byte(), length As Byte)
        w.Write(CByte(&HE3)) : w.Write(CUShort(3 + value.Length)) : w.Write(type)
        w.Write(length) : w.Write(value) : w.Write(CByte(0))
    End Sub

    Sub Done(w As BinaryWriter, token As Byte, status As UShort, rows As Long)
        w.Write(token) : w.Write(status) : w.Write(CUShort(0)) : w.Write(rows)
    End Sub

    Sub ErrorToken(w As BinaryWriter, text As String)
        Dim server = "stand-in"
        w.Write(CByte(&HAA)) : w.Write(CUShort(14 + text.Length * 2 + server.Length * 2))
        w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
        w.Write(CUShort(text.Length)) : w.Write(Encoding.Unicode.GetBytes(text))
        BVarChar(w, server) : BVarChar(w, "") : w.Write(0)
        Done(w, &HFD, 2, 0)
    End Sub

    Sub BVarChar(w As BinaryWriter, text As String)
        w.Write(CByte(text.Length)) : w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Function Unicode(r As BinaryReader, length As Integer) As String
        Return Encoding.Unicode.GetString(r.ReadBytes(length * 2))
    End Function

    Sub Rpc(message As Byte(), w As BinaryWriter)
        Dim r As New BinaryReader(New MemoryStream(message))
        r.BaseStream.Position = r.ReadInt32() ' past ALL_HEADERS
        Dim length = r.ReadUInt16()
        Dim procedure = If(length = &HFFFF, If(r.ReadUInt16() = 10, "sp_executesql", "?"), Unicode(r, length))
        procedure = Regex.Match(procedure, "(\w+)\]?$").Groups(1).Value
        r.ReadUInt16() ' option flags
        Dim parameters As New List(Of Parameter)
        While r.BaseStream.Position < r.BaseStream.Length
            parameters.Add(New Parameter With {.Name = Unicode(r, r.ReadByte()), .IsOutput = (r.ReadByte() And 1) = 1, .Value = ReadValue(r)})
        End While

        Dim row As DataRow = Nothing
        Dim action = Regex.Match(procedure, "^pr_(\w+)_(Insert|Update|Delete|SelectOne|SelectAll)$", RegexOptions.IgnoreCase)
        If procedure = "sp_executesql" Then
            Dim query = Regex.Match(CStr(parameters(0).Value), "^\s*SELECT\s+COUNT\(\*\)\s+FROM\s+(\w+)\s+WHERE\s+(\w+)\s*=\s*(@\w+)\s*$", RegexOptions.IgnoreCase)
            If Not query.Success Then Throw New NotSupportedException("Only SELECT COUNT(*) FROM table WHERE column = @parameter is served.")
            Dim value = parameters.Find(Function(p) String.Equals(p.Name, query.Groups(3).Value, StringComparison.OrdinalIgnoreCase)).Value.ToString()
            Dim result As New DataTable
            result.Columns.Add("", GetType(Integer))
            result.Rows.Add(Table(query.Groups(1).Value).Rows.Cast(Of DataRow)().Count(Function(x) String.Equals(x(query.Groups(2).Value).ToString(), value, StringComparison.OrdinalIgnoreCase)))
            WriteResult(w, result)
        ElseIf procedure = "sp_send_dbmail" OrElse action.Success Then
            Dim target = Table(If(action.Success, action.Groups(1).Value, "mail"))
            Dim key = target.Columns(0)
            Dim keyParameter = parameters.Find(Function(p) ColumnFor(p, target) Is key)
            Dim rows = target.Rows.Cast(Of DataRow)().Where(Function(x) keyParameter IsNot Nothing AndAlso x(key).Equals(keyParameter.Value)).ToList()
            Select Case If(action.Success, action.Groups(2).Value.ToLower(), "insert")
                Case "insert"
                    row = target.NewRow()
                    row(key) = target.Rows.Cast(Of DataRow)().Select(Function(x) CInt(x(key))).DefaultIfEmpty(0).Max() + 1
                    Fill(row, parameters)
                    target.Rows.Add(row)
                Case "update"
                    rows.ForEach(Sub(x) Fill(x, parameters))
                Case "delete"
                    rows.ForEach(Sub(x) x.Delete())
                Case "selectone"
                    Dim result = target.Clone()
                    rows.ForEach(Sub(x) result.ImportRow(x))
                    WriteResult(w, result)
                Case Else
                    WriteResult(w, target)
            End Select
            If target.GetChanges() IsNot Nothing Then target.AcceptChanges() : Data.WriteXml(DataFile)
        Else
            Throw New ArgumentException("Could not find stored procedure '" & procedure & "'.")
        End If

        ' The return status is always 0, whereas SQL Server sends the value that the procedure
        ' returns.
        w.Write(CByte(&H79)) : w.Write(0) ' return status
        For i = 0 To parameters.Count - 1
            Dim parameter = parameters(i)
            If Not parameter.IsOutput Then Continue For
            Dim column = If(row Is Nothing, Nothing, ColumnFor(parameter, row.Table))
            Dim value As Object = If(column Is Nothing, 0, row(column))
            w.Write(CByte(&HAC)) : w.Write(CUShort(i)) : BVarChar(w, parameter.Name)
            w.Write(CByte(1)) : w.Write(0) : w.Write(CUShort(1))
            WriteTypeInfo(w, value.GetType()) : WriteValue(w, value.GetType(), value)
        Next
        Done(w, &HFE, 0, 0)
    End Sub

    Function Table(name As String) As DataTable
        If Not Data.Tables.Contains(name) Then Throw New ArgumentException("Invalid object name '" & name & "'.")
        Return Data.Tables(name)
    End Function

    Function ColumnFor(p As Parameter, target As DataTable) As DataColumn
        Return target.Columns.Cast(Of DataColumn)().FirstOrDefault(Function(c) Regex.IsMatch(p.Name, "^@[a-z]{0,2}" & c.ColumnName & "$", RegexOptions.IgnoreCase))
    End Function

    Sub Fill(row As DataRow, parameters As List(Of Parameter))
        For Each p In parameters.Where(Function(x) Not x.IsOutput)
            Dim column = ColumnFor(p, row.Table)
            If column IsNot Nothing Then row(column) = p.Value
        Next
    End Sub

    Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Select Case type
            Case &H26, &H6F ' INTN, DATETIMN
                r.ReadByte()
                Dim length = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                If type = &H6F Then Return New Date(1900, 1, 1).AddDays(r.ReadInt32()).AddMilliseconds(r.ReadUInt32() / 0.3)
                If length = 4 Then Return r.ReadInt32()
                Return r.ReadInt64()
            Case &HE7, &HA7 ' NVARCHAR, VARCHAR
                r.ReadUInt16() : r.ReadBytes(5)
                Dim length = r.ReadUInt16()
                If length = &HFFFF Then Return DBNull.Value
                Return If(type = &HE7, Encoding.Unicode, Ansi).GetString(r.ReadBytes(length))
            Case Else
                Throw New NotSupportedException("Parameter type 0x" & Hex(type) & " is not served.")
        End Select
    End Function

    Sub WriteResult(w As BinaryWriter, result As DataTable)
        w.Write(CByte(&H81)) : w.Write(CUShort(result.Columns.Count))
        For Each c As DataColumn In result.Columns
            w.Write(0) : w.Write(CUShort(1)) ' user type, flags: nullable
            WriteTypeInfo(w, c.DataType) : BVarChar(w, c.ColumnName)
        Next
        For Each x As DataRow In result.Rows
            w.Write(CByte(&HD1))
            For Each c As DataColumn In result.Columns
                WriteValue(w, c.DataType, x(c))
            Next
        Next
        Done(w, &HFF, &H11, result.Rows.Count) ' DONEINPROC: more, count
    End Sub

    Sub WriteTypeInfo(w As BinaryWriter, type As Type)
        If type Is GetType(Integer) Then
            w.Write(New Byte() {&H26, 4})
        ElseIf type Is GetType(Date) Then
            w.Write(New Byte() {&H6F, 8})
        Else
            w.Write(CByte(&HE7)) : w.Write(CUShort(8000)) : w.Write(Collation)
        End If
    End Sub

    Sub WriteValue(w As BinaryWriter, type As Type, value As Object)
        If type IsNot GetType(Integer) AndAlso type IsNot GetType(Date) Then
            Dim bytes = If(IsDBNull(value), Nothing, Encoding.Unicode.GetBytes(CStr(value)))
            w.Write(If(bytes Is Nothing, CUShort(&HFFFF), CUShort(bytes.Length)))
            If bytes IsNot Nothing Then w.Write(bytes)
        ElseIf IsDBNull(value) Then
            w.Write(CByte(0))
        ElseIf type Is GetType(Integer) Then
            w.Write(CByte(4)) : w.Write(CInt(value))
        Else
            Dim d = CDate(value)
            w.Write(CByte(8)) : w.Write((d.Date - New Date(1900, 1, 1)).Days)
            w.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
        End If
    End Sub

End Module
