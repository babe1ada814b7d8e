''' <summary>
''' Carries one device change notification, holding whether the device is present plus the interface
''' GUID and interface path, all fixed at construction.
''' </summary>
Public Class DeviceChangeEventArgs
    Inherits EventArgs
    Public ReadOnly Present As Boolean
    Public ReadOnly InterfaceGuid As Guid
    Public ReadOnly InterfacePath As String
    Friend Sub New(ByVal Present As Boolean, ByVal InterfaceGuid As Guid, ByVal InterfacePath As String)
        Me.Present = Present
        Me.InterfaceGuid = InterfaceGuid
        Me.InterfacePath = InterfacePath
    End Sub
End Class
