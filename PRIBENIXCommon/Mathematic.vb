''' <summary>
''' Sizes, percentages and random numbers. A module, so files that import PRIBENIXCommon call
''' its members unqualified.
''' </summary>
Public Module Mathematic

    Private ReadOnly Randomizer As New Random

    ''' <summary>
    ''' Bytes in the unit given as a power of 1024: 0 bytes, 1 KB, 2 MB, 3 GB (the order of
    ''' GaltaRel's Helper.CurrencyMethoda). DrobneOut True rounds to a whole number.
    ''' </summary>
    Public Function ConvertBytes(ByVal Bytes As Decimal, Optional ByVal DrobneOut As Boolean = False, Optional ByVal Unit As Integer = 0) As Decimal
        ConvertBytes = Bytes / CDec(1024 ^ Unit)
        If DrobneOut Then ConvertBytes = Math.Round(ConvertBytes)
    End Function

    ''' <summary>
    ''' Whole percent (cut, not rounded up) that Part is of Whole; 0 when Whole is 0.
    ''' </summary>
    Public Function PercentOf(ByVal Part As Double, ByVal Whole As Double) As Integer
        If Whole = 0 Then Return 0
        Return CInt(Fix(Part / Whole * 100))
    End Function

    ''' <summary>
    ''' Percent that Part is of Whole, in Decimal to two places; 0 when Whole is 0.
    ''' </summary>
    Public Function PercentOfCurr(ByVal Part As Decimal, ByVal Whole As Decimal) As Decimal
        If Whole = 0 Then Return 0
        Return Math.Round(Part / Whole * 100, 2)
    End Function

    ''' <summary>
    ''' A number from Min to Max, both included. A negative Seed draws from the shared generator;
    ''' any other Seed gives the same number each time.
    ''' </summary>
    Public Function RandomNumber(ByVal Min As Integer, ByVal Max As Integer, Optional ByVal Seed As Integer = -1) As Integer
        Return If(Seed < 0, Randomizer, New Random(Seed)).Next(Min, Max + 1)
    End Function

End Module
