''' <summary>
''' Bitmask of dependencies to be taken in account
''' </summary>
''' <remarks>Both vertical dependencies can be handled with both methods but less samples (half for 2x mode, 75% for 4x mode) MUST be used to avoid artifacts</remarks>
<Flags>
Public Enum Dependency As Byte
    ''' <summary>
    ''' Mask covers the low four bits, but only bits 0 and 1 have names here.
    ''' </summary>
    None = &B0
    ''' <summary>Bit 0 is 1 in 2x mode, this signal shows its brightness is twice to avoid flickering</summary>
    DoubledBrightness = &B1
    ''' <summary>Bit 1 is 1 in 2x mode, this signal must have the same stored value as for the previous line</summary>
    IdenticCopy = &B10
    Mask = &HF
End Enum

Public Delegate Sub DeviceChangeEventHandler(sender As Object, e As DeviceChangeEventArgs)
