<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives SnifferForm as a user does: through its own controls, with datagrams sent to it on
''' loopback and the message loop pumped. Packets are encoded by the stand-in sender in stubs/.
''' </summary>
Public Class SnifferFormTests
    Implements IDisposable

    ''' <summary>
    ''' This port is apart from PsnSender's default and from the port UdpSnifferTests uses, so
    ''' neither feeds these tests.
    ''' </summary>
    Private Const Port As Integer = 56570
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets a fresh form that Dispose
    ''' closes.
    ''' </summary>
    Private ReadOnly form As New SnifferForm()

    Public Sub New()
        form.Show()
        ' Waits for the window handle so that the clicks and label reads below act on a created
        ' window.
        Pump(Function() form.IsHandleCreated)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing runs the form's own shutdown, which must free the port before the next test
        ' binds it.
        If Not form.IsDisposed Then form.Close()
        form.Dispose()
    End Sub

    Private Function Ctl(Of T As Control)(name As String) As T
        ' Searches nested containers too; indexing (0) throws if no control has that name.
        Return DirectCast(form.Controls.Find(name, True)(0), T)
    End Function

    Private Function Text(name As String) As String
        Return Ctl(Of Control)(name).Text
    End Function

    Private ReadOnly Property List As ListView
        Get
            Return Ctl(Of ListView)("lv")
        End Get
    End Property

    Private Function Row(index As Integer, column As Integer) As String
        ' Row 0 is the newest packet: after INFO then DATA, Row(0) is the DATA row. Column 2 holds
        ' the type and column 3 the summary.
        Return List.Items(index).SubItems(column).Text
    End Function

    ''' <summary>
    ''' Pumps the message loop until the condition holds, or five seconds have passed.
    ''' </summary>
    Private Sub Pump(condition As Func(Of Boolean))
        ' Returns quietly on timeout, so the assertion after each call reports the failure.
        Dim deadline = DateTime.UtcNow.AddSeconds(5)
        Do
            Application.DoEvents()
            ' The condition is checked after DoEvents, so work queued from the receive side is
            ' handled first.
            If condition() Then Return
            Threading.Thread.Sleep(10)
        Loop While DateTime.UtcNow < deadline
    End Sub

    Private Sub AssertBar(name As String, expected As String)
        ' The bar labels change after the datagram arrives, so the test waits for the text before
        ' asserting it.
        Pump(Function() Text(name) = expected)
        Assert.Equal(expected, Text(name))
    End Sub

    Private Sub StartSniffing()
        Ctl(Of NumericUpDown)("numPort").Value = Port
        ' A start that works shows no message box, so none should be closed.
        Assert.Equal(0, ClickThroughMessageBox("btnStart"))
    End Sub

    ''' <summary>
    ''' Sends one datagram and waits until the list has grown by a row.
    ''' </summary>
    Private Sub Send(packet As Byte(), Optional address As String = "127.0.0.1", Optional toPort As Integer = Port)
        ' The virtual list's size is its row count.
        Dim rows = List.VirtualListSize
        Using udp As New UdpClient()
            udp.Send(packet, packet.Length, address, toPort)
        End Using
        Pump(Function() List.VirtualListSize > rows)
        ' Asserting exactly one more row also catches a datagram that is listed twice.
        Assert.Equal(rows + 1, List.VirtualListSize)
    End Sub

    Private Sub SendData(frameId As Integer, Optional timestampUs As ULong = 1000000UL)
        ' Two trackers, so the bar shows "Trackers: 2".
        Send(DataPacket(timestampUs, frameId, 2))
    End Sub

    ''' <summary>
    ''' Clicks a button whose handler shows a modal message box, which a timer of the test's own
    ''' closes. Returns how many boxes were closed.
    ''' </summary>
    Private Function ClickThroughMessageBox(button As String) As Integer
        Dim closed = 0
        ' The timer ticks on the UI thread. The modal box's own message loop keeps dispatching
        ' those ticks while PerformClick blocks.
        Using timer As New Timer() With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    ' Closes every open form other than the main one. ToList copies the set first,
                    ' because closing changes OpenForms.
                    For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot form).ToList()
                        box.Close()
                        closed += 1
                    Next
                End Sub
            timer.Start()
            Ctl(Of Button)(button).PerformClick()
        End Using
        ' If the handler shows no box, PerformClick returns before the first tick and nothing is
        ' closed.
        Return closed
    End Function

    Private Function Save(button As String, pattern As String) As String()
        Dim folder = "C:\DorvaVan\ShowLog"
        ' The folder is deleted first, so Single finds exactly the file just written and throws on
        ' zero files or several.
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Assert.Equal(1, ClickThroughMessageBox(button))
        Return File.ReadAllLines(Directory.GetFiles(folder, pattern).Single())
    End Function

    Private Sub SelectRow(index As Integer)
        List.Items(index).Selected = True
        ' Selecting fills the details box, which is empty until then.
        Pump(Function() Text("txtDetails") <> "")
    End Sub

    ''' <summary>
    ''' A socket on the port that allows no reuse: Mono sets SO_REUSEADDR on every socket it creates.
    ''' </summary>
    Private Shared Function ExclusiveSocket(onPort As Integer) As Socket
        Dim s As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        ' ReuseAddress is turned off before Bind, so the bind fails while any other socket holds
        ' the port.
        s.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, False)
        s.Bind(New IPEndPoint(IPAddress.Any, onPort))
        Return s
    End Function

    Private Shared Function CanBind(onPort As Integer) As Boolean
        Try
            ' The socket binds and is then disposed at once, so it holds the port only for this
            ' check.
            ExclusiveSocket(onPort).Dispose()
            Return True
        Catch ex As SocketException
            Return False
        End Try
    End Function

    <Fact>
    Public Sub WindowOpensIdleAndListsThisMachinesIPv4Addresses()
        Assert.True(form.Visible)
        Assert.Equal("Sniffing: -", Text("lblListening"))
        For Each item In Ctl(Of ComboBox)("cmbLocalIp").Items
            ' Parse throws on an item that is not an address. An empty list passes.
            Dim address = IPAddress.Parse(CStr(item))
            Assert.Equal(AddressFamily.InterNetwork, address.AddressFamily)
            Assert.False(IPAddress.IsLoopback(address))
        Next
    End Sub

    <Fact>
    Public Sub PacketListFillsOnlyTheSpaceBetweenTopPanelAndDetails()
        Assert.Equal(Ctl(Of Panel)("Panel1").Bottom, List.Top)
        Assert.Equal(Ctl(Of TextBox)("txtDetails").Top, List.Bottom)
    End Sub

    <Fact>
    Public Sub StartJoinsThePsnGroupAndListensOnTheChosenPort()
        StartSniffing()
        AssertBar("lblListening", $"Sniffing: UDP {Port}")
        Assert.False(Ctl(Of Button)("btnStart").Enabled)
        ' The row appears only if the form joined the multicast group, since the datagram goes to
        ' the group address rather than to loopback.
        Send(DataPacket(1000000UL, 1, 1), "236.10.10.10")
    End Sub

    <Fact>
    Public Sub DataPacketsGetRowsAndFillTheBar()
        StartSniffing()
        SendData(10, 1000000UL)
        ' Frames 10 then 12 lack frame 11, giving Drops: 1. Timestamps 1,000,000 and 1,033,333 µs
        ' are 33.33 ms apart, which is what Δt measures.
        SendData(12, 1033333UL)
        Assert.Equal("DATA", Row(0, 2))
        Assert.Matches("^\S.* \(id=0\)  Pos=", Row(0, 3))
        AssertBar("lblSender", "Sender: 127.0.0.1")
        AssertBar("lblTrackers", "Trackers: 2")
        AssertBar("lblFrame", "Frame: 12")
        AssertBar("lblDrops", "Drops: 1")
        ' At t = 1.03 s both trackers get floor 1 + i, which is not 4 Mod 5, so the last validity
        ' is 1.
        AssertBar("lblValid", "Valid: OK (1)")
        AssertBar("lblVersion", "Ver: 2.3")
        Assert.Matches("^Δt: \d+\.\d\d ms$", Text("lblDelta"))
        Assert.Matches("^Rate: \d+\.\d\d Hz$", Text("lblFps"))
        Assert.Matches("^Drift: -?\d+\.\d\d ms$", Text("lblDrift"))
    End Sub

    <Fact>
    Public Sub InfoPacketsNameTheSystemAndLaterTrackers()
        StartSniffing()
        Send(InfoPacket(1000000UL, 0, "Stage Rig", {"Lead", "Spot"}))
        Assert.Equal("INFO", Row(0, 2))
        AssertBar("lblSystem", "System: Stage Rig")
        Assert.Matches("^Last INFO: \d\d:\d\d:\d\d$", Text("lblLastInfo"))
        SendData(1)
        ' The DATA row is now Row 0, and its tracker 0 takes the name sent in the INFO packet.
        Assert.StartsWith("Lead (id=0)", Row(0, 3))
    End Sub

    <Fact>
    Public Sub OtherDatagramsGetARawRowWithAHexDump()
        StartSniffing()
        Send(New Byte() {&H68, &H69, 0})
        Assert.Equal("RAW", Row(0, 2))
        Assert.Equal("UDP 3 bytes (not PSN?)", Row(0, 3))
        SelectRow(0)
        ' The dump shows the offset, then the hex bytes, then printable bytes as characters with a
        ' dot for the zero byte.
        Assert.Contains("0000  68 69 00 ", Text("txtDetails"))
        Assert.Contains(" hi.", Text("txtDetails"))
    End Sub

    <Fact>
    Public Sub SelectingARowShowsThatRowsDetails()
        StartSniffing()
        SendData(7)
        Send(New Byte() {1})
        ' Row 1 is the older DATA row, below the raw one sent after it.
        SelectRow(1)
        Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}  127\.0\.0\.1:\d+\r\nDATA  ", Text("txtDetails"))
        Assert.Contains("frame=7", Text("txtDetails"))
    End Sub

    <Fact>
    Public Sub ChangingThePortWhileSniffingRebinds()
        StartSniffing()
        ' Changing the value while sniffing rebinds to the new port without another click.
        Ctl(Of NumericUpDown)("numPort").Value = Port + 1
        AssertBar("lblListening", $"Sniffing: UDP {Port + 1}")
        ' The old port must be free once the form rebinds.
        Assert.True(CanBind(Port))
        Send(DataPacket(1000000UL, 1, 1), "236.10.10.10", Port + 1)
    End Sub

    <Fact>
    Public Sub StopAndClosingReleaseThePort()
        StartSniffing()
        ' While sniffing, the form holds the port exclusively enough that no other socket can bind
        ' it.
        Assert.False(CanBind(Port))
        Ctl(Of Button)("btnStop").PerformClick()
        AssertBar("lblListening", "Sniffing: -")
        Assert.True(Ctl(Of Button)("btnStart").Enabled)
        Assert.True(CanBind(Port))
        StartSniffing()
        form.Close()
        ' Closing the form while it sniffs must release the port just as Stop does.
        Assert.True(CanBind(Port))
    End Sub

    <Fact>
    Public Sub ClearEmptiesTheListAndStatsWhileSniffingGoesOn()
        StartSniffing()
        SendData(10)
        SendData(12)
        AssertBar("lblDrops", "Drops: 1")
        Ctl(Of Button)("btnClear").PerformClick()
        Assert.Equal(0, List.VirtualListSize)
        Assert.Equal("Drops: 0", Text("lblDrops"))
        Assert.Equal("Sender: (none)", Text("lblSender"))
        Assert.Equal($"Sniffing: UDP {Port}", Text("lblListening"))
        ' Send asserts that this adds a row, so receiving must still work after Clear.
        SendData(20)
    End Sub

    <Fact>
    Public Sub SaveLogTxtWritesStatsThenEveryRowWithItsDetails()
        StartSniffing()
        SendData(5)
        AssertBar("lblFrame", "Frame: 5")
        Dim lines = Save("btnSave", "PSN_Diag_*.txt")
        Assert.Contains("Sender: 127.0.0.1", lines)
        Assert.Contains("Frame: 5", lines)
        ' Exactly one line holds tabs, the packet row. Its details follow on lines of their own.
        Assert.Matches($"\t127\.0\.0\.1:\d+\tDATA\t", lines.Single(Function(l) l.Contains(vbTab)))
        Assert.Contains("PSN_DATA (0x6755)", lines)
    End Sub

    <Fact>
    Public Sub SaveLogCsvWritesAHeaderAndOneLineARow()
        StartSniffing()
        SendData(5, 3000000UL)
        Send(New Byte() {1})
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' Under de-DE the decimal separator is a comma, yet 0.2 and 2.3 must still be written with
        ' a dot.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Dim lines As String()
        Try
            lines = Save("btnSaveCSV", "PSN_Log_*.csv")
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        ' One header line, then rows newest first: RAW before DATA.
        Assert.Equal(3, lines.Length)
        Assert.Equal("timestamp,senderIp,senderPort,type,frame,trackerCount,valid,systemName,version,info", lines(0))
        Assert.Matches("^'\S+ \S+,127\.0\.0\.1,\d+,RAW,,,,,,""UDP 1 bytes \(not PSN\?\)""$", lines(1))
        ' At t = 3 s tracker 1 has (3 + 1) Mod 5 = 4, so its validity 0.2 is the value logged. The
        ' timestamp starts with an apostrophe and the info is quoted.
        Assert.Matches("^'\S+ \S+,127\.0\.0\.1,\d+,DATA,5,2,0\.2,,2\.3,"".*\(id=0\)[^""]*""$", lines(2))
    End Sub

    <Fact>
    Public Sub DropsCountFrameGapsWrappingAt256AndIgnoreARepeatedFrame()
        StartSniffing()
        ' 254 to 255 and 255 to 0 wrap with no gap, and the repeated 0 is ignored. 0 to 3 misses
        ' frames 1 and 2, giving Drops: 2.
        For Each frame In {254, 255, 0, 0, 3}
            SendData(frame)
        Next
        AssertBar("lblFrame", "Frame: 3")
        AssertBar("lblDrops", "Drops: 2")
    End Sub

    <Fact>
    Public Sub ValidIsOkFromOneHalfAndLostBelow()
        StartSniffing()
        Dim sendValid = Sub(valid As Single) Send(Parent(&H6755, Header(1000000UL, 1),
                                                         Parent(1, Parent(0, Chunk(0, Floats(1, 2, 3)), Chunk(3, Floats(valid))))))
        ' The bar shows OK from 0.5 upward and LOST below it.
        sendValid(0.5F)
        AssertBar("lblValid", "Valid: OK (0.5)")
        sendValid(0.49F)
        AssertBar("lblValid", "Valid: LOST (0.49)")
    End Sub

    <Fact>
    Public Sub ATimestampThatGoesBackGivesNegativeDriftAndSniffingGoesOn()
        StartSniffing()
        SendData(1, 5066666UL)
        ' This timestamp is 66,666 µs earlier than the last one, so drift goes negative.
        SendData(2, 5000000UL)
        AssertBar("lblFrame", "Frame: 2")
        Assert.Matches("^Drift: -\d+\.\d\d ms$", Text("lblDrift"))
        ' A later packet must still be listed after the backward step.
        SendData(3, 5033333UL)
    End Sub

    <Fact>
    Public Sub StartOnAPortThatCannotBeTakenWarnsAndEnablesStartAgain()
        ' Holds the port exclusively for the click, so the start fails and one warning box is
        ' closed.
        Using ExclusiveSocket(Port)
            Ctl(Of NumericUpDown)("numPort").Value = Port
            Assert.Equal(1, ClickThroughMessageBox("btnStart"))
        End Using
        Assert.True(Ctl(Of Button)("btnStart").Enabled)
        Assert.False(Ctl(Of Button)("btnStop").Enabled)
        Assert.Equal("Sniffing: -", Text("lblListening"))
    End Sub
End Class
