''' <summary>
''' Groups nine strings describing one device, each a plain read-write property over a private field
''' that stores values as given, with no parsing or validation. The Friend constructor assigns all
''' nine in order through the setters. A default instance has Nothing in every property. Being a
''' Structure, an assignment copies all nine string references, so changing a property on the copy
''' leaves the original unchanged.
''' </summary>
Public Structure DeviceInfo
    '
    Private m_Description As String
    Public Property Description() As String
        Get
            Return m_Description
        End Get
        Set(ByVal value As String)
            m_Description = value
        End Set
    End Property
    '
    Private m_Manufacturer As String
    Public Property Manufacturer() As String
        Get
            Return m_Manufacturer
        End Get
        Set(ByVal value As String)
            m_Manufacturer = value
        End Set
    End Property
    '
    Private m_DeviceMapping As String
    Public Property DeviceMapping() As String
        Get
            Return m_DeviceMapping
        End Get
        Set(ByVal value As String)
            m_DeviceMapping = value
        End Set
    End Property
    '
    Private m_DeviceInstanceId As String
    Public Property DeviceInstanceId() As String
        Get
            Return m_DeviceInstanceId
        End Get
        Set(ByVal value As String)
            m_DeviceInstanceId = value
        End Set
    End Property
    '
    Private m_HardwareId As String
    Public Property HardwareId() As String
        Get
            Return m_HardwareId
        End Get
        Set(ByVal value As String)
            m_HardwareId = value
        End Set
    End Property
    '
    Private m_Driver As String
    Public Property Driver() As String
        Get
            Return m_Driver
        End Get
        Set(ByVal value As String)
            m_Driver = value
        End Set
    End Property
    '
    Private m_FriendlyName As String
    Public Property FriendlyName() As String
        Get
            Return m_FriendlyName
        End Get
        Set(ByVal value As String)
            m_FriendlyName = value
        End Set
    End Property
    '
    Private m_PhysicalDeviceObjectName As String
    Public Property PhysicalDeviceObjectName() As String
        Get
            Return m_PhysicalDeviceObjectName
        End Get
        Set(ByVal value As String)
            m_PhysicalDeviceObjectName = value
        End Set
    End Property
    '
    Private m_DeviceInterfacePath As String
    Public Property DeviceInterfacePath() As String
        Get
            Return m_DeviceInterfacePath
        End Get
        Set(ByVal value As String)
            m_DeviceInterfacePath = value
        End Set
    End Property
    '
    Friend Sub New(ByVal Description As String, ByVal Manufacturer As String, ByVal DeviceMapping As String, _
                   ByVal DeviceInstanceId As String, ByVal HardwareId As String, ByVal Driver As String, _
                   ByVal FriendlyName As String, ByVal PhysicalDeviceObjectName As String, ByVal DeviceInterfacePath As String)
        Me.Description = Description
        Me.Manufacturer = Manufacturer
        Me.DeviceMapping = DeviceMapping
        Me.DeviceInstanceId = DeviceInstanceId
        Me.HardwareId = HardwareId
        Me.Driver = Driver
        Me.FriendlyName = FriendlyName
        Me.PhysicalDeviceObjectName = PhysicalDeviceObjectName
        Me.DeviceInterfacePath = DeviceInterfacePath
    End Sub
End Structure
