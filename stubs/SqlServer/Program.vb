' Stands in for Microsoft SQL Server: a TDS listener on 127.0.0.1 that answers PRELOGIN (encryption not
' supported) and LOGIN7 (ENVCHANGE database + LOGINACK + DONE), then answers every further request with an
' empty DONE. It holds no data. Usage: SqlServer.exe [port]   (default 14330)
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Program

    ' TDS packet types (MS-TDS 2.2.3.1.1)
    Private Const PacketReply As Byte = &H4
    Private Const PacketAttention As Byte = &H6
    Private Const PacketLogin7 As Byte = &H10
    Private Const PacketPrelogin As Byte = &H12

    ' Token types (MS-TDS 2.2.7)
    Private Const TokenEnvChange As Byte = &HE3
    Private Const TokenLoginAck As Byte = &HAD
    Private Const TokenDone As Byte = &HFD

    Private Const DoneAttention As UShort = &H20

    Function Main(args As String()) As Integer
        Dim port = 14330
        If args.Length > 0 Then port = Integer.Parse(args(0))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SqlServer stand-in listening on 127.0.0.1:" & port)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Function

    Private Sub Serve(client As TcpClient)
        ' The LOGINACK carries the TDS version the client asked for; until then assume 7.4.
        Dim tdsVersion As UInteger = &H74000004UI
        Try
            Using client
                client.NoDelay = True
                Dim stream = client.GetStream()
                Do
                    Dim type As Byte
                    Dim message = ReadMessage(stream, type)
                    If message Is Nothing Then Exit Do
                    Select Case type
                        Case PacketPrelogin
                            WriteMessage(stream, PreloginReply())
                        Case PacketLogin7
                            tdsVersion = BitConverter.ToUInt32(message, 4)
                            WriteMessage(stream, LoginReply(message, tdsVersion))
                        Case PacketAttention
                            WriteMessage(stream, Done(DoneAttention, tdsVersion))
                        Case Else
                            WriteMessage(stream, Done(0, tdsVersion))
                    End Select
                Loop
            End Using
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    ' Reads packets up to the one marked end-of-message; returns their payloads joined, or Nothing once the
    ' client has closed the connection.
    Private Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim payload As New MemoryStream()
        Do
            Dim header = ReadExactly(stream, 8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim length = (CInt(header(2)) << 8) Or header(3)
            Dim body = ReadExactly(stream, length - 8)
            If body Is Nothing Then Return Nothing
            payload.Write(body, 0, body.Length)
            If (header(1) And &H1) <> 0 Then Return payload.ToArray()
        Loop
    End Function

    Private Function ReadExactly(stream As Stream, count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim offset = 0
        While offset < count
            Dim n = stream.Read(buffer, offset, count - offset)
            If n <= 0 Then Return Nothing
            offset += n
        End While
        Return buffer
    End Function

    ' Sends one tabular-result packet (the replies here are far smaller than any packet size).
    Private Sub WriteMessage(stream As Stream, payload As Byte())
        Dim length = payload.Length + 8
        Dim packet(length - 1) As Byte
        packet(0) = PacketReply
        packet(1) = &H1 ' end of message
        packet(2) = CByte(length >> 8)
        packet(3) = CByte(length And &HFF)
        packet(6) = 1   ' packet id
        Buffer.BlockCopy(payload, 0, packet, 8, payload.Length)
        stream.Write(packet, 0, packet.Length)
        stream.Flush()
    End Sub

    ' PRELOGIN reply (MS-TDS 2.2.6.5): VERSION, ENCRYPTION = ENCRYPT_NOT_SUP, INSTOPT, THREADID, MARS off.
    Private Function PreloginReply() As Byte()
        Dim data As New List(Of Byte())
        data.Add(New Byte() {15, 0, 7, &HD0, 0, 0}) ' VERSION: 15.0.2000, sub-build 0
        data.Add(New Byte() {2})                    ' ENCRYPTION: ENCRYPT_NOT_SUP
        data.Add(New Byte() {0})                    ' INSTOPT: instance name matched
        data.Add(New Byte() {0, 0, 0, 0})           ' THREADID
        data.Add(New Byte() {0})                    ' MARS: off
        Dim result As New List(Of Byte)
        Dim offset = data.Count * 5 + 1
        For index = 0 To data.Count - 1
            result.Add(CByte(index))
            result.Add(CByte(offset >> 8)) : result.Add(CByte(offset And &HFF))
            result.Add(CByte(data(index).Length >> 8)) : result.Add(CByte(data(index).Length And &HFF))
            offset += data(index).Length
        Next
        result.Add(&HFF)
        For Each part In data
            result.AddRange(part)
        Next
        Return result.ToArray()
    End Function

    ' LOGIN7 reply: ENVCHANGE (database) + LOGINACK + DONE.
    Private Function LoginReply(login As Byte(), tdsVersion As UInteger) As Byte()
        ' LOGIN7 (MS-TDS 2.2.6.4): ibDatabase/cchDatabase at offset 68, in UCS-2 characters.
        Dim databaseOffset = BitConverter.ToUInt16(login, 68)
        Dim databaseLength = BitConverter.ToUInt16(login, 70)
        Dim database = Encoding.Unicode.GetString(login, databaseOffset, databaseLength * 2)
        If database.Length = 0 Then database = "master"

        Dim result As New List(Of Byte)

        Dim env As New List(Of Byte)
        env.Add(1) ' database
        AddBVarChar(env, database)
        AddBVarChar(env, "master")
        result.Add(TokenEnvChange)
        AddUShort(result, env.Count)
        result.AddRange(env)

        Dim ack As New List(Of Byte)
        ack.Add(1) ' interface: SQL_TSQL
        ack.Add(CByte(tdsVersion >> 24)) : ack.Add(CByte((tdsVersion >> 16) And &HFF))
        ack.Add(CByte((tdsVersion >> 8) And &HFF)) : ack.Add(CByte(tdsVersion And &HFF))
        AddBVarChar(ack, "Microsoft SQL Server")
        ack.AddRange(New Byte() {15, 0, 7, &HD0}) ' server version 15.0.2000
        result.Add(TokenLoginAck)
        AddUShort(result, ack.Count)
        result.AddRange(ack)

        result.AddRange(Done(0, tdsVersion))
        Return result.ToArray()
    End Function

    ' DONE token (MS-TDS 2.2.7.6): status, current command, row count (8 bytes from TDS 7.2 on, else 4).
    Private Function Done(status As UShort, tdsVersion As UInteger) As Byte()
        Dim result As New List(Of Byte)
        result.Add(TokenDone)
        AddUShort(result, status)
        AddUShort(result, 0)
        Dim rowCountSize = If(tdsVersion >= &H72000000UI, 8, 4)
        For i = 1 To rowCountSize
            result.Add(0)
        Next
        Return result.ToArray()
    End Function

    Private Sub AddUShort(target As List(Of Byte), value As Integer)
        target.Add(CByte(value And &HFF))
        target.Add(CByte((value >> 8) And &HFF))
    End Sub

    Private Sub AddBVarChar(target As List(Of Byte), text As String)
        target.Add(CByte(text.Length))
        target.AddRange(Encoding.Unicode.GetBytes(text))
    End Sub

End Module
