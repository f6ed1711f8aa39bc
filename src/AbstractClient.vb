Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
''' <summary>
''' Orders are queued in numbered slots handed out by getID. SendOrders transmits them in slot
''' order, one at a time, and waits until Listen has gathered that order's answer lines up to
''' "/end". It then stores the gathered list in the same slot, where getAnswer picks it up.
''' </summary>
Public Class AbstractClient
    Private stream As NetworkStream
    Private streamw As StreamWriter
    Private streamr As StreamReader
    Private client As New TcpClient
    Private RSAKey As RSACrypt.Key
    Private sendThread As New Thread(AddressOf SendOrders) With {.IsBackground = True}
    Private listenThread As New Thread(AddressOf Listen) With {.IsBackground = True}

    ''' <summary>
    ''' orderlist, resultlist and done are parallel arrays of 2049 slots indexed by order ID.
    ''' SendOrders waits for the orderlist entry at actID to become non-empty before sending it.
    ''' </summary>
    Private orderlist(2048) As String
    Private resultlist(2048) As List(Of ServerAnswer)
    ''' <summary>
    ''' actID is the next slot SendOrders will transmit, and nextID is the next slot getID will hand
    ''' out.
    ''' </summary>
    Private actID As Integer = 0
    Private nextID As Integer = 0
    ''' <summary>
    ''' A done flag marks a slot whose caller no longer needs its result. sendData sets it at once,
    ''' while getAnswer sets it only after reading the result.
    ''' </summary>
    Private done(2048) As Boolean
    ''' <summary>
    ''' While this is set, getID blocks so that no new ID is issued during doGarbage's reset of the
    ''' slot arrays.
    ''' </summary>
    Private garbageColl As Boolean = False

    Public Event connectionStatusChanged(newState As ConnectionState)
    Public Event ServerErrorOccured()
    Public Event ServerInfoRecieved(info As String)

    Private v_state As ConnectionState = ConnectionState.Closed
    Private sessionKey As String


    Public ReadOnly Property state As ConnectionState
        Get
            Return v_state
        End Get
    End Property


    ''' <summary>
    ''' Every assignment raises connectionStatusChanged, even when the value is unchanged.
    ''' </summary>
    Private Property cstate As ConnectionState
        Get
            Return v_state
        End Get
        Set(value As ConnectionState)
            v_state = value
            RaiseEvent connectionStatusChanged(value)
        End Set
    End Property
    Public Sub changeState(newState)
        cstate = newState
    End Sub

    ''' <summary>
    ''' The handshake sends the public RSA key and expects one reply line starting with
    ''' "~SessionKey". The send and listen threads start only after sessionKey is set, because the
    ''' encrypted send methods and Listen depend on it.
    ''' </summary>
    Public Sub New(serverip As String, serverport As Integer)
        Try
            client.Connect(serverip, serverport)
            If client.Connected Then
                cstate = ConnectionState.Open
                stream = client.GetStream()
                streamw = New StreamWriter(stream, System.Text.Encoding.Unicode)
                streamr = New StreamReader(stream, System.Text.Encoding.Unicode)
                RSAKey = RSACrypt.Create_RSA_Key(2048)
                streamw.WriteLine("~ClientKey " & RSAKey.public_key)
                streamw.Flush()

                Dim reply As String = streamr.ReadLine

                If Not reply.StartsWith("~SessionKey") Then
                    RaiseEvent ServerInfoRecieved("\msgbox Server verweigert Schlüsselaustausch. Verbindung wird geschlossen.")
                    streamw.Close()
                    streamr.Close()
                    stream.Close()
                    End
                Else
                    ' Substring(11) drops the 11-character "~SessionKey" prefix, and Trim removes
                    ' the separating space.
                    sessionKey = RSACrypt.RSA_ent(reply.Substring(11).Trim, RSAKey.privat_key, 2048)
                    sendThread.Start()
                    listenThread.Start()
                End If
            Else
                cstate = ConnectionState.Broken
                MessageBox.Show("Verbindung zum Server nicht möglich!")
                Application.Exit()
            End If
        Catch ex As Exception
            cstate = ConnectionState.Broken
            MessageBox.Show("Verbindung zum Server nicht möglich! " & ex.Message & vbCrLf & vbCrLf & ex.StackTrace)
            Application.Exit()
        End Try

    End Sub
    ''' <summary>
    ''' Waits until the last issued slot is marked done and the sender has caught up. For example,
    ''' after ID 2041 is issued, nextID is 2042, so it waits for done(2041) and actID = 2042. It
    ''' then replaces all three arrays and restarts both counters at 0.
    ''' </summary>
    Private Sub doGarbage()
        garbageColl = True
        Do
            Application.DoEvents()
        Loop Until done(nextID - 1) = True And actID = nextID
        cstate = ConnectionState.Connecting
        actID = 0
        nextID = 0
        orderlist = New String(2048) {}
        resultlist = New List(Of ServerAnswer)(2048) {}
        done = New Boolean(2048) {}
        cstate = ConnectionState.Open
        garbageColl = False
    End Sub
    ''' <summary>
    ''' Returns sequential IDs. Once an ID above 2040 is issued, a reset starts on another thread.
    ''' That ID is still usable because the arrays hold slots up to 2048.
    ''' </summary>
    Public Function getID() As Integer
        While garbageColl
            Application.DoEvents()

        End While
        Dim rtn As Integer
        rtn = nextID
        nextID += 1
        If rtn > 2040 Then
            garbageColl = True
            Dim threadgc As New Thread(AddressOf doGarbage)
            threadgc.Start()
        End If
        Return rtn
    End Function
    ''' <summary>
    ''' Only queues the order: done is set immediately because no caller will read its result.
    ''' </summary>
    Public Sub sendData(order As String)
        Dim id As Integer = getID()
        orderlist(id) = order
        done(id) = True
    End Sub
    Public Sub sendDataC(order As String)
        sendData("~" + AESCrypt.Encrypt(256, order, sessionKey))
    End Sub
    Public Function getAnswerC(order As String) As List(Of ServerAnswer)
        Return getAnswer("~" + AESCrypt.Encrypt(256, order, sessionKey))
    End Function
    ''' <summary>
    ''' Pumps UI messages until SendOrders stores this slot's result or the client disconnects. In
    ''' the disconnect case the slot is still Nothing and that is what is returned.
    ''' </summary>
    Public Function getAnswer(order As String) As List(Of ServerAnswer)
        Dim id As Integer = getID()
        done(id) = False
        orderlist(id) = order
        Do
            Application.DoEvents()
        Loop Until Not resultlist(id) Is Nothing Or Not client.Connected
        Dim rtn As List(Of ServerAnswer)
        rtn = resultlist(id)
        done(id) = True
        Return rtn
    End Function

    ''' <summary>
    ''' A leading "~" marks a payload that is decrypted first. Lines starting with "\" go to
    ''' ServerInfoRecieved, "/end" closes the current order's answer and "/svrerr" raises
    ''' ServerErrorOccured. Every other line is appended to collResults. Any exception marks the
    ''' connection Broken.
    ''' </summary>
    Private Sub Listen()
        Do Until client.Connected = False
            Try
                Dim line As String = streamr.ReadLine

                If line.StartsWith("~") Then
                    line = AESCrypt.Decrypt(128, line.Substring(1), sessionKey)
                End If

                If line.StartsWith("\") Then
                    RaiseEvent ServerInfoRecieved(line)
                Else
                    If line.Trim = "/end" Then
                        resultsDone = True
                    ElseIf line.Trim = "/svrerr" Then
                        RaiseEvent ServerErrorOccured()
                    Else
                        collResults.Add(New ServerAnswer(line))
                    End If
                End If
            Catch ex As Exception
                cstate = ConnectionState.Broken
                stream.Close()
            End Try
        Loop
    End Sub
    ''' <summary>
    ''' Listen fills collResults and sets resultsDone, and SendOrders hands the list off and resets
    ''' both. This shared state is why only one order may be in flight.
    ''' </summary>
    Dim collResults As New List(Of ServerAnswer)
    Dim resultsDone As Boolean = False
    ''' <summary>
    ''' Polls every 30 ms, first for a queued order and then for its "/end".
    ''' </summary>
    Private Sub SendOrders()
        Do Until client.Connected = False
            Try
                Do
                    Thread.Sleep(30)
                Loop Until orderlist(actID) <> ""

                cstate = ConnectionState.Executing
                streamw.WriteLine(orderlist(actID))

                streamw.Flush()
                Do
                    Thread.Sleep(30)
                Loop Until resultsDone
                cstate = ConnectionState.Fetching
                ' The finished list goes to the caller's slot before a fresh one is created, so
                ' Listen never appends to a list that has already been handed out.
                resultlist(actID) = collResults
                collResults = New List(Of ServerAnswer)
                resultsDone = False
                actID += 1
                cstate = ConnectionState.Open
            Catch ex As Exception
                cstate = ConnectionState.Broken

            End Try
        Loop


    End Sub
End Class

''' <summary>
''' Parses a line into its first space-separated token (text) and the rest split on ";" (data). For
''' example, "USER a; b" gives text "USER", data {"a", "b"} and dataString "a; b".
''' </summary>
Public Class ServerAnswer
    Private v_text As String
    Private v_data As List(Of String)

    Public ReadOnly Property text As String
        Get
            Return v_text
        End Get
    End Property
    Public ReadOnly Property data As List(Of String)
        Get
            Return v_data
        End Get
    End Property

    Private v_line As String
    Public ReadOnly Property dataString As String
        Get
            Return v_line.Substring(v_text.Length).Trim
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return v_line
    End Function
    Public Sub New(line As String)
        v_line = line
        v_text = line.Split(" ")(0).Trim

        v_data = New List(Of String)
        ' A line without a remainder still yields one data entry, the empty string, because
        ' splitting an empty string returns one element.
        For Each d As String In line.Substring(v_text.Length).Trim.Split(";")
            v_data.Add(d.Trim)
        Next
    End Sub
End Class
