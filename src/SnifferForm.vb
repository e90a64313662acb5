' Runs a diagnostic window that listens for UDP multicast packets, decodes them with PsnParser and
' shows a live packet list alongside running statistics. A UdpSniffer created on Start hands each
' datagram to HandlePacket, which updates the shared statistics under statsLock and then queues a
' PacketRecord onto the UI thread. There the record is added newest-first to a capped store that
' the virtual ListView reads. A 200 ms timer calls UpdateTopBar, which copies the statistics under
' the same lock and paints the labels. Stopping, clearing and the text or CSV exports each read or
' reset these two locked stores.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.IO
Imports System.Globalization

Public Class SnifferForm

    ''' <summary>
    ''' Current listener, or Nothing while stopped. Every restart path disposes the old one before
    ''' building a new one, so only one listener exists at a time.
    ''' </summary>
    Private psnSniffer As UdpSniffer = Nothing
    ''' <summary>
    ''' Guards every last* field, droppedFrames and listeningPort. HandlePacket writes them from the
    ''' sniffer callback, while UpdateTopBar, the exports and the reset paths read them.
    ''' </summary>
    Private ReadOnly statsLock As New Object()

    Private lastSender As String = "(none)"
    ''' <summary>
    ''' Holds only the low byte of the last DATA frame id (0..255), so gap counting wraps at 256.
    ''' </summary>
    Private lastFrameId As Integer? = Nothing
    ''' <summary>
    ''' Running count of frame ids skipped between consecutive DATA packets. Only StartSniffing and
    ''' Clear reset it.
    ''' </summary>
    Private droppedFrames As Long = 0
    Private lastTrackerCount As Integer = 0
    Private lastValid As Single? = Nothing
    Private lastSystemName As String = ""
    Private lastVersionText As String = ""

    Private lastInfoUtc As DateTime? = Nothing

    ''' <summary>
    ''' Remote timestamp in microseconds and local UTC arrival time of the previous timestamped
    ''' packet. Together they form the baseline for lastDriftMs.
    ''' </summary>
    Private lastRemoteTsUs As ULong? = Nothing
    Private lastLocalUtc As DateTime? = Nothing
    Private lastDriftMs As Double? = Nothing

    Private listeningPort As Integer = 0
    ''' <summary>
    ''' Arrival time of the previous DATA packet. lastDeltaMs stays 0 until two DATA packets have
    ''' arrived, and the top bar shows that as no rate.
    ''' </summary>
    Private lastFrameTime As DateTime? = Nothing
    Private lastDeltaMs As Double = 0

    ''' <summary>
    ''' Fires on the UI thread every 200 ms while sniffing, to repaint the top bar.
    ''' </summary>
    Private WithEvents uiTimer As New System.Windows.Forms.Timer() With {.Interval = 200}
    ''' <summary>
    ''' Newest packet first, so an index into this list equals the ListView row index in virtual
    ''' mode. Once it passes MaxPackets the oldest record is dropped.
    ''' </summary>
    Private ReadOnly packetStore As New List(Of PacketRecord)()
    Private ReadOnly packetStoreLock As New Object()
    Private Const MaxPackets As Integer = 5000

    ''' <summary>
    ''' One captured datagram as shown and exported. The nullable fields stay Nothing for packets
    ''' that did not parse.
    ''' </summary>
    Private Class PacketRecord
        Public Property Time As String
        Public Property SenderIp As String
        Public Property SenderPort As Integer
        Public Property Type As String
        Public Property Info As String
        Public Property Details As String

        Public Property FrameId As Integer?
        Public Property TrackerCount As Integer?
        Public Property Valid As Single?
        Public Property SystemName As String
        Public Property VersionText As String
    End Class

    ''' <summary>
    ''' Counts added records so the list is invalidated only on every third one, which limits
    ''' repaints at high packet rates.
    ''' </summary>
    Private visibleRefreshCounter As Integer = 0
    Private Const RefreshEveryNPackets As Integer = 3

    Private Sub SnifferForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        lv.View = View.Details
        lv.FullRowSelect = True
        ' Virtual mode makes the ListView ask lv_RetrieveVirtualItem for each visible row instead
        ' of holding items, so VirtualListSize must track packetStore.Count.
        lv.VirtualMode = True
        lv.VirtualListSize = 0

        ' Columns are added only if the designer defined none. Their order matches the sub-items
        ' built in lv_RetrieveVirtualItem.
        If lv.Columns.Count = 0 Then
            lv.Columns.Add("Time", 180)
            lv.Columns.Add("From", 180)
            lv.Columns.Add("Type", 70)
            lv.Columns.Add("Info", 650)
        End If
        PopulateLocalIps()

        txtDetails.Multiline = True
        txtDetails.ScrollBars = ScrollBars.Vertical

        btnStop.Enabled = False

        AddHandler btnStart.Click, AddressOf StartSniffing
        AddHandler btnStop.Click, AddressOf StopSniffing
        AddHandler lv.SelectedIndexChanged, AddressOf OnSelectedPacket

        UpdateTopBar()
    End Sub

    ''' <summary>
    ''' Builds the requested row from packetStore. An out-of-range index gets a blank item, because
    ''' virtual mode requires e.Item to be set on every call.
    ''' </summary>
    Private Sub lv_RetrieveVirtualItem(sender As Object, e As RetrieveVirtualItemEventArgs) Handles lv.RetrieveVirtualItem
        Dim rec As PacketRecord = Nothing
        SyncLock packetStoreLock
            If e.ItemIndex >= 0 AndAlso e.ItemIndex < packetStore.Count Then
                rec = packetStore(e.ItemIndex)
            End If
        End SyncLock

        If rec Is Nothing Then
            e.Item = New ListViewItem("")
            Return
        End If

        Dim item As New ListViewItem(rec.Time)
        item.SubItems.Add($"{rec.SenderIp}:{rec.SenderPort}")
        item.SubItems.Add(rec.Type)
        item.SubItems.Add(rec.Info)

        e.Item = item
    End Sub

    ''' <summary>
    ''' Stops the listener when the form closes, so its socket is released.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As System.Windows.Forms.FormClosingEventArgs)
        MyBase.OnFormClosing(e)
        Me.StopSniffer()
    End Sub

    ''' <summary>
    ''' Starts a fresh capture: disposes any previous listener, resets all statistics and the packet
    ''' list, then opens a listener on the chosen port. The buttons are flipped first and restored
    ''' only if opening fails.
    ''' </summary>
    Private Sub StartSniffing(ByVal sender As Object, ByVal e As EventArgs)
        btnStart.Enabled = False
        btnStop.Enabled = True

        If psnSniffer IsNot Nothing Then
            Try
                psnSniffer.Dispose()
            Catch
            End Try
            psnSniffer = Nothing
        End If

        ' Clears every statistic so values from an earlier run do not leak into this one. For
        ' example, a stale lastFrameId would make the first new frame count as a gap.
        SyncLock statsLock
            lastSender = "(none)"
            lastSystemName = ""
            lastFrameId = Nothing
            droppedFrames = 0
            lastTrackerCount = 0
            lastValid = Nothing
            lastFrameTime = Nothing
            lastDeltaMs = 0
            lastVersionText = ""
            lastInfoUtc = Nothing
            lastRemoteTsUs = Nothing
            lastLocalUtc = Nothing
            lastDriftMs = Nothing
            listeningPort = 0
        End SyncLock

        ' VirtualListSize goes to 0 together with Clear, so the ListView does not ask for rows the
        ' store no longer has.
        SyncLock packetStoreLock
            packetStore.Clear()
            lv.VirtualListSize = 0
        End SyncLock
        txtDetails.Clear()

        ' numPort.Value is a Decimal, hence the conversion.
        Dim port As Integer = Convert.ToInt32(numPort.Value)

        Try
            psnSniffer = New UdpSniffer(port, "PSN", AddressOf Me.HandlePacket)
            ' Joins the fixed multicast group on the selected local IPv4 address, or passes
            ' Nothing when the combo box has no selection.
            psnSniffer.JoinMulticast(IPAddress.Parse("236.10.10.10"), If(cmbLocalIp.SelectedItem Is Nothing, Nothing, IPAddress.Parse(cmbLocalIp.SelectedItem.ToString())))
            psnSniffer.Start()

            ' listeningPort is set only after Start succeeds, so the top bar shows a port only for
            ' a running listener.
            SyncLock statsLock
                listeningPort = port
            End SyncLock

            uiTimer.Start()
            UpdateTopBar()

        Catch ex As SocketException
            MessageBox.Show("PSN sniffer could not start on UDP " & port & ":" & Environment.NewLine &
                            ex.Message, "PSN Diagnostics",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)

            ' On failure the half-built listener is disposed and the form returns to the same
            ' stopped state StopSniffer produces.
            Try
                If psnSniffer IsNot Nothing Then psnSniffer.Dispose()
            Catch
            End Try
            psnSniffer = Nothing

            SyncLock statsLock
                listeningPort = 0
            End SyncLock

            uiTimer.Stop()
            UpdateTopBar()

            btnStop.Enabled = False
            btnStart.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' While stopped this does nothing, and the new value is read on the next Start. While running
    ''' it swaps the listener for one on the new port but keeps the statistics and packet list,
    ''' unlike StartSniffing.
    ''' </summary>
    Private Sub numPort_ValueChanged(sender As Object, e As EventArgs) Handles numPort.ValueChanged
        If psnSniffer Is Nothing Then Return

        Dim newPort As Integer = Convert.ToInt32(numPort.Value)

        Try
            psnSniffer.Dispose()
        Catch
        End Try
        psnSniffer = Nothing

        Try
            psnSniffer = New UdpSniffer(newPort, "PSN", AddressOf Me.HandlePacket)
            psnSniffer.JoinMulticast(IPAddress.Parse("236.10.10.10"), If(cmbLocalIp.SelectedItem Is Nothing, Nothing, IPAddress.Parse(cmbLocalIp.SelectedItem.ToString())))
            psnSniffer.Start()

            SyncLock statsLock
                listeningPort = newPort
            End SyncLock

        Catch ex As SocketException
            ' On failure the form falls back to the stopped state: no listener, port 0, Start
            ' enabled and the timer off.
            SyncLock statsLock
                listeningPort = 0
            End SyncLock

            Try
                If psnSniffer IsNot Nothing Then psnSniffer.Dispose()
            Catch
            End Try
            psnSniffer = Nothing

            MessageBox.Show("Could not listen on UDP " & newPort & ":" & Environment.NewLine & ex.Message,
                            "PSN Diagnostics",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)

            btnStop.Enabled = False
            btnStart.Enabled = True
            uiTimer.Stop()
        End Try

        UpdateTopBar()
    End Sub

    Private Sub StopSniffing(sender As Object, e As EventArgs)
        Me.StopSniffer()
    End Sub

    ''' <summary>
    ''' Shared stop path for the Stop button and form closing. It also runs when no listener exists,
    ''' since psnSniffer is checked before Dispose. Statistics and packets are kept so they can
    ''' still be saved.
    ''' </summary>
    Private Sub StopSniffer()
        uiTimer.Stop()
        btnStop.Enabled = False
        btnStart.Enabled = True

        Try
            If psnSniffer IsNot Nothing Then psnSniffer.Dispose()
        Catch
        End Try

        psnSniffer = Nothing

        SyncLock statsLock
            listeningPort = 0
        End SyncLock

        UpdateTopBar()
    End Sub

    ''' <summary>
    ''' Callback given to UdpSniffer for each datagram. nowStr is captured first, so the row time
    ''' reflects when the callback ran rather than when the UI thread processes the record.
    ''' </summary>
    Private Sub HandlePacket(proto As String, remote As IPEndPoint, data As Byte())
        Dim nowStr = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)

        ' TryParse returns Nothing for data it cannot decode. Such packets are listed as RAW with
        ' a hex dump and leave the statistics untouched.
        Dim psn = PsnParser.TryParse(data)

        Dim typeTxt As String
        Dim infoTxt As String
        Dim detailTxt As String

        If psn IsNot Nothing Then
            typeTxt = psn.PacketType
            infoTxt = psn.Info
            detailTxt = psn.DebugText

            SyncLock statsLock
                lastSender = remote.Address.ToString()

                ' lastInfoUtc moves on every INFO packet, but the system name is replaced only by
                ' a non-blank one, so the last known name survives packets that lack it.
                If psn.PacketType = "INFO" Then
                    lastInfoUtc = DateTime.UtcNow
                    If Not String.IsNullOrWhiteSpace(psn.SystemName) Then
                        lastSystemName = psn.SystemName
                    End If
                End If
                ' Any packet type that carries both version parts updates the version, e.g. 2 and
                ' 3 give "2.3".
                If psn.VersionMajor.HasValue AndAlso psn.VersionMinor.HasValue Then
                    lastVersionText = $"{psn.VersionMajor.Value}.{psn.VersionMinor.Value}"
                End If
                If psn.TimestampUs.HasValue Then
                    Dim nowUtc = DateTime.UtcNow

                    ' Drift compares how far the remote clock advanced with how far the local
                    ' clock advanced between two timestamped packets. Example: remote 5,000,000
                    ' then 6,000,200 us is 1.0002 s; if 1.0 s passed locally, drift is (1.0002 -
                    ' 1.0) * 1000 = 0.2 ms. The first such packet only sets the baseline.
                    If lastRemoteTsUs.HasValue AndAlso lastLocalUtc.HasValue Then
                        Dim remoteDeltaSec As Double = (CDbl(psn.TimestampUs.Value) - CDbl(lastRemoteTsUs.Value)) / 1000000.0R
                        Dim localDeltaSec As Double = (nowUtc - lastLocalUtc.Value).TotalSeconds

                        lastDriftMs = (remoteDeltaSec - localDeltaSec) * 1000.0R
                    End If

                    ' The baseline moves on every timestamped packet, so drift covers only the
                    ' last interval and is not accumulated.
                    lastRemoteTsUs = psn.TimestampUs.Value
                    lastLocalUtc = nowUtc
                End If

                ' Only DATA packets update tracker count, validity, interval and frame tracking.
                If psn.PacketType = "DATA" Then
                    lastTrackerCount = psn.TrackerCount
                    lastValid = psn.LastValid

                    Dim nowT As DateTime = DateTime.UtcNow

                    ' Example: DATA packets 16.67 ms apart give lastDeltaMs 16.67, which the top
                    ' bar shows as about 60 Hz.
                    If lastFrameTime.HasValue Then
                        lastDeltaMs = (nowT - lastFrameTime.Value).TotalMilliseconds
                    End If
                    lastFrameTime = nowT

                    If psn.FrameId.HasValue Then
                        ' Only the low byte is compared, so the id wrapping from 255 to 0 is not
                        ' counted as a gap.
                        Dim curFrameId As Integer = psn.FrameId.Value And 255

                        If lastFrameId.HasValue Then
                            Dim lastByte As Integer = lastFrameId.Value And 255

                            ' A repeated frame id is ignored: it neither counts as a drop nor
                            ' moves lastFrameId.
                            If curFrameId <> lastByte Then
                                Dim expectedNext As Integer = (lastByte + 1) And 255

                                If curFrameId <> expectedNext Then
                                    ' Example: last 254, current 1 gives expectedNext 255, so the
                                    ' gap is (1 - 255 + 256) Mod 256 = 2, counting frames 255 and
                                    ' 0. Adding 256 keeps the result non-negative. An id that
                                    ' steps back, such as last 10 and current 9, adds 254.
                                    Dim gapBytes As Integer = (curFrameId - expectedNext + 256) Mod 256
                                    droppedFrames += gapBytes
                                End If

                                lastFrameId = curFrameId
                            End If
                        Else
                            lastFrameId = curFrameId
                        End If
                    End If
                End If

            End SyncLock

        Else
            ' RAW packets carry no parsed fields, so their record's nullable properties stay
            ' Nothing.
            typeTxt = "RAW"
            infoTxt = $"UDP {data.Length} bytes (not PSN?)"
            detailTxt = HexDump(data)
        End If

        ' BeginInvoke throws when the window has no handle, so packets arriving before the handle
        ' exists or after it is destroyed are left out of the list.
        If Me.IsHandleCreated Then
            Me.BeginInvoke(Sub()

                               ' The record is built on the UI thread from values fixed in the
                               ' callback. Its version text is formatted like lastVersionText and
                               ' stays Nothing unless both parts are present.
                               Dim prec As New PacketRecord With {
                                    .Time = nowStr,
                                    .SenderIp = remote.Address.ToString(),
                                    .SenderPort = remote.Port,
                                    .Type = typeTxt,
                                    .Info = infoTxt,
                                    .Details = detailTxt,
                                    .FrameId = If(psn Is Nothing, Nothing, psn.FrameId),
                                    .TrackerCount = If(psn Is Nothing, CType(Nothing, Integer?), psn.TrackerCount),
                                    .Valid = If(psn Is Nothing, Nothing, psn.LastValid),
                                    .SystemName = If(psn Is Nothing, Nothing, psn.SystemName),
                                    .VersionText = If(psn Is Nothing OrElse psn.VersionMajor Is Nothing OrElse psn.VersionMinor Is Nothing, Nothing, $"{psn.VersionMajor.Value}.{psn.VersionMinor.Value}")
                                    }

                               SyncLock packetStoreLock
                                   ' Inserting at 0 keeps the newest first. After the 5001st
                                   ' record the last (oldest) one is removed, so the store never
                                   ' exceeds MaxPackets.
                                   packetStore.Insert(0, prec)
                                   If packetStore.Count > MaxPackets Then
                                       packetStore.RemoveAt(packetStore.Count - 1)
                                   End If
                                   lv.VirtualListSize = packetStore.Count
                               End SyncLock
                               ' VirtualListSize changes on every packet, but a full repaint is
                               ' forced only on every third one.
                               visibleRefreshCounter += 1
                               If (visibleRefreshCounter Mod RefreshEveryNPackets) = 0 Then
                                   lv.Invalidate()
                               End If
                           End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Shows the first selected row's record in the details box. The index is checked again under
    ''' the lock because the store can change after selection.
    ''' </summary>
    Private Sub OnSelectedPacket(sender As Object, e As EventArgs)
        If lv.SelectedIndices.Count = 0 Then Return
        Dim idx As Integer = lv.SelectedIndices(0)

        Dim rec As PacketRecord = Nothing
        SyncLock packetStoreLock
            If idx >= 0 AndAlso idx < packetStore.Count Then
                rec = packetStore(idx)
            End If
        End SyncLock

        If rec Is Nothing Then Return

        txtDetails.Text =
            $"{rec.Time}  {rec.SenderIp}:{rec.SenderPort}{vbCrLf}" &
            $"{rec.Type}  {rec.Info}{vbCrLf}{vbCrLf}" &
            rec.Details
    End Sub

    Private Sub uiTimer_Tick(sender As Object, e As EventArgs) Handles uiTimer.Tick
        UpdateTopBar()
    End Sub

    ''' <summary>
    ''' Copies all statistics into locals under statsLock, then sets the labels outside the lock, so
    ''' UI work never holds it while HandlePacket waits.
    ''' </summary>
    Private Sub UpdateTopBar()

        Dim sender As String
        Dim trackers As Integer
        Dim frameTxt As String
        Dim drops As Long
        Dim valid As Single?
        Dim delta As Double
        Dim ver As String

        Dim infoUtc As DateTime?
        Dim drift As Double?

        Dim sysName As String
        Dim port As Integer

        SyncLock statsLock
            sender = lastSender
            trackers = lastTrackerCount
            frameTxt = If(lastFrameId.HasValue, lastFrameId.Value.ToString(), "-")
            drops = droppedFrames
            valid = lastValid
            delta = lastDeltaMs
            ver = lastVersionText

            infoUtc = lastInfoUtc
            drift = lastDriftMs

            sysName = lastSystemName
            port = listeningPort
        End SyncLock

        If port > 0 Then
            lblListening.Text = $"Sniffing: UDP {port}"

        Else
            lblListening.Text = "Sniffing: -"
        End If

        lblSender.Text = "Sender: " & sender
        lblTrackers.Text = $"Trackers: {trackers}"
        lblFrame.Text = $"Frame: {frameTxt}"
        lblDrops.Text = $"Drops: {drops}"

        If String.IsNullOrWhiteSpace(sysName) Then
            lblSystem.Text = "System: -"
        Else
            lblSystem.Text = "System: " & sysName
        End If

        If String.IsNullOrWhiteSpace(ver) Then
            lblVersion.Text = "Ver: -"
        Else
            lblVersion.Text = "Ver: " & ver
        End If

        If infoUtc.HasValue Then
            lblLastInfo.Text = "Last INFO: " & infoUtc.Value.ToLocalTime().ToString("HH:mm:ss")
        Else
            lblLastInfo.Text = "Last INFO: -"
        End If

        If drift.HasValue Then
            lblDrift.Text = $"Drift: {drift.Value:0.00} ms"
        Else
            lblDrift.Text = "Drift: -"
        End If

        ' The rate is the reciprocal of the last DATA interval, not an average: 20 ms gives 1000 /
        ' 20 = 50 Hz. A delta of 0 means fewer than two DATA packets since reset, and skipping
        ' that case also avoids dividing by zero.
        If delta > 0 Then
            lblDelta.Text = $"Δt: {delta:0.00} ms"
            Dim fps As Double = 1000.0R / delta
            lblFps.Text = $"Rate: {fps:0.00} Hz"
        Else
            lblDelta.Text = "Δt: -"
            lblFps.Text = "Rate: -"
        End If

        If valid Is Nothing Then
            lblValid.Text = "Valid: -"
            lblValid.ForeColor = Color.Black
        Else
            ' A value of 0.5 or more shows green as OK and anything lower shows red as LOST.
            ' Nothing means no value has been received.
            If valid.Value >= 0.5F Then
                lblValid.Text = $"Valid: OK ({valid.Value:0.###})"
                lblValid.ForeColor = Color.Green
            Else
                lblValid.Text = $"Valid: LOST ({valid.Value:0.###})"
                lblValid.ForeColor = Color.Red
            End If
        End If
    End Sub

    ''' <summary>
    ''' Formats 16 bytes per line: a four-digit hex offset, the bytes in hex, then printable ASCII
    ''' (32..126) with every other byte shown as a dot. Empty input gives an empty string.
    ''' </summary>
    Private Shared Function HexDump(bytes As Byte()) As String
        Dim sb As New StringBuilder()
        Dim i As Integer, j As Integer

        For i = 0 To bytes.Length - 1 Step 16
            sb.Append(i.ToString("X4")).Append("  ")

            ' On the last line each missing byte is padded with three spaces so the ASCII column
            ' lines up. For example, 20 bytes give a second line at offset 0010 with 4 bytes and
            ' 12 pads.
            For j = 0 To 15
                If i + j < bytes.Length Then
                    sb.Append(bytes(i + j).ToString("X2")).Append(" ")
                Else
                    sb.Append("   ")
                End If
            Next
            sb.Append(" ")

            For j = 0 To 15
                If i + j < bytes.Length Then
                    Dim c As Byte = bytes(i + j)
                    sb.Append(If(c >= 32 AndAlso c <= 126, ChrW(c), "."c))
                End If
            Next

            sb.AppendLine()
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Clears the list and statistics without touching the listener. listeningPort is kept, so
    ''' capture continues and the top bar still shows the port.
    ''' </summary>
    Private Sub btnClear_Click(sender As Object, e As EventArgs) Handles btnClear.Click
        SyncLock packetStoreLock
            packetStore.Clear()
            lv.VirtualListSize = 0
        End SyncLock
        lv.Invalidate()

        SyncLock statsLock
            lastSender = "(none)"
            lastSystemName = ""
            lastFrameId = Nothing
            droppedFrames = 0
            lastTrackerCount = 0
            lastValid = Nothing
            lastFrameTime = Nothing
            lastDeltaMs = 0
            lastVersionText = ""
            lastInfoUtc = Nothing
            lastRemoteTsUs = Nothing
            lastLocalUtc = Nothing
            lastDriftMs = Nothing
        End SyncLock

        UpdateTopBar()
    End Sub

    ''' <summary>
    ''' Writes a text log: a header with the current statistics, a dashed line, then every stored
    ''' packet newest first with its details block. The name carries the save time to the second, so
    ''' a second save within that second replaces the file.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim folder As String = "C:\DorvaVan\ShowLog"
        If Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
        Dim logPath As String = Path.Combine(folder, $"PSN_Diag_{DateTime.Now:yyyy-MM-dd_HH-mm-ss}.txt")

        Dim senderText As String
        Dim sys As String
        Dim ver As String
        Dim frame As String
        Dim drops As Long
        Dim trackers As Integer
        Dim valid As Single?
        Dim deltaMs As Double
        Dim driftMs As Double?
        Dim infoUtc As DateTime?
        SyncLock statsLock
            senderText = lastSender
            sys = lastSystemName
            ver = lastVersionText
            frame = If(lastFrameId.HasValue, lastFrameId.Value.ToString(), "-")
            drops = droppedFrames
            trackers = lastTrackerCount
            valid = lastValid
            deltaMs = lastDeltaMs
            driftMs = lastDriftMs
            infoUtc = lastInfoUtc
        End SyncLock

        Dim sb As New StringBuilder(1024)

        sb.AppendLine("DORVAVAN PSN Diagnostics Log")
        sb.AppendLine($"Saved: {DateTime.Now:yyyy-MM-dd HH:mm:ss}")
        sb.AppendLine($"Sender: {senderText}")
        sb.AppendLine($"System: {If(String.IsNullOrWhiteSpace(sys), "-", sys)}")
        sb.AppendLine($"Version: {If(String.IsNullOrWhiteSpace(ver), "-", ver)}")
        sb.AppendLine($"Frame: {frame}")
        sb.AppendLine($"Drops: {drops}")
        sb.AppendLine($"Trackers: {trackers}")
        sb.AppendLine($"Valid: {If(valid.HasValue, valid.Value.ToString("0.###"), "-")}")

        Dim rateHz As Double
        If deltaMs > 0 Then
            rateHz = 1000.0R / deltaMs
            sb.AppendLine($"Δt: {deltaMs:0.00} ms")
            sb.AppendLine($"Rate: {rateHz:0.00} Hz")
        Else
            sb.AppendLine("Δt: -")
            sb.AppendLine("Rate: -")
        End If
        sb.AppendLine($"Drift: {If(driftMs.HasValue, (driftMs.Value.ToString("0.00") & " ms"), "-")}")

        sb.AppendLine($"Last INFO: {If(infoUtc Is Nothing, "-", infoUtc.Value.ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss"))}")
        sb.AppendLine(New String("-"c, 80))
        sb.AppendLine()

        ' The store is copied under the lock and formatted outside it, so a long export does not
        ' hold packetStoreLock.
        Dim list As New List(Of PacketRecord)()
        SyncLock packetStoreLock
            list.AddRange(packetStore)
        End SyncLock

        For Each p In list

            Dim senderAddr = $"{p.SenderIp}:{p.SenderPort}"
            sb.AppendLine($"{p.Time}{vbTab}{senderAddr}{vbTab}{p.Type}{vbTab}{p.Info}")

            If Not String.IsNullOrWhiteSpace(p.Details) Then
                sb.AppendLine(p.Details)
                sb.AppendLine()
            End If
        Next p

        ' Encoding.UTF8 makes File.WriteAllText write a UTF-8 byte order mark at the start.
        File.WriteAllText(logPath, sb.ToString(), System.Text.Encoding.UTF8)

        MessageBox.Show("Log saved to:" & Environment.NewLine & logPath,
                        "PSN Diagnostics", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Function EpochMs(localTime As DateTime) As Long
        Dim utc As DateTime = localTime.ToUniversalTime()
        Dim epoch = New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        Return CLng((utc - epoch).TotalMilliseconds)
    End Function

    ''' <summary>
    ''' Quotes a field only when it contains a comma, quote, CR or LF, and doubles the inner quotes:
    ''' a,"b becomes "a,""b". Nothing becomes an empty field.
    ''' </summary>
    Private Shared Function CsvEsc(s As String) As String
        If s Is Nothing Then Return ""
        Dim needs = s.Contains(",") OrElse s.Contains("""") OrElse s.Contains(vbCr) OrElse s.Contains(vbLf)
        If needs Then Return """" & s.Replace("""", """""") & """"
        Return s
    End Function

    ''' <summary>
    ''' Exports the stored packets, newest first, as CSV with ten columns matching the header.
    ''' Packets without parsed fields leave those columns empty, and every timestamp field starts
    ''' with an apostrophe.
    ''' </summary>
    Private Sub btnSaveCsv_Click(sender As Object, e As EventArgs) Handles btnSaveCSV.Click
        Dim folder As String = "C:\DorvaVan\ShowLog"
        If Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
        Dim csvPath As String = Path.Combine(folder, $"PSN_Log_{DateTime.Now:yyyy-MM-dd_HH-mm-ss}.csv")

        Dim sb As New System.Text.StringBuilder()
        sb.AppendLine("timestamp,senderIp,senderPort,type,frame,trackerCount,valid,systemName,version,info")

        Dim snapshot As New List(Of PacketRecord)()
        SyncLock packetStoreLock
            snapshot.AddRange(packetStore)
        End SyncLock

        For Each r As PacketRecord In snapshot
            Dim tsText = "'" & r.Time
            ' Info is always quoted, with its quotes doubled, and System is quoted when it needs to
            ' be. The other fields are written as they are, numbers in the invariant culture.
            sb.AppendLine($"{tsText}," &
                      $"{r.SenderIp}," &
                      $"{r.SenderPort}," &
                      $"{r.Type}," &
                      $"{(If(r.FrameId.HasValue, r.FrameId.Value.ToString(), ""))}," &
                      $"{(If(r.TrackerCount.HasValue, r.TrackerCount.Value.ToString(), ""))}," &
                      $"{(If(r.Valid.HasValue, r.Valid.Value.ToString("0.###", CultureInfo.InvariantCulture), ""))}," &
                      $"{CsvEsc(r.SystemName)}," &
                      $"{r.VersionText}," &
                      $"""{r.Info.Replace("""", """""")}""")
        Next

        ' No encoding is passed, so File.WriteAllText writes UTF-8 without a byte order mark,
        ' unlike the text log.
        File.WriteAllText(csvPath, sb.ToString())

        MessageBox.Show("CSV saved to:" & Environment.NewLine & csvPath)
    End Sub

    ''' <summary>
    ''' Fills the local address box with this host's IPv4 addresses except 127.0.0.1. The address
    ''' the OS picks for outbound traffic is moved to the front and selected when it can be found.
    ''' </summary>
    Private Sub PopulateLocalIps()

        Dim ips As New List(Of String)()

        Dim preferred As String = Nothing

        Try
            ' Connecting a UDP socket sends nothing; it only makes the OS choose a route, and
            ' LocalEndPoint then shows the local address on that route. Any failure, such as no
            ' network, leaves preferred as Nothing and the host order unchanged.
            Using s As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.IP)
                s.Connect("8.8.8.8", 65530)
                preferred = DirectCast(s.LocalEndPoint, IPEndPoint).Address.ToString()
            End Using
        Catch
        End Try

        Dim local = Dns.GetHostEntry(Dns.GetHostName()).AddressList
        For Each addr In local
            If addr.AddressFamily <> AddressFamily.InterNetwork Then Continue For
            Dim ip As String = addr.ToString()
            If ip = "127.0.0.1" Then Continue For
            ips.Add(ip)
        Next

        ' The preferred address is moved only if it is one of the host's listed addresses.
        If preferred IsNot Nothing AndAlso ips.Contains(preferred) Then
            ips.Remove(preferred)
            ips.Insert(0, preferred)
        End If

        cmbLocalIp.Items.Clear()
        For Each ip In ips
            cmbLocalIp.Items.Add(ip)
        Next

        ' With no IPv4 address nothing is selected, and Start then joins the group with Nothing as
        ' the local address.
        If cmbLocalIp.Items.Count > 0 Then
            cmbLocalIp.SelectedIndex = 0
        End If
    End Sub
End Class
