' Stand-in for a PSN tracking system, the host that psnSniffer listens to; not a real tracker.
' It encodes PSN_INFO and PSN_DATA packets in the chunk layout that src/PsnParser.vb reads and
' sends them by UDP until stopped: INFO about once a second, DATA at a steady rate.
'   usage: mono PsnSender.exe [address] [port]      (127.0.0.1 and 56565 by default)

Public Module PsnSender

    Public ReadOnly TrackerNames As String() = {"Actor", "Prop", "Camera"}

    ''' <summary>
    ''' A chunk: a little-endian UInt32 header (bits 0-15 the ID, 16-30 the data length, 31 the
    ''' subchunk flag), then the data.
    ''' </summary>
    Public Function Chunk(id As Integer, data As Byte(), Optional hasSubchunks As Boolean = False) As Byte()
        Dim head As UInteger = CUInt(id) Or (CUInt(data.Length) << 16) Or If(hasSubchunks, &H80000000UI, 0UI)
        Return BitConverter.GetBytes(head).Concat(data).ToArray()
    End Function

    ''' <summary>
    ''' A chunk whose data is the given subchunks.
    ''' </summary>
    Public Function Parent(id As Integer, ParamArray children As Byte()()) As Byte()
        Return Chunk(id, children.SelectMany(Function(c) c).ToArray(), True)
    End Function

    ''' <summary>
    ''' The packet header: timestamp in microseconds, version 2.3, frame id, one packet a frame.
    ''' </summary>
    Public Function Header(timestampUs As ULong, frameId As Integer) As Byte()
        Return Chunk(0, BitConverter.GetBytes(timestampUs).Concat(New Byte() {2, 3, CByte(frameId And 255), 1}).ToArray())
    End Function

    Public Function Floats(ParamArray values As Single()) As Byte()
        Return values.SelectMany(Function(v) BitConverter.GetBytes(v)).ToArray()
    End Function

    Public Function InfoPacket(timestampUs As ULong, frameId As Integer, systemName As String, names As String()) As Byte()
        Dim trackers = names.Select(Function(n, i) Parent(i, Chunk(0, Encoding.ASCII.GetBytes(n)))).ToArray()
        Return Parent(&H6756, Header(timestampUs, frameId), Chunk(1, Encoding.ASCII.GetBytes(systemName)), Parent(2, trackers))
    End Function

    ''' <summary>
    ''' Each tracker walks a circle of its own: position, speed, orientation and a validity that
    ''' drops below 0.5 for one second in every five.
    ''' </summary>
    Public Function DataPacket(timestampUs As ULong, frameId As Integer, trackerCount As Integer) As Byte()
        Dim t = timestampUs / 1000000.0
        Dim trackers = Enumerable.Range(0, trackerCount).Select(
            Function(i)
                Dim a = t + i * 2.0
                Dim r = 1.0F + i
                Return Parent(i,
                    Chunk(0, Floats(CSng(r * Math.Cos(a)), CSng(r * Math.Sin(a)), 1.5F)),
                    Chunk(1, Floats(CSng(-r * Math.Sin(a)), CSng(r * Math.Cos(a)), 0F)),
                    Chunk(2, Floats(0F, 0F, CSng(a Mod (2 * Math.PI)))),
                    Chunk(3, Floats(If((CInt(Math.Floor(t)) + i) Mod 5 = 4, 0.2F, 1.0F))))
            End Function).ToArray()
        Return Parent(&H6755, Header(timestampUs, frameId), Parent(1, trackers))
    End Function

    Sub Main(args As String())
        Dim address = If(args.Length > 0, args(0), "127.0.0.1")
        Dim port = If(args.Length > 1, CInt(args(1)), 56565)
        Dim clock = Stopwatch.StartNew()
        Dim frameId = 0
        Dim nextInfoMs As Long = 0
        Console.WriteLine($"Sending PSN to {address}:{port} (Ctrl+C stops)")
        ' Unconnected, so an ICMP "port unreachable" while nothing listens yet does not stop it.
        Dim target As New Net.IPEndPoint(Net.IPAddress.Parse(address), port)
        Using udp As New UdpClient()
            Do
                Dim us = CULng(clock.ElapsedTicks * 1000000L \ Stopwatch.Frequency)
                If clock.ElapsedMilliseconds >= nextInfoMs Then
                    Dim info = InfoPacket(us, frameId, "PSN stand-in", TrackerNames)
                    udp.Send(info, info.Length, target)
                    nextInfoMs += 1000
                End If
                Dim data = DataPacket(us, frameId, TrackerNames.Length)
                udp.Send(data, data.Length, target)
                frameId = (frameId + 1) And 255
                Threading.Thread.Sleep(33)
            Loop
        End Using
    End Sub

End Module
