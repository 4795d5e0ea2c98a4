' SQL Server stand-in for ProjectBRIVAVIK's Connect(): listens on localhost:1433 and answers only the TDS
' login of SqlConnection.Open (PRELOGIN, LOGIN7). Arguments: its databases, and its logins as USER=PASSWORD.
Module Program
    ReadOnly databases As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ReadOnly logins As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Sub Main(args As String())
        For Each arg In args
            Dim i = arg.IndexOf("="c)
            If i < 0 Then databases.Add(arg) Else logins(arg.Substring(0, i)) = arg.Substring(i + 1)
        Next
        ' Listens only on the loopback address, unlike SQL Server, which accepts connections on
        ' its configured network interfaces.
        Dim listener As New TcpListener(IPAddress.Loopback, 1433)
        listener.Start()
        Do
            Dim client = listener.AcceptTcpClient()
            Call New Thread(Sub() Serve(client)).Start()
        Loop
    End Sub

    Sub Serve(client As TcpClient)
        Try
            Dim stream = client.GetStream()
            ReadMessage(stream)
            ' VERSION 15.0.2000, ENCRYPTION 0x02 (not supported): LOGIN7 comes in plain.
            Send(stream, New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
            Dim login = ReadMessage(stream)
            Dim field = Function(at As Integer) login.Skip(BitConverter.ToUInt16(login, at)).Take(2 * BitConverter.ToUInt16(login, at + 2)).ToArray()
            Dim user = Encoding.Unicode.GetString(field(40)), database = Encoding.Unicode.GetString(field(68))
            ' TDS scrambles the password: nibbles swapped, then XOR 0xA5.
            Dim password = Encoding.Unicode.GetString(field(44).Select(Function(b) CByte(((b Xor &HA5) * 16 Or (b Xor &HA5) >> 4) And 255)).ToArray())
            Dim windows = BitConverter.ToUInt16(login, 80) > 0 ' cbSSPI: a Windows login
            Dim number = 0, text = ""
            ' A Windows login is accepted here without any SSPI exchange, whereas SQL Server
            ' authenticates it through SSPI before answering.
            If Not windows AndAlso Not (logins.ContainsKey(user) AndAlso logins(user) = password) Then
                number = 18456 : text = "Login failed for user '" & user & "'."
            ElseIf Not databases.Contains(database) Then
                number = 4060 : text = "Cannot open database """ & database & """ requested by the login. The login failed."
            End If
            Console.WriteLine("{0} to {1}: {2}", If(windows, "Windows login", user), database, If(number = 0, "accepted", "refused"))

            Dim reply As New IO.BinaryWriter(New IO.MemoryStream)
            If number = 0 Then ' LOGINACK: SQL, TDS 7.4, program name, version
                Dim name = Encoding.Unicode.GetBytes("SQL Server stand-in")
                reply.Write(CByte(&HAD)) : reply.Write(CUShort(10 + name.Length))
                reply.Write(New Byte() {1, &H74, 0, 0, 4, CByte(name.Length \ 2)}) : reply.Write(name)
                reply.Write(New Byte() {15, 0, 7, &HD0})
            Else ' ERROR: number, state 1, class 14, message, no server or procedure name, line 1
                reply.Write(CByte(&HAA)) : reply.Write(CUShort(14 + 2 * text.Length)) : reply.Write(number)
                ' Both errors go out with class 14, while SQL Server reports error 4060 with class
                ' 11.
                reply.Write(New Byte() {1, 14}) : reply.Write(CUShort(text.Length)) : reply.Write(Encoding.Unicode.GetBytes(text))
                reply.Write(New Byte() {0, 0}) : reply.Write(1)
            End If
            reply.Write(CByte(&HFD)) : reply.Write(CUShort(If(number = 0, 0, 2))) : reply.Write(CUShort(0)) : reply.Write(0L)
            Send(stream, CType(reply.BaseStream, IO.MemoryStream).ToArray())
            ' Whatever comes after the login (SMUX frames with MultipleActiveResultSets) is read and ignored.
            While number = 0 AndAlso stream.Read(New Byte(4095) {}, 0, 4096) > 0
            End While
        Catch ex As Exception
            Console.WriteLine("connection ended: " & ex.Message)
        End Try
        client.Close()
    End Sub

    Function ReadMessage(stream As IO.Stream) As Byte()
        Dim reader As New IO.BinaryReader(stream), message As New List(Of Byte), header As Byte()
        Do
            header = reader.ReadBytes(8)
            message.AddRange(reader.ReadBytes(header(2) * 256 + header(3) - 8))
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Sub Send(stream As IO.Stream, body As Byte())
        Dim length = body.Length + 8
        stream.Write(New Byte() {4, 1, CByte(length >> 8), CByte(length And 255), 0, 0, 1, 0}, 0, 8)
        stream.Write(body, 0, body.Length)
    End Sub
End Module
