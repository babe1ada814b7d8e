''' <summary>
''' Runs a set of fixed-point Goertzel bins over incoming samples and returns one byte per bin
''' through the base class's OnBinDone, plus OnRunCompleted. Run feeds every sample to bins 0 and 1
''' and to halfband bank 0. The per-layout schedule tables then pick at most one more bin and one
''' more halfband bank, which are fed from the output of an earlier bank. _runtable decides at which
''' sample counts each bin's bit is set in _runmask, so a bin only accumulates while its bit is set.
''' When a bin's count runs out, its final state goes through _goertzelinter to EndRunGoertzel,
''' which turns it into a clamped byte in _goertzelresults. SetLayout must be called before Reset or
''' Run, because both read the arrays and tables it assigns.
''' </summary>
Public Class FastEqualizer
    Inherits Equalizer

    ''' <summary>
    ''' div3ftable is indexed by the low byte of a 16-bit value, and div3htable and div3ltable by
    ''' its high byte. RunHalfband, LastHalfbandSample and EndRunGoertzel sum the three lookups as
    ''' one 16-bit result.
    ''' </summary>
    Private Shared div3ftable() As Byte = {
        0, 0, 0, 1, 1, 1, 2, 2, 2, 3, 3, 3, 4, 4, 4, 5, 5, 5, 6, 6, 6, 7, 7, 7, 8, 8, 8, 9, 9, 9,
        10, 10, 10, 11, 11, 11, 12, 12, 12, 13, 13, 13, 14, 14, 14, 15, 15, 15, 16, 16, 16, 17, 17, 17, 18, 18, 18, 19, 19, 19,
        20, 20, 20, 21, 21, 21, 22, 22, 22, 23, 23, 23, 24, 24, 24, 25, 25, 25, 26, 26, 26, 27, 27, 27, 28, 28, 28, 29, 29, 29,
        30, 30, 30, 31, 31, 31, 32, 32, 32, 33, 33, 33, 34, 34, 34, 35, 35, 35, 36, 36, 36, 37, 37, 37, 38, 38, 38, 39, 39, 39,
        40, 40, 40, 41, 41, 41, 42, 42, 42, 43, 43, 43, 44, 44, 44, 45, 45, 45, 46, 46, 46, 47, 47, 47, 48, 48, 48, 49, 49, 49,
        50, 50, 50, 51, 51, 51, 52, 52, 52, 53, 53, 53, 54, 54, 54, 55, 55, 55, 56, 56, 56, 57, 57, 57, 58, 58, 58, 59, 59, 59,
        60, 60, 60, 61, 61, 61, 62, 62, 62, 63, 63, 63, 64, 64, 64, 65, 65, 65, 66, 66, 66, 67, 67, 67, 68, 68, 68, 69, 69, 69,
        70, 70, 70, 71, 71, 71, 72, 72, 72, 73, 73, 73, 74, 74, 74, 75, 75, 75, 76, 76, 76, 77, 77, 77, 78, 78, 78, 79, 79, 79,
        80, 80, 80, 81, 81, 81, 82, 82, 82, 83, 83, 83, 84, 84, 84, 85
    }
    ''' <summary>
    ''' Paired with div3htable: for the same high-byte index, this entry becomes the low byte and
    ''' div3htable's entry the high byte of one 16-bit term.
    ''' </summary>
    Private Shared div3ltable() As Byte = {
        0, 85, 171, 0, 85, 171, 0, 85, 171, 0, 85, 171, 0, 85, 171, 0, 85, 171, 0, 85, 171, 0, 85, 171,
        0, 85, 171, 0, 85, 171, 0, 85, 171, 0, 85, 171, 0, 85, 171, 0, 85, 171, 0, 85, 171, 0, 85, 171,
        0, 85, 171, 0, 85, 171, 0, 85, 171, 0, 85, 171, 0, 85, 171, 0, 85, 171, 0, 85, 171, 0, 85, 171,
        0, 85, 171, 0, 85, 171, 0, 85, 171, 0, 85, 171, 0, 85, 171, 0, 85, 171, 0, 85, 171, 0, 85, 171,
        0, 85, 171, 0, 85, 171, 0, 85, 171, 0, 85, 171, 0, 85, 171, 0, 85, 171, 0, 85, 171, 0, 85, 171,
        0, 85, 171, 0, 85, 171, 0, 85,
        86, 172, 1, 86, 172, 1, 86, 172, 1, 86, 172, 1, 86, 172, 1, 86, 172, 1, 86, 172, 1, 86, 172, 1,
        86, 172, 1, 86, 172, 1, 86, 172, 1, 86, 172, 1, 86, 172, 1, 86, 172, 1, 86, 172, 1, 86, 172, 1,
        86, 172, 1, 86, 172, 1, 86, 172, 1, 86, 172, 1, 86, 172, 1, 86, 172, 1, 86, 172, 1, 86, 172, 1,
        86, 172, 1, 86, 172, 1, 86, 172, 1, 86, 172, 1, 86, 172, 1, 86, 172, 1, 86, 172, 1, 86, 172, 1,
        86, 172, 1, 86, 172, 1, 86, 172, 1, 86, 172, 1, 86, 172, 1, 86, 172, 1, 86, 172, 1, 86, 172, 1,
        86, 172, 1, 86, 172, 1, 86, 172
    }
    Private Shared div3htable() As Byte = {
        0, 0, 0, 1, 1, 1, 2, 2, 2, 3, 3, 3, 4, 4, 4, 5, 5, 5, 6, 6, 6, 7, 7, 7, 8, 8, 8, 9, 9, 9,
        10, 10, 10, 11, 11, 11, 12, 12, 12, 13, 13, 13, 14, 14, 14, 15, 15, 15, 16, 16, 16, 17, 17, 17, 18, 18, 18, 19, 19, 19,
        20, 20, 20, 21, 21, 21, 22, 22, 22, 23, 23, 23, 24, 24, 24, 25, 25, 25, 26, 26, 26, 27, 27, 27, 28, 28, 28, 29, 29, 29,
        30, 30, 30, 31, 31, 31, 32, 32, 32, 33, 33, 33, 34, 34, 34, 35, 35, 35, 36, 36, 36, 37, 37, 37, 38, 38, 38, 39, 39, 39,
        40, 40, 40, 41, 41, 41, 42, 42, 213, 213,
        214, 214, 214, 215, 215, 215, 216, 216, 216, 217, 217, 217, 218, 218, 218, 219, 219, 219, 220, 220, 220, 221, 221, 221, 222, 222, 222, 223, 223, 223,
        224, 224, 224, 225, 225, 225, 226, 226, 226, 227, 227, 227, 228, 228, 228, 229, 229, 229, 230, 230, 230, 231, 231, 231, 232, 232, 232, 233, 233, 233,
        234, 234, 234, 235, 235, 235, 236, 236, 236, 237, 237, 237, 238, 238, 238, 239, 239, 239, 240, 240, 240, 241, 241, 241, 242, 242, 242, 243, 243, 243,
        244, 244, 244, 245, 245, 245, 246, 246, 246, 247, 247, 247, 248, 248, 248, 249, 249, 249, 250, 250, 250, 251, 251, 251, 252, 252, 252, 253, 253, 253,
        254, 254, 254, 255, 255, 255
    }
    ''' <summary>
    ''' Schedule for 11 bins, 512 entries indexed by SampleNumber And &amp;H1FF. Run divides an
    ''' entry by HbHistory.Size to pick the halfband bank whose last output is used; an entry with
    ''' bit 7 set (255) means no extra work on that sample.
    ''' </summary>
    Private Shared upperhalfband_11() As Byte = {
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 40,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 50,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 40,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 60,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 40,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 50,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 40,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 70,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 40,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 50,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 40,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 60,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 40,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 50,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 40,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 80,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 40,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 50,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 40,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 60,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 40,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 50,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 40,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 70,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 40,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 50,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 40,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 60,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 40,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 50,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 40,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 255
    }
    ''' <summary>
    ''' Same indexing as upperhalfband_11; Run divides an entry by GoertzelData.Size to pick the bin
    ''' fed with the halfband output on that sample.
    ''' </summary>
    Private Shared thisgoertzel_11() As Byte = {
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 48,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 56,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 48,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 64,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 48,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 56,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 48,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 72,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 48,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 56,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 48,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 64,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 48,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 56,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 48,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 80,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 48,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 56,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 48,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 64,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 48,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 56,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 48,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 72,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 48,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 56,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 48,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 64,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 48,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 56,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 48,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 255
    }
    ''' <summary>
    ''' Same indexing; an entry divided by HbHistory.Size picks the halfband bank that also takes
    ''' the sample, and an entry with bit 7 set skips that step.
    ''' </summary>
    Private Shared thishalfband_11() As Byte = {
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 50,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 60,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 50,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 70,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 50,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 60,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 50,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 80,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 50,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 60,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 50,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 70,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 50,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 60,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 50,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 255,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 50,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 60,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 50,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 70,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 50,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 60,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 50,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 80,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 50,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 60,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 50,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 70,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 50,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 60,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 50,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 255
    }
    ''' <summary>
    ''' Rows of (sample count, bin mask), read in order by Reset and Run: when SampleNumber reaches
    ''' the first value, the mask's bits are OR-ed into _runmask. The final row's mask of 0 makes
    ''' Run restart the counter and the table.
    ''' </summary>
    Private Shared runtable_11(,) As UShort = {
        {62, &H100S}, {126, &H200S}, {254, &H400S}, {300, &H1S}, {600, &H2S}, {833, &H4S}, {862, &H80S}, {1036, &H8S},
        {1202, &H10S}, {1262, &H40S}, {1302, &H20S}, {2366, &H100S}, {2604, &H1S}, {2904, &H2S}, {3137, &H4S}, {3166, &H80S},
        {3340, &H8S}, {3506, &H10S}, {3566, &H40S}, {3606, &H20S}, {4670, &H100S}, {4734, &H200S}, {4908, &H1S}, {5208, &H2S},
        {5441, &H4S}, {5470, &H80S}, {5644, &H8S}, {5810, &H10S}, {5870, &H40S}, {5910, &H20S}, {6974, &H100S}, {7212, &H1S},
        {7512, &H2S}, {7745, &H4S}, {7774, &H80S}, {7948, &H8S}, {8114, &H10S}, {8174, &H40S}, {8214, &H20S}, {9216, &H0S}}
    ''' <summary>
    ''' 10-bin schedule, 256 entries indexed by SampleNumber And &amp;HFF, read the same way as
    ''' upperhalfband_11.
    ''' </summary>
    Private Shared upperhalfband_10() As Byte = {
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 40,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 50,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 40,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 60,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 40,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 50,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 40,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 70,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 40,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 50,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 40,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 60,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 40,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 50,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 40,
        0, 10, 0, 20, 0, 10, 0, 30, 0, 10, 0, 20, 0, 10, 0, 255
    }
    Private Shared thisgoertzel_10() As Byte = {
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 48,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 56,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 48,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 64,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 48,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 56,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 48,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 72,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 48,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 56,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 48,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 64,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 48,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 56,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 48,
        16, 24, 16, 32, 16, 24, 16, 40, 16, 24, 16, 32, 16, 24, 16, 255
    }
    Private Shared thishalfband_10() As Byte = {
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 50,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 60,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 50,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 70,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 50,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 60,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 50,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 255,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 50,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 60,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 50,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 70,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 50,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 60,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 50,
        10, 20, 10, 30, 10, 20, 10, 40, 10, 20, 10, 30, 10, 20, 10, 255
    }
    ''' <summary>
    ''' 10-bin run schedule, read like runtable_11 and also ending in a zero-mask row that wraps the
    ''' schedule.
    ''' </summary>
    Private Shared runtable_10(,) As UShort = {
        {62, &H100S}, {126, &H200S}, {300, &H1S}, {600, &H2S}, {833, &H4S}, {862, &H80S}, {1036, &H8S}, {1202, &H10S},
        {1262, &H40S}, {1302, &H20S}, {2366, &H100S}, {2604, &H1S}, {2904, &H2S}, {3137, &H4S}, {3166, &H80S}, {3340, &H8S},
        {3506, &H10S}, {3566, &H40S}, {3606, &H20S}, {4608, &H0S}}
    ' HAMMING results in Q8 form
    Private Shared _hamming() As UShort = {
        37, 51, 88, 146, 218, 293, 365, 423, 460, 474, 460, 423, 365, 293, 218, 146, 88, 51
    }

    ''' <summary>
    ''' GoertzelAlphaMask (128) has three jobs: it is the offset subtracted from each input, the
    ''' flag in bin 0's PrmIdx, and the skip marker tested in the schedule entries.
    ''' </summary>
    Const GoertzelAlphaSign As Integer = 7
    Const GoertzelAlphaMask As Integer = 1 << GoertzelAlphaSign

    ''' <summary>
    ''' Bit i set means bin i is accumulating; Run sets bits from _runtable and RunGoertzel clears a
    ''' bin's bit when that bin finishes.
    ''' </summary>
    Private _runmask As UShort = 0

    ''' <summary>
    ''' Running state of one bin: RunMask is its bit in _runmask, Count is the samples left, and
    ''' Qn2/Qn1 are the last two recurrence values.
    ''' </summary>
    Private Class GoertzelData
        Public RunMask As UShort
        Public PrmIdx As SByte
        Public Count As Byte
        Public Qn2 As Short
        Public Qn1 As Short
        Public N As Byte
        Public Seen As Boolean
        ''' <summary>
        ''' Run divides thisgoertzel table entries by this to get a bin index, e.g. an entry of 24
        ''' selects bin 3.
        ''' </summary>
        Public Shared ReadOnly Size As Integer = 1 << 3

        ''' <summary>
        ''' Restarts the countdown at N and clears the recurrence so the bin's next run starts from
        ''' zero state; RunGoertzel calls this as soon as a run ends.
        ''' </summary>
        Public Sub Reset()
            Count = N
            Qn2 = 0
            Qn1 = 0
            Seen = False
        End Sub

        ''' <summary>
        ''' For bin 0, PrmIdx is -128, which has bit 7 set and a low nibble of 0. For bins 1..10,
        ''' PrmIdx is their own index, so bit 7 is clear.
        ''' </summary>
        Public Sub Init(RunMask As UShort, PrmIdx As SByte, N As Byte)
            Me.RunMask = RunMask
            Me.PrmIdx = PrmIdx
            Me.N = N
            Me.Reset()
        End Sub
    End Class
    ''' <summary>
    ''' One entry per bin, index equal to bin number, built in SetLayout.
    ''' </summary>
    Private _goertzeldata() As GoertzelData
    ''' <summary>
    ''' Single hand-off slot between RunGoertzel and EndRunGoertzel; a nonzero PrmIdx means a bin
    ''' has just finished and its final Qn2/Qn1 wait here.
    ''' </summary>
    Private Class GoertzelIntermediate
        Public PrmIdx As SByte
        Public Qn2 As Short
        Public Qn1 As Short

        Public Sub Reset()
            PrmIdx = 0
        End Sub
    End Class
    ''' <summary>
    ''' Run checks PrmIdx after each sample and EndRunGoertzel sets it back to 0.
    ''' </summary>
    Private _goertzelinter As GoertzelIntermediate
    ''' <summary>
    ''' Data holds the latest byte for each bin; PrmIdx holds the bin last written.
    ''' </summary>
    Private Class GoertzelResults
        Public PrmIdx As SByte
        Public Data() As Byte

        Public Sub Reset()
            PrmIdx = 0
        End Sub

        ''' <summary>
        ''' Data gets one byte per bin, indexed by PrmIdx And &amp;HF.
        ''' </summary>
        Public Sub Init(BinCount As Integer)
            ReDim Data(BinCount - 1)
            Me.Reset()
        End Sub
    End Class
    Private _goertzelresults As GoertzelResults

    ''' <summary>
    ''' Packs two bytes into a Short through BitConverter, so the result follows the platform byte
    ''' order. On a little-endian platform High becomes the upper byte, and a High of 128 or more
    ''' gives a negative value; e.g. High &amp;HFF with Low 0 gives -256.
    ''' </summary>
    Private Function EvilCastToShort(High As Byte, Low As Byte) As Short
        Dim bytes(1) As Byte
        bytes(1) = High
        bytes(0) = Low
        Return BitConverter.ToInt16(bytes, 0)
    End Function

    ''' <summary>
    ''' Unsigned counterpart of EvilCastToShort, with the same byte-order dependence; with High 0 it
    ''' returns Low unchanged.
    ''' </summary>
    Private Function EvilCastToUShort(High As Byte, Low As Byte) As UShort
        Dim bytes(1) As Byte
        bytes(1) = High
        bytes(0) = Low
        Return BitConverter.ToUInt16(bytes, 0)
    End Function

    ''' <summary>
    ''' Bitwise integer square root of a 32-bit value into 16 bits. It is used by EndRunGoertzel on
    ''' the squared magnitude.
    ''' </summary>
    Private Function ISqrt32(Value As UInteger) As UShort
        Dim TakeBit, Overflow, Carry As Boolean
        Dim Bit As UShort = &HC000US
        Dim Root As UShort = 1 << 14

        ' Each pass compares the top half of Value against the trial root. On a hit it subtracts
        ' Root<<16 and keeps the trial bit, then shifts Value left one place. Bit starts as &HC000
        ' and halves each pass, so its low bit is first set when it equals 3, on the 15th pass.
        ' That carry is OR-ed into Value, which ends the loop with Bit = 1.
        Do
            If Overflow Then
                TakeBit = True
            Else
                ' Once Overflow is set, the remainder's true size exceeds anything the top 16 bits
                ' can show, so the bit is taken without comparing.
                TakeBit = CUShort(Value >> 16) >= Root
            End If
            If TakeBit Then
                Value -= CUInt(Root) << 16
                Root = Root Or Bit
            End If
            ' The low bit of Bit is caught before the shift; it is the only way a 1 enters Value's
            ' low bit and so marks the last pass.
            Carry = (Bit And 1US) <> 0
            Bit >>= 1
            ' The top bit is about to be shifted out. Overflow records it for the next comparison,
            ' and it is masked off so the shift does not lose it silently.
            Overflow = (Value And &H80000000UI) <> 0
            If Overflow Then
                Value = Value And &H7FFFFFFFUI
            End If
            Value <<= 1
            If Carry Then
                Value = Value Or 1UI
            End If
            ' Together with the Or above, this records the decision and moves the trial bit one
            ' place lower for the next pass.
            Root = Root Xor Bit
        Loop While (Value And 1UI) = 0

        ' Final rounding: the root is bumped by one when the remaining value is at least the root,
        ' with bit 15 of the remainder counting as an extra one.
        If Not Overflow Then
            If (Value And &H8000UI) <> 0 Then
                Overflow = Root < CUShort(Value >> 16) + 1
            Else
                Overflow = Root < CUShort(Value >> 16)
            End If
        End If

        If Overflow Then
            Root += Bit
        End If
        Return Root
    End Function

    ' ------------------------------------------------------------------------------------------------
    Private _nxtevtstrt As UShort
    ''' <summary>
    ''' _nxtevtstrt and _nxtevtmsk are the sample count and mask of the next _runtable row;
    ''' _nxtevtptr indexes the row after it.
    ''' </summary>
    Private _nxtevtmsk As UShort
    Private _nxtevtptr As Integer

    ' ----------------------------------
    Private Class HbHistory
        ''' <summary>
        ''' Per-bank history for RunHalfband: the last three inputs (Xn3 oldest) and the last two
        ''' outputs (Yn2 older).
        ''' </summary>
        Public Xn3 As Short
        Public Xn2 As Short
        Public Xn1 As Short
        Public Yn2 As Short
        Public Yn1 As Short
        ''' <summary>
        ''' Run divides upperhalfband and thishalfband entries by this to get a bank index, e.g. an
        ''' entry of 30 selects bank 3.
        ''' </summary>
        Public Shared ReadOnly Size As Integer = 10

        Public Sub Reset()
            Xn3 = 0
            Xn2 = 0
            Xn1 = 0
            Yn2 = 0
            Yn1 = 0
        End Sub
    End Class
    ''' <summary>
    ''' BankCount - 1 banks, built in SetLayout.
    ''' </summary>
    Private _halfbandhistory() As HbHistory

    ''' <summary>
    ''' These four references point at the 11-bin or 10-bin tables chosen by SetLayout; Reset and
    ''' Run index them without checks.
    ''' </summary>
    Private _runtable(,) As UShort
    Private _upperhalfband() As Byte
    Private _thisgoertzel() As Byte
    Private _thishalfband() As Byte

    ''' <summary>
    ''' The tables are chosen before MyBase.SetLayout, so an unsupported BinCount throws before the
    ''' base layout changes.
    ''' </summary>
    Protected Overrides Sub SetLayout(Layout As EqualizerLayout)
        Select Case Layout.BinCount
            Case 11
                _runtable = runtable_11
                _upperhalfband = upperhalfband_11
                _thisgoertzel = thisgoertzel_11
                _thishalfband = thishalfband_11
            Case 10
                _runtable = runtable_10
                _upperhalfband = upperhalfband_10
                _thisgoertzel = thisgoertzel_10
                _thishalfband = thishalfband_10
            Case Else
                Throw New ArgumentException("BinCount not supported")
        End Select

        MyBase.SetLayout(Layout)

        ' Bin i gets mask 1 << i, so bin 10 gets &H400, matching the masks used in _runtable.
        Dim MyMask As UShort = 1

        ReDim _goertzeldata(Layout.BinCount - 1)
        _goertzeldata(0) = New GoertzelData
        ' -GoertzelAlphaMask is -128, which still fits in SByte; it flags bin 0 for the alternate
        ' recurrence sign, the doubled window step and Alpha = -1 in EndRunGoertzel.
        _goertzeldata(0).Init(MyMask, -GoertzelAlphaMask, Layout.BinProperties(0).GoertzelN)
        For Index As Integer = 1 To Layout.BinCount - 1
            MyMask <<= 1
            _goertzeldata(Index) = New GoertzelData
            _goertzeldata(Index).Init(MyMask, Index, Layout.BinProperties(Index).GoertzelN)
        Next Index

        _goertzelinter = New GoertzelIntermediate
        _goertzelresults = New GoertzelResults
        _goertzelresults.Init(Layout.BinCount)

        ' Upper bound BankCount - 2 gives BankCount - 1 history objects.
        ReDim _halfbandhistory(Layout.BankCount - 2)
        For Index As Integer = 0 To Layout.BankCount - 2
            _halfbandhistory(Index) = New HbHistory
        Next Index

        ' Reset reads the arrays and tables assigned above, so it must run last.
        Reset()
    End Sub

    ''' <summary>
    ''' Returns every bin, the hand-off slot and each halfband bank to empty state, and points the
    ''' run schedule back at its first row.
    ''' </summary>
    Public Overrides Sub Reset()
        MyBase.Reset()

        For Index As Integer = 0 To Layout.BinCount - 1
            _goertzeldata(Index).Reset()
        Next Index

        _goertzelinter.Reset()
        _goertzelresults.Reset()

        For Index As Integer = 0 To Layout.BankCount - 2
            _halfbandhistory(Index).Reset()
        Next Index

        _runmask = 0
        ' Row 0 is loaded directly and _nxtevtptr starts at 1, matching the way Run always loads
        ' the row at _nxtevtptr and then moves forward.
        _nxtevtstrt = _runtable(0, 0)
        _nxtevtmsk = _runtable(0, 1)
        _nxtevtptr = 1
        ' The base counter starts at -(2^BinCount), i.e. -2048 for 11 bins and -1024 for 10.
        SetSampleCounter(-CInt(Math.Pow(2, Layout.BinCount)))
    End Sub

    Public Overrides Sub Run(Sample As Double)
        MyBase.Run(Sample)

        ' ----------------------------------------------------------------------------------------
        Dim ThisSample As Short = CType(CShort(Sample) - GoertzelAlphaMask, Short) << 4

        ' Before this, the input is offset by 128 and scaled by 16, e.g. a sample of 200 becomes
        ' 72 * 16 = 1152; it is fed to bins 0 and 1 and to bank 0 unchanged.
        RunGoertzel(0, ThisSample)
        RunGoertzel(1, ThisSample)

        RunHalfband(0, ThisSample)

        Dim SrcBank As Integer

        ' The mask matches the schedule length: 512 entries for 11 bins, 256 for 10.
        If Layout.BinCount = 11 Then
            SrcBank = SampleNumber And &H1FF
        Else
            SrcBank = SampleNumber And &HFF
        End If

        Dim SrcHigh As Integer = _upperhalfband(SrcBank)
        ' An entry with bit 7 set (255) skips the lower-rate work for this sample; every other
        ' entry selects a bank.
        If (SrcHigh And GoertzelAlphaMask) = 0 Then
            ' ----------------------------------------------------------------------------------------
            ' Grab the sample from the last completed bank
            SrcHigh = SrcHigh \ HbHistory.Size
            ' The lower-rate input is the latest output of the selected bank, not the raw sample.
            ThisSample = LastHalfbandSample(SrcHigh)

            ' The selected bin always takes this sample on this branch; RunGoertzel still ignores
            ' it unless that bin's bit is set in _runmask.
            Dim SrcLow As Integer = _thisgoertzel(SrcBank) \ GoertzelData.Size
            RunGoertzel(SrcLow, ThisSample)

            SrcLow = _thishalfband(SrcBank)
            ' Passing the same sample to a further bank is a separate step, skipped when the
            ' thishalfband entry has bit 7 set.
            If (SrcLow And GoertzelAlphaMask) = 0 Then
                SrcLow \= HbHistory.Size
                RunHalfband(SrcLow, ThisSample)
            End If
        End If

        ' ----------------------------------------------------------------------------------------
        ' If a run event is approaching
        If SampleNumber = _nxtevtstrt Then
            ' fast forward to the first octave run if no octaves are running
            If _nxtevtmsk = 0 Then
                ' A zero mask marks the schedule's end: the counter goes back to 0 and _nxtevtptr
                ' to 0, so the lines below reload row 0 and step the pointer to 1, as Reset does.
                SetSampleCounter(0)
                _nxtevtptr = 0
            Else
                ' Bins already running keep their bits; only the new row's bits are added.
                _runmask = _runmask Or _nxtevtmsk
            End If
            _nxtevtstrt = _runtable(_nxtevtptr, 0)
            _nxtevtmsk = _runtable(_nxtevtptr, 1)
            _nxtevtptr += 1
        End If

        With _goertzelinter
            ' A nonzero PrmIdx means RunGoertzel finished a bin during this call.
            If .PrmIdx Then
                EndRunGoertzel()
                ' The low nibble gives the bin index, so bin 0's PrmIdx of -128 maps to slot 0.
                Dim PrmIdx As Integer = _goertzelresults.PrmIdx And &HF
                Dim Value As Double = _goertzelresults.Data(PrmIdx)
                OnBinDone(PrmIdx, Value)
                ' OnRunCompleted follows the result of bin 8 only, after its OnBinDone call.
                If PrmIdx = 8 Then OnRunCompleted()
            End If
        End With
    End Sub

    ' ======== INTERNAL =====================================
    Private Sub RunGoertzel(Instance As Integer, Sample As Short)
        ' Runs one windowed recurrence step for a bin; the step is skipped while the bin's bit is
        ' clear in _runmask.
        Dim G As GoertzelData = _goertzeldata(Instance)

        If (G.RunMask And _runmask) Then
            ' Bin 0 (bit 7 set in PrmIdx) steps through the window two entries at a time. With
            ' Count running from N down to 1, it stays inside the 18-entry _hamming table only for
            ' N up to 9, and other bins only for N up to 18.
            If G.PrmIdx And GoertzelAlphaMask Then
                ' The window value is Q8, so >> 8 rescales it, e.g. 1152 * 474 = 546048, and
                ' 546048 >> 8 = 2133.
                Dim Value As Integer = Sample * _hamming((G.Count - 1) << 1)
                Sample = CShort(Value >> 8)
            Else
                Dim Value As Integer = Sample * _hamming(G.Count - 1)
                Sample = CShort(Value >> 8)
            End If

            ' The new value is x - Qn2 + Qn1 for bins 1 and up and x - Qn2 - Qn1 for bin 0. Qn2
            ' takes the old Qn1 before Qn1 takes the new value.
            Dim Q0 As Short = G.Qn2
            Sample -= Q0
            Q0 = G.Qn1
            G.Qn2 = Q0
            If G.PrmIdx And GoertzelAlphaMask Then
                Sample -= Q0
            Else
                Sample += Q0
            End If
            G.Qn1 = Sample
            G.Count -= 1
            ' On the last sample, the bin's bit is cleared and its state is reset for the next
            ' run. The final pair is copied into the hand-off slot, because Reset has already
            ' zeroed Qn2/Qn1.
            If G.Count = 0 Then
                ' Xor clears the bit here, since this code runs only while the bit is set.
                _runmask = _runmask Xor G.RunMask
                G.Reset()
                _goertzelinter.Qn2 = Q0
                _goertzelinter.Qn1 = Sample
                _goertzelinter.PrmIdx = G.PrmIdx
            End If
        End If
    End Sub
    ''' <summary>
    ''' Turns a finished bin's last two recurrence values into one byte and stores it in
    ''' _goertzelresults. It also clears the hand-off flag so Run handles each result once.
    ''' </summary>
    Private Sub EndRunGoertzel()
        Dim PrmIdx As SByte = _goertzelinter.PrmIdx
        Dim Q1 As Short = _goertzelinter.Qn1
        Dim Q2 As Short = _goertzelinter.Qn2
        _goertzelinter.PrmIdx = 0

        Dim Alpha As Integer
        ' Alpha matches the sign used in RunGoertzel's recurrence: -1 for bin 0, +1 for the
        ' others.
        If PrmIdx And GoertzelAlphaMask Then
            Alpha = -1
        Else
            Alpha = 1
        End If

        ' Squared magnitude Q1^2 + Q2^2 - Alpha*Q1*Q2, computed in 32-bit Integer because the
        ' Short products do not fit in 16 bits.
        Dim Value As Integer = -(CInt(Q1) * Q2 * Alpha)
        Value += CInt(Q1) * Q1
        Value += CInt(Q2) * Q2

        Dim DivisionValue As UShort = ISqrt32(CUInt(Value))
        Dim QuotientL As Byte = CByte(DivisionValue And &HFF)
        Dim QuotientH As Byte = CByte(DivisionValue >> 8)
        ' The root is split into bytes and mapped through the three div3 tables; the low-byte term
        ' and the high-byte term are summed.
        Dim RunValue As UShort = EvilCastToUShort(0, div3ftable(QuotientL))
        RunValue += EvilCastToUShort(div3htable(QuotientH), div3ltable(QuotientH))
        ' The scaling depends on the bin's window length N. N = 6, and any N not listed, keep the
        ' value unchanged; 9 doubles it and then maps it through the tables again; 12 halves it;
        ' 18 maps it through the tables once more.
        Select Case _goertzeldata(PrmIdx And &HF).N
            Case 6
            Case 9
                RunValue <<= 1
                QuotientL = CByte(RunValue And &HFF)
                QuotientH = CByte(RunValue >> 8)
                RunValue = EvilCastToUShort(0, div3ftable(QuotientL))
                RunValue += EvilCastToUShort(div3htable(QuotientH), div3ltable(QuotientH))
            Case 12
                RunValue >>= 1
            Case 18
                QuotientL = CByte(RunValue And &HFF)
                QuotientH = CByte(RunValue >> 8)
                RunValue = EvilCastToUShort(0, div3ftable(QuotientL))
                RunValue += EvilCastToUShort(div3htable(QuotientH), div3ltable(QuotientH))
        End Select

        ' Before the shift by 3, a value with bit 3 set gets 16 added.
        If (RunValue And 8) Then
            RunValue += 16
        End If

        ' Any bit from 11 up forces &H7F0, which becomes 254 after the shift. Every other value is
        ' below &H800, so after >> 3 it fits in a Byte (at most 255).
        If RunValue And (&HF800US) Then
            RunValue = &H7F0
        End If
        RunValue >>= 3

        ' The result goes to the bin's slot, and PrmIdx records which bin was last written; Run
        ' reads both right after this call.
        _goertzelresults.Data(PrmIdx And &HF) = CByte(RunValue)
        _goertzelresults.PrmIdx = PrmIdx
    End Sub

    ' ------------------------------------------------------------------------------------------------
    Private Sub RunHalfband(Instance As Integer, Sample As Short)
        ' Each output is 1, 3, 3, 1 times the last four inputs, minus the table mapping of the
        ' output from two steps back. E.g. Xn3 = 1, Xn2 = 2, Xn1 = 3 and Sample = 4 give 1 + 6 + 9
        ' + 4 = 20 before the feedback term.
        Dim H As HbHistory = _halfbandhistory(Instance)

        ' Each history slot is read and then moved in one pass, so the old value is used before it
        ' is overwritten; reordering these lines would mix old and new inputs.
        Dim Value As Short = H.Xn3
        H.Xn3 = H.Xn2
        Value += H.Xn2

        Value += (H.Xn2 << 1)
        H.Xn2 = H.Xn1
        Value += H.Xn1

        Value += (H.Xn1 << 1)
        H.Xn1 = Sample
        Value += Sample

        ' Only Yn2 feeds back; it is split into bytes and mapped through the three tables like the
        ' other lookups.
        Dim High As Byte = CByte((H.Yn2 >> 8) And &HFF)
        Dim Low As Byte = CByte(H.Yn2 And &HFF)
        Value -= EvilCastToShort(0, div3ftable(Low))
        Value -= EvilCastToShort(div3htable(High), div3ltable(High))
        ' The output history moves on only after Yn2 has been used.
        H.Yn2 = H.Yn1
        H.Yn1 = Value
    End Sub
    ''' <summary>
    ''' Reads a bank's latest output for Run without changing the bank's history, so calling it
    ''' again on the same sample gives the same value.
    ''' </summary>
    Private Function LastHalfbandSample(Instance As Integer) As Short
        Dim H As HbHistory = _halfbandhistory(Instance)

        Dim Value As Short = H.Yn1
        Dim High As Byte = CByte((Value >> 8) And &HFF)
        Dim Low As Byte = CByte(Value And &HFF)
        Value = EvilCastToShort(0, div3ftable(Low))
        Value += EvilCastToShort(div3htable(High), div3ltable(High))

        ' >> on a Short is an arithmetic shift, so a negative result keeps its sign when halved.
        Return Value >> 1
    End Function

End Class
