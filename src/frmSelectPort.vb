''' <summary>
''' Offers the user a list of serial ports taken from DeviceList's "Ports" entries whose
''' DeviceMapping starts with "COM", showing their friendly names. Choosing one stores its mapping
''' in PortName and enables OK. The list is rebuilt on every DeviceList.DeviceChange; the handler is
''' attached on load and removed on closing.
''' </summary>
Public Class frmSelectPort
    Inherits Form

    Private _dlist() As DeviceInfo
    Private _portname As String

    Public ReadOnly Property PortName() As String
        Get
            Return _portname
        End Get
    End Property

    ''' <summary>
    ''' Maps the chosen friendly name back to its mapping. With duplicate names the last match wins,
    ''' and with no match the previous value stays.
    ''' </summary>
    Private Sub GetPortName()
        Dim pn As String
        Dim d As DeviceInfo

        ' Callers ensure that an item is selected before this runs.
        pn = lbPorts.Items.Item(lbPorts.SelectedIndex)
        For Each d In _dlist
            If d.FriendlyName = pn Then
                _portname = d.DeviceMapping
            End If
        Next
    End Sub

    Private Sub EnableOK()
        If lbPorts.SelectedIndex >= 0 Then
            GetPortName()
            btnOK.Enabled = True
        Else
            btnOK.Enabled = False
        End If
    End Sub

    Private Sub FillList()
        Dim d As DeviceInfo

        lbPorts.Items.Clear()
        ' Fetched anew on each refill; Nothing leaves the list empty.
        _dlist = DeviceList.GetDeviceInfoList("Ports")
        If Not _dlist Is Nothing Then
            For Each d In _dlist
                If d.DeviceMapping.StartsWith("COM") Then
                    lbPorts.Items.Add(d.FriendlyName)
                End If
            Next
        End If
        ' Clearing the items drops the selection, so OK stays disabled until the user picks again,
        ' while PortName keeps its last value.
        EnableOK()
    End Sub

    Private Sub lbPorts_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbPorts.SelectedIndexChanged
        EnableOK()
    End Sub

    Private Sub DeviceChanged(ByVal sender As Object, ByVal e As DeviceChangeEventArgs)
        FillList()
    End Sub

    Private Sub DeviceChanged_Async(ByVal sender As Object, ByVal e As DeviceChangeEventArgs)
        ' Change events may arrive off the UI thread, so they are queued to it with BeginInvoke,
        ' which does not wait for the refill.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New DeviceChangeEventHandler(AddressOf DeviceChanged), sender, e)
        Else
            DeviceChanged(sender, e)
        End If
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        FillList()
        ' setup and enable events
        AddHandler DeviceList.DeviceChange, AddressOf DeviceChanged_Async
        ' The handler is attached before events are switched on, and closing undoes this in the
        ' reverse order.
        DeviceList.EventEnabled = True
    End Sub

    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        ' disable and remove
        DeviceList.EventEnabled = False
        RemoveHandler DeviceList.DeviceChange, AddressOf DeviceChanged_Async

        MyBase.OnClosing(e)
    End Sub
End Class
