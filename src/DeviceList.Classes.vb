Partial Public NotInheritable Class DeviceList
    ''' <summary>
    ''' Get list of all device classes in the system, each with its name and description.
    ''' </summary>
    ''' <returns> Array of device classes, or Nothing when the classes can't be listed. </returns>
    Public Shared Function GetDeviceClassInfoList() As DeviceClassInfo()
        Dim Guids As Guid() = GetDeviceClassGuids()

        If Guids Is Nothing Then
            Return Nothing
        End If

        Dim DeviceClasses(Guids.Length - 1) As DeviceClassInfo

        For i As Integer = 0 To Guids.Length - 1
            DeviceClasses(i) = New DeviceClassInfo(Guids(i), GetClassName(Guids(i)), GetClassDescription(Guids(i)))
        Next i

        Return DeviceClasses
    End Function
End Class
