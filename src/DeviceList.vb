' Enumerates the devices of a device class through the Windows SetupAPI and reports plug and
' unplug events through a hidden window. For the Ports and Volume classes, GetDeviceInfoList first
' collects device interface paths keyed by physical device object name into an
' InterfacePathInfoList. It then walks each present device in the class, reads its registry
' properties and joins each device to an interface path through that name. Volume interface paths
' become mount point lists, while ports get their PortName registry value. EventEnabled creates a
' ListenerWindow and registers it for interface notifications, and its WndProc decodes each
' broadcast and raises the shared DeviceChange event.
Imports System.Collections.ObjectModel
Imports System.Runtime.InteropServices
Imports System.Security.Permissions

''' <summary>
''' Obtain list of devices in a device class.
''' </summary>
Partial Public NotInheritable Class DeviceList
#Region "Windows API"
#Region "GUIDs"
    ''' <summary>
    ''' GUID of "Ports (COM & LPT)" device class.
    ''' </summary>
    Private Shared GUID_DEVCLASS_PORTS As New Guid("{4d36e978-e325-11ce-bfc1-08002be10318}")

    ''' <summary>
    ''' GUID of "Volume" device class.
    ''' </summary>
    Private Shared GUID_DEVCLASS_VOLUME As New Guid("{71a27cdd-812a-11d0-bec7-08002be2092f}")

    ''' <summary>
    ''' GUID of COM ports device interface class.
    ''' </summary>
    Private Shared GUID_DEVINTERFACE_COMPORT As New Guid("{86E0D1E0-8089-11D0-9CE4-08003E301F73}")

    ''' <summary>
    ''' GUID of parallel ports device interface class.
    ''' </summary>
    Private Shared GUID_DEVINTERFACE_PARALLEL As New Guid("{97F76EF0-F883-11D0-AF1F-0000F800845C}")

    ''' <summary>
    ''' GUID of USB devices device interface class.
    ''' </summary>
    Private Shared GUID_DEVINTERFACE_USB_DEVICE As New Guid("{A5DCBF10-6530-11D2-901F-00C04FB951ED}")

    ''' <summary>
    ''' GUID of Volume device interface class.
    ''' </summary>
    Private Shared GUID_DEVINTERFACE_VOLUME As New Guid("{53f5630d-b6bf-11d0-94f2-00a0c91efb8b}")
#End Region
#Region "Constants"
    ''' <summary>
    ''' Flags for SetupDiGetClassDevs: PRESENT limits the set to devices attached now, and
    ''' DEVICEINTERFACE makes the GUID argument an interface class rather than a setup class, which
    ''' is how EnumInterfaces differs from GetDeviceInfoList.
    ''' </summary>
    Private Const DIGCF_PRESENT As UInt32 = 2
    Private Const DIGCF_DEVICEINTERFACE As UInt32 = &H10
    Private Const DIGCF_ALLCLASSES As UInt32 = 4

    ''' <summary>
    ''' Scope and key-type arguments for SetupDiOpenDevRegKey in GetDeviceStringValue, selecting the
    ''' global hardware key of the device, which is where the PortName value is read from.
    ''' </summary>
    Private Const DIREG_DEV As UInt32 = 1

    Private Const DICS_FLAG_GLOBAL As UInt32 = 1
    Private Const SPINT_ACTIVE As UInt32 = 1
    Private Const SPINT_DEFAULT As UInt32 = 2

    ''' <summary>
    ''' Access mask passed when opening the device registry key, so the key is opened for reading
    ''' only.
    ''' </summary>
    Private Const KEY_READ As UInt32 = &H20019
    ''' <summary>
    ''' Registry data types checked before a buffer is decoded; a single string is read as one
    ''' string, and a multi-string is read as several strings that are joined with commas.
    ''' </summary>
    Private Const REG_SZ As UInt32 = 1
    Private Const REG_MULTI_SZ As UInt32 = 7

    ''' <summary>
    ''' Results of RegQueryValueEx; the sizing call with no buffer may return either code, so both
    ''' are accepted as a successful probe.
    ''' </summary>
    Private Const ERROR_SUCCESS As Integer = 0
    Private Const ERROR_INSUFFICIENT_BUFFER As Integer = 122

    ''' <summary>
    ''' Failure value of SetupDiOpenDevRegKey, compared against the returned IntPtr after widening.
    ''' </summary>
    Private Const INVALID_HANDLE_VALUE As Integer = -1
    Private Const ANYSIZE_ARRAY As Integer = 1

    ''' <summary>
    ''' Property codes for SetupDiGetDeviceRegistryProperty; the physical device object name is the
    ''' key that links a class device to its interface paths.
    ''' </summary>
    Private Const SPDRP_DEVICEDESC As UInt32 = 0
    Private Const SPDRP_HARDWAREID As UInt32 = 1
    Private Const SPDRP_DRIVER As UInt32 = 9
    Private Const SPDRP_MFG As UInt32 = 11
    Private Const SPDRP_FRIENDLYNAME As UInt32 = 12
    Private Const SPDRP_PHYSICAL_DEVICE_OBJECT_NAME As UInt32 = 14

    ''' <summary>
    ''' Flags and device type used to build the notification filter in RegisterNotification;
    ''' ALL_INTERFACE_CLASSES asks for events of every interface class, so the class GUID in the
    ''' filter is not used.
    ''' </summary>
    Private Const DEVICE_NOTIFY_WINDOW_HANDLE As UInt32 = 0
    Private Const DEVICE_NOTIFY_ALL_INTERFACE_CLASSES As UInt32 = 4
    Private Const DBT_DEVTYP_DEVICEINTERFACE As UInt32 = 5
