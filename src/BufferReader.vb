' Decodes binary fields from a byte array at a position the caller holds: each Shared reader takes
' Offset ByRef and moves it past the bytes it consumes, so consecutive calls walk a record field
' by field. Integer widths and 16-bit character units come from the private IntConv structure.
' IntConv copies up to eight bytes and reads them back through overlapping fields in the host's
' native byte order.
Imports System.Runtime.InteropServices
Imports System.Text
Friend Class BufferReader

    Public Sub New()
    End Sub
    '
    Public Shared Function ReadGuid(ByVal Buffer() As Byte, ByRef Offset As Integer) As Guid
        Dim u As Integer
        Dim guidbytes() As Byte
        Dim I As Integer
        ' Marshal.SizeOf gives the 16-byte size of a Guid. Those bytes are copied one at a time,
        ' so Offset ends 16 bytes further on, and the Guid(Byte()) constructor then interprets
        ' them.
        u = Marshal.SizeOf(Guid.Empty)
        ReDim guidbytes(u - 1)
        For I = 0 To u - 1
            guidbytes(I) = Buffer(Offset)
            Offset += 1
        Next
        Return New Guid(guidbytes)
    End Function
    ''' <summary>
    ''' reads a null-terminated 16-bit wide byte array
    ''' </summary>
    Public Shared Function ReadTStr(ByVal Buffer() As Byte, ByRef Offset As Integer) As String
        ' The capacity is the count of remaining bytes, an upper bound on the characters that can
        ' follow. Each 2-byte unit is read as an unsigned value and appended as one character
        ' until a zero unit appears. A buffer with no zero unit runs past its end and raises
        ' IndexOutOfRangeException.
        Dim Builder As New StringBuilder(Buffer.Length - Offset)
        Dim Word As IntConv
        Word = New IntConv(Buffer, Offset, 2)
        Do While Word.UShort0 <> 0
            Builder.Append(ChrW(Word.UShort0))
            Offset += 2
            Word = New IntConv(Buffer, Offset, 2)
        Loop
        Return Builder.ToString
    End Function
    '
    Public Shared Function ReadULong(ByVal Buffer() As Byte, ByRef Offset As Integer) As ULong
        Dim IC As IntConv
        ' Example on a little-endian host: the bytes 01 00 00 00 00 00 00 00 at Offset yield 1 and
        ' leave Offset 8 higher.
        IC = New IntConv(Buffer, Offset, 8)
        Offset += 8
        Return IC.Ulong0
    End Function
    Public Shared Function ReadUInteger(ByVal Buffer() As Byte, ByRef Offset As Integer) As UInteger
        Dim C As IntConv
        ' Same pattern as ReadULong for four bytes, so Offset advances by 4.
        C = New IntConv(Buffer, Offset, 4)
        Offset += 4
        Return C.UInteger0
    End Function
    '
    <StructLayout(LayoutKind.Explicit)>
    Private Structure IntConv
        ''' <summary>
        ''' Every field overlays the same eight bytes, so filling Byte0 to Byte7 and then reading
        ''' UShort0, UInteger0 or Ulong0 reinterprets those bytes without shifting or masking.
        ''' </summary>
        <FieldOffset(0)>
        Public Byte0 As Byte
        <FieldOffset(1)>
        Public Byte1 As Byte
        <FieldOffset(2)>
        Public Byte2 As Byte
        <FieldOffset(3)>
        Public Byte3 As Byte
        <FieldOffset(4)>
        Public Byte4 As Byte
        <FieldOffset(5)>
        Public Byte5 As Byte
        <FieldOffset(6)>
        Public Byte6 As Byte
        <FieldOffset(7)>
        Public Byte7 As Byte
        '
        <FieldOffset(0)>
        Public SByte0 As SByte
        <FieldOffset(1)>
        Public SByte1 As SByte
        <FieldOffset(2)>
        Public SByte2 As SByte
        <FieldOffset(3)>
        Public SByte3 As SByte
        <FieldOffset(4)>
        Public SByte4 As SByte
        <FieldOffset(5)>
        Public SByte5 As SByte
        <FieldOffset(6)>
        Public SByte6 As SByte
        <FieldOffset(7)>
        Public SByte7 As SByte
        '
        <FieldOffset(0)>
        Public UShort0 As UShort
        <FieldOffset(2)>
        Public UShort1 As UShort
        <FieldOffset(4)>
        Public UShort2 As UShort
        <FieldOffset(6)>
        Public UShort3 As UShort
        '
        <FieldOffset(0)>
        Public Short0 As Short
        <FieldOffset(2)>
        Public Short1 As Short
        <FieldOffset(4)>
        Public Short2 As Short
        <FieldOffset(6)>
        Public Short3 As Short
        '
        <FieldOffset(0)>
        Public UInteger0 As UInteger
        <FieldOffset(4)>
        Public UInteger1 As UInteger
        '
        <FieldOffset(0)>
        Public Integer0 As Integer
        <FieldOffset(4)>
        Public Integer1 As Integer
        '
        <FieldOffset(0)>
        Public Ulong0 As ULong
        '
        <FieldOffset(0)>
        Public Long0 As Long
        '
        Public Sub New(Buffer() As Byte, Offset As Integer, Length As Integer)
            ' Only the first Length bytes are copied, so a reader must use a field no wider than
            ' Length. Each caller here matches Length to the field it reads.
            If Length > 0 Then Me.Byte0 = Buffer(Offset)
            If Length > 1 Then Me.Byte1 = Buffer(Offset + 1)
            If Length > 2 Then Me.Byte2 = Buffer(Offset + 2)
            If Length > 3 Then Me.Byte3 = Buffer(Offset + 3)
            If Length > 4 Then Me.Byte4 = Buffer(Offset + 4)
            If Length > 5 Then Me.Byte5 = Buffer(Offset + 5)
            If Length > 6 Then Me.Byte6 = Buffer(Offset + 6)
            If Length > 7 Then Me.Byte7 = Buffer(Offset + 7)
        End Sub
    End Structure
End Class
