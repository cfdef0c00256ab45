Imports System.Math
Public Class Rounding

    ''' <summary>
    ''' Rounds half away from zero, so RoundCommon(-2.345, 2) gives -2.35.
    ''' </summary>
    Public Shared Function RoundCommon(decValue As Decimal, intPrecision As Integer) As Decimal
        Dim decMultiplier As Decimal
        Dim decScaledValue As Decimal
        Dim intSign As Integer

        intSign = Math.Sign(decValue)
        decMultiplier = CDec(10 ^ intPrecision)
        ' Rounding the magnitude makes halves go away from zero: 2.345 scales to 234.5, plus 0.5
        ' floors to 235.
        decScaledValue = System.Math.Floor(System.Math.Abs(decValue) * decMultiplier + 0.5D)

        ' The sign is reapplied afterwards, so -2.345 gives -2.35 and zero stays zero.
        Return intSign * decScaledValue / decMultiplier
    End Function

End Class
