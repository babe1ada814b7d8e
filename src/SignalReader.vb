Public Enum ReaderState
    Closed
    Open
    InSeq
    Synced
    NoData
    PortError
End Enum

''' <summary>
''' Frame start detection
''' </summary>
Public Enum MemModel
    ''' <summary>
    ''' Segmented and Linear take 1 and 2 implicitly. Unknown stays 0, the value an unset field
    ''' has.
    ''' </summary>
    Unknown = 0
    ''' <summary>
    ''' The device shuffles memory rows because of the segmented memory model (Apple II, Sharp X68000, Sharp MZ-700)
    ''' </summary>
    ''' <remarks>Differences in upper halves paramters allow frame start detection</remarks>
    Segmented
    ''' <summary>The device does not interleaves the lower and upper halves, so a frame valid for the viewer starts with the 1st half of the 1st line</summary>
    ''' <remarks>frameheight = outputheight / multisampling</remarks>
    Linear
End Enum

''' <summary>
''' Every member but Unknown equals its bin count, so converting to Integer gives the count.
''' </summary>
Public Enum AnalyzerBinCount
    Unknown = 0
    Bins10 = 10
    Bins11 = 11
End Enum
