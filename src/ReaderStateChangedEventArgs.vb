''' <summary>
''' Event payload carrying the reader state just entered; set once at construction.
''' </summary>
Public Class ReaderStateChangedEventArgs
    Inherits EventArgs

    Public ReadOnly State As ReaderState

    Friend Sub New(State As ReaderState)
        Me.State = State
    End Sub
End Class
