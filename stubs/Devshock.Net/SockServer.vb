' Stand-in for the Devshock.Net socket library, which no package registry serves: a small
' TCP server over System.Net.Sockets with only the members that Zaldero calls.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' One accepted connection, as MainSocket(guid) gives it.
''' </summary>
Public Class Connection
    Public ReadOnly RemoteHost As IPAddress
    Friend ReadOnly Client As Socket

    Friend Sub New(ByVal Client As Socket)
        Me.Client = Client
        RemoteHost = DirectCast(Client.RemoteEndPoint, IPEndPoint).Address
    End Sub
End Class

''' <summary>
''' Listens on LocalPort, gives each accepted connection a Guid and raises an event for each
''' opening, closing and piece of data read.
''' </summary>
Public Class SockServer
    Public Class DataReceivedEventArgs
        Inherits EventArgs
        Public ReadOnly ConnectionGuid As Guid
        Public ReadOnly DataReceived As String

        Friend Sub New(ByVal ConnectionGuid As Guid, ByVal DataReceived As String)
            Me.ConnectionGuid = ConnectionGuid
            Me.DataReceived = DataReceived
        End Sub
    End Class

    Public Class OpenConnectionEventArgs
        Inherits EventArgs
    End Class

    Public Class CloseConnectionEventArgs
        Inherits EventArgs
    End Class

    Public Class ClassExceptionEventArgs
        Inherits EventArgs
        Public ReadOnly ClassException As Exception

        Friend Sub New(ByVal ClassException As Exception)
            Me.ClassException = ClassException
        End Sub
    End Class

    Public Event evDataReceived(ByVal sender As Object, ByVal e As DataReceivedEventArgs)
    Public Event evOpenConnection(ByVal sender As Object, ByVal e As OpenConnectionEventArgs)
    Public Event evCloseConnection(ByVal sender As Object, ByVal e As CloseConnectionEventArgs)
    Public Event evClassException(ByVal sender As Object, ByVal e As ClassExceptionEventArgs)

    Public Property LocalPort As Integer
    ''' <summary>The most connections open at once; a connection past it is closed at once.</summary>
    Public Property Capacity As Integer
    ''' <summary>The most bytes that one read, and so one evDataReceived, carries.</summary>
    Public Property BufferSize As Integer
    ''' <summary>The most bytes that Send writes to the socket at a time.</summary>
    Public Property PackageSize As Integer

    Private Listener As TcpListener
    Private ReadOnly Connections As New Dictionary(Of Guid, Connection)

    Default Public ReadOnly Property Item(ByVal ConnectionGuid As Guid) As Connection
        Get
            SyncLock Connections
                Return Connections(ConnectionGuid)
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property CountConnections As Integer
        Get
            SyncLock Connections
                Return Connections.Count
            End SyncLock
        End Get
    End Property

    Public Function Exists(ByVal ConnectionGuid As Guid) As Boolean
        SyncLock Connections
            Return Connections.ContainsKey(ConnectionGuid)
        End SyncLock
    End Function

    Public Sub StartServer()
        Listener = New TcpListener(IPAddress.Any, LocalPort)
        Listener.Start()
        Dim Accepting As New Thread(AddressOf AcceptConnections) With {.IsBackground = True}
        Accepting.Start(Listener)
    End Sub

    Public Sub StopServer()
        Listener.Stop()
        SyncLock Connections
            For Each Open As Connection In Connections.Values
                Open.Client.Close()
            Next
            Connections.Clear()
        End SyncLock
    End Sub

    Public Sub Send(ByVal ConnectionGuid As Guid, ByVal Data As String)
        Dim Bytes As Byte() = Encoding.Default.GetBytes(Data)
        Try
            Dim Client As Socket = Item(ConnectionGuid).Client
            For Offset As Integer = 0 To Bytes.Length - 1 Step PackageSize
                Client.Send(Bytes, Offset, Math.Min(PackageSize, Bytes.Length - Offset), SocketFlags.None)
            Next
        Catch ex As Exception
            RaiseEvent evClassException(Me, New ClassExceptionEventArgs(ex))
        End Try
    End Sub

    Private Sub AcceptConnections(ByVal Listening As Object)
        Do
            Dim Client As Socket
            Try
                Client = DirectCast(Listening, TcpListener).AcceptSocket()
            Catch ex As Exception
                ' StopServer closed the listener.
                Return
            End Try
            If CountConnections >= Capacity Then
                Client.Close()
            Else
                Dim ConnectionGuid As Guid = Guid.NewGuid()
                SyncLock Connections
                    Connections.Add(ConnectionGuid, New Connection(Client))
                End SyncLock
                RaiseEvent evOpenConnection(Me, New OpenConnectionEventArgs())
                Dim Receiving As New Thread(Sub() ReceiveData(ConnectionGuid, Client)) With {.IsBackground = True}
                Receiving.Start()
            End If
        Loop
    End Sub

    Private Sub ReceiveData(ByVal ConnectionGuid As Guid, ByVal Client As Socket)
        Dim Buffer(BufferSize - 1) As Byte
        Dim Count As Integer
        Try
            Do
                Count = Client.Receive(Buffer)
                If Count = 0 Then Exit Do
                RaiseEvent evDataReceived(Me, New DataReceivedEventArgs(ConnectionGuid, Encoding.Default.GetString(Buffer, 0, Count)))
            Loop
        Catch ex As Exception
            ' After StopServer the connection is gone and its closed socket is no error.
            If Exists(ConnectionGuid) Then RaiseEvent evClassException(Me, New ClassExceptionEventArgs(ex))
        End Try
        Dim Closed As Boolean
        SyncLock Connections
            Closed = Connections.Remove(ConnectionGuid)
        End SyncLock
        If Closed Then
            Client.Close()
            RaiseEvent evCloseConnection(Me, New CloseConnectionEventArgs())
        End If
    End Sub
End Class
