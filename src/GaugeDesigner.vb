''' <summary>
''' Lets the user set a color for each index of egDesign: a left click opens the color dialog on the
''' current color, and a right click clears it to Color.Empty. After each change the gradient button
''' is enabled or disabled by egDesign.CanCreateGradients. User edits and gradient creation raise
''' ColorsChanged, while the default Color indexer and NumGauges pass straight through to egDesign.
''' </summary>
Public Class GaugeDesigner
    Inherits UserControl


    Private Sub EnableGradientBtn()
        btnGradients.Enabled = egDesign.CanCreateGradients()
    End Sub

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)>
    Default Public Property Color(ByVal Index As Integer) As System.Drawing.Color
        Get
            Return egDesign(Index)
        End Get

        Set(ByVal Value As System.Drawing.Color)
            ' Setting a color from code refreshes the gradient button but does not raise
            ' ColorsChanged.
            egDesign(Index) = Value
            EnableGradientBtn()
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)>
    Public Overrides Property Text As String
        Get
            Return gbBack.Text
        End Get

        Set(ByVal Value As String)
            gbBack.Text = Value
        End Set
    End Property

    Public Event ColorsChanged As EventHandler

    Private Sub Changed()
        RaiseEvent ColorsChanged(Me, EventArgs.Empty)
    End Sub

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)>
    Public Property NumGauges As Integer
        Get
            Return egDesign.NumGauges
        End Get

        Set(ByVal Value As Integer)
            ' Value becomes a mask of the lowest Value bits, for example 3 gauges give 7 (binary
            ' 111). The count is raised before the mask, and the mask is lowered before the count,
            ' so Value never holds a bit past the current count. An equal count changes nothing.
            If Value > egDesign.NumGauges Then
                egDesign.NumGauges = Value
                egDesign.Value = CUInt(2 ^ Value - 1)
            ElseIf Value < egDesign.NumGauges Then
                egDesign.Value = CUInt(2 ^ Value - 1)
                egDesign.NumGauges = Value
            End If
        End Set
    End Property

    Private Sub egDesign_LEDClick(ByVal sender As Object, ByVal e As LEDClickEventArgs) Handles egDesign.LEDClick
        If e.Buttons = MouseButtons.Left Then
            dlgColor.Color = egDesign(e.LEDIndex)
            If dlgColor.ShowDialog() = DialogResult.OK Then
                egDesign(e.LEDIndex) = dlgColor.Color
                EnableGradientBtn()
                Changed()
            End If
        ElseIf e.Buttons = MouseButtons.Right Then
            egDesign(e.LEDIndex) = System.Drawing.Color.Empty
            EnableGradientBtn()
            Changed()
        End If
    End Sub

    Private Sub btnGradients_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGradients.Click
        egDesign.CreateGradients()
        EnableGradientBtn()
        Changed()
    End Sub

End Class
