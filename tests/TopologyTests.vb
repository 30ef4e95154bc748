''' <summary>
''' Topology on map sets built in memory, and VectorToRaster on a small BNA file. Polygons are
''' closed rings (last vertex = first); a feature is a list of parts, each a flat x, y list.
''' </summary>
Public Class TopologyTests

    Private Shared Function Sq(x0 As Double, y0 As Double, x1 As Double, y1 As Double, Optional clockwise As Boolean = False) As Double()
        If clockwise Then Return {x0, y0, x0, y1, x1, y1, x1, y0, x0, y0}
        Return {x0, y0, x1, y0, x1, y1, x0, y1, x0, y0}
    End Function

    ''' <summary>Builds a map set; part start indices are 1-based within the feature, as the shapefile reader sets them.</summary>
    Private Shared Function Map(ParamArray features As Double()()()) As gisTypes.VectorMapSet
        Dim m As gisTypes.VectorMapSet
        Dim nf = features.Length, total = features.Sum(Function(f) f.Sum(Function(p) p.Length \ 2))
        Dim maxParts = features.Max(Function(f) f.Length)
        m.NumFeatures = nf : m.TotalNumVertices = total
        ReDim m.FeatureVertices(2, total), m.featureIndex(nf), m.featureNumberOfVertices(nf), m.featureNumberOfSubFeatures(nf),
              m.featureSubFeatureIndex(nf, maxParts), m.featureSubFeatureNumVertices(nf, maxParts), m.Featurenames(2, nf), m.FeatureUL(nf), m.FeatureLR(nf)
        Dim v = 0
        For f = 1 To nf
            m.featureIndex(f) = v + 1
            m.featureNumberOfSubFeatures(f) = features(f - 1).Length
            m.Featurenames(1, f) = "f" & f : m.Featurenames(2, f) = CStr(f)
            For p = 1 To features(f - 1).Length
                Dim pts = features(f - 1)(p - 1)
                m.featureSubFeatureIndex(f, p) = v - m.featureIndex(f) + 2
                m.featureSubFeatureNumVertices(f, p) = pts.Length \ 2
                For i = 0 To pts.Length - 1 Step 2
                    v += 1 : m.FeatureVertices(1, v) = pts(i) : m.FeatureVertices(2, v) = pts(i + 1)
                Next
            Next
            m.featureNumberOfVertices(f) = v - m.featureIndex(f) + 1
            Dim xs = Enumerable.Range(m.featureIndex(f), m.featureNumberOfVertices(f)).Select(Function(i) m.FeatureVertices(1, i)).ToArray()
            Dim ys = Enumerable.Range(m.featureIndex(f), m.featureNumberOfVertices(f)).Select(Function(i) m.FeatureVertices(2, i)).ToArray()
            m.FeatureUL(f) = New gisTypes.MapPoint With {.X = xs.Min(), .Y = ys.Max()}
            m.FeatureLR(f) = New gisTypes.MapPoint With {.X = xs.Max(), .Y = ys.Min()}
        Next
        Return m
    End Function

    ''' <summary>The square 0..4 with the hole 1..3 written into its single ring, as in a BNA file.</summary>
    Private Shared Function RingWithHole() As Double()
        Return Sq(0, 0, 4, 4).Concat(Sq(1, 1, 3, 3)).Concat({0.0, 0.0}).ToArray()
    End Function

    <Theory>
    <InlineData(1.0, 1.0, False, 1.0, 0.5, 0.5)>
    <InlineData(4.0, 3.0, True, -12.0, 2.0, 1.5)>
    Public Sub PolygonAreaIsSignedAndCentroidIsCentre(w As Double, h As Double, clockwise As Boolean, area As Double, cx As Double, cy As Double)
        Dim m = Map({Sq(9, 9, 10, 10)}, {Sq(0, 0, w, h, clockwise)})
        Assert.Equal(area, Topology.PolygonArea(m, 2))
        Dim c = Topology.PolygonCentroid(m, 2)
        Assert.Equal({cx, cy}, {c.X, c.Y})
    End Sub

    ' Feature 2 is the square with a hole in one ring: the even-odd test leaves the hole out.
    ' Feature 3 has two parts, and a point in either part is inside. The winding test
    ' (InsideMapPolygon) works on the plain square, feature 1.
    <Theory>
    <InlineData(0.5, 0.5, True, True, True)>
    <InlineData(2.0, 2.0, True, False, False)>
    <InlineData(3.5, 3.0, True, True, False)>
    <InlineData(11.0, 1.0, False, False, True)>
    <InlineData(5.0, 2.0, False, False, False)>
    Public Sub PointInPolygon(x As Double, y As Double, inSquare As Boolean, inHoled As Boolean, inMultipart As Boolean)
        Dim m = Map({Sq(0, 0, 4, 4)}, {RingWithHole()}, {Sq(0, 0, 1, 1), Sq(10, 0, 12, 2)})
        Dim p As New gisTypes.MapPoint With {.X = x, .Y = y}
        Assert.Equal(inSquare, Topology.InsideMapPolygon(m, 1, p))
        Assert.Equal(inHoled, Topology.IsPointinMapPolygon(m, 2, x, y))
        Assert.Equal(inMultipart, Topology.IsPointinMapPolygon(m, 3, x, y))
    End Sub

    <Fact>
    Public Sub ExtentsOfFeatureMapAndPixelWindow()
        Dim m = Map({Sq(0, 0, 4, 4)}, {Sq(-2, 1, 3, 6)})
        Dim ul = Topology.GetMapPolygon_ULcoords(m, 2), lr = Topology.GetMapPolygon_LRcoords(m, 2)
        Assert.Equal({-2.0, 6, 3, 1}, {ul.X, ul.Y, lr.X, lr.Y})
        ul = Topology.GetVectorMap_ULcoords(m) : lr = Topology.GetVectorMap_LRcoords(m)
        Assert.Equal({-2.0, 6, 4, 0}, {ul.X, ul.Y, lr.X, lr.Y})
        ' ulxmap 100, xdim 10: x 125 is in column 2 and x 151 in column 5.
        Dim h As New gisTypes.BilHeader With {.ulxmap = 100, .ulymap = 100, .xdim = 10, .ydim = 10}
        Dim c0, r0, c1, r1 As Integer
        Topology.GetMapPolygonExtent(New gisTypes.MapPoint With {.X = 125, .Y = 95}, New gisTypes.MapPoint With {.X = 151, .Y = 49}, h, c0, r0, c1, r1)
        Assert.Equal({2, 0, 5, 5}, {c0, r0, c1, r1})
    End Sub

    <Fact>
    Public Sub CompareHeadersFullOrGeoOnly()
        Dim a As New gisTypes.BilHeader With {.ncols = 4, .nrows = 3, .xdim = 1, .ydim = 1, .nbits = 8}
        Dim b = a
        b.nbits = 16
        Dim t As New Topology()
        Assert.Equal({False, True}, {t.CompareFullBilHdr(a, b), t.CompareGeoBilHdr(a, b)})
        b.ncols = 5
        Assert.False(t.CompareGeoBilHdr(a, b))
    End Sub

    <Fact>
    Public Sub BnaHoleInRingBecomesSecondPart()
        Dim m = Map({RingWithHole()}, {Sq(10, 0, 11, 1)})
        Assert.True(Topology.PolyHasInsetHoles(m, 1))
        Assert.False(Topology.PolyHasInsetHoles(m, 2))
        ' A B C D A E F G H E A: outer part A..A (5) and hole E..E (5); the A between and at the
        ' end are dropped, so feature 2 moves from vertex 12 to 11.
        Dim r = Topology.FormatBNAmapsetHolesIntoMultipart(m)
        Assert.Equal({2, 1, 5, 6, 5, 10, 11}, {r.featureNumberOfSubFeatures(1), r.featureSubFeatureIndex(1, 1), r.featureSubFeatureNumVertices(1, 1),
                                              r.featureSubFeatureIndex(1, 2), r.featureSubFeatureNumVertices(1, 2), r.featureNumberOfVertices(1), r.featureIndex(2)})
        Assert.Equal({1.0, 1.0, 10, 0}, {r.FeatureVertices(1, 6), r.FeatureVertices(2, 6), r.FeatureVertices(1, 11), r.FeatureVertices(2, 11)})
        Assert.Equal(15, r.TotalNumVertices)
        ' A second hole after the returning A starts a third part.
        Dim two = Topology.FormatBNAmapsetHolesIntoMultipart(Map({Sq(0, 0, 6, 6).Concat(Sq(1, 1, 2, 2)).Concat({0.0, 0.0}).Concat(Sq(3, 3, 4, 4)).Concat({0.0, 0.0}).ToArray()}))
        Assert.Equal({3, 11, 5, 15}, {two.featureNumberOfSubFeatures(1), two.featureSubFeatureIndex(1, 3), two.featureSubFeatureNumVertices(1, 3), two.featureNumberOfVertices(1)})
    End Sub

    <Fact>
    Public Sub ShapefileHolePartIsCombinedIntoMainRing()
        Dim m = Map({Sq(0, 0, 4, 4), Sq(1, 1, 3, 3)}, {Sq(10, 0, 11, 1)})
        Assert.Equal({False, False, True}, Topology.whichPolygonsAreSubFeatureHoles(m, 1))
        Assert.True(Topology.PolyShpHasInsetHoles(m, 1))
        Assert.False(Topology.PolyShpHasInsetHoles(Map({Sq(0, 0, 1, 1), Sq(5, 5, 6, 6)}), 1))
        ' Outer 5 + hole 5 + a return to the outer ring's last vertex = one ring of 11.
        Dim r = Topology.FormatSHPmapsetHolesIntoMainPoly(m)
        Assert.Equal({1, 11, 12}, {r.featureNumberOfSubFeatures(1), r.featureNumberOfVertices(1), r.featureIndex(2)})
        Assert.True(Topology.IsPointinMapPolygon(r, 1, 3.5, 0.5))
        Assert.False(Topology.IsPointinMapPolygon(r, 1, 2, 2))
        Assert.True(Topology.IsPointinMapPolygon(r, 2, 10.5, 0.5))
    End Sub

    <Fact>
    Public Sub MultipartFeatureSplitsIntoSeparateFeatures()
        Dim m = Map({Sq(9, 9, 10, 10)}, {Sq(0, 0, 1, 1), Sq(5, 5, 7, 7)})
        Dim r = Topology.SplitMultiPartPolyToSeparateFeatures(m, 2)
        Assert.Equal({2, 1, 6, 5, 5}, {r.NumFeatures, r.featureIndex(1), r.featureIndex(2), r.featureNumberOfVertices(1), r.featureNumberOfVertices(2)})
        Assert.Equal("f2", r.Featurenames(1, 2))
        Assert.Equal({False, True}, {Topology.IsPointinMapPolygon(r, 1, 6, 6), Topology.IsPointinMapPolygon(r, 2, 6, 6)})
    End Sub

    ' Part 2 is a hole in part 1 and part 3 stands alone: outer 5 + hole 5 + a return to the
    ' outer ring's last vertex make feature 1 of 11 vertices, and part 3 is feature 2.
    <Fact>
    Public Sub MultipartFeatureWithHoleSplitsIntoFeaturesThatKeepTheHole()
        Dim m = Map({Sq(9, 9, 10, 10)}, {Sq(0, 0, 4, 4), Sq(1, 1, 3, 3), Sq(10, 0, 11, 1)})
        Dim r = Topology.SplitMultiPartHolesPolyToSeparateFeatures(m, 2)
        Assert.Equal({2, 16, 1, 11, 12, 5}, {r.NumFeatures, CInt(r.TotalNumVertices), r.featureIndex(1), r.featureNumberOfVertices(1), r.featureIndex(2), r.featureNumberOfVertices(2)})
        Assert.Equal({True, False, True}, {Topology.IsPointinMapPolygon(r, 1, 3.5, 0.5), Topology.IsPointinMapPolygon(r, 1, 2, 2), Topology.IsPointinMapPolygon(r, 2, 10.5, 0.5)})
    End Sub

    ' Small squares 1 and 3 lie in big features 2 and 1; square 2 lies in neither (0).
    <Fact>
    Public Sub SmallPolygonsFindTheBigPolygonHoldingThem()
        Dim big = Map({Sq(0, 0, 4, 4)}, {Sq(10, 0, 14, 4)})
        Dim lil = Map({Sq(11, 1, 12, 2)}, {Sq(20, 20, 21, 21)}, {Sq(1, 1, 2, 2)})
        Assert.Equal({0, 2, 0, 1}, Topology.MapPolysInWhichPolys_IsMostlyContainedIn(lil, big))
        Assert.Equal({0, 2, 0, 1}, Topology.MapPolysInWhichPolys_IsCentreContainedIn(lil, big))
    End Sub

    ' ---------------- VectorToRaster ----------------

    ' On a 5 x 5 grid (origin (0, 5), cell 1): feature f1 (value 5) is the square 0..2 and f2
    ' (value 7) is the square 2..5 with the hole 3..4 in its ring. Cells are burnt where their
    ' centre lies inside; the rest keep the missing value 0.
    <Theory>
    <InlineData(False, "0 0 7 7 7 0 0 7 0 7 0 0 7 7 7 5 5 0 0 0 5 5 0 0 0")>
    <InlineData(True, "0 0 1 1 1 0 0 1 0 1 0 0 1 1 1 1 1 0 0 0 1 1 0 0 0")>
    Public Sub RasterizePolygonsBurnsBnaFeaturesIntoGrid(isMask As Boolean, expected As String)
        Dim dir = Path.Combine(Path.GetTempPath(), "topo_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim bna = Path.Combine(dir, "zones.bna")
        Dim ring = Sq(2, 2, 5, 5).Concat(Sq(3, 3, 4, 4)).Concat({2.0, 2.0}).ToArray()
        Dim lines As New List(Of String) From {"""f1"",""5"",5"}
        For i = 0 To 8 Step 2 : lines.Add(Sq(0, 0, 2, 2)(i) & "," & Sq(0, 0, 2, 2)(i + 1)) : Next
        lines.Add("""f2"",""7"",11")
        For i = 0 To ring.Length - 1 Step 2 : lines.Add(ring(i) & "," & ring(i + 1)) : Next
        File.WriteAllText(bna, String.Join(vbCrLf, lines) & vbCrLf)
        Dim h As New gisTypes.BilHeader With {.ncols = 5, .nrows = 5, .xdim = 1, .ydim = 1, .ulxmap = 0, .ulymap = 5}
        Dim b() As Byte = Nothing, s() As Short = Nothing
        Dim v2r As New VectorToRaster()
        v2r.RasterizePolygons(b, h, bna, "Secondary", isMask)
        v2r.RasterizePolygons(s, h, bna, "Secondary", isMask)
        Directory.Delete(dir, True)
        Assert.Equal(expected, String.Join(" ", b))
        Assert.Equal(expected, String.Join(" ", s))
    End Sub

End Class
