Partial Module main

    ''' <summary>
    ''' Handles a registered client's keys for the current phase, and the defence timeout (TimedOut
    ''' True, from the tick). Only the keys the phase takes are kept in GameInput; the phase acts once
    ''' it holds the keys it needs, and later keys of the same input are ignored.
    ''' </summary>
    Public Sub InputManage(ByVal Input As String, ByVal Sourceport As Integer, ByVal TimedOut As Boolean)
        ' The console's n clears the session before the skill prompt comes: as in the tick, the old
        ' game's phases from TurnStart on take no keys until then.
        If GameSession Is Nothing AndAlso GamePhase >= GamePhases.TurnStart Then Exit Sub
        For Each Key As Char In Input.ToLower.Replace(vbCr, "").Replace(vbLf, "")
            ' Digits are 0, 1 and 2 (base 3); shot keys add r, the fourth virus death code value.
            Dim KeysTaken As String = "012r", KeysNeeded As Integer = 1
            Select Case GamePhase
                Case GamePhases.Booted
                    KeysTaken = ""
                Case GamePhases.NewGame, GamePhases.RedCode, GamePhases.YellowCode, GamePhases.GreenCode, GamePhases.BlueCode
                    KeysTaken = "012" : KeysNeeded = 2
                Case GamePhases.WhichRoom, GamePhases.AttackVirus
                    KeysTaken = "012" : KeysNeeded = 3
                Case GamePhases.TurnStart
                    ' "p" asks for a colour key next: the probe of that colour is attacked.
                    KeysTaken = IIf(GameInput = "p", "rygb", "mrygbpv")
                    KeysNeeded = IIf(GameInput = "p" Or Key = "p"c, 2, 1)
                Case GamePhases.DefendFromVirus, GamePhases.DefendFromPlayer
                    KeysNeeded = PlayerShields
            End Select
            If GamePhase = GamePhases.NewGame AndAlso Key = "r"c Then
                EasterEggCount += 1
                If EasterEggCount = 3 Then
                    EasterEggActivated = True
                    OutSend("sml:VIRUS_HE_HE_HE" & vbCrLf)
                End If
            ElseIf InStr(KeysTaken, Key) > 0 Then
                GameInput &= Key
                If GameInput.Length >= KeysNeeded Then
                    PhaseInputComplete(Sourceport)
                    Exit Sub
                End If
            End If
        Next
        If TimedOut AndAlso (GamePhase = GamePhases.DefendFromVirus Or GamePhase = GamePhases.DefendFromPlayer) Then
            PhaseInputComplete(Sourceport)
        End If
    End Sub

    Private Sub PhaseInputComplete(ByVal Sourceport As Integer)
        Select Case GamePhase
            Case GamePhases.NewGame
                ' Skill levels 0 to 5; 6 to 8 ask again.
                Dim Skill As Integer = Base3Number(GameInput)
                If Skill <= 5 Then
                    GameDifficulty = Skill
                    ChangePhase(GamePhases.RedCode)
                Else
                    ChangePhase(GamePhases.NewGame)
                End If

            Case GamePhases.RedCode
                RedCode = GameInput
                NextCodePhase()
            Case GamePhases.YellowCode
                YellowCode = GameInput
                NextCodePhase()
            Case GamePhases.GreenCode
                GreenCode = GameInput
                NextCodePhase()
            Case GamePhases.BlueCode
                BlueCode = GameInput
                NextCodePhase()

            Case GamePhases.TurnStart
                Dim Owner As Integer = TurnOwner()
                If GameInput = "m" Then
                    ChangePhase(GamePhases.WhichRoom)
                ElseIf GameInput = "v" Then
                    With GameSession.Players(Owner)
                        If .FoundVirus And .HasRedCard And .HasYellowCard And .HasBlueCard Then
                            ChangePhase(GamePhases.AttackVirus)
                        Else
                            RefuseInput()
                        End If
                    End With
                Else
                    ' The colour keys r, y, g, b follow the order of the Colors enum.
                    Dim TargetColor As Global.OVEMU_Server.GameSession.Colors = InStr("rygb", Right(GameInput, 1)) - 1
                    Dim Target As Integer = GameSession.GetPlayerIndex(TargetColor, GameInput.Length = 2)
                    If Target = -1 OrElse TargetColor = GameSession.Players(Owner).Color Then
                        RefuseInput()
                    Else
                        AttackedPlayer = Target
                        ChangePhase(GamePhases.AttackPlayer)
                    End If
                End If

            Case GamePhases.WhichRoom
                Dim RoomIndex As Integer = GameSession.GetRoomIndex(GameInput)
                If RoomIndex > 23 Then
                    ChangePhase(GamePhases.WhichRoom)
                    Exit Sub
                End If
                Dim Owner As Integer = TurnOwner()
                Dim Room As Global.OVEMU_Server.GameSession.Rooms = GameSession.GetRoom(RoomIndex, GameSession.Players(Owner).Color)
                Dim SectorShutdown() As Boolean = {GameSession.RedSectorShutdown, GameSession.YellowSectorShutdown, GameSession.GreenSectorShutdown, GameSession.BlueSectorShutdown}
                If SectorShutdown(Room.Sector) Then
                    OutSend("sml:VIRUS_" & Room.Sector.ToString.ToUpper & "|VIRUS_SECTOR_SHUT_DOWN" & vbCrLf)
                    ChangePhase(GamePhases.WhichRoom)
                    Exit Sub
                End If
                GameSession.Players(Owner).LastCheckedRoom = RoomIndex
                OutSend(GameSession.GetRoomCode() & vbCrLf, False, Sourceport)
                If Not Room.IsPositive Then
                    ChangePhase(GamePhases.DefendFromVirus)
                    Exit Sub
                End If
                With GameSession.Players(Owner)
                    Select Case Room.Color
                        Case Global.OVEMU_Server.GameSession.Colors.Red : .HasRedCard = True
                        Case Global.OVEMU_Server.GameSession.Colors.Yellow : .HasYellowCard = True
                        Case Global.OVEMU_Server.GameSession.Colors.Blue : .HasBlueCard = True
                        Case Global.OVEMU_Server.GameSession.Colors.Green
                            If Not .HasDisruptor Then
                                .HasDisruptor = True
                            ElseIf Not .HasNegatron Then
                                .HasNegatron = True
                            Else
                                .HasDecoder = True
                            End If
                    End Select
                    ' Room 101 is the ROBOFAB, where a robot finds its probe.
                    If Room.Number = "101" And Not GameSession.Players(GameSession.WhosTurn).IsProbe Then .ProbeFound = True
                End With
                EndTurn()

            Case GamePhases.DefendFromVirus
                ShotCheck(GameSession.WhosTurn, Mid("012r", GetRandom(1, 5), 1))

            Case GamePhases.AttackPlayer
                PVPShot = GameInput
                ChangePhase(GamePhases.DefendFromPlayer)

            Case GamePhases.DefendFromPlayer
                ' Cleared before the check ends the turn: the next player may already be attacking.
                Dim Defender As Integer = AttackedPlayer, Shot As String = PVPShot
                AttackedPlayer = -1
                PVPShot = ""
                ShotCheck(Defender, Shot)

            Case GamePhases.AttackVirus
                If GameSession.GetRoomIndex(GameInput) = GameSession.VirusRoom Then
                    ChangePhase(GamePhases.AttackCode)
                Else
                    ' The virus has moved on.
                    GameSession.Players(TurnOwner()).FoundVirus = False
                    OutSend("sml:VIRUS_HA_HA_HA" & vbCrLf)
                    EndTurn()
                End If

            Case GamePhases.AttackCode
                If GameInput = GameSession.VirusCode.ToLower Then
                    OutSend("sml:STOP" & vbCrLf)
                    OutSend("sml:SND_EXPLOSION" & vbCrLf)
                    OutSend("sml:VIRUS_HELP_ME_HELP_ME|VIRUS_DESTROYED" & vbCrLf)
                    ChangePhase(GamePhases.Booted)
                Else
                    GameSession.VirusJump()
                    GameSession.Players(TurnOwner()).FoundVirus = False
                    ChangePhase(GamePhases.DefendFromVirus)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The code prompt after one is answered: the next colour in the order red, yellow, green, blue,
    ''' round to the current one, that has no code and fewer than two skips. When none is left the game
    ''' starts.
    ''' </summary>
    Private Sub NextCodePhase()
        Dim Codes() As String = {RedCode, YellowCode, GreenCode, BlueCode}
        Dim Skips() As Integer = {RedSkipped, YellowSkipped, GreenSkipped, BlueSkipped}
        Dim Current As Integer = GamePhase - GamePhases.RedCode
        For Offset = 1 To 4
            Dim Colour As Integer = (Current + Offset) Mod 4
            If Skips(Colour) < 2 And Codes(Colour).Length < 2 Then
                ChangePhase(GamePhases.RedCode + Colour)
                Exit Sub
            End If
        Next
        NewGame()
    End Sub

    ''' <summary>
    ''' The shot is blocked when it is among the shield keys typed. Otherwise a probe is destroyed, or a
    ''' player loses its red, yellow and blue cards. The turn ends either way.
    ''' </summary>
    Private Sub ShotCheck(ByVal Defender As Integer, ByVal Shot As String)
        If InStr(GameInput, Shot) = 0 Then
            If GameSession.Players(Defender).IsProbe Then
                GameSession.Players(Defender - 1).ProbeFound = False
                OutSend("sml:VIRUS_" & GameSession.Players(Defender).Color.ToString.ToUpper & "|VIRUS_PROBE|VIRUS_DESTROYED" & vbCrLf)
            Else
                GameSession.Players(Defender).HasRedCard = False
                GameSession.Players(Defender).HasYellowCard = False
                GameSession.Players(Defender).HasBlueCard = False
                OutSend("sml:SND_EXPLOSION" & vbCrLf)
            End If
        End If
        EndTurn()
    End Sub

    ''' <summary>The player entry that owns the robot on turn: a probe's owner sits just before it.</summary>
    Private Function TurnOwner() As Integer
        If GameSession.Players(GameSession.WhosTurn).IsProbe Then Return GameSession.WhosTurn - 1
        Return GameSession.WhosTurn
    End Function

    Private Sub EndTurn()
        If GameSession.JumpyVirus Then GameSession.VirusJump()
        GameSession.NextTurn()
        ChangePhase(GamePhases.TurnStart)
    End Sub

    Private Sub RefuseInput()
        OutSend("sml:VIRUS_YOU_FOOL" & vbCrLf)
        GameInput = ""
    End Sub

End Module
