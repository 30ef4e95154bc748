''' <summary>
''' GeoStatistics (variogram, model semivariance, kriging) and MatrixOperations. Matrices and
''' station arrays are 1-based; index 0 is unused. Great-circle distances use R = 6370.997 km, so
''' 1 degree along the equator is U = 111.194874 km.
''' </summary>
Public Class GeoStatisticsTests
    Inherits TempDirTest

    Private Const U As Double = 111.19487428468118

    ''' <summary>Stations from lon, lat pairs into rows 1..n, columns 1 and 2.</summary>
    Private Shared Function Stations(ByVal ParamArray lonlat() As Double) As Double(,)
        Dim n As Integer = lonlat.Length \ 2
        Dim a(n, 2) As Double
        For i As Integer = 1 To n
            a(i, 1) = lonlat(2 * i - 2)
            a(i, 2) = lonlat(2 * i - 1)
        Next
        Return a
    End Function

    ' The unit is U, 1 degree on the equator, or 1 km when the stations are not lat-long.
    <Theory>
    <InlineData(True, U)>
    <InlineData(False, 1.0)>
    Public Sub ExperimentalVariogramFromStationFileIsWrittenBesideIt(ByVal latlong As Boolean, ByVal unit As Double)
        ' Four stations on the equator at 0, 1, 3 and 7 degrees with values 1, 2, 4, 8. Pair
        ' distances are 1, 3, 7, 2, 6, 4 U; the largest (7 U) splits into classes (0, 3.5 U] and
        ' (3.5 U, 7 U]. Class 1: differences -1, -3, -2 give (14 - 36/3)/3 = 2/3 at a mean 2 U.
        ' Class 2: differences -7, -6, -4 give (101 - 289/3)/3 = 14/9 at a mean 17/3 U.
        Dim stations = Path.Combine(dir, "stns.csv")
        File.WriteAllText(stations, "A,0,0,1" & vbLf & "B,1,0,2" & vbLf & "C,3,0,4" & vbLf & "D,7,0,8" & vbLf)
        Dim v = GeoStatistics.CalcExperimentalVariogramIntoArray(stations, ",", -9999, latlong, numclasses:=2)
        Assert.Equal(New Double() {2 * unit, 17 / 3 * unit}, New Double() {v(1, 2), v(2, 2)}, New RoundedComparer(6))
        Dim outf = GeoStatistics.CalcAndWriteExperimentalVariogram(stations, ",", -9999, latlong, numclasses:=2)
        Dim lines = File.ReadAllLines(outf)
        Assert.Equal(Path.Combine(dir, "stns_variogram.csv"), outf.Replace("\", "/"))
        Assert.Equal(6, lines.Length)
        Assert.Equal(unit, CDbl(lines(1).Split(":"c)(1)), 6)
        Assert.Equal(7 * unit, CDbl(lines(2).Split(":"c)(1)), 6)
        Dim expected = New Double() {2 * unit, 2 / 3, 3, 17 / 3 * unit, 14 / 9, 3}
        For k As Integer = 0 To 5
            Assert.Equal(expected(k), CDbl(lines(4 + k \ 3).Split(","c)(k Mod 3)), 6)
        Next
    End Sub

    ' The same stations in a file with a header, two text columns and two value columns: the
    ' factor column 2 holds the values, and the classes are those above in km.
    <Fact>
    Public Sub ExperimentalVariogramTakesTheValuesOfTheFactorColumn()
        Dim stations = Path.Combine(dir, "multi.csv")
        File.WriteAllText(stations, "name,kind,x,y,a,b" & vbLf & "A,k,0,0,9,1" & vbLf & "B,k,1,0,9,2" & vbLf & "C,k,3,0,9,4" & vbLf & "D,k,7,0,9,8" & vbLf)
        Dim v = GeoStatistics.CalcExperimentalVariogramIntoArray(stations, ",", -9999, False, numclasses:=2, FactorCol:=2)
        Assert.Equal(New Double() {2 / 3, 2, 14 / 9, 17 / 3}, New Double() {v(1, 1), v(1, 2), v(2, 1), v(2, 2)}, New RoundedComparer(6))
    End Sub

    <Fact>
    Public Sub VariogramWithFlagsLeavesOutPairsOfDifferentFlags()
        Dim xyz = Stations(0, 0, 1, 0, 3, 0, 7, 0)
        Dim flags = New String() {"", "a", "a", "b", "b"}
        Dim d = GeoStatistics.CalculateDistances(xyz, flags, True)
        Assert.Equal(-1, d(1, 3))
        Dim v = GeoStatistics.CalculateExperimentalVariogram(New Double() {0, 1, 2, 4, 8}, flags, d, GeoStatistics.EqualClassIntervals(7 * U, 2))
        ' Only (A, B) at 1 U and (C, D) at 4 U are kept, one in each class.
        Assert.Equal(New Double() {U, 1, 4 * U, 1}, New Double() {v(1, 2), v(1, 3), v(2, 2), v(2, 3)}, New RoundedComparer(6))
    End Sub

    <Theory>
    <InlineData(0.0, 0.0, 3.0, 4.0, False, 5.0)>
    <InlineData(0.0, 0.0, 1.0, 0.0, True, U)>
    Public Sub DistanceIsPlanarOrGreatCircle(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal latlong As Boolean, ByVal expected As Double)
        Assert.Equal(expected, GeoStatistics.CalculateDistance(x1, y1, x2, y2, latlong), 9)
    End Sub

    ' Nugget 1, sill 5, range 10, distance 5 unless given: result = 1 + 4 * weight.
    <Theory>
    <InlineData(VariogramModel.Nugget, 5.0, 10.0, 5.0)>
    <InlineData(VariogramModel.Spherical, 5.0, 10.0, 3.75)>        ' 0.75 - 0.0625
    <InlineData(VariogramModel.Spherical, 15.0, 10.0, 5.0)>       ' beyond the range: sill
    <InlineData(VariogramModel.Spherical, 0.0, 10.0, 1.0)>        ' distance 0: nugget
    <InlineData(VariogramModel.Exponential, 5.0, 10.0, 2.573877361)>  ' 1 - e^-0.5
    <InlineData(VariogramModel.Linear, 5.0, 10.0, 21.0)>          ' weight = distance
    <InlineData(VariogramModel.LinearWithSill, 5.0, 10.0, 3.0)>
    <InlineData(VariogramModel.Circular, 5.0, 10.0, 3.435991124)> ' (1/pi) sqrt(0.75) + 1/3
    <InlineData(VariogramModel.Pentaspherical, 5.0, 10.0, 4.171875)> ' 0.9375 - 0.15625 + 0.01171875
    <InlineData(VariogramModel.Gaussian, 5.0, 10.0, 1.884796868)> ' 1 - e^-0.25
    <InlineData(VariogramModel.Bessel, 5.0, 10.0, 1.0)>           ' no formula: nugget
    <InlineData(VariogramModel.Logarithmic, 5.0, 10.0, 11.832200804)> ' ln 15
    <InlineData(VariogramModel.Power, 5.0, 2.0, 101.0)>           ' 5^2
    <InlineData(VariogramModel.Power, 5.0, 10.0, 1.0)>            ' exponent outside (0, 2]
    <InlineData(VariogramModel.Periodic, 5.0, 10.0, 9.0)>         ' 1 - cos(pi) = 2
    Public Sub ModelSemiVariance(ByVal model As VariogramModel, ByVal dist As Double, ByVal range As Double, ByVal expected As Double)
        Assert.Equal(expected, GeoStatistics.CalculateModelSemiVariance(model, dist, range, 1, 5), 8)
    End Sub

    ' At a station, b equals that station's column of A, so its weight is 1 and the others 0: the
    ' estimate is its value and the variance the semivariance at distance 0, the nugget.
    <Theory>
    <InlineData(KrigingType.OrdinaryKriging)>
    <InlineData(KrigingType.SimpleKriging)>
    Public Sub KrigingAtAStationGivesItsValueAndTheNugget(ByVal ktype As KrigingType)
        Dim variance, value As Double
        GeoStatistics.CalculateKrigingSolution(1, 0, Stations(0, 0, 1, 0, 0, 1), New Double() {0, 10, 20, 30}, ktype, 0,
                                               VariogramModel.Spherical, 0.2, 1, 500, variance, value)
        Assert.Equal(20, value, 9)
        Assert.Equal(0.2, variance, 9)
    End Sub

    <Fact>
    Public Sub OrdinaryKrigingWeightsSumToOne()
        Dim stns = Stations(0, 0, 1, 0, 0, 1)
        Dim a = GeoStatistics.CalculateStationsSemiVarianceMatrix(stns, VariogramModel.Exponential, 300, 0, 1, KrigingType.OrdinaryKriging)
        Assert.Equal(New Double() {1, 1, 1, 0}, New Double() {a(4, 1), a(1, 4), a(3, 4), a(4, 4)})
        Dim b = GeoStatistics.CalculateInterpPointSemiVarianceVector(0.3, 0.2, stns, KrigingType.OrdinaryKriging, VariogramModel.Exponential, 300, 0, 1)
        Dim w = GeoStatistics.CalculateKrigingWeights(a, b)
        Assert.Equal(1, w(1, 1) + w(1, 2) + w(1, 3), 9)
    End Sub

    <Fact>
    Public Sub PointKrigingMidwayBetweenTwoStations()
        ' Weights 1/2 each by symmetry; with gamma(h) = h / 1000 the Lagrange term is
        ' gamma(U) - gamma(2U)/2 = 0, and the variance is gamma(U) + 0 = U / 1000.
        Dim variance, value As Double
        GeoStatistics.CalculateKrigingSolution(1, 0, Stations(0, 0, 2, 0), New Double() {0, 10, 30}, KrigingType.OrdinaryKriging, 0,
                                               VariogramModel.LinearWithSill, 0, 1, 1000, variance, value)
        Assert.Equal(20, value, 9)
        Assert.Equal(U / 1000, variance, 9)
    End Sub

    <Fact>
    Public Sub BlockKrigingMidwayStillTakesTheMean()
        ' The 4 x 4 samples of a 0.5-degree block centred midway are symmetric about both stations.
        Dim variance, value As Double
        GeoStatistics.CalculateKrigingSolution(1, 0, Stations(0, 0, 2, 0), New Double() {0, 10, 30}, KrigingType.OrdinaryKriging, 0.5,
                                               VariogramModel.Spherical, 0, 1, 500, variance, value)
        Assert.Equal(20, value, 9)
    End Sub

    <Fact>
    Public Sub InverseOfTwoByTwoByHand()
        ' [[4, 7], [2, 6]] has determinant 10, so its inverse is [[0.6, -0.7], [-0.2, 0.4]].
        Dim a(2, 2) As Double
        a(1, 1) = 4 : a(1, 2) = 7 : a(2, 1) = 2 : a(2, 2) = 6
        Dim inv = MatrixOperations.Inverse_GaussJordan(a)
        Assert.Equal(New Double() {0.6, -0.7, -0.2, 0.4}, New Double() {inv(1, 1), inv(1, 2), inv(2, 1), inv(2, 2)}, New RoundedComparer(12))
    End Sub

    <Fact>
    Public Sub SingularMatrixGivesHugeButFiniteEntries()
        ' [[1, 2], [2, 4]]: the second pivot is 0 and is replaced by a tiny one.
        Dim a(2, 2) As Double
        a(1, 1) = 1 : a(1, 2) = 2 : a(2, 1) = 2 : a(2, 2) = 4
        Dim inv = MatrixOperations.Inverse_GaussJordan(a)
        Dim entries = New Double() {inv(1, 1), inv(1, 2), inv(2, 1), inv(2, 2)}
        Assert.All(entries, Sub(e) Assert.False(Double.IsNaN(e) OrElse Double.IsInfinity(e)))
        Assert.True(entries.Max(Function(e) Math.Abs(e)) > 1.0E+12)
    End Sub

    <Fact>
    Public Sub MultiplyTakesFirstIndexAsColumnAndRejectsMismatch()
        ' Arrays are (column, row). Row [1 2] times column [3; 4] is 11; the column times the row
        ' is the 2 x 2 outer product [[3, 6], [4, 8]].
        Dim rowv(2, 1) As Double
        rowv(1, 1) = 1 : rowv(2, 1) = 2
        Dim colv(1, 2) As Double
        colv(1, 1) = 3 : colv(1, 2) = 4
        Assert.Equal(11, MatrixOperations.MatrixMultiply(rowv, colv)(1, 1))
        Dim outer = MatrixOperations.MatrixMultiply(colv, rowv)
        Assert.Equal(New Double() {3, 6, 4, 8}, New Double() {outer(1, 1), outer(2, 1), outer(1, 2), outer(2, 2)})
        Assert.Null(MatrixOperations.MatrixMultiply(rowv, rowv))
    End Sub

    <Fact>
    Public Sub TransposeSwapsIndexesIncludingZero()
        Dim a(,) As Double = {{1, 2, 3}, {4, 5, 6}}
        Dim t = MatrixOperations.MatrixTranspose(a)
        Assert.Equal(New Integer() {2, 1}, New Integer() {t.GetUpperBound(0), t.GetUpperBound(1)})
        Assert.Equal(New Double() {1, 4, 3, 6}, New Double() {t(0, 0), t(0, 1), t(2, 0), t(2, 1)})
    End Sub

End Class