#End Region
#Region "Structures"
    ''' <summary>
    ''' Device element filled by SetupDiEnumDeviceInfo; callers set cbSize from Marshal.SizeOf
    ''' before the first call, because SetupAPI checks that size.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure SP_DEVINFO_DATA
        Public cbSize As UInt32
        Public ClassGuid As Guid
        Public DevInst As UInt32
        Public reserved As IntPtr
    End Structure

    ''' <summary>
    ''' Interface element filled by SetupDiEnumDeviceInterfaces; cbSize is set by the caller before
    ''' enumeration for the same reason.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure SP_DEVICE_INTERFACE_DATA
        Public cbSize As UInt32
        Public InterfaceClassGuid As Guid
        Public Flags As UInt32
        Public Reserved As IntPtr
    End Structure

    ''' <summary>
    ''' Detail record for 32-bit processes; the path is received into a fixed 1024-byte array, and
    ''' ReadTStr later decodes it into a string.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure SP_DEVICE_INTERFACE_DETAIL_DATA_x86
        Public cbSize As UInt32

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=&H400)>
        Public DevicePath() As Byte
    End Structure

    ''' <summary>
    ''' Detail record for 64-bit processes; only the packing differs from the 32-bit form, and
    ''' GetInterfacePath picks one by pointer size.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=8)>
    Private Structure SP_DEVICE_INTERFACE_DETAIL_DATA_x64
        Public cbSize As UInt32

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=&H400)>
        Public DevicePath() As Byte
    End Structure

    ''' <summary>
    ''' Notification filter for 32-bit processes; the layout holds a header, the class GUID and a
    ''' two-byte name field.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Private Structure DEV_BROADCAST_DEVICEINTERFACE_x86
        Public dbcc_size As UInt32
        Public dbcc_devicetype As UInt32
        Public dbcc_reserved As UInt32
        Public dbcc_classguid As Guid

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)>
        Public dbcc_name As Byte()
    End Structure

    ''' <summary>
    ''' Notification filter for 64-bit processes; its fields match the 32-bit form and only the
    ''' packing differs.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=8)>
    Private Structure DEV_BROADCAST_DEVICEINTERFACE_x64
        Public dbcc_size As UInt32
        Public dbcc_devicetype As UInt32
        Public dbcc_reserved As UInt32
        Public dbcc_classguid As Guid

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)>
        Public dbcc_name As Byte()
    End Structure
