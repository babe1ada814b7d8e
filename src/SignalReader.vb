Public Enum ReaderState
    Closed
    Open
    InSeq
    Synced
    NoData
    PortError
End Enum

''' <summary>
''' How an Intel HEX file addresses memory beyond 64 KB.
''' </summary>
Public Enum MemModel
    ''' <summary>
    ''' Segmented and Linear take 1 and 2 implicitly. Unknown stays 0, the value an unset field
    ''' has.
    ''' </summary>
    Unknown = 0
    ''' <summary>Segment address records: the base is the segment value times 16.</summary>
    Segmented
    ''' <summary>Extended linear address records: the base is the upper 16 address bits.</summary>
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
