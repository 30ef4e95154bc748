''' <summary>
''' Projection: parameters from arrays, .prj and custom files, points, grids and vector maps.
''' Reference numbers for Albers come from PROJ (proj +proj=aea with the same axes and parameters);
''' the sinusoidal ones are worked by hand: x = R * dLon * cos(lat), y = R * lat.
''' </summary>
Public Class ProjectionTests
    Inherits TempDirTest

    ' 1 degree on the MODIS sphere, R = 6371007.181 m: R * pi / 180.
    Private Const OneDeg As Double = 111195.05197665

    ''' <summary>Parameter array: 2, 3 parallels, 4 centre longitude, 5 origin latitude, 13 spheroid, 14 system.</summary>
    Private Shared Function Params(ByVal sys As Integer, ByVal spheroid As Integer, ByVal p2 As Double, ByVal p3 As Double, ByVal p4 As Double, ByVal p5 As Double) As Double()
        Dim p(15) As Double
        p(2) = p2 : p(3) = p3 : p(4) = p4 : p(5) = p5 : p(13) = spheroid : p(14) = sys
        Return p
    End Function

    Private Function WriteFile(ByVal name As String, ByVal text As String) As String
        Dim f As String = Path.Combine(dir, name)
        File.WriteAllText(f, text)
        Return f
    End Function

    ' Africa Albers on WGS 84 (spheroid 12); sinusoidal on the MODIS sphere (spheroid 20).
    <Theory>
    <InlineData(1, 12, -19.0, 21.0, 25.0, 1.0, 20.0, -10.0, -524998.7445, -1285613.4359)>
    <InlineData(21, 20, 0.0, 0.0, 0.0, 0.0, 10.0, 45.0, 786267.7529, 5003777.3389)>
    Public Sub PointForwardMatchesReferenceAndInverseReturnsIt(ByVal sys As Integer, ByVal spheroid As Integer, ByVal p2 As Double, ByVal p3 As Double, ByVal p4 As Double, ByVal p5 As Double,
                                                               ByVal lon As Double, ByVal lat As Double, ByVal ex As Double, ByVal ey As Double)
        Dim x, y, lon2, lat2 As Double
        Call New Projection().reproject_point_forward(lon, lat, x, y, Params(sys, spheroid, p2, p3, p4, p5))
        Assert.Equal(ex, x, 0.001)
        Assert.Equal(ey, y, 0.001)
        Call New Projection().reproject_point_inverse(x, y, lon2, lat2, Params(sys, spheroid, p2, p3, p4, p5))
        Assert.Equal(lon, lon2, 0.000000001)
        Assert.Equal(lat, lat2, 0.000000001)
    End Sub

    <Fact>
    Public Sub PrjFileParametersAreReadAndProjectAPoint()
        Dim prj = WriteFile("grid.prj", "PROJCS[""Africa_Albers"",GEOGCS[""GCS_WGS_1984"",DATUM[""D_WGS_1984"",SPHEROID[""WGS_1984"",6378137.0,298.257223563]]," &
                  "PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Albers""],PARAMETER[""False_Easting"",500000.0]," &
                  "PARAMETER[""False_Northing"",1000000.0],PARAMETER[""Central_Meridian"",25.0],PARAMETER[""Standard_Parallel_1"",20.0]," &
                  "PARAMETER[""Standard_Parallel_2"",-23.0],PARAMETER[""Latitude_Of_Origin"",0.0],UNIT[""Meter"",1.0]]")
        Dim p() As Double = Nothing
        Call New Projection().GetProjParamsFromFile(prj, p)
        Assert.Equal(New Double() {6378137, 298.257223563, 20, -23, 25, 0, 500000, 1000000, 0, 0, 0, 0, 0, -1, 1, 0}, p)
        ' A region that splits lists at semicolons and writes a decimal comma reads the same.
        Dim pde() As Double = Nothing
        MapIOTests.InGermanRegion(Sub() Call New Projection().GetProjParamsFromFile(prj, pde))
        Assert.Equal(p, pde)
        ' Spheroid -1: the axes are the .prj's major axis and inverse flattening.
        Dim x, y As Double
        Call New Projection().reproject_point_forward(20, -10, x, y, p)
        Assert.Equal(-15783.7836, x, 0.001)
        Assert.Equal(-185004.3768, y, 0.001)
    End Sub

    ' The GEOGCS group is the whole file, with no group after it. The call runs on a task, so a
    ' parse that never ends fails here instead of hanging the run.
    <Fact>
    Public Sub PlainGeographicPrjFileIsRead()
        Dim prj = WriteFile("geo.prj", "GEOGCS[""GCS_WGS_1984"",DATUM[""D_WGS_1984"",SPHEROID[""WGS_1984"",6378137.0,298.257223563]]," &
                  "PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]]")
        Dim t = Task.Run(Function() New Projection().Read_prj_paramsFrom_prj_file(prj))
        Assert.True(t.Wait(5000))
        With t.Result.Geog_CS
            Assert.Equal(New Object() {"gcs_wgs_1984", "wgs_1984", 6378137.0, 298.257223563, "degree", 0.0174532925199433},
                         New Object() {.GeogCS_Name, .Datum_.Spheroid_Name, .Datum_.Spheroid_Major, .Datum_.Spheroid_ivf, .Unit_Name, .Unit_Value})
        End With
    End Sub

    <Fact>
    Public Sub CustomParameterFileGivesTheSameAlbersPoint()
        Dim f = WriteFile("albers.txt", String.Join(vbLf, "Projection System Code", "1", "Spheroid Code", "12", "Standard Parallel 1", "-19",
                                                    "Standard Parallel 2", "21", "Longitude of Central Meridian", "25",
                                                    "Latitude of Projection Origin", "1", "False Easting", "0", "Unknown label", "7") & vbLf)
        Dim p(16) As Double
        p(9) = 5
        Call New Projection().getprojparmsfromfile_old(f, p)
        Assert.Equal(New Double() {0, 0, -19, 21, 25, 1, 0, 0, 0, 0, 0, 0, 0, 12, 1, 0, 0}, p)
        Dim x, y As Double
        Call New Projection().reproject_point_forward(20, -10, x, y, p)
        Assert.Equal(-524998.7445, x, 0.001)
    End Sub

    ' Windisp codes 4, 6, 8, 9 and 3 map to Lambert conformal, Lambert azimuthal, Albers, Goode and
    ' geographic; code 1 leaves the system code as it was (7 here).
    <Theory>
    <InlineData(4, 12)>
    <InlineData(6, 11)>
    <InlineData(8, 1)>
    <InlineData(9, 5)>
    <InlineData(3, 0)>
    <InlineData(1, 7)>
    Public Sub WindispHeaderGivesParallelsCentreAndSystem(ByVal wdcode As Integer, ByVal sys As Integer)
        Dim h As New gisTypes.WindispHeader
        h.parallel1 = -19 : h.parallel2 = 21 : h.longcenter = 25 : h.latcenter = 1 : h.projection = wdcode
        Dim p(16) As Double
        p(14) = 7
        Call New Projection().getprojparmsfromwindisphdr(h, p)
        Assert.Equal(New Double() {-19, 21, 25, 1, sys}, New Double() {p(2), p(3), p(4), p(5), p(14)})
    End Sub

    ''' <summary>
    ''' A 2 x 2 sinusoidal grid of 1-degree pixels (at the equator) whose upper-left corner is at
    ''' 0E, 2N, values 11 12 / 21 22, with its .prj beside it.
    ''' </summary>
    Private Function WriteSinusoidalGrid() As String
        WriteFile("sinu.prj", "PROJCS[""Sinusoidal"",GEOGCS[""GCS_Sphere"",DATUM[""D_Sphere"",SPHEROID[""Sphere"",6371007.181,0.0]]," &
                  "PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Sinusoidal""],PARAMETER[""False_Easting"",0.0]," &
                  "PARAMETER[""False_Northing"",0.0],PARAMETER[""Central_Meridian"",0.0],UNIT[""Meter"",1.0]]")
        WriteFile("sinu.hdr", String.Join(vbLf, "byteorder I", "layout bil", "nbits 16", "ncols 2", "nrows 2", "nbands 1",
                                          "xdim " & OneDeg.ToString("R"), "ydim " & OneDeg.ToString("R"), "ulxmap 0", "ulymap " & (2 * OneDeg).ToString("R")) & vbLf)
        Dim bil = Path.Combine(dir, "sinu.bil")
        Using w As New BinaryWriter(File.Create(bil))
            For Each v As Short In New Short() {11, 12, 21, 22}
                w.Write(v)
            Next
        End Using
        Return bil
    End Function

    <Fact>
    Public Sub InverseHeaderOfSinusoidalGridCoversItsGeographicFootprint()
        Dim bil = WriteSinusoidalGrid()
        Dim h = New Projection().get_reprojected_inverse_header(bil, projfile:=Path.Combine(dir, "sinu.prj"))
        ' Corners: (0, 2), (2 / cos 2deg = 2.0012, 2), (2, 0), (0, 0). Pixel = (2/2 + 2/2) / 2 = 1.
        Assert.Equal(0, h.ulxmap, 0.000001)
        Assert.Equal(2, h.ulymap, 0.000001)
        Assert.Equal(1, h.xdim, 0.000001)
        Assert.Equal(3, h.ncols)   ' 1 + 2.0012 / 1 rounded
        Assert.Equal(3, h.nrows)
    End Sub

    <Fact>
    Public Sub SinusoidalGridReprojectedToGeographicTakesNearestInputPixel()
        Dim bil = WriteSinusoidalGrid()
        Dim outf = Path.Combine(dir, "geo.bil")
        Call New Projection().reproject_image_inverse(bil, outf, projfile:=Path.Combine(dir, "sinu.prj"))
        Dim h = MapIO.ReadBil_HeaderFile(outf)
        Assert.Equal(New Double() {0, 2, 1, 3, 3}, New Double() {h.ulxmap, h.ulymap, h.xdim, h.ncols, h.nrows})
        Dim data() As Short = Nothing
        MapIO.ReadAnyBilImageTo1D_ShortArray(outf, data)
        ' Cell (row i, col j) has corner (j E, 2 - i N): input column j * cos(2 - i deg) rounded and
        ' row i. Column 2 and row 2 fall outside the 2 x 2 input and get 255.
        Assert.Equal(New Short() {11, 12, 255, 21, 22, 255, 255, 255, 255}, data)
    End Sub

    ' A 2 x 2 windisp image, values 11 12 / 21 22, in Albers (code 8: parallels -19 and 21, centre
    ' 0E 0N, Clarke 1866 as no spheroid is given) with 100 km pixels, the centre in pixel (0, 0).
    ' Cell (row i, col j) of the output has corner (j E, i S): x = 104.7 j km, y = 0, -117.6 or
    ' -235.1 km, so pixel column j and row i. Column 2 and row 2 equal the input width and height
    ' and get 255, not the next row's pixel or an index past the end.
    <Fact>
    Public Sub WindispAlbersImageReprojectedToGeographicFillsCellsJustPastTheInput()
        Dim img = Path.Combine(dir, "alb.img")
        Call New MapIO().WriteWindispheader(img, New gisTypes.WindispHeader With {.Title = "", .Projection = 8, .Height = 2, .Width = 2,
                                            .DX = 100000, .DY = 100000, .Parallel1 = -19, .Parallel2 = 21})
        Using w As New FileStream(img, FileMode.Open)
            w.Position = 512 : w.Write({11, 12, 21, 22}, 0, 4)
        End Using
        Dim outf = Path.Combine(dir, "geo.bil")
        Dim h As New gisTypes.BilHeader With {.ncols = 3, .nrows = 3, .xdim = 1, .ydim = 1, .layout = "bil", .nbands = 1}
        Call New Projection().reproject_image_inverse_original_albers_for_windisp(img, "windisp", outf, h, "")
        Assert.Equal(New Byte() {11, 12, 255, 21, 22, 255, 255, 255, 255}, File.ReadAllBytes(outf))
    End Sub

    <Fact>
    Public Sub VectorMapForwardThenInverseMovesEveryVertexAndBack()
        Dim bna = WriteFile("tri.bna", String.Join(vbLf, """T"",""One"",3", "20,-10", "25,1", "30,-10"))
        Dim p = Params(1, 12, -19, 21, 25, 1)
        Dim fwd = New Projection().reproject_vectorset_forward(bna, p)
        ' (25E, 1N) is the projection origin; the other two mirror each other about 25E.
        Dim expected = New Double() {-524998.7445, -1285613.4359, 0, 0, 524998.7445, -1285613.4359}
        For k As Integer = 0 To 5
            Assert.Equal(expected(k), fwd.FeatureVertices(k Mod 2 + 1, k \ 2 + 1), 0.001)
        Next
        Assert.Equal(524998.7445, fwd.FeatureLR(1).X, 0.001)
        Dim back = New Projection().reproject_vectorset_inverse(fwd, p)
        Dim lonlat = New Double() {20, -10, 25, 1, 30, -10}
        For k As Integer = 0 To 5
            Assert.Equal(lonlat(k), back.FeatureVertices(k Mod 2 + 1, k \ 2 + 1), 0.000000001)
        Next
        Assert.Equal(30, back.FeatureLR(1).X, 0.000000001)
        Assert.Equal(-10, back.MapLR.Y, 0.000000001)
    End Sub

    ' Degrees, minutes and seconds keep the sign of a value between -1 and 0 and give it back.
    <Theory>
    <InlineData(-12.5, -12, 30, 0)>
    <InlineData(-0.5, 0, -30, 0)>
    <InlineData(-0.005, 0, 0, -18)>
    Public Sub DegreesMinutesSecondsKeepTheSign(ByVal ddd As Double, ByVal d As Integer, ByVal m As Integer, ByVal sec As Double)
        Dim dms = ProgrammingUtilities.DDD2DMS(ddd)
        Assert.Equal(New Double() {d, m, sec}, New Double() {dms.Degree, dms.Minute, dms.Second})
        Assert.Equal(ddd, ProgrammingUtilities.DMS2DDD(dms), 9)
    End Sub

End Class
