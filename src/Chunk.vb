''' <summary>
''' Holds a run of bytes placed at BaseAddr plus StartOffs; offsets are inclusive, so StartOffs 16
''' with 4 bytes gives EndOffs 19 and GlobalEnd at BaseAddr + 19.
''' </summary>
Public Class Chunk
    Public BaseAddr As Integer
    Public StartOffs As Integer
    Public Content() As Byte

    Public ReadOnly Property Size() As Integer
        Get
            If Content Is Nothing Then Return 0
            Return Content.Length
        End Get
    End Property

    Public ReadOnly Property EndOffs() As Integer
        Get
            ' With no content the end sits one below the start, which makes an empty range whose
            ' Size is 0.
            If Content Is Nothing Then Return StartOffs - 1
            Return StartOffs + Content.Length - 1
        End Get
    End Property

    Public ReadOnly Property GlobalStart() As Integer
        Get
            Return BaseAddr + StartOffs
        End Get
    End Property

    Public ReadOnly Property GlobalEnd() As Integer
        Get
            Return BaseAddr + EndOffs
        End Get
    End Property

    Public Sub New(ByVal BaseAddr As Integer, ByVal StartOffs As Integer, ByVal Content() As Byte)
        Me.BaseAddr = BaseAddr
        Me.StartOffs = StartOffs
        Me.Content = Content
    End Sub
End Class
