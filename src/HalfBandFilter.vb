''' <summary>
''' Run computes a = x[n] + 3x[n-1] + 3x[n-2] + x[n-3] - a[n-2]/3 from five values kept between
''' calls and returns a/6, so a constant input of 1 settles at output 1; Reset zeroes those values.
''' </summary>
Public Class HalfBandFilter

    Private vect() As Double
    ' direct form I

    Public Sub New()
        ReDim vect(4)
    End Sub

    Public Sub Reset()
        Array.Clear(vect, 0, vect.Length)
    End Sub

    Public Function Run(ByVal Sample As Double) As Double
        Dim acc As Double
        Dim tmp As Double

        tmp = vect(0) : vect(0) = vect(1)
        acc = tmp + 3 * vect(1)
        tmp = vect(2) : vect(1) = tmp
        acc += 3 * tmp
        vect(2) = Sample
        acc += Sample
        tmp = vect(3) : vect(3) = vect(4)
        acc += (-1 / 3) * tmp
        vect(4) = acc
        Return (acc) / 6
    End Function
End Class
