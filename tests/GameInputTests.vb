''' <summary>
''' The game's keys, through InputManage as the program calls it, on a real GameSession, with the cues
''' read from the console output.
''' </summary>
Public Class GameInputTests
    Implements IDisposable
    Private ReadOnly Cues As New TextCollector
    ''' <summary>
    ''' Field initialisers run before the constructor body, so this keeps the real console writer,
    ''' which Dispose puts back after New has redirected the console.
    ''' </summary>
    Private ReadOnly OriginalOut As TextWriter = Console.Out
    Private Const Red As GameSession.Colors = GameSession.Colors.Red

    ''' <summary>
    ''' Overriding Write(Char) and Write(String) is enough here, because the base TextWriter sends
    ''' its other Write and WriteLine overloads through these two, so every cue the server prints
    ''' reaches Cues.
    ''' </summary>
    Private Class CueWriter
        Inherits TextWriter
        Private ReadOnly Cues As TextCollector
        Public Sub New(ByVal Cues As TextCollector)
            Me.Cues = Cues
        End Sub
        Public Overrides ReadOnly Property Encoding As Encoding
            Get
                Return Encoding.ASCII
            End Get
        End Property
        Public Overrides Sub Write(ByVal Value As Char)
            Cues.Add(Value)
        End Sub
        Public Overrides Sub Write(ByVal Value As String)
            Cues.Add(Value)
        End Sub
    End Class

    ''' <summary>
    ''' xUnit builds a fresh instance for each Fact and disposes it afterwards, so every test gets
    ''' its own collector and console redirection.
    ''' </summary>
    Public Sub New()
        Console.SetOut(New CueWriter(Cues))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' InputManage takes no keys in Booted, and its timeout branch acts only in the defence
        ' phases, so any later call does nothing before the console is handed back.
        main.ChangePhase(main.GamePhases.Booted)
        Console.SetOut(OriginalOut)
    End Sub

    ''' <summary>What the console's n key does (its fields are private to main), then the skill prompt.</summary>
    Private Sub PressN()
        ' GetField returns Nothing for a name that main no longer has, and SetValue then throws,
        ' so this list must follow main's field names.
        For Each Field In {"RedCode", "YellowCode", "GreenCode", "BlueCode", "PVPShot", "RedSkipped", "YellowSkipped",
                           "GreenSkipped", "BlueSkipped", "EasterEggCount", "EasterEggActivated", "FirstRound"}
            Dim Info = GetType(main).GetField(Field, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
            ' Strings get "" because Activator cannot build a String; other fields get their
            ' type's default, such as 0 for RedSkipped and False for EasterEggActivated.
            ' NextCodePhase reads Codes(Colour).Length, which is 0 for "", so every colour is
            ' offered.
            Info.SetValue(Nothing, If(Field = "FirstRound", True, If(Info.FieldType Is GetType(String), "", Activator.CreateInstance(Info.FieldType))))
        Next
        main.GameSession = Nothing
        main.ChangePhase(main.GamePhases.NewGame)
    End Sub

    ''' <summary>A game of red (players 0, probe 1) and blue (2, 3), red on turn.</summary>
    Private Function StartGame() As GameSession
        main.GameSession = New GameSession({"red12", "blu01"}, 0, False)
        ' Set explicitly so that TurnOwner resolves to red's player, entry 0, which is not a
        ' probe.
        main.GameSession.WhosTurn = 0
        main.ChangePhase(main.GamePhases.TurnStart)
        Return main.GameSession
    End Function

    Private Sub Key(ByVal Keys As String)
        Cues.Clear()
        ' TimedOut is False, so a defence phase completes only once the full shield count of keys
        ' is typed; tests that need the timeout call it separately.
        main.InputManage(Keys, 0, False)
    End Sub

    Private Shared Function RoomCode(ByVal Index As Integer) As String
        ' Turns an index into three base-3 digits, most significant first, the keys that WhichRoom
        ' and AttackVirus wait for. For 23: 23\9 = 2, 7 Mod 3 = 1 and 23 Mod 3 = 2, giving "212";
        ' 5 gives "012".
        Return (Index \ 9).ToString & ((Index \ 3) Mod 3).ToString & (Index Mod 3).ToString
    End Function

    ''' <summary>The first room in red's view that fits, in an open sector.</summary>
    Private Shared Function FindRoom(ByVal Game As GameSession, ByVal Fits As Func(Of GameSession.Rooms, Boolean)) As Integer
        ' Enumerable.First throws when none of the 24 indexes fits, so the test fails instead of
        ' getting a room.
        Return Enumerable.Range(0, 24).First(Function(I) Fits(Game.GetRoom(I, Red)))
    End Function

    ''' <summary>A game whose red player, on turn, has found the virus and holds the three cards.</summary>
    Private Function GameWithTheVirusFound() As GameSession
        Dim Game = StartGame()
        ' These are exactly the flags that PhaseInputComplete checks before it lets v lead to
        ' AttackVirus.
        Game.Players(0).FoundVirus = True
        GiveCards(Game, 0)
        main.ChangePhase(main.GamePhases.TurnStart)
        Return Game
    End Function

    Private Shared Sub GiveCards(ByVal Game As GameSession, ByVal Index As Integer)
        Game.Players(Index).HasRedCard = True
        Game.Players(Index).HasYellowCard = True
        Game.Players(Index).HasBlueCard = True
    End Sub

    Private Function RoomPrompts() As Integer
        ' Sums both cues, so an expected count of 1 fails if the room prompt is sent twice or not
        ' at all.
        Return Cues.Count("sml:BSAT_ENTER_ROOM_CODE") + Cues.Count("sml:VIRUS_WHICH_ROOM")
    End Function

    <Fact>
    Public Sub SkillKeysSetTheLevelAskAgainAndTurnOnTheJumpyVirus()
        PressN()
        ' Carriage return and line feed are stripped, leaving "22": 2*3+2 = 8, above 5, so NewGame
        ' is entered again and the skill prompt appears once.
        Key("2" & vbCrLf & "2")
        Cues.Expect("sml:BSAT_ENTER_SKILL", 1)
        ' Here r is not one of the digit keys, but each r counts toward the egg, and the third one
        ' sets EasterEggActivated.
        Key("rrr")
        Cues.Expect("sml:VIRUS_HE_HE_HE", 1)
        ' "12" gives 1*3+2 = 5, the top skill, and moves on to the red code prompt.
        Key("12")
        Cues.Expect("sml:BSAT_RED" & vbCrLf & "sml:BSAT_ENTER_SECRET_CODE", 1)
        For Each Code In {"01", "02", "10", "11"}
            Key(Code)
        Next
        Cues.Expect("VIRUS_MINUTES_UNTIL_I_TAKE_OVER", 1)
        ' Skill 5 is expert: four players get 15 minutes.
        Assert.InRange(main.GameSession.GameEndTime - main.GameSession.GameStartTime, 15 * 60, 15 * 60 + 1)
        ' While this is set, EndTurn moves the virus at the end of every turn.
        Assert.True(main.GameSession.JumpyVirus)
    End Sub

    <Fact>
    Public Sub SecretCodesFollowTheRotationAndStartTheGame()
        PressN()
        Key("00")
        ' From red, NextCodePhase tries yellow first; yellow has no code and no skips, so it is
        ' asked next.
        Key("12")
        Cues.Expect("sml:BSAT_YELLOW", 1)
        ' Yellow left unanswered is skipped by the tick, and offered again once the others are in.
        Cues.Clear()
        Cues.Expect("sml:BSAT_GREEN", 20)
        Key("21")
        Cues.Expect("sml:BSAT_BLUE", 1)
        ' From blue the search wraps round to red, which already has its code, then to yellow,
        ' which has no code and fewer than two skips, so yellow is asked again.
        Key("02")
        Cues.Expect("sml:BSAT_YELLOW", 1)
        ' All four codes are now two keys long, so NextCodePhase finds no colour left and calls
        ' NewGame.
        Key("11")
        Cues.Expect("|VIRUS_MINUTES_UNTIL_I_TAKE_OVER", 1)
        Cues.Expect("Status: R", 1)
        Assert.Equal({"12", "11", "21", "02"}, {"red", "yellow", "green", "blue"}.Select(Function(C) main.GameSession.GetAPlayer(C).SecretCode).ToArray())
    End Sub

    <Fact>
    Public Sub NoSecretCodeLetsTheVirusWinAtOnce()
        PressN()
        ' Called straight after the reset, so every code is still "" when the game is built.
        main.NewGame()
        Cues.Expect("|VIRUS_I_WIN", 1)
        Assert.Null(main.GameSession)
    End Sub

    <Fact>
    Public Sub TurnStartKeysStartTheirActions()
        Dim Game = StartGame()
        Key("m")
        Assert.Equal(1, RoomPrompts())

        main.ChangePhase(main.GamePhases.TurnStart)
        ' b gives InStr("rygb", "b") - 1 = 3, blue; since the input is one key long, the lookup
        ' asks for blue's player, not its probe.
        Key("b")
        Cues.Expect("|VIRUS_TAKE_YOUR_BEST_SHOT", 1)

        Game.Players(2).ProbeFound = True
        main.ChangePhase(main.GamePhases.TurnStart)
        ' After p, TurnStart waits for two keys and takes only a colour, so "pb" completes with
        ' length 2 and targets blue's probe.
        Key("pb")
        ' In AttackPlayer, one key from 012r is taken as the shot.
        Key("0")
        Cues.Expect("sml:VIRUS_BLUE|VIRUS_PROBE:", 1)

        Game = GameWithTheVirusFound()
        Key("v")
        Cues.Expect("sml:VIRUS_YOU_FOUND_ME_TRY_AND_STOP_ME", 1)
    End Sub

    <Fact>
    Public Sub TurnStartRefusesWhatCannotBeDone()
        Dim Game = StartGame()
        Game.Players(0).FoundVirus = True
        Game.Players(0).HasRedCard = True
        ' Yellow is not in the game, red is the attacker's own colour, blue's probe is not found, and
        ' v needs the blue and yellow cards too.
        For Each Refused In {"y", "r", "pb", "v"}
            ' RefuseInput empties GameInput but stays in TurnStart, so each refused key starts
            ' afresh and m still works after all four.
            Key(Refused)
            Cues.Expect("sml:VIRUS_YOU_FOOL" & vbCrLf, 1)
        Next
        Key("m")
        Assert.Equal(1, RoomPrompts())
        ' No refusal calls EndTurn, so red keeps the turn.
        Assert.Equal(0, Game.WhosTurn)
    End Sub

    <Fact>
    Public Sub EnteringARoomSendsItsCodeToTheTypistAndGivesItsFind()
        Dim Game As GameSession
        Do
            ' Games are rebuilt until room 101 in red's view is positive, since only a positive
            ' room gives a card and a probe.
            Game = StartGame()
        Loop Until Game.GetRoom("101", Red).IsPositive
        ' The virus is moved into 101 so that entering it also finds the virus, which the
        ' assertion below checks.
        Do Until Game.VirusRoom = Game.GetRoomIndex("101")
            Game.VirusJump()
        Loop
        Using Listener As New TcpListenerScope, Typist = Listener.PooledPlayer(), Other = Listener.PooledPlayer()
            main.ChangePhase(main.GamePhases.WhichRoom)
            Cues.Clear()
            ' The port reaches InputManage as Sourceport, and the room code is sent only to that
            ' port, so only the typist should receive it.
            main.InputManage("101", Typist.LocalPort, False)
            Typist.Received.Expect(vbLf & "1 2" & vbCrLf)
            Other.Received.Expect("Status: ")
            Assert.DoesNotContain("1 2", Other.Received.Text)
            Assert.DoesNotContain("1 2", Cues.Text)
        End Using
        ' The ROBOFAB gives red its card and its probe, whose turn comes next.
        Assert.True(Game.Players(0).HasRedCard And Game.Players(0).ProbeFound And Game.Players(0).FoundVirus)
        Assert.Equal(1, Game.WhosTurn)
        Cues.Expect("Status: R1100000 ", 1)
    End Sub

    <Fact>
    Public Sub RoomsThatCannotBeEnteredAskAgain()
        Dim Game = StartGame()
        main.ChangePhase(main.GamePhases.WhichRoom)
        ' "221" is index 2*9+2*3+1 = 25, past 23, so the room prompt is sent again.
        Key("221")
        Assert.Equal(1, RoomPrompts())
        Game.RedSectorShutdown = True
        Key("000")
        Cues.Expect("sml:VIRUS_RED|VIRUS_SECTOR_SHUT_DOWN", 1)
        Assert.Equal(1, RoomPrompts())
        ' LastCheckedRoom is written only after both checks pass, so it still holds the value the
        ' new game gave it.
        Assert.Equal(25, Game.Players(0).LastCheckedRoom)
        Assert.Equal(0, Game.WhosTurn)
    End Sub

    <Fact>
    Public Sub GreenRoomsGiveTheWeaponsInOrder()
        Dim Game = StartGame()
        Dim Green = RoomCode(FindRoom(Game, Function(R) R.Color = GameSession.Colors.Green And R.IsPositive))
        For Each Held In {"0000001", "0000101", "0000111"}
            ' Each room entered ends the turn, so red is put back on turn before the next pass.
            Game.WhosTurn = 0
            main.ChangePhase(main.GamePhases.WhichRoom)
            ' The same positive green room gives the disruptor, then the negatron, then the
            ' decoder.
            Key(Green)
            Assert.Contains("R" & Held & " ", Game.GameStatus())
        Next
    End Sub

    <Fact>
    Public Sub TheVirusAttacksAfterANegativeRoomAndTheTimeoutDecides()
        Dim Game = StartGame()
        GiveCards(Game, 0)
        Dim Negative = RoomCode(FindRoom(Game, Function(R) Not R.IsPositive))
        main.ChangePhase(main.GamePhases.WhichRoom)
        ' A negative room leads to DefendFromVirus. Nothing is typed, so only the tick's timeout
        ' can end it, and an empty GameInput holds no shot.
        Key(Negative)
        Cues.Expect("sml:VIRUS_ACTIVATE:", 1)
        Cues.Expect("sml:SND_EXPLOSION", 15)
        Cues.Expect("sml:BSAT_BLUE", 5)
        Assert.False(Game.Players(0).HasRedCard Or Game.Players(0).HasYellowCard Or Game.Players(0).HasBlueCard)
        Assert.Equal(2, Game.WhosTurn)
    End Sub

    <Fact>
    Public Sub PlayerAgainstPlayerHitsAnUnshieldedDefender()
        Dim Game = StartGame()
        GiveCards(Game, 2)
        Key("b")
        ' Blue is shot with 1 while it holds no weapon.
        Key("1")
        Cues.Expect("sml:VIRUS_BLUE:", 1)
        Cues.Expect("|VIRUS_SHIELD", 1)
        ' Zeros up to blue's shield count are taken and any left over are ignored; none of them is
        ' 1, so the shot hits.
        Key("000")
        Cues.Expect("sml:SND_EXPLOSION", 1)
        Assert.Contains("B0000000 ", Game.GameStatus())
        Assert.Equal(2, Game.WhosTurn)
    End Sub

    <Fact>
    Public Sub ShieldsBlockOnlyAShotTypedInTime()
        Dim Game = StartGame()
        ' Two weapons give the defender 2 or 3 shields.
        Game.Players(2).HasDisruptor = True
        Game.Players(2).HasNegatron = True
        ' "100" contains the shot, so it blocks. With "0001" only the first 2 or 3 keys count, all
        ' zeros, so the late 1 is dropped and blue is hit. "1" is short of the shield count, so
        ' the phase waits until the timeout below ends it with the shot typed.
        For Each Defence In {"100", "0001", "1"}
            GiveCards(Game, 2)
            Game.WhosTurn = 0
            main.ChangePhase(main.GamePhases.TurnStart)
            Key("b")
            Key("1")
            Key(Defence)
            If Defence = "1" Then
                Assert.Equal(0, Game.WhosTurn)
                ' An empty input with TimedOut True is the call the tick makes, and it completes
                ' DefendFromPlayer with whatever keys were typed.
                main.InputManage("", 0, True)
            End If
            Assert.Equal(Defence = "0001", Cues.Text.Contains("sml:SND_EXPLOSION"))
            Assert.Equal(Defence <> "0001", Game.Players(2).HasRedCard)
            Assert.Equal(2, Game.WhosTurn)
        Next

        Game.Players(2).ProbeFound = True
        Game.WhosTurn = 0
        main.ChangePhase(main.GamePhases.TurnStart)
        ' "pb" targets blue's probe, entry 3; r is the shot, and "000" does not contain it.
        Key("pb")
        Key("r")
        Key("000")
        Cues.Expect("sml:VIRUS_BLUE|VIRUS_PROBE|VIRUS_DESTROYED", 1)
        ' ShotCheck clears ProbeFound on the entry just before the probe, which is its owner,
        ' entry 2.
        Assert.False(Game.Players(2).ProbeFound)
    End Sub

    <Fact>
    Public Sub AnAttackDuringTheTurnChangeOfATimedOutDefenceReachesItsDefender()
        StartGame()
        Key("b")
        Key("1")
        ' The tick times blue's shields out on its own thread; blue attacks while its turn is still
        ' being announced.
        Dim Tick As New Thread(Sub() main.InputManage("", 0, True))
        Tick.Start()
        Cues.Expect("Status: ", 5)
        ' PhaseInputComplete cleared AttackedPlayer and PVPShot before ShotCheck ended blue's
        ' defence, so this new attack on red is not wiped out.
        Key("r")
        Key("1")
        Tick.Join()
        Assert.Contains("sml:VIRUS_RED:", Cues.Text)
        Assert.Contains("|VIRUS_SHIELD", Cues.Text)
        ' ChangePhase writes a caught exception's stack trace to the console.
        Assert.DoesNotContain("at OVEMU_Server.", Cues.Text)
    End Sub

    <Fact>
    Public Sub TheVirusRoomAndDeathCodeWinTheGame()
        Dim Game = GameWithTheVirusFound()
        Key("v")
        Key(RoomCode(Game.VirusRoom))
        ' InputManage lowercases the keys and AttackCode compares them with the lowercased
        ' VirusCode, so the code's case does not matter.
        Key(Game.VirusCode)
        Cues.Expect("sml:STOP" & vbCrLf & "sml:SND_EXPLOSION" & vbCrLf & "sml:VIRUS_HELP_ME_HELP_ME|VIRUS_DESTROYED" & vbCrLf, 1)
        Cues.Clear()
        Thread.Sleep(2500)
        Assert.Equal("", Cues.Text)
    End Sub

    <Fact>
    Public Sub AVirusAttackThatMissesLosesTheFind()
        Dim Game = GameWithTheVirusFound()
        Key("v")
        ' (VirusRoom + 1) Mod 24 is always a valid index other than the virus room; for example 23
        ' wraps to 0.
        Key(RoomCode((Game.VirusRoom + 1) Mod 24))
        Cues.Expect("sml:VIRUS_HA_HA_HA" & vbCrLf, 1)
        Assert.False(Game.Players(0).FoundVirus)
        Assert.Equal(2, Game.WhosTurn)

        Game.WhosTurn = 0
        Game.Players(0).FoundVirus = True
        main.ChangePhase(main.GamePhases.TurnStart)
        Dim VirusRoom As Integer = Game.VirusRoom
        Key("v")
        Key(RoomCode(VirusRoom))
        ' Removing the death code from "012r" leaves a wrong key in first place: a code of "0"
        ' leaves "12r", so 1 is sent.
        Key("012r".Replace(Game.VirusCode.ToLower, "").Substring(0, 1))
        Cues.Expect("sml:VIRUS_ACTIVATE:", 1)
        ' A wrong code makes the virus jump and costs red its find before the virus attacks.
        Assert.NotEqual(VirusRoom, Game.VirusRoom)
        Assert.False(Game.Players(0).FoundVirus)
    End Sub

    <Fact>
    Public Sub TheVirusWinsWhenTheTimeRunsOut()
        Dim Game = StartGame()
        ' The game end is set 3 seconds after now, in the same seconds that the skill test
        ' measures 15 * 60 in.
        Game.GameEndTime = GetEpochTime() + 3
        Cues.Expect("sml:VIRUS_BLUE|VIRUS_TERMINATED", 15)
        Assert.Contains("|VIRUS_I_WIN", Cues.Text)
        Assert.Contains("sml:VIRUS_RED|VIRUS_TERMINATED", Cues.Text)
    End Sub

    ''' <summary>Clients in the server's pool, connected over loopback as a listener would accept them.</summary>
    Private Class TcpListenerScope
        Implements IDisposable
        ''' <summary>
        ''' Port 0 lets the system pick a free loopback port, which PooledPlayer reads back from
        ''' LocalEndpoint.
        ''' </summary>
        Private ReadOnly Listener As New TcpListener(Net.IPAddress.Loopback, 0)

        Public Sub New()
            ' The player list that Main sets up, which the pool's Disconnected handler reads.
            GetType(main).GetField("RemotePlayers", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, {"Server.0"})
            Listener.Start()
        End Sub

        Public Function PooledPlayer() As Player
            ' The client is created first because AcceptSocket blocks until a connection is
            ' pending.
            Dim Client As New Player(CType(Listener.LocalEndpoint, Net.IPEndPoint).Port)
            ' Accept wraps the socket in a pooled Winsock that raises DataArrival with the
            ' client's port and starts its own read thread.
            main.ClientPool.Accept(Listener.AcceptSocket())
            Return Client
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Listener.Stop()
        End Sub
    End Class
End Class
