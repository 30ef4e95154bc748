''' <summary>
''' Statistics over a whole array of image values. Every member is Shared. Each element equal to
''' the missing value passed in is left out. When no valid element remains, or the array is
''' Nothing, a statistic returns that missing value, except Count, which returns 0.
''' </summary>
Public Class ImageGlobalStatistics

#Region "Average, Count, Sum, StdDev"
    ''' <summary>
    ''' Arithmetic mean of the valid values.
    ''' </summary>
    Public Shared Function Average(ByVal values() As Double, ByVal missingvalue As Double) As Double
        Return AverageOf(ValidValues(values, missingvalue), missingvalue)
    End Function

    Public Shared Function Average(ByVal values() As Short, ByVal missingvalue As Double) As Double
        Return AverageOf(ValidValues(values, missingvalue), missingvalue)
    End Function

    ''' <summary>
    ''' Number of valid values, 0 when there are none.
    ''' </summary>
    Public Shared Function Count(ByVal values() As Double, ByVal missingvalue As Double) As Integer
        Return ValidValues(values, missingvalue).Length
    End Function

    Public Shared Function Count(ByVal values() As Short, ByVal missingvalue As Double) As Integer
        Return ValidValues(values, missingvalue).Length
    End Function

    ''' <summary>
    ''' Sum of the valid values. With none, the missing value is returned rather than 0, so that
    ''' "no data" is not read as a total of zero.
    ''' </summary>
    Public Shared Function Sum(ByVal values() As Double, ByVal missingvalue As Double) As Double
        Return SumOf(ValidValues(values, missingvalue), missingvalue)
    End Function

    Public Shared Function Sum(ByVal values() As Short, ByVal missingvalue As Double) As Double
        Return SumOf(ValidValues(values, missingvalue), missingvalue)
    End Function

    ''' <summary>
    ''' Sample standard deviation (divides by n - 1). Fewer than two valid values give the missing
    ''' value, as ExtractStats expects for a single sample.
    ''' </summary>
    Public Shared Function StdDev(ByVal values() As Double, ByVal missingvalue As Double) As Double
        Return StdDevOf(ValidValues(values, missingvalue), missingvalue)
    End Function

    Public Shared Function StdDev(ByVal values() As Short, ByVal missingvalue As Double) As Double
        Return StdDevOf(ValidValues(values, missingvalue), missingvalue)
    End Function

    Public Shared Function StdDev(ByVal values() As Single, ByVal missingvalue As Double) As Double
        Return StdDevOf(ValidValues(values, missingvalue), missingvalue)
    End Function
#End Region

#Region "Minimum, Maximum, Range"
    ''' <summary>
    ''' Smallest valid value. IgnoreMissing = False lets the missing value take part like any other
    ''' value; every caller passes True.
    ''' </summary>
    Public Shared Function Minimum(ByVal values() As Double, ByVal missingvalue As Double, Optional ByVal IgnoreMissing As Boolean = True) As Double
        Return MinOf(ValidValues(values, missingvalue, IgnoreMissing), missingvalue)
    End Function

    Public Shared Function Minimum(ByVal values() As Short, ByVal missingvalue As Double, Optional ByVal IgnoreMissing As Boolean = True) As Double
        Return MinOf(ValidValues(values, missingvalue, IgnoreMissing), missingvalue)
    End Function

    ''' <summary>
    ''' Largest valid value. IgnoreMissing works as in Minimum.
    ''' </summary>
    Public Shared Function Maximum(ByVal values() As Double, ByVal missingvalue As Double, Optional ByVal IgnoreMissing As Boolean = True) As Double
        Return MaxOf(ValidValues(values, missingvalue, IgnoreMissing), missingvalue)
    End Function

    Public Shared Function Maximum(ByVal values() As Short, ByVal missingvalue As Double, Optional ByVal IgnoreMissing As Boolean = True) As Double
        Return MaxOf(ValidValues(values, missingvalue, IgnoreMissing), missingvalue)
    End Function

    ''' <summary>
    ''' Maximum minus minimum of the valid values, 0 for a single value. IgnoreMissing works as in
    ''' Minimum.
    ''' </summary>
    Public Shared Function Range(ByVal values() As Double, ByVal missingvalue As Double, Optional ByVal IgnoreMissing As Boolean = True) As Double
        Return RangeOf(ValidValues(values, missingvalue, IgnoreMissing), missingvalue)
    End Function

    Public Shared Function Range(ByVal values() As Short, ByVal missingvalue As Double, Optional ByVal IgnoreMissing As Boolean = True) As Double
        Return RangeOf(ValidValues(values, missingvalue, IgnoreMissing), missingvalue)
    End Function

    Public Shared Function Range(ByVal values() As Single, ByVal missingvalue As Double, Optional ByVal IgnoreMissing As Boolean = True) As Double
        Return RangeOf(ValidValues(values, missingvalue, IgnoreMissing), missingvalue)
    End Function

    ''' <summary>
    ''' Sets minvalue and maxvalue to the smallest and largest values of the array. IgnoreMissing
    ''' leaves out elements equal to missingvalue and IgnoreZero leaves out zeros. When nothing is
    ''' left, both are set to missingvalue. The array is scanned in place, not copied.
    ''' </summary>
    Public Shared Sub CalcImgMinMax(ByVal values() As Single, ByRef minvalue As Double, ByRef maxvalue As Double, ByVal missingvalue As Double, ByVal IgnoreMissing As Boolean, ByVal IgnoreZero As Boolean)
        MinMaxOf(values, minvalue, maxvalue, missingvalue, IgnoreMissing, IgnoreZero)
    End Sub

    Public Shared Sub CalcImgMinMax(ByVal values() As Double, ByRef minvalue As Double, ByRef maxvalue As Double, ByVal missingvalue As Double, ByVal IgnoreMissing As Boolean, ByVal IgnoreZero As Boolean)
        MinMaxOf(values, minvalue, maxvalue, missingvalue, IgnoreMissing, IgnoreZero)
    End Sub

    Public Shared Sub CalcImgMinMax(ByVal values() As Short, ByRef minvalue As Double, ByRef maxvalue As Double, ByVal missingvalue As Double, ByVal IgnoreMissing As Boolean, ByVal IgnoreZero As Boolean)
        MinMaxOf(values, minvalue, maxvalue, missingvalue, IgnoreMissing, IgnoreZero)
    End Sub

    Public Shared Sub CalcImgMinMax(ByVal values() As Integer, ByRef minvalue As Double, ByRef maxvalue As Double, ByVal missingvalue As Double, ByVal IgnoreMissing As Boolean, ByVal IgnoreZero As Boolean)
        MinMaxOf(values, minvalue, maxvalue, missingvalue, IgnoreMissing, IgnoreZero)
    End Sub
#End Region

#Region "Median, Percentile, Quantile, Rank, Mode"
    ''' <summary>
    ''' Middle valid value; for an even count, the mean of the two middle values.
    ''' </summary>
    Public Shared Function Median(ByVal values() As Double, ByVal missingvalue As Double) As Double
        Return PercentileOf(ValidValues(values, missingvalue), 50, missingvalue)
    End Function

    Public Shared Function Median(ByVal values() As Short, ByVal missingvalue As Double) As Double
        Return PercentileOf(ValidValues(values, missingvalue), 50, missingvalue)
    End Function

    Public Shared Function Median(ByVal values() As Single, ByVal missingvalue As Double) As Double
        Return PercentileOf(ValidValues(values, missingvalue), 50, missingvalue)
    End Function

    ''' <summary>
    ''' Value at percentile (0 to 100) of the valid values. The sorted values sit at positions 0 to
    ''' n - 1, and the result is interpolated linearly at position percentile / 100 * (n - 1), so 0
    ''' gives the minimum, 100 the maximum and 50 the median. A percentile outside 0 to 100 gives
    ''' the missing value.
    ''' </summary>
    Public Shared Function Percentile(ByVal values() As Single, ByVal apercentile As Double, ByVal missingvalue As Double) As Double
        Return PercentileOf(ValidValues(values, missingvalue), apercentile, missingvalue)
    End Function

    ''' <summary>
    ''' The inverse of Percentile: the percentile (0 to 100) at which quantity sits among the valid
    ''' values, as ImageQuantityToPercentile needs. quantity is in data units, not 0 to 1. Below the
    ''' minimum gives 0 and above the maximum 100. A quantity equal to several tied values takes the
    ''' middle of their positions. A quantity equal to the missing value gives the missing value.
    ''' </summary>
    Public Shared Function Quantile(ByVal values() As Single, ByVal quantity As Double, ByVal missingvalue As Double) As Double
        Return QuantileOf(ValidValues(values, missingvalue), quantity, missingvalue)
    End Function

    ''' <summary>
    ''' Rank of avalue among the valid values in ascending order: 1 plus the number of valid values
    ''' smaller than avalue. Ties share the lowest rank, and a value above all of them gets n + 1.
    ''' An avalue equal to the missing value, or no valid values, gives the missing value.
    ''' </summary>
    Public Shared Function Rank(ByVal values() As Single, ByVal avalue As Double, ByVal missingvalue As Double) As Double
        Return RankOf(ValidValues(values, missingvalue), avalue, missingvalue)
    End Function

    ''' <summary>
    ''' Most frequent valid value. When several values are equally frequent, the smallest wins.
    ''' </summary>
    Public Shared Function Mode(ByVal values() As Short, ByVal missingvalue As Double) As Double
        Return ModeOf(ValidValues(values, missingvalue), missingvalue)
    End Function

    Public Shared Function Mode(ByVal values() As Integer, ByVal missingvalue As Double) As Double
        Return ModeOf(ValidValues(values, missingvalue), missingvalue)
    End Function
