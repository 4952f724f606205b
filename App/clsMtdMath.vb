''' <summary>
''' Integer helpers for an evenness test, clamping to a range and percentage calculations, each
''' overloaded for Long and Integer except mtdMathPercentageOf.
''' </summary>
Public Class clsMtdMath

    Public Shared Function mtdMathNumberIsEven(ByVal parLong As Long) As Boolean

        ' Integer division truncates toward zero, so an odd value never survives halving and
        ' doubling: 7\2*2 is 6, and -3\2*2 is -2.
        Return parLong = (parLong \ 2) * 2

    End Function

    Public Shared Function mtdMathNumberIsEven(ByVal parInteger As Integer) As Boolean

        Return parInteger = (parInteger \ 2) * 2

    End Function

    Public Shared Function mtdMathNumberLimitLowHigh(ByVal parLimitLow As Long, ByVal parLong As Long, ByVal parLimitHigh As Long) As Long

        ' The low bound is checked first. If low exceeds high, values below low return low and all
        ' others above high return high; for example, low 10, high 5 and value 7 give 5.
        If parLong < parLimitLow Then Return parLimitLow
        If parLong > parLimitHigh Then Return parLimitHigh
        Return parLong

    End Function

    Public Shared Function mtdMathNumberLimitLowHigh(ByVal parLimitLow As Integer, ByVal parInteger As Integer, ByVal parLimitHigh As Integer) As Integer

        If parInteger < parLimitLow Then Return parLimitLow
        If parInteger > parLimitHigh Then Return parLimitHigh
        Return parInteger

    End Function
    ''' <summary>
    ''' waarde van een totaal een percentage opleveren
    ''' </summary>
    Public Shared Function mtdMathPercentageOf(ByVal parPercentage As Single, ByVal parLong As Long) As Long
        ' Computed in Double and rounded by CLng, with halves going to the even number: 12.5
        ' percent of 200 is 25, and 2.5 percent of 100 gives 2.5, which rounds to 2.
        Return CLng(parLong / 100 * parPercentage)
    End Function
    ''' <summary>
    ''' percentage dat dit getal van parlongtotal uitmaakt
    ''' </summary>
    Public Shared Function mtdMathPercentage(ByVal parLongValue As Long, ByVal parLongTotal As Long) As Long

        ' A zero total returns 0 instead of dividing by zero. Example: 1 of 8 gives 12.5, which
        ' CLng rounds to 12.
        If parLongTotal = 0 Then Return 0
        Return CLng(parLongValue / parLongTotal * 100)

    End Function

    Public Shared Function mtdMathPercentage(ByVal parIntegerValue As Integer, ByVal parIntegerTotal As Integer) As Integer

        ' Same zero guard and rounding as the Long version, with the result in Integer.
        If parIntegerTotal = 0 Then Return 0
        Return CInt(parIntegerValue / parIntegerTotal * 100)

    End Function

End Class
