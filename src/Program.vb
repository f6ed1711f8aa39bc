''' <summary>
''' Console front end that connects an AbstractClient to the host and port given as the first two
''' arguments. It passes each line read from standard input to getAnswerC and prints every returned
''' answer until input ends. Events print server info or "Serverfehler", and a Broken state ends the
''' process at once.
''' </summary>
Module Program
    WithEvents client As AbstractClient

    Sub Main(args As String())
        client = New AbstractClient(args(0), args(1))
        If client.state = ConnectionState.Broken Then End
        Dim order As String = Console.ReadLine
        Do Until order Is Nothing
            For Each answer As ServerAnswer In client.getAnswerC(order)
                Console.WriteLine(answer)
            Next
            order = Console.ReadLine
        Loop
        End
    End Sub

    Sub client_ServerInfoRecieved(info As String) Handles client.ServerInfoRecieved
        Console.WriteLine(info)
    End Sub

    Sub client_ServerErrorOccured() Handles client.ServerErrorOccured
        Console.WriteLine("Serverfehler")
    End Sub

    Sub client_connectionStatusChanged(newState As ConnectionState) Handles client.connectionStatusChanged
        If newState = ConnectionState.Broken Then End
    End Sub
End Module
