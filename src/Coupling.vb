''' <summary>
''' A combo box picks the coupling mode, and the selected index is converted straight to the
''' Dependency value of the same number. Every selection change is passed on as Changed, so a host
''' can re-derive its dependent colors.
''' </summary>
Public Class Coupling

    Public Event Changed As System.EventHandler
    Private Sub cbDepend_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbDepend.SelectedIndexChanged
        RaiseEvent Changed(Me, System.EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' Makes sure the first entry is selected once the control loads, if nothing was selected
        ' before.
        If cbDepend.SelectedIndex < 0 Then cbDepend.SelectedIndex = 0
    End Sub

    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)>
    <System.ComponentModel.DefaultValue(CByte(0))>
    <System.ComponentModel.Browsable(True)>
    Public Property Dependency As Dependency
        Get
            ' With no selection yet, the result counts as no coupling.
            If cbDepend.SelectedIndex < 0 Then
                Return Dependency.None
            Else
                Return CType(CByte(cbDepend.SelectedIndex), Dependency)
            End If
        End Get
        Set(value As Dependency)
            cbDepend.SelectedIndex = CByte(value)
        End Set
    End Property
End Class
