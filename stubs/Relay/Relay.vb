' Stand-in for the internet relay that the game server reaches on port 17858 (mediator=HOST), which
' can't be had here. It serves one session: the game server connects on 17858 and is sent
' <connected>ID</connected>; players connect on the player port (the first argument, 17859 when none
' is given) and each gets an ID above 100000. A player's data goes to the game server as
' <packet><from>ID</from><payload>...</payload></packet>, a player leaving as
' <disconnected><from>ID</from></disconnected>, and each <packet><to>all or ID</to><payload>...
' </payload></packet> from the game server goes to its players.
Module Relay
    Const SERVERPORT As Integer = 17858
    Private GameServer As Socket
    Private ReadOnly Players As New Dictionary(Of Integer, Socket)
    Private NextPlayerID As Integer = 100001

    Sub Main(ByVal Args() As String)
        Dim PlayerPort As Integer = If(Args.Length > 0, CInt(Args(0)), 17859)
        Dim ServerListener As New TcpListener(IPAddress.Any, SERVERPORT)
        Dim PlayerListener As New TcpListener(IPAddress.Any, PlayerPort)
        ServerListener.Start()
        PlayerListener.Start()
        Console.WriteLine("Relay stand-in: game server on port " & SERVERPORT & ", players on port " & PlayerPort)
        StartThread(Sub() AcceptPlayers(PlayerListener))
        Do
            Dim Server As Socket = ServerListener.AcceptSocket()
            Dim SessionID As Integer = New Random().Next(1000, 100000)
            GameServer = Server
            SendText(Server, "<connected>" & SessionID & "</connected>")
            Console.WriteLine("Game server connected: session ID " & SessionID)
            StartThread(Sub() ServeGameServer(Server))
        Loop
    End Sub

    Private Sub StartThread(ByVal Work As ThreadStart)
        Dim Worker As New Thread(Work)
        Worker.IsBackground = True
        Worker.Start()
    End Sub

    ''' <summary>The server's data can hold several packets, or part of one, in a single read.</summary>
    Private Sub ServeGameServer(ByVal Server As Socket)
        Dim Pending As String = ""
        Dim Buffer(8191) As Byte
        Dim Count As Integer = ReceiveBytes(Server, Buffer)
        Do While Count > 0
            Pending &= Encoding.ASCII.GetString(Buffer, 0, Count)
            Dim PacketEnd As Integer = Pending.IndexOf("</packet>")
            Do While PacketEnd >= 0
                Deliver(Pending.Substring(0, PacketEnd))
                Pending = Pending.Substring(PacketEnd + "</packet>".Length)
                PacketEnd = Pending.IndexOf("</packet>")
            Loop
            Count = ReceiveBytes(Server, Buffer)
        Loop
        Server.Close()
        Console.WriteLine("Game server disconnected")
    End Sub

    Private Sub Deliver(ByVal Packet As String)
        Dim Addressee As String = TagValue(Packet, "to")
        Dim Payload As String = TagValue(Packet, "payload")
        SyncLock Players
            For Each Player In Players
                If Addressee = "all" Or Addressee = Player.Key.ToString Then SendText(Player.Value, Payload)
            Next
        End SyncLock
    End Sub

    Private Function TagValue(ByVal Text As String, ByVal Tag As String) As String
        Dim ValueStart As Integer = Text.IndexOf("<" & Tag & ">") + Tag.Length + 2
        Dim ValueEnd As Integer = Text.IndexOf("</" & Tag & ">")
        If ValueStart < Tag.Length + 2 Or ValueEnd < ValueStart Then Return ""
        Return Text.Substring(ValueStart, ValueEnd - ValueStart)
    End Function

    Private Sub AcceptPlayers(ByVal Listener As TcpListener)
        Do
            Dim Player As Socket = Listener.AcceptSocket()
            Dim ID As Integer
            SyncLock Players
                ID = NextPlayerID
                NextPlayerID += 1
                Players(ID) = Player
            End SyncLock
            StartThread(Sub() ServePlayer(ID, Player))
        Loop
    End Sub

    Private Sub ServePlayer(ByVal ID As Integer, ByVal Player As Socket)
        Dim Buffer(8191) As Byte
        Dim Count As Integer = ReceiveBytes(Player, Buffer)
        Do While Count > 0
            SendText(GameServer, "<packet><from>" & ID & "</from><payload>" & Encoding.ASCII.GetString(Buffer, 0, Count) & "</payload></packet>")
            Count = ReceiveBytes(Player, Buffer)
        Loop
        SyncLock Players
            Players.Remove(ID)
        End SyncLock
        Player.Close()
        SendText(GameServer, "<disconnected><from>" & ID & "</from></disconnected>")
    End Sub

    ''' <summary>0 when the connection is closed or broken.</summary>
    Private Function ReceiveBytes(ByVal Connection As Socket, ByVal Buffer As Byte()) As Integer
        Try
            Return Connection.Receive(Buffer)
        Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
            Return 0
        End Try
    End Function

    ''' <summary>Data for a connection that is gone, or a game server not yet connected, is dropped.</summary>
    Private Sub SendText(ByVal Connection As Socket, ByVal Text As String)
        If Connection Is Nothing Then Return
        Try
            Connection.Send(Encoding.ASCII.GetBytes(Text))
        Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
        End Try
    End Sub
End Module
