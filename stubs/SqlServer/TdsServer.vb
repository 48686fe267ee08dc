' SQL Server stand-in (not a real SQL Server): the part of the TDS protocol that CSQLClient and the
' SqlClient under Mono use. It answers PRELOGIN without encryption, accepts any LOGIN7 (it is no
' sign-in service), runs SQL batches and sp_executesql RPC calls with NVARCHAR parameters in SQLite,
' and sends every result column as NVARCHAR. A statement that fails in SQLite comes back as a SQL
' error with SQLite's message.
Imports System.Data
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Mono.Data.Sqlite

Public NotInheritable Class TdsServer

    Private Const PACKET_SQL_BATCH As Byte = &H1
    Private Const PACKET_RPC As Byte = &H3
    Private Const PACKET_REPLY As Byte = &H4
    Private Const PACKET_LOGIN7 As Byte = &H10
    Private Const PACKET_PRELOGIN As Byte = &H12
    Private Const MAX_PACKET As Integer = 4096
    Private Shared ReadOnly COLLATION As Byte() = {9, 4, &HD0, 0, &H34}

    Private ReadOnly m_oListener As TcpListener
    Private ReadOnly m_oCatalog As Catalog

    ''' <summary>
    ''' Port 0 takes a free port; Port tells which one after Start.
    ''' </summary>
    Public Sub New(ByVal port As Integer, ByVal schemaScriptPath As String)
        m_oCatalog = New Catalog(schemaScriptPath)
        m_oListener = New TcpListener(IPAddress.Loopback, port)
    End Sub

    Public ReadOnly Property Port() As Integer
        Get
            Return CType(m_oListener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Start()
        m_oListener.Start()
        Dim acceptor As New Threading.Thread(AddressOf AcceptClients)
        acceptor.IsBackground = True
        acceptor.Start()
    End Sub

    Public Sub [Stop]()
        m_oListener.Stop()
    End Sub

    Private Sub AcceptClients()
        Try
            Do
                Dim client As TcpClient = m_oListener.AcceptTcpClient()
                Dim worker As New Threading.Thread(AddressOf Serve)
                worker.IsBackground = True
                worker.Start(client)
            Loop
        Catch ex As SocketException
            ' The listener was stopped.
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub Serve(ByVal state As Object)
        Using client As TcpClient = CType(state, TcpClient)
            Dim stream As NetworkStream = client.GetStream()
            Try
                Do
                    Dim messageType As Byte
                    Dim message As Byte() = ReadMessage(stream, messageType)
                    If message Is Nothing Then Exit Do
                    Select Case messageType
                        Case PACKET_PRELOGIN
                            Send(stream, PreLoginReply())
                        Case PACKET_LOGIN7
                            Send(stream, LoginReply())
                        Case PACKET_SQL_BATCH
                            Dim skip As Integer = BitConverter.ToInt32(message, 0)
                            Send(stream, Run(Encoding.Unicode.GetString(message, skip, message.Length - skip), New Dictionary(Of String, Object), &HFD))
                        Case PACKET_RPC
                            Dim parameters As New Dictionary(Of String, Object)
                            Dim sql As String = ReadExecuteSql(message, parameters)
                            Send(stream, Run(sql, parameters, &HFE))
                        Case Else
                            Send(stream, Done(&HFD, 0, 0, 0))
                    End Select
                Loop
            Catch ex As IOException
                ' The client went away.
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Reads packets up to the one marked end of message; Nothing when the client has closed.
    ''' </summary>
    Private Function ReadMessage(ByVal stream As Stream, ByRef messageType As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFully(stream, header, 8) Then Return Nothing
            messageType = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFully(stream, body, body.Length) Then Return Nothing
            message.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadFully(ByVal stream As Stream, ByVal buffer As Byte(), ByVal count As Integer) As Boolean
        Dim offset As Integer = 0
        While offset < count
            Dim read As Integer = stream.Read(buffer, offset, count - offset)
            If read = 0 Then Return False
            offset += read
        End While
        Return True
    End Function

    Private Sub Send(ByVal stream As Stream, ByVal payload As Byte())
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        Do
            Dim size As Integer = Math.Min(MAX_PACKET - 8, payload.Length - offset)
            Dim last As Boolean = offset + size = payload.Length
            Dim length As Integer = size + 8
            ' The SPID field of the header is always 0 here, where SQL Server puts the session's
            ' id.
            stream.Write(New Byte() {PACKET_REPLY, CByte(If(last, 1, 0)), CByte(length >> 8), CByte(length And &HFF), 0, 0, packetId, 0}, 0, 8)
            stream.Write(payload, offset, size)
            offset += size
            packetId = CByte((packetId + 1) Mod 256)
            If last Then Exit Do
        Loop
        stream.Flush()
    End Sub

    ''' <summary>
    ''' VERSION, ENCRYPTION (not supported), INSTOPT, THREADID and MARS (off).
    ''' </summary>
    Private Function PreLoginReply() As Byte()
        Dim options As Byte()() = {New Byte() {15, 0, 7, 208, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim buffer As New MemoryStream
        Dim offset As Integer = options.Length * 5 + 1
        For i As Integer = 0 To options.Length - 1
            buffer.Write(New Byte() {CByte(i), CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(options(i).Length)}, 0, 5)
            offset += options(i).Length
        Next
        buffer.WriteByte(&HFF)
        For Each data As Byte() In options
            buffer.Write(data, 0, data.Length)
        Next
        Return buffer.ToArray()
    End Function

    ''' <summary>
    ''' ENVCHANGE (database, collation), LOGINACK for TDS 7.4, DONE.
    ''' </summary>
    Private Function LoginReply() As Byte()
        Dim buffer As New MemoryStream
        Dim writer As New BinaryWriter(buffer)
        Dim database As Byte() = Encoding.Unicode.GetBytes("master")
        writer.Write(CByte(&HE3))
        writer.Write(CUShort(3 + 2 * database.Length))
        writer.Write(CByte(1))
        writer.Write(CByte(6)) : writer.Write(database)
        writer.Write(CByte(6)) : writer.Write(database)
        ' The collation that SqlClient writes with its string parameters.
        writer.Write(New Byte() {&HE3, 8, 0, 7, 5})
        writer.Write(COLLATION)
        writer.Write(CByte(0))

        Dim program As Byte() = Encoding.Unicode.GetBytes("SQL Server stand-in")
        writer.Write(CByte(&HAD))
        writer.Write(CUShort(10 + program.Length))
        writer.Write(New Byte() {1, &H74, 0, 0, 4})
        writer.Write(CByte(program.Length \ 2)) : writer.Write(program)
        writer.Write(New Byte() {15, 0, 0, 0})
        writer.Write(Done(&HFD, 0, 0, 0))
        Return buffer.ToArray()
    End Function

    Private Function Done(ByVal token As Byte, ByVal status As UShort, ByVal command As UShort, ByVal rowCount As Long) As Byte()
        Dim buffer As New MemoryStream
        Dim writer As New BinaryWriter(buffer)
        writer.Write(token)
        writer.Write(status)
        writer.Write(command)
        writer.Write(rowCount)
        Return buffer.ToArray()
    End Function

    ''' <summary>
    ''' An RPC request for sp_executesql: the statement, its declarations, then its parameters.
    ''' </summary>
    Private Function ReadExecuteSql(ByVal message As Byte(), ByVal parameters As Dictionary(Of String, Object)) As String
        Dim reader As New BinaryReader(New MemoryStream(message))
        reader.ReadBytes(reader.ReadInt32() - 4)
        ' The procedure name or id is read and dropped, so every RPC runs as if it were
        ' sp_executesql, with the statement first. SQL Server instead calls the procedure it
        ' names.
        Dim nameLength As UShort = reader.ReadUInt16()
        If nameLength = &HFFFF Then
            reader.ReadUInt16()
        Else
            reader.ReadBytes(nameLength * 2)
        End If
        reader.ReadUInt16()
        Dim values As New List(Of Object)
        While reader.BaseStream.Position < reader.BaseStream.Length
            Dim name As String = Encoding.Unicode.GetString(reader.ReadBytes(reader.ReadByte() * 2))
            reader.ReadByte()
            Dim value As Object = ReadNVarChar(reader)
            If values.Count >= 2 Then parameters(name) = value
            values.Add(value)
        End While
        Return CStr(values(0))
    End Function

    ''' <summary>
    ''' An NVARCHAR parameter: its TYPE_INFO, then its value, length-prefixed or, for
    ''' nvarchar(max), in length-prefixed chunks.
    ''' </summary>
    Private Function ReadNVarChar(ByVal reader As BinaryReader) As Object
        Dim type As Byte = reader.ReadByte()
        If type <> &HE7 Then
            Throw New NotSupportedException("Parameter type 0x" & type.ToString("X2") & " is not taken by this stand-in.")
        End If
        Dim maxLength As UShort = reader.ReadUInt16()
        reader.ReadBytes(5)
        If maxLength <> &HFFFF Then
            Dim length As UShort = reader.ReadUInt16()
            If length = &HFFFF Then Return DBNull.Value
            Return Encoding.Unicode.GetString(reader.ReadBytes(length))
        End If
        If reader.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return DBNull.Value
        Dim text As New MemoryStream
        Do
            Dim chunk As Integer = reader.ReadInt32()
            If chunk = 0 Then Exit Do
            text.Write(reader.ReadBytes(chunk), 0, chunk)
        Loop
        Return Encoding.Unicode.GetString(text.ToArray())
    End Function

    ''' <summary>
    ''' Runs the SQL in SQLite and answers with its result sets, or with a SQL error.
    ''' </summary>
    Private Function Run(ByVal sql As String, ByVal parameters As Dictionary(Of String, Object), ByVal doneToken As Byte) As Byte()
        Dim buffer As New MemoryStream
        Dim writer As New BinaryWriter(buffer)
        SyncLock m_oCatalog
            Try
                ' The statement reaches SQLite as sent, with no T-SQL translation, so syntax that
                ' only SQL Server accepts comes back as an error. All sessions share this one
                ' connection, one statement at a time.
                Using cmd As New SqliteCommand(sql, m_oCatalog.Connection)
                    For Each parameter As KeyValuePair(Of String, Object) In parameters
                        cmd.Parameters.Add(New SqliteParameter(parameter.Key, parameter.Value))
                    Next
                    Using reader As SqliteDataReader = cmd.ExecuteReader()
                        Dim rows As Long = 0
                        If reader.FieldCount > 0 Then
                            WriteColumns(writer, reader)
                            While reader.Read()
                                WriteRow(writer, reader)
                                rows += 1
                            End While
                            writer.Write(Done(doneToken, &H10, &HC1, rows))
                        Else
                            writer.Write(Done(doneToken, &H10, 0, Math.Max(reader.RecordsAffected, 0)))
                        End If
                    End Using
                End Using
            Catch ex As SqliteException
                buffer.SetLength(0)
                WriteError(writer, ex.Message)
                writer.Write(Done(doneToken, &H2, 0, 0))
            End Try
        End SyncLock
        Return buffer.ToArray()
    End Function

    Private Sub WriteColumns(ByVal writer As BinaryWriter, ByVal reader As IDataReader)
        writer.Write(CByte(&H81))
        writer.Write(CUShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            Dim name As Byte() = Encoding.Unicode.GetBytes(reader.GetName(i))
            writer.Write(0UI)
            ' Every column is flagged only as nullable, even a NOT NULL or identity column that
            ' SQL Server would flag otherwise.
            writer.Write(CUShort(1))
            writer.Write(CByte(&HE7))
            writer.Write(CUShort(8000))
            writer.Write(COLLATION)
            writer.Write(CByte(name.Length \ 2))
            writer.Write(name)
        Next
    End Sub

    Private Sub WriteRow(ByVal writer As BinaryWriter, ByVal reader As IDataReader)
        writer.Write(CByte(&HD1))
        For i As Integer = 0 To reader.FieldCount - 1
            If reader.IsDBNull(i) Then
                writer.Write(CUShort(&HFFFF))
            Else
                Dim value As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(reader.GetValue(i), Globalization.CultureInfo.InvariantCulture))
                writer.Write(CUShort(value.Length))
                writer.Write(value)
            End If
        Next
    End Sub

    Private Sub WriteError(ByVal writer As BinaryWriter, ByVal message As String)
        Dim text As Byte() = Encoding.Unicode.GetBytes(message)
        Dim server As Byte() = Encoding.Unicode.GetBytes("stand-in")
        writer.Write(CByte(&HAA))
        writer.Write(CUShort(4 + 1 + 1 + 2 + text.Length + 1 + server.Length + 1 + 4))
        ' Every failure is reported as error 50000, state 1, class 16, where SQL Server gives the
        ' specific error number.
        writer.Write(50000)
        writer.Write(CByte(1))
        writer.Write(CByte(16))
        writer.Write(CUShort(text.Length \ 2)) : writer.Write(text)
        writer.Write(CByte(server.Length \ 2)) : writer.Write(server)
        writer.Write(CByte(0))
        writer.Write(0)
    End Sub

End Class
