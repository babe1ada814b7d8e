' Extends LEDGauge into a designer-editable row of LEDs whose lit count follows Value and whose
' colors can be set per index. The LEDBrush override lights LED i when Value is at least 2^i. It
' takes that LED's brush pair from m_colors, or the hatched default pair in m_defcolors when the
' index has no entry. Each pair owns GDI+ brushes, so removal, recoloring, shrinking NumGauges and
' Dispose all free them. CreateGradients fills every gap that lies between two colored indices
' with blended solid colors.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Public NotInheritable Class DesignerGauge
    Inherits LEDGauge
    '
    Private Class LEDColorsCollection
        Inherits Dictionary(Of Integer, LEDColors)
        ''' <summary>
        ''' Shadows the base Remove so the removed entry's brushes are disposed first. A missing key
        ''' throws from the indexer before anything is removed.
        ''' </summary>
        Public Sub Remove(ByVal Key As Integer)
            MyBase.Item(Key).Dispose()
            MyBase.Remove(Key)
        End Sub
        ''' <summary>
        ''' Disposes every entry's brushes before emptying the dictionary, so no brush outlives its
        ''' entry.
        ''' </summary>
        Public Sub Clear()
            Dim Clr As LEDColors
            For Each Clr In Me.Values
                Clr.Dispose()
            Next
            MyBase.Clear()
        End Sub
        Public ReadOnly Property Count() As Integer
            Get
                'if the base class was sealed i would have returned it... pointless otherwise...
                Return MyBase.Count
            End Get
        End Property
    End Class
    '
    Private MustInherit Class LEDColors
        Implements IDisposable
        ''' <summary>
        ''' Light paints a lit LED and Dark an unlit one. Dispose releases both and sets them to
        ''' Nothing, so a second Dispose does nothing.
        ''' </summary>
        Public Light, Dark As Brush
        Protected Sub New()
        End Sub
        Public Sub Dispose() _
            Implements IDisposable.Dispose
            If Light IsNot Nothing Then
                Light.Dispose()
                Light = Nothing
            End If
            If Dark IsNot Nothing Then
                Dark.Dispose()
                Dark = Nothing
            End If
            GC.SuppressFinalize(Me)
        End Sub
    End Class
    '
    Private Class SolidLEDColors
        Inherits LEDColors
        Public Sub New(ByVal LightColor As Color, ByVal DarkColor As Color)
            Light = New SolidBrush(LightColor)
            Dark = New SolidBrush(DarkColor)
        End Sub
    End Class
    '
    Private Class HatchLEDColors
        Inherits LEDColors
        Public Sub New(ByVal LightColor As Color, ByVal DarkColor As Color)
            ' The lit brush draws DarkColor lines over a LightColor background, so default lit
            ' LEDs look hatched rather than solid.
            Light = New HatchBrush(HatchStyle.DiagonalCross, DarkColor, LightColor)
            Dark = New SolidBrush(DarkColor)
        End Sub
    End Class
    '
    Private m_value As UInteger
    ''' <summary>
    ''' Brush pairs keyed by LED index. Only indices below NumGauges appear, and every entry is a
    ''' SolidLEDColors, which the GaugeColor getter relies on when it casts Light to SolidBrush.
    ''' </summary>
    Private m_colors As New LEDColorsCollection
    Private m_defcolors As LEDColors
    '
    Private Function GradientColor(BottomWeight As Double, Bottom As Color, Top As Color) As Color
        Dim B, G, R As Integer
        ' Linear blend per channel: BottomWeight 1 returns Bottom and 0 returns Top. Example:
        ' weight 0.25 with Bottom.R 200 and Top.R 0 gives R = 50. Alpha is always opaque.
        R = CInt(BottomWeight * Bottom.R + (1.0R - BottomWeight) * Top.R)
        G = CInt(BottomWeight * Bottom.G + (1.0R - BottomWeight) * Top.G)
        B = CInt(BottomWeight * Bottom.B + (1.0R - BottomWeight) * Top.B)
        Return Color.FromArgb(&HFF, R, G, B)
    End Function
    Private Sub FreeDefaultBrushes()
        If Not m_defcolors Is Nothing Then
            m_defcolors.Dispose()
            m_defcolors = Nothing
        End If
    End Sub
    Private Sub FreeBrushes()
        FreeDefaultBrushes()
        m_colors.Clear()
    End Sub
    '
    Private Function GetFirstGradientKeys(ByRef Bottom As Integer, ByRef Top As Integer) As Boolean
        Dim I As Integer
        ' No bounded gap can exist when every index is colored or fewer than two are.
        If m_colors.Count = NumGauges OrElse m_colors.Count < 2 Then Return False
        I = 0
        Do While I < NumGauges AndAlso Not m_colors.ContainsKey(I)
            I += 1
        Loop
        ' A first colored index at NumGauges-2 or later leaves no room for a gap plus an upper
        ' key.
        If I >= NumGauges - 2 Then Return False
        I += 1
        Do While I < NumGauges AndAlso m_colors.ContainsKey(I)
            I += 1
        Loop
        ' The colored run reaches the last index, so no colored index can lie above a gap.
        If I >= NumGauges - 1 Then Return False
        ' Example: NumGauges 8 with colors at 1 and 5. The first loop stops at 1 and the run ends
        ' at 2, so Bottom becomes 1. The scan from 3 then stops at Top 5.
        Bottom = I - 1
        Top = I + 1
        Do While Top < NumGauges AndAlso Not m_colors.ContainsKey(Top)
            Top += 1
        Loop
        Return Top < NumGauges
    End Function
    Private Sub CreateGradient(ByVal Bottom As Integer, ByVal Top As Integer)
        Dim Range As Integer, Weight As Double
        Dim I As Integer
        ' Weights fall toward Top. With Bottom 1 and Top 5, indices 2, 3 and 4 get 0.75, 0.5 and
        ' 0.25. Writing through GaugeColor adds solid entries, which closes this gap for the next
        ' search.
        Range = Top - Bottom
        For I = Bottom + 1 To Top - 1
            Weight = (Top - I) / Range
            Me.GaugeColor(I) = GradientColor(Weight, Me.GaugeColor(Bottom), Me.GaugeColor(Top))
        Next
    End Sub
    '
    Protected Overrides Function LEDBrush(ByVal LEDIndex As Integer) As Brush
        ' With Value 5, LEDs 0, 1 and 2 are lit, since 4 <= 5 < 8.
        If m_value >= 2 ^ LEDIndex Then
            If m_colors.ContainsKey(LEDIndex) Then
                Return m_colors(LEDIndex).Light
            Else
                Return m_defcolors.Light
            End If
        End If
        If m_colors.ContainsKey(LEDIndex) Then
            Return m_colors(LEDIndex).Dark
        Else
            Return m_defcolors.Dark
        End If
    End Function
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
        ' The brushes are freed after base disposal whether or not disposing is True.
        FreeBrushes()
    End Sub
    Protected Overrides Sub OnForeColorChanged(ByVal e As EventArgs)
        MyBase.OnForeColorChanged(e)
        FreeDefaultBrushes()
        ' The old default pair is disposed, then a new one is built from the current ForeColor and
        ' BackColor.
        m_defcolors = New HatchLEDColors(Me.ForeColor, Me.BackColor)
        Me.Refresh()
    End Sub
    '
    Public Function CanCreateGradients() As Boolean
        Dim Bottom, Top As Integer
        Return GetFirstGradientKeys(Bottom, Top)
    End Function
    Public Sub CreateGradients()
        Dim Bottom, Top As Integer
        ' Each CreateGradient call colors the indices inside one gap, so the next search moves
        ' past it. The loop ends once no gap bounded on both sides remains.
        Do While GetFirstGradientKeys(Bottom, Top)
            CreateGradient(Bottom, Top)
        Loop
    End Sub
    '
    <Browsable(True), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Default Public Property GaugeColor(Index As Integer) As Color
        Get
            If Index >= MyBase.NumGauges Then Throw New IndexOutOfRangeException
            If Me.m_colors.ContainsKey(Index) Then
                Return DirectCast(Me.m_colors(Index).Light, SolidBrush).Color
            Else
                Return Color.Empty
            End If
        End Get
        Set(value As Color)
            If Index >= MyBase.NumGauges Then Throw New IndexOutOfRangeException
            ' Color.Empty clears the entry, so the LED falls back to the default hatched pair. Any
            ' other color replaces it with a solid pair whose unlit brush uses the current
            ' BackColor.
            If Me.m_colors.ContainsKey(Index) Then
                Me.m_colors.Remove(Index)
                If Not Object.Equals(value, Color.Empty) Then Me.m_colors.Add(Index, New SolidLEDColors(value, Me.BackColor))
                Me.Refresh()
            ElseIf Not Object.Equals(value, Color.Empty) Then
                Me.m_colors.Add(Index, New SolidLEDColors(value, Me.BackColor))
                Me.Refresh()
            End If
        End Set
    End Property
    '
    <Browsable(True), DefaultValue(CType(8, Integer)), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Overrides Property NumGauges() As Integer
        Get
            Return MyBase.NumGauges
        End Get
        Set(ByVal value As Integer)
            '
            If 2 ^ value <= m_value Then m_value = CUInt(2 ^ value - 1)
            '
            Dim I As Integer
            ' The clamp above keeps Value below 2^value, so 200 with 6 LEDs becomes 63. This loop
            ' then removes and disposes colors at indices the new count no longer has.
            For I = MyBase.NumGauges - 1 To value Step -1
                If m_colors.ContainsKey(I) Then m_colors.Remove(I)
            Next
            MyBase.NumGauges = value
        End Set
    End Property
    <Browsable(True), DefaultValue(GetType(UInteger), "0"), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property Value() As UInteger
        Get
            Return m_value
        End Get
        Set(ByVal value As UInteger)
            ' Rejects levels that need more LEDs than NumGauges provides. A repaint happens only
            ' when the value actually changes.
            If value >= 2 ^ NumGauges Then Throw New ArgumentOutOfRangeException
            If value <> Me.m_value Then
                Me.m_value = value
                Me.Refresh()
            End If
        End Set
    End Property
    '
    Public Sub New()
        ' Starts fully lit at 2^NumGauges - 1, which is 255 for 8 LEDs.
        m_value = CUInt(2 ^ MyBase.NumGauges - 1)
        m_defcolors = New HatchLEDColors(Me.ForeColor, Me.BackColor)
    End Sub
End Class
