' Stand-in for the Winsock Orcas socket library, which no package registry serves. It holds only the
' members that the server calls, and does real TCP with System.Net.Sockets: a listener, an outgoing
' connection and a pool of accepted clients. Events are raised on background threads.
Namespace Winsock_Orcas

    Public Enum WinsockStates
        Closed
        Listening
        Connecting
        Connected
    End Enum

    Public Class WinsockConnectionRequestEventArgs
        Inherits EventArgs
        Public ReadOnly Client As Socket
        Public Sub New(ByVal Client As Socket)
            Me.Client = Client
        End Sub
    End Class

    Public Class WinsockDataArrivalEventArgs
        Inherits EventArgs
        Public ReadOnly SourcePort As Integer
        Public Sub New(ByVal SourcePort As Integer)
            Me.SourcePort = SourcePort
        End Sub
    End Class

    Public Class WinsockErrorReceivedEventArgs
        Inherits EventArgs
    End Class

    Public Class Winsock
        ''' <summary>Kept as a setting only: bytes are sent as they are.</summary>
        Public Property LegacySupport As Boolean
        Public Property LocalPort As Integer
        Public Property RemoteHost As String
        Public Property RemotePort As Integer
        Public ReadOnly Property State As WinsockStates
            Get
                Return CurrentState
            End Get
        End Property

        Public Event ConnectionRequest(ByVal sender As Object, ByVal e As WinsockConnectionRequestEventArgs)
        Public Event DataArrival(ByVal sender As Object, ByVal e As WinsockDataArrivalEventArgs)
        Public Event Disconnected(ByVal sender As Object, ByVal e As EventArgs)
        Public Event ErrorReceived(ByVal sender As Object, ByVal e As WinsockErrorReceivedEventArgs)

        Private CurrentState As WinsockStates = WinsockStates.Closed
        Private Connection As Socket
        Private Listener As TcpListener
        Private ReadOnly Received As New List(Of Byte)

        Public Sub New()
        End Sub

        ''' <summary>Wraps a client that a listener accepted; WinsockCollection.Accept uses it.</summary>
        Friend Sub New(ByVal Client As Socket)
            Connection = Client
            RemotePort = CType(Client.RemoteEndPoint, IPEndPoint).Port
            CurrentState = WinsockStates.Connected
        End Sub

        ''' <summary>Starts reading an accepted client, once its events have handlers.</summary>
        Friend Sub StartReceiving()
            StartThread(AddressOf ReceiveLoop)
        End Sub

        Public Sub Listen()
            Listener = New TcpListener(IPAddress.Any, LocalPort)
            Listener.Start()
            CurrentState = WinsockStates.Listening
            StartThread(AddressOf AcceptLoop)
        End Sub

        ''' <summary>Connects in the background; a failure is reported through ErrorReceived from there.</summary>
        Public Sub Connect()
            CurrentState = WinsockStates.Connecting
            StartThread(AddressOf ConnectAndReceive)
        End Sub

        Public Sub Close()
            CurrentState = WinsockStates.Closed
            If Listener IsNot Nothing Then Listener.Stop()
            If Connection IsNot Nothing Then Connection.Close()
        End Sub

        ''' <summary>Sends a Byte array as it is, or a String as ASCII.</summary>
        Public Sub Send(ByVal Data As Object)
            Dim Bytes As Byte() = TryCast(Data, Byte())
            If Bytes Is Nothing Then Bytes = Encoding.ASCII.GetBytes(CStr(Data))
            Try
                Connection.Send(Bytes)
            Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
                CurrentState = WinsockStates.Closed
            End Try
        End Sub

        ''' <summary>Takes the data that has arrived since the last call, as Byte() or as String.</summary>
        Public Function [Get](Of T)() As T
            Dim Bytes As Byte()
            SyncLock Received
                Bytes = Received.ToArray()
                Received.Clear()
            End SyncLock
            If GetType(T) Is GetType(String) Then Return CType(CObj(Encoding.ASCII.GetString(Bytes)), T)
            Return CType(CObj(Bytes), T)
        End Function

        Private Shared Sub StartThread(ByVal Work As ThreadStart)
            Dim Worker As New Thread(Work)
            Worker.IsBackground = True
            Worker.Start()
        End Sub

        Private Sub AcceptLoop()
            Try
                Do
                    RaiseEvent ConnectionRequest(Me, New WinsockConnectionRequestEventArgs(Listener.AcceptSocket()))
                Loop
            Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
                ' Close stopped the listener.
            End Try
        End Sub

        Private Sub ConnectAndReceive()
            Try
                Connection = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                Connection.Connect(RemoteHost, RemotePort)
            Catch ex As SocketException
                CurrentState = WinsockStates.Closed
                RaiseEvent ErrorReceived(Me, New WinsockErrorReceivedEventArgs())
                Return
            End Try
            CurrentState = WinsockStates.Connected
            ReceiveLoop()
        End Sub

        Private Sub ReceiveLoop()
            Dim Buffer(8191) As Byte
            Do
                Dim Count As Integer = 0
                Try
                    Count = Connection.Receive(Buffer)
                Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
                End Try
                If Count <= 0 Then Exit Do
                SyncLock Received
                    Received.AddRange(Buffer.Take(Count))
                End SyncLock
                RaiseEvent DataArrival(Me, New WinsockDataArrivalEventArgs(RemotePort))
            Loop
            CurrentState = WinsockStates.Closed
            Connection.Close()
            RaiseEvent Disconnected(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>A pool of accepted clients that passes their events on.</summary>
    Public Class WinsockCollection
        Public Event DataArrival(ByVal sender As Object, ByVal e As WinsockDataArrivalEventArgs)
        Public Event Disconnected(ByVal sender As Object, ByVal e As EventArgs)

        Private ReadOnly Clients As New List(Of Winsock)

        ''' <summary>The settings are kept as given: a closed client always leaves the pool.</summary>
        Public Sub New(ByVal AutoRemove As Boolean, ByVal LegacySupport As Boolean)
        End Sub

        Public Sub Accept(ByVal Client As Socket)
            Dim Member As New Winsock(Client)
            AddHandler Member.DataArrival, Sub(sender, e) RaiseEvent DataArrival(sender, e)
            AddHandler Member.Disconnected, AddressOf MemberDisconnected
            SyncLock Clients
                Clients.Add(Member)
            End SyncLock
            Member.StartReceiving()
        End Sub

        Private Sub MemberDisconnected(ByVal sender As Object, ByVal e As EventArgs)
            SyncLock Clients
                Clients.Remove(DirectCast(sender, Winsock))
            End SyncLock
            RaiseEvent Disconnected(Me, e)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                SyncLock Clients
                    Return Clients.Count
                End SyncLock
            End Get
        End Property

        ''' <summary>A copy of the pool; an index past its end gives Nothing.</summary>
        Public ReadOnly Property Values As WinsockValues
            Get
                SyncLock Clients
                    Return New WinsockValues(Clients.ToArray())
                End SyncLock
            End Get
        End Property
    End Class

    Public Class WinsockValues
        Implements IEnumerable(Of Winsock)
        Private ReadOnly Items As Winsock()

        Friend Sub New(ByVal Items As Winsock())
            Me.Items = Items
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Winsock
            Get
                If Index < 0 OrElse Index >= Items.Length Then Return Nothing
                Return Items(Index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of Winsock) Implements IEnumerable(Of Winsock).GetEnumerator
            Return CType(Items, IEnumerable(Of Winsock)).GetEnumerator()
        End Function

        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

End Namespace
