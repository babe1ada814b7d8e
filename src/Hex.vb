''' <summary>
''' Reads and writes Intel HEX text as a list of Chunk objects. Loading passes each CR LF line to
''' ParseLine, which gathers contiguous data records in a 64 KiB scratch buffer; AddDataChunk turns
''' each run into a Chunk when a gap, an address record or the EOF record ends it. Saving walks the
''' list: WriteChunk emits an address record whenever the base changes and then data records of up
''' to 16 bytes, and WriteRecord finishes each one. The memory model picks the address record type,
''' and Optimize merges touching chunks.
''' </summary>
Public Class Hex
    Inherits List(Of Chunk)

    ''' <summary>
    ''' Members take the values 0 to 5, the same as the record type bytes they are compared with and
    ''' written as.
    ''' </summary>
    Private Enum RecordType As Byte
        Data
        [EOF]
        SegmentAddr
        StartSegAddr
        LinearAddr
        StartLinAddr
    End Enum

    ''' <summary>
    ''' Set by the constructor or by the first address record parsed; after that, a record of the
    ''' other address kind makes parsing fail.
    ''' </summary>
    Private _model As MemModel


    ''' <summary>
    ''' Orders chunks by BaseAddr first and then by StartOffs, so chunks sharing a base end up next
    ''' to each other.
    ''' </summary>
    Private Class ChunkComparer
        Inherits Comparer(Of Chunk)

        Public Overrides Function Compare(ByVal x As Chunk, ByVal y As Chunk) As Integer
            Dim a As Integer

            a = x.BaseAddr - y.BaseAddr
            If a = 0 Then
                Return x.StartOffs - y.StartOffs
            Else
                Return a
            End If
        End Function
    End Class

    Private Shared _comp As New ChunkComparer


    Private Shared Function Touch(ByVal C1 As Chunk, ByVal C2 As Chunk) As Boolean
        ' True when both chunks share a base and their ranges overlap or adjoin; offsets 0..15 and
        ' 16..31 touch, but 0..15 and 17..31 do not.
        If C1.BaseAddr <> C2.BaseAddr _
            OrElse C1.EndOffs + 1 < C2.StartOffs _
            OrElse C2.EndOffs + 1 < C1.StartOffs _
            Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Src holds the length, the high and low address bytes, the type, the data and a checksum
    ''' slot. The last byte is overwritten so that all bytes sum to 0 mod 256; for 00 00 00 01 it
    ''' becomes FF, giving the line :00000001FF.
    ''' </summary>
    Private Sub WriteRecord(ByVal Tgt As System.Text.StringBuilder, ByVal Src() As Byte)
        Dim i As Integer
        Dim csum As Integer
        Dim b As Byte

        For i = 0 To Src.Length - 2
            csum += Src(i)
        Next
        Src(Src.Length - 1) = CByte((0 - csum) And 255)

        Tgt.Append(":")
        For Each b In Src
            Tgt.Append(b.ToString("X2"))
        Next
        Tgt.Append(vbCrLf)
    End Sub

    Private Sub WriteEOFRecord(ByVal Tgt As System.Text.StringBuilder)
        ' Five bytes: length 0, address 0, the type, and the checksum slot.
        Dim t(4) As Byte

        t(3) = RecordType.EOF
        WriteRecord(Tgt, t)
    End Sub

    Private Sub WriteSegmentAddrRecord(ByVal Tgt As System.Text.StringBuilder, ByVal BaseAddr As Integer)
        Dim t(6) As Byte

        t(0) = 2
        t(3) = RecordType.SegmentAddr
        ' The base is written as a paragraph number (BaseAddr / 16), so &H12340 gives the bytes 12
        ' 34 and its low four bits are dropped.
        t(4) = (BaseAddr >> 12) And &HFF
        t(5) = (BaseAddr >> 4) And &HFF
        WriteRecord(Tgt, t)
    End Sub

    Private Sub WriteLinearAddrRecord(ByVal Tgt As System.Text.StringBuilder, ByVal BaseAddr As Integer)
        Dim t(6) As Byte

        t(0) = 2
        t(3) = RecordType.LinearAddr
        ' Only the upper 16 bits go out, so &H00010000 gives the bytes 00 01.
        t(4) = (BaseAddr >> 24) And &HFF
        t(5) = (BaseAddr >> 16) And &HFF
        WriteRecord(Tgt, t)
    End Sub

    Private Sub WriteDataRecord(ByVal Tgt As System.Text.StringBuilder, ByVal Chunk As Chunk, ByRef Written As Integer)
        Dim dlen As Integer
        Dim t() As Byte
        Dim caddr As Integer

        dlen = 16
        ' Only the low 16 bits of this offset fit the record's address field.
        caddr = (Chunk.StartOffs + Written)

        ' Writes at most 16 bytes from position Written and advances it, so a 40-byte chunk needs
        ' records of 16, 16 and 8 bytes.
        If (Chunk.Size - Written) < 16 Then dlen = (Chunk.Size - Written)
        ' Four header bytes, the data, and one checksum byte.
        ReDim t(dlen + 5 - 1)

        t(0) = CByte(dlen)
        t(1) = CByte(caddr >> 8)
        t(2) = CByte(caddr And 255)
        t(3) = RecordType.Data

        Buffer.BlockCopy(Chunk.Content, Written, t, 4, dlen)
        Written += dlen

        WriteRecord(Tgt, t)
    End Sub

    Private Sub WriteChunk(ByVal Tgt As System.Text.StringBuilder, ByVal Chunk As Chunk, ByRef BaseAddr As Integer)
        Dim written As Integer

        ' BaseAddr is passed by reference and carries the last base written from one chunk to the
        ' next. A model other than Segmented, Unknown included, gets linear records.
        If BaseAddr <> Chunk.BaseAddr Then
            BaseAddr = Chunk.BaseAddr
            If _model = MemModel.Segmented Then
                WriteSegmentAddrRecord(Tgt, BaseAddr)
            Else
                WriteLinearAddrRecord(Tgt, BaseAddr)
            End If
        End If

        ' The loop runs at least once, so an empty chunk still produces a single zero-length data
        ' record.
        Do
            WriteDataRecord(Tgt, Chunk, written)
        Loop Until written = Chunk.Size
    End Sub

    Private Sub AddDataChunk(ByVal BaseAddr As Integer, ByVal BaseOffs As Integer, ByRef TopOffs As Integer, ByVal DataBuffer() As Byte)
        Dim request As Byte()

        ' Nothing is added when no base is set or no run is open (TopOffs below BaseOffs). TopOffs
        ' is reset to -1 in every case, which marks that no run is open.
        If BaseAddr >= 0 AndAlso BaseOffs >= 0 AndAlso TopOffs >= BaseOffs Then
            ' ReDim to TopOffs - BaseOffs gives the inclusive length of the run.
            ReDim request(TopOffs - BaseOffs)
            Buffer.BlockCopy(DataBuffer, BaseOffs, request, 0, request.Length)
            Me.Add(New Chunk(BaseAddr, BaseOffs, request))
        End If
        TopOffs = -1
    End Sub

    ' returns false on EOF unless error occurs
    Private Function ParseLine(ByVal Line As String, ByRef BaseAddr As Integer, ByRef BaseOffs As Integer, ByRef TopOffs As Integer, ByVal DataBuffer() As Byte) As Boolean
        Dim t() As Byte
        Dim i As Integer
        Dim csum As Integer
        Dim caddr As Integer

        ' A line must be a colon followed by hex pairs, which makes its length odd. All bytes,
        ' checksum included, must sum to 0 mod 256, and the length byte plus 5 must equal the byte
        ' count. Any violation throws a plain Exception, which LoadFromStream catches.
        If Not Line.StartsWith(":") OrElse (Line.Length And 1) = 0 Then
            Throw New Exception
        End If

        ReDim t((Line.Length - 1) \ 2 - 1)
        For i = 0 To t.Length - 1
            t(i) = Byte.Parse(Line.Substring(i * 2 + 1, 2), System.Globalization.NumberStyles.AllowHexSpecifier)
            csum += t(i)
        Next

        If (csum And 255) <> 0 OrElse t(0) + 5 <> t.Length Then
            Throw New Exception
        End If

        Select Case t(3)
            Case RecordType.Data
                ' Data is only accepted after an address record has set BaseAddr, which starts at
                ' -1, and only with a nonzero length.
                If BaseAddr >= 0 AndAlso t(0) > 0 Then
                    caddr = (CInt(t(1)) << 8) + t(2)
                    ' A record continues the open run only if it starts right after it. If the run
                    ' ends at &H1F, a record at &H20 extends it, while one at &H30 closes it and
                    ' opens a new run at &H30.
                    If TopOffs < 0 OrElse TopOffs + 1 <> caddr Then
                        AddDataChunk(BaseAddr, BaseOffs, TopOffs, DataBuffer)
                        BaseOffs = caddr
                    End If
                    TopOffs = caddr + t(0) - 1

                    ' Bytes land at their own offset in the scratch buffer, so a run is read back
                    ' from there in one piece when it closes.
                    Buffer.BlockCopy(t, 4, DataBuffer, caddr, t(0))
                Else
                    Throw New Exception
                End If
                Return True

            Case RecordType.EOF
                If t(0) <> 0 Then
                    Throw New Exception
                End If
                ' The open run is flushed, and BaseAddr goes back to -1 so that no further data is
                ' accepted.
                AddDataChunk(BaseAddr, BaseOffs, TopOffs, DataBuffer)
                BaseAddr = -1
                Return False

            Case RecordType.SegmentAddr
                If t(0) <> 2 Then
                    Throw New Exception
                End If
                ' The pending run is stored under the old base before the base changes.
                AddDataChunk(BaseAddr, BaseOffs, TopOffs, DataBuffer)

                If t(0) <> 2 OrElse t(1) <> 0 OrElse t(2) <> 0 Then
                    Throw New Exception
                End If

                If _model = MemModel.Linear Then
                    Throw New Exception
                Else
                    _model = MemModel.Segmented
                End If
                ' The segment value times 16 gives the base, so the bytes 12 34 give &H12340.
                BaseAddr = (CInt(t(4)) << 12) Or (CInt(t(5)) << 4)
                Return True

            Case RecordType.StartSegAddr
                ' Start address records are accepted and ignored, and they do not end the current
                ' run.
                Return True

            Case RecordType.LinearAddr
                If t(0) <> 2 Then
                    Throw New Exception
                End If
                AddDataChunk(BaseAddr, BaseOffs, TopOffs, DataBuffer)

                If t(0) <> 2 OrElse t(1) <> 0 OrElse t(2) <> 0 Then
                    Throw New Exception
                End If

                If _model = MemModel.Segmented Then
                    Throw New Exception
                Else
                    _model = MemModel.Linear
                End If
                ' The value shifted left by 16 gives the base, so the bytes 00 01 give &H10000.
                BaseAddr = (CInt(t(4)) << 24) Or (CInt(t(5)) << 16)
                Return True

            Case RecordType.StartLinAddr
                Return True

            Case Else
                Throw New Exception
        End Select
    End Function

    Public ReadOnly Property MemoryModel() As MemModel
        Get
            Return _model
        End Get
    End Property

    Public ReadOnly Property GlobalBase() As Integer
        Get
            ' Returns 0 for an empty list; otherwise it returns the lowest base of any chunk.
            If Me.Count = 0 Then Return 0

            Dim rv As Integer = Integer.MaxValue
            For Each C As Chunk In Me
                If C.BaseAddr < rv Then rv = C.BaseAddr
            Next
            Return rv
        End Get
    End Property

    Public ReadOnly Property GlobalStart() As Integer
        Get
            If Me.Count = 0 Then Return 0

            Dim rv As Integer = Integer.MaxValue
            For Each C As Chunk In Me
                If C.GlobalStart < rv Then rv = C.GlobalStart
            Next
            Return rv
        End Get
    End Property

    Public ReadOnly Property GlobalEnd() As Integer
        Get
            If Me.Count = 0 Then Return 0

            Dim rv As Integer
            For Each C As Chunk In Me
                If C.GlobalEnd > rv Then rv = C.GlobalEnd
            Next
            Return rv
        End Get
    End Property

    Public ReadOnly Property GlobalSize() As Integer
        Get
            If Me.Count = 0 Then Return 0
            ' The inclusive span including gaps: chunks at &H100..&H10F and &H200..&H20F give
            ' &H110.
            Return GlobalEnd - GlobalStart + 1
        End Get
    End Property

    Public Sub Optimize()
        Dim i As Integer
        Dim j As Integer
        Dim c1 As Chunk
        Dim c2 As Chunk
        Dim s As Integer
        Dim e As Integer
        Dim cont() As Byte

        ' i runs downward, so RemoveAt(i) only shifts entries already visited. Each touching pair
        ' is merged into the lower index j, where the merged chunk can absorb earlier chunks when
        ' i reaches it.
        For i = Me.Count - 1 To 0 Step -1
            For j = i - 1 To 0 Step -1
                c1 = Me(j)
                c2 = Me(i)
                If Touch(c1, c2) Then
                    s = Math.Min(c1.StartOffs, c2.StartOffs)
                    e = Math.Max(c1.EndOffs, c2.EndOffs)
                    ' Sized to e - s + 1 bytes, covering both ranges.
                    ReDim cont(e - s)

                    Buffer.BlockCopy(c1.Content, 0, cont, c1.StartOffs - s, c1.Size)
                    ' c2 is copied after c1, so where the two overlap, c2's bytes are the ones
                    ' kept.
                    Buffer.BlockCopy(c2.Content, 0, cont, c2.StartOffs - s, c2.Size)

                    Me(j) = New Chunk(c1.BaseAddr, s, cont)
                    Me.RemoveAt(i)
                    Exit For
                End If
            Next
        Next

        ' Sorting afterwards groups chunks of equal base so that saving emits fewer address
        ' records.
        Me.Sort(_comp)
    End Sub

    Public Sub LoadFromFile(ByVal FileName As String)
        Try
            Dim hs As New System.IO.FileStream(FileName, System.IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)

            ' Loaded chunks are appended; chunks already in the list are kept. Errors end in a
            ' message box rather than an exception.
            LoadFromStream(hs)
            hs.Close()
        Catch ex As Exception
            MsgBox("Couldn't open file for reading")
        End Try
    End Sub

    Public Sub LoadFromStream(ByVal HexStream As System.IO.Stream)
        Try
            Dim buffer() As Byte
            Dim str As String
            Dim lines() As String
            Dim baddr As Integer
            Dim bofs As Integer
            Dim tofs As Integer
            Dim l As String

            ' The whole stream is read into one array, whose length must fit an Integer.
            If HexStream.Length > Integer.MaxValue Then Throw New Exception

            ReDim buffer(CInt(HexStream.Length - 1))
            HexStream.Read(buffer, 0, buffer.Length)

            str = System.Text.Encoding.ASCII.GetString(buffer)
            ' Lines must end in CR LF; blank lines are dropped.
            lines = str.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)

            ' The array is reused as 64 KiB of scratch space, which spans every 16-bit record
            ' offset.
            ReDim buffer(65535)
            ' -1 means that no base has been seen yet and no run is open.
            baddr = -1
            tofs = -1

            For Each l In lines
                ' Reading stops at the EOF record; any lines after it are ignored.
                If Not ParseLine(l, baddr, bofs, tofs, buffer) Then
                    Exit For
                End If
            Next
        Catch ex As Exception
            MsgBox("Error while reading")
        End Try
    End Sub

    Public Sub SaveToFile(ByVal Filename As String)
        Try
            Dim hs As New System.IO.FileStream(Filename, System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.Write, System.IO.FileShare.None)

            SaveToStream(hs)
            ' OpenOrCreate keeps old contents, so this cuts off whatever a longer earlier file
            ' left past the new text.
            hs.SetLength(hs.Position)
            hs.Close()
        Catch ex As Exception
            MsgBox("Couldn't open or create file for writing")
        End Try
    End Sub

    Public Sub SaveToStream(ByVal HexStream As System.IO.Stream)
        Try
            Dim b As System.Text.StringBuilder
            Dim i As Integer
            Dim bytes() As Byte
            Dim bAddr As Integer

            ' Roughly 2.5 characters per byte of content, used only as a capacity hint.
            b = New System.Text.StringBuilder(CInt(System.Linq.Enumerable.Sum(Me, Function(c) c.Size) * 2.5))
            ' Starting at -1 forces an address record before the first chunk.
            bAddr = -1

            ' Chunks are written in list order; calling Optimize beforehand merges and sorts them.
            For i = 0 To Me.Count - 1
                WriteChunk(b, Me(i), bAddr)
            Next
            WriteEOFRecord(b)

            bytes = System.Text.Encoding.ASCII.GetBytes(b.ToString)
            HexStream.Write(bytes, 0, bytes.Length)
        Catch ex As Exception
            MsgBox("Error while writing")
            ' Passed on, so SaveToFile does not cut an existing file to what was written.
            Throw
        End Try
    End Sub

    Public Sub New(Optional ByVal MemoryModel As MemModel = MemModel.Unknown)
        ' Defaults to Unknown, which the first address record read replaces.
        _model = MemoryModel
    End Sub
End Class
