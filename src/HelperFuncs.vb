' Utility routines for removing array elements in place, writing second counts as English
' durations, reading epoch seconds, drawing random integers, reading or rewriting the text between
' simple tags, and mapping a few numbers to upper-case words. The routines share no state; each
' random function keeps its own Static generator, which lives across calls. The tag routines
' search lower-cased copies so matching ignores case, then apply the positions found to the
' original text.
Option Explicit On

Module HelperFuncs
    Public Sub RemoveAt(Of T)(ByRef a() As T, ByVal index As Integer)
        ' Elements after index move down one slot, then the array shrinks by one. Example: UBound
        ' 4 and index 1 copy the three items at 2..4 to 1..3, then ReDim to UBound 3.
        System.Array.Copy(a, index + 1, a, index, UBound(a) - index)
        ReDim Preserve a(UBound(a) - 1)
    End Sub

    Public Sub RemoveTo(Of T)(ByRef a() As T, ByVal index As Integer)
        ' Drops elements 0 to index-1 and keeps the rest at the front. Example: UBound 4 and index
        ' 2 copy 4-(2-1)=3 items from 2..4 to 0..2, then ReDim to UBound 2.
        System.Array.Copy(a, index, a, 0, UBound(a) - (index - 1))
        ReDim Preserve a(UBound(a) - index)
    End Sub

    Public Function SecondsToMinutes(ByVal Seconds As Long) As String
        Dim NewText As String = ""
        ' Adding 59 before the floor division rounds up to whole minutes: 61 becomes 120, so "2
        ' minutes", and 0 becomes 59, so "0 minutes".
        Seconds = Seconds + 59
        Dim min As Long
        If Seconds >= 60 Then
            min = Int(Seconds / 60)
        Else
            min = 0
        End If
        If min > 0 Then
            NewText = min & " " & "minute" & IIf(min = 1, "", "s")
        Else
            NewText = "0 minutes"
        End If
        Return NewText
    End Function

    Public Function SecondsToText(ByVal Seconds As Long) As String
        Dim NewText As String = ""
        If Seconds <= 0 Then
            Return "0 seconds"
        End If
        Seconds = Fix(Seconds)
        Dim days As Long
        ' Each unit is taken from what is left after the larger units. Example: 90061 gives 1 day,
        ' remaining 3661 gives 1 hour, then 1 minute and 1 second.
        If Seconds >= 86400 Then
            days = Int(Seconds / 86400)
        Else
            days = 0
        End If
        Dim hours As Long
        If (Seconds - (days * 86400)) >= 3600 Then
            hours = Int((Seconds - (days * 86400)) / 3600)
        Else
            hours = 0
        End If
        Dim minutes As Long
        If (Seconds - (hours * 3600) - (days * 86400)) >= 60 Then
            minutes = Int((Seconds - (hours * 3600) - (days * 86400)) / 60)
        Else
            minutes = 0
        End If
        Seconds = Seconds - (minutes * 60) - (hours * 3600) - (days * 86400)
        ' Parts are prepended from smallest to largest, with a comma only when text already
        ' exists, and zero parts are left out, so 3600 gives "1 hour".
        If Seconds > 0 Then
            NewText = Seconds & " " & "second" & IIf(Seconds = 1, "", "s")
        End If
        If minutes > 0 Then
            Dim comma As Boolean
            Dim NewText2 As String
            comma = NewText <> ""
            NewText2 = minutes & " " & "minute" & IIf(minutes = 1, "", "s")
            If comma Then
                NewText2 = (NewText2 + ", ")
            End If
            NewText = (NewText2 + NewText)
        End If
        If hours > 0 Then
            Dim comma As Boolean
            Dim NewText2 As String
            comma = NewText <> ""
            NewText2 = hours & " " & "hour" & IIf(hours = 1, "", "s")
            If comma Then
                NewText2 = NewText2 + ", "
            End If
            NewText = NewText2 + NewText
        End If
        If days > 0 Then
            Dim comma As Boolean
            Dim NewText2 As String
            comma = NewText <> ""
            NewText2 = days & " " & "day" & IIf(days = 1, "", "s")
            If comma Then
                NewText2 = NewText2 + ", "
            End If
            NewText = NewText2 + NewText
        End If
        Return NewText
    End Function

    Public Function GetEpochTime() As Long
        ' Now is local time, so this counts local wall-clock seconds since 1970. The Double
        ' TotalSeconds is rounded to the nearest value on conversion to Long.
        Return (DateTime.Now - (New DateTime(1970, 1, 1))).TotalSeconds
    End Function

    Public Function GetRandom(ByVal Min As Integer, ByVal Max As Integer) As Integer
        ' Next excludes Max, and it throws if Min is greater than Max.
        Static Generator As System.Random = New System.Random()
        Return Generator.Next(Min, Max)
    End Function

    Private Function GenRandomInt(ByVal inMin As Integer, ByVal inMax As Integer) As Integer
        Static rg As New Random
        Dim temp As Integer
        ' Swapping the bounds lets callers pass them in either order. Both bounds are inclusive.
        If inMin > inMax Then
            temp = inMin
            inMin = inMax
            inMax = temp
        End If
        ' inMax + 1 would overflow at Int32.MaxValue, so the else branch shifts the range down by
        ' one and adds 1 back, which still yields inMin..inMax.
        If inMax < Int32.MaxValue Then
            GenRandomInt = rg.Next(inMin, inMax + 1)
        Else
            If inMin > Int32.MinValue Then
                GenRandomInt = rg.Next(inMin - 1, inMax) + 1
            Else
                ' When the range is the full Int32 range, four random bytes can give any value.
                Dim bts(3) As Byte
                rg.NextBytes(bts)
                GenRandomInt = BitConverter.ToInt32(bts, 0)
            End If
        End If
    End Function

    Public Function FindTagValue(ByVal SearchString As String, ByVal TagValue As String) As String
        Dim StartTag As String
        Dim EndTag As String
        StartTag = "<" & TagValue & ">"
        EndTag = "</" & TagValue & ">"
        Dim StartPos As Integer
        Dim TagLength As Integer
        StartPos = InStr(SearchString.ToLower, StartTag.ToLower, CompareMethod.Text)
        ' Without the opening tag there is no value.
        If StartPos = 0 Then Return ""
        ' Moves past "<tag>". Example: "<a>xy</a>" with tag "a" gives StartPos 4; the closing tag
        ' is at 6, so the length is 2 and the result is "xy".
        StartPos += TagValue.Length + 2
        ' With no closing tag InStr returns 0, so the length goes negative, Mid throws, and the
        ' Catch returns "".
        TagLength = InStr(SearchString.ToLower, EndTag.ToLower, CompareMethod.Text) - StartPos
        Try
            Return Mid(SearchString, StartPos, TagLength)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function SetTagValue(ByVal SearchString As String, ByVal TagValue As String, ByVal NewValue As String) As String
        Dim StartTag As String
        Dim EndTag As String
        StartTag = "<" & TagValue & ">"
        EndTag = "</" & TagValue & ">"
        Dim OrgStart As Integer
        Dim StartPos As Integer
        Dim TagLength As Integer
        OrgStart = InStr(SearchString.ToLower, StartTag.ToLower, CompareMethod.Text)
        ' Without an opening tag and a closing tag after it there is no element, and the text
        ' stays as it is.
        If OrgStart = 0 Then Return SearchString
        StartPos = InStr(OrgStart, SearchString.ToLower, EndTag.ToLower, CompareMethod.Text)
        If StartPos = 0 Then Return SearchString
        ' Moves to the first character after "</tag>". Example: "<a>x</a>z" has OrgStart 1 and the
        ' end tag at 5, so StartPos is 9, the tag is "<a>x</a>", and the tail is "z".
        StartPos += TagValue.Length + 3
        TagLength = StartPos - OrgStart
        Dim tag As String
        tag = Mid(SearchString, OrgStart, TagLength)
        Dim newtext As String
        newtext = ""
        ' If the element ends the string, StartPos is past the end and the tail stays empty.
        If (SearchString.Length > StartPos) Then
            newtext = Mid(SearchString, StartPos, SearchString.Length)
        End If
        Dim FinalText As String

        ' The tail after the element is cut off and then appended again. Replace is
        ' case-sensitive, but the element is cut from SearchString, so it matches. Identical
        ' copies before it are replaced too.
        FinalText = Left(SearchString, SearchString.Length - newtext.Length)
        ' The new tags use TagValue's own casing, not the casing found in the text.
        FinalText = Replace(FinalText, tag, (StartTag & NewValue & EndTag))

        Try
            Return FinalText + newtext
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function NumToText(num As String) As String
        ' CLng throws on text that is not numeric.
        Dim numeric As Long = CLng(num)
        Select Case numeric
            ' Only the listed values have words; any other value, including negatives, returns "".
            Case Is <= 20
                Select Case numeric
                    Case 0
                        Return "ZERO"
                    Case 1
                        Return "ONE"
                    Case 2
                        Return "TWO"
                    Case 3
                        Return "THREE"
                    Case 4
                        Return "FOUR"
                    Case 5
                        Return "FIVE"
                    Case 10
                        Return "TEN"
                    Case 15
                        Return "FIFTEEN"
                    Case 20
                        Return "TWENTY"
                    Case Else
                        Return ""
                End Select
            Case 25
                Return "TWENTY_FIVE"
            Case 30
                Return "THIRTY"
            Case 35
                Return "THIRTY_FIVE"
            Case Else
                Return ""
        End Select
    End Function

End Module
