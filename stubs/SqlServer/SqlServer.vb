' Stand-in for SQL Server, which no registry serves: a console program that speaks just enough TDS
' for System.Data.SqlClient (pre-login without encryption, login, and RPC calls of stored procedures
' with nvarchar parameters). A procedure is answered with the elements of the data file named after
' it whose attributes match its parameters (named without the @); its other attributes are the
' columns. Usage: mono SqlServer.exe DATAFILE PORT
Module SqlServer
    Sub Main(ByVal args() As String)
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, CInt(args(1)))
        listener.Start()
        Do
            Dim client = listener.AcceptTcpClient()
            Dim session As New Threading.Thread(Sub() Serve(client, args(0)))
            session.IsBackground = True
            session.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal client As Net.Sockets.TcpClient, ByVal dataFile As String)
        Dim stream = client.GetStream()
        Try
            Do
                Dim type As Byte
                Dim message = ReadMessage(stream, type)
                Select Case type
                    Case &H12 ' PRELOGIN: version 16.0, encryption not supported
                        Send(stream, New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
                    Case &H10 ' LOGIN7: ENVCHANGE of the collation (Latin1_General_CI_AS), LOGINACK for TDS 7.4, DONE
                        Dim name = Text.Encoding.Unicode.GetBytes("stand-in")
                        Dim answer As New List(Of Byte) From {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0, &HAD, CByte(10 + name.Length), 0, 1, &H74, 0, 0, 4, CByte(name.Length \ 2)}
                        answer.AddRange(name)
                        answer.AddRange({16, 0, 0, 0})
                        answer.AddRange(Done(&HFD, 0, 0))
                        Send(stream, answer.ToArray())
                    Case 3 ' RPC
                        Send(stream, RunProcedure(message, dataFile))
                    Case Else
                        Send(stream, Done(&HFD, 0, 0))
                End Select
            Loop
        Catch ex As Exception
        Finally
            client.Close()
        End Try
    End Sub

    ''' <summary>Answers one stored procedure call with its result set and DONEPROC.</summary>
    Private Function RunProcedure(ByVal message() As Byte, ByVal dataFile As String) As Byte()
        Dim reader As New IO.BinaryReader(New IO.MemoryStream(message), Text.Encoding.Unicode)
        reader.ReadBytes(reader.ReadInt32() - 4) ' ALL_HEADERS
        Dim procedure As New String(reader.ReadChars(reader.ReadUInt16()))
        reader.ReadUInt16() ' option flags
        Dim parameters As New Dictionary(Of String, String)
        While reader.BaseStream.Position < message.Length
            Dim name = New String(reader.ReadChars(reader.ReadByte())).TrimStart("@"c)
            reader.ReadBytes(9) ' status flags, NVARCHAR type, maximum length and collation
            Dim length = reader.ReadUInt16()
            parameters(name) = If(length = &HFFFF, Nothing, Text.Encoding.Unicode.GetString(reader.ReadBytes(length)))
        End While

        Dim elements = XElement.Load(dataFile).Elements(procedure).ToList()
        Dim rows = elements.Where(Function(e) parameters.All(Function(p) e.Attribute(p.Key)?.Value = p.Value)).ToList()
        Dim columns = elements.Take(1).SelectMany(Function(e) e.Attributes()).Select(Function(a) a.Name.LocalName).Except(parameters.Keys).ToList()
        Dim writer As New IO.BinaryWriter(New IO.MemoryStream(), Text.Encoding.Unicode)
        If columns.Count > 0 Then
            writer.Write(CByte(&H81)) ' COLMETADATA: nullable NVARCHAR(4000) columns
            writer.Write(CUShort(columns.Count))
            For Each column In columns
                writer.Write(0)
                writer.Write(CUShort(1))
                writer.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34, CByte(column.Length)})
                writer.Write(column.ToCharArray())
            Next
            For Each row In rows
                writer.Write(CByte(&HD1)) ' ROW
                For Each column In columns
                    Dim value = If(row.Attribute(column)?.Value, "")
                    writer.Write(CUShort(value.Length * 2))
                    writer.Write(value.ToCharArray())
                Next
            Next
        End If
        writer.Write(Done(&HFE, &H10, rows.Count))
        Return CType(writer.BaseStream, IO.MemoryStream).ToArray()
    End Function

    Private Function Done(ByVal token As Byte, ByVal status As UShort, ByVal count As Long) As Byte()
        Return New Byte() {token, CByte(status), 0, 0, 0}.Concat(BitConverter.GetBytes(count)).ToArray()
    End Function

    ''' <summary>Reads the packets of one message and returns its payload and type.</summary>
    Private Function ReadMessage(ByVal stream As IO.Stream, ByRef type As Byte) As Byte()
        Dim payload As New List(Of Byte)
        Dim header() As Byte
        Do
            header = ReadExactly(stream, 8)
            type = header(0)
            payload.AddRange(ReadExactly(stream, header(2) * 256 + header(3) - 8))
        Loop Until (header(1) And 1) = 1
        Return payload.ToArray()
    End Function

    Private Function ReadExactly(ByVal stream As IO.Stream, ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte, filled = 0
        While filled < count
            Dim read = stream.Read(buffer, filled, count - filled)
            If read = 0 Then Throw New IO.EndOfStreamException()
            filled += read
        End While
        Return buffer
    End Function

    ''' <summary>Sends a message as one tabular result packet.</summary>
    Private Sub Send(ByVal stream As IO.Stream, ByVal payload() As Byte)
        Dim length = payload.Length + 8
        stream.Write(New Byte() {4, 1, CByte(length \ 256), CByte(length Mod 256), 0, 0, 1, 0}.Concat(payload).ToArray(), 0, length)
    End Sub
End Module
