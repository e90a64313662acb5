''' <summary>
''' Checks that an exception thrown by the receive callback costs only the datagram being handled,
''' and that the sniffer keeps receiving after it.
''' </summary>
Public Class UdpSnifferTests

    ''' <summary>
    ''' Apart from the port SnifferFormTests uses.
    ''' </summary>
    Private Const Port As Integer = 56575

    <Fact>
    Public Sub ACallbackThatFailsLosesOnlyThatDatagram()
        Dim received As New Concurrent.BlockingCollection(Of Byte())()
        Using sniffer As New UdpSniffer(Port, "PSN",
                                        Sub(proto, remote, data)
                                            received.Add(data)
                                            ' The datagram is added before the throw, so the first
                                            ' TryTake gets byte 1 and the second gets byte 2.
                                            If data(0) = 1 Then Throw New InvalidOperationException()
                                        End Sub)
            sniffer.Start()
            Using udp As New UdpClient()
                For Each b As Byte In {1, 2}
                    udp.Send({b}, 1, "127.0.0.1", Port)
                Next
            End Using
            Dim data As Byte() = Nothing
            Assert.True(received.TryTake(data, 5000))
            Assert.True(received.TryTake(data, 5000))
            Assert.Equal(2, data(0))
        End Using
    End Sub
End Class