#End Region

    ''' <summary>
    ''' Computes the statistic chosen by statistic. parameter is the percentile (0 to 100) for
    ''' Percentile, the quantity for Quantile and the value to rank for Rank; the other statistics
    ''' do not use it. Count returns the number of valid values.
    ''' </summary>
    Public Shared Function CalcStatistic(ByVal values() As Double, ByVal statistic As gisTypes.StatisticType, ByVal missingvalue As Double, ByVal parameter As Double) As Double
        Dim valid() As Double = ValidValues(values, missingvalue)
        Select Case statistic
            Case gisTypes.StatisticType.Average
                Return AverageOf(valid, missingvalue)
            Case gisTypes.StatisticType.Count
                Return valid.Length
            Case gisTypes.StatisticType.Sum
                Return SumOf(valid, missingvalue)
            Case gisTypes.StatisticType.Maximum
                Return MaxOf(valid, missingvalue)
            Case gisTypes.StatisticType.Median
                Return PercentileOf(valid, 50, missingvalue)
            Case gisTypes.StatisticType.Minimum
                Return MinOf(valid, missingvalue)
            Case gisTypes.StatisticType.Mode
                Return ModeOf(valid, missingvalue)
            Case gisTypes.StatisticType.Percentile
                Return PercentileOf(valid, parameter, missingvalue)
            Case gisTypes.StatisticType.Quantile
                Return QuantileOf(valid, parameter, missingvalue)
            Case gisTypes.StatisticType.Range
                Return RangeOf(valid, missingvalue)
            Case gisTypes.StatisticType.Rank
                Return RankOf(valid, parameter, missingvalue)
            Case gisTypes.StatisticType.StdDev
                Return StdDevOf(valid, missingvalue)
            Case Else
                Return missingvalue
        End Select
    End Function

#Region "Private helpers on the valid values"
    ''' <summary>
    ''' Copies the elements of values into a new Double array, leaving out those equal to
    ''' missingvalue when IgnoreMissing is True. A Nothing array gives an empty one.
    ''' </summary>
    Private Shared Function ValidValues(Of T As IConvertible)(ByVal values() As T, ByVal missingvalue As Double, Optional ByVal IgnoreMissing As Boolean = True) As Double()
        If values Is Nothing Then Return New Double() {}
        Dim valid(values.Length - 1) As Double
        Dim n As Integer = 0
        For i As Integer = 0 To values.Length - 1
            Dim v As Double = values(i).ToDouble(Nothing)
            If Not (IgnoreMissing AndAlso v = missingvalue) Then
                valid(n) = v
                n += 1
            End If
        Next
        ReDim Preserve valid(n - 1)
        Return valid
    End Function

    Private Shared Sub MinMaxOf(Of T As IConvertible)(ByVal values() As T, ByRef minvalue As Double, ByRef maxvalue As Double, ByVal missingvalue As Double, ByVal IgnoreMissing As Boolean, ByVal IgnoreZero As Boolean)
        Dim found As Boolean = False
        minvalue = missingvalue
        maxvalue = missingvalue
        If values Is Nothing Then Exit Sub
        For i As Integer = 0 To values.Length - 1
            Dim v As Double = values(i).ToDouble(Nothing)
            If IgnoreMissing AndAlso v = missingvalue Then Continue For
            If IgnoreZero AndAlso v = 0 Then Continue For
            If Not found Then
                minvalue = v
                maxvalue = v
                found = True
            ElseIf v < minvalue Then
                minvalue = v
            ElseIf v > maxvalue Then
                maxvalue = v
            End If
        Next
    End Sub

    Private Shared Function SumOf(ByVal valid() As Double, ByVal missingvalue As Double) As Double
        If valid.Length = 0 Then Return missingvalue
        Dim total As Double = 0
        For Each v As Double In valid
            total += v
        Next
        Return total
    End Function

    Private Shared Function AverageOf(ByVal valid() As Double, ByVal missingvalue As Double) As Double
        If valid.Length = 0 Then Return missingvalue
        Return SumOf(valid, missingvalue) / valid.Length
    End Function

    Private Shared Function StdDevOf(ByVal valid() As Double, ByVal missingvalue As Double) As Double
        If valid.Length < 2 Then Return missingvalue
        Dim mean As Double = AverageOf(valid, missingvalue)
        Dim squares As Double = 0
        For Each v As Double In valid
            squares += (v - mean) * (v - mean)
        Next
        Return Math.Sqrt(squares / (valid.Length - 1))
    End Function

    Private Shared Function MinOf(ByVal valid() As Double, ByVal missingvalue As Double) As Double
        Dim minvalue, maxvalue As Double
        MinMaxOf(valid, minvalue, maxvalue, missingvalue, False, False)
        Return minvalue
    End Function

    Private Shared Function MaxOf(ByVal valid() As Double, ByVal missingvalue As Double) As Double
        Dim minvalue, maxvalue As Double
        MinMaxOf(valid, minvalue, maxvalue, missingvalue, False, False)
        Return maxvalue
    End Function

    Private Shared Function RangeOf(ByVal valid() As Double, ByVal missingvalue As Double) As Double
        If valid.Length = 0 Then Return missingvalue
        Dim minvalue, maxvalue As Double
        MinMaxOf(valid, minvalue, maxvalue, missingvalue, False, False)
        Return maxvalue - minvalue
    End Function

    ''' <summary>
    ''' Sorts valid in place, which is safe because it is always a fresh copy.
    ''' </summary>
    Private Shared Function PercentileOf(ByVal valid() As Double, ByVal apercentile As Double, ByVal missingvalue As Double) As Double
        If valid.Length = 0 OrElse Not (apercentile >= 0 AndAlso apercentile <= 100) Then Return missingvalue
        Array.Sort(valid)
        Dim position As Double = apercentile / 100 * (valid.Length - 1)
        Dim below As Integer = CInt(Math.Floor(position))
        Dim above As Integer = Math.Min(below + 1, valid.Length - 1)
        Return valid(below) + (position - below) * (valid(above) - valid(below))
    End Function

    Private Shared Function QuantileOf(ByVal valid() As Double, ByVal quantity As Double, ByVal missingvalue As Double) As Double
        If valid.Length = 0 OrElse quantity = missingvalue Then Return missingvalue
        Array.Sort(valid)
        Dim n As Integer = valid.Length
        Dim smaller As Integer = 0
        Dim equal As Integer = 0
        For Each v As Double In valid
            If v < quantity Then smaller += 1
            If v = quantity Then equal += 1
        Next
        If equal = 0 AndAlso smaller = 0 Then Return 0
        If equal = 0 AndAlso smaller = n Then Return 100
        ' Only a single value equal to quantity is left; it sits at the middle.
        If n = 1 Then Return 50
        Dim position As Double
        If equal > 0 Then
            position = smaller + (equal - 1) / 2
        Else
            ' quantity lies strictly between valid(smaller - 1) and valid(smaller).
            position = smaller - 1 + (quantity - valid(smaller - 1)) / (valid(smaller) - valid(smaller - 1))
        End If
        Return 100 * position / (n - 1)
    End Function

    Private Shared Function RankOf(ByVal valid() As Double, ByVal avalue As Double, ByVal missingvalue As Double) As Double
        If valid.Length = 0 OrElse avalue = missingvalue Then Return missingvalue
        Dim smaller As Integer = 0
        For Each v As Double In valid
            If v < avalue Then smaller += 1
        Next
        Return smaller + 1
    End Function

    Private Shared Function ModeOf(ByVal valid() As Double, ByVal missingvalue As Double) As Double
        If valid.Length = 0 Then Return missingvalue
        Array.Sort(valid)
        Dim best As Double = valid(0)
        Dim bestcount As Integer = 0
        Dim runstart As Integer = 0
        For i As Integer = 1 To valid.Length
            ' A run of equal values ends at the end of the array or where the value changes. Only
            ' a strictly longer run replaces the best, so ties keep the smaller value.
            If i = valid.Length OrElse valid(i) <> valid(runstart) Then
                If i - runstart > bestcount Then
                    best = valid(runstart)
                    bestcount = i - runstart
                End If
                runstart = i
            End If
        Next
        Return best
    End Function
#End Region

End Class
