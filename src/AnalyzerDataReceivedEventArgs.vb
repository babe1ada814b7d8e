''' <summary>
''' Event payload for one received frame; stores the caller's array reference directly.
''' </summary>
Public Class AnalyzerDataReceivedEventArgs
    Inherits EventArgs

    Public Data() As Byte

    Friend Sub New(Data() As Byte)
        Me.Data = Data
    End Sub
End Class
