<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ColorDesigner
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
        Me.tlpMain = New System.Windows.Forms.TableLayoutPanel()
        Me.gdLevels = New AnalyzerFrontendDesigner.GaugeDesigner()
        Me.gdPeaks = New AnalyzerFrontendDesigner.GaugeDesigner()
        Me.tlpLevels = New System.Windows.Forms.TableLayoutPanel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.cDepend = New AnalyzerFrontendDesigner.Coupling()
        Me.tlpMain.SuspendLayout()
        Me.tlpLevels.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlpMain
        '
        Me.tlpMain.ColumnCount = 3
        Me.tlpMain.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 35.0!))
        Me.tlpMain.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 35.0!))
        Me.tlpMain.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 30.0!))
        Me.tlpMain.Controls.Add(Me.gdLevels, 0, 1)
        Me.tlpMain.Controls.Add(Me.gdPeaks, 1, 1)
        Me.tlpMain.Controls.Add(Me.tlpLevels, 2, 1)
        Me.tlpMain.Controls.Add(Me.cDepend, 0, 0)
        Me.tlpMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlpMain.Location = New System.Drawing.Point(0, 0)
        Me.tlpMain.Name = "tlpMain"
        Me.tlpMain.RowCount = 2
        Me.tlpMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.tlpMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpMain.Size = New System.Drawing.Size(224, 309)
        Me.tlpMain.TabIndex = 0
        '
        'gdLevels
        '
        Me.gdLevels.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gdLevels.Location = New System.Drawing.Point(3, 33)
        Me.gdLevels.Name = "gdLevels"
        Me.gdLevels.NumGauges = 7
        Me.gdLevels.Size = New System.Drawing.Size(72, 273)
        Me.gdLevels.TabIndex = 1
        Me.gdLevels.Text = "Levels"
        '
        'gdPeaks
        '
        Me.gdPeaks.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gdPeaks.Location = New System.Drawing.Point(81, 33)
        Me.gdPeaks.Name = "gdPeaks"
        Me.gdPeaks.NumGauges = 7
        Me.gdPeaks.Size = New System.Drawing.Size(72, 273)
        Me.gdPeaks.TabIndex = 2
        Me.gdPeaks.Text = "Peaks"
        '
        'tlpLevels
        '
        Me.tlpLevels.ColumnCount = 1
        Me.tlpLevels.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpLevels.Controls.Add(Me.Label1, 0, 1)
        Me.tlpLevels.Controls.Add(Me.Label2, 0, 2)
        Me.tlpLevels.Controls.Add(Me.Label3, 0, 3)
        Me.tlpLevels.Controls.Add(Me.Label4, 0, 4)
        Me.tlpLevels.Controls.Add(Me.Label6, 0, 6)
        Me.tlpLevels.Controls.Add(Me.Label7, 0, 7)
        Me.tlpLevels.Controls.Add(Me.Label5, 0, 5)
        Me.tlpLevels.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlpLevels.Location = New System.Drawing.Point(159, 33)
        Me.tlpLevels.Name = "tlpLevels"
        Me.tlpLevels.RowCount = 9
        Me.tlpLevels.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 48.0!))
        Me.tlpLevels.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 14.28571!))
        Me.tlpLevels.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 14.28571!))
        Me.tlpLevels.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 14.28571!))
        Me.tlpLevels.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 14.28571!))
        Me.tlpLevels.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 14.28571!))
        Me.tlpLevels.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 14.28571!))
        Me.tlpLevels.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 14.28571!))
        Me.tlpLevels.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 4.0!))
        Me.tlpLevels.Size = New System.Drawing.Size(62, 273)
        Me.tlpLevels.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(31, 57)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(0, 13)
        Me.Label1.TabIndex = 0
        '
        'Label2
        '
        Me.Label2.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(31, 88)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(0, 13)
        Me.Label2.TabIndex = 1
        '
        'Label3
        '
        Me.Label3.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(31, 119)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(0, 13)
        Me.Label3.TabIndex = 2
        '
        'Label4
        '
        Me.Label4.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(31, 150)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(0, 13)
        Me.Label4.TabIndex = 3
        '
        'Label6
        '
        Me.Label6.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(31, 212)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(0, 13)
        Me.Label6.TabIndex = 5
        '
        'Label7
        '
        Me.Label7.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(31, 243)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(0, 13)
        Me.Label7.TabIndex = 6
        '
        'Label5
        '
        Me.Label5.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(31, 181)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(0, 13)
        Me.Label5.TabIndex = 4
        '
        'cDepend
        '
        Me.cDepend.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tlpMain.SetColumnSpan(Me.cDepend, 2)
        Me.cDepend.Location = New System.Drawing.Point(3, 3)
        Me.cDepend.Name = "cDepend"
        Me.cDepend.Size = New System.Drawing.Size(150, 24)
        Me.cDepend.TabIndex = 0
        '
        'ColorDesigner
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.tlpMain)
        Me.Name = "ColorDesigner"
        Me.Size = New System.Drawing.Size(224, 309)
        Me.tlpMain.ResumeLayout(False)
        Me.tlpLevels.ResumeLayout(False)
        Me.tlpLevels.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tlpMain As TableLayoutPanel
    Friend WithEvents gdLevels As GaugeDesigner
    Friend WithEvents gdPeaks As GaugeDesigner
    Friend WithEvents tlpLevels As TableLayoutPanel
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents Label7 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents cDepend As Coupling
End Class
