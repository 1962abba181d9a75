' SQL Server stand-in: a small TDS listener on 127.0.0.1 that answers what Mono's SqlClient sends
' (pre-login without encryption, login, SQL batches and sp_executesql calls) by running each
' statement on the host stand-in's SQLite database and sending back its rows, or its error.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Mono.Data.Sqlite

Namespace Act.Framework

    Public Class SqlServer

        Private ReadOnly Db As SqliteConnection
        Private ReadOnly Listener As TcpListener
        Private ReadOnly Clients As New List(Of TcpClient)

        Public Sub New(ByVal Db As SqliteConnection, ByVal Port As Integer)
            Me.Db = Db
            Listener = New TcpListener(IPAddress.Loopback, Port)
            Listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            Listener.Start()
            Dim T As New Thread(AddressOf AcceptClients) With {.IsBackground = True}
            T.Start()
        End Sub

        ''' <summary>
        ''' Stops listening and closes every open connection.
        ''' </summary>
        Public Sub [Stop]()
            Listener.Stop()
            SyncLock Clients
                For Each C In Clients
                    C.Close()
                Next
            End SyncLock
        End Sub

        Private Sub AcceptClients()
            Try
                Do
                    Dim C = Listener.AcceptTcpClient()
                    SyncLock Clients
                        Clients.Add(C)
                    End SyncLock
                    Dim T As New Thread(Sub() Serve(C)) With {.IsBackground = True}
                    T.Start()
                Loop
            Catch ex As SocketException
                ' The listener was stopped.
            End Try
        End Sub

        Private Sub Serve(ByVal C As TcpClient)
            Try
                Dim S = C.GetStream()
                Do
                    Dim Type As Byte
                    Dim Message = ReadMessage(S, Type)
                    If Message Is Nothing Then Exit Do
                    ' Message types other than the five below are read and dropped with no reply,
                    ' whereas SQL Server replies to them, so a client that sends another kind,
                    ' such as a transaction manager request, gets nothing back.
                    Select Case Type
                        Case &H12 ' pre-login: version 15.0.2000, encryption not supported, no instance, no MARS
                            Send(S, {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2, 0, 0})
                        Case &H10 ' login: accepted whatever the credentials, with the collation that the client's parameters take
                            Dim W = NewTokens()
                            W.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0})
                            Dim Ack As New MemoryStream
                            Ack.Write({1, &H74, 0, 0, 4}, 0, 5)
                            Dim Name = Encoding.Unicode.GetBytes("SQL Server stand-in")
                            Ack.WriteByte(CByte(Name.Length \ 2))
                            Ack.Write(Name, 0, Name.Length)
                            Ack.Write({15, 0, 7, &HD0}, 0, 4)
                            W.Write(CByte(&HAD))
                            W.Write(CUShort(Ack.Length))
                            W.Write(Ack.ToArray)
                            WriteDone(W, 0, 0)
                            Send(S, W)
                        Case 1 ' SQL batch: the headers, then the statement
                            Dim HeaderLength = BitConverter.ToInt32(Message, 0)
                            Send(S, Execute(Encoding.Unicode.GetString(Message, HeaderLength, Message.Length - HeaderLength), New Dictionary(Of String, Object)))
                        Case 3
                            Send(S, Rpc(Message))
                        ' SQL Server cancels the running request on an attention. Here each
                        ' request is answered in full before the next message is read, so there is
                        ' nothing to cancel and only the acknowledgement goes back.
                        Case 6 ' attention
                            Dim W = NewTokens()
                            WriteDone(W, &H20, 0)
                            Send(S, W)
                    End Select
                Loop
            Catch ex As IOException
                ' The client went away or the stand-in was stopped.
            Catch ex As ObjectDisposedException
            End Try
            C.Close()
            SyncLock Clients
                Clients.Remove(C)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Reads the packets of one message. Returns Nothing once the client has closed.
        ''' </summary>
        Private Function ReadMessage(ByVal S As Stream, ByRef Type As Byte) As Byte()
            Dim Message As New MemoryStream
            Dim Header(7) As Byte
            Do
                If Not ReadFully(S, Header) Then Return Nothing
                Type = Header(0)
                Dim Body((Header(2) * 256 + Header(3)) - 9) As Byte
                If Not ReadFully(S, Body) Then Return Nothing
                Message.Write(Body, 0, Body.Length)
            Loop Until (Header(1) And 1) = 1
            Return Message.ToArray
        End Function

        Private Function ReadFully(ByVal S As Stream, ByVal Buffer() As Byte) As Boolean
            Dim Done = 0
            While Done < Buffer.Length
                Dim N = S.Read(Buffer, Done, Buffer.Length - Done)
                If N = 0 Then Return False
                Done += N
            End While
            Return True
        End Function

        ''' <summary>
        ''' Sends a reply in packets of at most 4096 bytes.
        ''' </summary>
        Private Sub Send(ByVal S As Stream, ByVal Data() As Byte)
            Dim Offset = 0
            Dim PacketID As Byte = 1
            Do
                Dim Size = Math.Min(4088, Data.Length - Offset)
                Dim Last = Offset + Size = Data.Length
                Dim Total = Size + 8
                S.Write({4, If(Last, 1, 0), CByte(Total \ 256), CByte(Total Mod 256), 0, 0, PacketID, 0}, 0, 8)
                S.Write(Data, Offset, Size)
                Offset += Size
                PacketID = CByte((PacketID + 1) Mod 256)
                If Last Then Exit Do
            Loop
            S.Flush()
        End Sub

        Private Sub Send(ByVal S As Stream, ByVal W As BinaryWriter)
            Send(S, CType(W.BaseStream, MemoryStream).ToArray)
        End Sub

        Private Function NewTokens() As BinaryWriter
            Return New BinaryWriter(New MemoryStream, Encoding.Unicode)
        End Function

        ''' <summary>
        ''' An RPC request for sp_executesql: the statement, its parameter list, then the values by
        ''' name.
        ''' </summary>
        Private Function Rpc(ByVal Message() As Byte) As Byte()
            Dim R As New BinaryReader(New MemoryStream(Message))
            R.ReadBytes(R.ReadInt32() - 4)
            Dim NameLength = R.ReadUInt16()
            Dim Proc = If(NameLength = &HFFFF, R.ReadUInt16().ToString, Encoding.Unicode.GetString(R.ReadBytes(NameLength * 2)))
            R.ReadUInt16()
            Dim Values As New List(Of KeyValuePair(Of String, Object))
            Try
                While R.BaseStream.Position < R.BaseStream.Length
                    Dim Name = Encoding.Unicode.GetString(R.ReadBytes(R.ReadByte() * 2))
                    R.ReadByte()
                    Values.Add(New KeyValuePair(Of String, Object)(Name, ReadValue(R)))
                End While
                If Proc <> "10" And Proc.ToLower <> "sp_executesql" Then Throw New NotSupportedException("Only sp_executesql is supported, not " & Proc)
            Catch ex As Exception
                Return ErrorReply(ex.Message)
            End Try
            Return Execute(Values(0).Value, Values.Skip(2).ToDictionary(Function(P) P.Key, Function(P) P.Value))
        End Function

        ''' <summary>
        ''' A parameter value of the types that the client sends: uniqueidentifier, integers and
        ''' Unicode strings, these also in the chunked form of nvarchar(max).
        ''' </summary>
        Private Function ReadValue(ByVal R As BinaryReader) As Object
            Dim Type = R.ReadByte()
            Select Case Type
                Case &H24, &H26 ' uniqueidentifier, int
                    R.ReadByte()
                    Dim Length = R.ReadByte()
                    If Length = 0 Then Return DBNull.Value
                    Dim Bytes = R.ReadBytes(Length)
                    If Type = &H24 Then Return New Guid(Bytes)
                    Array.Resize(Bytes, 8)
                    Return BitConverter.ToInt64(Bytes, 0)
                Case &HE7, &HEF ' nvarchar, nchar
                    Dim MaxLength = R.ReadUInt16()
                    R.ReadBytes(5)
                    If MaxLength <> &HFFFF Then
                        Dim Length = R.ReadUInt16()
                        If Length = &HFFFF Then Return DBNull.Value
                        Return Encoding.Unicode.GetString(R.ReadBytes(Length))
                    End If
                    If R.ReadUInt64() = UInt64.MaxValue Then Return DBNull.Value
                    Dim Text As New MemoryStream
                    Do
                        Dim Chunk = R.ReadUInt32()
                        If Chunk = 0 Then Exit Do
                        Text.Write(R.ReadBytes(Chunk), 0, Chunk)
                    Loop
                    Return Encoding.Unicode.GetString(Text.ToArray)
                Case Else
                    Throw New NotSupportedException("Parameter type " & Type & " is not supported")
            End Select
        End Function

        ''' <summary>
        ''' Runs a statement and returns its rows: uniqueidentifier columns as such, integers as
        ''' bigint, reals as float and everything else as nvarchar.
        ''' </summary>
        Private Function Execute(ByVal Sql As String, ByVal Params As Dictionary(Of String, Object)) As Byte()
            Dim W = NewTokens()
            Try
                SyncLock Db
                    ' The statement runs on SQLite, so it must be SQLite SQL. T-SQL syntax that
                    ' SQLite lacks, such as SELECT TOP, comes back as an error reply instead of
                    ' rows.
                    Using Cmd As New SqliteCommand(Sql, Db)
                        For Each P In Params
                            Cmd.Parameters.AddWithValue(P.Key, P.Value)
                        Next
                        Using R = Cmd.ExecuteReader()
                            Dim Count = 0
                            ' Only the first result set is sent, followed by a single DONE token,
                            ' whereas SQL Server sends one result set for each statement of a
                            ' batch that returns rows.
                            If R.FieldCount > 0 Then
                                Dim Types(R.FieldCount - 1) As Byte
                                W.Write(CByte(&H81))
                                W.Write(CUShort(R.FieldCount))
                                For i = 0 To R.FieldCount - 1
                                    Dim FieldType = R.GetFieldType(i)
                                    Types(i) = If(FieldType Is GetType(Guid), &H24, If(FieldType Is GetType(Long) Or FieldType Is GetType(Integer), &H26, If(FieldType Is GetType(Double), &H6D, &HE7)))
                                    W.Write(0)
                                    W.Write(CUShort(1))
                                    W.Write(Types(i))
                                    If Types(i) = &HE7 Then
                                        W.Write(CUShort(8000))
                                        W.Write(New Byte() {9, 4, &HD0, 0, &H34})
                                    Else
                                        W.Write(CByte(If(Types(i) = &H24, 16, 8)))
                                    End If
                                    WriteBVarChar(W, R.GetName(i))
                                Next
                                While R.Read()
                                    W.Write(CByte(&HD1))
                                    For i = 0 To R.FieldCount - 1
                                        WriteValue(W, Types(i), R.GetValue(i))
                                    Next
                                    Count += 1
                                End While
                            End If
                            WriteDone(W, &H10, If(R.FieldCount > 0, Count, R.RecordsAffected))
                        End Using
                    End Using
                End SyncLock
            Catch ex As Exception
                Return ErrorReply(ex.Message)
            End Try
            Return CType(W.BaseStream, MemoryStream).ToArray
        End Function

        Private Sub WriteValue(ByVal W As BinaryWriter, ByVal Type As Byte, ByVal Value As Object)
            If Value Is DBNull.Value Then
                If Type = &HE7 Then W.Write(UShort.MaxValue) Else W.Write(CByte(0))
                Return
            End If
            Select Case Type
                Case &H24
                    W.Write(CByte(16))
                    W.Write(CType(Value, Guid).ToByteArray)
                Case &H26
                    W.Write(CByte(8))
                    W.Write(Convert.ToInt64(Value))
                Case &H6D
                    W.Write(CByte(8))
                    W.Write(Convert.ToDouble(Value))
                Case Else
                    Dim Bytes = Encoding.Unicode.GetBytes(Convert.ToString(Value))
                    W.Write(CUShort(Bytes.Length))
                    W.Write(Bytes)
            End Select
        End Sub

        ''' <summary>
        ''' Every failure is sent with the same error number and SQLite's message text, whereas SQL
        ''' Server gives each kind of error its own number.
        ''' </summary>
        Private Function ErrorReply(ByVal Text As String) As Byte()
            Dim Body = NewTokens()
            Body.Write(50000)
            Body.Write(New Byte() {1, 16})
            Body.Write(CUShort(Text.Length))
            Body.Write(Encoding.Unicode.GetBytes(Text))
            WriteBVarChar(Body, "SQL Server stand-in")
            WriteBVarChar(Body, "")
            Body.Write(1)
            Dim W = NewTokens()
            W.Write(CByte(&HAA))
            W.Write(CUShort(Body.BaseStream.Length))
            W.Write(CType(Body.BaseStream, MemoryStream).ToArray)
            WriteDone(W, 2, 0)
            Return CType(W.BaseStream, MemoryStream).ToArray
        End Function

        Private Sub WriteBVarChar(ByVal W As BinaryWriter, ByVal Text As String)
            W.Write(CByte(Text.Length))
            W.Write(Encoding.Unicode.GetBytes(Text))
        End Sub

        Private Sub WriteDone(ByVal W As BinaryWriter, ByVal Status As Integer, ByVal RowCount As Long)
            W.Write(CByte(&HFD))
            W.Write(CUShort(Status))
            W.Write(CUShort(&HC1))
            W.Write(RowCount)
        End Sub

    End Class

End Namespace
