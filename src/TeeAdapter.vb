''' <summary>
''' Event data for a tee player: built from a byte buffer, EventType keeps its default Buffer; built
''' from a flag, it reports Started or Stopped.
''' </summary>
Public Class TeeEventArgs : Inherits EventArgs
    Public EventType As TeePlayerEventType
    Public Buffer() As Byte
    Public Sub New(Buffer() As Byte)
        Me.Buffer = Buffer
    End Sub
    Public Sub New(Started As Boolean)
        If Started Then EventType = TeePlayerEventType.Started Else EventType = TeePlayerEventType.Stopped
    End Sub
End Class
Public Enum TeePlayerEventType
    Buffer
    Started
    Stopped
End Enum
