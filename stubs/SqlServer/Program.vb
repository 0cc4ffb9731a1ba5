' Stand-in for SQL Server, not SQL Server itself. It listens on this machine at the port of its
' setting Port, speaks the part of TDS that the program's SqlClient uses (PRELOGIN, LOGIN7, RPC)
' and hands each stored-procedure call to MariaDB through MySqlConnector, whose connection is
' the setting MariaDB. Rows and errors go back as MariaDB gave them.
Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports MySqlConnector

''' <summary>
''' Accepts TDS connections on the loopback address, one background thread per client, and answers
''' each request message with one reply: a fixed PRELOGIN answer, a LOGINACK, or the rows or error
''' of a stored procedure run on MariaDB.
''' </summary>
Module Program
    Sub Main()
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(ConfigurationManager.AppSettings("Port")))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on " & listener.LocalEndpoint.ToString())
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    ' One client: each request message gets one reply message of type 0x04.
    Private Sub Serve(client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim message As Byte() = ReadMessage(stream, type)
                    If message Is Nothing Then Exit Do
                    Send(stream, Reply(type, message))
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ' A message is one or more packets; the 8-byte header holds type, status (0x01 ends the
    ' message) and the packet's length, big-endian, header included.
    Private Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Do
            Dim header As Byte() = ReadExactly(stream, 8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim length As Integer = header(2) * 256 + header(3) - 8
            message.Write(ReadExactly(stream, length), 0, length)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadExactly(stream As Stream, count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim read As Integer = stream.Read(buffer, done, count - done)
            If read = 0 Then
                If done = 0 Then Return Nothing
                Throw New IOException("The client closed the connection within a packet.")
            End If
            done += read
        End While
        Return buffer
    End Function

    Private Sub Send(stream As Stream, data As Byte())
        Const Size As Integer = 4096 - 8
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        Do
            Dim length As Integer = Math.Min(Size, data.Length - offset)
            Dim last As Boolean = offset + length = data.Length
            Dim header As Byte() = {4, CByte(If(last, 1, 0)), CByte((length + 8) >> 8), CByte((length + 8) And &HFF), 0, 0, packetId, 0}
            stream.Write(header, 0, 8)
            stream.Write(data, offset, length)
            offset += length
            packetId = CByte((packetId + 1) And &HFF)
            If last Then Exit Do
        Loop
    End Sub

    Private Function Reply(type As Byte, message As Byte()) As Byte()
        Select Case type
            Case &H12 ' PRELOGIN: VERSION (6 bytes) and ENCRYPTION (0x02, not supported)
                Return New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 10, 0, 0, 0, 0, 0, 2}
            ' Any LOGIN7 gets a LOGINACK without its user or password being checked, unlike SQL
            ' Server, which rejects a bad login.
            Case &H10 ' LOGIN7: LOGINACK, then DONE
                Dim login As New MemoryStream()
                Dim w As New BinaryWriter(login)
                Dim program As Byte() = Encoding.Unicode.GetBytes("SqlServer stand-in")
                w.Write(CByte(&HAD))
                w.Write(CUShort(10 + 1 + program.Length))
                w.Write(New Byte() {1, &H74, 0, 0, 4, CByte(program.Length \ 2)})
                w.Write(program)
                w.Write(New Byte() {10, 0, 0, 0})
                WriteDone(w, &HFD, 0, 0)
                Return login.ToArray()
            Case 3 ' RPC
                Try
                    Return RunProcedure(message)
                Catch ex As Exception
                    Return ErrorReply(ex.Message)
                End Try
            Case Else
                ' A SQL batch or any other non-RPC message gets this error in the stub, whereas
                ' SQL Server would run it.
                Return ErrorReply("The stand-in serves stored-procedure calls only.")
        End Select
    End Function

    ' RPC: ALL_HEADERS, the procedure's name, option flags, then each parameter.
    Private Function RunProcedure(message As Byte()) As Byte()
        Dim r As New BinaryReader(New MemoryStream(message))
        r.ReadBytes(r.ReadInt32() - 4)
        Dim procedure As String = ReadText(r, r.ReadUInt16())
        r.ReadUInt16()
        Using conexao As New MySqlConnection(ConfigurationManager.ConnectionStrings("MariaDB").ConnectionString)
            Dim sp As New MySqlCommand(procedure, conexao)
            sp.CommandType = CommandType.StoredProcedure
            While r.BaseStream.Position < r.BaseStream.Length
                Dim name As String = ReadText(r, r.ReadByte())
                r.ReadByte()
                sp.Parameters.AddWithValue(name, ReadValue(r))
            End While
            conexao.Open()
            Using dtr As MySqlDataReader = sp.ExecuteReader()
                Return Rows(dtr)
            End Using
        End Using
    End Function

    Private Function ReadText(r As BinaryReader, characters As Integer) As String
        Return Encoding.Unicode.GetString(r.ReadBytes(characters * 2))
    End Function

    Private Function ReadValue(r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        ' Only INTN parameters are read here, so a string, decimal or date parameter fails in this
        ' stub, while SQL Server accepts every TDS type.
        If type <> &H26 Then Throw New NotSupportedException("TDS type 0x" & type.ToString("X2") & " is not served.")
        r.ReadByte()
        Select Case r.ReadByte()
            Case 0 : Return DBNull.Value
            Case 1 : Return r.ReadByte()
            Case 2 : Return r.ReadInt16()
            Case 4 : Return r.ReadInt32()
            Case Else : Return r.ReadInt64()
        End Select
    End Function

    ' COLMETADATA, a ROW a row, DONEPROC: integers as INTN, every other value as NVARCHAR.
    Private Function Rows(dtr As MySqlDataReader) As Byte()
        Dim result As New MemoryStream()
        Dim w As New BinaryWriter(result)
        w.Write(CByte(&H81))
        w.Write(CUShort(dtr.FieldCount))
        Dim inteiro(dtr.FieldCount - 1) As Boolean
        For i As Integer = 0 To dtr.FieldCount - 1
            w.Write(0)
            w.Write(CUShort(1))
            inteiro(i) = dtr.GetFieldType(i) Is GetType(Integer)
            If inteiro(i) Then
                w.Write(New Byte() {&H26, 4})
            Else
                ' Every column that is not Integer, decimals and dates among them, goes out as
                ' NVARCHAR text, whereas SQL Server sends each column in its own type.
                w.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
            End If
            Dim name As Byte() = Encoding.Unicode.GetBytes(dtr.GetName(i))
            w.Write(CByte(name.Length \ 2))
            w.Write(name)
        Next
        Dim count As Long = 0
        While dtr.Read()
            w.Write(CByte(&HD1))
            For i As Integer = 0 To dtr.FieldCount - 1
                If dtr.IsDBNull(i) Then
                    If inteiro(i) Then w.Write(CByte(0)) Else w.Write(&HFFFFUS)
                ElseIf inteiro(i) Then
                    w.Write(CByte(4))
                    w.Write(dtr.GetInt32(i))
                Else
                    Dim text As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(dtr.GetValue(i), CultureInfo.InvariantCulture))
                    w.Write(CUShort(text.Length))
                    w.Write(text)
                End If
            Next
            count += 1
        End While
        WriteDone(w, &HFE, &H10, count)
        Return result.ToArray()
    End Function

    ' ERROR (class 16, so that SqlClient raises a SqlException), then DONEPROC with the error bit.
    Private Function ErrorReply(text As String) As Byte()
        Dim result As New MemoryStream()
        Dim w As New BinaryWriter(result)
        Dim message As Byte() = Encoding.Unicode.GetBytes(text)
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + message.Length + 1 + 1 + 4))
        w.Write(50000)
        w.Write(New Byte() {1, 16})
        w.Write(CUShort(message.Length \ 2))
        w.Write(message)
        w.Write(New Byte() {0, 0})
        w.Write(0)
        WriteDone(w, &HFE, 2, 0)
        Return result.ToArray()
    End Function

    Private Sub WriteDone(w As BinaryWriter, token As Byte, status As UShort, count As Long)
        w.Write(token)
        w.Write(status)
        w.Write(CUShort(0))
        w.Write(count)
    End Sub
End Module
