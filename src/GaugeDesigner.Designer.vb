<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GaugeDesigner
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.gbBack = New System.Windows.Forms.GroupBox()
        Me.egDesign = New DesignerGauge()
        Me.btnGradients = New System.Windows.Forms.Button()
        Me.dlgColor = New System.Windows.Forms.ColorDialog()
        Me.gbBack.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbBack
        '
        Me.gbBack.Controls.Add(Me.egDesign)
        Me.gbBack.Controls.Add(Me.btnGradients)
        Me.gbBack.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gbBack.Location = New System.Drawing.Point(0, 0)
        Me.gbBack.Name = "gbBack"
        Me.gbBack.Size = New System.Drawing.Size(74, 357)
        Me.gbBack.TabIndex = 0
        Me.gbBack.TabStop = False
        Me.gbBack.Text = "Name"
        '
        'egDesign
        '
        Me.egDesign.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.egDesign.BackColor = System.Drawing.Color.Black
        Me.egDesign.ForeColor = System.Drawing.Color.DimGray
        Me.egDesign.Location = New System.Drawing.Point(6, 48)
        Me.egDesign.MinimumSize = New System.Drawing.Size(10, 64)
        Me.egDesign.Name = "egDesign"
        Me.egDesign.NumGauges = 7
        Me.egDesign.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.egDesign.Size = New System.Drawing.Size(62, 303)
        Me.egDesign.TabIndex = 1
        Me.egDesign.Text = "EqualizerGauge1"
        Me.egDesign.Value = CType(127, UInteger)
        '
        'btnGradients
        '
        Me.btnGradients.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnGradients.Enabled = False
        Me.btnGradients.Location = New System.Drawing.Point(6, 19)
        Me.btnGradients.Name = "btnGradients"
        Me.btnGradients.Size = New System.Drawing.Size(62, 23)
        Me.btnGradients.TabIndex = 0
        Me.btnGradients.Text = "Gradients"
        Me.btnGradients.UseVisualStyleBackColor = True
        '
        'dlgColor
        '
        Me.dlgColor.AnyColor = True
        Me.dlgColor.FullOpen = True
        '
        'GaugeDesigner
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.gbBack)
        Me.Name = "GaugeDesigner"
        Me.Size = New System.Drawing.Size(74, 357)
        Me.gbBack.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents gbBack As System.Windows.Forms.GroupBox
    Friend WithEvents btnGradients As System.Windows.Forms.Button
    Friend WithEvents egDesign As DesignerGauge

    Friend WithEvents dlgColor As System.Windows.Forms.ColorDialog
End Class
