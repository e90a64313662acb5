' Decodes a PSN byte buffer into a PsnPacket summary plus a readable debug dump. TryParse reads
' the root chunk header and dispatches on its id to the data or info parser. Both parsers walk the
' nested chunk tree through ReadSubchunks and TryReadChunk, decode the optional header chunk, and
' fall back to DumpChunkTree when nothing useful was found. Tracker names learned from info
' packets are kept in a module-wide concurrent dictionary that later data packets read. Until an
' info packet has been parsed, data lines show trackers as "Tracker n".
Imports System.Collections.Concurrent
Imports System.Text

Public Module PsnParser

    Private Const PSN_DATA_PACKET As UShort = &H6755US
    Private Const PSN_INFO_PACKET As UShort = &H6756US

    Private Const DATA_TRACKER_POS As UShort = 0
    Private Const DATA_TRACKER_SPEED As UShort = 1
    Private Const DATA_TRACKER_ORI As UShort = 2
    Private Const DATA_TRACKER_STATUS As UShort = 3

    Private Const INFO_SYSTEM_NAME As UShort = 1
    Private Const INFO_TRACKER_LIST As UShort = 2
    Private Const INFO_TRACKER_NAME As UShort = 0

    ' Persistent across packets
    Private ReadOnly TrackerNames As New ConcurrentDictionary(Of UShort, String)()

    ''' <summary>
    ''' Holds three floats read in order from a 12-byte leaf; position, orientation and speed all
    ''' share this type.
    ''' </summary>
    Friend Structure Vec3
        Dim X As Single
        Dim Y As Single
        Dim Z As Single
        Public Sub New(xValue As Single, yValue As Single, zValue As Single)
            Me.X = xValue
            Me.Y = yValue
            Me.Z = zValue
        End Sub
    End Structure

    ''' <summary>
    ''' Parsed chunk header. DataOffset is the absolute index of the first payload byte in the whole
    ''' buffer, not an index relative to the parent. DataLen counts payload bytes only, excluding
    ''' the 4-byte header.
    ''' </summary>
    Private Structure Chunk
        Dim Id As UShort
        Dim DataLen As Integer
        Dim HasSubchunks As Boolean
        Dim DataOffset As Integer
    End Structure

    ''' <summary>
    ''' The nullable fields stay Nothing when the header chunk is too short, so callers can tell a
    ''' missing header from zero values.
    ''' </summary>
    Private Structure HeaderInfo
        Dim Text As String
        Dim FrameId As Integer?
        Dim PacketsInFrame As Integer?
        Dim TimestampUs As ULong?
        Dim VersionMajor As Integer?
        Dim VersionMinor As Integer?
    End Structure

    ''' <summary>
    ''' Returns Nothing for a null or sub-4-byte buffer, for a root chunk whose declared length
    ''' overruns the buffer, or for a root id that is neither data nor info. Only the first chunk is
    ''' read; any bytes after it are ignored.
    ''' </summary>
    Public Function TryParse(data As Byte()) As PsnPacket
        If data Is Nothing OrElse data.Length < 4 Then Return Nothing

        Dim off = 0
        Dim root As New Chunk()
        If Not TryReadChunk(data, off, root) Then Return Nothing

        If root.Id = PSN_DATA_PACKET Then
            Return ParseDataPacket(data, root)
        ElseIf root.Id = PSN_INFO_PACKET Then
            Return ParseInfoPacket(data, root)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Every level-1 child with id 0 is taken as the header, and any other id is handed to the
    ''' tracker decoder, so unknown container ids are also searched for trackers. A second header
    ''' chunk would overwrite the values from the first.
    ''' </summary>
    Private Function ParseDataPacket(data As Byte(), root As Chunk) As PsnPacket
        Dim dbg As New StringBuilder()
        dbg.AppendLine("PSN_DATA (0x6755)")

        Dim perTracker As New StringBuilder()

        Dim trackerCount As Integer = 0

        Dim frameId As Integer? = Nothing
        Dim packetsInFrame As Integer? = Nothing
        Dim lastValid As Single? = Nothing
        Dim tsUs As ULong? = Nothing
        Dim vmaj As Integer? = Nothing
        Dim vmin As Integer? = Nothing

        Dim level1 = ReadSubchunks(data, root)

        For Each c In level1
            If c.Id = 0 Then
                Dim hdr = DecodePsnHeader(data, c)
                dbg.AppendLine(hdr.Text)
                dbg.AppendLine()
                frameId = hdr.FrameId
                packetsInFrame = hdr.PacketsInFrame
                tsUs = hdr.TimestampUs
                vmaj = hdr.VersionMajor
                vmin = hdr.VersionMinor
            Else
                DecodePossibleTrackerContainer(data, c, perTracker, trackerCount, lastValid)
            End If
        Next

        ' The chunk tree is dumped only when no tracker produced a line, to show the structure
        ' that decoding could not use.
        If perTracker.Length > 0 Then
            dbg.AppendLine("Trackers:")
            dbg.Append(perTracker.ToString())
        Else
            dbg.AppendLine("No tracker data found.")
            dbg.AppendLine()
            dbg.AppendLine("Chunk tree:")
            DumpChunkTree(data, root, dbg, 0)
        End If

        ' The summary uses the first tracker line, or "DATA" when no tracker decoded. AppendLine
        ' writes CRLF on Windows and LF under Mono, so the split takes either.
        Dim infoText As String = "DATA"
        Dim firstTrackerLine As String = perTracker.ToString().
            Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault()
        If Not String.IsNullOrWhiteSpace(firstTrackerLine) Then infoText = firstTrackerLine.Trim()

        Return New PsnPacket With {
            .PacketType = "DATA",
            .Info = infoText,
            .DebugText = dbg.ToString(),
            .FrameId = frameId,
            .PacketsInFrame = packetsInFrame,
            .TrackerCount = trackerCount,
            .LastValid = lastValid,
            .TimestampUs = tsUs,
            .VersionMajor = vmaj,
            .VersionMinor = vmin
        }
    End Function

    ''' <summary>
    ''' Takes each subchunk's own id as the tracker id; that subchunk's leaves carry position,
    ''' speed, orientation or status. trackerCount and lastValidOut accumulate across calls for the
    ''' same packet, so lastValid ends as the status of the last counted tracker that had one.
    ''' </summary>
    Private Sub DecodePossibleTrackerContainer(data As Byte(), container As Chunk, trackersOut As StringBuilder, ByRef trackerCount As Integer, ByRef lastValidOut As Single?)
        Dim subs = ReadSubchunks(data, container)

        For Each sc In subs
            Dim trackerId As UShort = sc.Id

            Dim pos As Vec3? = Nothing
            Dim ori As Vec3? = Nothing
            Dim spd As Vec3? = Nothing
            Dim valid As Single? = Nothing

            Dim leafChunks = ReadSubchunks(data, sc)

            ' A leaf too short for its value reads as Nothing and is treated as absent. A repeated
            ' leaf id overwrites the earlier value.
            For Each lc In leafChunks
                Select Case lc.Id
                    Case DATA_TRACKER_POS
                        pos = Read3Float(data, lc)
                    Case DATA_TRACKER_ORI
                        ori = Read3Float(data, lc)
                    Case DATA_TRACKER_SPEED
                        spd = Read3Float(data, lc)
                    Case DATA_TRACKER_STATUS
                        valid = Read1Float(data, lc)
                End Select
            Next

            ' A tracker with only a status leaf, or with no recognised leaves, is neither counted
            ' nor listed, and its status does not reach lastValidOut.
            If pos IsNot Nothing OrElse ori IsNot Nothing OrElse spd IsNot Nothing Then
                trackerCount += 1

                Dim tname As String = Nothing
                ' Falls back to a generic name when no info packet has named this id yet or the
                ' stored name is blank.
                If Not TrackerNames.TryGetValue(trackerId, tname) OrElse String.IsNullOrWhiteSpace(tname) Then
                    tname = $"Tracker {trackerId}"
                End If

                Dim sb As New StringBuilder()
                sb.Append($"{tname} (id={trackerId})")

                If pos IsNot Nothing Then
                    Dim p = pos.Value
                    sb.Append($"  Pos=({p.X:0.###},{p.Y:0.###},{p.Z:0.###})")
                End If
                If ori IsNot Nothing Then
                    Dim o = ori.Value
                    sb.Append($"  Ori=({o.X:0.###},{o.Y:0.###},{o.Z:0.###})")
                End If
                If spd IsNot Nothing Then
                    Dim s = spd.Value
                    sb.Append($"  Spd=({s.X:0.###},{s.Y:0.###},{s.Z:0.###})")
                End If
                If valid IsNot Nothing Then
                    sb.Append($"  Valid={valid.Value:0.###}")
                    lastValidOut = valid.Value
                End If

                If pos IsNot Nothing AndAlso ori Is Nothing AndAlso spd Is Nothing Then
                    sb.Append("  (pos only)")
                End If

                trackersOut.AppendLine(sb.ToString())
            End If
        Next
    End Sub

    ''' <summary>
    ''' The payload is an 8-byte little-endian timestamp in microseconds, followed by one byte each
    ''' for major version, minor version, frame id and packets in frame; bytes beyond 12 are
    ''' ignored. For example, bytes 40 42 0F 00 00 00 00 00 02 03 07 01 give ts=1000000, ver=2.3,
    ''' frame=7 and packetsInFrame=1.
    ''' </summary>
    Private Function DecodePsnHeader(data As Byte(), headerChunk As Chunk) As HeaderInfo
        Dim i = headerChunk.DataOffset

        If headerChunk.DataLen < 12 OrElse i + headerChunk.DataLen > data.Length Then
            Return New HeaderInfo With {
                .Text = "Header: (invalid length)",
                .FrameId = Nothing,
                .PacketsInFrame = Nothing
            }
        End If

        Dim ts = ReadU64LE(data, i) : i += 8
        Dim versionMajor = data(i) : i += 1
        Dim versionMinor = data(i) : i += 1
        Dim frame As Integer = data(i) : i += 1
        Dim pif As Integer = data(i) : i += 1

        Return New HeaderInfo With {
            .Text = $"Header: ts={ts}µs  ver={versionMajor}.{versionMinor}  frame={frame}  packetsInFrame={pif}",
            .FrameId = frame,
            .PacketsInFrame = pif,
            .TimestampUs = ts,
            .VersionMajor = versionMajor,
            .VersionMinor = versionMinor
        }
    End Function

    ''' <summary>
    ''' Reads the header, the system name and the tracker list. Each non-blank name found under a
    ''' tracker-list entry is stored in TrackerNames, keyed by that entry's chunk id, and replaces
    ''' any earlier name. updated counts writes, not distinct trackers, so a repeated id counts
    ''' twice.
    ''' </summary>
    Private Function ParseInfoPacket(data As Byte(), root As Chunk) As PsnPacket
        Dim dbg As New StringBuilder()
        dbg.AppendLine("PSN_INFO (0x6756)")

        Dim systemName As String = Nothing
        Dim updated As Integer = 0

        Dim frameId As Integer? = Nothing
        Dim packetsInFrame As Integer? = Nothing
        Dim tsUs As ULong? = Nothing
        Dim vmaj As Integer? = Nothing
        Dim vmin As Integer? = Nothing

        Dim level1 = ReadSubchunks(data, root)

        For Each c In level1
            If c.Id = 0 Then
                Dim hdr = DecodePsnHeader(data, c)
                dbg.AppendLine(hdr.Text)
                frameId = hdr.FrameId
                packetsInFrame = hdr.PacketsInFrame
                tsUs = hdr.TimestampUs
                vmaj = hdr.VersionMajor
                vmin = hdr.VersionMinor

            ElseIf c.Id = INFO_SYSTEM_NAME Then
                systemName = ReadAsciiString(data, c)

            ElseIf c.Id = INFO_TRACKER_LIST Then
                For Each tb In ReadSubchunks(data, c)
                    Dim trackerId As UShort = tb.Id
                    For Each pair In ReadSubchunks(data, tb)
                        If pair.Id = INFO_TRACKER_NAME Then
                            Dim nm = ReadAsciiString(data, pair)
                            If Not String.IsNullOrWhiteSpace(nm) Then
                                TrackerNames(trackerId) = nm
                                updated += 1
                            End If
                        End If
                    Next
                Next
            End If
        Next

        If Not String.IsNullOrWhiteSpace(systemName) Then dbg.AppendLine($"System: {systemName}")
        dbg.AppendLine($"Tracker names updated: {updated}")

        ' The chunk tree is dumped only when no name was stored.
        If updated = 0 Then
            dbg.AppendLine()
            dbg.AppendLine("Chunk tree:")
            DumpChunkTree(data, root, dbg, 0)
        End If

        Return New PsnPacket With {
            .PacketType = "INFO",
            .Info = If(systemName Is Nothing, $"INFO (names +{updated})", $"INFO {systemName} (names +{updated})"),
            .DebugText = dbg.ToString(),
            .FrameId = frameId,
            .PacketsInFrame = packetsInFrame,
            .TrackerCount = 0,
            .LastValid = Nothing,
            .SystemName = systemName,
            .TimestampUs = tsUs,
            .VersionMajor = vmaj,
            .VersionMinor = vmin
        }
    End Function

    ''' <summary>
    ''' Writes one line per chunk, indented two spaces per depth level, and recurses into children
    ''' only when the subchunk flag is set; leaf payloads are not printed.
    ''' </summary>
    Private Sub DumpChunkTree(buf As Byte(), parent As Chunk, sb As StringBuilder, indent As Integer)
        Dim pad As New String(" "c, indent * 2)
        sb.AppendLine($"{pad}- id=0x{parent.Id:X4} len={parent.DataLen} hasSub={parent.HasSubchunks}")
        If Not parent.HasSubchunks Then Exit Sub

        For Each c In ReadSubchunks(buf, parent)
            DumpChunkTree(buf, c, sb, indent + 1)
        Next
    End Sub

    ''' <summary>
    ''' The 4-byte little-endian header packs the id in bits 0-15, the payload length in bits 16-30
    ''' and the subchunk flag in bit 31. For example, raw 0x80100002 gives id=2, len=16 and
    ''' hasSub=True. On success, offset moves past header and payload to the next sibling. On
    ''' failure, offset may already be advanced by 4 and chunkOut is left unchanged.
    ''' </summary>
    Private Function TryReadChunk(buf As Byte(), ByRef offset As Integer, ByRef chunkOut As Chunk) As Boolean
        If offset + 4 > buf.Length Then Return False

        Dim raw = ReadU32LE(buf, offset)
        offset += 4

        Dim id As UShort = CUShort(raw And &HFFFFUI)
        Dim dataLen As Integer = CInt((raw >> 16) And &H7FFFUI)
        Dim hasSub As Boolean = ((raw >> 31) And 1UI) = 1UI

        If dataLen < 0 Then Return False
        ' The payload must fit within the whole buffer; the 15-bit mask caps the length at 32767.
        If offset + dataLen > buf.Length Then Return False

        chunkOut = New Chunk With {
            .Id = id,
            .DataLen = dataLen,
            .HasSubchunks = hasSub,
            .DataOffset = offset
        }

        offset += dataLen
        Return True
    End Function

    ''' <summary>
    ''' Returns an empty list for a leaf. Children are read back to back from the parent's payload
    ''' start while a full 4-byte header still fits before the parent's end. The first child that
    ''' fails to parse stops the scan, and the children already read are kept.
    ''' </summary>
    Private Function ReadSubchunks(buf As Byte(), parent As Chunk) As List(Of Chunk)
        Dim result As New List(Of Chunk)()
        If Not parent.HasSubchunks Then Return result

        Dim i = parent.DataOffset
        Dim maxI = parent.DataOffset + parent.DataLen

        While i + 4 <= maxI
            Dim before = i
            Dim ch As New Chunk()
            If Not TryReadChunk(buf, i, ch) Then Exit While
            result.Add(ch)
            If i <= before Then Exit While
        End While

        Return result
    End Function

    ''' <summary>
    ''' Assembles the bytes low-first, so bytes 02 00 10 80 give 0x80100002.
    ''' </summary>
    Private Function ReadU32LE(b As Byte(), i As Integer) As UInteger
        Return CUInt(b(i)) Or (CUInt(b(i + 1)) << 8) Or (CUInt(b(i + 2)) << 16) Or (CUInt(b(i + 3)) << 24)
    End Function

    ''' <summary>
    ''' Reads the low 32-bit word first, then shifts the high word up by 32 bits.
    ''' </summary>
    Private Function ReadU64LE(b As Byte(), i As Integer) As ULong
        Dim lo = ReadU32LE(b, i)
        Dim hi = ReadU32LE(b, i + 4)
        Return CULng(lo) Or (CULng(hi) << 32)
    End Function

    ''' <summary>
    ''' Reads only the first four payload bytes, in the byte order BitConverter uses on the running
    ''' machine.
    ''' </summary>
    Private Function Read1Float(b As Byte(), c As Chunk) As Single?
        If c.DataLen < 4 Then Return Nothing
        If c.DataOffset + 4 > b.Length Then Return Nothing
        Return BitConverter.ToSingle(b, c.DataOffset)
    End Function

    Private Function Read3Float(b As Byte(), c As Chunk) As Vec3?
        If c.DataLen < 12 Then Return Nothing
        If c.DataOffset + 12 > b.Length Then Return Nothing
        Dim x = BitConverter.ToSingle(b, c.DataOffset + 0)
        Dim y = BitConverter.ToSingle(b, c.DataOffset + 4)
        Dim z = BitConverter.ToSingle(b, c.DataOffset + 8)
        Return New Vec3(x, y, z)
    End Function

    ''' <summary>
    ''' Decodes the whole payload as ASCII, then trims NULs, spaces, tabs, CR and LF from both ends,
    ''' so a zero-padded name comes back without its padding. An empty or overrunning payload
    ''' returns an empty string, which callers treat as no name.
    ''' </summary>
    Private Function ReadAsciiString(b As Byte(), c As Chunk) As String
        If c.DataLen <= 0 Then Return ""
        If c.DataOffset + c.DataLen > b.Length Then Return ""
        Dim s = Encoding.ASCII.GetString(b, c.DataOffset, c.DataLen)
        Return s.Trim(ControlChars.NullChar, " "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf)
    End Function

End Module
