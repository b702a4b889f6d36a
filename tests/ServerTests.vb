<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The server's start, its direct clients and its console keys, end to end.</summary>
Public Class ServerTests

    <Fact>
    Public Sub StartListensTriesTheRelayAndMutesItsErrors()
        ' Deleting the file first proves that this run, given startfile=ServerStart, is what
        ' creates serverstart.tmp in the temp folder.
        Dim StartFile As String = Path.Combine(Path.GetTempPath(), "serverstart.tmp")
        File.Delete(StartFile)
        Using Server = RunningProgram.Server("startfile=ServerStart mediator=127.0.0.1"), Client As New Player()
            Server.Console.Expect("Server running (Beta ")
            Client.Received.Expect("connected")
            Assert.True(File.Exists(StartFile))

            Server.Console.Expect("Error connecting to proxy service (Press S")
            Server.Press("s")
            Server.Console.Expect("Proxy error messages supressed.")
            Dim Errors As Integer = Server.Console.Count("Error connecting")
            ' The count is taken after the mute message. Six quiet seconds then show that muting
            ' holds across retries.
            Thread.Sleep(6000)
            Assert.Equal(Errors, Server.Console.Count("Error connecting"))
            Server.Press("s")
            Server.Console.Expect("Showing proxy error messages.")
            ' After unmuting, a fresh error must appear within 7 seconds, so Times is the earlier
            ' count plus one.
            Server.Console.Expect("Error connecting", 7, Errors + 1)

            ' The next retry goes to the mediator host given.
            Dim Relay As New TcpListener(Net.IPAddress.Loopback, 17858)
            Relay.Start()
            Assert.True(TextCollector.WaitUntil(Function() Relay.Pending(), 7))
            Relay.Stop()
        End Using
    End Sub

    <Fact>
    Public Sub DirectClientsRegisterAndLeaveWithX()
        Using Server = RunningProgram.Server(), Alice As New Player(), Bob As New Player()
            ' The connected line follows the ANSI sequences that clear the screen and move the
            ' cursor home.
            Alice.Received.Expect(ChrW(27) & "[2J" & ChrW(27) & "[fconnected" & vbCrLf)
            Alice.Send("k")
            Alice.Received.Expect("send player name")
            Alice.Send("PAlice" & vbCrLf)
            ' A direct client's name is suffixed with its local port, the port the server sees it
            ' at.
            Server.Console.Expect("Alice." & Alice.LocalPort & " joined via direct connect")
            ' Sending Bob's name one key at a time, with pauses, checks that the server assembles
            ' a name arriving in separate reads.
            For Each Key As Char In "PBob" & vbCrLf
                Bob.Send(Key)
                Thread.Sleep(50)
            Next
            Server.Console.Expect("Bob." & Bob.LocalPort & " joined via direct connect")

            Alice.Send("x")
            Alice.Received.Expect("Goodbye!")
            ' Ended becomes true when the read loop stops, so this checks the server closed
            ' Alice's connection after Goodbye.
            Assert.True(TextCollector.WaitUntil(Function() Alice.Received.Ended, 5))
        End Using
    End Sub

    <Fact>
    Public Sub ConsoleNStartsAGameForEveryClientAndXShutsDown()
        Using Server = RunningProgram.Server(), Alice As New Player(), Bob As New Player()
            Alice.Register("Alice", Server.Console)
            Bob.Register("Bob", Server.Console)
            Server.Press("n")
            ' Every registered client gets its own start screen and skill prompt, and the server
            ' console shows the same.
            For Each Client In {Alice, Bob}
                Client.Received.Expect(ChrW(27) & "[2J" & ChrW(27) & "[fOVEmuServer Start" & vbCrLf)
                Client.Received.Expect("sml:BSAT_ENTER_SKILL" & vbCrLf)
            Next
            Server.Console.Expect("OVEmuServer Start")
            Server.Console.Expect("sml:BSAT_ENTER_SKILL")

            ' n in a game in progress, and a player's key before the new game has begun.
            Alice.StartAGame()
            ' n is pressed while Alice's game runs, and the bare status line must come twice. Her
            ' m key, sent before the new game begins, must not keep Bob from a second skill
            ' prompt.
            Server.Press("n")
            Alice.Received.Expect("Status: " & vbCrLf, Times:=2)
            Alice.Send("m")
            Bob.Received.Expect("sml:BSAT_ENTER_SKILL" & vbCrLf, Times:=2)

            Server.Press("x")
            Alice.Received.Expect("Shutdown")
            ' x on the console must send clients Shutdown and end the process within 5 seconds,
            ' before Dispose would kill it.
            Assert.True(Server.Process.WaitForExit(5000))
        End Using
    End Sub

    <Fact>
    Public Sub APlayerWhoLeavesIsDroppedAndTheOthersStay()
        Using Server = RunningProgram.Server(), Alice As New Player(), Bob As New Player(), Stranger As New Player()
            ' Alice is the last registered player, and the stranger has no name.
            Bob.Register("Bob", Server.Console)
            Alice.Register("Alice", Server.Console)
            ' The port is saved first, because the disconnect line names Bob by it and his
            ' connection is closed next.
            Dim BobPort As Integer = Bob.LocalPort
            Bob.Dispose()
            Server.Console.Expect("Bob." & BobPort & " disconnected.")

            ' Alice's keys are still a player's: the skill keys bring the red code prompt.
            Server.Press("n")
            Alice.Received.Expect("sml:BSAT_ENTER_SKILL")
            Alice.Send("00")
            Alice.Received.Expect("sml:BSAT_RED")
            ' Bob leaving must neither send Alice back to the name prompt nor get her reported as
            ' disconnected.
            Assert.DoesNotContain("send player name", Alice.Received.Text)
            Assert.DoesNotContain("Alice." & Alice.LocalPort & " disconnected", Server.Console.Text)
        End Using
    End Sub

End Class
