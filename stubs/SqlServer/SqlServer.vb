' Stand-in for the SQL Server database of the service; it is not SQL Server. It speaks the part of
' TDS 7.4 that System.Data.SqlClient uses (pre-login without encryption, login, SQL batches, RPC
' calls with input and output parameters) and keeps its data in a SQLite file through
' Mono.Data.Sqlite. The stored procedures that the service calls are written out below.
' Usage: mono SqlServer.exe PORT DBFILE (a missing DBFILE is created from Schema.sql).
Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Mono.Data.Sqlite

''' <summary>
''' Serves TDS requests from System.Data.SqlClient on a loopback port and answers them from a SQLite
''' file. Main accepts connections, and Serve dispatches each message by its packet type. Batches
''' and RPC calls end in RunSql or RunProcedure, whose procedures are written in VB here rather than
''' stored in the database as T-SQL. It covers much less than SQL Server: no encryption, no
''' credential check, only the parameter types ReadValue reads, and one lock for all sessions.
''' </summary>
Module SqlServer

    Dim strDatabase As String
    Dim objLock As New Object
    ' SQL_Latin1_General_CP1_CI_AS
    ReadOnly Collation() As Byte = {&H9, &H4, &HD0, &H0, &H34}
    ReadOnly Levels() As String = {"Case", "Specimen", "Block", "Slide"}

    Sub Main(ByVal args() As String)
        strDatabase = args(1)
        If Not File.Exists(strDatabase) Then
            Using conn As SqliteConnection = OpenDatabase()
                Execute(conn, File.ReadAllText(AppDomain.CurrentDomain.BaseDirectory & "Schema.sql"), New Dictionary(Of String, Object))
            End Using
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("Listening on 127.0.0.1:" & args(0) & " with " & strDatabase)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim thread As New Threading.Thread(Sub() Serve(client))
            thread.IsBackground = True
            thread.Start()
        Loop
    End Sub

    Function OpenDatabase() As SqliteConnection
        OpenDatabase = New SqliteConnection("Data Source=" & strDatabase)
        OpenDatabase.Open()
    End Function

    ''' <summary>
    ''' Answers one client connection, request by request, until the client closes it.
    ''' </summary>
    Sub Serve(ByVal client As TcpClient)
        Dim stream As NetworkStream = client.GetStream()
        Dim iType As Byte
        Try
            Do
                Dim data() As Byte = ReadMessage(stream, iType)
                If data Is Nothing Then Exit Do
                Dim reply As New MemoryStream
                Dim w As New BinaryWriter(reply, Encoding.Unicode)
                ' All requests of all connections run one at a time under this lock, unlike SQL
                ' Server, which serves its sessions concurrently.
                SyncLock objLock
                    Select Case iType
                        Case &H12 : WritePreLogin(w)
                        ' The login packet is never read, so any user and password are accepted,
                        ' unlike SQL Server, which rejects wrong credentials.
                        Case &H10 : WriteLoginAck(w)
                        Case &H1 : RunBatch(data, w)
                        Case &H3 : RunRpc(data, w)
                        Case &H6 : WriteDone(w, &HFD, &H20, 0, 0)
                    End Select
                End SyncLock
                SendMessage(stream, reply.ToArray())
            Loop
        Catch ex As IOException
        Finally
            client.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads the packets of one message (up to the one marked end of message) and returns their
    ''' data, or Nothing when the client has closed the connection.
    ''' </summary>
    Function ReadMessage(ByVal stream As Stream, ByRef iType As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFull(stream, header) Then Return Nothing
            iType = header(0)
            Dim data((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadFull(stream, data) Then Return Nothing
            message.Write(data, 0, data.Length)
        Loop While (header(1) And 1) = 0
        Return message.ToArray()
    End Function

    Function ReadFull(ByVal stream As Stream, ByVal buffer() As Byte) As Boolean
        Dim iRead As Integer = 0
        While iRead < buffer.Length
            Dim n As Integer = stream.Read(buffer, iRead, buffer.Length - iRead)
            If n = 0 Then Return False
            iRead += n
        End While
        Return True
    End Function

    ''' <summary>
    ''' Sends a tabular result message, cut into packets of at most 4096 bytes.
    ''' </summary>
    Sub SendMessage(ByVal stream As Stream, ByVal data() As Byte)
        Dim iOffset As Integer = 0
        Dim iPacket As Integer = 1
        Do
            Dim iSize As Integer = Math.Min(4088, data.Length - iOffset)
            Dim bLast As Boolean = iOffset + iSize = data.Length
            Dim header() As Byte = {4, If(bLast, 1, 0), (iSize + 8) \ 256, (iSize + 8) Mod 256, 0, 0, iPacket Mod 256, 0}
            stream.Write(header, 0, 8)
            stream.Write(data, iOffset, iSize)
            iOffset += iSize
            iPacket += 1
            If bLast Then Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' Encryption is always refused, whatever the client asks, where SQL Server can encrypt the
    ''' connection.
    ''' </summary>
    Sub WritePreLogin(ByVal w As BinaryWriter)
        ' VERSION at offset 11 (6 bytes), ENCRYPTION at offset 17 (1 byte: not supported).
        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
    End Sub

    Sub WriteLoginAck(ByVal w As BinaryWriter)
        w.Write(CByte(&HE3))
        w.Write(CUShort(8))
        w.Write(New Byte() {7, 5})
        w.Write(Collation)
        w.Write(CByte(0))
        Dim strName As String = "SqlServer"
        w.Write(CByte(&HAD))
        w.Write(CUShort(10 + 2 * strName.Length))
        w.Write(New Byte() {1, &H74, 0, 0, 4})
        WriteBVarChar(w, strName)
        w.Write(New Byte() {15, 0, 7, &HD0})
        WriteDone(w, &HFD, 0, 0, 0)
    End Sub

    Sub WriteDone(ByVal w As BinaryWriter, ByVal iToken As Byte, ByVal iStatus As Integer, ByVal iCommand As Integer, ByVal iRows As Long)
        w.Write(iToken)
        w.Write(CUShort(iStatus))
        w.Write(CUShort(iCommand))
        w.Write(iRows)
    End Sub

    Sub WriteBVarChar(ByVal w As BinaryWriter, ByVal strValue As String)
        w.Write(CByte(strValue.Length))
        w.Write(Encoding.Unicode.GetBytes(strValue))
    End Sub

    ''' <summary>
    ''' Writes the type of an nvarchar(max) value; every text this server returns has it.
    ''' </summary>
    Sub WriteTextType(ByVal w As BinaryWriter)
        w.Write(CByte(&HE7))
        w.Write(&HFFFFUS)
        w.Write(Collation)
    End Sub

    Sub WriteText(ByVal w As BinaryWriter, ByVal strValue As String)
        If strValue Is Nothing Then
            w.Write(ULong.MaxValue)
            Exit Sub
        End If
        Dim data() As Byte = Encoding.Unicode.GetBytes(strValue)
        w.Write(CULng(data.Length))
        If data.Length > 0 Then
            w.Write(CUInt(data.Length))
            w.Write(data)
        End If
        w.Write(0UI)
    End Sub

    Sub WriteError(ByVal w As BinaryWriter, ByVal iToken As Byte, ByVal strMessage As String)
        Console.WriteLine("  error: " & strMessage)
        Dim strServer As String = "SqlServer"
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + 2 * strMessage.Length + 1 + 2 * strServer.Length + 1 + 4))
        ' Every error gets number 50000, state 1 and class 16, whatever went wrong. SQL Server
        ' gives each error its own number; an unknown procedure, for example, is 2812 there.
        w.Write(50000)
        w.Write(New Byte() {1, 16})
        w.Write(CUShort(strMessage.Length))
        w.Write(Encoding.Unicode.GetBytes(strMessage))
        WriteBVarChar(w, strServer)
        w.Write(CByte(0))
        w.Write(1)
        WriteDone(w, iToken, 2, 0, 0)
    End Sub

    Sub RunBatch(ByVal data() As Byte, ByVal w As BinaryWriter)
        Dim iStart As Integer = BitConverter.ToInt32(data, 0)
        Dim strSQL As String = Encoding.Unicode.GetString(data, iStart, data.Length - iStart)
        Console.WriteLine("batch: " & strSQL)
        Try
            Using conn As SqliteConnection = OpenDatabase()
                Dim words() As String = strSQL.Trim().Split(" "c)
                If words(0).ToUpper() = "EXEC" Then
                    ' Only the word after EXEC is used. Any arguments that follow are ignored and
                    ' the procedure's outputs are dropped, where SQL Server would pass the
                    ' arguments and run the procedure with them.
                    RunProcedure(conn, words(1), New Dictionary(Of String, Object), New Dictionary(Of String, Object))
                    WriteDone(w, &HFD, 0, 0, 0)
                Else
                    RunSql(conn, strSQL, New Dictionary(Of String, Object), w, &HFD)
                End If
            End Using
        Catch ex As Exception
            WriteError(w, &HFD, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs SQL text on the SQLite file and writes its rows as a result set, or its count of
    ''' changed rows.
    ''' </summary>
    Sub RunSql(ByVal conn As SqliteConnection, ByVal strSQL As String, ByVal p As Dictionary(Of String, Object), ByVal w As BinaryWriter, ByVal iToken As Byte)
        ' A count inside a procedure call (DONEINPROC) says that more follows.
        Dim iStatus As Integer = If(iToken = &HFF, &H11, &H10)
        Using reader As SqliteDataReader = Command(conn, strSQL, p).ExecuteReader()
            If reader.FieldCount = 0 Then
                WriteDone(w, iToken, iStatus, 0, reader.RecordsAffected)
                Exit Sub
            End If
            ' Every column is described as nvarchar(max) and every value is sent as
            ' invariant-culture text. SQL Server sends each column with its own type, so an
            ' integer column reaches the client as a string here.
            w.Write(CByte(&H81))
            w.Write(CUShort(reader.FieldCount))
            For i As Integer = 0 To reader.FieldCount - 1
                w.Write(0UI)
                w.Write(CUShort(1))
                WriteTextType(w)
                WriteBVarChar(w, reader.GetName(i))
            Next
            Dim iRows As Long = 0
            While reader.Read()
                w.Write(CByte(&HD1))
                For i As Integer = 0 To reader.FieldCount - 1
                    WriteText(w, If(reader.IsDBNull(i), Nothing, Convert.ToString(reader.GetValue(i), Globalization.CultureInfo.InvariantCulture)))
                Next
                iRows += 1
            End While
            WriteDone(w, iToken, iStatus, &HC1, iRows)
        End Using
    End Sub

    ''' <summary>
    ''' Reads an RPC request: the procedure, then each parameter's name, status, type and value.
    ''' Runs it and answers with the output parameters.
    ''' </summary>
    Sub RunRpc(ByVal data() As Byte, ByVal w As BinaryWriter)
        Dim r As New BinaryReader(New MemoryStream(data), Encoding.Unicode)
        r.ReadBytes(r.ReadInt32() - 4)
        Dim iNameLength As Integer = r.ReadUInt16()
        Dim strName As String
        If iNameLength = &HFFFF Then
            strName = If(r.ReadUInt16() = 10, "sp_executesql", "unknown")
        Else
            strName = Encoding.Unicode.GetString(r.ReadBytes(2 * iNameLength))
        End If
        r.ReadUInt16()
        Dim names As New List(Of String)
        Dim values As New List(Of Object)
        Dim outputs As New List(Of Integer)
        Dim strLine As String = "rpc: " & strName
        While r.BaseStream.Position < data.Length
            names.Add(Encoding.Unicode.GetString(r.ReadBytes(2 * r.ReadByte())))
            If (r.ReadByte() And 1) = 1 Then outputs.Add(names.Count - 1)
            values.Add(ReadValue(r))
            strLine &= " " & names(names.Count - 1) & "='" & Convert.ToString(values(values.Count - 1)) & "'"
        End While
        Console.WriteLine(strLine)
        Try
            Dim p As New Dictionary(Of String, Object)
            Dim results As New Dictionary(Of String, Object)
            For i As Integer = 0 To names.Count - 1
                If names(i) <> "" And Not outputs.Contains(i) Then p(names(i)) = values(i)
            Next
            Using conn As SqliteConnection = OpenDatabase()
                If strName = "sp_executesql" Then
                    RunSql(conn, values(0), p, w, &HFF)
                Else
                    RunProcedure(conn, strName, p, results)
                End If
            End Using
            w.Write(CByte(&H79))
            w.Write(0)
            For Each i As Integer In outputs
                w.Write(CByte(&HAC))
                w.Write(CUShort(i))
                WriteBVarChar(w, names(i))
                w.Write(CByte(1))
                w.Write(0UI)
                w.Write(CUShort(1))
                Dim value As Object = Nothing
                results.TryGetValue(names(i), value)
                If TypeOf value Is Integer Then
                    w.Write(New Byte() {&H26, 4, 4})
                    w.Write(CInt(value))
                Else
                    WriteTextType(w)
                    WriteText(w, value)
                End If
            Next
            WriteDone(w, &HFE, 0, 0, 0)
        Catch ex As Exception
            WriteError(w, &HFE, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads a parameter value of a type that the service sends: int, nvarchar, varchar (both also
    ''' as max) or xml.
    ''' </summary>
    Function ReadValue(ByVal r As BinaryReader) As Object
        Dim iType As Byte = r.ReadByte()
        Select Case iType
            Case &H26
                r.ReadByte()
                If r.ReadByte() = 0 Then Return Nothing
                Return r.ReadInt32()
            Case &HE7, &HA7
                Dim encoding As Encoding = If(iType = &HE7, Encoding.Unicode, Encoding.GetEncoding(1252))
                Dim bMax As Boolean = r.ReadUInt16() = &HFFFF
                r.ReadBytes(5)
                If bMax Then Return ReadPlp(r, encoding)
                Dim iLength As Integer = r.ReadUInt16()
                If iLength = &HFFFF Then Return Nothing
                Return encoding.GetString(r.ReadBytes(iLength))
            Case &HF1
                r.ReadByte()
                Return ReadPlp(r, Encoding.Unicode)
            Case Else
                Throw New NotSupportedException("TDS type " & iType)
        End Select
    End Function

    Function ReadPlp(ByVal r As BinaryReader, ByVal encoding As Encoding) As String
        If r.ReadUInt64() = ULong.MaxValue Then Return Nothing
        Dim data As New MemoryStream
        Do
            Dim iChunk As Integer = r.ReadInt32()
            If iChunk = 0 Then Exit Do
            data.Write(r.ReadBytes(iChunk), 0, iChunk)
        Loop
        Return encoding.GetString(data.ToArray())
    End Function

    Function Command(ByVal conn As SqliteConnection, ByVal strSQL As String, ByVal p As Dictionary(Of String, Object)) As SqliteCommand
        Command = New SqliteCommand(strSQL, conn)
        For Each item As KeyValuePair(Of String, Object) In p
            Command.Parameters.AddWithValue(item.Key, If(item.Value, DBNull.Value))
        Next
    End Function

    Function Execute(ByVal conn As SqliteConnection, ByVal strSQL As String, ByVal p As Dictionary(Of String, Object)) As Integer
        Return Command(conn, strSQL, p).ExecuteNonQuery()
    End Function

    ''' <summary>
    ''' The key columns of a case, specimen, block or slide: CaseCode, then SpecimenCode and so on,
    ''' down to the item's own level.
    ''' </summary>
    Function KeyWhere(ByVal iLevel As Integer) As String
        KeyWhere = "CaseCode = @CaseCode"
        For i As Integer = 1 To iLevel
            KeyWhere &= " AND " & Levels(i) & "Code = @" & Levels(i) & "Code"
        Next
    End Function

    Sub SetResult(ByVal results As Dictionary(Of String, Object), ByVal bDone As Boolean, ByVal strMessage As String)
        results("@Success") = If(bDone, 1, 0)
        results("@retMessage") = strMessage
    End Sub

    ''' <summary>
    ''' Runs one stored procedure of the service with its input parameters p, and puts its output
    ''' parameters into results. A procedure without @Success raises an error when its item does
    ''' not exist.
    ''' </summary>
    Sub RunProcedure(ByVal conn As SqliteConnection, ByVal strName As String, ByVal p As Dictionary(Of String, Object), ByVal results As Dictionary(Of String, Object))
        Dim iLevel As Integer = Array.IndexOf(New String() {"sp_lisaddcase", "sp_lisaddspecimen", "sp_lisaddblock", "sp_lisaddslide"}, strName.ToLower())
        If iLevel >= 0 Then
            If iLevel > 0 AndAlso Convert.ToInt32(Command(conn, "SELECT COUNT(*) FROM " & Levels(iLevel - 1) & "s WHERE " & KeyWhere(iLevel - 1), p).ExecuteScalar()) = 0 Then
                SetResult(results, False, Levels(iLevel - 1) & " " & p("@" & Levels(iLevel - 1) & "Code") & " does not exist")
            Else
                Insert(conn, Levels(iLevel) & "s", p)
                SetResult(results, True, Levels(iLevel) & " " & p("@" & Levels(iLevel) & "Code") & " added")
            End If
            Exit Sub
        End If
        iLevel = Array.IndexOf(New String() {"sp_lisdeletecase", "sp_lisdeletespecimen", "sp_lisdeleteblock", "sp_lisdeleteslide"}, strName.ToLower())
        If iLevel >= 0 Then
            Dim iDeleted As Integer = 0
            For i As Integer = iLevel To 3
                iDeleted += Execute(conn, "DELETE FROM " & Levels(i) & "s WHERE " & KeyWhere(iLevel), p)
            Next
            SetResult(results, iDeleted > 0, Levels(iLevel) & " " & p("@" & Levels(iLevel) & "Code") & If(iDeleted > 0, " deleted", " does not exist"))
            Exit Sub
        End If
        Select Case strName.ToLower()
            Case "sp_lisaddpatient"
                Insert(conn, "Patients", p)
                SetResult(results, True, "Patient " & p("@PatCode") & " added")
            Case "sp_lisupdateitemstatus"
                iLevel = 3
                While iLevel > 0 AndAlso Convert.ToString(p("@" & Levels(iLevel) & "Code")) = ""
                    iLevel -= 1
                End While
                Require(Execute(conn, "UPDATE " & Levels(iLevel) & "s SET Status = @Status, Location = @Location, StatusDateTime = @DateTime, StatusNotes = @Notes WHERE " & KeyWhere(iLevel), p), Levels(iLevel) & " " & p("@" & Levels(iLevel) & "Code"))
            Case "sp_lissetcasecompleted"
                Require(Execute(conn, "UPDATE Cases SET Completed = 1 WHERE CaseCode = @CaseCode", p), "Case " & p("@CaseCode"))
            Case "sp_lisupdateoperation"
                Require(Execute(conn, "UPDATE Operations SET Acknowledged = 1 WHERE OperationCode = @OperationCode", p), "Operation " & p("@OperationCode"))
            Case "sp_lisupdatecode"
                Dim strLevel As String = StrConv(p("@Type"), VbStrConv.ProperCase)
                If Array.IndexOf(Levels, strLevel) < 0 Then Throw New Exception("Unknown item type " & p("@Type"))
                Dim bDone As Boolean = Execute(conn, "UPDATE " & strLevel & "s SET LISCode = @LISCode WHERE " & strLevel & "Code = @DLCode", p) > 0
                SetResult(results, bDone, strLevel & " " & p("@DLCode") & If(bDone, " has LIS code " & p("@LISCode"), " does not exist"))
            Case "sp_lisgetxmllist"
                Dim xml As New StringBuilder
                Using reader As SqliteDataReader = Command(conn, "SELECT ItemCode, ItemName FROM ListItems WHERE ListName = @ListName", p).ExecuteReader()
                    While reader.Read()
                        xml.Append("<item><code>" & System.Security.SecurityElement.Escape(reader.GetString(0)) & "</code><name>" & System.Security.SecurityElement.Escape(reader.GetString(1)) & "</name></item>")
                    End While
                End Using
                results("@retXML") = xml.ToString()
                results("@FileName") = If(xml.Length > 0, p("@ListName") & ".xml", "")
            Case "sp_exportmessages"
                Dim strFolder As String = Command(conn, "SELECT ControlLISExportToDirectory FROM Control WHERE ControlID = 1", p).ExecuteScalar()
                Dim messages As New List(Of Object())
                Using reader As SqliteDataReader = Command(conn, "SELECT MessageID, FileName, MessageXML FROM OutgoingMessages", p).ExecuteReader()
                    While reader.Read()
                        messages.Add(New Object() {reader.GetValue(0), reader.GetString(1), reader.GetString(2)})
                    End While
                End Using
                For Each message As Object() In messages
                    File.WriteAllText(strFolder & message(1), message(2))
                    p("@MessageID") = message(0)
                    Execute(conn, "DELETE FROM OutgoingMessages WHERE MessageID = @MessageID", p)
                Next
            Case Else
                Throw New Exception("Could not find stored procedure '" & strName & "'.")
        End Select
    End Sub

    Sub Require(ByVal iRows As Integer, ByVal strItem As String)
        If iRows = 0 Then Throw New Exception(strItem & " does not exist")
    End Sub

    ''' <summary>
    ''' Adds or replaces a row whose columns are named as the input parameters, without their @.
    ''' </summary>
    Sub Insert(ByVal conn As SqliteConnection, ByVal strTable As String, ByVal p As Dictionary(Of String, Object))
        Dim columns As New List(Of String)
        For Each strKey As String In p.Keys
            columns.Add(strKey.Substring(1))
        Next
        Execute(conn, "INSERT OR REPLACE INTO " & strTable & " (" & String.Join(", ", columns) & ") VALUES (@" & String.Join(", @", columns) & ")", p)
    End Sub

End Module
