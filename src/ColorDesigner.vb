''' <summary>
''' Keeps a row of level colors and a matching row of peak colors, and lets a coupling control
''' decide whether peaks are edited freely, copied from the levels, or derived as brightened levels.
''' Edits to the levels, edits to the peaks while they are editable, and changes of coupling mode
''' all end in the single ColorsChanged event. NumLevels resizes the label table and both color rows
''' together, and LevelText relies on that table layout to find each label by index.
''' </summary>
Public Class ColorDesigner

    ''' <summary>
    ''' The label table holds NumLevels+2 rows with the labels in rows 1 to NumLevels, so level
    ''' Index sits in column 0, row Index+1, and an index outside the gauge count throws.
    ''' </summary>
    Private Function LevelLabel(ByVal Index As Integer) As Label
        If Index >= 0 AndAlso Index < gdLevels.NumGauges Then
            Return DirectCast(tlpLevels.GetControlFromPosition(0, Index + 1), Label)
        Else
            Throw New IndexOutOfRangeException()
        End If
    End Function

    Public Event ColorsChanged As System.EventHandler
    Private Sub Changed()
        RaiseEvent ColorsChanged(Me, System.EventArgs.Empty)
    End Sub

    Default Public Property LevelColor(ByVal Index As Integer) As System.Drawing.Color
        Get
            Return gdLevels(Index)
        End Get
        Set(ByVal value As System.Drawing.Color)
            ' Only the peak at this index is updated to follow the chosen coupling, and with no
            ' coupling the peak is left as it was.
            gdLevels(Index) = value
            Select Case cDepend.Dependency
                Case Dependency.DoubledBrightness
                    SetDoubledPeakColor(Index)
                Case Dependency.IdenticCopy
                    gdPeaks(Index) = gdLevels(Index)
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Scales all channels by one factor so the hue is kept and the brightest channel is at most
    ''' 255. For (100,50,0) the max is 100, so the scale is 2 and the result is (200,100,0). For
    ''' (200,100,50) the scale is 1.275, giving (255,128,64) after CInt rounding.
    ''' </summary>
    Private Sub SetDoubledPeakColor(ByVal Index As Integer)
        Dim col As System.Drawing.Color = gdLevels(Index)
        Dim max As Byte = Math.Max(col.R, Math.Max(col.G, col.B))
        Dim scale As Double
        If max > 127 Then
            scale = 255 / max
        Else
            scale = 2
        End If
        gdPeaks(Index) = System.Drawing.Color.FromArgb(CInt(col.R * scale), CInt(col.G * scale), CInt(col.B * scale))
    End Sub

    Private Sub SetPeakColors()
        Select Case cDepend.Dependency
            Case Dependency.DoubledBrightness
                For i As Integer = 0 To NumLevels - 1
                    SetDoubledPeakColor(i)
                Next
            Case Dependency.IdenticCopy
                For i As Integer = 0 To NumLevels - 1
                    gdPeaks(i) = gdLevels(i)
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Any change to the levels rebuilds every coupled peak before listeners are told, so they
    ''' never see stale peaks.
    ''' </summary>
    Private Sub gdLevels_ColorsChanged(sender As Object, e As EventArgs) Handles gdLevels.ColorsChanged
        Select Case cDepend.Dependency
            Case Dependency.DoubledBrightness, Dependency.IdenticCopy
                SetPeakColors()
        End Select
        Changed()
    End Sub

    Public Property PeakColor(ByVal Index As Integer) As System.Drawing.Color
        Get
            Return gdPeaks(Index)
        End Get
        Set(ByVal value As System.Drawing.Color)
            ' Writes are dropped while peaks are coupled, because they would be overwritten.
            If Dependency = Dependency.None Then
                gdPeaks(Index) = value
            End If
        End Set
    End Property

    Private Sub gdPeaks_ColorsChanged(sender As Object, e As EventArgs) Handles gdPeaks.ColorsChanged
        ' While the peak row is disabled, peaks change only because they are being derived, and
        ' the handlers doing that raise Changed themselves.
        If gdPeaks.Enabled Then
            Changed()
        End If
    End Sub

    Public Property Dependency() As Dependency
        Get
            Return cDepend.Dependency
        End Get
        Set(ByVal value As Dependency)
            cDepend.Dependency = value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(8)>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)>
    Public Property NumLevels() As Integer
        Get
            Return gdLevels.NumGauges
        End Get
        Set(ByVal value As Integer)
            ' The table is resized before the gauges, and each label row is given 100/value
            ' percent of the height. For example, going from 8 to 5 removes three trailing label
            ' rows and sets each remaining row to 20%.
            If gdLevels.NumGauges <> value Then
                Dim l As Control
                ' Each pass removes the last label row, which is the one just above the final
                ' fixed row.
                While tlpLevels.RowCount > value + 2
                    l = tlpLevels.GetControlFromPosition(0, tlpLevels.RowCount - 2)
                    tlpLevels.Controls.Remove(l)
                    tlpLevels.RowStyles.RemoveAt(tlpLevels.RowCount - 2)
                    tlpLevels.RowCount -= 1
                End While
                For n As Integer = 1 To tlpLevels.RowCount - 2
                    tlpLevels.RowStyles(n).Height = CSng(100 / value)
                Next
                While tlpLevels.RowCount < value + 2
                    tlpLevels.RowCount += 1
                    ' A new row is inserted just before the final fixed row and holds an empty
                    ' auto-sized label.
                    tlpLevels.RowStyles.Insert(tlpLevels.RowCount - 2, New RowStyle(SizeType.Percent, CSng(100 / value)))
                    l = New Label()
                    l.Anchor = AnchorStyles.None
                    l.Text = Nothing
                    l.AutoSize = True
                    tlpLevels.Controls.Add(l, 0, tlpLevels.RowCount - 2)
                End While
                gdPeaks.NumGauges = value
                gdLevels.NumGauges = value
            End If
        End Set
    End Property

    Public Property LevelText(ByVal Index As Integer) As String
        Get
            Return LevelLabel(Index).Text
        End Get
        Set(ByVal value As String)
            LevelLabel(Index).Text = value
        End Set
    End Property

    Private Sub cDepend_Changed(sender As Object, e As EventArgs) Handles cDepend.Changed
        ' Peaks can be edited only with no coupling, and otherwise they are recomputed at once
        ' from the current levels.
        If cDepend.Dependency = Dependency.None Then
            gdPeaks.Enabled = True
        Else
            gdPeaks.Enabled = False
            SetPeakColors()
        End If
        Changed()
    End Sub
End Class
