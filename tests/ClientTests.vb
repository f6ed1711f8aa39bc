''' <summary>
''' xUnit tests that drive AbstractClient against SpedVServer, which the shared port field starts
''' once for the whole class. That server answers the key exchange and echoes each order as one line
''' followed by "/end", so each test can predict its answers from what it sends. One test runs its
''' own listener, which reads a single order and then closes.
''' </summary>
Public Class ClientTests
    Private Shared ReadOnly port As Integer = StartServer()

    Private Shared Function StartServer() As Integer
        ' Binding port 0 lets the system pick a free port, and stopping the listener frees that
        ' number for SpedVServer.Main to bind.
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim p As Integer = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        Dim t As New Thread(Sub() SpedVServer.Main({p.ToString}))
        t.IsBackground = True
        t.Start()
        Thread.Sleep(500)
        Return p
    End Function

    <Fact>
    Public Sub StartAnswersTypedOrders()
        ' Runs the assembly that holds AbstractClient under mono, with host and port as the two
        ' arguments Program.Main reads.
        Dim info As New ProcessStartInfo("mono", GetType(AbstractClient).Assembly.Location & " 127.0.0.1 " & port) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using program As Process = Process.Start(info)
            program.StandardInput.WriteLine("erster auftrag")
            program.StandardInput.WriteLine("zweiter auftrag")
            ' Closing input makes Console.ReadLine return Nothing, so the program's loop ends, the
            ' process exits and ReadToEnd returns.
            program.StandardInput.Close()
            Dim output As String = program.StandardOutput.ReadToEnd
            Assert.Contains("erster auftrag", output)
            Assert.Contains("zweiter auftrag", output)
        End Using
    End Sub

    <Fact>
    Public Sub GetAnswerCParsesTheAnswer()
        ' The order comes back as an echo, so the answer should split at the first space into text
        ' and at each semicolon into trimmed items.
        Dim answer As ServerAnswer = New AbstractClient("127.0.0.1", port).getAnswerC("auftrag a; b ;c")(0)
        Assert.Equal("auftrag", answer.text)
        Assert.Equal({"a", "b", "c"}, answer.data)
        Assert.Equal("a; b ;c", answer.dataString)
    End Sub

    <Fact>
    Public Sub GetAnswerAfterSendDataGetsItsOwnAnswer()
        Dim client As New AbstractClient("127.0.0.1", port)
        client.sendData("erster")
        client.sendDataC("zweiter")
        ' The two earlier orders are sent without reading their answers, yet getAnswer must return
        ' the echo of "dritter".
        Assert.Equal("dritter", client.getAnswer("dritter")(0).ToString)
    End Sub

    <Fact>
    Public Sub ServerLinesRaiseEvents()
        Dim client As New AbstractClient("127.0.0.1", port)
        Dim info As String = Nothing
        Dim errors As Integer = 0
        AddHandler client.ServerInfoRecieved, Sub(text) info = text
        AddHandler client.ServerErrorOccured, Sub() errors += 1
        ' An echoed line starting with a backslash should raise the info event, and "/svrerr" one
        ' error event.
        client.getAnswerC("\hallo")
        client.getAnswer("/svrerr")
        Assert.Equal("\hallo", info)
        Assert.Equal(1, errors)
    End Sub

    <Fact>
    Public Sub IdsStartAgainAfterTheyRunOut()
        Dim client As New AbstractClient("127.0.0.1", port)
        Dim sent As Integer = 0
        AddHandler client.connectionStatusChanged, Sub(state) If state = ConnectionState.Executing Then sent += 1
        For i As Integer = 0 To 2034
            Assert.Equal(i.ToString, client.getAnswer(i.ToString)(0).ToString)
        Next
        For i As Integer = 2035 To 2044
            client.sendData(i.ToString)
        Next
        Assert.Equal("letzter", client.getAnswer("letzter")(0).ToString)
        ' 2035 getAnswer calls, 10 sendData calls and the last getAnswer make 2035 + 10 + 1 = 2046
        ' orders.
        Assert.Equal(2046, sent)
    End Sub

    <Fact>
    Public Sub GetAnswerEndsWhenTheServerCloses()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim server As New Thread(
            Sub()
                Using peer As TcpClient = listener.AcceptTcpClient
                    Dim streamr As New StreamReader(peer.GetStream, Encoding.Unicode)
                    Dim streamw As New StreamWriter(peer.GetStream, Encoding.Unicode) With {.AutoFlush = True}
                    Using rsa As New RSACryptoServiceProvider
                        rsa.FromXmlString(streamr.ReadLine.Substring(11))
                        streamw.WriteLine("~SessionKey " & Convert.ToBase64String(rsa.Encrypt(Encoding.Unicode.GetBytes("k"), True)))
                    End Using
                    ' Reads one order and then closes the connection without answering.
                    streamr.ReadLine()
                End Using
            End Sub)
        server.Start()
        Dim client As New AbstractClient("127.0.0.1", CType(listener.LocalEndpoint, IPEndPoint).Port)
        ' With no answer before the close, getAnswer should return Nothing and leave the state
        ' Broken.
        Assert.Null(client.getAnswer("auftrag"))
        Assert.Equal(ConnectionState.Broken, client.state)
    End Sub

    <Fact>
    Public Sub ChangeStateSetsTheState()
        Dim client As New AbstractClient("127.0.0.1", port)
        Dim raised As ConnectionState = ConnectionState.Open
        AddHandler client.connectionStatusChanged, Sub(state) raised = state
        client.changeState(ConnectionState.Closed)
        Assert.Equal(ConnectionState.Closed, raised)
        Assert.Equal(ConnectionState.Closed, client.state)
    End Sub
End Class
