''' <summary>
''' GISFunctionsAccess on small files made here: stations (name,x,y,value), 16-bit BIL grids with
''' 1 degree cells and a BNA polygon map. The interpolators take ulxmap/ulymap as the grid's
''' corner, so the cell (col, row) of the 3 x 3 grids below is centred on (10.5 + col, 2.5 - row).
''' Station A sits on cell 0 and B on cell 8; the centre cell is equally far from both.
''' Paths that write a station shapefile (.dbf through OLE DB) can't run under Mono and are left out.
''' </summary>
Public Class GISFunctionsAccessTests
    Inherits TempDirTest

    Private cv(,) As Double, scv(,) As Double, sg(,) As Double

    Private Function P(ByVal name As String) As String
        Return Path.Combine(dir, name)
    End Function

    Private Function Stations(ParamArray lines() As String) As String
        File.WriteAllLines(P("stations.csv"), lines)
        Return P("stations.csv")
    End Function

    ''' <summary>Writes a little-endian BIL (16-bit unless nbits is given) with 1 degree cells and its .hdr.</summary>
    Private Function Grid(ByVal name As String, ByVal ncols As Integer, ByVal ulx As Double, ByVal uly As Double, ByVal values() As Short, Optional ByVal nbits As Integer = 16) As String
        Dim f As String = P(name)
        File.WriteAllLines(Path.ChangeExtension(f, ".hdr"), {"byteorder I", "layout bil", "nbits " & nbits, "nbands 1", "ncols " & ncols,
                           "nrows " & values.Length \ ncols, "xdim 1", "ydim 1", "ulxmap " & ulx, "ulymap " & uly})
        Using w As New BinaryWriter(File.Create(f))
            For Each v As Short In values
                w.Write(BitConverter.GetBytes(CInt(v)), 0, nbits \ 8)
            Next
        End Using
        Return f
    End Function

    Private Function Flat(ByVal name As String, ByVal value As Short) As String
        Return Grid(name, 3, 10, 3, Enumerable.Repeat(value, 9).ToArray())
    End Function

    Private Function Cells(ByVal name As String) As Short()
        Dim b() As Byte = File.ReadAllBytes(P(name))
        Dim r(b.Length \ 2 - 1) As Short
        Buffer.BlockCopy(b, 0, r, 0, b.Length)
        Return r
    End Function

    Private Function Hdr(ByVal name As String) As String
        Return String.Join(" ", File.ReadAllLines(P(name)).Where(Function(l) l.StartsWith("ncols") OrElse l.StartsWith("nrows") OrElse l.StartsWith("ul")))
    End Function

    ' ---------------------------------------------------------------- station interpolation

    ' At a station's own cell the station is 0.1 km away against ~157 km for the other, so the
    ' cell takes its value; the centre cell takes the mean. idw_s adds a default term (the
    ' station mean, 25) with weight 1/5000^2, which changes nothing here.
    <Theory>
    <InlineData("idw_o")>
    <InlineData("idw_s")>
    Public Sub InterpolateAndWriteGivesEachStationItsValueOnTheSampleGrid(ByVal algorithm As String)
        Dim acc As New GISFunctionsAccess
        acc.InterpolateAndWrite(Stations("A,10.5,2.5,10", "B,12.5,0.5,40"), ",", 1, 10, 5000, 5000, -9999, 0, 2, -9999, -9999, "", False,
                                P("out.bil"), cv, algorithm, False, 1, Flat("sample.bil", 0))
        Assert.Equal("", acc.ErrorMessage)
        Assert.Equal(New Short() {10, 15, 25, 15, 25, 35, 25, 35, 40}, Cells("out.bil"))
    End Sub

    ' Without a sample grid the grid reaches two pixels beyond the outermost stations on every
    ' side, also when the stations are closer than two pixels: x 10.5..11.5 and y 1.5..2.5 give
    ' 8.5..13.5 and -0.5..4.5, 6 x 6 cells (the README call, with 1 degree pixels).
    <Fact>
    Public Sub InterpolateAndWriteWithoutSampleBuildsGridTwoPixelsBeyondStations()
        Dim acc As New GISFunctionsAccess
        acc.InterpolateAndWrite(Stations("A,10.5,2.5,10", "B,11.5,1.5,40"), ",", 1, 10, 500, 500, -9999, 0, 2, -9999, -9999, "", False,
                                P("rain.bil"), cv, "idw_o", False, 1)
        Assert.Equal("", acc.ErrorMessage)
        Assert.Equal("ncols 6 nrows 6 ulxmap 8.5 ulymap 4.5", Hdr("rain.hdr"))
        Assert.Equal(36, Cells("rain.bil").Length)
    End Sub

    ' The fuzz distance added to every station distance is one cell diagonal at the grid's centre.
    ' With 2 degree pixels the 6 x 6 grid from (-3, 65) has its centre at (3, 59), a 248.6 km
    ' diagonal; taking ncols / 2 and nrows / 2 as degrees gives (0, 62) and 244.2 km, and cells 0
    ' and 7 then come out as 10078 and 7873.
    <Fact>
    Public Sub InterpolateAndWriteTakesFuzzDistanceAtGridCentre()
        Dim acc As New GISFunctionsAccess
        acc.InterpolateAndWrite(Stations("A,1,61,0", "B,3,59,30000"), ",", 1, 10, 5000, 5000, -9999, 1, 2, -9999, -9999, "", False,
                                P("f.bil"), cv, "idw_o", False, 2)
        Dim c = Cells("f.bil")
        Assert.Equal(New Short() {10106, 7929}, {c(0), c(7)})
    End Sub

    ' Ordinary kriging with no nugget is exact at the stations (variance 0 there), and the centre
    ' cell, equally far from both, takes their mean.
    <Fact>
    Public Sub KrigeAndWriteIsExactAtStations()
        Dim acc As New GISFunctionsAccess
        acc.KrigeAndWrite(Stations("A,10.5,2.5,50", "B,12.5,0.5,200"), P("kr.bil"), Flat("sample.bil", 0), 1, 10, 5000,
                          gisTypes.KrigingType.OrdinaryKriging, 0, gisTypes.VariogramModel.Linear, 0, 100, 500, -9999, -9999)
        Dim k = Cells("kr.bil"), v = Cells("kr_v.bil")
        Assert.Equal(New Short() {50, 125, 200}, {k(0), k(4), k(8)})
        Assert.Equal(New Short() {0, 0}, {v(0), v(8)})
    End Sub

    <Fact>
    Public Sub CalculateAverageSmallestDistAveragesNearestNeighbours()
        Dim acc As New GISFunctionsAccess
        Dim stns = Stations("A,0,0,1", "B,1,0,1", "C,3,0,1")
        ' One degree on the equator is 6370.997 * pi / 180 = 111.19493 km. Nearest: 1, 1 and 2
        ' degrees, so the mean is 4/3 of a degree.
        Assert.Equal(148.2599, acc.CalculateAverageSmallestDist(stns, ",", 5000, -9999, -9999), 3)
        ' Within 150 km C has no neighbour and is left out of the mean.
        Assert.Equal(111.1949, acc.CalculateAverageSmallestDist(stns, ",", 150, -9999, -9999), 3)
    End Sub

    ' ---------------------------------------------------------------- co-interpolation

    ' Background 100 everywhere. Ratios (station + 10) / (grid + 10): A 60/110, B 210/110; the
    ' centre takes their mean, 1.2273. "ratio" gives ratio * 100: 55, 123, 191. With
    ' "ratio_and_anom" the station residuals (50 - 55, 200 - 191) are added back.
    <Theory>
    <InlineData("ratio", "idw_o", 55, 123, 191)>
    <InlineData("ratio_and_anom", "idw_s", 50, 125, 200)>
    Public Sub CointerpolateAndWriteScalesBackgroundByStationRatios(ByVal kind As String, ByVal algorithm As String, ByVal a As Short, ByVal centre As Short, ByVal b As Short)
        Dim acc As New GISFunctionsAccess
        acc.CointerpolateAndWrite(Stations("A,10.5,2.5,50", "B,12.5,0.5,200"), ",", 1, 10, 5000, 5000, -9999, 5, 0, 2, -9999, -9999, Flat("bg.bil", 100),
                                  P("co.bil"), kind, algorithm, False, sg, P("all.txt"), False, cv, scv, -9999, -9999, -9999, -9999)
        Assert.Equal("", acc.ErrorMessage)
        Dim c = Cells("co.bil")
        Assert.Equal(New Short() {a, centre, b}, {c(0), c(4), c(8)})
        Assert.Equal(New Double() {50, 100, 200, 100}, {sg(1, 1), sg(2, 1), sg(1, 2), sg(2, 2)}, New RoundedComparer(3))
    End Sub

    ' The window (11,2)-(12,1) is the 2 x 2 lower right block; A lies outside it and is dropped,
    ' so every cell takes B's ratio 210/110. A half-degree pixel size resamples to 6 x 6, where
    ' stations at (10.25,2.75) and (12.75,0.25) sit on cells 0 and 35: ratios 1 and 2.
    <Fact>
    Public Sub CointerpolateAndWriteWindowsOrResamples()
        Dim acc As New GISFunctionsAccess
        Dim bg = Flat("bg.bil", 100)
        acc.CointerpolateAndWrite(Stations("A,10.5,2.5,50", "B,12.5,0.5,200"), ",", 1, 10, 5000, 5000, -9999, 5, 0, 2, -9999, -9999, bg,
                                  P("w.bil"), "ratio", "idw_o", False, sg, P("all.txt"), False, cv, scv, 11, 2, 12, 1)
        Assert.Equal(New Short() {191, 191, 191, 191}, Cells("w.bil"))
        Assert.Equal("ncols 2 nrows 2 ulxmap 11 ulymap 2", Hdr("w.hdr"))
        acc.CointerpolateAndWrite(Stations("A,10.25,2.75,100", "B,12.75,0.25,210"), ",", 1, 10, 5000, 5000, -9999, 5, 0, 2, -9999, -9999, bg,
                                  P("r.bil"), "ratio", "idw_o", False, sg, P("all.txt"), False, cv, scv, -9999, -9999, -9999, -9999, "", 0.5)
        Assert.Equal("ncols 6 nrows 6 ulxmap 10 ulymap 3", Hdr("r.hdr"))
        Dim c = Cells("r.bil")
        Assert.Equal(New Short() {100, 200}, {c(0), c(35)})
        ' Resampled onto a window beside the background, nothing is read: that is reported and
        ' nothing is written.
        acc.CointerpolateAndWrite(Stations("A,13.5,2.5,50", "B,14.5,1.5,200"), ",", 1, 10, 5000, 5000, -9999, 5, 0, 2, -9999, -9999, bg,
                                  P("x.bil"), "ratio", "idw_o", False, sg, P("all.txt"), False, cv, scv, 13, 3, 15, 1, "", 1)
        Assert.StartsWith("There was an error. Probably the backgroundfile " & bg & " is outside", acc.ErrorMessage)
        Assert.False(File.Exists(P("x.bil")))
    End Sub

    ' Least squares on a 3 x 3 grid, up to the station shapefile (stopped as below). A flat
    ' background gives no slope, so the centre takes the weighted mean of four stations of 1,
    ' each weighted about 1/4. Backgrounds 100 and 101 at the stations give a slope of 30000,
    ' and the centre's 102 is cut to the largest permissible value.
    <Theory>
    <InlineData("100,100,100,100,100,100,100,100,100", "A,10.4,2.6,1;B,12.6,2.6,1;C,10.4,0.4,1;D,12.6,0.4,1", 1)>
    <InlineData("100,102,102,102,102,102,102,102,101", "A,10.5,2.5,0;B,12.5,0.5,30000", 32767)>
    Public Sub CointerpolateByLeastsquaresKeepsTheCentreInRange(ByVal background As String, ByVal stationLines As String, ByVal centre As Short)
        Directory.CreateDirectory(P("ls.shp"))
        Dim names() As String = Nothing, xy(,) As Double = Nothing, v() As Double = Nothing
        MapIO.read_xyz(xy, v, Stations(stationLines.Split(";"c)), ",", names)
        Dim bg = Grid("bg.bil", 3, 10, 3, background.Split(","c).Select(Function(x) CShort(x)).ToArray())
        Dim bar() As Short = Nothing, errs() As Short = Nothing, h As gisTypes.BilHeader
        Dim ip As New Interpolate
        Record.Exception(Sub() ip.CointerpolateByLeastsquares(bar, errs, bg, h, 1, 10, 5000, xy.GetUpperBound(0), names, xy, v, cv, scv, sg, P("ls.txt"), P("all.txt"), False, -9999, -9999))
        Assert.Equal(centre, bar(4))
    End Sub

    ' "regression" with three stations gets through the station estimates to the station
    ' shapefile. A folder named lsq.shp stops that write before its .dbf, whose OLE DB (Jet) objects
    ' Mono lacks: left behind, they crash the test process when finalized.
    <Fact>
    Public Sub CointerpolateAndWriteByRegressionReachesStationShapefile()
        Directory.CreateDirectory(P("lsq.shp"))
        Dim acc As New GISFunctionsAccess
        Dim ex = Record.Exception(Sub() acc.CointerpolateAndWrite(Stations("A,10.5,2.5,50", "B,12.5,0.5,200", "C,11.5,1.5,80"), ",", 1, 10, 5000, 5000, -9999, 5, 0, 2,
                                      -9999, -9999, Flat("bg.bil", 100), P("lsq.bil"), "regression", "idw_o", False, sg, P("all.txt"), False, cv, scv, -9999, -9999, -9999, -9999))
        Assert.Contains("lsq.shp", ex.Message)
    End Sub

    ' A .flt background (32-bit float, ESRI header) resamples like the 16-bit one above.
    <Fact>
    Public Sub CointerpolateAndWriteResamplesFloatBackground()
        File.WriteAllLines(P("bg.hdr"), {"ncols 3", "nrows 3", "xllcorner 10", "yllcorner 1", "cellsize 1", "nodata_value -9999", "byteorder LSBFIRST"})
        File.WriteAllBytes(P("bg.flt"), Enumerable.Repeat(BitConverter.GetBytes(100.0F), 9).SelectMany(Function(b) b).ToArray())
        Dim acc As New GISFunctionsAccess
        acc.CointerpolateAndWrite(Stations("A,10.25,2.75,100", "B,12.75,0.25,210"), ",", 1, 10, 5000, 5000, -9999, 5, 0, 2, -9999, -9999, P("bg.flt"),
                                  P("r.bil"), "ratio", "idw_o", False, sg, P("all.txt"), False, cv, scv, -9999, -9999, -9999, -9999, "", 0.5)
        Dim c = Cells("r.bil")
        Assert.Equal(New Short() {100, 200}, {c(0), c(35)})
    End Sub

    ' Each station's first value is split over the dekads in proportion to backgrounds 10, 20, 30:
    ' A 60 gives 10, 20, 30 and B 90 gives 15, 30, 45. Each dekad is then co-interpolated on its
    ' own grid: at B, (15+10)/(10+10) * 10 = 12.5 -> 12, (30+10)/(20+10) * 20 -> 27, 55/40 * 30 -> 41.
    <Fact>
    Public Sub Cointerpolate3deksAndWriteSplitsStationsOverThreeBackgrounds()
        Dim acc As New GISFunctionsAccess
        File.WriteAllLines(P("st3.csv"), {"A,10.5,2.5,60,0,0", "B,12.5,0.5,90,0,0"})
        Dim grids = {"", Flat("d1.bil", 10), Flat("d2.bil", 20), Flat("d3.bil", 30)}
        acc.Cointerpolate3deksAndWrite(P("st3.csv"), ",", 1, 10, 5000, 5000, -9999, 5, 0, 2, -9999, -9999, grids, {"", P("o1.bil"), P("o2.bil"), P("o3.bil")},
                                       P("main.bil"), 1, "idw_o", "idw_o", -9999, False, sg, P("all.txt"), False, cv, scv, -9999, -9999, -9999, -9999)
        Assert.Equal("", acc.ErrorMessage)
        Assert.Equal(New Short() {10, 12}, {Cells("o1.bil")(0), Cells("o1.bil")(8)})
        Assert.Equal(New Short() {20, 27}, {Cells("o2.bil")(0), Cells("o2.bil")(8)})
        Assert.Equal(New Short() {30, 41}, {Cells("o3.bil")(0), Cells("o3.bil")(8)})
        ' Station estimates and backgrounds, dekad after dekad.
        Assert.Equal(New Double() {10, 15, 20, 30, 30, 45}, Enumerable.Range(1, 6).Select(Function(i) sg(1, i)), New RoundedComparer(3))
        Assert.Equal(New Double() {10, 10, 20, 20, 30, 30}, Enumerable.Range(1, 6).Select(Function(i) sg(2, i)), New RoundedComparer(3))
        ' In the window (11,2)-(12,1) only B remains; it heads each dekad's block of columns.
        acc.Cointerpolate3deksAndWrite(P("st3.csv"), ",", 1, 10, 5000, 5000, -9999, 5, 0, 2, -9999, -9999, grids, {"", P("v1.bil"), P("v2.bil"), P("v3.bil")},
                                       P("main.bil"), 1, "idw_o", "idw_o", -9999, False, sg, P("all.txt"), False, cv, scv, 11, 2, 12, 1)
        Assert.Equal(New Short() {12, 12, 12, 12}, Cells("v1.bil"))
        Assert.Equal(New Short() {41, 41, 41, 41}, Cells("v3.bil"))
        Assert.Equal(New Double() {15, 0, 30, 0, 45, 0}, Enumerable.Range(1, 6).Select(Function(i) sg(1, i)), New RoundedComparer(3))
    End Sub

    ' Station totals A 100, B 180 are co-interpolated on background 100: A 110/110 -> 100, B
    ' 190/110 -> 173 (the monthly grid, ...M.bil). Each dekad is the monthly grid times the IDW
    ' share: dekad 1 is A 60 %, B 50 % -> 60 and 86.5 -> 86; the shares are listed in ...R.csv.
    <Fact>
    Public Sub Cointerpolate3deksGridsSplitMonthlyGridByStationShares()
        Dim acc As New GISFunctionsAccess
        File.WriteAllLines(P("st3.csv"), {"A,10.5,2.5,60,20,20", "B,12.5,0.5,90,30,60"})
        Dim bg = Flat("bg.bil", 100)
        acc.Cointerpolate3deksAndWrite(P("st3.csv"), ",", 1, 10, 5000, 5000, -9999, 5, 0, 2, -9999, -9999, {"", P("q1.bil"), P("q2.bil"), P("q3.bil")},
                                       bg, P("m.bil"), 1, "idw_o", "idw_o", -9999, True, True, False, sg, P("all.txt"), False, cv, scv)
        Assert.Equal("", acc.ErrorMessage)
        Assert.Equal(New Short() {100, 173}, {Cells("mM.bil")(0), Cells("mM.bil")(8)})
        Assert.Equal(New Short() {60, 86}, {Cells("q1.bil")(0), Cells("q1.bil")(8)})
        Assert.Equal(New Short() {20, 58}, {Cells("q3.bil")(0), Cells("q3.bil")(8)})
        Assert.Equal({"10.5, 2.5, 60", "12.5, 0.5, 50"}, File.ReadAllLines(P("q1R.csv")))
        ' Windowed to (11,2)-(12,1): only B gives the monthly ratio, and the window's upper left
        ' cell, equally far from A and B, gets a 55 % share of 173.
        acc.Cointerpolate3deksGridsAndWrite(P("st3.csv"), ",", 1, 10, 5000, 5000, -9999, 5, 0, 2, -9999, -9999, bg, {"", P("w1.bil"), P("w2.bil"), P("w3.bil")},
                                            P("mw.bil"), 1, "idw_o", "idw_o", -9999, False, True, False, sg, P("all.txt"), False, cv, scv, 11, 2, 12, 1)
        Assert.Equal(New Short() {173, 173, 173, 173}, Cells("mwM.bil"))
        Assert.Equal(New Short() {95, 86}, {Cells("w1.bil")(0), Cells("w1.bil")(3)})
    End Sub

    ' ---------------------------------------------------------------- filter

    ' 5 x 5 grid of 1..25 with 12 (row 2, col 1) missing; 3 x 3 averages of the valid cells, the
    ' border set to the missing value. E.g. row 1 col 2: (2+3+4+7+8+9+13+14)/8 = 7.5 -> 8, and the
    ' centre 105/8 -> 13.
    <Fact>
    Public Sub LowPassFilterAveragesValidCellsAndPadsWithMissing()
        Dim v = Enumerable.Range(1, 25).Select(Function(i) CShort(If(i = 12, -9999, i))).ToArray()
        Dim acc As New GISFunctionsAccess
        acc.LowPassFilterAndGridContour(Grid("g5.bil", 5, 0, 5, v), P("lp.bil"), 3, 0, -9999)
        Dim m As Short = -9999
        Assert.Equal(New Short() {m, m, m, m, m, m, 6, 8, 9, m, m, 12, 13, 14, m, m, 18, 19, 19, m, m, m, m, m, m}, Cells("lp.bil"))
    End Sub

    ' An 8-bit grid of 1..25 with the same missing value: -9999 does not fit a byte, so the
    ' border is padded with 0; each 3 x 3 average of the plane is the centre value.
    <Fact>
    Public Sub LowPassFilterPadsAn8BitGridWithMissing()
        Dim v = Enumerable.Range(1, 25).Select(Function(i) CShort(i)).ToArray()
        Dim acc As New GISFunctionsAccess
        acc.LowPassFilterAndGridContour(Grid("b5.bil", 5, 0, 5, v, 8), P("lpb.bil"), 3, 0, -9999)
        Assert.Equal(New Byte() {0, 0, 0, 0, 0, 0, 7, 8, 9, 0, 0, 12, 13, 14, 0, 0, 17, 18, 19, 0, 0, 0, 0, 0, 0}, File.ReadAllBytes(P("lpb.bil")))
    End Sub

    ' ---------------------------------------------------------------- zonal statistics

    ' 5 x 5 grid, cells tested at (col, 5 - row). Polygon A holds 1, 2, 5, 10; B holds only
    ' missing cells (-9999 is returned); C holds the single cell 11.
    Private Function Zones() As String
        File.WriteAllLines(P("zones.bna"), {"""A"",""a2"",5", "0.5,4.5", "2.5,4.5", "2.5,2.5", "0.5,2.5", "0.5,4.5",
                                            """B"",""b2"",5", "0.5,2.5", "2.5,2.5", "2.5,1.5", "0.5,1.5", "0.5,2.5",
                                            """C"",""c2"",5", "2.5,4.5", "3.5,4.5", "3.5,3.5", "2.5,3.5", "2.5,4.5"})
        Return P("zones.bna")
    End Function

    Private Function ZoneGrid(ByVal name As String, ByVal factor As Short) As String
        Dim v() As Short = {0, 0, 0, 0, 0, 0, 1, 2, 11, 0, 0, 5, 10, 0, 0, 0, -9999, -9999, 0, 0, 0, 0, 0, 0, 0}
        Return Grid(name, 5, 0, 5, v.Select(Function(x) If(x = -9999, x, CShort(x * factor))).ToArray())
    End Function

    Private Shared Function Column(ByVal table(,) As String, ByVal col As Integer) As String()
        Return Enumerable.Range(1, table.GetUpperBound(0)).Select(Function(r) table(r, col)).ToArray()
    End Function

    ' Median of 1, 2, 5, 10 is (2 + 5) / 2; sample StdDev is sqrt(49 / 3); one cell has range 0
    ' and no StdDev.
    <Theory>
    <InlineData(gisTypes.SummaryType.Average, "4.5", "11")>
    <InlineData(gisTypes.SummaryType.Count, "4", "1")>
    <InlineData(gisTypes.SummaryType.Maximum, "10", "11")>
    <InlineData(gisTypes.SummaryType.Minimum, "1", "11")>
    <InlineData(gisTypes.SummaryType.Median, "3.5", "11")>
    <InlineData(gisTypes.SummaryType.Range, "9", "0")>
    <InlineData(gisTypes.SummaryType.StdDev, "4.0415", "-9999")>
    <InlineData(gisTypes.SummaryType.Sum, "18", "11")>
    Public Sub ExtractAnyStatsByFieldNameSummarisesEachPolygon(ByVal kind As gisTypes.SummaryType, ByVal a As String, ByVal c As String)
        Dim acc As New GISFunctionsAccess
        Dim table(,) As String = Nothing, s(), o(), n() As Integer, refd, bits As Integer, first As Boolean = True
        acc.ExtractAnyStatsToValuesArray(Zones(), "Prim_ID", ZoneGrid("g.bil", 1), table, -9999, -9999, s, o, n, refd, first, bits, "", CInt(kind))
        Assert.Equal({"Feature", "A", "B", "C"}, Column(table, 1))
        Assert.Equal({"g", a, "-9999", c}, Column(table, 2))
    End Sub

    ' Field 2 is Sec_ID; a field number past the last column, or an unknown name, falls back to
    ' Prim_ID. The pixel references found on the first grid are reused for the next one.
    <Fact>
    Public Sub ExtractAnyStatsByNumberFromFileAndMapSet()
        Dim acc As New GISFunctionsAccess
        Dim g = ZoneGrid("g.bil", 1)
        Dim table(,) As String = Nothing, s(), o(), n() As Integer, refd, bits As Integer, first As Boolean = True
        acc.ExtractAnyStatsToValuesArray(Zones(), 2, g, table, -9999, -9999, s, o, n, refd, first, bits, "one", 3)
        Assert.Equal({"Feature", "a2", "b2", "c2"}, Column(table, 1))
        Assert.Equal({"one", "10", "-9999", "11"}, Column(table, 2))
        Dim map As gisTypes.VectorMapSet
        MapIO.ReadBNA(map, Zones())
        table = Nothing
        acc.ExtractAnyStatsToValuesArray(map, 9, ZoneGrid("h.bil", 2), table, -9999, -9999, s, o, n, refd, first, bits, "", 3)
        Assert.Equal({"Feature", "A", "B", "C"}, Column(table, 1))
        Assert.Equal({"h", "20", "-9999", "22"}, Column(table, 2))
        table = Nothing
        acc.ExtractAnyStatsToValuesArray(Zones(), "NoSuchField", g, table, -9999, -9999, s, o, n, refd, first, bits)
        Assert.Equal({"Feature", "A", "B", "C"}, Column(table, 1))
        ' A map that is neither .shp nor .bna is refused by field name as by number.
        acc.ExtractAnyStatsToValuesArray(P("zones.txt"), "Prim_ID", g, table, -9999, -9999, s, o, n, refd, first, bits)
        Assert.Equal("The vector file specified is not valid.", acc.ErrorMessage)
    End Sub

    ' A list of "title,grid" lines gives one column per grid, titled from the list.
    <Fact>
    Public Sub ExtractManyStatsAndImageStatsWithArrayMakeOneColumnPerGrid()
        Dim g = ZoneGrid("g.bil", 1), h = ZoneGrid("h.bil", 2)
        File.WriteAllLines(P("list.txt"), {"one," & g, "two," & h})
        Dim acc As New GISFunctionsAccess
        Dim table(,) As String = Nothing
        acc.ExtractManyStats(Zones(), "", P("list.txt"), table, -9999, -9999, P("x.csv"), gisTypes.SummaryType.Sum)
        Assert.Equal({"one", "18", "-9999", "11"}, Column(table, 2))
        Assert.Equal({"two", "36", "-9999", "22"}, Column(table, 3))
        ' The list file is closed, so the same list can be read again.
        Dim again(,) As String = Nothing
        acc.ExtractManyStats(Zones(), "", P("list.txt"), again, -9999, -9999, P("x.csv"), gisTypes.SummaryType.Sum)
        Assert.Equal(table, again)
        Dim list(2, 2) As String
        list(1, 1) = "one" : list(2, 1) = g : list(1, 2) = "two" : list(2, 2) = h
        table = GISFunctionsAccess.ExtractImageStatsWithArray(Zones(), "Sec_ID", -9999, -9999, list, gisTypes.SummaryType.Minimum)
        Assert.Equal({"a2", "b2", "c2"}, Column(table, 1).Skip(1))
        Assert.Equal({"1", "-9999", "11"}, Column(table, 2).Skip(1))
        Assert.Equal({"two", "2", "-9999", "22"}, Column(table, 3))
        ' The older form reads the list too, and closes it. Point P sits on the cell of 1.
        File.WriteAllLines(P("pts.bna"), {"""P"",""p2"",1", "1.5,3.5"})
        Dim map As gisTypes.VectorMapSet, v() As Double = Nothing
        MapIO.ReadBNA(map, P("pts.bna"))
        For k = 1 To 2
            Assert.Equal({"two", "2"}, Column(acc.ExtractAnyStatsToValuesArray_old(map, "Prim_ID", P("list.txt"), -9999, -9999, v, P("x.csv")), 3))
        Next
        ' A map that is neither .shp nor .bna is refused, and the list is closed each time.
        For k = 1 To 2
            acc.ExtractManyStats(P("zones.txt"), "", P("list.txt"), again, -9999, -9999, P("x.csv"))
            Assert.Equal("The vector file specified is not valid.", acc.ErrorMessage)
        Next
    End Sub

    ' Zones 1 and 2 of a one-row zone grid, averaged over the two layers of a list whose rows start at 1, as
    ' the collocation check reads them.
    <Fact>
    Public Sub RasterZonalStatsTakeEachLayerOfTheList()
        Dim zones = Grid("z.bil", 2, 0, 1, New Short() {1, 2})
        Dim list(2, 2) As String
        list(2, 1) = Grid("l1.bil", 2, 0, 1, New Short() {10, 20})
        list(2, 2) = Grid("l2.bil", 2, 0, 1, New Short() {30, 40})
        Dim values(,) As Double = Nothing, codes() As Integer = Nothing, o(), s(), n() As Integer, refd As Integer, first As Boolean = True
        Call New ExtractStats().ExtractRasterZonalStats(list, zones, values, codes, -9999, -9999, o, s, n, refd, first, gisTypes.SummaryType.Average)
        Assert.Equal({1, 2}, codes)
        Assert.Equal(New Double() {10, 20, 30, 40}, {values(0, 0), values(1, 0), values(0, 1), values(1, 1)})
    End Sub

    ' 10 x 8 grid whose cell (col, row) holds 10 * row + col, tested at (col, 8 - row). R reaches
    ' the last row and holds rows 5-7 of columns 5-8; C reaches the last column and holds rows 1-2
    ' of columns 7-9. E lies on the grid's right and bottom edges and holds rows 6-7 of columns 7-9.
    <Fact>
    Public Sub ExtractAnyStatsCountsPolygonsReachingTheLastRowOrColumn()
        File.WriteAllLines(P("edge.bna"), {"""R"",""r"",5", "4.25,3.75", "8.75,3.75", "8.75,0.25", "4.25,0.25", "4.25,3.75",
                                           """C"",""c"",5", "6.25,7.75", "9.75,7.75", "9.75,5.25", "6.25,5.25", "6.25,7.75",
                                           """E"",""e"",5", "6.25,2.25", "10,2.25", "10,0", "6.25,0", "6.25,2.25"})
        Dim g = Grid("e.bil", 10, 0, 8, Enumerable.Range(0, 80).Select(Function(i) CShort(i)).ToArray())
        Dim table(,) As String = Nothing, s(), o(), n() As Integer, refd, bits As Integer, first As Boolean = True
        Dim acc As New GISFunctionsAccess
        acc.ExtractAnyStatsToValuesArray(P("edge.bna"), "Prim_ID", g, table, -9999, -9999, s, o, n, refd, first, bits, "", CInt(gisTypes.SummaryType.Sum))
        Assert.Equal({"e", "798", "138", "438"}, Column(table, 2))
    End Sub

    ' Two copies of one polygon over the 16 cells of rows and columns 1-4 store 32 cell references,
    ' more than the 8-bit grid has cells. Each copy sums those cells of a grid holding its index: 240.
    <Fact>
    Public Sub OverlappingPolygonsEachKeepTheirCells()
        File.WriteAllLines(P("twice.bna"), {"""A"",""a"",5", "0.5,4.5", "4.5,4.5", "4.5,0.5", "0.5,0.5", "0.5,4.5",
                                            """B"",""b"",5", "0.5,4.5", "4.5,4.5", "4.5,0.5", "0.5,0.5", "0.5,4.5"})
        Dim v() As Byte = Enumerable.Range(0, 25).Select(Function(i) CByte(i)).ToArray()
        Dim g = Grid("t.bil", 5, 0, 5, v.Select(Function(b) CShort(b)).ToArray(), 8)
        Dim table(,) As String = Nothing, s(), o(), n() As Integer, refd, bits As Integer, first As Boolean = True
        Call New GISFunctionsAccess().ExtractAnyStatsToValuesArray(P("twice.bna"), "Prim_ID", g, table, -9999, -9999, s, o, n, refd, first, bits, "", CInt(gisTypes.SummaryType.Sum))
        Assert.Equal({"240", "240"}, Column(table, 2).Skip(1))
        Dim map As gisTypes.VectorMapSet
        MapIO.ReadBNA(map, P("twice.bna"))
        Dim inMemory(2, 0) As Double
        first = True
        Call New ExtractStats().ExtractPolygonStats(v, MapIO.ReadBil_HeaderFile(g), map, inMemory, -9999, -9999, o, s, n, refd, first, gisTypes.SummaryType.Sum)
        Assert.Equal({240.0, 240.0}, {inMemory(1, 1), inMemory(2, 1)})
        Dim list(2, 1) As String, layers(,) As Double = Nothing
        list(2, 1) = g
        Call New ExtractStats().ExtractPolygonStats(list, P("twice.bna"), layers, -9999, -9999, gisTypes.SummaryType.Sum)
        Assert.Equal({240.0, 240.0}, {layers(1, 1), layers(1, 2)})
    End Sub

    ' The second grid reads the cells found on the first at its own bit depth. Each cell holds
    ' twice its index, so A (cells 6, 7, 11, 12) sums to 72, B (16, 17) to 66 and C (8) to 16.
    <Theory>
    <InlineData(16, 8)>
    <InlineData(32, 16)>
    <InlineData(8, 32)>
    <InlineData(32, 8)>
    Public Sub ExtractManyStatsReadsLaterGridsOfAnotherBitDepth(ByVal firstBits As Integer, ByVal secondBits As Integer)
        Dim v() As Short = Enumerable.Range(0, 25).Select(Function(i) CShort(2 * i)).ToArray()
        File.WriteAllLines(P("list.txt"), {"one," & Grid("g.bil", 5, 0, 5, v, firstBits), "two," & Grid("h.bil", 5, 0, 5, v, secondBits)})
        Dim table(,) As String = Nothing
        Call New GISFunctionsAccess().ExtractManyStats(Zones(), "", P("list.txt"), table, -9999, -9999, P("x.csv"), gisTypes.SummaryType.Sum)
        Assert.Equal({"two", "72", "66", "16"}, Column(table, 3))
    End Sub

    ' ---------------------------------------------------------------- errors in ErrorMessage

    ' An empty file and one whose line doesn't parse both yield no stations.
    <Theory>
    <InlineData("")>
    <InlineData("A,east,2.5,10")>
    Public Sub NoStationsIsReported(ByVal content As String)
        Const msg As String = "No stations were found. Please check the validity of the station file"
        Dim stns = Stations(content), bg = Flat("bg.bil", 100)
        Dim acc As New GISFunctionsAccess
        acc.InterpolateAndWrite(stns, ",", 1, 10, 500, 500, -9999, 0, 2, -9999, -9999, "", False, P("o.bil"), cv, "idw_o", False, 1, bg)
        Assert.Equal(msg, acc.ErrorMessage)
        acc = New GISFunctionsAccess
        acc.CointerpolateAndWrite(stns, ",", 1, 10, 500, 500, -9999, 5, 0, 2, -9999, -9999, bg, P("o.bil"), "ratio", "idw_o", False, sg, P("a.txt"), False, cv, scv, -9999, -9999, -9999, -9999)
        Assert.Equal(msg, acc.ErrorMessage)
        acc = New GISFunctionsAccess
        acc.ValidateRFEAndWrite(stns, ",", -9999, -9999, bg, P("v.txt"), sg, P("a.txt"), False)
        Assert.Equal(msg, acc.ErrorMessage)
        acc = New GISFunctionsAccess
        acc.KrigeAndWrite(stns, P("k.bil"), bg, 1, 10, 500, gisTypes.KrigingType.OrdinaryKriging, 0, gisTypes.VariogramModel.Linear, 0, 100, 500, -9999, -9999)
        Assert.Equal(msg, acc.ErrorMessage)
        Assert.Equal(-9999, acc.CalculateAverageSmallestDist(stns, ",", 500, -9999, -9999))
        Assert.False(File.Exists(P("o.bil")))
    End Sub

    ' A header that can't be read stops each entry with a message naming the grid; ValidateRFE and
    ' CointerpolateAndWrite add it to what ErrorMessage already held.
    <Fact>
    Public Sub UnreadableHeaderIsReported()
        Dim stns = Stations("A,10.5,2.5,50")
        Dim bad = Flat("bad.bil", 1)
        File.WriteAllText(P("bad.hdr"), "not a header")
        Dim msg As String = "GISFunctions Error: Could not read the Bil header file for " & bad & vbCrLf
        Dim acc As New GISFunctionsAccess With {.ErrorMessage = "earlier" & vbCrLf}
        acc.ValidateRFEAndWrite(stns, ",", -9999, -9999, bad, P("v.txt"), sg, P("a.txt"), False)
        acc.CointerpolateAndWrite(stns, ",", 1, 10, 500, 500, -9999, 5, 0, 2, -9999, -9999, bad, P("o.bil"), "ratio", "idw_o", False, sg, P("a.txt"), False, cv, scv, -9999, -9999, -9999, -9999)
        Assert.Equal("earlier" & vbCrLf & msg & msg, acc.ErrorMessage)
        acc = New GISFunctionsAccess
        acc.InterpolateAndWrite(stns, ",", 1, 10, 500, 500, -9999, 0, 2, -9999, -9999, "", False, P("o.bil"), cv, "idw_o", False, 1, bad)
        Assert.Equal(msg, acc.ErrorMessage)
        acc = New GISFunctionsAccess
        acc.Cointerpolate3deksGridsAndWrite(stns, ",", 1, 10, 500, 500, -9999, 5, 0, 2, -9999, -9999, bad, {"", P("w1.bil")}, P("m.bil"), 1, "idw_o", "idw_o", -9999, False, True, False, sg, P("a.txt"), False, cv, scv, -9999, -9999, -9999, -9999)
        Assert.Equal(msg, acc.ErrorMessage)
        acc = New GISFunctionsAccess
        Dim table(,) As String = Nothing, s(), o(), n() As Integer, refd, bits As Integer, first As Boolean = True
        acc.ExtractAnyStatsToValuesArray(Zones(), "Prim_ID", bad, table, -9999, -9999, s, o, n, refd, first, bits)
        Assert.Equal(msg, acc.ErrorMessage)
        Assert.Null(table)
        Assert.False(File.Exists(P("o.bil")))
    End Sub

    ' Three dekad grids that don't line up are refused before any station is split.
    <Fact>
    Public Sub Cointerpolate3deksRefusesGridsThatDoNotLineUp()
        File.WriteAllLines(P("st3.csv"), {"A,10.5,2.5,60,0,0"})
        Dim grids = {"", Flat("d1.bil", 10), Flat("d2.bil", 20), Grid("d3.bil", 3, 11, 3, New Short(8) {})}
        Dim acc As New GISFunctionsAccess
        acc.Cointerpolate3deksAndWrite(P("st3.csv"), ",", 1, 10, 500, 500, -9999, 5, 0, 2, -9999, -9999, grids, {"", P("o1.bil"), P("o2.bil"), P("o3.bil")},
                                       P("main.bil"), 1, "idw_o", "idw_o", -9999, False, sg, P("a.txt"), False, cv, scv, -9999, -9999, -9999, -9999)
        Assert.Equal("GISFunctions Error: Could not read the background image gridfiles incl" & grids(1) & vbCrLf, acc.ErrorMessage)
        Assert.False(File.Exists(P("o1.bil")))
    End Sub

End Class
