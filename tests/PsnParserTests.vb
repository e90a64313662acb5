''' <summary>
''' Checks the parser against packets built with the PsnSender helpers: DATA trackers, INFO names
''' reused by later DATA parses, rejection of anything but one whole root chunk, and a short header.
''' The parser keeps names between calls, so INFO must be parsed before the DATA that uses its
''' names.
''' </summary>
Public Class PsnParserTests

    <Fact>
    Public Sub DataWithSeveralTrackersListsEachAndSummarisesTheFirst()
        ' At 4 s the stand-in's first tracker is lost (0.2) and its second valid (1).
        Dim psn = PsnParser.TryParse(DataPacket(4000000UL, 44, 2))
        Assert.Equal("DATA", psn.PacketType)
        Assert.Equal(2, psn.TrackerCount)
        Assert.Matches("^\S.* \(id=0\)  Pos=\([^)]+\)  Ori=\([^)]+\)  Spd=\([^)]+\)  Valid=0\.2$", psn.Info)
        Assert.Contains("(id=1)", psn.DebugText)
        Assert.Equal(1.0F, psn.LastValid)
        Assert.Equal(44, psn.FrameId)
        Assert.Equal(4000000UL, psn.TimestampUs)
        Assert.Equal({2, 3}, {psn.VersionMajor.Value, psn.VersionMinor.Value})
    End Sub

    <Fact>
    Public Sub PositionOnlyIsMarkedAndAStatusAloneAddsNoTracker()
        ' Tracker 9 carries only a position and tracker 8 only a status; only tracker 9 is counted
        ' and no validity is kept.
        Dim psn = PsnParser.TryParse(Parent(&H6755, Header(1UL, 1),
                                            Parent(1, Parent(9, Chunk(0, Floats(1, 2, 3))), Parent(8, Chunk(3, Floats(0.7F))))))
        Assert.Equal(1, psn.TrackerCount)
        Assert.EndsWith("(id=9)  Pos=(1,2,3)  (pos only)", psn.Info)
        Assert.DoesNotContain("id=8", psn.DebugText)
        Assert.Null(psn.LastValid)
    End Sub

    <Fact>
    Public Sub InfoNamesAreUsedByLaterDataAndABlankNameKeepsTheKnownOne()
        Dim info = PsnParser.TryParse(InfoPacket(1UL, 0, "Rig", {"Lead"}))
        Assert.Equal("INFO Rig (names +1)", info.Info)
        Assert.Equal("Rig", info.SystemName)
        ' A whitespace-only name is not taken, so the DATA parse below still finds the name set
        ' above.
        Assert.EndsWith("(names +0)", PsnParser.TryParse(InfoPacket(1UL, 0, "", {" "})).Info)
        Assert.StartsWith("Lead (id=0)", PsnParser.TryParse(DataPacket(1UL, 1, 1)).Info)
    End Sub

    <Fact>
    Public Sub AnythingButAWholePsnRootChunkIsNotParsed()
        Dim data = DataPacket(1UL, 1, 1)
        Assert.Null(PsnParser.TryParse(Nothing))
        Assert.Null(PsnParser.TryParse({&H55, &H67, 0}))
        Assert.Null(PsnParser.TryParse(Parent(&H6757, Header(1UL, 1))))
        Assert.Null(PsnParser.TryParse(data.Take(data.Length - 1).ToArray()))
    End Sub

    <Fact>
    Public Sub AHeaderUnder12BytesIsReportedInvalidAndLeavesTheFieldsEmpty()
        ' New Byte(10) is 11 bytes, one short of the 8-byte timestamp plus version, frame and
        ' count bytes.
        Dim psn = PsnParser.TryParse(Parent(&H6755, Chunk(0, New Byte(10) {})))
        Assert.Contains("Header: (invalid length)", psn.DebugText)
        Assert.Null(psn.FrameId)
        Assert.Null(psn.TimestampUs)
        Assert.Null(psn.VersionMajor)
    End Sub
End Class
