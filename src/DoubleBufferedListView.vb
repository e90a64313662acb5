''' <summary>
''' The packet list. It paints double-buffered, so rows arriving at a high rate do not flicker.
''' </summary>
Public Class DoubleBufferedListView
    Inherits ListView

    Public Sub New()
        Me.DoubleBuffered = True
    End Sub
End Class
