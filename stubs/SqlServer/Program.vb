' SQL Server stand-in for FindAndUpdate's start command and tests. It is not SQL Server: on
' 127.0.0.1 it speaks the part of TDS that System.Data.SqlClient under Mono uses for this program
' (PRELOGIN without encryption, LOGIN7 with any SQL login, RPC calls with NVARCHAR, DATETIME and
' BIT parameters), keeps the NMT database in a SQLite file and runs each stored procedure's body
' as src/NMT.sql writes it. A new database file gets the tables of src/NMT.sql.
' Usage: dotnet run -- <port, 0 for any free one> <database file>
Module Program

    ' SQL_Latin1_General_CP1_CI_AS
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly Procedures As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ConnectionString As String

    Sub Main(args As String())
        Dim isNew As Boolean = Not File.Exists(args(1))
        ConnectionString = "Data Source=" & args(1)
        Dim script As String = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "NMT.sql"))
        For Each batch As String In Regex.Split(script, "^GO\r?$", RegexOptions.Multiline)
            Dim procedure As Match = Regex.Match(batch, "CREATE PROCEDURE (\w+).*?^AS\r?$(.*)", RegexOptions.Singleline Or RegexOptions.Multiline)
            If procedure.Success Then
                Procedures(procedure.Groups(1).Value) = procedure.Groups(2).Value
            ElseIf isNew AndAlso batch.Contains("CREATE TABLE") Then
                Using connection As New SqliteConnection(ConnectionString), command As SqliteCommand = connection.CreateCommand()
                    connection.Open()
                    command.CommandText = batch
                    command.ExecuteNonQuery()
                End Using
            End If
        Next

        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Console.WriteLine("Listening on 127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Try
                Do
                    Dim header(7) As Byte
                    Dim message As New MemoryStream()
                    Do
                        stream.ReadExactly(header)
                        Dim body(header(2) * 256 + header(3) - 9) As Byte
                        stream.ReadExactly(body)
                        message.Write(body)
                    Loop Until (header(1) And 1) = 1
                    ' Packet types other than PRELOGIN, LOGIN7 and RPC, a SQL batch among them,
                    ' get no reply at all, whereas SQL Server answers each request.
                    Select Case header(0)
                        Case 18 ' PRELOGIN: VERSION at offset 11, ENCRYPTION at 17 = 2, not supported, so no TLS
                            Send(stream, New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, 255, 16, 0, 0, 0, 0, 0, 2})
                        Case 16 ' LOGIN7
                            ' LoginAnswer never reads the LOGIN7 packet, so no user name, password
                            ' or requested database is checked and every login lands in NMT; SQL
                            ' Server would refuse a bad login.
                            Send(stream, LoginAnswer())
                        Case 3 ' RPC
                            Send(stream, ProcedureAnswer(message.ToArray()))
                    End Select
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    Private Sub Send(stream As NetworkStream, answer As Byte())
        Dim offset As Integer = 0
        Dim packet As Integer = 1
        Do
            Dim size As Integer = Math.Min(answer.Length - offset, 4088)
            Dim last As Integer = If(offset + size = answer.Length, 1, 0)
            stream.Write(New Byte() {4, last, (size + 8) >> 8, (size + 8) And 255, 0, 0, packet And 255, 0})
            stream.Write(answer, offset, size)
            offset += size
            packet += 1
        Loop Until offset = answer.Length
    End Sub

    Private Function LoginAnswer() As Byte()
        Dim answer As New MemoryStream()
        Dim w As New BinaryWriter(answer)
        ' ENVCHANGE: database NMT, then the collation
        w.Write(CByte(&HE3)) : w.Write(CShort(9)) : w.Write(CByte(1)) : WriteName(w, "NMT") : w.Write(CByte(0))
        w.Write(CByte(&HE3)) : w.Write(CShort(8)) : w.Write(CByte(7)) : w.Write(CByte(5)) : w.Write(Collation) : w.Write(CByte(0))
        ' LOGINACK: SQL interface, TDS 7.4, program name and version
        w.Write(CByte(&HAD)) : w.Write(CShort(28)) : w.Write(New Byte() {1, &H74, 0, 0, 4})
        WriteName(w, "SqlServer") : w.Write(New Byte() {16, 0, 0, 0})
        WriteDone(w, &HFD, 0)
        Return answer.ToArray()
    End Function

    Private Function ProcedureAnswer(request As Byte()) As Byte()
        Dim answer As New MemoryStream()
        Dim w As New BinaryWriter(answer)
        Try
            Dim r As New BinaryReader(New MemoryStream(request), Encoding.Unicode)
            r.ReadBytes(r.ReadInt32() - 4) ' ALL_HEADERS
            Dim name As New String(r.ReadChars(r.ReadUInt16()))
            r.ReadUInt16() ' option flags
            Dim body As String = Nothing
            If Not Procedures.TryGetValue(name, body) Then Throw New Exception("Could not find stored procedure '" & name & "'.")
            Using connection As New SqliteConnection(ConnectionString), command As SqliteCommand = connection.CreateCommand()
                command.CommandText = body
                Do While r.BaseStream.Position < request.Length
                    command.Parameters.AddWithValue(New String(r.ReadChars(r.ReadByte())), ReadValue(r))
                Loop
                connection.Open()
                Using reader As SqliteDataReader = command.ExecuteReader()
                    If reader.FieldCount > 0 Then WriteRows(w, reader)
                End Using
            End Using
            ' RETURNSTATUS is always 0 here, whatever the procedure body does, while SQL Server
            ' sends the value the procedure returns.
            w.Write(CByte(&H79)) : w.Write(0) ' RETURNSTATUS
            WriteDone(w, &HFE, 0)
        Catch ex As Exception
            answer.SetLength(0)
            Dim message As Byte() = Encoding.Unicode.GetBytes(ex.Message)
            ' ERROR: number, state, class 16, message, empty server and procedure names, line
            w.Write(CByte(&HAA)) : w.Write(CShort(14 + message.Length))
            ' Every failure, a missing procedure included, goes out as error number 50000, state
            ' 1, class 16, whereas SQL Server gives each kind of error its own number and
            ' severity.
            w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
            w.Write(CShort(ex.Message.Length)) : w.Write(message)
            w.Write(CShort(0)) : w.Write(0)
            WriteDone(w, &HFE, 2)
        End Try
        Return answer.ToArray()
    End Function

    ''' <summary>Reads one RPC parameter's status, type info and value.</summary>
    Private Function ReadValue(r As BinaryReader) As Object
        r.ReadByte() ' status
        Select Case r.ReadByte()
            Case &HE7 ' NVARCHAR: maximum length and collation, then the length in bytes
                r.ReadBytes(7)
                Dim size As UShort = r.ReadUInt16()
                If size = UShort.MaxValue Then Return DBNull.Value
                Return Encoding.Unicode.GetString(r.ReadBytes(size))
            Case &H6F ' DATETIMN: days since 1900-01-01, then 1/300 s
                r.ReadByte()
                If r.ReadByte() = 0 Then Return DBNull.Value
                Return New DateTime(1900, 1, 1).AddDays(r.ReadInt32()).AddTicks(r.ReadUInt32() * 100000L \ 3)
            Case &H68 ' BITN
                r.ReadByte()
                If r.ReadByte() = 0 Then Return DBNull.Value
                Return r.ReadByte() <> 0
            Case Else
                Throw New NotSupportedException("Parameter type not supported.")
        End Select
    End Function

    ''' <summary>Writes COLMETADATA and a ROW a row, typed from the columns' declared types.</summary>
    Private Sub WriteRows(w As BinaryWriter, reader As SqliteDataReader)
        Dim kinds(reader.FieldCount - 1) As String
        w.Write(CByte(&H81)) : w.Write(CShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            kinds(i) = Regex.Match(reader.GetDataTypeName(i).ToUpperInvariant(), "^(BIT|DATETIME)").Value
            w.Write(0) : w.Write(CShort(1)) ' user type, nullable
            Select Case kinds(i)
                Case "BIT" : w.Write(New Byte() {&H68, 1})
                Case "DATETIME" : w.Write(New Byte() {&H6F, 8})
                ' Any column not declared BIT or DATETIME, integers included, is described and
                ' sent as NVARCHAR text, while SQL Server sends each column's own type.
                Case Else : w.Write(CByte(&HE7)) : w.Write(CShort(8000)) : w.Write(Collation)
            End Select
            WriteName(w, reader.GetName(i))
        Next
        Do While reader.Read()
            w.Write(CByte(&HD1))
            For i As Integer = 0 To reader.FieldCount - 1
                If reader.IsDBNull(i) Then
                    If kinds(i) = "" Then w.Write(UShort.MaxValue) Else w.Write(CByte(0))
                    Continue For
                End If
                Select Case kinds(i)
                    Case "BIT"
                        w.Write(CByte(1)) : w.Write(reader.GetBoolean(i))
                    Case "DATETIME"
                        Dim value As DateTime = reader.GetDateTime(i)
                        w.Write(CByte(8)) : w.Write((value.Date - New DateTime(1900, 1, 1)).Days)
                        w.Write(CInt(value.TimeOfDay.Ticks * 3 \ 100000))
                    Case Else
                        Dim text As Byte() = Encoding.Unicode.GetBytes(reader.GetString(i))
                        w.Write(CUShort(text.Length)) : w.Write(text)
                End Select
            Next
        Loop
    End Sub

    Private Sub WriteName(w As BinaryWriter, name As String)
        w.Write(CByte(name.Length)) : w.Write(Encoding.Unicode.GetBytes(name))
    End Sub

    Private Sub WriteDone(w As BinaryWriter, token As Byte, status As Short)
        w.Write(token) : w.Write(status) : w.Write(CShort(0)) : w.Write(0L)
    End Sub

End Module
