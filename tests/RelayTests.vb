''' <summary>Players from the internet, through the relay stand-in, end to end.</summary>
Public Class RelayTests

    ''' <summary>
    ''' Starts the relay without a pseudo-terminal and waits for its player-port line, so that
    ''' Player(17859) connections made after this find it listening.
    ''' </summary>
    Private Shared Function StartRelay() As RunningProgram
        Dim Relay As New RunningProgram("Relay.exe", "", InTerminal:=False)
        Relay.Console.Expect("players on port 17859")
        Return Relay
    End Function

    ''' <summary>
    ''' The mediator argument points the server at the local relay. Waiting on both consoles makes
    ''' sure the server holds a session before a test connects players through the relay.
    ''' </summary>
    Private Shared Function ServerWithSession(ByVal Relay As RunningProgram) As RunningProgram
        Dim Server = RunningProgram.Server("mediator=127.0.0.1")
        Relay.Console.Expect("Game server connected")
        Server.Console.Expect("Your public session ID is: ")
        Return Server
    End Function

    <Fact>
    Public Sub TheServerShowsItsPublicSessionID()
        Using Relay = StartRelay(), Server = ServerWithSession(Relay)
            ' Reads the digits after "session ID" from the relay's console, so the server's two
            ' lines are checked against the relay's number instead of a fixed one.
            Dim SessionID As String = Text.RegularExpressions.Regex.Match(Relay.Console.Text, "session ID (\d+)").Groups(1).Value
            Server.Console.Expect("Your public session ID is: " & SessionID & vbCrLf)
            Server.Console.Expect("Players join this game at Session ID: " & SessionID)
        End Using
    End Sub

    <Fact>
    Public Sub ARelayPlayerRegistersPlaysAndLeavesWithX()
        Using Relay = StartRelay(), Server = ServerWithSession(Relay), Bob As New Player(17859)
            ' The k key brings the name prompt, and the name then goes with a P prefix and CRLF,
            ' the same form Register sends.
            Bob.Send("k")
            Bob.Received.Expect("send player name" & vbCrLf)
            Bob.Send("PBob" & vbCrLf)
            ' Waiting for the join line before pressing n makes sure Bob is registered when the
            ' game starts, so he receives the start screen.
            Server.Console.Expect("Bob.100001 joined via proxy")
            Server.Press("n")
            Bob.Received.Expect("OVEmuServer Start" & vbCrLf)
            Bob.Received.Expect("sml:BSAT_ENTER_SKILL" & vbCrLf)
            Bob.Send("00")
            Bob.Received.Expect("sml:BSAT_RED" & vbCrLf)
            Bob.Send("x")
            Bob.Received.Expect("Goodbye!" & vbCrLf)
        End Using
    End Sub

    <Fact>
    Public Sub ARoomCodeGoesToTheRelayPlayerWhoTypedIt()
        ' Both relay players register, but only Bob plays, so any room code that reaches Alice has
        ' gone to the wrong player.
        Using Relay = StartRelay(), Server = ServerWithSession(Relay), Bob As New Player(17859), Alice As New Player(17859)
            Bob.Register("Bob", Server.Console)
            Alice.Register("Alice", Server.Console)
            Server.Press("n")
            Bob.Received.Expect("sml:BSAT_ENTER_SKILL")
            Bob.StartAGame()
            ' After m, the keys 000 should bring a room code: a line of digit, space, digit ending
            ' in CRLF, which is what the regex matches.
            Bob.Send("m")
            Bob.Received.Expect("_ROOM")
            Bob.Send("000")
            Dim RoomCode As New Text.RegularExpressions.Regex("\n\d \d\r\n")
            Assert.True(TextCollector.WaitUntil(Function() RoomCode.IsMatch(Bob.Received.Text), 5), Bob.Received.Text)
            ' The extra second gives a code wrongly sent to Alice time to arrive before her text
            ' is checked.
            Thread.Sleep(1000)
            Assert.DoesNotMatch(RoomCode, Alice.Received.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ARelayPlayerWhoLeavesIsReported()
        Using Relay = StartRelay(), Server = ServerWithSession(Relay), Stranger As New Player(17859), Bob As New Player(17859)
            ' A player who leaves without a name is not reported.
            Stranger.Send("k")
            ' The name prompt shows the relay delivered the stranger's connection before it is
            ' closed.
            Stranger.Received.Expect("send player name")
            Stranger.Dispose()
            Bob.Register("Bob", Server.Console)
            Bob.Dispose()
            ' Bob connects after the stranger, and the test expects 100002 here, where the lone
            ' relay player Bob above gets 100001.
            Server.Console.Expect("Bob.100002 disconnected.")
            ' The stranger never sent a name, so no disconnect line such as this one may appear
            ' for him.
            Assert.DoesNotContain("Server.0 disconnected.", Server.Console.Text)
        End Using
    End Sub

    <Fact>
    Public Sub TheServerReconnectsWhenTheRelayIsBack()
        Using FirstRelay = StartRelay(), Server = ServerWithSession(FirstRelay)
            ' The relay runs outside a terminal, so Dispose kills it rather than pressing x, which
            ' drops the server's connection.
            FirstRelay.Dispose()
            Server.Console.Expect("Proxy service disconnected - attempting to reconnect")
            Using SecondRelay = StartRelay()
                ' Times 2 counts the first session line too, so this passes only once a second one
                ' appears. The 15 seconds leave room for the server's retry.
                Server.Console.Expect("Your public session ID is: ", 15, 2)
            End Using
        End Using
    End Sub

End Class
