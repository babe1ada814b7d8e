''' <summary>
''' Formats a number as a short mantissa plus an SI prefix, for example 4700 with unit "V" as "4.7"
''' and "kV". Prepare splits the value into a decimal exponent and a mantissa from 1 to 10,
''' optionally snaps the mantissa to E12, then derives a prefix index and a decimal count. UnitStr
''' and ValueStr read the fields it sets, and Prepare skips the work when given the same value as
''' last time.
''' </summary>
Public Class UserFriendlyFormat
    Private Shared NFI As System.Globalization.NumberFormatInfo = New Globalization.CultureInfo("en-US").NumberFormat
    Private Shared Prefix() As String = New String() {"y", "z", "a", "f", "p", "n", "µ", "m", "", "k", "M", "G", "T", "P", "E", "Z", "Y"}
    Private v As Double = Double.NaN, ser() As Double
    Private mag, pre, dig As Integer, man As Double
    Private Shared E12() As Double = New Double() {1, 1.2, 1.5, 1.8, 2.2, 2.7, 3.3, 3.9, 4.7, 5.6, 6.8, 8.2, 10}

    Public BaseUnit As String, Series As ESeries, DecimalSeparator As Char = "."c
    Private Function Prepare(Value As Double) As Boolean
        If Double.IsNaN(v) OrElse Value <> v Then
            ' For 0.0047 the logarithm is about -2.33 and truncates to -2, so the mantissa is
            ' 0.47; the block below then gives exponent -3 and mantissa 4.7.
            mag = Math.Truncate(Math.Log10(Value))
            man = Value / 10 ^ mag
            If man < 1 Then
                mag -= 1
                man *= 10
            End If
            Select Case Series
                Case ESeries.E12
                    ser = E12
                Case Else
                    ser = Nothing
            End Select
            If ser IsNot Nothing Then
                Dim t As Integer
                For t = 0 To ser.Length - 2
                    If ser(t) <= man AndAlso ser(t + 1) >= man Then
                        ' The nearer neighbour wins and a tie goes up; rounding up to 10 becomes
                        ' mantissa 1 one decade higher, so 9.5 turns into 1 with the exponent
                        ' raised.
                        If (man - ser(t)) / man < (ser(t + 1) - man) / man Then
                            man = ser(t)
                        Else
                            If t < ser.Length - 2 Then
                                man = ser(t + 1)
                            Else
                                mag += 1
                                man = ser(0)
                            End If
                        End If
                        Exit For
                    End If
                Next
            End If
            ' Floor keeps negative exponents in the lower group: exponents -1, -2 and -3 all give
            ' -1, the milli prefix.
            pre = CInt(Math.Floor(mag / 3))
            If pre >= -8 AndAlso pre <= +8 Then
                v = Value
                ' With prefix group 1, exponents 3, 4 and 5 give 2, 1 and 0 decimals and mantissas
                ' such as 4.7, 47 and 470.
                dig = 2 - (mag - pre * 3)
                man *= 10 ^ (mag - pre * 3)
                ' Shifts -8..8 to an index into Prefix, where 8 is the empty prefix.
                pre += 8
                Return True
            Else
                v = Double.NaN
                Return False
            End If
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Numbers are always formatted with en-US, so only "." needs swapping.
    ''' </summary>
    Private Function DecSep(Value As String) As String
        If DecimalSeparator = "." Then
            Return Value
        Else
            Return Value.Replace("."c, DecimalSeparator)
        End If
    End Function

    Public Function UnitStr(Value As Double) As String
        If Prepare(Value) Then
            Return Prefix(pre) & BaseUnit
        Else
            Return BaseUnit
        End If
    End Function

    Public Function ValueStr(Value As Double) As String
        If Prepare(Value) Then
            Select Case dig
                Case 2
                    Return DecSep(man.ToString("0.##", NFI))
                Case 1
                    Return DecSep(man.ToString("0.#", NFI))
                Case Else
                    Return DecSep(man.ToString("0", NFI))
            End Select
        Else
            Return DecSep(Value.ToString(NFI))
        End If
    End Function

    Public Sub New()
    End Sub
    Public Sub New(BaseUnit As String)
        Me.BaseUnit = BaseUnit
        Series = ESeries.E12
    End Sub
    Public Sub New(BaseUnit As String, Series As ESeries, DecimalSeparator As Char)
        Me.BaseUnit = BaseUnit
        Me.Series = Series
        Me.DecimalSeparator = DecimalSeparator
    End Sub
End Class

Public Enum ESeries
    None = 0
    E12 = 1
End Enum
