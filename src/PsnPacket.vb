''' <summary>
''' Holds the fields that describe one packet as plain settable properties, with no behavior of its
''' own.
''' </summary>
Public Class PsnPacket
    Public Property PacketType As String
    Public Property Info As String
    Public Property DebugText As String
    Public Property FrameId As Integer?
    Public Property PacketsInFrame As Integer?
    ''' <summary>
    ''' This is not nullable, so it reads 0 when never set, while the nullable properties stay
    ''' Nothing until assigned.
    ''' </summary>
    Public Property TrackerCount As Integer
    Public Property LastValid As Single?
    Public Property SystemName As String
    Public Property TimestampUs As ULong?
    Public Property VersionMajor As Integer?
    Public Property VersionMinor As Integer?
End Class
