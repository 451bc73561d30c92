' SQL Server stand-in, not SQL Server: a small TDS listener on 127.0.0.1 port 1433 that answers the
' program's own SqlClient. It signs the client in over NTLM without checking the password (Debian's
' gss-ntlmssp and the file ntlm-user stand in for the sign-in service) and runs the four procedures
' of src/TiTaN/Gender.sql on rows held in memory while it runs, seeded as that schema seeds them.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Listens on loopback and serves each connection on its own background thread, answering TDS
''' pre-login, LOGIN7, SSPI and RPC messages with one reply each, split into packets of the size
''' LOGIN7 asked for. All connections share the one row table, and each procedure call holds its
''' lock.
''' </summary>
Module SqlServerStandIn

    ' Genderid -> {Gender, Notes}, listed in key order as the clustered primary key would give them.
    Private ReadOnly Rows As New SortedDictionary(Of Integer, Object()) From {{1, {"male", Nothing}}, {2, {"female", Nothing}}}

    ' The parameters each procedure declares, none with a default.
    Private ReadOnly Procedures As New Dictionary(Of String, String()) From {
        {"spGenderSelectAll", {}},
        {"spGenderInsert", {"@Genderid", "@Gender", "@Notes"}},
        {"spGenderUpdate", {"@Genderid", "@Gender", "@Notes"}},
        {"spGenderDelete", {"@Genderid"}}}

    Private ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}

    ' Options VERSION, ENCRYPTION (2: not supported), INSTOPT, THREADID, MARS and the terminator, then their data.
    Private ReadOnly PreLoginReply As Byte() = {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 4, 4, 0, 38, 0, 1, &HFF,
                                                15, 0, 7, &HD0, 0, 0, 2, 0, 0, 0, 0, 0, 0}

    Sub Main()
        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim connection As New Thread(Sub() Serve(client))
            connection.IsBackground = True
            connection.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Dim packetSize As Integer = 4096
        Using stream As NetworkStream = client.GetStream()
            Try
                Do
                    Dim type As Integer
                    Dim message As Byte() = ReadMessage(stream, type)
                    ' Any other message type, such as a SQL batch, gets no reply here, so the
                    ' client keeps waiting, whereas SQL Server answers every message type it
                    ' supports.
                    Select Case type
                        Case &H12 : Send(stream, PreLoginReply, packetSize)
                        Case &H10
                            packetSize = BitConverter.ToInt32(message, 8)
                            Send(stream, Challenge(message), packetSize)
                        Case &H11 : Send(stream, LoginAck(), packetSize)
                        Case &H3 : Send(stream, Rpc(message), packetSize)
                    End Select
                Loop
            Catch ex As IOException
                ' The client closed the connection.
            End Try
        End Using
    End Sub

    ' Joins the packets of one message; status bit 1 marks the last.
    Private Function ReadMessage(stream As Stream, ByRef type As Integer) As Byte()
        Dim message As New MemoryStream()
        Dim header(7) As Byte
        Do
            ReadFully(stream, header)
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            ReadFully(stream, body)
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Sub ReadFully(stream As Stream, buffer As Byte())
        Dim done As Integer = 0
        While done < buffer.Length
            Dim count As Integer = stream.Read(buffer, done, buffer.Length - done)
            If count = 0 Then Throw New EndOfStreamException()
            done += count
        End While
    End Sub

    ' Splits a reply into packets of the negotiated size.
    Private Sub Send(stream As Stream, data As Byte(), packetSize As Integer)
        Dim offset As Integer = 0
        Dim id As Integer = 1
        Do
            Dim size As Integer = Math.Min(packetSize - 8, data.Length - offset)
            Dim last As Integer = If(offset + size = data.Length, 1, 0)
            stream.Write({4, last, (size + 8) >> 8, (size + 8) And 255, 0, 0, id And 255, 0}, 0, 8)
            stream.Write(data, offset, size)
            offset += size
            id += 1
        Loop While offset < data.Length
    End Sub

    ' Lays the parts out one after another: Byte, Short, Integer and Long little-endian, Byte() as it
    ' is, String as UTF-16.
    Private Function Bytes(ParamArray parts() As Object) As Byte()
        Dim buffer As New MemoryStream()
        Dim writer As New BinaryWriter(buffer)
        For Each part As Object In parts
            If TypeOf part Is String Then writer.Write(Encoding.Unicode.GetBytes(part)) Else writer.Write(part)
        Next
        Return buffer.ToArray()
    End Function

    Private Function BVarChar(text As String) As Byte()
        Return Bytes(CByte(text.Length), text)
    End Function

    Private Function NVarChar(value As Object) As Byte()
        If value Is Nothing Then Return Bytes(CShort(-1))
        Return Bytes(CShort(value.Length * 2), value)
    End Function

    Private Function Token(type As Integer, body As Byte()) As Byte()
        Return Bytes(CByte(type), CShort(body.Length), body)
    End Function

    Private Function Done(type As Integer, status As Integer, command As Integer, count As Long) As Byte()
        Return Bytes(CByte(type), CShort(status), CShort(command), count)
    End Function

    Private Function Der(tag As Integer, content As Byte()) As Byte()
        Dim length As Byte() = BitConverter.GetBytes(content.Length).Take(If(content.Length < 256, 1, 2)).Reverse().ToArray()
        If content.Length >= 128 Then length = Bytes(CByte(&H80 + length.Length), length)
        Return Bytes(CByte(tag), length, content)
    End Function

    ' Answers LOGIN7's SPNEGO NegTokenInit with a NegTokenResp holding an NTLM CHALLENGE, built from the
    ' client's NEGOTIATE flags without OEM and with TARGET_TYPE_DOMAIN and TARGET_INFO.
    Private Function Challenge(login As Byte()) As Byte()
        Dim sspi As Byte() = login.Skip(BitConverter.ToUInt16(login, 78)).Take(BitConverter.ToUInt16(login, 80)).ToArray()
        Dim negotiate As Integer = Encoding.ASCII.GetString(sspi).IndexOf("NTLMSSP")
        Dim flags As Integer = (BitConverter.ToInt32(sspi, negotiate + 12) And Not 2) Or &H810000
        Dim domain As String = "STANDIN"
        Dim domainSize As Short = CShort(domain.Length * 2)
        Dim targetInfo As Byte() = Bytes(2S, domainSize, domain, 1S, domainSize, domain, 0)
        Dim nonce(7) As Byte
        Call New Random().NextBytes(nonce)
        Dim ntlm As Byte() = Bytes(Encoding.ASCII.GetBytes("NTLMSSP" & vbNullChar), 2,
                                   domainSize, domainSize, 56, flags, nonce, 0L,
                                   CShort(targetInfo.Length), CShort(targetInfo.Length), 56 + domainSize,
                                   New Byte() {6, 1, 0, 0, 0, 0, 0, 15}, domain, targetInfo)
        Dim ntlmOid As Byte() = {6, 10, &H2B, 6, 1, 4, 1, &H82, &H37, 2, 2, 10}
        Return Token(&HED, Der(&HA1, Der(&H30, Bytes(Der(&HA0, {&HA, 1, 1}), Der(&HA1, ntlmOid), Der(&HA2, Der(4, ntlm))))))
    End Function

    Private Function LoginAck() As Byte()
        Return Bytes(Token(&HE3, Bytes(CByte(1), BVarChar("gender"), BVarChar("master"))),
                     Token(&HE3, Bytes(CByte(7), CByte(5), Collation, CByte(0))),
                     Token(&HAD, Bytes(CByte(1), New Byte() {&H74, 0, 0, 4}, BVarChar("SQL Server stand-in"), New Byte() {15, 0, 0, 0})),
                     Done(&HFD, 0, 0, 0))
    End Function

    Private Function ErrorReply(number As Integer, state As Integer, message As String, procedure As String) As Byte()
        Return Bytes(Token(&HAA, Bytes(number, CByte(state), CByte(16), CShort(message.Length), message,
                                       BVarChar("STANDIN"), BVarChar(procedure), 1)),
                     Done(&HFE, 2, 0, 0))
    End Function

    Private Function Rpc(request As Byte()) As Byte()
        Dim reader As New BinaryReader(New MemoryStream(request))
        reader.ReadBytes(reader.ReadInt32() - 4) ' ALL_HEADERS
        Dim procedure As String = Encoding.Unicode.GetString(reader.ReadBytes(reader.ReadUInt16() * 2))
        reader.ReadUInt16() ' option flags
        Dim supplied As New Dictionary(Of String, Object)
        While reader.BaseStream.Position < request.Length
            Dim name As String = Encoding.Unicode.GetString(reader.ReadBytes(reader.ReadByte() * 2))
            Dim status As Byte = reader.ReadByte()
            Dim value As Object = Nothing
            ' Only INTN and NVARCHAR parameters are read here, and any other type leaves the value
            ' Nothing, whereas SQL Server accepts parameters of every TDS data type.
            Select Case reader.ReadByte()
                Case &H26 ' INTN: max length, then length and value
                    reader.ReadByte()
                    If reader.ReadByte() = 4 Then value = reader.ReadInt32()
                Case &HE7 ' NVARCHAR: max length, collation, then byte length (&HFFFF for NULL) and UTF-16
                    reader.ReadBytes(7)
                    Dim length As UShort = reader.ReadUInt16()
                    If length <> &HFFFF Then value = Encoding.Unicode.GetString(reader.ReadBytes(length))
            End Select
            ' Status 2 asks for the parameter's default value.
            If (status And 2) = 0 Then supplied(name) = value
        End While

        If Not Procedures.ContainsKey(procedure) Then
            Return ErrorReply(2812, 62, "Could not find stored procedure '" & procedure & "'.", "")
        End If
        ' Only missing parameters are checked: names the procedure does not declare are ignored
        ' here, whereas SQL Server rejects a call that passes an unknown parameter.
        For Each parameter As String In Procedures(procedure)
            If Not supplied.ContainsKey(parameter) Then
                Return ErrorReply(201, 4, "Procedure or function '" & procedure & "' expects parameter '" & parameter & "', which was not supplied.", procedure)
            End If
        Next

        Dim reply As New List(Of Object)
        Dim count As Integer = 0
        Dim command As Integer
        SyncLock Rows
            Dim id As Object = If(supplied.ContainsKey("@Genderid"), supplied("@Genderid"), Nothing)
            Select Case procedure
                Case "spGenderSelectAll"
                    command = &HC1
                    reply.Add(Bytes(CByte(&H81), 3S,
                                    0, 1S, CByte(&H26), CByte(4), BVarChar("Genderid"),
                                    0, 1S, CByte(&HE7), 100S, Collation, BVarChar("Gender"),
                                    0, 1S, CByte(&HE7), 510S, Collation, BVarChar("Notes")))
                    For Each row As KeyValuePair(Of Integer, Object()) In Rows
                        reply.Add(Bytes(CByte(&HD1), CByte(4), row.Key, NVarChar(row.Value(0)), NVarChar(row.Value(1))))
                    Next
                    count = Rows.Count
                Case "spGenderInsert"
                    command = &HC3
                    If Rows.ContainsKey(id) Then
                        Return ErrorReply(2627, 1, "Violation of PRIMARY KEY constraint 'PK_Gender'. Cannot insert duplicate key in object 'dbo.Gender'. The duplicate key value is (" & id & ").", procedure)
                    End If
                    Rows.Add(id, {supplied("@Gender"), supplied("@Notes")})
                    count = 1
                Case "spGenderUpdate"
                    command = &HC5
                    If Rows.ContainsKey(id) Then
                        Rows(id) = {supplied("@Gender"), supplied("@Notes")}
                        count = 1
                    End If
                Case "spGenderDelete"
                    command = &HC4
                    If Rows.Remove(id) Then count = 1
            End Select
        End SyncLock
        ' DONEINPROC with DONE_MORE and DONE_COUNT, RETURNSTATUS 0, DONEPROC.
        reply.Add(Done(&HFF, &H11, command, count))
        reply.Add(Bytes(CByte(&H79), 0))
        reply.Add(Done(&HFE, 0, 0, 0))
        Return Bytes(reply.ToArray())
    End Function

End Module
