''' <summary>
''' Draws a column of LEDs for a value whose bit length sets how many are lit, plus an optional peak
''' LED. SetMaps builds brushes from colour bytes, SetValueAndPeak stores the state and repaints,
''' and the base class asks LEDBrush for each LED's brush. Changing NumGauges discards the brushes,
''' so SetMaps must be called again, or every LED paints black.
''' </summary>
Public Class EqualizerGauge 'A LED gauge displaying values of 0 to (2 ^ NumGauges) - 1, with a LED peak indicator
    Inherits LEDGauge

    Dim m_value As Byte
    Dim m_peak As SByte = -1 'If -1, no peak marked
    Dim m_levelmap(), m_peakmap() As Brush
    Dim m_peakband As Boolean

    ''' <summary>
    ''' Loop bounds come from the current NumGauges, so this must run before NumGauges changes.
    ''' </summary>
    Private Sub FreeMaps()
        If m_levelmap IsNot Nothing Then
            For i = 0 To (1 << NumGauges) - 1
                m_levelmap(i).Dispose() : m_levelmap(i) = Nothing
            Next : m_levelmap = Nothing
        End If
        If m_peakmap IsNot Nothing Then
            For i = 0 To NumGauges - 1
                m_peakmap(i).Dispose() : m_peakmap(i) = Nothing
            Next : m_peakmap = Nothing
        End If
    End Sub

    Protected Overrides Function LEDBrush(ByVal LEDIndex As Integer) As Brush
        If m_levelmap Is Nothing Then Return Brushes.Black
        ' A peak of -1 never matches, since LED indexes start at 0.
        If (LEDIndex = m_peak) Then Return m_peakmap(LEDIndex)
        Dim LowValue As Integer, HighValue As Integer
        ' LED i covers values 2^i to 2^(i+1)-1; with value 5, LED 1 (2 to 3) takes the brush at 3,
        ' LED 2 (4 to 7) takes the brush at 5, and LED 3 (from 8) is unlit.
        LowValue = 1 << LEDIndex : HighValue = (1 << (LEDIndex + 1)) - 1
        If m_value < LowValue Then
            ' With PeakBand set, unlit LEDs at or below the peak take the peak colour, drawing a
            ' band up to it.
            If m_peakband AndAlso LEDIndex <= m_peak Then Return m_peakmap(LEDIndex)
            ' Entry 0 serves as the colour of an unlit LED.
            Return m_levelmap(0)
        ElseIf m_value >= HighValue Then
            Return m_levelmap(HighValue)
        Else
            Return m_levelmap(m_value)
        End If
    End Function

    Public Sub SetMaps(ByVal LevelMap() As Byte, ByVal PeakMap() As Byte)
        FreeMaps()
        ' On lengths that do not match NumGauges, both maps stay Nothing and the gauge draws
        ' black.
        If LevelMap IsNot Nothing AndAlso LevelMap.Length = (1 << NumGauges) * 3 AndAlso PeakMap IsNot Nothing AndAlso PeakMap.Length = NumGauges * 3 Then
            Dim maxind As Integer = (1 << NumGauges), c As Color, i As Integer, n As Integer
            ReDim m_levelmap(maxind - 1)
            For i = 0 To maxind - 1
                ' LevelMap is planar: green for all values, then red, then blue.
                c = Color.FromArgb(LevelMap(i + maxind), LevelMap(i), LevelMap(i + (maxind << 1)))
                m_levelmap(i) = New SolidBrush(c)
            Next
            ReDim m_peakmap(NumGauges - 1)
            For i = 0 To NumGauges - 1
                ' PeakMap is interleaved as green, red, blue per LED; 7 gauges need 21 bytes.
                n = i * 3 : c = Color.FromArgb(PeakMap(n + 1), PeakMap(n), PeakMap(n + 2))
                m_peakmap(i) = New SolidBrush(c)
            Next
        End If
        Refresh()
    End Sub

    Public Sub SetValueAndPeak(ByVal Value As Byte, ByVal Peak As SByte)
        If Value >= 2 ^ NumGauges OrElse Peak < -1 OrElse Peak >= NumGauges Then Throw New ArgumentOutOfRangeException
        ' Unchanged input skips the repaint.
        If Value = m_value AndAlso Peak = m_peak Then Exit Sub
        m_value = Value : m_peak = Peak : Refresh()
    End Sub

    Public Property PeakBand As Boolean
        Get
            Return m_peakband
        End Get
        Set(ByVal value As Boolean)
            If value = m_peakband Then Exit Property
            m_peakband = value : Refresh()
        End Set
    End Property

    Public Overrides Property NumGauges As Integer
        Get
            Return MyBase.NumGauges
        End Get
        Set(ByVal value As Integer)
            ' Frees the old brushes before the count changes, since FreeMaps sizes its loops by
            ' it.
            FreeMaps() : MyBase.NumGauges = value
        End Set
    End Property

    Public Sub New()
        MyBase.NumGauges = 7
    End Sub

End Class
