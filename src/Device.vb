''' <summary>
''' How the peak colours follow the level colours. The values are the Coupling list's indexes.
''' </summary>
<Flags>
Public Enum Dependency As Byte
    ''' <summary>Each peak has a colour of its own.</summary>
    None = &B0
    ''' <summary>Each peak takes its level's colour at doubled brightness.</summary>
    DoubledBrightness = &B1
    ''' <summary>Each peak takes its level's colour unchanged.</summary>
    IdenticCopy = &B10
    ''' <summary>
    ''' Mask covers the low four bits, but only bits 0 and 1 have names here.
    ''' </summary>
    Mask = &HF
End Enum

Public Delegate Sub DeviceChangeEventHandler(sender As Object, e As DeviceChangeEventArgs)
