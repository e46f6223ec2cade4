' Stand-in for Active Directory: an LDAP server on 127.0.0.1 (port 389 unless a second argument names
' another) holding the accounts of a text file, one a line: DOMAIN\user userPrincipalName password.
' It takes a simple bind named DOMAIN\user or by the UPN (any case) with that account's password, refusing
' others with invalidCredentials, and answers a search whose filter is an equality on sAMAccountName or
' userPrincipalName with the matching entry and its cn. The connection lasts until the client closes it, also
' after an unbind: Mono's LDAP client closes it at once, and a close from here races its reader thread.
Module LdapServer

    Private Class Account
        Public NetBIOSName As String
        Public SAMAccountName As String
        Public UserPrincipalName As String
        Public Password As String
    End Class

    Private accounts As New List(Of Account)

    Sub Main(ByVal args As String())
        For Each line As String In File.ReadAllLines(args(0)).Where(Function(l) l.Trim <> "")
            Dim fields As String() = line.Trim.Split(New Char() {" "c}, 3)
            Dim name As String() = fields(0).Split("\"c)
            accounts.Add(New Account With {.NetBIOSName = name(0), .SAMAccountName = name(1), .UserPrincipalName = fields(1), .Password = fields(2)})
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, If(args.Length > 1, CInt(args(1)), 389))
        listener.Start()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Serve(client))
        Loop
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Try
                Do
                    ' LDAPMessage: SEQUENCE { messageID INTEGER, protocolOp [APPLICATION n] ... }
                    Dim message As Byte() = ReadElement(stream).Value
                    Dim pos As Integer = 0
                    Dim id As KeyValuePair(Of Byte, Byte()) = ReadElement(message, pos)
                    Dim op As KeyValuePair(Of Byte, Byte()) = ReadElement(message, pos)
                    Dim messageID As Byte() = Element(id.Key, id.Value)
                    Dim fields As List(Of KeyValuePair(Of Byte, Byte())) = ReadAll(op.Value)
                    Select Case op.Key
                        Case &H60 ' BindRequest: version, name, [0] simple password
                            Dim name As String = Text(fields(1).Value), password As String = Text(fields(2).Value)
                            Dim bound As Boolean = accounts.Any(Function(a) a.Password = password AndAlso
                                (String.Equals(name, a.NetBIOSName & "\" & a.SAMAccountName, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(name, a.UserPrincipalName, StringComparison.OrdinalIgnoreCase)))
                            Send(stream, messageID, Result(&H61, If(bound, 0, 49)))
                        Case &H63 ' SearchRequest: base, scope, deref, sizeLimit, timeLimit, typesOnly, filter, attributes
                            Dim filter As KeyValuePair(Of Byte, Byte()) = fields(6)
                            If filter.Key = &HA3 Then ' equalityMatch: attribute, value
                                Dim assertion As List(Of KeyValuePair(Of Byte, Byte())) = ReadAll(filter.Value)
                                Dim attribute As String = Text(assertion(0).Value), value As String = Text(assertion(1).Value)
                                For Each a As Account In accounts.Where(Function(acc) _
                                    (attribute.Equals("sAMAccountName", StringComparison.OrdinalIgnoreCase) AndAlso value.Equals(acc.SAMAccountName, StringComparison.OrdinalIgnoreCase)) OrElse
                                    (attribute.Equals("userPrincipalName", StringComparison.OrdinalIgnoreCase) AndAlso value.Equals(acc.UserPrincipalName, StringComparison.OrdinalIgnoreCase)))
                                    Send(stream, messageID, Element(&H64, OctetString("CN=" & a.SAMAccountName),
                                        Element(&H30, Element(&H30, OctetString("cn"), Element(&H31, OctetString(a.SAMAccountName))))))
                                Next
                            End If
                            Send(stream, messageID, Result(&H65, 0))
                    End Select
                Loop
            Catch ex As EndOfStreamException
            End Try
        End Using
    End Sub

    ''' <summary>Reads one BER element from the stream: its tag and its content.</summary>
    Private Function ReadElement(ByVal stream As Stream) As KeyValuePair(Of Byte, Byte())
        Dim tag As Byte = ReadByte(stream)
        Dim length As Integer = ReadByte(stream)
        If length > 127 Then
            Dim count As Integer = length - 128
            length = 0
            For i As Integer = 1 To count
                length = length * 256 + ReadByte(stream)
            Next
        End If
        Dim content(length - 1) As Byte
        Dim read As Integer = 0
        While read < length
            Dim n As Integer = stream.Read(content, read, length - read)
            If n = 0 Then Throw New EndOfStreamException
            read += n
        End While
        Return New KeyValuePair(Of Byte, Byte())(tag, content)
    End Function

    Private Function ReadByte(ByVal stream As Stream) As Byte
        Dim b As Integer = stream.ReadByte()
        If b < 0 Then Throw New EndOfStreamException
        Return CByte(b)
    End Function

    ''' <summary>Reads the BER element at pos of data, and moves pos past it.</summary>
    Private Function ReadElement(ByVal data As Byte(), ByRef pos As Integer) As KeyValuePair(Of Byte, Byte())
        Using stream As New MemoryStream(data, pos, data.Length - pos)
            Dim result As KeyValuePair(Of Byte, Byte()) = ReadElement(stream)
            pos += CInt(stream.Position)
            Return result
        End Using
    End Function

    ''' <summary>All the elements in data, in order: each one's tag and content.</summary>
    Private Function ReadAll(ByVal data As Byte()) As List(Of KeyValuePair(Of Byte, Byte()))
        Dim list As New List(Of KeyValuePair(Of Byte, Byte()))
        Dim pos As Integer = 0
        While pos < data.Length
            list.Add(ReadElement(data, pos))
        End While
        Return list
    End Function

    Private Function Element(ByVal tag As Byte, ByVal ParamArray parts As Byte()()) As Byte()
        Dim content As Byte() = parts.SelectMany(Function(p) p).ToArray()
        Dim length As Byte() = If(content.Length < 128, New Byte() {CByte(content.Length)},
            New Byte() {&H82, CByte(content.Length \ 256), CByte(content.Length Mod 256)})
        Return New Byte() {tag}.Concat(length).Concat(content).ToArray()
    End Function

    Private Function OctetString(ByVal value As String) As Byte()
        Return Element(&H4, Encoding.UTF8.GetBytes(value))
    End Function

    Private Function Text(ByVal data As Byte()) As String
        Return Encoding.UTF8.GetString(data)
    End Function

    ''' <summary>An LDAPResult: resultCode, matchedDN, diagnosticMessage.</summary>
    Private Function Result(ByVal tag As Byte, ByVal code As Byte) As Byte()
        Return Element(tag, Element(&HA, New Byte() {code}), OctetString(""), OctetString(""))
    End Function

    Private Sub Send(ByVal stream As Stream, ByVal messageID As Byte(), ByVal op As Byte())
        Dim message As Byte() = Element(&H30, messageID, op)
        stream.Write(message, 0, message.Length)
    End Sub

End Module
