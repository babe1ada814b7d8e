''' <summary>
''' Holds a device class's GUID, name and description as read-write properties over private fields,
''' with no validation. The Friend constructor fills all three at once through the setters. A
''' default value has an all-zero Guid and Nothing for both strings.
''' </summary>
Public Structure DeviceClassInfo
    Private m_Guid As Guid
    Public Property Guid() As Guid
        Get
            Return m_Guid
        End Get
        Set(ByVal value As Guid)
            m_Guid = value
        End Set
    End Property
    '
    Private m_Name As String
    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal value As String)
            m_Name = value
        End Set
    End Property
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
    Friend Sub New(ByVal Guid As Guid, ByVal Name As String, ByVal Description As String)
        Me.Guid = Guid
        Me.Name = Name
        Me.Description = Description
    End Sub
End Structure
