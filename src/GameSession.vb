Public Class GameSession
    'Rooms(), RedRooms() etc. are the sets of 24 rooms. 
    '- Note:   BlueRooms is a reference to the array of 24 rooms which appear BLUE on the player's screen. 
    '          This is useful mainly during the red probe phase, where you need to temporarily control the ROOM COLOUR that each
    '          PlayerColor "sees", as opposed to what room colour it actually is.
    '- Note2: This is why there are 5 arrays (i.e. not 4) - you need the extra array "Room()" to use the replace process
    '         during setup, which rebalances the room possitivity.

    Private Room(23) As Rooms
    ''' <summary>
    ''' Each array is indexed 0 to 23 by GetRoomIndex, and all of them keep the same room at the
    ''' same index.
    ''' </summary>
    Private BlueRooms(23) As Rooms
    Private RedRooms(23) As Rooms
    Private GreenRooms(23) As Rooms
    Private YellowRooms(23) As Rooms

    'Sectors 
    Public RedSectorShutdown As Boolean
    Public YellowSectorShutdown As Boolean
    Public GreenSectorShutdown As Boolean
    Public BlueSectorShutdown As Boolean

    'Virus death codes
    Private VirusDeathCode() As String = {"0", "1", "2", "R"}

    'Also public
    Public Players() As PlayerData
    Public WhosTurn As Integer
    Public GameStartTime As Long

    Public GameEndTime As Long

    Public VirusRoom As Integer

    Public JumpyVirus As Boolean = False

    Public Sub New(ByVal PlayerList() As String, ByVal Difficulty As Integer, ByVal Slacktime As Boolean)
        Randomize(GetEpochTime() + Timer)   'Randomize.. 
        GameStartTime = GetEpochTime()

        ' Maps 3, 4 and 5 onto 0, 1 and 2.
        If Difficulty > 2 Then Difficulty -= 3  'Only want 0,1,2 here, Slacktime will add 2,3,4

        ' With more than four players, or a difficulty outside 0 to 5, no case matches and
        ' GameEndTime stays 0. For example, Intermediate with three players and Slacktime adds 60
        ' * (20 + 5) = 1500 to the start time.
        Select Case Difficulty
            Case 0  'novice
                Select Case UBound(PlayerList)
                    Case 0 : GameEndTime = GetEpochTime() + (60 * (20 + IIf(Slacktime, 5, 0)))
                    Case 1 : GameEndTime = GetEpochTime() + (60 * (25 + IIf(Slacktime, 5, 0)))
                    Case 2 : GameEndTime = GetEpochTime() + (60 * (30 + IIf(Slacktime, 5, 0)))
                    Case 3 : GameEndTime = GetEpochTime() + 35 * 60
                End Select

            Case 1 'Intermediate
                Select Case UBound(PlayerList)
                    Case 0 : GameEndTime = GetEpochTime() + (60 * (15 + IIf(Slacktime, 5, 0)))
                    Case 1 : GameEndTime = GetEpochTime() + (60 * (15 + IIf(Slacktime, 5, 0)))
                    Case 2 : GameEndTime = GetEpochTime() + (60 * (20 + IIf(Slacktime, 5, 0)))
                    Case 3 : GameEndTime = GetEpochTime() + (60 * (25 + IIf(Slacktime, 5, 0)))
                End Select

            Case 2  'Expert
                Select Case UBound(PlayerList)
                    Case 0 : GameEndTime = GetEpochTime() + (60 * (10 + IIf(Slacktime, 5, 0)))
                    Case 1 : GameEndTime = GetEpochTime() + (60 * (10 + IIf(Slacktime, 5, 0)))
                    Case 2 : GameEndTime = GetEpochTime() + (60 * (15 + IIf(Slacktime, 5, 0)))
                    Case 3 : GameEndTime = GetEpochTime() + (60 * (15 + IIf(Slacktime, 5, 0)))
                End Select
        End Select

        Dim i As Integer

        RedSectorShutdown = False
        YellowSectorShutdown = False
        GreenSectorShutdown = False
        BlueSectorShutdown = False

        'Add the players
        ReDim Players((PlayerList.Count * 2) - 1)
        i = 0
        For x As Integer = 0 To UBound(Players) Step 2
            'Add player and probe
            Select Case Left(PlayerList(i).ToLower, 3)
                Case "red"
                    Players(x).Color = Colors.Red
                    Players(x + 1).Color = Colors.Red
                    Players(x + 1).IsProbe = True
                Case "yel"
                    Players(x).Color = Colors.Yellow
                    Players(x + 1).Color = Colors.Yellow
                    Players(x + 1).IsProbe = True
                Case "gre"
                    Players(x).Color = Colors.Green
                    Players(x + 1).Color = Colors.Green
                    Players(x + 1).IsProbe = True
                Case "blu"
                    Players(x).Color = Colors.Blue
                    Players(x + 1).Color = Colors.Blue
                    Players(x + 1).IsProbe = True
            End Select
            Players(x).SecretCode = Right(PlayerList(i), 2)
            Players(x + 1).SecretCode = Right(PlayerList(i), 2)

            Players(x).LastCheckedRoom = 25
            Players(x + 1).LastCheckedRoom = 25
            i += 1
        Next

        'Add rooms
        AddRoom(0, "000", Colors.Green, Colors.Red)
        AddRoom(1, "001", Colors.Blue, Colors.Red)
        AddRoom(2, "002", Colors.Blue, Colors.Red)
        AddRoom(3, "010", Colors.Green, Colors.Red)
        AddRoom(4, "011", Colors.Yellow, Colors.Red)
        AddRoom(5, "012", Colors.Green, Colors.Red)
        AddRoom(6, "020", Colors.Green, Colors.Blue)
        AddRoom(7, "021", Colors.Red, Colors.Blue)
        AddRoom(8, "022", Colors.Yellow, Colors.Blue)
        AddRoom(9, "100", Colors.Green, Colors.Blue)
        AddRoom(10, "101", Colors.Red, Colors.Blue)    'ROBOFAB
        AddRoom(11, "102", Colors.Green, Colors.Blue)
        AddRoom(12, "110", Colors.Green, Colors.Green)
        AddRoom(13, "111", Colors.Blue, Colors.Green)
        AddRoom(14, "112", Colors.Yellow, Colors.Green)
        AddRoom(15, "120", Colors.Green, Colors.Green)
        AddRoom(16, "121", Colors.Yellow, Colors.Green)
        AddRoom(17, "122", Colors.Green, Colors.Green)
        AddRoom(18, "200", Colors.Green, Colors.Yellow)
        AddRoom(19, "201", Colors.Red, Colors.Yellow)
        AddRoom(20, "202", Colors.Blue, Colors.Yellow)
        AddRoom(21, "210", Colors.Green, Colors.Yellow)
        AddRoom(22, "211", Colors.Red, Colors.Yellow)
        AddRoom(23, "212", Colors.Green, Colors.Yellow)

        'Positive/Negative rooms
        Dim BlueCount As Integer = 0    'Used while allocating positive/negative rooms
        Dim RedCount As Integer = 0
        Dim YellowCount As Integer = 0

        Dim RoomArray As Integer

        ReDim BlueRooms(23)
        ReDim RedRooms(23)
        ReDim GreenRooms(23)
        ReDim YellowRooms(23)


        For RoomArray = 0 To 4  'The first 4 passes each fill one of the room arrays.
            ShuffleRooms(Room)

            For x As Integer = 0 To 23
                Select Case Room(x).Color
                    Case Colors.Blue
                        BlueCount += 1
                        ' Blue, Red and Yellow each have exactly four rooms, so the first three in
                        ' shuffled order become positive and one random room of each colour stays
                        ' negative.
                        If BlueCount <= 3 Then
                            Room(x).IsPositive = True
                        Else
                            Room(x).IsPositive = False
                        End If
                    Case Colors.Red
                        RedCount += 1
                        If RedCount <= 3 Then
                            Room(x).IsPositive = True
                        Else
                            Room(x).IsPositive = False
                        End If
                    Case Colors.Green
                        ' Green is set True on every pass, and this also clears the four green
                        ' negatives left from the previous pass.
                        Room(x).IsPositive = True
                    Case Colors.Yellow
                        YellowCount += 1
                        If YellowCount <= 3 Then
                            Room(x).IsPositive = True
                        Else
                            Room(x).IsPositive = False
                        End If
                End Select

            Next
            ' UnShuffleRooms must follow every shuffle. It puts each room back at
            ' GetRoomIndex(Number), so Room(i) is again room i, and the copies and index lookups
            ' below depend on that.
            UnShuffleRooms(Room)

            ' Each block makes one of the three green rooms in one sector negative. Each array
            ' therefore ends with eight positive green rooms, two per sector.
            Select Case GetRandom(0, 3)
                Case 0 : Room(GetRoomIndex("000")).IsPositive = False
                Case 1 : Room(GetRoomIndex("010")).IsPositive = False
                Case 2 : Room(GetRoomIndex("012")).IsPositive = False
            End Select

            Select Case GetRandom(0, 3)
                Case 0 : Room(GetRoomIndex("200")).IsPositive = False
                Case 1 : Room(GetRoomIndex("210")).IsPositive = False
                Case 2 : Room(GetRoomIndex("212")).IsPositive = False
            End Select

            Select Case GetRandom(0, 3)
                Case 0 : Room(GetRoomIndex("110")).IsPositive = False
                Case 1 : Room(GetRoomIndex("120")).IsPositive = False
                Case 2 : Room(GetRoomIndex("122")).IsPositive = False
            End Select

            Select Case GetRandom(0, 3)
                Case 0 : Room(GetRoomIndex("020")).IsPositive = False
                Case 1 : Room(GetRoomIndex("100")).IsPositive = False
                Case 2 : Room(GetRoomIndex("102")).IsPositive = False
            End Select

            ' Rooms is a structure, so CopyTo copies values and the four arrays can change
            ' independently. The fifth pass is not copied; its result stays in Room, which
            ' VirusJump reads only for Sector.
            Select Case RoomArray
                Case 0 : Room.CopyTo(GreenRooms, 0)
                Case 1 : Room.CopyTo(RedRooms, 0)
                Case 2 : Room.CopyTo(BlueRooms, 0)
                Case 3 : Room.CopyTo(YellowRooms, 0)
            End Select

            'Clear the counters after each round of shuffling
            BlueCount = 0
            RedCount = 0
            YellowCount = 0
        Next

        'Move the virus to a random room
        VirusRoom = GetRandom(0, 24)
        ' HasVirus is kept separately in each array, so the virus must be set at the same index in
        ' all four views. Room() never carries it.
        YellowRooms(VirusRoom).HasVirus = True
        BlueRooms(VirusRoom).HasVirus = True
        GreenRooms(VirusRoom).HasVirus = True
        RedRooms(VirusRoom).HasVirus = True
        'A good place to set up this array too
        ShuffleCode(VirusDeathCode)

        'Whose turn is it?  Randomly pick the player index
        WhosTurn = GetRandom(0, Players.Count)
        'Modify value of WhosTurn, to ensure that it is an "even" number.  (Keep odd/even indexes synchronised)
        If (WhosTurn + 1) Mod 2 = 0 Then WhosTurn -= 1

    End Sub

    Private Sub AddRoom(ByVal RoomIndex As Integer, ByVal RoomNumber As String, ByVal RoomColor As Colors, ByVal SectorColor As Colors)
        Room(RoomIndex).Number = RoomNumber
        Room(RoomIndex).Color = RoomColor
        Room(RoomIndex).Sector = SectorColor
    End Sub

    Private Sub ShuffleRooms(ByRef shuffleArray() As Rooms)
        Dim randomNumber As Integer
        Dim i As Integer
        Dim temp As Rooms

        For i = 0 To shuffleArray.Length - 1
            ' GetRandom's one generator serves the constructor's five passes, so they do not
            ' reseed alike.
            randomNumber = GetRandom(i, shuffleArray.Length)
            temp = shuffleArray(i)
            shuffleArray(i) = shuffleArray(randomNumber)
            shuffleArray(randomNumber) = temp
        Next i
    End Sub

    Private Sub UnShuffleRooms(ByRef UnShuffleArray() As Rooms)
        'Create an array of temp rooms
        Dim TempArray(23) As Rooms
        'Copy the array
        UnShuffleArray.CopyTo(TempArray, 0)
        'Loop through the temp array
        For x As Integer = 0 To 23
            'Position UnShuffleArray to return it's rooms to the original order
            UnShuffleArray(GetRoomIndex(TempArray(x).Number)) = TempArray(x)
        Next

    End Sub

    Private Sub ShuffleCode(ByRef shuffleArray() As String)
        ' Used to randomly shuffle the array shuffleArray

        ' Initialize a random number generators.
        Dim r As Random = New Random
        Dim randomNumber As Integer
        Dim i As Integer
        Dim temp As String


        For i = 0 To shuffleArray.Length - 1
            ' For each spot in the array, pick
            ' a random item to swap into that spot.
            randomNumber = r.Next(i, shuffleArray.Length)
            temp = shuffleArray(i)
            shuffleArray(i) = shuffleArray(randomNumber)
            shuffleArray(randomNumber) = temp
        Next i

    End Sub

    Public Function GetRoomIndex(ByVal Roomnumber As String) As Integer
        'the roomnumber represents the rooms index via this formula:
        'X*9 + Y*3 + Z, where XYZ is the roomnumber eg. "212" => (2*9)+(1*3)+(2)
        Return CLng(Mid(Roomnumber, 1, 1) * 9) + CLng(Mid(Roomnumber, 2, 1) * 3) + CLng(Mid(Roomnumber, 3, 1))
    End Function

    ''' <summary>
    ''' -1 means the current turn. Any other value must be a valid Players index.
    ''' </summary>
    Public ReadOnly Property GetPlayerTurn(Optional ByVal IndexOverride As Integer = -1) As String
        Get
            Dim PlayerIndex As Integer
            If IndexOverride = -1 Then       'Automatic 
                PlayerIndex = WhosTurn
            Else
                PlayerIndex = IndexOverride
            End If
            Select Case Players(PlayerIndex).Color
                Case Colors.Red : Return "Red" & IIf(Players(PlayerIndex).IsProbe, " probe", "")
                Case Colors.Green : Return "Green" & IIf(Players(PlayerIndex).IsProbe, " probe", "")
                Case Colors.Blue : Return "Blue" & IIf(Players(PlayerIndex).IsProbe, " probe", "")
                Case Colors.Yellow : Return "Yellow" & IIf(Players(PlayerIndex).IsProbe, " probe", "")
            End Select
        End Get
    End Property

    Public ReadOnly Property GetPlayerTurnSML(Optional ByVal IndexOverride As Integer = -1) As String
        Get
            Dim PlayerIndex As Integer
            If IndexOverride = -1 Then       'Automatic 
                PlayerIndex = WhosTurn
            Else
                PlayerIndex = IndexOverride
            End If
            Select Case Players(PlayerIndex).Color
                'NB: This function returns the colour code for the client, which has EXTRA code. On the CLIENT the "RED" colour is
                'either RED or BLUE, depending on what SData actually says.  The client therefore has to accept special color codes.
                Case Colors.Red : Return "RED" & IIf(Players(PlayerIndex).IsProbe, "|VIRUS_PROBE", "")
                Case Colors.Green : Return "GREEN" & IIf(Players(PlayerIndex).IsProbe, "|VIRUS_PROBE", "")
                Case Colors.Blue : Return "BLUE" & IIf(Players(PlayerIndex).IsProbe, "|VIRUS_PROBE", "")
                Case Colors.Yellow : Return "YELLOW" & IIf(Players(PlayerIndex).IsProbe, "|VIRUS_PROBE", "")
            End Select
        End Get
    End Property

    Public ReadOnly Property GetPlayerTurnSML_BSAT(Optional ByVal IndexOverride As Integer = -1) As String
        Get
            Dim PlayerIndex As Integer
            If IndexOverride = -1 Then       'Automatic 
                PlayerIndex = WhosTurn
            Else
                PlayerIndex = IndexOverride
            End If
            Select Case Players(PlayerIndex).Color
                'Same as above, except it specifically returns the Blue Red Green Yellow that the servers actually PLAYING.
                Case Colors.Red : Return "RED" & IIf(Players(PlayerIndex).IsProbe, "|BSAT_PROBE", "")
                Case Colors.Green : Return "GREEN" & IIf(Players(PlayerIndex).IsProbe, "|BSAT_PROBE", "")
                Case Colors.Blue : Return "BLUE" & IIf(Players(PlayerIndex).IsProbe, "|BSAT_PROBE", "")
                Case Colors.Yellow : Return "YELLOW" & IIf(Players(PlayerIndex).IsProbe, "|BSAT_PROBE", "")
            End Select
        End Get
    End Property


    Public ReadOnly Property GetPlayerIndex(ByVal PlayerColor As Colors, ByVal IsProbe As Boolean) As Integer
        Get
            For x As Integer = 0 To UBound(Players)
                If Players(x).Color = PlayerColor And Players(x).IsProbe = IsProbe Then
                    'Favorable assumption.   If there is a probe found, we want the probe PlayerIndex, not the over-ridden player.
                    If Players(x).IsProbe And IsProbe = True Then
                        ' x - 1 is the owning player. A probe query returns -1 while the owner's
                        ' ProbeFound is False.
                        If Players(x - 1).ProbeFound = False Then
                            'If the probe is trapped, and the player enters the room, we want them
                            'to "detect" the Robotic  Therefore, return "-1"
                            Return -1
                        Else
                            Return x
                        End If
                    Else
                        Return x
                    End If

                End If
            Next
            Return -1
        End Get
    End Property

    ''' <summary>
    ''' Each colour reads its own array, so positivity differs between players while the virus index
    ''' is shared. The result is a copy, so changing it does not change the stored room.
    ''' </summary>
    Public ReadOnly Property GetRoom(ByVal Roomnumber As String, ByVal PlayerColor As Colors) As Rooms
        Get
            Select Case PlayerColor
                Case Colors.Red : Return RedRooms(GetRoomIndex(Roomnumber))
                Case Colors.Blue : Return BlueRooms(GetRoomIndex(Roomnumber))
                Case Colors.Yellow : Return YellowRooms(GetRoomIndex(Roomnumber))
                Case Colors.Green : Return GreenRooms(GetRoomIndex(Roomnumber))
            End Select
        End Get
    End Property

    Public ReadOnly Property GetRoom(ByVal RoomIndex As Integer, ByVal PlayerColor As Colors) As Rooms
        Get
            Select Case PlayerColor
                Case Colors.Red : Return RedRooms(RoomIndex)
                Case Colors.Blue : Return BlueRooms(RoomIndex)
                Case Colors.Yellow : Return YellowRooms(RoomIndex)
                Case Colors.Green : Return GreenRooms(RoomIndex)
            End Select
        End Get
    End Property

    Public Sub NextTurn()
        WhosTurn += 1
        If WhosTurn > UBound(Players) Then WhosTurn = 0
        If Players(WhosTurn).IsProbe Then
            ' For a probe, WhosTurn - 1 is always its owner. If the owner has not found the probe,
            ' the probe's turn is skipped and play passes to the next player, wrapping to 0.
            If Players(WhosTurn - 1).ProbeFound = False Then    'Stepped on the robotic operator..
                WhosTurn += 1
                If WhosTurn > UBound(Players) Then WhosTurn = 0
            End If
        End If
    End Sub

    Public Function GetRoomCode() As String
        'This is returned to the player on turn (i.e. can_move call)
        'It unlocks the client console to perform any actions available in the chamber

        'Find out if virus is present at the occupied ROBOT
        Dim OffsetPlayerNo As Integer
        Dim ActivePlayer As PlayerData

        ' A probe always sits at the odd index right after its owner, so a probe's turn uses the
        ' owner's room, colour and secret code.
        If Players(WhosTurn).IsProbe Then OffsetPlayerNo = WhosTurn - 1 Else OffsetPlayerNo = WhosTurn
        ActivePlayer = Players(OffsetPlayerNo)

        ' LastCheckedRoom starts at 25, which is outside 0 to 23, so it must hold a real room
        ' before this runs.
        If GetRoom(ActivePlayer.LastCheckedRoom, ActivePlayer.Color).HasVirus Then
            'Mark as Robot has found virus
            If Players(WhosTurn).IsProbe Then Players(WhosTurn - 1).FoundVirus = True Else Players(WhosTurn).FoundVirus = True
            Return Mid(ActivePlayer.SecretCode, 1, 1) & " " & Mid(ActivePlayer.SecretCode, 2, 1)
        Else   'virus not present
            Dim thecode As String = Mid(ActivePlayer.SecretCode, 1, 1) & " " & Mid(ActivePlayer.SecretCode, 2, 1)

            ' A two-digit decoy is drawn until it differs from the real spaced code. For example,
            ' code "12" is shown as "1 2", and a decoy could be "0 2".
            Do While thecode = Mid(ActivePlayer.SecretCode, 1, 1) & " " & Mid(ActivePlayer.SecretCode, 2, 1)
                thecode = GetRandom(0, 3).ToString.Trim & " " & GetRandom(0, 3).ToString.Trim
                'NB: Yes, there is a danger that you could randomly arrive at identical letters above.
            Loop

            Return thecode

        End If

    End Function

    Public Function GameStatus() As String
        ' Format: "Status: ", then for each player a colour letter, seven 0/1 flags (probe found,
        ' red, yellow and blue card, negatron, decoder, disruptor) and a space, then
        ' "T<end>:<now>". For example, a Red player who has found the probe and holds the decoder
        ' gives "R1000010 ".
        Dim output As String = "Status: "

        'Loop through the players, add one letter for each player
        For x As Integer = 0 To UBound(Players) Step 2
            Select Case Players(x).Color
                Case Colors.Red : output += "R"

                Case Colors.Yellow : output += "Y"

                Case Colors.Green : output += "G"

                Case Colors.Blue : output += "B"
            End Select
            'Probe
            If Players(x).ProbeFound Then output += "1" Else output += "0"
            'Red Card
            If Players(x).HasRedCard Then output += "1" Else output += "0"
            'Yellow Card
            If Players(x).HasYellowCard Then output += "1" Else output += "0"
            'Blue Card
            If Players(x).HasBlueCard Then output += "1" Else output += "0"
            'Negatron
            If Players(x).HasNegatron Then output += "1" Else output += "0"
            'Decoder
            If Players(x).HasDecoder Then output += "1" Else output += "0"
            'Disruptor
            If Players(x).HasDisruptor Then output += "1" Else output += "0"

            output += " "

        Next

        output += "T" & GameEndTime.ToString & ":" & GetEpochTime

        Return output

    End Function


    ''' <summary>
    ''' This needs the full colour name in any letter case, unlike the three-letter prefix used by
    ''' the constructor.
    ''' </summary>
    Public Function GetAPlayer(ByVal PlayerColor As String) As PlayerData
        'Returns the first player instance of the corresponding playercolor.

        Select Case PlayerColor.ToLower
            Case "red" : Return GetAPlayer(Colors.Red)
            Case "yellow" : Return GetAPlayer(Colors.Yellow)
            Case "green" : Return GetAPlayer(Colors.Green)
            Case "blue" : Return GetAPlayer(Colors.Blue)
            Case Else : Throw New Exception("GetAPlayer function error.  Bad check: " & PlayerColor)
        End Select
    End Function

    ''' <summary>
    ''' Only even indexes are searched, so this returns the player and never the probe. The result
    ''' is a copy.
    ''' </summary>
    Public Function GetAPlayer(ByVal PlayerColor As Colors) As PlayerData
        'Returns the first player instance of the corresponding playercolor.

        For x As Integer = 0 To UBound(Players) Step 2
            If Players(x).Color = PlayerColor Then
                Return Players(x)
            End If
        Next
        Throw New Exception("GetAPlayer function error.  Player not in game: " & PlayerColor.ToString)

    End Function

    Public Function GetPlayersRandomOrder() As PlayerData()

        'Create list to shuffle
        Dim listshufflePlayers(UBound(Players)) As PlayerData
        Players.CopyTo(listshufflePlayers, 0)   'Copy player list, so we don't destroy the playerturn order while shuffling
        ' The shuffled array mixes players and probes. Its entries are copies, so changes to them
        ' do not reach Players.
        ShufflePlayers(listshufflePlayers)

        Return listshufflePlayers

    End Function

    Private Sub ShufflePlayers(ByRef PlayerArray() As PlayerData)
        ' Used to randomly shuffle the array PlayerArray

        ' Initialize a random number generator.
        Dim r As Random = New Random
        Dim randomNumber As Integer
        Dim i As Integer
        Dim temp As PlayerData


        For i = 0 To PlayerArray.Length - 1
            ' For each spot in the array, pick
            ' a random item to swap into that spot.
            randomNumber = r.Next(i, PlayerArray.Length)
            temp = PlayerArray(i)
            PlayerArray(i) = PlayerArray(randomNumber)
            PlayerArray(randomNumber) = temp
        Next i

    End Sub

    ''' <summary>
    ''' Counts rooms of RoomColor in PlayerColor's view that are positive and in an open sector.
    ''' With no sector shut down this gives 3 for Blue, Red or Yellow and 8 for Green.
    ''' </summary>
    Public Function CountAvailableRooms(ByVal RoomColor As Colors, ByVal PlayerColor As Colors) As Integer
        Dim count As Integer = 0
        For i As Integer = 0 To 23
            If GetRoom(i, PlayerColor).Color = RoomColor Then
                Select Case GetRoom(i, PlayerColor).Sector
                    Case Colors.Red : If (RedSectorShutdown = False And GetRoom(i, PlayerColor).IsPositive = True) Then count += 1
                    Case Colors.Green : If (GreenSectorShutdown = False And GetRoom(i, PlayerColor).IsPositive = True) Then count += 1
                    Case Colors.Yellow : If (YellowSectorShutdown = False And GetRoom(i, PlayerColor).IsPositive = True) Then count += 1
                    Case Colors.Blue : If (BlueSectorShutdown = False And GetRoom(i, PlayerColor).IsPositive = True) Then count += 1
                End Select
            End If
        Next
        Return count
    End Function

    Public Function IsPlayerIn(ByVal PlayerColor As Colors) As Boolean
        For x As Integer = 0 To UBound(Players) Step 2
            If Players(x).Color = PlayerColor Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' VirusDeathCode is shuffled once in the constructor, so this is one of "0", "1", "2" or "R"
    ''' and stays fixed for the whole game.
    ''' </summary>
    Public ReadOnly Property VirusCode() As String
        Get
            Return VirusDeathCode(0)

        End Get

    End Property

    Public Sub VirusJump()

        Dim OldVirusRoom As Integer = VirusRoom
        Dim NewVirusRoom As Integer = 0
        Dim SuitableRoom As Boolean = False

        ' At least one sector must be open, or no room qualifies and this loop never ends. The new
        ' room always differs from the old one.
        Do While SuitableRoom = False
            NewVirusRoom = GetRandom(0, 24)
            If NewVirusRoom <> OldVirusRoom Then
                If Room(NewVirusRoom).Sector = Colors.Red And RedSectorShutdown = False Then SuitableRoom = True
                If Room(NewVirusRoom).Sector = Colors.Yellow And YellowSectorShutdown = False Then SuitableRoom = True
                If Room(NewVirusRoom).Sector = Colors.Green And GreenSectorShutdown = False Then SuitableRoom = True
                If Room(NewVirusRoom).Sector = Colors.Blue And BlueSectorShutdown = False Then SuitableRoom = True
            End If
        Loop

        VirusRoom = NewVirusRoom

        'Actually amend the virus position
        RedRooms(OldVirusRoom).HasVirus = False
        YellowRooms(OldVirusRoom).HasVirus = False
        GreenRooms(OldVirusRoom).HasVirus = False
        BlueRooms(OldVirusRoom).HasVirus = False

        RedRooms(VirusRoom).HasVirus = True
        YellowRooms(VirusRoom).HasVirus = True
        GreenRooms(VirusRoom).HasVirus = True
        BlueRooms(VirusRoom).HasVirus = True

    End Sub

    ''' <summary>
    ''' Red is 0, so it is the default colour of any unset PlayerData or Rooms.
    ''' </summary>
    Enum Colors
        Red
        Yellow
        Green
        Blue
    End Enum

    ''' <summary>
    ''' A structure, so edit entries through Players(index) and not through a local copy.
    ''' </summary>
    Structure PlayerData
        Dim Color As Colors
        Dim IsProbe As Boolean
        Dim ProbeFound As Boolean
        Dim HasRedCard As Boolean
        Dim HasBlueCard As Boolean
        Dim HasYellowCard As Boolean
        Dim HasDecoder As Boolean
        Dim HasNegatron As Boolean
        Dim HasDisruptor As Boolean
        Dim SecretCode As String
        Dim FoundVirus As Boolean
        Dim LastCheckedRoom As Integer
    End Structure

    ''' <summary>
    ''' A structure, so every assignment, CopyTo and GetRoom result is a copy.
    ''' </summary>
    Structure Rooms
        Dim Color As Colors
        Dim Number As String
        Dim Sector As Colors
        Dim IsPositive As Boolean
        Dim HasVirus As Boolean
    End Structure

End Class
