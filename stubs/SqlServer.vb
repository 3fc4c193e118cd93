Imports System.IO
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Stand-in for the SQL Server database behind decisionLibraryConnString: enough TDS 7.4 for
''' System.Data.SqlClient to log in and call GTKT_SP_GetFailureMessage (@nvLocale), answered from the
''' failureMessage rows of data.xml (one row for a known locale, none for another).
''' </summary>
Module SqlServer
    Private ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly Columns As String() = {"ActionToTake", "SummaryInfo", "DetailedInfo"}

    Public Sub Start(ByVal port As Integer)
        ListenTcp(port, AddressOf Serve)
    End Sub

    ''' <summary>
    ''' One connection: each request message (its packets joined) gets one reply message.
    ''' </summary>
    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Try
                While True
                    Dim type As Byte
                    Dim message As Byte() = ReadMessage(stream, type)
                    Select Case type
                        ' The client's prelogin options are ignored, so every client gets this
                        ' same answer, whereas SQL Server also sends its version and negotiates
                        ' encryption.
                        Case &H12 ' PRELOGIN: encryption not supported
                            Send(stream, {&H1, &H0, &H6, &H0, &H1, &HFF, &H2})
                        ' Any login is accepted without the message being read, whereas SQL Server
                        ' checks the credentials and answers a failed login with an error token.
                        Case &H10 ' LOGIN7
                            Dim reply As New MemoryStream()
                            Dim ack As Byte() = {&H1, &H74, &H0, &H0, &H4, &H0, &H0, &H0, &H0, &H0}
                            reply.WriteByte(&HAD) : WriteShort(reply, ack.Length) : reply.Write(ack, 0, ack.Length)
                            reply.WriteByte(&HE3) : WriteShort(reply, 8) : reply.WriteByte(&H7)
                            reply.WriteByte(5) : reply.Write(Collation, 0, 5) : reply.WriteByte(0)
                            WriteDone(reply, &HFD)
                            Send(stream, reply.ToArray())
                        Case &H3 ' RPC
                            Send(stream, ProcedureReply(message))
                        ' Other messages, such as a SQL batch, are not run and get only an empty
                        ' DONE, whereas SQL Server executes them.
                        Case Else
                            Dim reply As New MemoryStream()
                            WriteDone(reply, &HFD)
                            Send(stream, reply.ToArray())
                    End Select
                End While
            Catch ex As EndOfStreamException
            Catch ex As IOException
            End Try
        End Using
    End Sub

    Private Function ReadMessage(ByVal stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Dim status As Byte = 0
        While (status And 1) = 0
            Dim header As Byte() = ReadExactly(stream, 8)
            type = header(0)
            status = header(1)
            Dim length As Integer = header(2) * 256 + header(3)
            Dim data As Byte() = ReadExactly(stream, length - 8)
            message.Write(data, 0, data.Length)
        End While
        Return message.ToArray()
    End Function

    Public Function ReadExactly(ByVal stream As Stream, ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim n As Integer = stream.Read(buffer, done, count - done)
            If n = 0 Then Throw New EndOfStreamException()
            done += n
        End While
        Return buffer
    End Function

    ''' <summary>
    ''' Reads the procedure name and its @nvLocale NVARCHAR parameter, and answers the three
    ''' columns with one row when data.xml has a failureMessage for the locale.
    ''' </summary>
    Private Function ProcedureReply(ByVal message As Byte()) As Byte()
        Dim reader As New BinaryReader(New MemoryStream(message), Encoding.Unicode)
        reader.BaseStream.Position = reader.ReadInt32() ' ALL_HEADERS
        Dim procedure As String = New String(reader.ReadChars(reader.ReadUInt16()))
        reader.ReadUInt16() ' option flags
        Dim locale As String = Nothing
        While reader.BaseStream.Position < message.Length
            Dim name As String = New String(reader.ReadChars(reader.ReadByte()))
            reader.ReadByte() ' status
            ' Reading stops at the first parameter of a type that ReadNVarChar does not handle,
            ' whereas SQL Server accepts every parameter type.
            If reader.ReadByte() <> &HE7 Then Exit While
            Dim maxLength As Integer = reader.ReadUInt16()
            reader.ReadBytes(5)
            Dim value As String = ReadNVarChar(reader, maxLength)
            If name = "@nvLocale" Then locale = value
        End While

        Dim row As XElement = Nothing
        ' Any other procedure gets the three column headers and no row, whereas SQL Server runs it
        ' or reports it unknown.
        If procedure = "GTKT_SP_GetFailureMessage" Then
            row = Program.Data.Elements("failureMessage").FirstOrDefault(Function(m) m.@locale = locale)
        End If

        Dim reply As New MemoryStream()
        reply.WriteByte(&H81) : WriteShort(reply, Columns.Length)
        For Each column As String In Columns
            reply.Write(New Byte() {0, 0, 0, 0, 1, 0, &HE7, &H40, &H1F}, 0, 9)
            reply.Write(Collation, 0, 5)
            reply.WriteByte(CByte(column.Length)) : WriteText(reply, column)
        Next
        If row IsNot Nothing Then
            reply.WriteByte(&HD1)
            For Each column As String In Columns
                Dim text As String = row.Attribute(column).Value
                WriteShort(reply, text.Length * 2) : WriteText(reply, text)
            Next
        End If
        WriteDone(reply, &HFE)
        Return reply.ToArray()
    End Function

    Private Function ReadNVarChar(ByVal reader As BinaryReader, ByVal maxLength As Integer) As String
        If maxLength <> &HFFFF Then
            Dim length As Integer = reader.ReadUInt16()
            Return If(length = &HFFFF, Nothing, Encoding.Unicode.GetString(reader.ReadBytes(length)))
        End If
        If reader.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim value As New MemoryStream()
        Dim chunk As Integer = reader.ReadInt32()
        While chunk > 0
            value.Write(reader.ReadBytes(chunk), 0, chunk)
            chunk = reader.ReadInt32()
        End While
        Return Encoding.Unicode.GetString(value.ToArray())
    End Function

    Private Sub WriteShort(ByVal stream As Stream, ByVal value As Integer)
        stream.WriteByte(CByte(value And &HFF)) : stream.WriteByte(CByte(value >> 8))
    End Sub

    Private Sub WriteText(ByVal stream As Stream, ByVal text As String)
        Dim bytes As Byte() = Encoding.Unicode.GetBytes(text)
        stream.Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>
    ''' A DONE-type token: token, status, command, row count (13 bytes, all zero but the token).
    ''' </summary>
    Private Sub WriteDone(ByVal stream As Stream, ByVal token As Byte)
        stream.WriteByte(token)
        stream.Write(New Byte(11) {}, 0, 12)
    End Sub

    ''' <summary>
    ''' One reply packet (type 4, end of message); the replies here stay under the packet size.
    ''' </summary>
    Private Sub Send(ByVal stream As Stream, ByVal data As Byte())
        Dim length As Integer = data.Length + 8
        Dim header As Byte() = {&H4, &H1, CByte(length >> 8), CByte(length And &HFF), 0, 0, 1, 0}
        stream.Write(header, 0, 8)
        stream.Write(data, 0, data.Length)
    End Sub
End Module
