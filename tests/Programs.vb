''' <summary>Collects the text that a stream (a program's output or a TCP connection) brings.</summary>
Public Class TextCollector
    Private ReadOnly Collected As New StringBuilder
    Public Ended As Boolean

    Public Sub New()
    End Sub

    Public Sub New(ByVal Source As Stream)
        Dim Worker As New Thread(
            Sub()
                Dim Buffer(4095) As Byte
                Try
                    Dim Count As Integer = Source.Read(Buffer, 0, Buffer.Length)
                    Do While Count > 0
                        Add(Encoding.ASCII.GetString(Buffer, 0, Count))
                        Count = Source.Read(Buffer, 0, Buffer.Length)
                    Loop
                Catch ex As IOException
                End Try
                Ended = True
            End Sub)
        Worker.IsBackground = True
        Worker.Start()
    End Sub

    Public Sub Add(ByVal More As String)
        SyncLock Collected
            Collected.Append(More)
        End SyncLock
    End Sub

    Public Sub Clear()
        SyncLock Collected
            Collected.Clear()
        End SyncLock
    End Sub

    Public ReadOnly Property Text As String
        Get
            SyncLock Collected
                Return Collected.ToString()
            End SyncLock
        End Get
    End Property

    Public Function Count(ByVal Expected As String) As Integer
        Return (Text.Length - Text.Replace(Expected, "").Length) \ Expected.Length
    End Function

    ''' <summary>Waits until Expected has come Times times, and fails the test if it does not.</summary>
    Public Sub Expect(ByVal Expected As String, Optional ByVal Seconds As Integer = 10, Optional ByVal Times As Integer = 1)
        Assert.True(WaitUntil(Function() Count(Expected) >= Times, Seconds), "Expected """ & Expected & """ in:" & vbLf & Text)
    End Sub

    ''' <summary>Waits until Condition holds or Seconds have passed, and tells whether it holds.</summary>
    Public Shared Function WaitUntil(ByVal Condition As Func(Of Boolean), ByVal Seconds As Integer) As Boolean
        Dim Deadline As Date = Now.AddSeconds(Seconds)
        Do Until Condition() Or Now > Deadline
            Thread.Sleep(50)
        Loop
        Return Condition()
    End Function
End Class

''' <summary>
''' A built program of this repository, started as the README says: under mono, and for the server in
''' a pseudo-terminal made by script, so that Console.ReadKey reads the keys written to it.
''' </summary>
Public Class RunningProgram
    Implements IDisposable
    Public ReadOnly Process As Process
    Public ReadOnly Console As TextCollector
    Private ReadOnly InTerminal As Boolean

    Public Sub New(ByVal ExeName As String, ByVal Arguments As String, Optional ByVal InTerminal As Boolean = True)
        Dim Command As String = "mono " & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ExeName) & " " & Arguments
        Me.InTerminal = InTerminal
        Dim Info As New ProcessStartInfo("script", "-qfc """ & Command & """ /dev/null")
        If Not InTerminal Then Info = New ProcessStartInfo("mono", Command.Substring(5))
        Info.UseShellExecute = False
        Info.RedirectStandardInput = True
        Info.RedirectStandardOutput = True
        Info.EnvironmentVariables("TERM") = "xterm"
        Process = Process.Start(Info)
        Console = New TextCollector(Process.StandardOutput.BaseStream)
    End Sub

    Public Shared Function Server(Optional ByVal Arguments As String = "") As RunningProgram
        Dim Started As New RunningProgram("OVEMUServer.exe", Arguments)
        Started.Console.Expect("press 'n' to start")
        Return Started
    End Function

    Public Sub Press(ByVal Key As String)
        Process.StandardInput.Write(Key)
        Process.StandardInput.Flush()
    End Sub

    ''' <summary>Ends the server with its own x key; anything still running is killed.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If InTerminal And Not Process.HasExited Then
            Press("x")
            Process.WaitForExit(5000)
        End If
        If Not Process.HasExited Then Process.Kill()
        Process.WaitForExit()
    End Sub
End Class

''' <summary>A player's TCP connection, to the server or to the relay stand-in.</summary>
Public Class Player
    Implements IDisposable
    Public ReadOnly Connection As New TcpClient
    Public ReadOnly Received As TextCollector

    Public Sub New(Optional ByVal Port As Integer = 7856)
        Connection.Connect("127.0.0.1", Port)
        Received = New TextCollector(Connection.GetStream())
    End Sub

    ''' <summary>The port the server sees this player at.</summary>
    Public ReadOnly Property LocalPort As Integer
        Get
            Return CType(Connection.Client.LocalEndPoint, Net.IPEndPoint).Port
        End Get
    End Property

    Public Sub Send(ByVal Text As String)
        Dim Bytes As Byte() = Encoding.ASCII.GetBytes(Text)
        Connection.GetStream().Write(Bytes, 0, Bytes.Length)
    End Sub

    ''' <summary>At the skill prompt: skill 0 and four secret codes, up to the first turn's status.</summary>
    Public Sub StartAGame()
        For Each Keys In {"00", "01", "02", "10", "11"}
            Send(Keys)
            Thread.Sleep(700)
        Next
        Received.Expect("Status: R")
    End Sub

    Public Sub Register(ByVal Name As String, ByVal Console As TextCollector)
        Send("P" & Name & vbCrLf)
        Console.Expect(Name & ".")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Connection.Close()
    End Sub
End Class
