' Stand-in for the SpedV server, which can't be had here: it takes the client's key exchange
' and answers every order with the order's own text as one answer line, then "/end".
Public Module SpedVServer
    Sub Main(args As String())
        Dim listener As New TcpListener(IPAddress.Loopback, args(0))
        listener.Start()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient
            Dim t As New Thread(Sub() Serve(client))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Dim stream As NetworkStream = client.GetStream
        Dim streamr As New StreamReader(stream, Encoding.Unicode)
        Dim streamw As New StreamWriter(stream, Encoding.Unicode) With {.AutoFlush = True}
        Dim random(31) As Byte
        RandomNumberGenerator.Create.GetBytes(random)
        Dim sessionKey As String = Convert.ToBase64String(random)
        Using rsa As New RSACryptoServiceProvider
            rsa.FromXmlString(streamr.ReadLine.Substring(11).Trim)
            streamw.WriteLine("~SessionKey " & Convert.ToBase64String(rsa.Encrypt(Encoding.Unicode.GetBytes(sessionKey), True)))
        End Using
        Dim order As String = streamr.ReadLine
        Do Until order Is Nothing
            Dim crypted As Boolean = order.StartsWith("~")
            If crypted Then order = AESCrypt.Decrypt(256, order.Substring(1), sessionKey)
            For Each line As String In {order, "/end"}
                streamw.WriteLine(If(crypted, "~" & AESCrypt.Encrypt(128, line, sessionKey), line))
            Next
            order = streamr.ReadLine
        Loop
        client.Close()
    End Sub
End Module
