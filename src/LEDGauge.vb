' A Windows Forms control that splits its long axis into a row of equal LED segments, paints each
' one with a brush a derived class supplies, and raises LEDClick when a click lands on a segment.
' CalcLayout holds the shared geometry: OnPaint draws with it and GetLEDIndex hit-tests with it,
' so clicks match what is drawn. GetMinSize sets the m_minr and m_minp fields that CalcLayout
' divides by, so the constructor, the NumGauges setter and SwapOrientation call it first. In
' vertical orientation, index 0 is at the bottom.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Public Class LEDGauge
    Inherits Control

    ''' <summary>
    ''' Each gauge is eight times as long as the gap between gauges.
    ''' </summary>
    Private Const c_gaugetospace As Integer = 8

    Public Event LEDClick As EventHandler(Of LEDClickEventArgs)
    Private m_minr As Integer 'minimum dimension to display a gauge along the rows (in pixels)
    Private m_minp As Integer 'minimum dimension to display a gauge perpendicular to the rows (in pixels)
    Private m_gauges As Integer = 8
    Private m_orientation As Orientation = Orientation.Horizontal

    ''' <summary>
    ''' Turns the hue by 180 degrees and inverts the brightness, keeping the saturation. For
    ''' example, hue 200 becomes 380, which wraps to 20, so HSB2Color always gets a hue below 360.
    ''' </summary>
    Private Shared Function GetContrastingColor(ByVal Color As Color) As Color
        Dim Hue As Single = Color.GetHue() + 180
        Dim Brightness As Single
        Dim Saturation As Single

        If Hue >= 360 Then Hue -= 360
        Brightness = 1 - Color.GetBrightness()
        Saturation = Color.GetSaturation()

        Return HSB2Color(Hue, Saturation, Brightness)
    End Function


    ''' <summary>
    ''' Walks up the parents because a control nested inside a user control may have no design-mode
    ''' site of its own.
    ''' </summary>
    Private Function InDesigner() As Boolean
        If LicenseManager.UsageMode = LicenseUsageMode.Designtime Then Return True

        Dim Ctrl As Control = Me

        While (Ctrl IsNot Nothing)
            If (Ctrl.Site IsNot Nothing) AndAlso (Ctrl.Site.DesignMode) Then Return True
            Ctrl = Ctrl.Parent
        End While

        Return False
    End Function


    ''' <summary>
    ''' Swaps width and height so the control turns in place. MinimumSize must be set before Size:
    ''' going from 200x20 to 20x200 under the old horizontal minimum of 73x10 would push the width
    ''' back up to 73.
    ''' </summary>
    Private Sub SwapOrientation(ByVal NewOrientation As Orientation)
        Dim NewSize As Size = New Size(Height, Width)

        SuspendLayout()

        m_orientation = NewOrientation

        MinimumSize = GetMinSize(NewOrientation)
        Size = NewSize

        ResumeLayout()
    End Sub


    ''' <summary>
    ''' For example, with 8 gauges (m_minr 73, m_minp 10) at 200x30 horizontal: RowScale is 2 and
    ''' PerpendicularScale is 3. The gauge starts at 16 with gap 2, leaving 200-146=54 spare, so the
    ''' gauge grows by 54\8=6 to 22. Spare becomes 6, so the first gauge starts at 3+2=5, and
    ''' 5+8*22+7*2 leaves 5 at the far end. Thickness is 24 at offset 3. Returns False when the
    ''' control is below minimum in either direction.
    ''' </summary>
    Private Function CalcLayout(ByRef RowGaugeSize As Integer, ByRef RowSpace As Integer, ByRef RowOffset As Integer, ByRef PerpendicularGaugeSize As Integer, ByRef PerpendicularOffset As Integer) As Boolean
        Dim W, L As Integer

        If Orientation = Orientation.Horizontal Then
            L = Width
            W = Height
        Else
            L = Height
            W = Width
        End If

        Dim RowScale As Integer = L \ m_minr
        Dim PerpendicularScale As Integer = W \ m_minp

        If (RowScale > 0) AndAlso (PerpendicularScale > 0) Then
            RowGaugeSize = RowScale * c_gaugetospace
            RowSpace = RowScale
            RowOffset = L - (RowGaugeSize * m_gauges + RowSpace * (m_gauges + 1))
            RowGaugeSize += RowOffset \ m_gauges
            RowOffset = L - (RowGaugeSize * m_gauges + RowSpace * (m_gauges + 1))
            RowOffset = RowOffset \ 2 + RowSpace
            PerpendicularGaugeSize = PerpendicularScale * c_gaugetospace
            PerpendicularOffset = (W - PerpendicularGaugeSize) \ 2
            ' Keeps the side margins no wider than the end margins, so the border looks even.
            If PerpendicularOffset > RowOffset Then
                PerpendicularOffset = RowOffset
                PerpendicularGaugeSize = W - 2 * PerpendicularOffset
            End If

            Return True
        End If

        Return False

    End Function


    ''' <summary>
    ''' Besides returning the size, this sets m_minr and m_minp. m_minr gives each gauge 8 pixels
    ''' plus 1-pixel gaps between and around the gauges: 8 gauges need 73.
    ''' </summary>
    Private Function GetMinSize(ByVal Orientation As Orientation) As Size
        m_minr = (m_gauges * c_gaugetospace + m_gauges + 1)
        m_minp = 10

        If Orientation = Orientation.Horizontal Then
            Return New Size(m_minr, m_minp)
        End If

        Return New Size(m_minp, m_minr)
    End Function

    ''' <summary>
    ''' CalcLayout is given PerpendicularBar for the gauge thickness and RowBar for the side offset.
    ''' The loop steps through the same rectangles OnPaint fills and returns -1 for gaps, margins,
    ''' or a layout that does not fit.
    ''' </summary>
    Private Function GetLEDIndex(ByVal X As Integer, ByVal Y As Integer) As Integer
        Dim RowBar As Integer, PerpendicularBar As Integer, Bar As Rectangle
        Dim RowSize As Integer, RowSpace As Integer, RowOffset As Integer

        If CalcLayout(RowSize, RowSpace, RowOffset, PerpendicularBar, RowBar) Then
            If Orientation = Orientation.Horizontal Then
                Bar = New Rectangle(RowOffset, RowBar, RowSize, PerpendicularBar)

                For ind = 0 To m_gauges - 1
                    If Bar.Contains(X, Y) Then Return ind
                    Bar.Offset(RowSize + RowSpace, 0)
                Next
            Else
                ' Vertical layout starts at the bottom and moves upward, matching OnPaint.
                Bar = New Rectangle(RowBar, Height - RowOffset - RowSize, PerpendicularBar, RowSize)

                For ind = 0 To m_gauges - 1
                    If Bar.Contains(X, Y) Then Return ind
                    Bar.Offset(0, -(RowSize + RowSpace))
                Next
            End If
            Return -1
        End If

        Return -1
    End Function

    ''' <summary>
    ''' Standard HSV-to-RGB conversion: iHue picks the 60-degree sector and f is the position inside
    ''' it. The hue must be below 360, or no case matches and the default Color is returned. For
    ''' example, hue 20, saturation 1 and brightness 0.5 give sector 0, f=1/3, v=127, p=0, t=42,
    ''' which is RGB 127,42,0.
    ''' </summary>
    Protected Shared Function HSB2Color(ByVal Hue As Single, ByVal Saturation As Single, ByVal Brightness As Single) As Color
        Dim iHue As Int32 = CInt(Math.Truncate(Hue / 60))
        Dim f As Single = (Hue / 60) - iHue
        Dim v As Int32 = CInt(Math.Truncate(255 * Brightness))
        Dim p As Int32 = CInt(Math.Truncate(255 * (Brightness * (1 - Saturation)))) And &HFF
        Dim q As Int32 = CInt(Math.Truncate(255 * (Brightness * (1 - Saturation * f)))) And &HFF
        Dim t As Int32 = CInt(Math.Truncate(255 * (Brightness * (1 - Saturation * (1 - f))))) And &HFF

        Select Case iHue
            Case 0
                Return Color.FromArgb(v, t, p)
            Case 1
                Return Color.FromArgb(q, v, p)
            Case 2
                Return Color.FromArgb(p, v, t)
            Case 3
                Return Color.FromArgb(p, q, v)
            Case 4
                Return Color.FromArgb(t, p, v)
            Case 5
                Return Color.FromArgb(v, p, q)
        End Select
    End Function

    ''' <summary>
    ''' Override this to give each index its brush. Nothing leaves the segment showing the
    ''' background. OnPaint does not dispose the brush, so the override keeps ownership of it.
    ''' </summary>
    Protected Overridable Function LEDBrush(ByVal LEDIndex As Integer) As Brush
        Return Nothing
    End Function


    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' The background must be filled here because AllPaintingInWmPaint with UserPaint skips the
        ' separate background erase.
        Using BackBrush As New SolidBrush(BackColor)
            e.Graphics.FillRectangle(BackBrush, ClientRectangle)
        End Using
        Dim SegmentBrush As Brush

        Dim RowBar As Integer, PerpendicularBar As Integer, CurrentOffset As Integer, RowSize As Integer, RowSpace As Integer, RowOffset As Integer

        If CalcLayout(RowSize, RowSpace, RowOffset, PerpendicularBar, RowBar) Then
            If Orientation = Orientation.Horizontal Then
                CurrentOffset = RowOffset

                For ind = 0 To m_gauges - 1
                    SegmentBrush = LEDBrush(ind)
                    If SegmentBrush IsNot Nothing Then e.Graphics.FillRectangle(SegmentBrush, CurrentOffset, RowBar, RowSize, PerpendicularBar)
                    CurrentOffset += RowSize + RowSpace
                Next
            Else
                CurrentOffset = Height - RowOffset - RowSize

                For ind = 0 To m_gauges - 1
                    SegmentBrush = LEDBrush(ind)
                    If SegmentBrush IsNot Nothing Then e.Graphics.FillRectangle(SegmentBrush, RowBar, CurrentOffset, PerpendicularBar, RowSize)
                    CurrentOffset -= RowSize + RowSpace
                Next
            End If
        End If

        ' Only at design time, Text is drawn centered in a colour that contrasts with ForeColor,
        ' turned vertical when the control is vertical.
        If InDesigner() Then
            Dim TextFormat As StringFormat

            If Orientation = Orientation.Horizontal Then
                TextFormat = StringFormat.GenericDefault
            Else
                TextFormat = New StringFormat(StringFormatFlags.DirectionVertical)
            End If

            Dim TextSize As SizeF = e.Graphics.MeasureString(Text, Font, PointF.Empty, TextFormat)

            Dim TextBrush As New SolidBrush(GetContrastingColor(ForeColor))
            e.Graphics.DrawString(Text, Font, TextBrush, (Width - TextSize.Width) / 2.0F, (Height - TextSize.Height) / 2.0F, TextFormat)
            TextBrush.Dispose()
            TextFormat.Dispose()
        End If

    End Sub

    Protected Overrides Sub OnMouseClick(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseClick(e)
        Dim LEDIndex As Integer = GetLEDIndex(e.X, e.Y)
        ' GetLEDIndex returns -1 for any point off a segment, so clicks there raise no event.
        If LEDIndex > -1 Then
            RaiseEvent LEDClick(Me, New LEDClickEventArgs(e.Button, LEDIndex))
        End If
    End Sub

    Protected Overrides Sub OnSizeChanged(ByVal e As EventArgs)
        MyBase.OnSizeChanged(e)
        ' Layout depends on the size, so the whole control is redrawn at once.
        Refresh()
    End Sub

    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal value As String)
            MyBase.Text = value
            Refresh()
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    <Browsable(True)>
    <DefaultValue(0)>
    Public Property Orientation() As Orientation
        Get
            Return m_orientation
        End Get
        Set(ByVal value As Orientation)
            ' The guard matters because SwapOrientation always exchanges width and height, so
            ' setting the same value again would wrongly rotate the control.
            If value <> m_orientation Then
                SwapOrientation(value)
            End If
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    <Browsable(True)>
    <DefaultValue(8)>
    Public Overridable Property NumGauges() As Integer
        Get
            Return m_gauges
        End Get
        Set(ByVal value As Integer)
            ' At least one gauge is needed, because CalcLayout divides by m_gauges.
            If (value < 1) Then Throw New ArgumentOutOfRangeException

            If value <> m_gauges Then
                m_gauges = value
                MinimumSize = GetMinSize(Orientation)
                Refresh()
            End If
        End Set
    End Property

    Public Sub New()
        ' Double buffering with full user painting avoids flicker on the frequent Refresh calls.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        MinimumSize = GetMinSize(Orientation)
    End Sub

End Class


''' <summary>
''' Carries the mouse button and the zero-based segment index, counted left to right or bottom to
''' top.
''' </summary>
Public Class LEDClickEventArgs : Inherits EventArgs

    Public Buttons As MouseButtons
    Public LEDIndex As Integer

    Public Sub New(Buttons As MouseButtons, LEDIndex As Integer)
        Me.Buttons = Buttons
        Me.LEDIndex = LEDIndex
    End Sub

End Class