#End Region
#Region "Functions"
    ''' <summary>
    ''' SetupAPI calls that return text fill a Byte array and report RequiredSize in characters, so
    ''' callers allocate twice that many bytes.
    ''' </summary>
    <DllImport("SetupAPI.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function SetupDiBuildClassInfoList( _
        ByVal Flags As UInt32, _
        ByVal ClassGuidList As Byte(), _
        ByVal ClassGuidListSize As UInt32, _
        ByRef RequiredSize As UInt32 _
    ) As Boolean
    End Function

    <DllImport("SetupAPI.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function SetupDiClassNameFromGuid( _
        ByRef Guid As Guid, _
        ByVal ClassName As Byte(), _
        ByVal ClassNameSize As UInt32, _
        ByRef RequiredSize As UInt32 _
    ) As Boolean
    End Function

    <DllImport("SetupAPI.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function SetupDiGetClassDescription( _
        ByRef Guid As Guid, _
        ByVal ClassDescription As Byte(), _
        ByVal ClassDescriptionSize As UInt32, _
        ByRef RequiredSize As UInt32 _
    ) As Boolean
    End Function

    <DllImport("SetupAPI.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function SetupDiGetClassDevs( _
        ByRef ClassGuid As Guid, _
        ByVal Enumerator As String, _
        ByVal hwndParent As IntPtr, _
        ByVal Flags As UInt32 _
    ) As IntPtr
    End Function

    <DllImport("SetupAPI.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function SetupDiDestroyDeviceInfoList( _
        ByVal DeviceInfoSet As IntPtr _
    ) As Boolean
    End Function

    <DllImport("SetupAPI.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function SetupDiEnumDeviceInfo( _
        ByVal DeviceInfoSet As IntPtr, _
        ByVal MemberIndex As UInt32, _
        ByRef DeviceInfoData As SP_DEVINFO_DATA _
    ) As Boolean
    End Function

    ''' <summary>
    ''' Here RequiredSize is reported in bytes, so GetDeviceStringProperty allocates RequiredSize
    ''' bytes without doubling.
    ''' </summary>
    <DllImport("SetupAPI.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function SetupDiGetDeviceRegistryProperty( _
        ByVal DeviceInfoSet As IntPtr, _
        ByRef DeviceInfoData As SP_DEVINFO_DATA, _
        ByVal [Property] As UInt32, _
        ByRef PropertyRegDataType As UInt32, _
        ByVal PropertyBuffer As Byte(), _
        ByVal PropertyBufferSize As UInt32, _
        ByRef RequiredSize As UInt32 _
    ) As Boolean
    End Function

    <DllImport("SetupAPI.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function SetupDiOpenDevRegKey( _
        ByVal DeviceInfoSet As IntPtr, _
        ByRef DeviceInfoData As SP_DEVINFO_DATA, _
        ByVal Scope As UInt32, _
        ByVal HwProfile As UInt32, _
        ByVal KeyType As UInt32, _
        ByVal samDesired As UInt32 _
    ) As IntPtr
    End Function

    <DllImport("SetupAPI.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function SetupDiEnumDeviceInterfaces( _
        ByVal DeviceInfoSet As IntPtr, _
        ByRef DeviceInfoData As SP_DEVINFO_DATA, _
        ByRef InterfaceClassGuid As Guid, _
        ByVal MemberIndex As UInt32, _
        ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA _
    ) As Boolean
    End Function

    ''' <summary>
    ''' Both detail imports bind the same entry point and differ only in the structure they marshal,
    ''' so the structure layout matches the process bitness.
    ''' </summary>
    <DllImport("SetupAPI.dll", EntryPoint:="SetupDiGetDeviceInterfaceDetail", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function SetupDiGetDeviceInterfaceDetail_x86( _
        ByVal DeviceInfoSet As IntPtr, _
        ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA, _
        ByRef DeviceInterfaceDetailData As SP_DEVICE_INTERFACE_DETAIL_DATA_x86, _
        ByVal DeviceInterfaceDetailDataSize As UInt32, _
        ByRef RequiredSize As UInt32, _
        ByRef DeviceInfoData As SP_DEVINFO_DATA _
    ) As Boolean
    End Function

    <DllImport("SetupAPI.dll", EntryPoint:="SetupDiGetDeviceInterfaceDetail", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function SetupDiGetDeviceInterfaceDetail_x64( _
        ByVal DeviceInfoSet As IntPtr, _
        ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA, _
        ByRef DeviceInterfaceDetailData As SP_DEVICE_INTERFACE_DETAIL_DATA_x64, _
        ByVal DeviceInterfaceDetailDataSize As UInt32, _
        ByRef RequiredSize As UInt32, _
        ByRef DeviceInfoData As SP_DEVINFO_DATA _
    ) As Boolean
    End Function

    <DllImport("SetupAPI.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function SetupDiGetDeviceInstanceId( _
        ByVal DeviceInfoSet As IntPtr, _
        ByRef DeviceInfoData As SP_DEVINFO_DATA, _
        ByVal DeviceInstanceId As Byte(), _
        ByVal DeviceInstanceIdSize As UInt32, _
        ByRef RequiredSize As UInt32 _
    ) As Boolean
    End Function

    ''' <summary>
    ''' RegQueryValueEx returns an error code instead of a Boolean, and lpcbData is a byte count.
    ''' </summary>
    <DllImport("AdvApi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function RegQueryValueEx( _
        ByVal hKey As IntPtr, _
        ByVal ValueName As String, _
        ByVal lpReserved As IntPtr, _
        ByRef lpType As UInt32, _
        ByVal lpData As Byte(), _
        ByRef lpcbData As UInt32 _
    ) As Integer
    End Function

    <DllImport("AdvApi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function RegCloseKey( _
        ByVal hKey As IntPtr _
    ) As Integer
    End Function

    <DllImport("Kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function GetVolumeNameForVolumeMountPoint( _
        ByVal lpszVolumeMountPoint As String, _
        ByVal lpszVolumeName As Byte(), _
        ByVal cchBufferLength As UInt32 _
    ) As Boolean
    End Function

    ''' <summary>
    ''' Volume path names come back as a multi-string list, and the lengths are in characters.
    ''' </summary>
    <DllImport("Kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function GetVolumePathNamesForVolumeName( _
        ByVal lpszVolumeName As String, _
        ByVal lpszVolumePathNames As Byte(), _
        ByVal cchBufferLength As UInt32, _
        ByRef lpccReturnLength As UInt32 _
    ) As Boolean
    End Function

    ''' <summary>
    ''' Two imports of the same function, one for each filter layout, chosen in RegisterNotification
    ''' by pointer size.
    ''' </summary>
    <DllImport("User32.dll", EntryPoint:="RegisterDeviceNotification", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function RegisterDeviceNotification_x86( _
        ByVal Handle As IntPtr, _
        ByRef NotificationFilter As DEV_BROADCAST_DEVICEINTERFACE_x86, _
        ByVal Flags As UInt32 _
    ) As IntPtr
    End Function

    <DllImport("User32.dll", EntryPoint:="RegisterDeviceNotification", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function RegisterDeviceNotification_x64( _
        ByVal Handle As IntPtr, _
        ByRef NotificationFilter As DEV_BROADCAST_DEVICEINTERFACE_x64, _
        ByVal Flags As UInt32 _
    ) As IntPtr
    End Function

    <DllImport("User32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function UnregisterDeviceNotification( _
        ByVal Handle As IntPtr _
    ) As Boolean
    End Function
#End Region
#End Region
#Region "Class definitions"
    ''' <summary>
    ''' Pairs a physical device object name with one of its interface paths, as produced by
    ''' EnumInterfaces.
    ''' </summary>
    Private Class InterfacePathInfo
        Public PhysicalDeviceObjectName As String
        Public DeviceInterfacePath As String

        Public Sub New(PhysicalDeviceObjectName As String, DeviceInterfacePath As String)
            Me.PhysicalDeviceObjectName = PhysicalDeviceObjectName
            Me.DeviceInterfacePath = DeviceInterfacePath
        End Sub
    End Class

    ''' <summary>
    ''' Holds the interface paths gathered for one GetDeviceInfoList call; the same device name can
    ''' appear several times.
    ''' </summary>
    Private Class InterfacePathInfoList
        Inherits Collection(Of InterfacePathInfo)

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Linear search that returns the first path stored for the name, or Nothing when no entry
        ''' matches; for Ports, COM interfaces are enumerated before parallel and USB ones, so a COM
        ''' path wins when a device has several.
        ''' </summary>
        Default Public ReadOnly Property InterfacePath(PhysicalDeviceObjectName As String) As String
            Get
                Dim Info As InterfacePathInfo

                For Each Info In Me
                    If Info.PhysicalDeviceObjectName = PhysicalDeviceObjectName Then
                        Return Info.DeviceInterfacePath
                    End If
                Next Info

                Return Nothing
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Hidden native window whose only job is to receive WM_DEVICECHANGE broadcasts once
    ''' RegisterNotification has registered its handle.
    ''' </summary>
    <PermissionSet(SecurityAction.Demand, Name:="FullTrust")>
    Private Class ListenerWindow : Inherits NativeWindow

#Region "Windows API"
#Region "Constants"
        ''' <summary>
        ''' Disabled popup style, so the window can receive messages but is never shown and never
        ''' takes input.
        ''' </summary>
        Private Const WS_DISABLED As Integer = &H8000000
        Private Const WS_POPUP As Integer = &H80000000

        Private Const WM_DEVICECHANGE As Integer = &H219

        Private Const DBT_DEVICEARRIVAL As Integer = &H8000
        Private Const DBT_DEVICEREMOVECOMPLETE As Integer = &H8004

        Private Const DBT_DEVTYP_DEVICEINTERFACE As Integer = 5
#End Region
#Region "Structures"
        ''' <summary>
        ''' Common header at the start of every device broadcast; its size and type decide whether
        ''' the rest of the message is read.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, Pack:=1)>
        Private Structure DEV_BROADCAST_HDR
            Public dbch_size As UInt32
            Public dbch_devicetype As UInt32
            Public dbch_reserved As UInt32
        End Structure
#End Region
#End Region

        ''' <summary>
        ''' The handle is created here, so the window exists as soon as the object is constructed
        ''' and EventEnabled can register it at once.
        ''' </summary>
        Public Sub New()
            Dim Params As New CreateParams

            Params.Caption = "DeviceListListenerWindow"
            Params.Style = WS_DISABLED Or WS_POPUP

            CreateHandle(Params)
        End Sub

        ''' <summary>
        ''' Undoes the constructor; EventEnabled calls it after the notification has been
        ''' unregistered.
        ''' </summary>
        Public Sub Close()
            Try
                DestroyHandle()
            Catch ex As InvalidCastException
                ' Mono's driver can't destroy a window that belongs to no control; it is let go.
                ReleaseHandle()
            End Try
        End Sub

        ''' <summary>
        ''' Only arrival and removal-complete events of type device interface are decoded, and every
        ''' message is still passed on to the base procedure.
        ''' </summary>
        <PermissionSet(SecurityAction.Demand, Name:="FullTrust")>
        Protected Overrides Sub WndProc(ByRef m As Message)
            If m.Msg = WM_DEVICECHANGE Then
                If (m.WParam = New IntPtr(DBT_DEVICEARRIVAL)) OrElse (m.WParam = New IntPtr(DBT_DEVICEREMOVECOMPLETE)) Then
                    Dim Header As DEV_BROADCAST_HDR
                    Dim Arrived As Boolean
                    Dim Buffer As Byte()
                    Dim e As DeviceChangeEventArgs
                    Dim ClassGuid As Guid
                    Dim Index As Integer
                    Dim DevicePath As String

                    ' The header is read first to learn the real length and type before the whole
                    ' variable-size structure is copied.
                    Header = m.GetLParam(GetType(DEV_BROADCAST_HDR))

                    ' The size check prevents a zero-length buffer, because CInt(0) - 1 would make
                    ' the ReDim produce an empty array and the copy would read nothing.
                    If Header.dbch_devicetype = DBT_DEVTYP_DEVICEINTERFACE AndAlso Header.dbch_size > 0 Then
                        Arrived = m.WParam = New IntPtr(DBT_DEVICEARRIVAL)
                        ' The whole broadcast, including the name that runs past the fixed fields,
                        ' is copied into managed memory so it can be parsed by offset.
                        ReDim Buffer(CInt(Header.dbch_size) - 1)

                        Marshal.Copy(m.LParam, Buffer, 0, Buffer.Length)

                        ' Parsing starts just after the header; for example, a 12-byte header puts
                        ' the class GUID at offset 12 and the name right after it.
                        Index = Marshal.SizeOf(GetType(DEV_BROADCAST_HDR))

                        ' The GUID and then the device path are read in layout order, and each
                        ' read continues from where the previous one stopped through Index.
                        ClassGuid = BufferReader.ReadGuid(Buffer, Index)
                        DevicePath = BufferReader.ReadTStr(Buffer, Index)

                        e = New DeviceChangeEventArgs(Arrived, ClassGuid, DevicePath)

                        ' The event is raised on the thread that owns this window, with Nothing as
                        ' sender.
                        DeviceList.RaiseChangedEvent(e)
                    End If
                End If
            End If

            ' The base procedure runs for every message, decoded or not, so the default handling
            ' of the window is kept.
            MyBase.WndProc(m)
        End Sub
    End Class

#End Region
#Region "Helper functions"
    ''' <summary>
    ''' Get list of GUIDs of all device classes in the system.
    ''' </summary>
    ''' <returns> Array of system device class GUIDs. </returns>
    Private Shared Function GetDeviceClassGuids() As Guid()
        ' A first call with no buffer only reports how many classes exist, and the second call
        ' fills a buffer of that many GUIDs.
        Dim RequiredSize As UInt32

        SetupDiBuildClassInfoList(0, Nothing, 0, RequiredSize)

        If RequiredSize > 0 Then
            Dim Guids As Guid()
            Dim GuidSize As Integer
            Dim GuidList As Byte()
            Dim i As Integer
            Dim Index As Integer

            ' RequiredSize counts GUIDs, not bytes; for example, 40 classes with 16-byte GUIDs
            ' give a 640-byte list.
            ReDim Guids(CInt(RequiredSize) - 1)

            GuidSize = Marshal.SizeOf(GetType(Guid))

            ReDim GuidList(CInt(RequiredSize * GuidSize) - 1)

            ' RequiredSize is passed as both the capacity and the output, so after success it
            ' holds the count actually written, which bounds the loop.
            If SetupDiBuildClassInfoList(0, GuidList, RequiredSize, RequiredSize) Then
                For i = 0 To CInt(RequiredSize) - 1
                    ' Index starts at zero and is carried between calls, so each GUID is read from
                    ' the next position in the byte list.
                    Guids(i) = BufferReader.ReadGuid(GuidList, Index)
                Next i

                Return Guids
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Get class name of a device class.
    ''' </summary>
    ''' <param name="ClassGuid"> Guid of the device class to get class name of. </param>
    ''' <returns> Class name of a device class. </returns>
    Private Shared Function GetClassName(ClassGuid As Guid) As String
        ' The name is fetched in two passes, a sizing call and a filled call; when the sizing call
        ' reports zero, a fixed 1024-byte attempt is made instead.
        Dim Index As Integer
        Dim RequiredSize As UInt32

        SetupDiClassNameFromGuid(ClassGuid, Nothing, 0, RequiredSize)

        If RequiredSize > 0 Then
            Dim ClassName As Byte()

            ' RequiredSize is in characters; a 6-character name including its terminator needs 12
            ' bytes.
            ReDim ClassName(CInt(RequiredSize) * 2 - 1)

            If SetupDiClassNameFromGuid(ClassGuid, ClassName, RequiredSize, RequiredSize) Then
                Return BufferReader.ReadTStr(ClassName, Index)
            Else
                Return Nothing
            End If
        Else
            Dim ClassName As Byte()

            ' 1024 bytes hold 512 UTF-16 characters, which is the capacity passed in the next
            ' call.
            ReDim ClassName(1023)

            SetupDiClassNameFromGuid(ClassGuid, ClassName, 512, RequiredSize)

            If RequiredSize > 0 Then
                ' If the name fit within the 512-character buffer it is already filled; otherwise
                ' the buffer is grown to the reported size and the call is repeated.
                If RequiredSize <= 512 Then
                    Return BufferReader.ReadTStr(ClassName, Index)
                Else
                    ReDim ClassName(CInt(RequiredSize) * 2 - 1)
                    If SetupDiClassNameFromGuid(ClassGuid, ClassName, RequiredSize, RequiredSize) Then
                        Return BufferReader.ReadTStr(ClassName, Index)
                    Else
                        Return Nothing
                    End If
                End If
            Else
                Return Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Get class description of a device class.
    ''' </summary>
    ''' <param name="ClassGuid"> Guid of the device class to get class description of. </param>
    ''' <returns> Class description of a device class. </returns>
    Private Shared Function GetClassDescription(ClassGuid As Guid) As String
        ' Same two-pass pattern as GetClassName; a zero size from the probe means no description,
        ' and Nothing is returned.
        Dim RequiredSize As UInt32

        SetupDiGetClassDescription(ClassGuid, Nothing, 0, RequiredSize)

        If RequiredSize > 0 Then
            Dim ClassDescription As Byte()
            Dim Index As Integer

            ' The description size is reported in characters, so the byte buffer is twice as long.
            ReDim ClassDescription(CInt(RequiredSize) * 2 - 1)

            If SetupDiGetClassDescription(ClassGuid, ClassDescription, RequiredSize, RequiredSize) Then
                Return BufferReader.ReadTStr(ClassDescription, Index)
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Get device string value from device registry, e.g. "PortName".
    ''' </summary>
    ''' <param name="DeviceInfoSet"> Handle to a device information set. </param>
    ''' <param name="DeviceInfoData"> Information of a device. </param>
    ''' <param name="ValueName"> Value name to obtain. </param>
    ''' <returns> Device string vvalue. </returns>
    Private Shared Function GetDeviceStringValue( _
        ByVal DeviceInfoSet As IntPtr, ByVal DeviceInfoData As SP_DEVINFO_DATA, _
        ByVal ValueName As String _
    ) As String
        ' Reads a named string value from the device hardware key, returning Nothing when the key
        ' cannot be opened, the value is missing, or the value is not a REG_SZ.
        Dim DeviceRegistryKey As IntPtr
        Dim Result As Integer
        Dim RequiredSize As UInt32
        Dim DataType As UInt32
        Dim Data As Byte()
        Dim Index As Integer

        DeviceRegistryKey = SetupDiOpenDevRegKey( _
            DeviceInfoSet, DeviceInfoData, _
            DICS_FLAG_GLOBAL, 0, DIREG_DEV, KEY_READ _
        )

        If Not DeviceRegistryKey = INVALID_HANDLE_VALUE Then
            ' The key is closed on every path out.
            Try
                ' The probe passes no buffer, so only DataType and the byte size come back.
                Result = RegQueryValueEx(DeviceRegistryKey, ValueName, IntPtr.Zero, DataType, Nothing, RequiredSize)

                If (Result = ERROR_SUCCESS) OrElse (Result = ERROR_INSUFFICIENT_BUFFER) Then
                    ' Only single strings with a nonzero size are accepted; for REG_SZ the byte
                    ' size already includes the terminator, so it is allocated exactly.
                    If (DataType = REG_SZ) AndAlso (RequiredSize > 0) Then
                        ReDim Data(CInt(RequiredSize) - 1)
                        Result = RegQueryValueEx(DeviceRegistryKey, ValueName, IntPtr.Zero, DataType, Data, RequiredSize)

                        If Result = ERROR_SUCCESS Then
                            Return BufferReader.ReadTStr(Data, Index)
                        Else
                            Return Nothing
                        End If
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Finally
                RegCloseKey(DeviceRegistryKey)
            End Try
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Get device string property, e.g. Manufacturer.
    ''' </summary>
    ''' <param name="DeviceInfoSet"> Handle to a device information set. </param>
    ''' <param name="DeviceInfoData"> Information of a device. </param>
    ''' <param name="Property"> Property to get. </param>
    ''' <returns> Device string property. </returns>
    Private Shared Function GetDeviceStringProperty(ByVal DeviceInfoSet As IntPtr, ByVal DeviceInfoData As SP_DEVINFO_DATA, ByVal [Property] As UInt32) As String
        ' Two passes again: the probe reports the data type and the byte size, and only string
        ' types are read on the second pass.
        Dim RequiredSize As UInt32
        Dim DataType As UInt32
        Dim Data As Byte()
        Dim Str As String
        Dim Strings As System.Text.StringBuilder
        Dim Index As Integer

        SetupDiGetDeviceRegistryProperty( _
            DeviceInfoSet, DeviceInfoData, [Property], DataType, Nothing, 0, RequiredSize _
        )

        If RequiredSize > 0 Then
            If (DataType = REG_SZ) OrElse (DataType = REG_MULTI_SZ) Then
                ' Registry property sizes are in bytes, so the buffer is not doubled here.
                ReDim Data(CInt(RequiredSize) - 1)

                If SetupDiGetDeviceRegistryProperty( _
                    DeviceInfoSet, DeviceInfoData, [Property], DataType, Data, RequiredSize, RequiredSize _
                ) Then
                    Select Case DataType
                        Case REG_SZ
                            Return BufferReader.ReadTStr(Data, Index)

                        Case REG_MULTI_SZ
                            ' A multi-string is a run of terminated strings ended by an empty one;
                            ' for example, the list A, B followed by an empty entry becomes "A,B".
                            Strings = New System.Text.StringBuilder(CInt(RequiredSize))

                            Str = BufferReader.ReadTStr(Data, Index)
                            If Not Str = "" Then
                                Strings.Append(Str)
                            End If

                            ' Reading stops at the first empty string, which is the list
                            ' terminator, and Index carries the position from one string to the
                            ' next.
                            Do While Not Str = ""
                                Str = BufferReader.ReadTStr(Data, Index)
                                If Not Str = "" Then
                                    Strings.Append("," + Str)
                                End If
                            Loop

                            Return Strings.ToString()
                    End Select
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Get device interface path of a device.
    ''' </summary>
    ''' <param name="DeviceInfoSet"> Handle to a device information set. </param>
    ''' <param name="DeviceInterfaceData"> Information of a device interface. </param>
    ''' <returns> Device interface path of a device. </returns>
    Private Shared Function GetInterfacePath(DeviceInfoSet As IntPtr, DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA) As String
        ' Asks SetupAPI for the full path of one interface, using the structure layout that
        ' matches the process bitness.
        Dim DeviceInfoData As SP_DEVINFO_DATA
        Dim RequiredSize As UInt32
        Dim InterfaceDetailData_x64 As SP_DEVICE_INTERFACE_DETAIL_DATA_x64
        Dim InterfaceDetailData_x86 As SP_DEVICE_INTERFACE_DETAIL_DATA_x86

        DeviceInfoData = New SP_DEVINFO_DATA
        ' cbSize of the device element must be set before it is passed, even though only the
        ' detail record is used afterwards.
        DeviceInfoData.cbSize = Marshal.SizeOf(DeviceInfoData)

        ' The pointer size decides the layout: 8 bytes selects the 64-bit records and imports,
        ' anything else selects the 32-bit ones.
        If Marshal.SizeOf(GetType(IntPtr)) = 8 Then
            InterfaceDetailData_x64 = New SP_DEVICE_INTERFACE_DETAIL_DATA_x64
            ' The array must hold exactly &H400 bytes to match the SizeConst of the marshalled
            ' structure.
            ReDim InterfaceDetailData_x64.DevicePath(&H3FF)
            ' On 64-bit the native header size is 8, not the managed structure size, and SetupAPI
            ' checks this value.
            InterfaceDetailData_x64.cbSize = 8  'Always 8 for x64.

            ' Sizing call: a tiny size makes the call fail but still report RequiredSize, the
            ' number of bytes the full record needs.
            SetupDiGetDeviceInterfaceDetail_x64(DeviceInfoSet, DeviceInterfaceData, InterfaceDetailData_x64, 6, RequiredSize, Nothing)

            ' As on 32-bit, sizes above &H400 are rejected, so the second call is never handed a
            ' size larger than the fixed DevicePath array.
            If (RequiredSize > 0) AndAlso (RequiredSize <= &H400) Then
                If SetupDiGetDeviceInterfaceDetail_x64( _
                    DeviceInfoSet, DeviceInterfaceData, InterfaceDetailData_x64, _
                    RequiredSize, RequiredSize, DeviceInfoData _
                ) Then
                    Dim Index As Integer
                    Return BufferReader.ReadTStr(InterfaceDetailData_x64.DevicePath, Index)
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Else
            ' Same sequence for 32-bit processes, where the native header size is 6.
            InterfaceDetailData_x86 = New SP_DEVICE_INTERFACE_DETAIL_DATA_x86
            ReDim InterfaceDetailData_x86.DevicePath(&H3FF)
            InterfaceDetailData_x86.cbSize = 6  'Always 6 for x86.

            SetupDiGetDeviceInterfaceDetail_x86(DeviceInfoSet, DeviceInterfaceData, InterfaceDetailData_x86, 6, RequiredSize, DeviceInfoData)

            If (RequiredSize > 0) AndAlso (RequiredSize <= &H400) Then
                If SetupDiGetDeviceInterfaceDetail_x86( _
                    DeviceInfoSet, DeviceInterfaceData, InterfaceDetailData_x86, _
                    RequiredSize, RequiredSize, DeviceInfoData _
                ) Then
                    Dim Index As Integer
                    Return BufferReader.ReadTStr(InterfaceDetailData_x86.DevicePath, Index)
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Enumerate device interfaces of a device interface class.
    ''' </summary>
    ''' <param name="InterfaceClassGuid"> Guid of device interface class to enumerate. </param>
    ''' <param name="List"> Result list of device interfaces. </param>
    Private Shared Sub EnumInterfaces(InterfaceClassGuid As Guid, List As InterfacePathInfoList)
        ' Fills List with every interface path of the given interface class, paired with the
        ' physical device object name of the device that owns it.
        Dim DeviceInfoSet As IntPtr
        Dim DeviceInfoData As SP_DEVINFO_DATA
        Dim Index As UInt32
        Dim j As UInt32
        Dim DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA
        Dim PhysicalDeviceObjectName As String
        Dim DeviceInterfacePath As String

        ' DIGCF_DEVICEINTERFACE makes the set contain devices that expose this interface class,
        ' and DIGCF_PRESENT drops devices that are not attached.
        DeviceInfoSet = SetupDiGetClassDevs(InterfaceClassGuid, Nothing, IntPtr.Zero, DIGCF_PRESENT Or DIGCF_DEVICEINTERFACE)

        If Not (DeviceInfoSet = IntPtr.Zero) Then
            DeviceInfoData = New SP_DEVINFO_DATA
            DeviceInfoData.cbSize = Marshal.SizeOf(DeviceInfoData)

            ' Enumeration continues until SetupDiEnumDeviceInfo fails, which happens once Index
            ' passes the last device.
            Do While SetupDiEnumDeviceInfo(DeviceInfoSet, Index, DeviceInfoData)
                PhysicalDeviceObjectName = GetDeviceStringProperty(DeviceInfoSet, DeviceInfoData, SPDRP_PHYSICAL_DEVICE_OBJECT_NAME)

                ' Devices without a physical object name are skipped, because that name is the
                ' only key GetDeviceInfoList uses to find their paths again.
                If Not (PhysicalDeviceObjectName = "") Then
                    DeviceInterfaceData = New SP_DEVICE_INTERFACE_DATA
                    DeviceInterfaceData.cbSize = Marshal.SizeOf(DeviceInterfaceData)

                    ' The interface index restarts for each device, and each device may add
                    ' several entries to List.
                    j = 0

                    Do While SetupDiEnumDeviceInterfaces( _
                        DeviceInfoSet, DeviceInfoData, InterfaceClassGuid, j, DeviceInterfaceData _
                    )
                        DeviceInterfacePath = GetInterfacePath(DeviceInfoSet, DeviceInterfaceData)

                        ' Empty or failed paths are not stored, so the indexer never returns an
                        ' empty string from this list.
                        If Not (DeviceInterfacePath = "") Then
                            List.Add(New InterfacePathInfo(PhysicalDeviceObjectName, DeviceInterfacePath))
                        End If

                        j += 1
                    Loop
                End If

                Index += 1
            Loop

            ' The set is destroyed only after all interface paths have been read from it.
            SetupDiDestroyDeviceInfoList(DeviceInfoSet)
        End If
    End Sub

    ''' <summary>
    ''' Turns a volume interface path into its mount points, such as drive letters, without trailing
    ''' backslashes; Nothing is returned when it has none.
    ''' </summary>
    Private Shared Function GetVolumePaths(DeviceInstancePath As String) As String()
        Dim Buffer As Byte() = New Byte(&HFF) {}
        Dim VolumeName As String
        Dim RequiredSize As UInt32
        Dim Index As Integer

        ' The mount point must end in a backslash; the 256-byte buffer is passed as 128
        ' characters.
        If GetVolumeNameForVolumeMountPoint(DeviceInstancePath + "\", Buffer, Buffer.Length \ 2) Then
            Dim NameIndex As Integer

            VolumeName = BufferReader.ReadTStr(Buffer, NameIndex)

            If Not (VolumeName = "") Then
                ' A sizing call with no buffer reports the length of the multi-string list in
                ' characters.
                GetVolumePathNamesForVolumeName(VolumeName, Nothing, 0, RequiredSize)

                If RequiredSize > 0 Then
                    ' The reported length is in characters; 10 characters require 20 bytes.
                    ReDim Buffer(CInt(RequiredSize) * 2 - 1)

                    If GetVolumePathNamesForVolumeName(VolumeName, Buffer, RequiredSize, RequiredSize) Then
                        Dim Paths As Collection(Of String)
                        Dim Path As String
                        Dim VolumePaths As String()
                        Dim i As Integer

                        Paths = New Collection(Of String)

                        Path = BufferReader.ReadTStr(Buffer, Index)

                        ' Paths are read until the empty terminator; for example, "C:\" and
                        ' "D:\mnt\" become "C:" and "D:\mnt".
                        Do While Not (Path = "")
                            If Path.EndsWith("\") Then
                                Paths.Add(Path.Substring(0, Path.Length - 1))
                            Else
                                Paths.Add(Path)
                            End If

                            Path = BufferReader.ReadTStr(Buffer, Index)
                        Loop

                        If Paths.Count > 0 Then
                            ReDim VolumePaths(Paths.Count - 1)

                            For i = 0 To Paths.Count - 1
                                VolumePaths(i) = Paths(i)
                            Next i

                            Return VolumePaths
                        Else
                            Return Nothing
                        End If
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Get device instance id of a device.
    ''' </summary>
    ''' <param name="DeviceInfoSet"> Handle to a device information set. </param>
    ''' <param name="DeviceInfoData"> Information of a device. </param>
    ''' <returns> Device instance id of a device. </returns>
    Private Shared Function GetDeviceInstanceId(DeviceInfoSet As IntPtr, DeviceInfoData As SP_DEVINFO_DATA) As String
        ' Two-pass read of the device instance id; the probe size is in characters, so the buffer
        ' is doubled.
        Dim RequiredSize As UInt32
        Dim DeviceInstanceId As Byte()
        Dim Index As Integer

        SetupDiGetDeviceInstanceId(DeviceInfoSet, DeviceInfoData, Nothing, 0, RequiredSize)

        If RequiredSize > 0 Then
            ReDim DeviceInstanceId(CInt(RequiredSize) * 2 - 1)

            If SetupDiGetDeviceInstanceId(DeviceInfoSet, DeviceInfoData, DeviceInstanceId, RequiredSize, RequiredSize) Then
                Return BufferReader.ReadTStr(DeviceInstanceId, Index)
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Registers the window for device interface events and returns the notification handle; a zero
    ''' window is returned unchanged, so the caller sees zero and EventEnabled reads False.
    ''' </summary>
    Private Shared Function RegisterNotification(hWnd As IntPtr) As IntPtr
        Dim hDevNotify As IntPtr

        If hWnd = IntPtr.Zero Then
            Return hWnd
        Else
            Dim Filter_x86 As DEV_BROADCAST_DEVICEINTERFACE_x86
            Dim Filter_x64 As DEV_BROADCAST_DEVICEINTERFACE_x64

            If Marshal.SizeOf(GetType(IntPtr)) = 8 Then
                Filter_x64 = New DEV_BROADCAST_DEVICEINTERFACE_x64
                ' A fixed size of 32 bytes is written into the filter header instead of the
                ' marshalled size.
                Filter_x64.dbcc_size = 32
                Filter_x64.dbcc_devicetype = DBT_DEVTYP_DEVICEINTERFACE
                Filter_x64.dbcc_classguid = Guid.Empty
                ' The name array must match its SizeConst of 2 before the filter is marshalled.
                ReDim Filter_x64.dbcc_name(1)

                hDevNotify = RegisterDeviceNotification_x64(hWnd, Filter_x64, DEVICE_NOTIFY_ALL_INTERFACE_CLASSES)
            Else
                Filter_x86 = New DEV_BROADCAST_DEVICEINTERFACE_x86
                Filter_x86.dbcc_size = 32
                Filter_x86.dbcc_devicetype = DBT_DEVTYP_DEVICEINTERFACE
                Filter_x86.dbcc_classguid = Guid.Empty
                ReDim Filter_x86.dbcc_name(1)

                hDevNotify = RegisterDeviceNotification_x86(hWnd, Filter_x86, DEVICE_NOTIFY_ALL_INTERFACE_CLASSES)
            End If

            Return hDevNotify
        End If
    End Function

    ''' <summary>
    ''' Called from ListenerWindow.WndProc, so handlers run on the thread that created the listener.
    ''' </summary>
    Friend Shared Sub RaiseChangedEvent(EventArgs As DeviceChangeEventArgs)
        RaiseEvent DeviceChange(Nothing, EventArgs)
    End Sub


#End Region

    ''' <summary>
    ''' A private constructor prevents instances; every member is shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Get list of devices in a device class.
    ''' </summary>
    ''' <param name="DeviceClassGuid"> Guid of the device class to get device info list of.. </param>
    ''' <returns> Array of devices. </returns>
    ''' <remark> Currently only device classe "Ports", "Ports (COM & LPT)" and "Volume" are supported for deviceinterfacce-port-mappings. </remark>
    Public Shared Function GetDeviceInfoList(DeviceClassGuid As Guid) As DeviceInfo()
        ' First builds a name-to-interface-path table for supported classes, then enumerates every
        ' present device in DeviceClassGuid and builds one DeviceInfo per device.
        Dim DeviceInterfaces As InterfacePathInfoList
        Dim DeviceInfoSet As IntPtr
        Dim DeviceInfoData As SP_DEVINFO_DATA
        Dim Index As UInt32
        Dim DevInstId As String
        Dim PortPath As String
        Dim PortName As String
        Dim DeviceInterfacePath As String
        Dim VolumePaths As String()
        Dim i As Integer
        Dim Device As DeviceInfo
        Dim Devices As Collection(Of DeviceInfo)
        Dim DeviceInfoList As DeviceInfo()
        Dim j As Integer

        DeviceInterfaces = New InterfacePathInfoList

        ' Only Ports and Volume fill the table; for any other class it stays empty, so
        ' DeviceInterfacePath and PortName stay Nothing.
        Select Case DeviceClassGuid
            Case GUID_DEVCLASS_PORTS
                EnumInterfaces(GUID_DEVINTERFACE_COMPORT, DeviceInterfaces)
                EnumInterfaces(GUID_DEVINTERFACE_PARALLEL, DeviceInterfaces)
                EnumInterfaces(GUID_DEVINTERFACE_USB_DEVICE, DeviceInterfaces)

            Case GUID_DEVCLASS_VOLUME
                'Here we only care about volumes on drives or media.
                EnumInterfaces(GUID_DEVINTERFACE_VOLUME, DeviceInterfaces)
        End Select

        ' This set is built from the setup class GUID, not an interface class, so it lists the
        ' devices as they appear in that class.
        DeviceInfoSet = SetupDiGetClassDevs(DeviceClassGuid, Nothing, IntPtr.Zero, DIGCF_PRESENT)

        If Not (DeviceInfoSet = IntPtr.Zero) Then
            Devices = New Collection(Of DeviceInfo)

            DeviceInfoData = New SP_DEVINFO_DATA
            DeviceInfoData.cbSize = System.Runtime.InteropServices.Marshal.SizeOf(DeviceInfoData)

            ' Index starts at zero and rises until SetupDiEnumDeviceInfo fails after the last
            ' device.
            Do While SetupDiEnumDeviceInfo(DeviceInfoSet, Index, DeviceInfoData)
                DevInstId = GetDeviceInstanceId(DeviceInfoSet, DeviceInfoData)
                ' The physical object name is the join key; it is looked up in the table built by
                ' EnumInterfaces.
                PortPath = GetDeviceStringProperty(DeviceInfoSet, DeviceInfoData, SPDRP_PHYSICAL_DEVICE_OBJECT_NAME)
                ' Both values are reset on each pass so nothing carries over from the previous
                ' device.
                PortName = Nothing
                DeviceInterfacePath = Nothing

                Select Case DeviceClassGuid
                    Case GUID_DEVCLASS_PORTS
                        DeviceInterfacePath = DeviceInterfaces.InterfacePath(PortPath)
                        ' For ports, the display port name comes from the PortName value in the
                        ' device hardware key.
                        PortName = GetDeviceStringValue(DeviceInfoSet, DeviceInfoData, "PortName")

                    Case GUID_DEVCLASS_VOLUME
                        DeviceInterfacePath = DeviceInterfaces.InterfacePath(PortPath)

                        If Not (DeviceInterfacePath = "") Then
                            VolumePaths = GetVolumePaths(DeviceInterfacePath)

                            ' Mount points are joined with "; "; for example, C: and D:\mnt give
                            ' "C:; D:\mnt", and PortName stays Nothing when there are none.
                            If (Not (VolumePaths Is Nothing)) AndAlso (VolumePaths.Count > 0) Then
                                For i = 0 To VolumePaths.Length - 2
                                    PortName &= VolumePaths(i) & "; "
                                Next i

                                PortName &= VolumePaths(VolumePaths.Length - 1)
                            End If
                        End If
                End Select
                ' Every property is read again for each device; a missing property gives Nothing
                ' rather than skipping the device.
                Device = New DeviceInfo _
                    (GetDeviceStringProperty(DeviceInfoSet, DeviceInfoData, SPDRP_DEVICEDESC), _
                     GetDeviceStringProperty(DeviceInfoSet, DeviceInfoData, SPDRP_MFG), _
                     PortName, _
                     DevInstId, _
                     GetDeviceStringProperty(DeviceInfoSet, DeviceInfoData, SPDRP_HARDWAREID), _
                     GetDeviceStringProperty(DeviceInfoSet, DeviceInfoData, SPDRP_DRIVER), _
                     GetDeviceStringProperty(DeviceInfoSet, DeviceInfoData, SPDRP_FRIENDLYNAME), _
                     PortPath, _
                     DeviceInterfacePath _
                     )
                Devices.Add(Device)

                Index += 1
            Loop

            ' The set is released before the result array is built, since all data has already
            ' been copied into managed objects.
            SetupDiDestroyDeviceInfoList(DeviceInfoSet)

            ' An empty class gives Nothing, not an empty array.
            If Devices.Count > 0 Then
                ReDim DeviceInfoList(Devices.Count - 1)

                For j = 0 To Devices.Count - 1
                    DeviceInfoList(j) = Devices(j)
                Next j

                Return DeviceInfoList
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Get list of devices in a device class.
    ''' </summary>
    ''' <param name="DeviceClassName"> Name of the device class to get device info list of.. </param>
    ''' <returns> Array of devices. </returns>
    ''' <remark> Currently only device classes "Ports", "Ports (COM & LPT)" and "Volume" are supported. </remark>
    Public Shared Function GetDeviceInfoList(DeviceClassName As String) As DeviceInfo()
        ' Resolves the class name to its GUID through GetDeviceClassInfoList and delegates to the
        ' GUID overload, using the first class whose Name matches.
        Dim DeviceClasses As DeviceClassInfo()
        Dim DeviceClass As DeviceClassInfo
        Dim i As Integer

        DeviceClasses = GetDeviceClassInfoList()

        If (Not (DeviceClasses Is Nothing)) AndAlso (DeviceClasses.Length > 0) Then
            For i = 0 To DeviceClasses.Length - 1
                DeviceClass = DeviceClasses(i)
                If DeviceClass.Name = DeviceClassName Then
                    Return GetDeviceInfoList(DeviceClass.Guid)
                End If
            Next i

            Return Nothing
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Shared listener window and notification handle; they are created and released together by
    ''' EventEnabled.
    ''' </summary>
    Private Shared m_listener As ListenerWindow
    Private Shared m_notification As IntPtr

    ''' <summary>
    ''' Enable or disable device information change notification.
    ''' </summary>
    ''' <value> 
    ''' Set to True to enable device information change notification.<br/> 
    ''' Set to False to disable device information change notification.
    ''' </value>
    ''' <returns> 
    ''' True if device information change notiffication is enabled.
    ''' </returns>
    Public Shared Property EventEnabled() As Boolean
        Get
            ' Enabled means a notification handle exists, so a listener whose registration
            ' returned zero still reads False.
            Return Not (m_notification = IntPtr.Zero)
        End Get

        Set(value As Boolean)
            If value Then
                ' A listener is created only when none exists, so setting True again, even after a
                ' failed registration, does nothing.
                If m_listener Is Nothing Then
                    m_listener = New ListenerWindow
                    m_notification = RegisterNotification(m_listener.Handle)
                End If
            Else
                ' The notification is unregistered before the window is closed, so no broadcast
                ' arrives for a handle that is being destroyed.
                If Not (m_notification = IntPtr.Zero) Then
                    UnregisterDeviceNotification(m_notification)
                    m_notification = Nothing
                End If

                If Not (m_listener Is Nothing) Then
                    m_listener.Close()
                    m_listener = Nothing
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Counts the handlers attached to DeviceChange through the backing delegate field that VB
    ''' generates for the event, and gives zero when none are attached.
    ''' </summary>
    Public Shared ReadOnly Property DeviceChangeListeners() As Integer
        Get
            If DeviceChangeEvent Is Nothing Then
                Return 0
            Else
                Return DeviceChangeEvent.GetInvocationList.Count
            End If
        End Get
    End Property

    ''' <summary>
    ''' Raised when there is a change in device information.
    ''' </summary>
    Public Shared Event DeviceChange As DeviceChangeEventHandler
End Class
