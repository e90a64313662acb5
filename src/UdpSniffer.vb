Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class UdpSniffer
    Implements IDisposable

    Private ReadOnly port As Integer
    Private ReadOnly protoName As String
    Private ReadOnly callback As Action(Of String, IPEndPoint, Byte())

    Private client As UdpClient
    Private cts As CancellationTokenSource

    Public Sub New(port As Integer,
                   protoName As String,
                   callback As Action(Of String, IPEndPoint, Byte()))
        Me.port = port
        Me.protoName = protoName
        Me.callback = callback
    End Sub

    'Join multicast group (localInterface optional — null = default route)
    Public Sub JoinMulticast(group As IPAddress,
                             Optional localInterface As IPAddress = Nothing)
        ' The socket is created and bound here, so joining may happen before Start, and Start then
        ' reuses it.
        EnsureClientCreated()
        If localInterface Is Nothing Then
            client.JoinMulticastGroup(group)
        Else
            client.JoinMulticastGroup(group, localInterface)
        End If
    End Sub

    'Start background receiving

    Public Sub Start()
        ' JoinMulticast creates only the client, so Start still proceeds then.
        If client IsNot Nothing AndAlso cts IsNot Nothing Then _
            Exit Sub  'already running

        EnsureClientCreated()

        cts = New CancellationTokenSource()
        Dim token = cts.Token

        ThreadPool.QueueUserWorkItem(
        Sub()
            Dim remote As IPEndPoint
            While Not token.IsCancellationRequested
                Try
                    remote = New IPEndPoint(IPAddress.Any, 0)
                    ' Receive blocks until a datagram arrives, so cancelling the token alone
                    ' cannot end the loop. Dispose cancels the token and closes the socket, which
                    ' makes Receive throw, and the Catch blocks below absorb that. Any other
                    ' failure, of the socket or the callback, loses only that datagram. The
                    ' callback runs on a thread-pool thread, not the UI thread.
                    Dim bytes = client.Receive(remote)
                    callback(protoName, remote, bytes)
                Catch ex As ObjectDisposedException
                    Exit While
                Catch ex As SocketException

                Catch

                End Try
            End While
        End Sub)
    End Sub

    'Create and bind the client if it does not exist yet

    Private Sub EnsureClientCreated()
        If client IsNot Nothing Then Exit Sub

        Dim baseSock As New Socket(AddressFamily.InterNetwork,
                                   SocketType.Dgram,
                                   ProtocolType.Udp)
        ' Address reuse must be set before Bind so other listeners can share this port.
        Try
            baseSock.SetSocketOption(SocketOptionLevel.Socket,
                                     SocketOptionName.ReuseAddress, True)
            baseSock.ExclusiveAddressUse = False

            Dim localEP As New IPEndPoint(IPAddress.Any, port)
            baseSock.Bind(localEP)
        Catch
            baseSock.Close()
            Throw
        End Try

        ' The parameterless UdpClient makes a socket of its own, closed here before the bound one
        ' takes its place.
        client = New UdpClient()
        client.Client.Close()
        client.Client = baseSock
    End Sub

    'Stop sniffer

    Public Sub Dispose() Implements IDisposable.Dispose
        Try : cts?.Cancel() : Catch : End Try
        Try : client?.Client?.Shutdown(SocketShutdown.Both) : Catch : End Try
        Try : client?.Close() : Catch : End Try
        client = Nothing
        cts = Nothing
    End Sub

End Class
