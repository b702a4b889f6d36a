' Runs a console game server that takes players over direct TCP on port 7856 and through a relay
' connection on port 17858, registers each one by name, and drives a timed game as a phase
' machine. Console keys start or end a game, ChangePhase announces each phase, and NewGame builds
' a GameSession from the colour codes entered. The one-second GameTimer handler enforces timeouts,
' queues timed announcements, probe losses and sector shutdowns, and ends the game when time runs
' out. All output goes through OutSend, which pauses the timer, writes to the console, the
' matching pool sockets and the relay, then restarts the timer. GamePhase, GameInput,
' PhaseStartTime and the update queues are module fields shared by the timer handler, the key loop
' and the data-arrival handlers.
Imports System.IO
Imports Winsock_Orcas
Imports System.Threading

Partial Module main
#Region "Variables"
    ''' <summary>
    ''' Default relay host for internet players; PROXYADDRESS starts from it and a mediator=
    ''' argument replaces it.
    ''' </summary>
    Const OFFICIALPROXY As String = "relay.example"
    ''' <summary>
    ''' Toggled by the 's' key; when set, relay connection errors are no longer printed, but
    ''' reconnect attempts still happen.
    ''' </summary>
    Dim SUPRESSPROXYERRORS As Boolean = False
    Dim PROXYADDRESS As String = OFFICIALPROXY
    ''' <summary>
    ''' Holds the running game; it is Nothing before the first game and after each 'n' press, and
    ''' the timer handler's game logic only runs while it is set.
    ''' </summary>
    Public GameSession As GameSession
    Public Enum GamePhases
        Booted = 0
        NewGame = 1
        RedCode = 2
        YellowCode = 3
        GreenCode = 4
        BlueCode = 5
        TurnStart = 6
        WhichRoom = 7
        DefendFromVirus = 8
        AttackVirus = 9
        AttackCode = 10
        AttackPlayer = 11
        DefendFromPlayer = 12
    End Enum
    ''' <summary>
    ''' Registry of players as "Name.Index" strings, where Index is a direct client's remote port or
    ''' a relay ID above 100000. Slot 0 always holds "Server.0", which lookups return for unknown
    ''' indexes, so an index part of 0 means "not registered". A name still being typed is stored
    ''' with a leading ChrW(31) marker.
    ''' </summary>
    Dim RemotePlayers() As String

    ''' <summary>
    ''' Assigning Nothing to an enum gives its zero value, so this starts as Booted, and the
    ''' "GamePhase &lt;&gt; Nothing" test in the timer handler means "not Booted".
    ''' </summary>
    Dim GamePhase As GamePhases = Nothing
    Dim RedCode As String = "", YellowCode As String = "", GreenCode As String = "", BlueCode As String = ""
    ''' <summary>
    ''' Counts how often each colour's code prompt has timed out; a colour is offered again only
    ''' while its count is below 2.
    ''' </summary>
    Dim RedSkipped As Integer = 0, YellowSkipped As Integer = 0, GreenSkipped As Integer = 0, BlueSkipped As Integer = 0
    Dim GameDifficulty As Integer = 0
    Dim EasterEggCount As Integer = 0, EasterEggActivated As Boolean = False
    ''' <summary>
    ''' GameInput is cleared on every phase change and checked by the timer so that prompts and
    ''' queued messages do not fire while a player is typing. AttackedPlayer is an index into
    ''' GameSession.Players, and -1 means no target.
    ''' </summary>
    Dim GameInput As String = "", AttackedPlayer As Integer, PVPShot As String
    Dim FirstRound As Boolean
    ''' <summary>
    ''' Epoch seconds at the last phase change, used for the 10- and 15-second timeouts. Bsat_Plea
    ''' word counts and each VirusTaunt pass push it forward 2 seconds, so longer spoken lines get
    ''' more time.
    ''' </summary>
    Dim PhaseStartTime As Int64
    ''' <summary>
    ''' Messages built by the timer but held back until the game is at TurnStart with no pending
    ''' input. An empty string means nothing is waiting.
    ''' </summary>
    Dim StatusUpdateQueue As String, SectorUpdateQueue As String, ProbeDestroyQueue As String
    ''' <summary>
    ''' Number of shields announced in the current defence phase.
    ''' </summary>
    Dim PlayerShields As Integer
    ''' <summary>
    ''' Whole minutes of the game as reported at NewGame; PickSpeed uses it to pick its speed tier.
    ''' </summary>
    Dim GameLengthMinutes As Integer

    ''' <summary>
    ''' Set by the addfive argument and passed into each new GameSession.
    ''' </summary>
    Dim Add5Minutes As Boolean = False

#End Region

#Region "Global Objects"
    ''' <summary>
    ''' Outbound connection to the relay; the relay wraps each player's traffic in packet tags
    ''' carrying the player's numeric ID.
    ''' </summary>
    Friend WithEvents ProxyConnector As New Winsock()
    Friend WithEvents ClientListener As New Winsock()
    ''' <summary>
    ''' Every accepted direct socket goes into this pool, and its DataArrival and Disconnected
    ''' events are handled below.
    ''' </summary>
    Public WithEvents ClientPool As New WinsockCollection(True, True)
    ''' <summary>
    ''' A one-shot timer because AutoReset is off. GameTimer_Elapsed, ChangePhase, NewGame and
    ''' OutSend call Start again to keep it ticking.
    ''' </summary>
    Public WithEvents GameTimer As New Timers.Timer
#End Region

    Public Sub Main()
        ' The port shown here must match ClientListener.LocalPort set below.
        Console.Title = "OVEmu Server.  Open for direct connections only at port 7856"
        ' With AutoReset off the timer fires once per Start, roughly every second while the
        ' handlers keep restarting it.
        GameTimer.AutoReset = False
        GameTimer.Interval = 1000
        GameTimer.Enabled = True

        GameTimer.Start()

        With ClientListener
            .LegacySupport = True
            .LocalPort = 7856
            .Listen()
        End With

        ' Slot 0 is the "Server.0" sentinel that GetRemotePlayer falls back to; AddRemotePlayer
        ' and the disconnect handler never remove or replace it.
        ReDim RemotePlayers(0)
        RemotePlayers(0) = "Server.0"

        Console.WriteLine("Server running (Beta " & Split(My.Application.Info.Version.ToString, ".")(2) & Split(My.Application.Info.Version.ToString, ".")(3) & ")." & vbCrLf & _
            "Connect clients and press 'n' to start or 'x' to exit.")
        ' Arguments are space-separated and lowercased before matching, so any name given with
        ' startfile= is lowercased too.
        If Command() <> "" Then
            Dim Args = Split(Command(), " ")
            For Counter = 0 To UBound(Args)
                If Left(Args(Counter).ToLower, 10) = "startfile=" Then
                    Dim FileName = Split(Args(Counter).ToLower, "=")(1)
                    Try
                        ' Creates an empty NAME.tmp in the temp folder and closes it at once. A
                        ' failure is swallowed so the server still starts.
                        File.Create(IO.Path.GetTempPath() & FileName & ".tmp").Close()
                    Catch ex As Exception
                    End Try
                End If
                If Left(Args(Counter).ToLower, 9) = "mediator=" Then
                    PROXYADDRESS = Split(Args(Counter).ToLower, "=")(1)
                End If
                If Args(Counter).ToLower.Trim() = "addfive" Then
                    Add5Minutes = True
                End If
            Next
        End If

        ' The relay connection is started only after the arguments are read, so a mediator= host
        ' takes effect. Failures here lead to ProxyConnector_ErrorReceived, which keeps retrying.
        With ProxyConnector
            .LegacySupport = True
            .RemoteHost = PROXYADDRESS
            .RemotePort = 17858
            .Connect()
        End With

        Dim KeyPressed As String = ""
        Do
            ' ReadKey(True) blocks without echoing; this loop is the main thread's only work,
            ' while the network and timer events run on their own.
            KeyPressed = Console.ReadKey(True).KeyChar.ToString().ToLower()
            If KeyPressed = vbCr Then KeyPressed = vbCrLf
            ' 'n' resets all round state before entering NewGame. Clearing GameSession first stops
            ' the timer's game logic until the next session is built. The empty OutSend with
            ' ClearScreen set sends the screen-clear sequence to every client.
            If KeyPressed = "n" Then
                GameSession = Nothing
                OutSend("Status: " & vbCrLf)
                OutSend("", True)
                OutSend("OVEmuServer Start" & vbCrLf)
                RedCode = "" : YellowCode = "" : GreenCode = "" : BlueCode = ""
                RedSkipped = 0 : YellowSkipped = 0 : GreenSkipped = 0 : BlueSkipped = 0
                GameInput = ""
                AttackedPlayer = -1
                PVPShot = ""
                FirstRound = True
                EasterEggCount = 0 : EasterEggActivated = False
                KeyPressed = ""
                ChangePhase(GamePhases.NewGame)
            End If
            If KeyPressed = "x" Then
                ' "Shutdown" goes to every connected client and to the relay as an "all" packet
                ' before End terminates the process.
                OutSend("Shutdown")
                KeyPressed = ""
                End
            End If
            If KeyPressed = "s" Then
                If SUPRESSPROXYERRORS Then
                    SUPRESSPROXYERRORS = False
                    Console.WriteLine("Showing proxy error messages.")
                Else
                    SUPRESSPROXYERRORS = True
                    Console.WriteLine("Proxy error messages supressed.")
                End If
            End If
            If Debugger.IsAttached Then
                ' Only with a debugger attached: the typed text is broadcast with "\n" turned into
                ' real line breaks.
                If KeyPressed = "k" Then
                    OutSend(Replace(InputBox("Yes?", "What are you sending?"), "\n", vbCrLf) & vbCrLf)
                    KeyPressed = ""
                End If
            End If
            KeyPressed = ""
        Loop

    End Sub

    ''' <summary>
    ''' direction picks the target: a negative value broadcasts, and a positive value sends only to
    ''' the pool socket whose RemotePort matches and to the relay packet addressed to that ID. The
    ''' console echo happens only for direction &lt;= 0. The timer is stopped during the pauses so
    ''' no tick interleaves with a send, and it is always restarted at the end, even when the caller
    ''' had stopped it.
    ''' </summary>
    Public Sub OutSend(ByVal TextToSend As String, Optional ByVal ClearScreen As Boolean = False, Optional ByVal direction As Int64 = -1, Optional ByVal FirstPause As Integer = 100, Optional ByVal SecondPause As Integer = 200)

        If ClearScreen Then
            Console.Clear()
            ' ClearScreen replaces any text with the ANSI clear-screen and cursor-home sequences
            ' and clears the local console instead of echoing.
            TextToSend = ChrW(27) & "[2J" & ChrW(27) & "[f"
        Else
            If direction <= 0 Then Console.Write(TextToSend)
        End If
        GameTimer.Stop()
        Thread.Sleep(FirstPause)
        For Counter = 0 To ClientPool.Count
            Dim wsk As Winsock = ClientPool.Values(Counter)
            If Not (wsk Is Nothing) Then
                If wsk.State = WinsockStates.Connected Then
                    ' A direct client is addressed by its remote port, so a relay ID above 100000
                    ' never matches a pool socket and reaches only the relay packet below.
                    If direction < 0 Or wsk.RemotePort = direction Then wsk.Send(TextToSend)
                End If
            End If
        Next
        If ProxyConnector.State = WinsockStates.Connected Then
            ' The relay gets the same text wrapped in packet/to/payload tags, with "all" for
            ' broadcasts or the numeric target otherwise.
            ProxyConnector.Send("<packet><to>" & IIf(direction < 0, "all", direction) & "</to><payload>" & TextToSend & "</payload></packet>")
        End If
        Thread.Sleep(SecondPause) 'necessary to pause the server processing so the data does not become jumbled before sending.
        GameTimer.Start()
    End Sub


    ''' <summary>
    ''' Each phase change resets the phase clock and clears GameInput before the phase's prompt goes
    ''' out. One speed value is picked for the whole prompt unless a case picks again. Exceptions
    ''' are printed to the console so the timer is still restarted.
    ''' </summary>
    Public Sub ChangePhase(ByVal Phase As GamePhases)
        GameTimer.Stop()
        Dim Speed As String = PickSpeed.ToString.Trim
        PhaseStartTime = GetEpochTime()
        GamePhase = Phase
        GameInput = ""
        Try
            Select Case Phase
                Case GamePhases.NewGame
                    ' Asks for the skill level; the reply and the later move to the colour-code
                    ' phases are handled by InputManage.
                    OutSend("sml:BSAT_ENTER_SKILL" & vbCrLf)

                Case GamePhases.TurnStart
                    ' Each turn starts by re-broadcasting the full game status.
                    OutSend(GameSession.GameStatus() & vbCrLf)
                    Dim BsatNoise As String = Bsat_Plea()
                    ' More underscores mean a longer plea, so the turn gets more time. For
                    ' "sml:BSAT_HURRY|BSAT_WE_ARE_RUNNING_OUT_OF_TIME", Split gives 8 pieces, so
                    ' UBound is 7: the first test adds 2 seconds and the second does not.
                    ' "sml:BSAT_HURRY" gives UBound 1 and adds nothing.
                    If UBound(Split(BsatNoise, "_")) > 3 Then PhaseStartTime += 2
                    If UBound(Split(BsatNoise, "_")) > 7 Then PhaseStartTime += 2
                    ' The first turn of a game gets no virus taunt, and it is the only point where
                    ' the easter egg can set JumpyVirus.
                    If FirstRound Then
                        FirstRound = False
                        If EasterEggActivated Then
                            GameSession.JumpyVirus = True
                        End If
                    Else
                        BsatNoise &= vbCrLf & VirusTaunt()
                    End If

                    Dim ProbeDestroy As String = ""
                    ' In the last 15 minutes, the first player in random order who is not a probe,
                    ' has found the virus and holds the yellow, blue and red cards may get a
                    ' "virus must be destroyed" prompt. If that player's random draw fails, Exit
                    ' For ends the search and no later player is tried.
                    If GameSession.GameEndTime - GetEpochTime() < 900 Then
                        Dim PlayerProbe = GameSession.GetPlayersRandomOrder()
                        For Counter = 0 To UBound(PlayerProbe)
                            If (Not PlayerProbe(Counter).IsProbe) And PlayerProbe(Counter).FoundVirus And PlayerProbe(Counter).HasYellowCard And _
                                PlayerProbe(Counter).HasBlueCard And PlayerProbe(Counter).HasRedCard Then
                                ' Starts at -1 so the divisor below becomes 6 minus (number of
                                ' finders minus 1). With one finder the draw is Int(Rnd*6), so
                                ' about one chance in six of 0; with three finders it is
                                ' Int(Rnd*4), so one in four.
                                Dim VirusFound As Integer = -1
                                ' Only even Players indexes are counted, as in every other Players
                                ' loop in this module.
                                For I = 0 To UBound(GameSession.Players) Step 2
                                    If GameSession.Players(I).FoundVirus Then
                                        VirusFound += 1
                                    End If
                                Next
                                'only continue if random decrement value is true
                                If Int(Rnd() * (6 - VirusFound)) <> 0 Then Exit For
                                ProbeDestroy = "sml:VIRUS_" & PlayerProbe(Counter).Color.ToString.ToUpper.Trim & "|VIRUS_MUST_BE_DESTROYED" & vbCrLf
                                Exit For
                            End If
                        Next
                    End If
                    ' Any virus-destroy prompt goes out before the turn announcement and the plea
                    ' in the same send.
                    OutSend(ProbeDestroy & "sml:BSAT_" & GameSession.GetPlayerTurnSML_BSAT & vbCrLf & BsatNoise & vbCrLf)


                Case GamePhases.RedCode
                    ' Clearing the stored code before the prompt means a re-offered colour starts
                    ' from scratch, and NewGame only uses codes exactly 2 characters long.
                    RedCode = ""
                    OutSend("sml:BSAT_RED" & vbCrLf & "sml:BSAT_ENTER_SECRET_CODE" & vbCrLf)
                Case GamePhases.BlueCode
                    BlueCode = ""
                    OutSend("sml:BSAT_BLUE" & vbCrLf & "sml:BSAT_ENTER_SECRET_CODE" & vbCrLf)
                Case GamePhases.YellowCode
                    YellowCode = ""
                    OutSend("sml:BSAT_YELLOW" & vbCrLf & "sml:BSAT_ENTER_SECRET_CODE" & vbCrLf)
                Case GamePhases.GreenCode
                    GreenCode = ""
                    OutSend("sml:BSAT_GREEN" & vbCrLf & "sml:BSAT_ENTER_SECRET_CODE" & vbCrLf)
                Case GamePhases.WhichRoom
                    ' Picks one of two prompt wordings at random; any other result from GetRandom
                    ' sends nothing.
                    Select Case GetRandom(0, 2)
                        Case 0
                            OutSend("sml:BSAT_ENTER_ROOM_CODE" & vbCrLf)
                        Case 1
                            OutSend("sml:VIRUS_WHICH_ROOM" & vbCrLf)
                    End Select

                Case GamePhases.DefendFromVirus
                    ' A player who is not a probe and holds at least two of disruptor, negatron
                    ' and decoder gets 3 shields; everyone else gets 2. For example, disruptor
                    ' plus decoder gives 4, which caps to 3, while a single item gives 3, which is
                    ' not above 3, so it is set back to 2.
                    Dim VirusShieldHits As Integer = 2
                    If Not GameSession.Players(GameSession.WhosTurn).IsProbe Then
                        If GameSession.Players(GameSession.WhosTurn).HasDisruptor Then VirusShieldHits += 1
                        If GameSession.Players(GameSession.WhosTurn).HasNegatron Then VirusShieldHits += 1
                        If GameSession.Players(GameSession.WhosTurn).HasDecoder Then VirusShieldHits += 1
                        If VirusShieldHits > 3 Then VirusShieldHits = 3 Else VirusShieldHits = 2
                    End If
                    PlayerShields = VirusShieldHits
                    ' A random draw of 0 takes one shield away, so this phase announces 1, 2 or 3
                    ' shields.
                    If GetRandom(0, 6) = 0 Then PlayerShields -= 1

                    ' The speed value follows each spoken word after a colon. The IIf chooses
                    ' "VIRUS_SHIELD" for exactly one shield and "VIRUS_SHIELDS" otherwise.
                    OutSend("sml:VIRUS_" & GameSession.GetPlayerTurnSML & ":" & Speed & vbCrLf & _
                        "sml:VIRUS_ACTIVATE:" & Speed & "|VIRUS_DIGITS_" & PlayerShields.ToString.Trim & ":" & Speed & "|VIRUS_SHIELD" & _
                        IIf(PlayerShields = 1, ":" & Speed, "S:" & Speed) & vbCrLf)

                Case GamePhases.AttackVirus
                    OutSend("sml:VIRUS_YOU_FOUND_ME_TRY_AND_STOP_ME" & vbCrLf)

                Case GamePhases.AttackPlayer
                    ' AttackedPlayer must already hold a valid Players index here; the
                    ' announcement names the attacker (the current turn) and then the target.
                    OutSend("sml:VIRUS_" & GameSession.GetPlayerTurnSML & ":" & Speed & "|VIRUS_IS_ATTACKING:" & Speed & _
                        "|VIRUS_" & GameSession.GetPlayerTurnSML(AttackedPlayer) & ":" & Speed & vbCrLf)
                    ' A new speed is picked before each later line, so the three lines of this
                    ' announcement can use different speeds.
                    Speed = PickSpeed.ToString.Trim
                    Select Case GetRandom(0, 3)
                        Case 0
                            OutSend("sml:VIRUS_WHAT_FUN:" & Speed & vbCrLf)
                        Case 1
                            OutSend("sml:VIRUS_HOW_AMUSING:" & Speed & vbCrLf)
                    End Select
                    Speed = PickSpeed.ToString.Trim
                    OutSend("sml:VIRUS_" & GameSession.GetPlayerTurnSML & ":" & Speed & "|VIRUS_TAKE_YOUR_BEST_SHOT:" & Speed & vbCrLf)
                Case GamePhases.DefendFromPlayer
                    Dim PlayerShieldHits As Integer = 2
                    ' Same shield rule as DefendFromVirus, but applied to the attacked player.
                    If Not GameSession.Players(AttackedPlayer).IsProbe Then
                        If GameSession.Players(AttackedPlayer).HasDisruptor Then PlayerShieldHits += 1
                        If GameSession.Players(AttackedPlayer).HasNegatron Then PlayerShieldHits += 1
                        If GameSession.Players(AttackedPlayer).HasDecoder Then PlayerShieldHits += 1
                        If PlayerShieldHits > 3 Then PlayerShieldHits = 3 Else PlayerShieldHits = 2
                    End If
                    PlayerShields = PlayerShieldHits
                    ' The shield-loss draw here uses a different GetRandom range from the
                    ' virus-defence case.
                    If GetRandom(0, 4) = 0 Then PlayerShields -= 1
                    OutSend("sml:VIRUS_" & GameSession.GetPlayerTurnSML(AttackedPlayer) & ":" & Speed & vbCrLf & _
                        "sml:VIRUS_ACTIVATE:" & Speed & "|VIRUS_DIGITS_" & PlayerShields.ToString.Trim & ":" & Speed & "|VIRUS_SHIELD" & _
                        IIf(PlayerShields = 1, ":" & Speed, "S:" & Speed) & vbCrLf)
            End Select
        Catch ex As Exception
            Console.Write(ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
        End Try
        GameTimer.Start()
    End Sub

    ''' <summary>
    ''' Builds the list of completed colour codes and either starts a session from it or ends at
    ''' once with a virus win when no code was completed. On success, the game's length in minutes
    ''' is announced, GameLengthMinutes is recorded, and play moves to TurnStart.
    ''' </summary>
    Public Sub NewGame()

        GameTimer.Stop()

        ' Randomize reseeds Rnd, which ChangePhase uses for the virus-destroy draw.
        Randomize()
        ' The array always keeps one empty spare slot at the end: each accepted code fills the
        ' last slot and then grows the array by one.
        Dim CodeList(0) As String : CodeList(0) = ""
        If RedCode.Length = 2 Then
            CodeList(UBound(CodeList)) = "red" & RedCode
            ReDim Preserve CodeList(UBound(CodeList) + 1)
        End If
        If YellowCode.Length = 2 Then
            CodeList(UBound(CodeList)) = "yel" & YellowCode
            ReDim Preserve CodeList(UBound(CodeList) + 1)
        End If
        If GreenCode.Length = 2 Then
            CodeList(UBound(CodeList)) = "gre" & GreenCode
            ReDim Preserve CodeList(UBound(CodeList) + 1)
        End If
        If BlueCode.Length = 2 Then
            CodeList(UBound(CodeList)) = "blu" & BlueCode
            ReDim Preserve CodeList(UBound(CodeList) + 1)
        End If
        ' Drops the spare slot when at least one code was added. For example, red "12" and blue
        ' "01" give {"red12","blu01",""}, which trims to {"red12","blu01"}. With no codes the
        ' array stays {""}.
        If UBound(CodeList) <> 0 Then ReDim Preserve CodeList(UBound(CodeList) - 1)

        ' No colour code was completed, so the game goes straight to Booted with the virus-win
        ' lines and no session is created.
        If UBound(CodeList) = 0 And CodeList(0) = "" Then
            GamePhase = GamePhases.Booted
            OutSend(VirusTaunt(1) & vbCrLf & "sml:ViRUS_HE_HE_HE|VIRUS_TOO_LATE_THIS_STATION_IS_MINE|VIRUS_I_WIN" & vbCrLf)
            OutSend("sml:VIRUS_HA_HA_HA" & vbCrLf)
            Exit Sub
        End If
        GameSession = New GameSession(CodeList, GameDifficulty, Add5Minutes)
        ' The spoken minute count is the first space-separated word of SecondsToMinutes' text, put
        ' into words by NumToText.
        OutSend("sml:SND_ALERT" & vbCrLf & VirusNoise() & vbCrLf & "sml:VIRUS_" & NumToText(Split(SecondsToMinutes(GameSession.GameEndTime - GetEpochTime), " ")(0).Trim) & "|VIRUS_MINUTES_UNTIL_I_TAKE_OVER" & vbCrLf)

        GameLengthMinutes = CLng(Split(SecondsToMinutes(GameSession.GameEndTime - GetEpochTime), " ")(0).Trim)
        OutSend(VirusTaunt() & vbCrLf)
        ' A short pause separates the opening taunt from the first turn's status broadcast.
        Thread.Sleep(250)
        ChangePhase(GamePhases.TurnStart)
        GameTimer.Start()
    End Sub

    ''' <summary>
    ''' Runs about once a second. It handles code-prompt timeouts, then, while a session exists and
    ''' the phase is not Booted, queues and delivers announcements, probe and sector events, the end
    ''' of the game, and turn and defence timeouts. Any exception is printed, and the timer is
    ''' always restarted at the end.
    ''' </summary>
    Private Sub GameTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles GameTimer.Elapsed
        ' Static flags keep their values between ticks; each one ensures its countdown
        ' announcement is queued only once.
        Static TimeIndicator3 As Boolean = False
        Static TimeIndicator2 As Boolean = False
        Static TimeIndicator1 As Boolean = False
        Try

            ' A colour-code prompt times out after 15 idle seconds with no typed input.
            If (GamePhase = GamePhases.RedCode Or GamePhase = GamePhases.BlueCode Or GamePhase = GamePhases.YellowCode Or _
                GamePhase = GamePhases.GreenCode) _
            AndAlso GetEpochTime() - PhaseStartTime > 15 AndAlso GameInput = "" Then
                ' A timeout bumps that colour's skip count and offers the next colour in the order
                ' red, yellow, green, blue, wrapping around. Only a colour with fewer than 2 skips
                ' and no complete code is offered, and the timed-out colour comes last. If none
                ' qualifies, NewGame starts with whatever codes exist. For example, red times out
                ' a second time while yellow, green and blue are complete, so NewGame runs.
                Select Case GamePhase
                    Case GamePhases.RedCode
                        RedSkipped += 1
                        If YellowSkipped < 2 And YellowCode.Length < 2 Then
                            ChangePhase(GamePhases.YellowCode)
                        ElseIf GreenSkipped < 2 And GreenCode.Length < 2 Then
                            ChangePhase(GamePhases.GreenCode)
                        ElseIf BlueSkipped < 2 And BlueCode.Length < 2 Then
                            ChangePhase(GamePhases.BlueCode)
                        ElseIf RedSkipped < 2 And RedCode.Length < 2 Then
                            ChangePhase(GamePhases.RedCode)
                        Else
                            NewGame()
                        End If

                    Case GamePhases.YellowCode
                        YellowSkipped += 1
                        If GreenSkipped < 2 And GreenCode.Length < 2 Then
                            ChangePhase(GamePhases.GreenCode)
                        ElseIf BlueSkipped < 2 And BlueCode.Length < 2 Then
                            ChangePhase(GamePhases.BlueCode)
                        ElseIf RedSkipped < 2 And RedCode.Length < 2 Then
                            ChangePhase(GamePhases.RedCode)
                        ElseIf YellowSkipped < 2 And YellowCode.Length < 2 Then
                            ChangePhase(GamePhases.YellowCode)
                        Else
                            NewGame()
                        End If

                    Case GamePhases.GreenCode
                        GreenSkipped += 1
                        If BlueSkipped < 2 And BlueCode.Length < 2 Then
                            ChangePhase(GamePhases.BlueCode)
                        ElseIf RedSkipped < 2 And RedCode.Length < 2 Then
                            ChangePhase(GamePhases.RedCode)
                        ElseIf YellowSkipped < 2 And YellowCode.Length < 2 Then
                            ChangePhase(GamePhases.YellowCode)
                        ElseIf GreenSkipped < 2 And GreenCode.Length < 2 Then
                            ChangePhase(GamePhases.GreenCode)
                        Else
                            NewGame()
                        End If

                    Case GamePhases.BlueCode
                        BlueSkipped += 1
                        If RedSkipped < 2 And RedCode.Length < 2 Then
                            ChangePhase(GamePhases.RedCode)
                        ElseIf YellowSkipped < 2 And YellowCode.Length < 2 Then
                            ChangePhase(GamePhases.YellowCode)
                        ElseIf GreenSkipped < 2 And GreenCode.Length < 2 Then
                            ChangePhase(GamePhases.GreenCode)
                        ElseIf BlueSkipped < 2 And BlueCode.Length < 2 Then
                            ChangePhase(GamePhases.BlueCode)
                        Else
                            NewGame()
                        End If

                End Select
            End If

            ' Everything below needs a live session and a phase other than Booted.
            If GameSession IsNot Nothing Then
                If GamePhase <> Nothing Then
                    Dim GameLength As Long = GetEpochTime() - GameSession.GameStartTime
                    Dim TimeForEnd As Long = GameSession.GameEndTime - GetEpochTime()
                    Dim PlayerPrompted As Boolean = False

                    ' Queued status text is delivered only at an idle TurnStart, so it never cuts
                    ' into a prompt or a player's typing.
                    If StatusUpdateQueue <> "" AndAlso GamePhase = GamePhases.TurnStart AndAlso GameInput = "" Then
                        OutSend(StatusUpdateQueue)
                        StatusUpdateQueue = ""
                        PlayerPrompted = True
                    End If
                    ' Fires only on a tick where the remaining seconds are an exact multiple of
                    ' 300. A tick that lands one second off skips that five-minute announcement.
                    If TimeForEnd Mod 300 = 0 AndAlso Not FirstRound AndAlso Not PlayerPrompted Then
                        StatusUpdateQueue = "sml:SND_ALERT" & vbCrLf & VirusNoise() & vbCrLf & "sml:VIRUS_" & NumToText(Split(SecondsToMinutes(GameSession.GameEndTime - GetEpochTime), " ")(0).Trim) & "|VIRUS_MINUTES_UNTIL_I_TAKE_OVER" & vbCrLf & VirusTaunt() & vbCrLf
                    End If
                    'This block is for announcing the amount of time left.   
                    If TimeForEnd > 240 Then
                        TimeIndicator3 = False
                        TimeIndicator2 = False
                        TimeIndicator1 = False
                    End If
                    ' Each later countdown assignment replaces the queue rather than appending to
                    ' it, so an undelivered earlier message is lost.
                    If TimeForEnd < 180 AndAlso TimeIndicator3 = False Then
                        TimeIndicator3 = True
                        StatusUpdateQueue = "sml:SND_ALERT" & vbCrLf & "sml:VIRUS_" & NumToText(Split(SecondsToMinutes(GameSession.GameEndTime - GetEpochTime), " ")(0).Trim) & _
                            "|VIRUS_MINUTES_UNTIL_I_TAKE_OVER" & vbCrLf
                    End If
                    If TimeForEnd < 120 AndAlso TimeIndicator2 = False Then
                        TimeIndicator2 = True
                        StatusUpdateQueue = "sml:SND_ALERT" & vbCrLf & "sml:VIRUS_" & NumToText(Split(SecondsToMinutes(GameSession.GameEndTime - GetEpochTime), " ")(0).Trim) & _
                            "|VIRUS_MINUTES_UNTIL_I_TAKE_OVER" & vbCrLf
                    End If
                    If TimeForEnd < 60 AndAlso TimeIndicator1 = False Then
                        TimeIndicator1 = True
                        StatusUpdateQueue = "sml:SND_ALERT" & vbCrLf & "sml:VIRUS_ONE_MINUTE_UNTIL_I_TAKE_OVER" & vbCrLf
                    End If
                    'randomly destroy found probes in the last 8 minutes
                    If GameSession.GameEndTime - GetEpochTime < 480 Then
                        Dim ProbeFound As Integer = 0
                        For I = 0 To UBound(GameSession.Players) Step 2
                            If GameSession.Players(I).ProbeFound Then ProbeFound += 1
                        Next
                        Dim ProbeDestroySent As Boolean = False
                        ' The destroyed colour is found by searching the queued text, tested in
                        ' the order red, yellow, green, blue. Every even entry of that colour
                        ' loses ProbeFound. If that colour's probe is taking the current turn, the
                        ' turn passes on and TurnStart is announced again.
                        If ProbeDestroyQueue <> "" AndAlso GamePhase = GamePhases.TurnStart AndAlso GameInput = "" Then
                            OutSend(ProbeDestroyQueue)
                            ProbeDestroySent = True
                            If InStr(ProbeDestroyQueue.ToLower, "red") > 0 Then
                                For I = 0 To UBound(GameSession.Players) Step 2
                                    ' The Global-qualified path names the GameSession type,
                                    ' because the module field GameSession shadows the type name
                                    ' here.
                                    If GameSession.Players(I).Color = Global.OVEMU_Server.GameSession.Colors.Red Then
                                        GameSession.Players(I).ProbeFound = False
                                    End If
                                Next
                                If GameSession.Players(GameSession.WhosTurn).IsProbe And GameSession.Players(GameSession.WhosTurn).Color = Global.OVEMU_Server.GameSession.Colors.Red Then
                                    GameSession.NextTurn()
                                    ChangePhase(GamePhases.TurnStart)
                                End If
                            ElseIf InStr(ProbeDestroyQueue.ToLower, "yellow") > 0 Then
                                For I = 0 To UBound(GameSession.Players) Step 2
                                    If GameSession.Players(I).Color = Global.OVEMU_Server.GameSession.Colors.Yellow Then
                                        GameSession.Players(I).ProbeFound = False
                                    End If
                                Next
                                If GameSession.Players(GameSession.WhosTurn).IsProbe And GameSession.Players(GameSession.WhosTurn).Color = Global.OVEMU_Server.GameSession.Colors.Yellow Then
                                    GameSession.NextTurn()
                                    ChangePhase(GamePhases.TurnStart)
                                End If
                            ElseIf InStr(ProbeDestroyQueue.ToLower, "green") > 0 Then
                                For I = 0 To UBound(GameSession.Players) Step 2
                                    If GameSession.Players(I).Color = Global.OVEMU_Server.GameSession.Colors.Green Then
                                        GameSession.Players(I).ProbeFound = False
                                    End If
                                Next
                                If GameSession.Players(GameSession.WhosTurn).IsProbe And GameSession.Players(GameSession.WhosTurn).Color = Global.OVEMU_Server.GameSession.Colors.Green Then
                                    GameSession.NextTurn()
                                    ChangePhase(GamePhases.TurnStart)
                                End If
                            ElseIf InStr(ProbeDestroyQueue.ToLower, "blue") > 0 Then
                                For I = 0 To UBound(GameSession.Players) Step 2
                                    If GameSession.Players(I).Color = Global.OVEMU_Server.GameSession.Colors.Blue Then
                                        GameSession.Players(I).ProbeFound = False
                                    End If
                                Next
                                If GameSession.Players(GameSession.WhosTurn).IsProbe And GameSession.Players(GameSession.WhosTurn).Color = Global.OVEMU_Server.GameSession.Colors.Blue Then
                                    GameSession.NextTurn()
                                    ChangePhase(GamePhases.TurnStart)
                                End If
                            End If
                            ProbeDestroyQueue = ""
                        End If
                        If Not ProbeDestroySent Then
                            Dim CurrentTime As Long = GetEpochTime()
                            ' The more probes are found, the earlier a destruction starts: 1 probe
                            ' below 240 seconds left, 2 below 300, 3 below 420, 4 below 480.
                            If (GameSession.GameEndTime - CurrentTime < 240 And ProbeFound = 1) Or _
                                (GameSession.GameEndTime - CurrentTime < 300 And ProbeFound = 2) Or _
                                (GameSession.GameEndTime - CurrentTime < 420 And ProbeFound = 3) Or _
                                (GameSession.GameEndTime - CurrentTime < 480 And ProbeFound = 4) Then
                                Dim ProbeChosen As Boolean = False
                                ' Draws random colours until one matches a found probe. The
                                ' conditions above require at least one found probe, which is what
                                ' lets this loop finish.
                                Do Until ProbeChosen
                                    Dim ProbeColor = GetRandom(0, 4)
                                    For I = 0 To UBound(GameSession.Players) Step 2
                                        ' Player colours are compared with the drawn integer, so
                                        ' the numbers returned by GetRandom must line up with the
                                        ' Colors enum values.
                                        If GameSession.Players(I).Color = ProbeColor And GameSession.Players(I).ProbeFound Then
                                            ProbeChosen = True
                                            ProbeDestroyQueue = "sml:SND_WHISTLE2" & vbCrLf & "sml:SND_EXPLOSION" & vbCrLf & "sml:VIRUS_" & CType(ProbeColor, Global.OVEMU_Server.GameSession.Colors).ToString.ToUpper & _
                                                "|VIRUS_PROBE|VIRUS_DESTROYED" & vbCrLf & VirusTaunt() & vbCrLf
                                            Exit For
                                        End If
                                    Next
                                Loop
                            End If
                        End If
                    End If
                    'randomly shut down sectors in the last 9 minutes
                    If GameDifficulty < 2 And GameSession.GameEndTime - GetEpochTime < 540 Then
                        Dim SectorsShutdown As Integer = 0
                        If GameSession.RedSectorShutdown Then SectorsShutdown += 1
                        If GameSession.YellowSectorShutdown Then SectorsShutdown += 1
                        If GameSession.GreenSectorShutdown Then SectorsShutdown += 1
                        If GameSession.BlueSectorShutdown Then SectorsShutdown += 1
                        Dim SectorUpdateSent As Boolean = False
                        If SectorUpdateQueue <> "" AndAlso GamePhase = GamePhases.TurnStart AndAlso GameInput = "" Then
                            OutSend(SectorUpdateQueue)
                            SectorUpdateSent = True
                            If InStr(SectorUpdateQueue.ToLower, "red") > 0 Then
                                GameSession.RedSectorShutdown = True
                            ElseIf InStr(SectorUpdateQueue.ToLower, "yellow") > 0 Then
                                GameSession.YellowSectorShutdown = True
                            ElseIf InStr(SectorUpdateQueue.ToLower, "green") > 0 Then
                                GameSession.GreenSectorShutdown = True
                            ElseIf InStr(SectorUpdateQueue.ToLower, "blue") > 0 Then
                                GameSession.BlueSectorShutdown = True
                            End If
                            SectorUpdateQueue = ""
                        End If
                        If Not SectorUpdateSent Then
                            Dim CurrentTime As Long = GetEpochTime()
                            Dim SectorChosen = False
                            ' Shutdown stages: the first below 540 seconds left, the second below
                            ' 360, the third below 180. A fourth sector is never chosen.
                            If (GameSession.GameEndTime - CurrentTime < 180 And SectorsShutdown = 2) Or _
                                (GameSession.GameEndTime - CurrentTime < 360 And SectorsShutdown = 1) Or _
                                (GameSession.GameEndTime - CurrentTime < 540 And SectorsShutdown = 0) Then
                                Do Until SectorChosen
                                    Dim SectorShut = GetRandom(0, 4)
                                    ' The sector holding the virus room, as seen from the current
                                    ' player's colour, is never shut down. Redrawing repeats until
                                    ' the draw is a sector other than that one that is not already
                                    ' shut down.
                                    If GameSession.GetRoom(GameSession.VirusRoom, GameSession.Players(GameSession.WhosTurn).Color).Sector <> SectorShut Then
                                        Select Case SectorShut
                                            Case Global.OVEMU_Server.GameSession.Colors.Red
                                                If Not GameSession.RedSectorShutdown Then
                                                    SectorUpdateQueue = "sml:SND_ALERT" & vbCrLf & VirusNoise() & vbCrLf & "sml:VIRUS_RED|VIRUS_SECTOR_SHUT_DOWN" & vbCrLf & VirusTaunt()
                                                    SectorChosen = True
                                                End If
                                            Case Global.OVEMU_Server.GameSession.Colors.Yellow
                                                If Not GameSession.YellowSectorShutdown Then
                                                    SectorUpdateQueue = "sml:SND_ALERT" & vbCrLf & VirusNoise() & vbCrLf & "sml:VIRUS_YELLOW|VIRUS_SECTOR_SHUT_DOWN" & vbCrLf & VirusTaunt()
                                                    SectorChosen = True
                                                End If
                                            Case Global.OVEMU_Server.GameSession.Colors.Green
                                                If Not GameSession.GreenSectorShutdown Then
                                                    SectorUpdateQueue = "sml:SND_ALERT" & vbCrLf & VirusNoise() & vbCrLf & "sml:VIRUS_GREEN|VIRUS_SECTOR_SHUT_DOWN" & vbCrLf & VirusTaunt()
                                                    SectorChosen = True
                                                End If
                                            Case Global.OVEMU_Server.GameSession.Colors.Blue
                                                If Not GameSession.BlueSectorShutdown Then
                                                    SectorUpdateQueue = "sml:SND_ALERT" & vbCrLf & VirusNoise() & vbCrLf & "sml:VIRUS_BLUE|VIRUS_SECTOR_SHUT_DOWN" & vbCrLf & VirusTaunt()
                                                    SectorChosen = True
                                                End If
                                        End Select
                                    End If
                                Loop
                            End If
                        End If
                    End If
                    ' When time runs out, Booted is entered first so the following ticks skip all
                    ' game logic. Then the virus win is broadcast and every even player's colour
                    ' is announced as terminated.
                    If TimeForEnd <= 0 Then
                        ChangePhase(GamePhases.Booted)
                        OutSend("sml:STOP" & vbCrLf & "sml:VIRUS_HE_HE_HE|VIRUS_TOO_LATE_THIS_STATION_IS_MINE|VIRUS_I_WIN" & vbCrLf)
                        OutSend("sml:VIRUS_HA_HA_HA" & vbCrLf)
                        OutSend(VirusNoise() & vbCrLf)
                        For Counter = 0 To UBound(GameSession.Players) Step 2
                            OutSend("sml:VIRUS_" & GameSession.Players(Counter).Color.ToString.ToUpper.Trim & "|VIRUS_TERMINATED" & vbCrLf)
                        Next
                        OutSend("sml:VIRUS_HA_HA_HA" & vbCrLf)
                    End If
                    ' After the first 30 seconds of a game, a TurnStart left idle for over 10
                    ' seconds (plus any added noise time) is announced again.
                    If GetEpochTime() - GameSession.GameStartTime > 30 AndAlso (GamePhase = GamePhases.TurnStart And GetEpochTime() - PhaseStartTime > 10) Then
                        ChangePhase(GamePhases.TurnStart)
                    End If
                    ' A defence phase left unanswered for 10 seconds is resolved by passing
                    ' InputManage an empty input with index 0 and its last flag set.
                    If (GamePhase = GamePhases.DefendFromPlayer Or GamePhase = GamePhases.DefendFromVirus) AndAlso GetEpochTime() - PhaseStartTime > 10 Then
                        InputManage("", 0, True)
                    End If
                    ' While the game is in a virus, attack or room phase, the status is
                    ' re-broadcast whenever the elapsed game seconds are an exact multiple of 20.
                    If GameLength Mod 20 = 0 AndAlso Not (GamePhase = GamePhases.TurnStart Or GamePhase = GamePhases.Booted Or GamePhase = GamePhases.RedCode Or _
                    GamePhase = GamePhases.BlueCode Or GamePhase = GamePhases.GreenCode Or GamePhase = GamePhases.YellowCode Or GamePhase = GamePhases.NewGame) Then
                        OutSend(GameSession.GameStatus() & vbCrLf)
                    End If
                End If
            End If

        Catch ex As Exception
            Console.Write(ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
        End Try
        GameTimer.Start()
    End Sub


    ''' <summary>
    ''' Builds one "sml:" line of between one and TauntCountOverride (or a random count) taunts
    ''' joined by "|", each with its own speed value. Each loop pass adds 2 seconds to
    ''' PhaseStartTime, including passes that are retried.
    ''' </summary>
    Private Function VirusTaunt(Optional ByVal TauntCountOverride As Integer = 0) As String
        Dim Tauntout As String = "sml:"
        Dim Taunt As String = ""
        Dim TauntCount As Integer = GetRandom(1, 4)
        If TauntCountOverride > 0 Then
            TauntCount = TauntCountOverride
        End If
        For Counter = 1 To TauntCount
            PhaseStartTime += 2
            ' The three insult taunts (FOOL, YOU_FOOL, YOU_HUMAN_SCUM) exclude one another, and
            ' HE_HE_HE and HA_HA_HA appear at most once. A rejected pick decrements Counter so the
            ' pass is retried. A Case Else draw is not retried, so the line can hold fewer taunts
            ' than TauntCount.
            Select Case GetRandom(0, 9)
                Case 0
                    If InStr(Taunt, "FOOL") > 0 Then Counter -= 1 : Continue For
                    If InStr(Taunt, "HUMAN_SCUM") > 0 Then Counter -= 1 : Continue For
                    Taunt &= "VIRUS_FOOL:" & PickSpeed.ToString.Trim & "|"
                Case 1
                    If InStr(Taunt, "FOOL") > 0 Then Counter -= 1 : Continue For
                    If InStr(Taunt, "HUMAN_SCUM") > 0 Then Counter -= 1 : Continue For
                    Taunt &= "VIRUS_YOU_FOOL:" & PickSpeed.ToString.Trim & "|"
                Case 2
                    If InStr(Taunt, "FOOL") > 0 Then Counter -= 1 : Continue For
                    If InStr(Taunt, "HUMAN_SCUM") > 0 Then Counter -= 1 : Continue For
                    Taunt &= "VIRUS_YOU_HUMAN_SCUM:" & PickSpeed.ToString.Trim & "|"
                Case 3
                    If InStr(Taunt, "HE_HE_HE") > 0 Then Counter -= 1 : Continue For
                    Taunt &= "VIRUS_HE_HE_HE:" & PickSpeed.ToString.Trim & "|"
                Case 4
                    If InStr(Taunt, "HA_HA_HA") > 0 Then Counter -= 1 : Continue For
                    Taunt &= "VIRUS_HA_HA_HA:" & PickSpeed.ToString.Trim & "|"
                Case 5
                    ' The repeat check builds its search text with a freshly picked speed, so it
                    ' matches an earlier TRY_AND_STOP_ME only when both speeds are equal.
                    If InStr(Taunt, "TRY_AND_STOP_ME:" & PickSpeed.ToString.Trim) > 0 Then Counter -= 1 : Continue For
                    Taunt &= "VIRUS_TRY_AND_STOP_ME:" & PickSpeed.ToString.Trim & "|"
                Case 6
                    Taunt &= "VIRUS_HELP_ME_HELP_ME:" & PickSpeed.ToString.Trim & "|"
                Case Else
                    Continue For
            End Select
        Next
        ' Strips the trailing "|". For example, "VIRUS_FOOL:100|VIRUS_HA_HA_HA:125|" becomes
        ' "sml:VIRUS_FOOL:100|VIRUS_HA_HA_HA:125", and an empty list returns just "sml:".
        Tauntout &= Left(Taunt, Taunt.Length - IIf(Taunt.Length = 0, 0, 1))
        Return Tauntout
    End Function

    ''' <summary>
    ''' Returns one computer-noise sound line with a speed value, or an empty string for any other
    ''' random result.
    ''' </summary>
    Private Function VirusNoise() As String
        Select Case GetRandom(0, 3)
            Case 0
                Return "sml:SND_COMPNOISE1:" & PickSpeed.ToString.Trim
            Case 1
                Return "sml:SND_COMPNOISE2:" & PickSpeed.ToString.Trim
            Case 2
                Return "sml:SND_COMPNOISE3:" & PickSpeed.ToString.Trim
            Case 3
                Return "sml:SND_COMPNOISE4:" & PickSpeed.ToString.Trim
            Case 4
                Return "sml:SND_COMPNOISE5:" & PickSpeed.ToString.Trim
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Returns one of eight plea lines, or an empty string for any other random result. ChangePhase
    ''' counts the underscores in the chosen line to add thinking time.
    ''' </summary>
    Private Function Bsat_Plea() As String
        Select Case GetRandom(0, 8)
            Case 0
                Return "sml:BSAT_HURRY"
            Case 1
                Return "sml:BSAT_HELP_ME"
            Case 2
                Return "sml:BSAT_HURRY|BSAT_WE_ARE_RUNNING_OUT_OF_TIME"
            Case 3
                Return "sml:BSAT_HELP_ME|BSAT_WE_ARE_RUNNING_OUT_OF_TIME"
            Case 4
                Return "sml:BSAT_HURRY|BSAT_DO_SOMETHING"
            Case 5
                Return "sml:BSAT_HELP_ME|BSAT_DO_SOMETHING"
            Case 6
                Return "sml:BSAT_DO_SOMETHING"
            Case 7
                Return "sml:BSAT_DO_SOMETHING|BSAT_WE_ARE_RUNNING_OUT_OF_TIME"
            Case Else
                Return ""
        End Select
    End Function

#Region "Handle Client Connections"

    ''' <summary>
    ''' Handles local client connections through the ClientListener winsock.  This is the only pick-off connection handler in this program.
    ''' </summary>
    Private Sub ClientListener_ConnectionRequest(ByVal sender As Object, ByVal e As Winsock_Orcas.WinsockConnectionRequestEventArgs) Handles ClientListener.ConnectionRequest
        Try
            ClientPool.Accept(e.Client) 'This is all you need to accept a connection on a listener.
            ' The greeting clears the new client's screen with ANSI sequences before the
            ' "connected" line.
            e.Client.Send(System.Text.Encoding.ASCII.GetBytes(ChrW(27) & "[2J" & ChrW(27) & "[f" & "connected" & vbCrLf))
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Handle Incoming Data"
    ''' <summary>
    ''' All accepted clients go into a pool (ClientPool).  This handler is an event from the pool.  It is invoked whenever it receives
    ''' data from any client added to the pool.
    ''' </summary>
    Private Sub ClientPool_DataArrival(ByVal sender As Object, ByVal e As Winsock_Orcas.WinsockDataArrivalEventArgs) Handles ClientPool.DataArrival
        ' Takes everything buffered on the socket as raw bytes and decodes it as ASCII. The
        ' socket's remote port becomes the player index, and the socket is passed along so replies
        ' can go straight back to it.
        Dim result As Byte() = DirectCast(sender, Winsock).Get(Of Byte())()
        Dim strData As String = System.Text.Encoding.ASCII.GetString(result)
        ProcessInboundData(strData, e.SourcePort, DirectCast(sender, Winsock))
    End Sub


    ''' <summary>
    ''' Waits 5 seconds and then reconnects to the same relay host and port. Any exception from
    ''' Connect is swallowed, and a failure comes back through ErrorReceived.
    ''' </summary>
    Private Sub ProxyConnector_Disconnected(ByVal sender As Object, ByVal e As System.EventArgs) Handles ProxyConnector.Disconnected
        Console.WriteLine("Proxy service disconnected - attempting to reconnect")
        Thread.Sleep(5000)
        Try
            With ProxyConnector
                .LegacySupport = True
                .RemoteHost = PROXYADDRESS
                .RemotePort = 17858
                .Connect()
            End With
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Also waits 5 seconds before retrying, so a relay that stays down is retried about every 5
    ''' seconds without end.
    ''' </summary>
    Private Sub ProxyConnector_ErrorReceived(ByVal sender As Object, ByVal e As Winsock_Orcas.WinsockErrorReceivedEventArgs) Handles ProxyConnector.ErrorReceived
        If Not SUPRESSPROXYERRORS Then Console.WriteLine("Error connecting to proxy service (Press S to supress further messages)")
        Thread.Sleep(5000)
        Try
            With ProxyConnector
                .LegacySupport = True
                .RemoteHost = PROXYADDRESS
                .RemotePort = 17858
                .Connect()
            End With
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Handles data from the ProxyConnector exclusively.  This handles data coming from 
    ''' clients connected through the proxy.
    ''' </summary>
    Private Sub ProxyConnector_DataArrival(ByVal sender As Object, ByVal e As Winsock_Orcas.WinsockDataArrivalEventArgs) Handles ProxyConnector.DataArrival
        Dim strData As String = System.Text.Encoding.ASCII.GetString(DirectCast(sender, Winsock).Get(Of Byte())())
        ' Relay messages are told apart by their tag. "connected" carries this server's public
        ' session ID, "packet" carries a player's payload with its numeric "from" ID, and
        ' "disconnected" names a player ID that has left.
        If HelperFuncs.FindTagValue(strData, "connected") <> "" Then
            Console.WriteLine("")
            Console.WriteLine("Your public session ID is: " & HelperFuncs.FindTagValue(strData, "connected"))
            Console.WriteLine("Give this ID to players connecting from the internet.")
            Console.Title = "OVEmu Server running.  Players join this game at Session ID: " & HelperFuncs.FindTagValue(strData, "connected")
        ElseIf HelperFuncs.FindTagValue(strData, "packet") <> "" Then
            Dim PortNumber = HelperFuncs.FindTagValue(strData, "from")
            Dim Payload = HelperFuncs.FindTagValue(strData, "payload")
            Dim PortValue As Integer
            ' Packets whose "from" value is not an integer are dropped. Relay-routed calls pass no
            ' socket, so replies go back through the relay.
            If Integer.TryParse(PortNumber, PortValue) Then
                ProcessInboundData(Payload, PortNumber)
            End If
        ElseIf HelperFuncs.FindTagValue(strData, "disconnected") <> "" Then
            Dim DisconnectedPort As Integer
            If Integer.TryParse(HelperFuncs.FindTagValue(strData, "from"), DisconnectedPort) Then
                Dim Departed As String = GetRemotePlayer(DisconnectedPort)
                ' A departed ID that was never registered maps to the "Server.0" sentinel, whose
                ' index part is 0, so nothing is removed.
                If CLng(PlayerIndexPart(Departed)) <> 0 Then
                    Console.WriteLine(Departed & " disconnected.")
                    RemoveAt(RemotePlayers, Array.IndexOf(RemotePlayers, Departed))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Turns raw input from one player index into registration or game input. An unregistered
    ''' sender must send a line starting with "p" followed by a name. A name that arrives in pieces
    ''' is kept with the ChrW(31) marker until a line break arrives or it grows past 25 characters.
    ''' A registered player's exact "x" disconnects them, and anything else goes to InputManage.
    ''' </summary>
    Private Sub ProcessInboundData(ByVal Payload As String, ByVal Sourceport As String, Optional ByRef wsk As Winsock = Nothing)
        ' Index 0 means GetRemotePlayer found no entry and returned the sentinel.
        If CLng(PlayerIndexPart(GetRemotePlayer(Sourceport))) = 0 Then
            If Left(Payload.ToLower, 1) = "p" Then
                If Payload.Length > 1 Then
                    If Right(Payload, 2) = vbCrLf Then 'End of incoming data has been encountered.
                        ' The name is everything after the leading "p", with line breaks, escape,
                        ' the marker character and backslashes removed. For example, "PBob" + CRLF
                        ' registers "Bob.5123" for port 5123.
                        Dim CleanName As String = Payload.Replace(vbCrLf, "")
                        CleanName = Replace(CleanName, vbLf, "")
                        CleanName = Replace(CleanName, vbCr, "")
                        CleanName = Replace(CleanName, ChrW(27), "")
                        CleanName = Replace(CleanName, ChrW(31), "")
                        CleanName = Replace(CleanName, "\", "")
                        AddRemotePlayer(Sourceport, Right(CleanName, CleanName.Length - 1))
                        ' Relay IDs are above 100000, and direct clients use TCP ports, which
                        ' cannot exceed 65535, so this split tells the two apart.
                        If CLng(Sourceport) > 100000 Then
                            Console.WriteLine(GetRemotePlayer(Sourceport) & " joined via proxy")
                        Else
                            Console.WriteLine(GetRemotePlayer(Sourceport) & " joined via direct connect")
                        End If
                        ' A player who joins mid-game is sent the current status right away, over
                        ' their socket or through the relay.
                        If GameSession IsNot Nothing Then
                            If Not wsk Is Nothing Then
                                wsk.Send(System.Text.Encoding.ASCII.GetBytes(GameSession.GameStatus() & vbCrLf))
                            Else
                                If CLng(Sourceport) > 100000 Then ProxyConnector.Send("<packet><to>" & Sourceport & "</to><payload>" & GameSession.GameStatus() & vbCrLf & "</payload></packet>")
                            End If
                        End If
                    Else 'Interpret incoming data as an in-progress name enty
                        ' A name without its line break yet is stored behind the ChrW(31) marker,
                        ' which sends the next payload to the branch that continues the name.
                        AddRemotePlayer(Sourceport, ChrW(31) & Right(Payload, Payload.Length - 1))
                    End If
                Else 'interpret incoming data as an un-started name, just the 'P' comes though.
                    AddRemotePlayer(Sourceport, ChrW(31))
                End If
            Else 'interpret incoming data as the initial composition of a name.
                ' Any other first input only asks for a name; the sender stays unregistered.
                If Not wsk Is Nothing Then
                    wsk.Send(System.Text.Encoding.ASCII.GetBytes("send player name" & vbCrLf))
                Else
                    If CLng(Sourceport) > 100000 Then ProxyConnector.Send("<packet><to>" & Sourceport & "</to><payload>send player name" & vbCrLf & "</payload></packet>")
                End If
            End If
        ElseIf Left(GetRemotePlayer(Sourceport), 1) = ChrW(31) Then
            ' The collected name still carries its ChrW(31) marker, so that character counts
            ' toward the 25-character limit.
            Dim CollectedName As String = PlayerNamePart(GetRemotePlayer(Sourceport))
            CollectedName &= Payload
            ' Past 25 characters the name is cleaned and cut to 25 characters, whether or not a
            ' line break arrived.
            If CollectedName.Length > 25 Then
                CollectedName = Replace(CollectedName, vbLf, "")
                CollectedName = Replace(CollectedName, vbCr, "")
                CollectedName = Replace(CollectedName, ChrW(27), "")
                CollectedName = Replace(CollectedName, ChrW(31), "")
                CollectedName = Replace(CollectedName, "\", "")
                AddRemotePlayer(Sourceport, Left(CollectedName, 25))
                If CLng(Sourceport) > 100000 Then
                    Console.WriteLine(GetRemotePlayer(Sourceport) & " joined via proxy")
                Else
                    Console.WriteLine(GetRemotePlayer(Sourceport) & " joined via direct connect")
                End If
            ElseIf InStr(CollectedName, vbCrLf) > 0 Then
                ' Keeps only the text before the first line break. For example, the marker plus
                ' "Al", followed by "ice" and CRLF, gives the marker plus "Alice", which is
                ' cleaned to "Alice".
                CollectedName = Left(CollectedName, InStr(CollectedName, vbCrLf) - 1)
                CollectedName = Replace(CollectedName, vbLf, "")
                CollectedName = Replace(CollectedName, vbCr, "")
                CollectedName = Replace(CollectedName, ChrW(27), "")
                CollectedName = Replace(CollectedName, ChrW(31), "")
                CollectedName = Replace(CollectedName, "\", "")
                AddRemotePlayer(Sourceport, CollectedName)
                If CLng(Sourceport) > 100000 Then
                    Console.WriteLine(GetRemotePlayer(Sourceport) & " joined via proxy")
                Else
                    Console.WriteLine(GetRemotePlayer(Sourceport) & " joined via direct connect")
                End If
            Else
                ' Still incomplete: the entry is stored again with its marker, so the player stays
                ' in name entry.
                AddRemotePlayer(Sourceport, CollectedName)
            End If
            ' The status is sent only once the name is complete, that is, once the marker is gone.
            If Left(GetRemotePlayer(Sourceport), 1) <> ChrW(31) Then
                If GameSession IsNot Nothing Then
                    If Not wsk Is Nothing Then
                        wsk.Send(System.Text.Encoding.ASCII.GetBytes(GameSession.GameStatus() & vbCrLf))
                    Else
                        If CLng(Sourceport) > 100000 Then ProxyConnector.Send("<packet><to>" & Sourceport & "</to><payload>" & GameSession.GameStatus() & vbCrLf & "</payload></packet>")
                    End If
                End If
            End If
        ElseIf Payload.ToLower = "x" Then
            If Not wsk Is Nothing Then
                wsk.Send(ChrW(27) & "[2J" & ChrW(27) & "[f" _
                   & "Goodbye!" & vbCrLf)
                wsk.Close()
            Else
                If CLng(Sourceport) > 100000 Then ProxyConnector.Send("<packet><to>" & Sourceport & "</to><payload>" & ChrW(27) & "[2J" & ChrW(27) & "[f" _
                & "Goodbye!" & vbCrLf & "</payload></packet>")
            End If

        Else
            InputManage(Payload, Sourceport, False)
        End If

    End Sub

    ''' <summary>
    ''' Linear search by the number after the last dot. An unknown index returns the "Server.0"
    ''' sentinel, never Nothing, which callers rely on.
    ''' </summary>
    Private Function GetRemotePlayer(ByVal IndexNumber As Integer) As String
        For Counter = 0 To UBound(RemotePlayers)
            If CLng(PlayerIndexPart(RemotePlayers(Counter))) = IndexNumber Then
                Return RemotePlayers(Counter)
            End If
        Next
        Return RemotePlayers(0)
    End Function

    ''' <summary>
    ''' Any earlier entry for the same index is removed first (the search starts at 1, so the
    ''' sentinel is skipped), and the new "Name.Index" goes at the end. Re-registering therefore
    ''' replaces the entry and moves it to the end.
    ''' </summary>
    Private Sub AddRemotePlayer(ByVal IndexNumber As Integer, ByVal PlayerName As String)
        Dim PreviousAdd As Integer = 0
        For I = 1 To UBound(RemotePlayers)
            If CLng(PlayerIndexPart(RemotePlayers(I))) = IndexNumber Then
                PreviousAdd = I
                Exit For
            End If
        Next
        If PreviousAdd <> 0 Then RemoveAt(RemotePlayers, PreviousAdd)
        ReDim Preserve RemotePlayers(UBound(RemotePlayers) + 1)
        RemotePlayers(UBound(RemotePlayers)) = PlayerName & "." & IndexNumber
    End Sub

    Private Function PlayerIndexPart(ByVal Entry As String) As String
        ' Uses the last dot, so names that contain dots still parse. "J.R.Bob.5123" yields "5123".
        Return Entry.Substring(Entry.LastIndexOf("."c) + 1)
    End Function

    Private Function PlayerNamePart(ByVal Entry As String) As String
        Dim DotPosition As Integer = Entry.LastIndexOf("."c)
        ' A string with no dot is returned whole as the name.
        If DotPosition < 0 Then Return Entry
        Return Entry.Substring(0, DotPosition)
    End Function

    Private Function Base3Number(ByVal Number As String) As Integer
        ' Reads two digit characters as a base-3 pair. For example, "12" gives 1*3 + 2 = 5.
        Return CInt(Mid(Number, 1, 1)) * 3 + CInt(Mid(Number, 2, 1))
    End Function
#End Region

#Region "Handle Client Disconnects"
    Private Sub ClientPool_Disconnected(ByVal sender As Object, ByVal e As System.EventArgs) Handles ClientPool.Disconnected
        ' A direct player whose port no socket in the pool has any more has left. Relay IDs (above
        ' 100000) never match a socket and stay.
        For I = UBound(RemotePlayers) To 1 Step -1
            ' The loop runs from the end down to 1 so that RemoveAt shifting later entries cannot
            ' skip any, and the sentinel in slot 0 is never touched.
            Dim RegPlayer As Integer = CLng(PlayerIndexPart(RemotePlayers(I)))
            For Each wsk As Winsock In ClientPool.Values
                If wsk.RemotePort = RegPlayer Then
                    RegPlayer = 0
                    Exit For
                End If
            Next
            ' RegPlayer was set to 0 if a pool socket still has that port, so only direct players
            ' with no matching socket are removed.
            If RegPlayer > 0 And RegPlayer <= 100000 Then
                Console.WriteLine(GetRemotePlayer(RegPlayer) & " disconnected.")
                RemoveAt(RemotePlayers, I)
            End If
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Picks a speed value that tends to rise as the remaining minutes fall. The tier depends on
    ''' GameLengthMinutes (30 and up, 15 and up, 10 and up) and on MinutesLeft, and each tier draws
    ''' from a small set of values between 80 and 200. Without a session, or with a game under 10
    ''' minutes, it returns 100. For example, a 30-minute game with 7 minutes left picks one of 100,
    ''' 125, 150 or 175.
    ''' </summary>
    Private Function PickSpeed() As Integer
        Dim Returnvalue As Integer = 100
        If GameSession IsNot Nothing Then
            ' Remaining minutes come from the first word of SecondsToMinutes' text, the same way
            ' NewGame derives GameLengthMinutes.
            Dim MinutesLeft As Integer = CLng(Split(SecondsToMinutes(GameSession.GameEndTime - GetEpochTime), " ")(0).Trim)
            If GameLengthMinutes >= 30 Then
                If MinutesLeft >= 20 Then
                    Select Case GetRandom(0, 5)
                        Case 0, 1
                            ' A nested draw splits this result between 90 and 80; any other result
                            ' leaves the default of 100.
                            Select Case GetRandom(0, 2)
                                Case 0
                                    Returnvalue = 90
                                Case 1
                                    Returnvalue = 80
                            End Select
                        Case 2, 3
                            Returnvalue = 100
                        Case 4
                            Returnvalue = 125
                    End Select
                ElseIf MinutesLeft >= 10 Then
                    Select Case GetRandom(0, 5)
                        Case 0
                            Select Case GetRandom(0, 2)
                                Case 0
                                    Returnvalue = 90
                                Case 1
                                    Returnvalue = 80
                            End Select
                        Case 1
                            Returnvalue = 100
                        Case 2, 3
                            Returnvalue = 125
                        Case 4
                            Returnvalue = 150
                    End Select
                ElseIf MinutesLeft >= 5 Then
                    Select Case GetRandom(0, 5)

                        Case 0
                            Returnvalue = 100
                        Case 1, 2
                            Returnvalue = 125
                        Case 3
                            Returnvalue = 150
                        Case 4
                            Returnvalue = 175
                    End Select
                Else
                    Select Case GetRandom(0, 5)

                        Case 0
                            Returnvalue = 125
                        Case 1
                            Returnvalue = 150
                        Case 2, 3
                            Returnvalue = 175
                        Case 4
                            Returnvalue = 200
                    End Select

                End If
            ElseIf GameLengthMinutes >= 15 Then
                If MinutesLeft >= 10 Then
                    Select Case GetRandom(0, 5)
                        Case 0
                            Select Case GetRandom(0, 2)
                                Case 0
                                    Returnvalue = 90
                                Case 1
                                    Returnvalue = 80
                            End Select
                        Case 1, 2
                            Returnvalue = 100
                        Case 3, 4
                            Returnvalue = 150
                    End Select
                ElseIf MinutesLeft >= 5 Then
                    Select Case GetRandom(0, 5)

                        Case 0
                            Returnvalue = 100
                        Case 1, 2
                            Returnvalue = 125
                        Case 3
                            Returnvalue = 150
                        Case 4
                            Returnvalue = 175
                    End Select
                Else
                    Select Case GetRandom(0, 5)
                        Case 0
                            Returnvalue = 125
                        Case 1
                            Returnvalue = 150
                        Case 2, 3
                            Returnvalue = 175
                        Case 4
                            Returnvalue = 200
                    End Select

                End If
            ElseIf GameLengthMinutes >= 10 Then
                ' A 10- to 14-minute game has only two tiers, split at 5 minutes left.
                If MinutesLeft >= 5 Then
                    Select Case GetRandom(0, 5)
                        Case 0
                            Returnvalue = 100
                        Case 1, 2
                            Returnvalue = 150
                        Case 3, 4
                            Returnvalue = 175
                    End Select
                Else
                    Select Case GetRandom(0, 5)
                        Case 0
                            Returnvalue = 125
                        Case 1
                            Returnvalue = 150
                        Case 2, 3
                            Returnvalue = 175
                        Case 4
                            Returnvalue = 200
                    End Select
                End If
            End If
        End If
        Return Returnvalue
    End Function

End Module
