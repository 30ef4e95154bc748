' Provides geometry and topology helpers for raster grids and vector polygon sets: comparing
' BilHeader grid descriptions, turning a map-space box into grid cells, testing whether points lie
' in polygons, measuring polygon area and centroid, and regrouping polygon parts and holes. The
' vector routines share one VectorMapSet layout. FeatureVertices row 1 holds X and row 2 holds Y
' at 1-based positions, featureIndex gives each feature's first position and
' featureNumberOfVertices its length, and featureSubFeatureIndex gives each part's 1-based start
' counted from the feature's own first vertex. Containment tests all go through
' IsPointinMapPolygon; the hole-detection and parent-matching routines call it after copying each
' part out as a single-part feature. The two Format routines chain a detector, a rebuilder and
' ReplaceFeatureWithMapset, then re-copy the result with CopyMapset before testing the next
' feature, so each step sees the vertex positions left by the one before.
Option Strict Off
Option Explicit On



''' <summary>
''' Only the two header comparisons need an instance; every other member is Shared, and the class
''' keeps no fields, so all data passes through VectorMapSet arguments and return values.
''' </summary>
Public Class Topology
    ''' <summary>
    ''' Returns True only when all ten header fields match, covering both the grid geometry and the
    ''' byte order, layout, band count and bit depth of the stored cells.
    ''' </summary>
    Public Function CompareFullBilHdr(ByVal hdr1 As BilHeader, ByVal hdr2 As BilHeader) As Boolean

        ' Exit Function returns the untouched default False, so the first mismatching field
        ' decides the result; for example, headers equal except for nbits 8 against 16 fail at the
        ' fourth test.
        If hdr1.byteorder <> hdr2.byteorder Then Exit Function
        If hdr1.layout <> hdr2.layout Then Exit Function
        If hdr1.nbands <> hdr2.nbands Then Exit Function
        If hdr1.nbits <> hdr2.nbits Then Exit Function
        If hdr1.ncols <> hdr2.ncols Then Exit Function
        If hdr1.nrows <> hdr2.nrows Then Exit Function
        If hdr1.ulxmap <> hdr2.ulxmap Then Exit Function
        If hdr1.ulymap <> hdr2.ulymap Then Exit Function
        If hdr1.xdim <> hdr2.xdim Then Exit Function
        If hdr1.ydim <> hdr2.ydim Then Exit Function

        ' Reached only when no test above has exited.
        CompareFullBilHdr = True

    End Function
    ''' <summary>
    ''' Compares only grid size, upper-left origin and cell size, so two grids that differ in byte
    ''' order, layout or bit depth still pass when their cells line up one for one over the same map
    ''' area.
    ''' </summary>
    Public Function CompareGeoBilHdr(ByVal hdr1 As BilHeader, ByVal hdr2 As BilHeader) As Boolean

        If hdr1.ncols <> hdr2.ncols Then Exit Function
        If hdr1.nrows <> hdr2.nrows Then Exit Function
        If hdr1.ulxmap <> hdr2.ulxmap Then Exit Function
        If hdr1.ulymap <> hdr2.ulymap Then Exit Function
        If hdr1.xdim <> hdr2.xdim Then Exit Function
        If hdr1.ydim <> hdr2.ydim Then Exit Function

        CompareGeoBilHdr = True

    End Function
    ''' <summary>
    ''' Signed turning angle in radians from vector (x1, y1) to vector (x2, y2), taken as the
    ''' difference of their Atan2 bearings and folded so it is no greater than pi and no less than
    ''' -pi; positive means counter-clockwise. For example, (1, 0) to (0, 1) gives pi/2, while (-1,
    ''' 1) to (-1, -1) first gives -3pi/2, which the second loop turns into pi/2.
    ''' </summary>
    Public Shared Function Angle2D(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Double
        Dim theta1, theta2 As Double
        theta1 = Math.Atan2(y1, x1)
        theta2 = Math.Atan2(y2, x2)
        Angle2D = theta2 - theta1

        ' Each Atan2 result lies between -pi and pi, so the raw difference lies strictly between
        ' -2pi and 2pi and each loop runs at most once.
        Do While (Angle2D > Math.PI)
            Angle2D = Angle2D - (Math.PI * 2)
        Loop
        Do While (Angle2D < -Math.PI)
            Angle2D = Angle2D + (Math.PI * 2)
        Loop

    End Function
    ''' <summary>
    ''' Converts a map-space bounding box, given by its upper-left and lower-right corners, into the
    ''' column and row numbers of the grid cells holding those corners, counting from 0 at the
    ''' grid's upper-left cell. Results come back through the four ByRef integers and are not
    ''' clipped, so a corner left of or above the grid gives a negative number.
    ''' </summary>
    Public Shared Sub GetMapPolygonExtent(ByVal polygonUL As MapPoint, ByVal polygonLR As MapPoint, ByVal imghdr1 As BilHeader, ByRef polygonULimage_coordX As Integer, ByRef polygonULimage_coordY As Integer, ByRef polygonLRimage_coordX As Integer, ByRef polygonLRimage_coordY As Integer)

        ' Floor for both corners gives the cells that hold them, so the pixel window covers the
        ' whole polygon. For example, with ulxmap 100 and xdim 10, X 125 gives column 2 and X 151
        ' gives column 5.
        polygonULimage_coordX = Math.Floor((polygonUL.X - imghdr1.ulxmap) / imghdr1.xdim)
        ' Rows count downward from ulymap, so the Y difference is taken the other way round; with
        ' ulymap 500 and ydim 10, Y 475 gives 2.5, which floors to row 2.
        polygonULimage_coordY = Math.Floor((imghdr1.ulymap - polygonUL.Y) / imghdr1.ydim)
        polygonLRimage_coordX = Math.Floor((polygonLR.X - imghdr1.ulxmap) / imghdr1.xdim)
        polygonLRimage_coordY = Math.Floor((imghdr1.ulymap - polygonLR.Y) / imghdr1.ydim)
        ' A corner lying exactly on the grid's own right or bottom edge belongs to the last column
        ' or row, so a polygon cut to the grid's extent stays inside it.
        If (polygonLR.X - imghdr1.ulxmap) / imghdr1.xdim = imghdr1.ncols Then polygonLRimage_coordX = imghdr1.ncols - 1
        If (imghdr1.ulymap - polygonLR.Y) / imghdr1.ydim = imghdr1.nrows Then polygonLRimage_coordY = imghdr1.nrows - 1

    End Sub

    ''' <summary>
    ''' Returns the upper-left corner of one feature's bounding box: the smallest X and the largest
    ''' Y among the feature's vertices. Starting from Double.MaxValue and Double.MinValue lets the
    ''' first vertex replace both; a feature with no vertices returns those starting values
    ''' unchanged.
    ''' </summary>
    Public Shared Function GetMapPolygon_ULcoords(ByRef amapset As VectorMapSet, ByVal afeatureindex As Integer) As MapPoint
        Dim i As Integer
        Dim UL_mappoint As MapPoint

        UL_mappoint.X = System.Double.MaxValue
        UL_mappoint.Y = System.Double.MinValue

        ' Covers positions featureIndex to featureIndex + count - 1; with featureIndex 101 and 5
        ' vertices that is 101 to 105, which takes in every part of a multipart feature, since its
        ' parts lie within that same run.
        For i = amapset.featureIndex(afeatureindex) To amapset.featureIndex(afeatureindex) + amapset.featureNumberOfVertices(afeatureindex) - 1
            If (amapset.FeatureVertices(1, i) < UL_mappoint.X) Then
                UL_mappoint.X = amapset.FeatureVertices(1, i)
            End If
            If (amapset.FeatureVertices(2, i) > UL_mappoint.Y) Then
                UL_mappoint.Y = amapset.FeatureVertices(2, i)
            End If
        Next

        GetMapPolygon_ULcoords = UL_mappoint

    End Function

    ''' <summary>
    ''' Mirror of GetMapPolygon_ULcoords giving the lower-right corner: the largest X and the
    ''' smallest Y over the feature's vertices, with the same starting sentinels returned for an
    ''' empty feature.
    ''' </summary>
    Public Shared Function GetMapPolygon_LRcoords(ByRef amapset As VectorMapSet, ByVal afeatureindex As Integer) As MapPoint
        Dim i As Integer
        Dim LR_mappoint As MapPoint

        LR_mappoint.X = System.Double.MinValue
        LR_mappoint.Y = System.Double.MaxValue

        For i = amapset.featureIndex(afeatureindex) To amapset.featureIndex(afeatureindex) + amapset.featureNumberOfVertices(afeatureindex) - 1
            If (amapset.FeatureVertices(1, i) > LR_mappoint.X) Then
                LR_mappoint.X = amapset.FeatureVertices(1, i)
            End If
            If (amapset.FeatureVertices(2, i) < LR_mappoint.Y) Then
                LR_mappoint.Y = amapset.FeatureVertices(2, i)
            End If
        Next

        GetMapPolygon_LRcoords = LR_mappoint

    End Function

    ''' <summary>
    ''' Upper-left corner of the whole map set, found over every position from 1 to
    ''' TotalNumVertices, so TotalNumVertices must match the filled part of FeatureVertices; any
    ''' unused slots inside that range would take part in the minimum and maximum.
    ''' </summary>
    Public Shared Function GetVectorMap_ULcoords(ByRef amapset As VectorMapSet) As MapPoint
        Dim i As Integer
        Dim UL_mappoint As MapPoint

        UL_mappoint.X = System.Double.MaxValue
        UL_mappoint.Y = System.Double.MinValue

        For i = 1 To amapset.TotalNumVertices
            If (amapset.FeatureVertices(1, i) < UL_mappoint.X) Then
                UL_mappoint.X = amapset.FeatureVertices(1, i)
            End If
            If (amapset.FeatureVertices(2, i) > UL_mappoint.Y) Then
                UL_mappoint.Y = amapset.FeatureVertices(2, i)
            End If
        Next

        GetVectorMap_ULcoords = UL_mappoint

    End Function

    ''' <summary>
    ''' Lower-right corner of the whole map set, found the same way over positions 1 to
    ''' TotalNumVertices; together with GetVectorMap_ULcoords it gives the map's bounding box.
    ''' </summary>
    Public Shared Function GetVectorMap_LRcoords(ByRef amapset As VectorMapSet) As MapPoint
        Dim i As Integer
        Dim LR_mappoint As MapPoint

        LR_mappoint.X = System.Double.MinValue
        LR_mappoint.Y = System.Double.MaxValue

        For i = 1 To amapset.TotalNumVertices
            If (amapset.FeatureVertices(1, i) > LR_mappoint.X) Then
                LR_mappoint.X = amapset.FeatureVertices(1, i)
            End If
            If (amapset.FeatureVertices(2, i) < LR_mappoint.Y) Then
                LR_mappoint.Y = amapset.FeatureVertices(2, i)
            End If
        Next

        GetVectorMap_LRcoords = LR_mappoint

    End Function

    ''' <summary>
    ''' Winding-angle test for one stored feature: sums the signed angles through which consecutive
    ''' vertices turn as seen from p. The total is about plus or minus 2pi when p is enclosed and
    ''' about 0 when it is not.
    ''' </summary>
    Public Shared Function InsideMapPolygon(ByRef amap As VectorMapSet, ByVal afeatureindex As Integer, ByVal p As MapPoint) As Boolean
        Dim j As Integer
        Dim angle As Double
        Dim numVertices As Integer
        Dim v1x, v1y, v2x, v2y, result As Double

        angle = 0

        numVertices = amap.featureNumberOfVertices(afeatureindex)

        ' Edges join stored positions k and k + 1 for k from 0 to count - 2, so a ring is closed
        ' only when its first vertex is stored again at the end.
        For j = amap.featureIndex(afeatureindex) To amap.featureIndex(afeatureindex) + numVertices - 2
            v1x = amap.FeatureVertices(1, j) - p.X
            v1y = amap.FeatureVertices(2, j) - p.Y
            v2x = amap.FeatureVertices(1, ((j - amap.featureIndex(afeatureindex) + 1) Mod numVertices) + amap.featureIndex(afeatureindex)) - p.X
            v2y = amap.FeatureVertices(2, ((j - amap.featureIndex(afeatureindex) + 1) Mod numVertices) + amap.featureIndex(afeatureindex)) - p.Y

            angle = angle + Angle2D(v1x, v1y, v2x, v2y)
        Next

        ' Pi sits halfway between the two expected totals, which leaves room for rounding in the
        ' summed angles; for a square around p the sum is 2pi and the result is True, while for a
        ' point well outside the turns cancel to near 0.
        If (Math.Abs(angle) < Math.PI) Then
            InsideMapPolygon = False
        Else
            InsideMapPolygon = True
        End If
    End Function
    ''' <summary>
    ''' Crossing-number test on a 0-based array of n points: casts a ray from p toward negative X
    ''' and flips oddNodes for each edge it crosses, so an odd count means inside. Edge i joins
    ''' point i to point i + 1, and the last edge wraps back to point 0, so the ring need not repeat
    ''' its first point.
    ''' </summary>
    Public Shared Function InsidePolygon(ByRef polygon() As MapPoint, ByVal n As Integer, ByVal p As MapPoint) As Boolean
        Dim i As Integer
        Dim j As MapPoint
        Dim pt1, pt2 As MapPoint
        Dim oddNodes As Boolean

        oddNodes = False
        For i = 0 To n - 1
            pt1.X = polygon(i).X
            pt1.Y = polygon(i).Y
            If i = n - 1 Then
                pt2.X = polygon(0).X
                pt2.Y = polygon(0).Y
            Else
                pt2.X = polygon(i + 1).X
                pt2.Y = polygon(i + 1).Y
            End If
            ' The half-open rule, with one end strictly below p.Y and the other at or above it,
            ' counts a vertex lying exactly on the ray once rather than twice, skips horizontal
            ' edges, and guarantees that pt2.Y differs from pt1.Y in the division below.
            If (pt1.Y < p.Y And pt2.Y >= p.Y) Or (pt2.Y < p.Y And pt1.Y >= p.Y) Then
                ' Finds X where the edge meets the horizontal line through p by linear
                ' interpolation; only crossings left of p count. For the square (0,0), (10,0),
                ' (10,10), (0,10) and p = (5,5), the right edge crosses at X 10 and is ignored,
                ' and the left edge crosses at X 0 and flips oddNodes once, giving True.
                If (pt1.X + (p.Y - pt1.Y) / (pt2.Y - pt1.Y) * (pt2.X - pt1.X) < p.X) Then
                    oddNodes = Not oddNodes
                End If
            End If

        Next

        InsidePolygon = oddNodes
    End Function


    ''' <summary>
    ''' Winding-angle form of InsidePolygon over the same 0-based array, closing the ring with (i +
    ''' 1) Mod n so the last point joins point 0; returns True when the size of the summed turning
    ''' angle around p reaches pi.
    ''' </summary>
    Public Shared Function InsidePolygon_old(ByRef polygon() As MapPoint, ByVal n As Integer, ByVal p As MapPoint) As Boolean
        Dim i As Integer
        Dim v1, v2 As MapPoint
        Dim v1x, v1y, v2x, v2y, result, angle As Double

        angle = 0

        For i = 0 To n - 1
            v1.X = polygon(i).X - p.X
            v1.Y = polygon(i).Y - p.Y
            v2.X = polygon((i + 1) Mod n).X - p.X
            v2.Y = polygon((i + 1) Mod n).Y - p.Y

            angle = angle + Angle2D(v1.X, v1.Y, v2.X, v2.Y)
        Next

        If (Math.Abs(angle) < Math.PI) Then
            InsidePolygon_old = False
        Else
            InsidePolygon_old = True
        End If
    End Function
    ''' <summary>
    ''' Tests a point against one feature of a map set using InsidePolygon. A single-part feature is
    ''' copied whole into a 0-based array; a multipart feature has each part copied and tested on
    ''' its own, and the result is True as soon as any part contains the point. Parts are not
    ''' subtracted from one another, so a point inside a part that lies within another part also
    ''' counts as inside.
    ''' </summary>
    Public Shared Function IsPointinMapPolygon(ByRef themap As VectorMapSet, ByVal aFeatureIndex As Long, ByVal x_coord As Double, ByVal y_coord As Double) As Boolean
        Dim bln_found As Boolean
        Dim poly_featindex As Integer
        Dim Polygon() As MapPoint
        Dim tempETpoint As MapPoint
        Dim numVertices As Integer
        Dim p1index As Integer
        Dim i, j, k As Integer

        bln_found = False
        poly_featindex = CInt(aFeatureIndex)

        tempETpoint.X = x_coord
        tempETpoint.Y = y_coord

        ' Exactly one part means the whole vertex run is treated as one ring; any other count,
        ' including 0, takes the part-by-part branch, where 0 parts leave the loop empty and the
        ' result False.
        If (themap.featureNumberOfSubFeatures(aFeatureIndex) = 1) Then
            numVertices = themap.featureNumberOfVertices(aFeatureIndex)
            ' ReDim to numVertices - 1 gives numVertices elements indexed from 0, matching the n
            ' passed to InsidePolygon.
            ReDim Polygon(numVertices - 1)
            For i = themap.featureIndex(aFeatureIndex) To themap.featureIndex(aFeatureIndex) + numVertices - 1
                Polygon(i - themap.featureIndex(aFeatureIndex)).X = themap.FeatureVertices(1, i)
                Polygon(i - themap.featureIndex(aFeatureIndex)).Y = themap.FeatureVertices(2, i)
            Next
            ' In this branch the result rests on a single crossing test over the whole run.
            If (InsidePolygon(Polygon, numVertices, tempETpoint)) Then bln_found = True Else bln_found = False

        Else
            For i = 1 To themap.featureNumberOfSubFeatures(aFeatureIndex)
                numVertices = themap.featureSubFeatureNumVertices(aFeatureIndex, i)
                ReDim Polygon(numVertices - 1)
                ' Part starts are stored 1-based relative to the feature's first position, so the
                ' absolute start is featureIndex + featureSubFeatureIndex - 1; with featureIndex
                ' 101 and a part starting at 6, the part begins at position 106.
                p1index = themap.featureIndex(poly_featindex) + themap.featureSubFeatureIndex(poly_featindex, i) - 1
                For j = p1index To p1index + themap.featureSubFeatureNumVertices(poly_featindex, i) - 1

                    Polygon(j - p1index).X = themap.FeatureVertices(1, j)
                    Polygon(j - p1index).Y = themap.FeatureVertices(2, j)

                Next

                ' The first containing part ends the search, so later parts are not tested.
                If (InsidePolygon(Polygon, numVertices, tempETpoint)) Then
                    IsPointinMapPolygon = True
                    bln_found = True
                    Exit For
                End If
            Next
        End If
        IsPointinMapPolygon = bln_found
    End Function


    ''' <summary>
    ''' Signed area by the shoelace formula over consecutive stored vertices of the whole feature:
    ''' each pair adds X1*Y2 - X2*Y1, and the sum is halved. Counter-clockwise rings come out
    ''' positive and clockwise rings negative.
    ''' </summary>
    Public Shared Function PolygonArea(ByRef aMapset As VectorMapSet, ByVal featurenum As Integer) As Double
        Dim i As Integer
        Dim X1, Y1, X2, Y2, Area As Double

        Area = 0

        ' Only pairs k and k + 1 within the run are used, with no wrap from the last vertex to the
        ' first, so the closing edge counts only when the ring repeats its first vertex at the
        ' end. For (0,0), (1,0), (1,1), (0,1), (0,0) the terms are 0, 1, 1 and 0, giving an area
        ' of 1.
        For i = 0 To aMapset.featureNumberOfVertices(featurenum) - 2
            X1 = aMapset.FeatureVertices(1, aMapset.featureIndex(featurenum) + i)
            Y1 = aMapset.FeatureVertices(2, aMapset.featureIndex(featurenum) + i)
            X2 = aMapset.FeatureVertices(1, aMapset.featureIndex(featurenum) + i + 1)
            Y2 = aMapset.FeatureVertices(2, aMapset.featureIndex(featurenum) + i + 1)

            Area = Area + ((X1 * Y2) - (X2 * Y1))
        Next

        Area = Area / 2

        PolygonArea = Area

    End Function

    ''' <summary>
    ''' Centroid from the usual polygon formula: sums (X1 + X2) and (Y1 + Y2), each weighted by the
    ''' same cross products as PolygonArea, and divides by six times that signed area. Because the
    ''' sums and the area change sign together, the ring's orientation does not affect the result.
    ''' </summary>
    Public Shared Function PolygonCentroid(ByRef aMapset As VectorMapSet, ByVal featurenum As Integer) As MapPoint
        Dim i As Integer
        Dim X1, Y1, X2, Y2 As Double
        Dim CX, CY As Double
        Dim centroid As MapPoint

        Dim Area As Double

        ' The area is needed first because each coordinate sum is divided by six times it.
        Area = PolygonArea(aMapset, featurenum)

        CX = 0
        CY = 0

        For i = 0 To aMapset.featureNumberOfVertices(featurenum) - 2
            X1 = aMapset.FeatureVertices(1, aMapset.featureIndex(featurenum) + i)
            Y1 = aMapset.FeatureVertices(2, aMapset.featureIndex(featurenum) + i)
            X2 = aMapset.FeatureVertices(1, aMapset.featureIndex(featurenum) + i + 1)
            Y2 = aMapset.FeatureVertices(2, aMapset.featureIndex(featurenum) + i + 1)

            CX = CX + ((X1 + X2) * ((X1 * Y2) - (X2 * Y1)))
            CY = CY + ((Y1 + Y2) * ((X1 * Y2) - (X2 * Y1)))
        Next

        ' Worked through for the unit square above: CX sums 0 + 2 + 1 + 0 = 3 and CY sums 0 + 1 +
        ' 2 + 0 = 3, and dividing each by 6 * 1 gives (0.5, 0.5). A zero-area feature makes these
        ' Double divisions yield infinity or NaN rather than raise an error.
        centroid.X = CX / (6 * Area)
        centroid.Y = CY / (6 * Area)

        PolygonCentroid = centroid
    End Function

    ''' <summary>
    ''' Returns, for each part of a multipart feature, whether it lies inside another part of the
    ''' same feature, indexed by part number from 1 with element 0 unused. Each part is first copied
    ''' into aPoly as a separate single-part feature so that IsPointinMapPolygon runs the plain ring
    ''' test on it.
    ''' </summary>
    Public Shared Function whichPolygonsAreSubFeatureHoles(ByVal amapset As VectorMapSet, ByVal featureIdx As Integer) As Boolean()
        Dim amap As VectorMapSet()
        ReDim amap(amapset.featureNumberOfSubFeatures(featureIdx))
        Dim aPoly As VectorMapSet
        ReDim aPoly.featureIndex(amapset.featureNumberOfSubFeatures(featureIdx))
        ReDim aPoly.featureNumberOfVertices(amapset.featureNumberOfSubFeatures(featureIdx))
        ReDim aPoly.featureNumberOfSubFeatures(amapset.featureNumberOfSubFeatures(featureIdx))
        ' The scratch vertex table is sized to the source feature's vertex count, because every
        ' part is copied to the same offset it had within the feature.
        ReDim aPoly.FeatureVertices(2, amapset.featureNumberOfVertices(featureIdx))
        Dim subfeat_p1 As MapPoint()
        ReDim subfeat_p1(amapset.featureNumberOfSubFeatures(featureIdx))
        Dim partIsHole As Boolean()
        ReDim partIsHole(amapset.featureNumberOfSubFeatures(featureIdx))

        Dim subfeat As Integer
        Dim i As Integer
        Dim p1 As Integer
        Dim p2 As Integer
        Dim Startindex As Integer
        Dim EndIndex As Integer

        ' Startindex is the feature's absolute first position, the base from which every part
        ' offset is counted.
        Startindex = amapset.featureIndex(featureIdx)

        For subfeat = 1 To amapset.featureNumberOfSubFeatures(featureIdx)
            aPoly.featureNumberOfVertices(subfeat) = amapset.featureSubFeatureNumVertices(featureIdx, subfeat)
            ' Setting every scratch feature to one part steers IsPointinMapPolygon into its
            ' single-ring branch, which reads only featureIndex and featureNumberOfVertices.
            aPoly.featureNumberOfSubFeatures(subfeat) = 1
            partIsHole(subfeat) = False
            ' The part's relative start is also its position in aPoly, since vertices keep their
            ' offsets from the feature start.
            aPoly.featureIndex(subfeat) = amapset.featureSubFeatureIndex(featureIdx, subfeat)

            p1 = Startindex + amapset.featureSubFeatureIndex(featureIdx, subfeat) - 1
            ' This works out to p1 + count - 1, so a part of 5 vertices starting at 106 covers
            ' positions 106 to 110.
            p2 = p1 + 1 + amapset.featureSubFeatureNumVertices(featureIdx, subfeat) - 2
            For i = p1 To p2
                ' i - Startindex + 1 is the vertex's 1-based offset within the feature, matching
                ' aPoly.featureIndex for this part.
                aPoly.FeatureVertices(1, i - Startindex + 1) = amapset.FeatureVertices(1, i)
                aPoly.FeatureVertices(2, i - Startindex + 1) = amapset.FeatureVertices(2, i)

                ' The part's second vertex, not its first, is kept as its probe point for the
                ' containment test below.
                If (i - p1 = 1) Then
                    subfeat_p1(subfeat).X = amapset.FeatureVertices(1, i)
                    subfeat_p1(subfeat).Y = amapset.FeatureVertices(2, i)
                End If
            Next

        Next
        ' Every ordered pair of distinct parts is checked, and part i is marked a hole when its
        ' probe point lies in any other part; n parts cost n*(n-1) calls.
        For subfeat = 1 To amapset.featureNumberOfSubFeatures(featureIdx)
            For i = 1 To amapset.featureNumberOfSubFeatures(featureIdx)
                If i <> subfeat Then
                    If IsPointinMapPolygon(aPoly, subfeat, subfeat_p1(i).X, subfeat_p1(i).Y) Then
                        partIsHole(i) = True
                    End If
                End If
            Next
        Next

        Return partIsHole
    End Function
    ''' <summary>
    ''' Rebuilds a multipart feature whose holes are stored as separate parts into a one-feature map
    ''' set where each outer part carries its holes inline. Parts are split into single-part
    ''' features, and each part's probe point is tested against every other part to find the part
    ''' that contains it. Each outer part is then written, followed by the vertices of each hole it
    ''' contains, and each hole is closed off by a repeat of the outer part's last vertex.
    ''' </summary>
    Public Shared Function CombineHolesInMultiPartPolyIntoMainPoly(ByVal amapset As VectorMapSet, ByVal featureIdx As Integer) As VectorMapSet

        Dim tempmap As VectorMapSet
        ReDim tempmap.featureIndex(amapset.featureNumberOfSubFeatures(featureIdx))
        ReDim tempmap.featureNumberOfVertices(amapset.featureNumberOfSubFeatures(featureIdx))
        ReDim tempmap.featureNumberOfSubFeatures(amapset.featureNumberOfSubFeatures(featureIdx))
        ReDim tempmap.FeatureVertices(2, amapset.featureNumberOfVertices(featureIdx))

        Dim subfeat_p1 As MapPoint()
        ReDim subfeat_p1(amapset.featureNumberOfSubFeatures(featureIdx))
        Dim partParentPolyNum As Integer()
        ReDim partParentPolyNum(amapset.featureNumberOfSubFeatures(featureIdx))
        tempmap.NumFeatures = amapset.featureNumberOfSubFeatures(featureIdx)

        Dim newPoly As VectorMapSet
        Dim newPolyIdx As Integer = 0

        Dim startIdx As Integer = amapset.featureIndex(featureIdx)

        Dim subfeat As Integer
        Dim i As Integer
        Dim p1 As Integer
        Dim p2 As Integer

        Dim PolygonToAdd As VectorMapSet

        For subfeat = 1 To amapset.featureNumberOfSubFeatures(featureIdx) 'copy all of the subfeatures (parts) of the multipart poly to their own polygon structures.
            tempmap.featureNumberOfVertices(subfeat) = amapset.featureSubFeatureNumVertices(featureIdx, subfeat)
            tempmap.featureNumberOfSubFeatures(subfeat) = 1
            partParentPolyNum(subfeat) = 0
            tempmap.featureIndex(subfeat) = amapset.featureSubFeatureIndex(featureIdx, subfeat)

            ' Absolute start and end of the part in the source; for a part at relative start 6 in
            ' a feature beginning at 101, with 5 vertices, this is 106 to 110.
            p1 = startIdx + amapset.featureSubFeatureIndex(featureIdx, subfeat) - 1
            p2 = p1 + 1 + amapset.featureSubFeatureNumVertices(featureIdx, subfeat) - 2

            For i = p1 To p2

                tempmap.FeatureVertices(1, i - startIdx + 1) = amapset.FeatureVertices(1, i)
                tempmap.FeatureVertices(2, i - startIdx + 1) = amapset.FeatureVertices(2, i)
                ' Counts the copied vertices so the output can be sized as all of them plus one
                ' joining vertex per hole.
                tempmap.TotalNumVertices += 1

                ' The second vertex again serves as the probe point, as in
                ' whichPolygonsAreSubFeatureHoles.
                If (i - p1 = 1) Then
                    subfeat_p1(subfeat).X = amapset.FeatureVertices(1, i)
                    subfeat_p1(subfeat).Y = amapset.FeatureVertices(2, i)
                End If

            Next

        Next
        For subfeat = 1 To amapset.featureNumberOfSubFeatures(featureIdx)   'test if each poly is the collapse one of another poly. if it is than it is assigned as the inner poly (hole) of a collapsed polygon
            For i = 1 To amapset.featureNumberOfSubFeatures(featureIdx)
                If i <> subfeat Then
                    If IsPointinMapPolygon(tempmap, subfeat, subfeat_p1(i).X, subfeat_p1(i).Y) Then
                        ' When several parts contain the probe, the highest-numbered container is
                        ' kept, since later passes of the outer loop overwrite earlier ones; 0
                        ' means no container was found, which makes the part an outer polygon.
                        partParentPolyNum(i) = subfeat
                    End If
                End If
            Next
        Next
        Dim numMainPolys As Integer = 0
        Dim numCombinedpolys As Integer = 0
        For i = 1 To tempmap.NumFeatures                            'count the number of footprint polygons (main polys) vs holes/collapsed polygons (numCombinedpolys)
            If partParentPolyNum(i) = 0 Then
                numMainPolys += 1
            Else
                numCombinedpolys += 1
            End If
        Next

        ' One extra slot per hole holds the vertex written after that hole to lead back to its
        ' outer ring; an outer ring of 5 with one hole of 4 needs 10 positions.
        ReDim newPoly.FeatureVertices(2, tempmap.TotalNumVertices + numCombinedpolys)
        ReDim newPoly.featureIndex(1)
        ReDim newPoly.featureNumberOfVertices(1)
        ReDim newPoly.featureNumberOfSubFeatures(1)
        ReDim newPoly.featureSubFeatureIndex(1, numMainPolys)
        ReDim newPoly.Featurenames(2, 1)
        newPoly.TotalNumVertices = tempmap.TotalNumVertices + numCombinedpolys
        ' The single output feature keeps the source feature's two name entries.
        newPoly.Featurenames(1, 1) = amapset.Featurenames(1, featureIdx)
        newPoly.Featurenames(2, 1) = amapset.Featurenames(2, featureIdx)
        newPoly.NumFeatures = 1
        newPoly.featureNumberOfSubFeatures(1) = 0

        newPolyIdx = 0

        Dim writtenToNewPoly As Boolean() = New Boolean(tempmap.NumFeatures) {}
        Dim newPolySubFeatureCount As Integer = 0
        For i = 1 To tempmap.NumFeatures
            writtenToNewPoly(i) = False

            If partParentPolyNum(i) = 0 Then
                newPoly.featureNumberOfSubFeatures(1) += 1
                newPolySubFeatureCount += 1
                ' ReDim Preserve can change only the last dimension of these two-dimensional
                ' tables, so the part count grows while the single feature row stays fixed.
                ReDim Preserve newPoly.featureSubFeatureIndex(1, newPolySubFeatureCount)
                ReDim Preserve newPoly.featureSubFeatureNumVertices(1, newPolySubFeatureCount)

                Dim subFeatNumVerts As Integer = 0
                Dim vertCounterforpart1 As Integer = 0
                ' Position of the outer ring's last vertex, which is repeated after each hole to
                ' return the outline to the ring.
                Dim subFeaturep1lastVertNum As Integer = tempmap.featureIndex(i) + tempmap.featureNumberOfVertices(i) - 1
                For vertnum As Integer = tempmap.featureIndex(i) To tempmap.featureIndex(i) + tempmap.featureNumberOfVertices(i) - 1
                    subFeatNumVerts += 1
                    newPolyIdx += 1
                    vertCounterforpart1 += 1
                    If vertCounterforpart1 = 1 Then
                        ' The part start is the 1-based position in the output, which is also its
                        ' offset from the feature start because the output holds only this
                        ' feature.
                        newPoly.featureSubFeatureIndex(1, newPolySubFeatureCount) = newPolyIdx
                    End If
                    newPoly.FeatureVertices(1, newPolyIdx) = tempmap.FeatureVertices(1, vertnum)
                    newPoly.FeatureVertices(2, newPolyIdx) = tempmap.FeatureVertices(2, vertnum)

                Next

                For j As Integer = 1 To tempmap.NumFeatures   'add the holes found within this part (this subfeature) to the end of this subfeature  (poly index i)
                    ' Only holes whose recorded container is this part are appended, in
                    ' part-number order.
                    If partParentPolyNum(j) = i Then
                        For vertnum As Integer = tempmap.featureIndex(j) To tempmap.featureIndex(j) + tempmap.featureNumberOfVertices(j) - 1
                            subFeatNumVerts += 1
                            vertCounterforpart1 += 1
                            newPolyIdx += 1
                            newPoly.FeatureVertices(1, newPolyIdx) = tempmap.FeatureVertices(1, vertnum)
                            newPoly.FeatureVertices(2, newPolyIdx) = tempmap.FeatureVertices(2, vertnum)
                        Next
                        ' The joining vertex is counted in the part's length, so 5 outer vertices
                        ' and one hole of 4 are recorded as a part of 10.
                        subFeatNumVerts += 1
                        vertCounterforpart1 += 1
                        newPolyIdx += 1
                        newPoly.FeatureVertices(1, newPolyIdx) = tempmap.FeatureVertices(1, subFeaturep1lastVertNum)
                        newPoly.FeatureVertices(2, newPolyIdx) = tempmap.FeatureVertices(2, subFeaturep1lastVertNum)
                    End If
                Next
                writtenToNewPoly(i) = True
                newPoly.featureSubFeatureNumVertices(1, newPolySubFeatureCount) = subFeatNumVerts
            End If
        Next

        Return newPoly

    End Function
    ''' <summary>
    ''' Reports whether any part of a multipart feature lies inside another part, using the same
    ''' split-and-probe steps as whichPolygonsAreSubFeatureHoles but stopping at the first hit.
    ''' </summary>
    Public Shared Function PolyShpHasInsetHoles(ByVal amapset As VectorMapSet, ByVal featureIdx As Integer) As Boolean

        Dim amap As VectorMapSet()
        ReDim amap(amapset.featureNumberOfSubFeatures(featureIdx))
        Dim aPoly As VectorMapSet
        ReDim aPoly.featureIndex(amapset.featureNumberOfSubFeatures(featureIdx))
        ReDim aPoly.featureNumberOfVertices(amapset.featureNumberOfSubFeatures(featureIdx))
        ReDim aPoly.featureNumberOfSubFeatures(amapset.featureNumberOfSubFeatures(featureIdx))
        ReDim aPoly.FeatureVertices(2, amapset.featureNumberOfVertices(featureIdx))
        Dim subfeat_p1 As MapPoint()
        ReDim subfeat_p1(amapset.featureNumberOfSubFeatures(featureIdx))
        Dim partIsHole As Boolean()
        Dim thereAreInsetHoles As Boolean

        Dim subfeat As Integer
        Dim i As Integer
        Dim p1 As Integer
        Dim p2 As Integer
        Dim Startindex As Integer
        Dim EndIndex As Integer

        Startindex = amapset.featureIndex(featureIdx)

        For subfeat = 1 To amapset.featureNumberOfSubFeatures(featureIdx)
            aPoly.featureNumberOfVertices(subfeat) = amapset.featureSubFeatureNumVertices(featureIdx, subfeat)
            aPoly.featureNumberOfSubFeatures(subfeat) = 1
            aPoly.featureIndex(subfeat) = amapset.featureSubFeatureIndex(featureIdx, subfeat)

            p1 = Startindex + amapset.featureSubFeatureIndex(featureIdx, subfeat) - 1
            p2 = p1 + 1 + amapset.featureSubFeatureNumVertices(featureIdx, subfeat) - 2
            For i = p1 To p2
                aPoly.FeatureVertices(1, i - Startindex + 1) = amapset.FeatureVertices(1, i)
                aPoly.FeatureVertices(2, i - Startindex + 1) = amapset.FeatureVertices(2, i)

                If (i - p1 = 1) Then
                    subfeat_p1(subfeat).X = amapset.FeatureVertices(1, i)
                    subfeat_p1(subfeat).Y = amapset.FeatureVertices(2, i)
                End If
            Next

        Next
        For subfeat = 1 To amapset.featureNumberOfSubFeatures(featureIdx)
            For i = 1 To amapset.featureNumberOfSubFeatures(featureIdx)
                If i <> subfeat Then
                    If IsPointinMapPolygon(aPoly, subfeat, subfeat_p1(i).X, subfeat_p1(i).Y) Then
                        thereAreInsetHoles = True
                        ' Leaves the inner loop at the first contained probe; the check after the
                        ' loop then leaves the outer loop too.
                        Exit For
                    End If
                End If

            Next
            If thereAreInsetHoles Then Exit For
        Next

        If thereAreInsetHoles Then
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' Detects holes in a single-ring encoding where the outline returns to its first vertex before
    ''' the end and then carries further rings: True when any vertex other than the first and the
    ''' last has exactly the first vertex's coordinates. For A, B, C, A, H1, H2, H3, H1, A the
    ''' fourth vertex matches and the result is True, while a plain ring A, B, C, A gives False.
    ''' </summary>
    Public Shared Function PolyHasInsetHoles(ByVal amapset As VectorMapSet, ByVal featureIdx As Integer) As Boolean

        Dim vertCounter As Integer = amapset.featureIndex(featureIdx) - 1
        Dim thereAreInsetHoles As Boolean = False
        Dim polystartPointX As Double = amapset.FeatureVertices(1, amapset.featureIndex(featureIdx))
        Dim polystartPointY As Double = amapset.FeatureVertices(2, amapset.featureIndex(featureIdx))
        Dim polyEndPointIdx As Integer = amapset.featureIndex(featureIdx) + amapset.featureNumberOfVertices(featureIdx) - 1

        For vertnum As Integer = amapset.featureIndex(featureIdx) To amapset.featureIndex(featureIdx) + amapset.featureNumberOfVertices(featureIdx) - 1
            vertCounter += 1
            ' Coordinates are compared with exact equality, so a return vertex counts only when it
            ' repeats the start coordinates exactly.
            If amapset.FeatureVertices(1, vertnum) = polystartPointX AndAlso amapset.FeatureVertices(2, vertnum) = polystartPointY _
                AndAlso vertnum <> polyEndPointIdx AndAlso vertnum <> amapset.featureIndex(featureIdx) Then
                thereAreInsetHoles = True
                Exit For
            End If

        Next

        If thereAreInsetHoles Then
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' Converts every feature whose holes sit in separate parts into the inline form built by
    ''' CombineHolesInMultiPartPolyIntoMainPoly, one feature at a time.
    ''' </summary>
    Public Shared Function FormatSHPmapsetHolesIntoMainPoly(ByVal shp_mapset As VectorMapSet) As VectorMapSet
        ' Assigning the structure copies its fields but shares its arrays with shp_mapset; those
        ' arrays are left unwritten, because ReplaceFeatureWithMapset writes only into copies made
        ' by CopyMapset.
        Dim StartMapset As VectorMapSet = shp_mapset
        Dim newMapset As VectorMapSet

        ' The loop bound is read once, and ReplaceFeatureWithMapset keeps the feature count, so
        ' feature numbers stay valid while the vertex positions of later features shift.
        For i As Integer = 1 To shp_mapset.NumFeatures
            If PolyShpHasInsetHoles(StartMapset, i) Then
                newMapset = CombineHolesInMultiPartPolyIntoMainPoly(StartMapset, i)
                ' Each replacement's result becomes the input for the next feature's test, so
                ' later features are read at their shifted positions.
                StartMapset = CopyMapset(ReplaceFeatureWithMapset(StartMapset, i, newMapset))

            End If
        Next
        Return StartMapset

    End Function
    ''' <summary>
    ''' Converts the other way for the single-ring encoding: each feature flagged by
    ''' PolyHasInsetHoles is split by SplitPolyWithHolesIntoMultiPart into an outer part plus one
    ''' part per hole, and the new part table and vertices are written back in place of the feature.
    ''' </summary>
    Public Shared Function FormatBNAmapsetHolesIntoMultipart(ByVal bna_mapset As VectorMapSet) As VectorMapSet
        Dim StartMapset As VectorMapSet = bna_mapset
        Dim newMapset As VectorMapSet

        For i As Integer = 1 To bna_mapset.NumFeatures
            If PolyHasInsetHoles(StartMapset, i) Then
                newMapset = SplitPolyWithHolesIntoMultiPart(StartMapset, i)
                StartMapset = CopyMapset(ReplaceFeatureWithMapset(StartMapset, i, newMapset))

            End If
        Next
        Return StartMapset
    End Function


    ''' <summary>
    ''' Makes a deep copy of a VectorMapSet: every array is reallocated to the original's bounds and
    ''' filled with Array.Copy, so the copy's arrays can be resized or written without touching the
    ''' original. The core arrays must all exist, since their bounds are read unconditionally; the
    ''' optional arrays and the data table are copied only when present.
    ''' </summary>
    Public Shared Function CopyMapset(ByVal origMapset As VectorMapSet) As VectorMapSet

        Dim copiedMapset As VectorMapSet

        ReDim copiedMapset.featureIndex(origMapset.featureIndex.GetUpperBound(0))
        ReDim copiedMapset.FeatureLR(origMapset.FeatureLR.GetUpperBound(0))
        ' Array.Copy walks multi-dimensional arrays in flat row order, so the copy must have the
        ' same shape; Featurenames and FeatureVertices are rebuilt with a first bound of 2,
        ' matching the rows 1 and 2 used throughout.
        ReDim copiedMapset.Featurenames(2, origMapset.Featurenames.GetUpperBound(1))
        ReDim copiedMapset.featureNumberOfSubFeatures(origMapset.featureNumberOfSubFeatures.GetUpperBound(0))
        ReDim copiedMapset.featureNumberOfVertices(origMapset.featureNumberOfVertices.GetUpperBound(0))
        ReDim copiedMapset.featureSubFeatureIndex(origMapset.featureSubFeatureIndex.GetUpperBound(0), origMapset.featureSubFeatureIndex.GetUpperBound(1))
        ReDim copiedMapset.featureSubFeatureNumVertices(origMapset.featureSubFeatureNumVertices.GetUpperBound(0), origMapset.featureSubFeatureNumVertices.GetUpperBound(1))
        ReDim copiedMapset.FeatureUL(origMapset.FeatureUL.GetUpperBound(0))
        ReDim copiedMapset.FeatureVertices(2, origMapset.FeatureVertices.GetUpperBound(1))

        ' For element types that are references, Array.Copy copies only the references, not the
        ' objects they point to.
        System.Array.Copy(origMapset.featureIndex, copiedMapset.featureIndex, origMapset.featureIndex.Length)
        System.Array.Copy(origMapset.FeatureLR, copiedMapset.FeatureLR, origMapset.FeatureLR.Length)
        System.Array.Copy(origMapset.Featurenames, copiedMapset.Featurenames, origMapset.Featurenames.Length)
        System.Array.Copy(origMapset.featureNumberOfSubFeatures, copiedMapset.featureNumberOfSubFeatures, origMapset.featureNumberOfSubFeatures.Length)
        System.Array.Copy(origMapset.featureNumberOfVertices, copiedMapset.featureNumberOfVertices, origMapset.featureNumberOfVertices.Length)
        System.Array.Copy(origMapset.featureSubFeatureIndex, copiedMapset.featureSubFeatureIndex, origMapset.featureSubFeatureIndex.Length)
        System.Array.Copy(origMapset.featureSubFeatureNumVertices, copiedMapset.featureSubFeatureNumVertices, origMapset.featureSubFeatureNumVertices.Length)
        System.Array.Copy(origMapset.FeatureUL, copiedMapset.FeatureUL, origMapset.FeatureUL.Length)
        System.Array.Copy(origMapset.FeatureVertices, copiedMapset.FeatureVertices, origMapset.FeatureVertices.Length)

        If Not IsNothing(origMapset.FeatureValuesOfInterest) Then
            ReDim copiedMapset.FeatureValuesOfInterest(origMapset.FeatureValuesOfInterest.GetUpperBound(0))
            System.Array.Copy(origMapset.FeatureValuesOfInterest, copiedMapset.FeatureValuesOfInterest, origMapset.FeatureValuesOfInterest.Length)
        End If
        If Not IsNothing(origMapset.MapGraphics) Then
            ReDim copiedMapset.MapGraphics(origMapset.MapGraphics.GetUpperBound(0))
            System.Array.Copy(origMapset.MapGraphics, copiedMapset.MapGraphics, origMapset.MapGraphics.Length)
        End If


        If Not IsNothing(origMapset.MapDataTable) Then
            ' DataTable.Copy duplicates both the table's structure and its rows.
            copiedMapset.MapDataTable = origMapset.MapDataTable.Copy
        End If

        ' FeatureMmax and FeatureMmin are read whenever M_values exists, and the Z block below
        ' follows the same rule, so those companion arrays must be present alongside their values.
        If Not IsNothing(origMapset.M_values) Then
            ReDim copiedMapset.M_values(origMapset.M_values.GetUpperBound(0))
            System.Array.Copy(origMapset.M_values, copiedMapset.M_values, origMapset.M_values.Length)
            ReDim copiedMapset.FeatureMmax(origMapset.FeatureMmax.GetUpperBound(0))
            ReDim copiedMapset.FeatureMmin(origMapset.FeatureMmin.GetUpperBound(0))
            System.Array.Copy(origMapset.FeatureMmax, copiedMapset.FeatureMmax, origMapset.FeatureMmax.Length)
            System.Array.Copy(origMapset.FeatureMmin, copiedMapset.FeatureMmin, origMapset.FeatureMmin.Length)
        End If

        If Not IsNothing(origMapset.Z_values) Then
            ReDim copiedMapset.Z_values(origMapset.Z_values.GetUpperBound(0))
            System.Array.Copy(origMapset.Z_values, copiedMapset.Z_values, origMapset.Z_values.Length)
            ReDim copiedMapset.FeatureZmax(origMapset.FeatureZmax.GetUpperBound(0))
            ReDim copiedMapset.FeatureZmin(origMapset.FeatureZmin.GetUpperBound(0))
            System.Array.Copy(origMapset.FeatureZmax, copiedMapset.FeatureZmax, origMapset.FeatureZmax.Length)
            System.Array.Copy(origMapset.FeatureZmin, copiedMapset.FeatureZmin, origMapset.FeatureZmin.Length)
        End If

        copiedMapset.FileNameRef = origMapset.FileNameRef
        copiedMapset.MapFeaturesType = origMapset.MapFeaturesType
        copiedMapset.MapFileName = origMapset.MapFileName
        copiedMapset.MapLR = origMapset.MapLR
        copiedMapset.MapUL = origMapset.MapUL
        copiedMapset.NumFeatures = origMapset.NumFeatures
        copiedMapset.TotalNumVertices = origMapset.TotalNumVertices

        copiedMapset.Mmax = origMapset.Mmax
        copiedMapset.Mmin = origMapset.Mmin
        copiedMapset.Zmax = origMapset.Zmax
        copiedMapset.Zmin = origMapset.Zmin

        Return copiedMapset
    End Function
    ''' <summary>
    ''' Returns a copy of OrigMapset in which feature featureIdx takes its part table and vertices
    ''' from the one-feature map set newMapset. When the vertex count changes, the vertex table is
    ''' resized and every later feature's start and vertices are shifted by the difference.
    ''' </summary>
    Public Shared Function ReplaceFeatureWithMapset(ByVal OrigMapset As VectorMapSet, ByVal featureIdx As Integer, ByVal newMapset As VectorMapSet) As VectorMapSet
        Dim startOfFeatureIdx As Integer
        ' Position just before the feature's first vertex, so new vertex i lands at
        ' startOfFeatureIdx + i.
        startOfFeatureIdx = OrigMapset.featureIndex(featureIdx) - 1
        Dim endOfFeatureIdx As Integer
        Dim replacedMapset As VectorMapSet
        ' The header arrays copied here form the result only when newMapset does not hold exactly
        ' one feature, and that result then has no vertex or part tables; the one-feature branch
        ' below replaces all of this with a full CopyMapset.
        ReDim replacedMapset.featureIndex(OrigMapset.featureIndex.GetUpperBound(0))
        ReDim replacedMapset.FeatureLR(OrigMapset.FeatureLR.GetUpperBound(0))
        ReDim replacedMapset.Featurenames(2, OrigMapset.Featurenames.GetUpperBound(1))
        ReDim replacedMapset.FeatureUL(OrigMapset.FeatureUL.GetUpperBound(0))
        System.Array.Copy(OrigMapset.featureIndex, replacedMapset.featureIndex, OrigMapset.featureIndex.Length)
        System.Array.Copy(OrigMapset.FeatureLR, replacedMapset.FeatureLR, OrigMapset.FeatureLR.Length)
        System.Array.Copy(OrigMapset.Featurenames, replacedMapset.Featurenames, OrigMapset.Featurenames.Length)
        System.Array.Copy(OrigMapset.FeatureUL, replacedMapset.FeatureUL, OrigMapset.FeatureUL.Length)

        If Not IsNothing(OrigMapset.FeatureValuesOfInterest) Then
            ReDim replacedMapset.FeatureValuesOfInterest(OrigMapset.FeatureValuesOfInterest.GetUpperBound(0))
            System.Array.Copy(OrigMapset.FeatureValuesOfInterest, replacedMapset.FeatureValuesOfInterest, OrigMapset.FeatureValuesOfInterest.Length)
        End If
        If Not IsNothing(OrigMapset.MapGraphics) Then
            ReDim replacedMapset.MapGraphics(OrigMapset.MapGraphics.GetUpperBound(0))
            System.Array.Copy(OrigMapset.MapGraphics, replacedMapset.MapGraphics, OrigMapset.MapGraphics.Length)
        End If

        If Not IsNothing(OrigMapset.MapDataTable) Then
            replacedMapset.MapDataTable = OrigMapset.MapDataTable.Copy
        End If
        If Not IsNothing(OrigMapset.M_values) Then
            ReDim replacedMapset.M_values(OrigMapset.M_values.GetUpperBound(0))
            System.Array.Copy(OrigMapset.M_values, replacedMapset.M_values, OrigMapset.M_values.Length)
            ReDim replacedMapset.FeatureMmax(OrigMapset.FeatureMmax.GetUpperBound(0))
            ReDim replacedMapset.FeatureMmin(OrigMapset.FeatureMmin.GetUpperBound(0))
            System.Array.Copy(OrigMapset.FeatureMmax, replacedMapset.FeatureMmax, OrigMapset.FeatureMmax.Length)
            System.Array.Copy(OrigMapset.FeatureMmin, replacedMapset.FeatureMmin, OrigMapset.FeatureMmin.Length)
        End If

        If Not IsNothing(OrigMapset.Z_values) Then
            ReDim replacedMapset.Z_values(OrigMapset.Z_values.GetUpperBound(0))
            System.Array.Copy(OrigMapset.Z_values, replacedMapset.Z_values, OrigMapset.Z_values.Length)
            ReDim replacedMapset.FeatureZmax(OrigMapset.FeatureZmax.GetUpperBound(0))
            ReDim replacedMapset.FeatureZmin(OrigMapset.FeatureZmin.GetUpperBound(0))
            System.Array.Copy(OrigMapset.FeatureZmax, replacedMapset.FeatureZmax, OrigMapset.FeatureZmax.Length)
            System.Array.Copy(OrigMapset.FeatureZmin, replacedMapset.FeatureZmin, OrigMapset.FeatureZmin.Length)
        End If

        replacedMapset.FileNameRef = OrigMapset.FileNameRef
        replacedMapset.MapFeaturesType = OrigMapset.MapFeaturesType
        replacedMapset.MapFileName = OrigMapset.MapFileName
        replacedMapset.MapLR = OrigMapset.MapLR
        replacedMapset.MapUL = OrigMapset.MapUL
        replacedMapset.NumFeatures = OrigMapset.NumFeatures

        replacedMapset.Mmax = OrigMapset.Mmax
        replacedMapset.Mmin = OrigMapset.Mmin
        replacedMapset.Zmax = OrigMapset.Zmax
        replacedMapset.Zmin = OrigMapset.Zmin


        If featureIdx <> OrigMapset.NumFeatures Then   'to the end of the mapset ?

                endOfFeatureIdx = OrigMapset.featureIndex(featureIdx + 1)

        End If

        If newMapset.NumFeatures = 1 Then ' it should

            replacedMapset = CopyMapset(OrigMapset)

            ' When the new feature has more parts than the second dimension of the part tables
            ' allows, that dimension is widened; ReDim Preserve may change only the last
            ' dimension, so the first bound must already equal NumFeatures.
            If newMapset.featureNumberOfSubFeatures(1) > OrigMapset.featureSubFeatureIndex.GetUpperBound(1) Then  'the new mapset has additional subfeatures added - due to inner polygon holes
                ReDim Preserve replacedMapset.featureSubFeatureIndex(replacedMapset.NumFeatures, newMapset.featureNumberOfSubFeatures(1))
                ReDim Preserve replacedMapset.featureSubFeatureNumVertices(replacedMapset.NumFeatures, newMapset.featureNumberOfSubFeatures(1))
            Else
                ReDim Preserve replacedMapset.featureSubFeatureIndex(replacedMapset.NumFeatures, OrigMapset.featureSubFeatureNumVertices.GetUpperBound(1))
                ReDim Preserve replacedMapset.featureSubFeatureNumVertices(replacedMapset.NumFeatures, OrigMapset.featureSubFeatureNumVertices.GetUpperBound(1))
            End If

            ' Part starts are copied unchanged, so they stay 1-based offsets from the feature's
            ' first vertex and need no adjustment when the feature moves.
            replacedMapset.featureNumberOfSubFeatures(featureIdx) = newMapset.featureNumberOfSubFeatures(1)
            For i As Integer = 1 To newMapset.featureNumberOfSubFeatures(1)
                replacedMapset.featureSubFeatureIndex(featureIdx, i) = newMapset.featureSubFeatureIndex(1, i)
                replacedMapset.featureSubFeatureNumVertices(featureIdx, i) = newMapset.featureSubFeatureNumVertices(1, i)
            Next
            If newMapset.TotalNumVertices = OrigMapset.featureNumberOfVertices(featureIdx) Then 'new mapset has same number of vertices as poly not being replaced in the Original mapset
                For i As Integer = 1 To newMapset.TotalNumVertices
                    replacedMapset.FeatureVertices(1, startOfFeatureIdx + i) = newMapset.FeatureVertices(1, i)
                    replacedMapset.FeatureVertices(2, startOfFeatureIdx + i) = newMapset.FeatureVertices(2, i)
                Next
            Else
                ' offset is the old count minus the new count: positive when the feature shrinks
                ' and negative when it grows. For 20 old vertices and 22 new ones the offset is
                ' -2, so the table grows by 2 and each later feature starts 2 positions further
                ' on.
                Dim offset As Integer = OrigMapset.featureNumberOfVertices(featureIdx) - newMapset.TotalNumVertices
                ' ReDim Preserve keeps the vertices up to the new end; later features are then
                ' rewritten from OrigMapset rather than from this table, so moving them cannot
                ' overwrite vertices still waiting to be read.
                ReDim Preserve replacedMapset.FeatureVertices(2, OrigMapset.TotalNumVertices - offset)
                replacedMapset.TotalNumVertices = OrigMapset.TotalNumVertices - offset
                replacedMapset.featureNumberOfVertices(featureIdx) = newMapset.TotalNumVertices
                ' Only features after the replaced one need moving; when the replaced feature is
                ' the last, nothing follows it.
                If featureIdx < OrigMapset.NumFeatures Then
                    For i As Integer = featureIdx + 1 To OrigMapset.NumFeatures
                        replacedMapset.featureIndex(i) = OrigMapset.featureIndex(i) - offset
                        For j As Integer = 0 To OrigMapset.featureNumberOfVertices(i) - 1
                            replacedMapset.FeatureVertices(1, replacedMapset.featureIndex(i) + j) = OrigMapset.FeatureVertices(1, OrigMapset.featureIndex(i) + j)
                            replacedMapset.FeatureVertices(2, replacedMapset.featureIndex(i) + j) = OrigMapset.FeatureVertices(2, OrigMapset.featureIndex(i) + j)
                        Next
                    Next
                End If
                ' The replaced feature's vertices go in last, at its unchanged start, after the
                ' later features have been moved clear.
                For i As Integer = 1 To newMapset.TotalNumVertices
                    replacedMapset.FeatureVertices(1, startOfFeatureIdx + i) = newMapset.FeatureVertices(1, i)
                    replacedMapset.FeatureVertices(2, startOfFeatureIdx + i) = newMapset.FeatureVertices(2, i)
                Next

            End If

        End If

        Return replacedMapset

    End Function
    ''' <summary>
    ''' Splits a feature stored as one ring with inline holes into one feature whose first part is
    ''' the outer ring and whose further parts are the holes. The outer ring is read until a vertex
    ''' after the first returns to the start point. After that, each vertex equal to the start point
    ''' is dropped as a connector and marks that the next vertex opens a new part, and a part closes
    ''' when it returns to its own first vertex.
    ''' </summary>
    Public Shared Function SplitPolyWithHolesIntoMultiPart(ByVal amapset As VectorMapSet, ByVal featureIdx As Integer) As VectorMapSet

        Dim vertCounter As Integer = amapset.featureIndex(featureIdx) - 1


        Dim polystartPointX As Double = amapset.FeatureVertices(1, amapset.featureIndex(featureIdx))
        Dim polystartPointY As Double = amapset.FeatureVertices(2, amapset.featureIndex(featureIdx))

        'create a new multipart polygon with the main polygon subfeature using the coords in the original shp map - no holes
        'This is done in two steps. First we create a mappoly/feature of the main polyg - the polygon with no holes. 
        'The polygon from the original mapset is traversed until the end vertex overlaps the start vertex
        Dim splitpolyMapset As VectorMapSet
        ReDim splitpolyMapset.FeatureLR(1)
        ReDim splitpolyMapset.FeatureUL(1)
        ReDim splitpolyMapset.featureIndex(1)
        ReDim splitpolyMapset.featureNumberOfVertices(1) 'numbers start with 1
        ReDim splitpolyMapset.featureNumberOfSubFeatures(1) 'numbers start with 1
        ReDim splitpolyMapset.Featurenames(2, 1)
        ReDim splitpolyMapset.featureSubFeatureIndex(1, 1)
        ReDim splitpolyMapset.featureSubFeatureNumVertices(1, 1)
        splitpolyMapset.NumFeatures = 1

        Dim subfeaturenumVertices As Integer = 0
        Dim totalnumVertices As Integer = 0


        ' currentVertIdx + n is the source position of the feature's n-th vertex;
        ' subfeaturenumVertices keeps counting source vertices across both loops, so it also
        ' tracks how far into the feature the reading has got.
        Dim currentVertIdx As Integer = amapset.featureIndex(featureIdx) - 1
        Dim indexVerticesNoHole As Integer
        Dim subfeaturePt1X, subfeaturePt1Y As Double
        Dim subfeatureIDx As Integer = 1

        Dim moreverts As Boolean
        moreverts = True

        Dim newverts As Integer = 0
        ' Copies the outer ring, its closing vertex included; the subfeaturenumVertices > 1 test
        ' stops the opening vertex from ending the ring at once.
        Do
            subfeaturenumVertices += 1
            totalnumVertices += 1


            ' The output vertex table grows by one column for each copied vertex.
            ReDim Preserve splitpolyMapset.FeatureVertices(2, subfeaturenumVertices)
            splitpolyMapset.FeatureVertices(1, subfeaturenumVertices) = amapset.FeatureVertices(1, currentVertIdx + subfeaturenumVertices)
            splitpolyMapset.FeatureVertices(2, subfeaturenumVertices) = amapset.FeatureVertices(2, currentVertIdx + subfeaturenumVertices)
        Loop Until (splitpolyMapset.FeatureVertices(1, subfeaturenumVertices) = polystartPointX AndAlso splitpolyMapset.FeatureVertices(2, subfeaturenumVertices) = polystartPointY AndAlso subfeaturenumVertices > 1)


        splitpolyMapset.featureSubFeatureIndex(1, 1) = 1
        splitpolyMapset.featureSubFeatureNumVertices(1, 1) = subfeaturenumVertices

        'extend the mapset by adding the number of vertices in the first feature
        indexVerticesNoHole = 0
        Dim numSubfeats As Integer = 1
        ' Worked through for A, B, C, A, H1, H2, H3, H1, A: the first loop copied A, B, C, A. Here
        ' H1 opens part 2 at output position 5, H2 and H3 follow, and H1 closes that part at 4
        ' vertices; the final A is dropped and ends the loop, leaving 8 vertices in 2 parts.
        Do
            'if the  vertex is not  a hole 
            subfeaturenumVertices += 1
            ' indexVerticesNoHole counts the vertices of the current hole part, and 1 means this
            ' vertex opens a part.
            indexVerticesNoHole += 1

            ' Only vertices other than the outer start point are kept.
            If Not (amapset.FeatureVertices(1, currentVertIdx + subfeaturenumVertices) = polystartPointX AndAlso amapset.FeatureVertices(2, currentVertIdx + subfeaturenumVertices) = polystartPointY) Then

                totalnumVertices += 1

                If indexVerticesNoHole = 1 Then
                    'assume the first vertex of a subfeature 
                    numSubfeats += 1
                    ReDim Preserve splitpolyMapset.featureSubFeatureIndex(1, numSubfeats)
                    ReDim Preserve splitpolyMapset.featureSubFeatureNumVertices(1, numSubfeats)
                    ' The output position is also the 1-based offset from the feature start,
                    ' because the output holds only this feature.
                    splitpolyMapset.featureSubFeatureIndex(1, numSubfeats) = totalnumVertices
                    splitpolyMapset.featureNumberOfSubFeatures(1) = numSubfeats
                    subfeaturePt1X = amapset.FeatureVertices(1, currentVertIdx + subfeaturenumVertices)
                    subfeaturePt1Y = amapset.FeatureVertices(2, currentVertIdx + subfeaturenumVertices)
                End If
                ReDim Preserve splitpolyMapset.FeatureVertices(2, totalnumVertices)
                splitpolyMapset.FeatureVertices(1, totalnumVertices) = amapset.FeatureVertices(1, currentVertIdx + subfeaturenumVertices)
                splitpolyMapset.FeatureVertices(2, totalnumVertices) = amapset.FeatureVertices(2, currentVertIdx + subfeaturenumVertices)

                ' A vertex equal to the part's first point closes the part only after the opening
                ' vertex, hence the count above 1; resetting the counter makes the next kept
                ' vertex open another part.
                If amapset.FeatureVertices(1, currentVertIdx + subfeaturenumVertices) = subfeaturePt1X AndAlso amapset.FeatureVertices(2, currentVertIdx + subfeaturenumVertices) = subfeaturePt1Y Then

                    If indexVerticesNoHole > 1 Then

                        splitpolyMapset.featureSubFeatureNumVertices(1, numSubfeats) = indexVerticesNoHole
                        indexVerticesNoHole = 0
                        ' The vertex totals are refreshed each time a part closes, so they cover
                        ' every completed part.
                        splitpolyMapset.featureNumberOfVertices(1) = totalnumVertices
                        splitpolyMapset.TotalNumVertices = totalnumVertices

                    End If
                End If

            Else
                'if the vertex is a hole (overlaps the start coord) then dont add it to the poly
                ' nor count it, so that the next vertex starts a new part.
                indexVerticesNoHole = 0
                ' The loop can end only on a start-point connector, and only when that connector
                ' is the feature's last vertex.
                If subfeaturenumVertices = amapset.featureNumberOfVertices(featureIdx) Then


                    Exit Do

                End If
            End If
        Loop

        splitpolyMapset.Featurenames(1, 1) = amapset.Featurenames(1, featureIdx)
        splitpolyMapset.Featurenames(2, 1) = amapset.Featurenames(2, featureIdx)

        ' The extent is carried over from the source feature unchanged and also serves as the
        ' whole map's extent.
        splitpolyMapset.FeatureLR(1).X = amapset.FeatureLR(featureIdx).X
        splitpolyMapset.FeatureLR(1).Y = amapset.FeatureLR(featureIdx).Y
        splitpolyMapset.FeatureUL(1).X = amapset.FeatureUL(featureIdx).X
        splitpolyMapset.FeatureUL(1).Y = amapset.FeatureUL(featureIdx).Y

        splitpolyMapset.MapLR.X = splitpolyMapset.FeatureLR(1).X
        splitpolyMapset.MapLR.Y = splitpolyMapset.FeatureLR(1).Y
        splitpolyMapset.MapUL.X = splitpolyMapset.FeatureUL(1).X
        splitpolyMapset.MapUL.Y = splitpolyMapset.FeatureUL(1).Y

        Return splitpolyMapset

    End Function
    ''' <summary>
    ''' Two-pass form of SplitPolyWithHolesIntoMultiPart. The first pass counts the outer ring's
    ''' vertices and, for each interior return to the start point, records the next source position
    ''' as a part start and counts that part's vertices. The second pass sizes the output and copies
    ''' the outer ring and the recorded parts.
    ''' </summary>
    Public Shared Function SplitPolyWithHolesIntoMultiPart_old(ByVal amapset As VectorMapSet, ByVal featureIdx As Integer) As VectorMapSet
        Dim i, j As Integer
        Dim vertCounter As Integer = amapset.featureIndex(featureIdx) - 1
        Dim holeEndPointX, holeEndPointY As Double
        Dim ontoNextSubFeatureCounter As Integer = 0
        Dim subFeatureNumVertices() As Integer
        Dim subFeaturesTotalNumVerts As Integer = 0
        Dim subFeatureStartIdx() As Integer
        Dim subfeatureIsHole As Boolean = False
        Dim polystartPointX As Double = amapset.FeatureVertices(1, amapset.featureIndex(featureIdx))
        Dim polystartPointY As Double = amapset.FeatureVertices(2, amapset.featureIndex(featureIdx))
        Dim newMultiPartPolyNumVerts As Integer = 0
        Dim firstSubFeatureNoHole As Boolean = True
        Dim polyEndPointIdx As Integer = amapset.featureIndex(featureIdx) + amapset.featureNumberOfVertices(featureIdx) - 1
        Dim newMapsetNumverticies As Integer

        For vertnum As Integer = amapset.featureIndex(featureIdx) To amapset.featureIndex(featureIdx) + amapset.featureNumberOfVertices(featureIdx) - 1
            vertCounter += 1
            If firstSubFeatureNoHole Then
                newMultiPartPolyNumVerts += 1
            End If
            ' An interior return to the start point, excluding the feature's first and last
            ' vertices, ends the outer ring and makes the next vertex a part start, whose
            ' coordinates become the end marker for that part.
            If amapset.FeatureVertices(1, vertCounter) = polystartPointX AndAlso amapset.FeatureVertices(2, vertCounter) = polystartPointY _
                AndAlso vertnum <> polyEndPointIdx AndAlso vertnum <> amapset.featureIndex(featureIdx) Then
                firstSubFeatureNoHole = False
                ontoNextSubFeatureCounter += 1
                ReDim Preserve subFeatureNumVertices(ontoNextSubFeatureCounter)
                ReDim Preserve subFeatureStartIdx(ontoNextSubFeatureCounter)
                subFeatureStartIdx(ontoNextSubFeatureCounter) = vertnum + 1
                holeEndPointX = amapset.FeatureVertices(1, vertnum + 1)
                holeEndPointY = amapset.FeatureVertices(2, vertnum + 1)

                subfeatureIsHole = True

            End If
            ' The part count includes the connecting start-point vertex, counted on the pass that
            ' opens the part, but skips the part's own opening vertex, which equals the end marker
            ' at the recorded start; the two effects balance, so H1, H2, H3, H1 after A, B, C, A
            ' counts 4.
            If subfeatureIsHole Then

                If amapset.FeatureVertices(1, vertnum) = holeEndPointX And amapset.FeatureVertices(2, vertnum) = holeEndPointY Then

                    If vertnum <> subFeatureStartIdx(ontoNextSubFeatureCounter) Then
                        subfeatureIsHole = False

                        subFeatureNumVertices(ontoNextSubFeatureCounter) += 1
                    End If
                Else
                    subFeatureNumVertices(ontoNextSubFeatureCounter) += 1
                End If

                End If
        Next

        For i = 1 To ontoNextSubFeatureCounter
            subFeaturesTotalNumVerts += subFeatureNumVertices(i)
        Next


        ' The output size is the outer ring's count, closing vertex included, plus the counted
        ' part vertices.
        newMapsetNumverticies = subFeaturesTotalNumVerts + newMultiPartPolyNumVerts
        'create a new multipart polygon with the main polygon subfeature using the coords in the original shp map - no holes
        'This is done in two steps. First we create a mappoly/feature of the main polyg - the polygon with no holes. 
        'The polygon from the original mapset is traversed until the end vertex overlaps the start vertex

        Dim newMapset As VectorMapSet
        ReDim newMapset.FeatureVertices(2, newMapsetNumverticies)
        ReDim newMapset.featureIndex(1)
        ReDim newMapset.featureNumberOfVertices(1) 'numbers start with 1
        ReDim newMapset.featureNumberOfSubFeatures(1) 'numbers start with 1
        ReDim newMapset.featureSubFeatureIndex(1, ontoNextSubFeatureCounter + 1)
        ReDim newMapset.featureSubFeatureNumVertices(1, ontoNextSubFeatureCounter + 1)
        ReDim newMapset.Featurenames(2, 1)
        ReDim newMapset.FeatureLR(1)
        ReDim newMapset.FeatureUL(1)
        newMapset.NumFeatures = 1
        newMapset.TotalNumVertices = newMapsetNumverticies
        newMapset.featureIndex(1) = 1
        newMapset.Featurenames(1, 1) = amapset.Featurenames(1, featureIdx)
        newMapset.Featurenames(2, 1) = amapset.Featurenames(2, featureIdx)
        newMapset.featureNumberOfVertices(1) = newMapsetNumverticies

        newMapset.FeatureLR(1).X = amapset.FeatureLR(featureIdx).X
        newMapset.FeatureLR(1).Y = amapset.FeatureLR(featureIdx).Y
        newMapset.FeatureUL(1).X = amapset.FeatureUL(featureIdx).X
        newMapset.FeatureUL(1).Y = amapset.FeatureUL(featureIdx).Y

        newMapset.MapLR.X = newMapset.FeatureLR(1).X
        newMapset.MapLR.Y = newMapset.FeatureLR(1).Y
        newMapset.MapUL.X = newMapset.FeatureUL(1).X
        newMapset.MapUL.Y = newMapset.FeatureUL(1).Y
        newMapset.featureNumberOfSubFeatures(1) = (ontoNextSubFeatureCounter + 1)


        newMapset.featureSubFeatureIndex(1, 1) = 1
        newMapset.featureSubFeatureNumVertices(1, 1) = newMultiPartPolyNumVerts

        ' The outer ring is copied from the feature's first source position to output position 1
        ' onward.
        Dim featStartTally = amapset.featureIndex(featureIdx)
        For vertnum As Integer = amapset.featureIndex(featureIdx) To amapset.featureIndex(featureIdx) + newMultiPartPolyNumVerts - 1
            newMapset.FeatureVertices(1, vertnum - featStartTally + 1) = amapset.FeatureVertices(1, vertnum)
            newMapset.FeatureVertices(2, vertnum - featStartTally + 1) = amapset.FeatureVertices(2, vertnum)
        Next
        'extend the mapset by adding the number of vertices in the first feature
        Dim indexStart As Integer = newMultiPartPolyNumVerts + 1
        Dim subFeatureCount As Integer = 0
        For i = 1 To ontoNextSubFeatureCounter
            ' Part starts here are the recorded source positions, and each part's vertices are
            ' read from its source start into positions beginning at indexStart.
            newMapset.featureSubFeatureIndex(1, i + 1) = subFeatureStartIdx(i)
            newMapset.featureSubFeatureNumVertices(1, i + 1) = subFeatureNumVertices(i)

            subFeatureCount = 0
            For vertnum As Integer = indexStart To indexStart + subFeatureNumVertices(i) - 1
                subFeatureCount += 1
                newMapset.FeatureVertices(1, vertnum) = amapset.FeatureVertices(1, subFeatureStartIdx(i) + subFeatureCount - 1)
                newMapset.FeatureVertices(2, vertnum) = amapset.FeatureVertices(2, subFeatureStartIdx(i) + subFeatureCount - 1)

            Next
        Next


        Return newMapset

    End Function
    ''' <summary>
    ''' Turns each part of a multipart feature into a separate single-part feature of a new map set.
    ''' The feature's whole vertex run is copied as one block in its original order, so each part's
    ''' 1-based offset from the feature start becomes the new feature's start position; a part at
    ''' offset 6 becomes a feature starting at position 6.
    ''' </summary>
    Public Shared Function SplitMultiPartPolyToSeparateFeatures(ByVal amapset As VectorMapSet, ByVal featureIdx As Integer) As VectorMapSet


        Dim newMapset As VectorMapSet

        ReDim newMapset.FeatureVertices(2, amapset.featureNumberOfVertices(featureIdx))
        ReDim newMapset.featureIndex(amapset.featureNumberOfSubFeatures(featureIdx))
        ReDim newMapset.featureNumberOfVertices(amapset.featureNumberOfSubFeatures(featureIdx))
        ReDim newMapset.featureNumberOfSubFeatures(amapset.featureNumberOfSubFeatures(featureIdx))
        ReDim newMapset.featureSubFeatureIndex(amapset.featureNumberOfSubFeatures(featureIdx), 1)
        ReDim newMapset.Featurenames(2, amapset.featureNumberOfSubFeatures(featureIdx))
        newMapset.NumFeatures = amapset.featureNumberOfSubFeatures(featureIdx)
        newMapset.TotalNumVertices = amapset.featureNumberOfVertices(featureIdx)

        For i As Integer = 1 To amapset.featureNumberOfSubFeatures(featureIdx)
            newMapset.featureNumberOfSubFeatures(i) = 1
            newMapset.featureNumberOfVertices(i) = amapset.featureSubFeatureNumVertices(featureIdx, i)
            newMapset.featureSubFeatureIndex(i, 1) = 0
            newMapset.featureIndex(i) = amapset.featureSubFeatureIndex(featureIdx, i)
            ' Every new feature takes the source feature's names.
            newMapset.Featurenames(1, i) = amapset.Featurenames(1, featureIdx)
            newMapset.Featurenames(2, i) = amapset.Featurenames(2, featureIdx)
        Next

        ' Output position i takes source position featureIndex + i - 1, which keeps every part at
        ' its original offset.
        For i As Integer = 1 To newMapset.TotalNumVertices
            newMapset.FeatureVertices(1, i) = amapset.FeatureVertices(1, amapset.featureIndex(featureIdx) + i - 1)
            newMapset.FeatureVertices(2, i) = amapset.FeatureVertices(2, amapset.featureIndex(featureIdx) + i - 1)
        Next

        Return newMapset

    End Function
    ''' <summary>
    ''' Works like CombineHolesInMultiPartPolyIntoMainPoly, but each outer part becomes a separate
    ''' single-part feature rather than a part of one feature. Each outer feature holds the outer
    ''' ring's vertices, then, for each hole found inside it, the hole's vertices followed by a
    ''' repeat of the outer ring's last vertex.
    ''' </summary>
    Public Shared Function SplitMultiPartHolesPolyToSeparateFeatures(ByVal amapset As VectorMapSet, ByVal featureIdx As Integer) As VectorMapSet
        Dim f As Integer

        Dim amap As VectorMapSet()

        Dim aPoly As VectorMapSet
        ReDim aPoly.FeatureVertices(2, amapset.featureNumberOfVertices(featureIdx))
        ReDim aPoly.featureIndex(amapset.featureNumberOfSubFeatures(featureIdx))
        ReDim aPoly.featureNumberOfVertices(amapset.featureNumberOfSubFeatures(featureIdx))
        ReDim aPoly.featureNumberOfSubFeatures(amapset.featureNumberOfSubFeatures(featureIdx))

        Dim subfeat_p1 As MapPoint()
        ReDim subfeat_p1(amapset.featureNumberOfSubFeatures(featureIdx))
        Dim partParentPolyNum As Integer()
        ReDim partParentPolyNum(amapset.featureNumberOfSubFeatures(featureIdx))
        aPoly.NumFeatures = amapset.featureNumberOfSubFeatures(featureIdx)

        Dim newPoly As VectorMapSet
        Dim newPolyIdx As Integer = 0

        Dim startIdx As Integer = amapset.featureIndex(featureIdx)

        Dim subfeat As Integer
        Dim i As Integer
        Dim p1 As Integer
        Dim p2 As Integer

        Dim PolygonToAdd As VectorMapSet

        For subfeat = 1 To amapset.featureNumberOfSubFeatures(featureIdx) 'copy all of the subfeatures (parts) of the multipart poly to their own polygon structures.
            aPoly.featureNumberOfVertices(subfeat) = amapset.featureSubFeatureNumVertices(featureIdx, subfeat)
            aPoly.featureNumberOfSubFeatures(subfeat) = 1
            partParentPolyNum(subfeat) = 0
            aPoly.featureIndex(subfeat) = amapset.featureSubFeatureIndex(featureIdx, subfeat)

            p1 = startIdx + amapset.featureSubFeatureIndex(featureIdx, subfeat) - 1
            p2 = p1 + 1 + amapset.featureSubFeatureNumVertices(featureIdx, subfeat) - 2

            For i = p1 To p2

                aPoly.FeatureVertices(1, i - startIdx + 1) = amapset.FeatureVertices(1, i)
                aPoly.FeatureVertices(2, i - startIdx + 1) = amapset.FeatureVertices(2, i)
                aPoly.TotalNumVertices += 1


                If (i - p1 = 1) Then
                    subfeat_p1(subfeat).X = amapset.FeatureVertices(1, i)
                    subfeat_p1(subfeat).Y = amapset.FeatureVertices(2, i)
                End If

            Next

        Next
        For subfeat = 1 To amapset.featureNumberOfSubFeatures(featureIdx)   'test if each poly is the collapse one of another poly. if it is than it is assigned as the inner poly (hole) of a collapsed polygon
            For i = 1 To amapset.featureNumberOfSubFeatures(featureIdx)
                If i <> subfeat Then
                    If IsPointinMapPolygon(aPoly, subfeat, subfeat_p1(i).X, subfeat_p1(i).Y) Then
                        ' With nested parts, the last containing part in loop order is the one
                        ' recorded.
                        partParentPolyNum(i) = subfeat
                    End If
                End If
            Next
        Next

        Dim numMainPolys As Integer = 0
        Dim numCombinedpolys As Integer = 0
        For i = 1 To aPoly.NumFeatures                            'count the number of footprint polygons (main polys) vs holes/collapsed polygons (numCombinedpolys)
            If partParentPolyNum(i) = 0 Then
                numMainPolys += 1
            Else
                numCombinedpolys += 1
            End If


        Next

        ' Room for all copied vertices plus one joining vertex per hole, shared among numMainPolys
        ' features.
        ReDim newPoly.FeatureVertices(2, aPoly.TotalNumVertices + numCombinedpolys)
        ReDim newPoly.featureIndex(numMainPolys)
        ReDim newPoly.featureNumberOfVertices(numMainPolys)
        ReDim newPoly.featureNumberOfSubFeatures(numMainPolys)
        ReDim newPoly.featureSubFeatureIndex(numMainPolys, 1)
        ReDim newPoly.Featurenames(2, numMainPolys)
        newPoly.NumFeatures = numMainPolys
        newPoly.TotalNumVertices = aPoly.TotalNumVertices + numCombinedpolys

        ' Each output feature is a single part and keeps the source feature's names.
        For j As Integer = 1 To numMainPolys
            newPoly.featureNumberOfSubFeatures(j) = 1
            newPoly.featureSubFeatureIndex(j, 1) = 0
            newPoly.Featurenames(1, j) = amapset.Featurenames(1, featureIdx)
            newPoly.Featurenames(2, j) = amapset.Featurenames(2, featureIdx)
        Next

        newPolyIdx = 0
        Dim writtenToNewPoly As Boolean() = New Boolean(aPoly.NumFeatures) {}
        Dim vertcnt As Integer = 0

        For j As Integer = 1 To aPoly.NumFeatures
            writtenToNewPoly(j) = False

            If partParentPolyNum(j) = 0 Then
                ' vertcnt numbers the output features in the order their outer parts appear.
                vertcnt += 1

                Dim vertCounterforpart1 As Integer = 0
                Dim subFeaturep1lastVertNum As Integer = aPoly.featureIndex(j) + aPoly.featureNumberOfVertices(j) - 1
                For vertnum As Integer = aPoly.featureIndex(j) To aPoly.featureIndex(j) + aPoly.featureNumberOfVertices(j) - 1
                    newPolyIdx += 1
                    vertCounterforpart1 += 1
                    If vertCounterforpart1 = 1 Then newPoly.featureIndex(vertcnt) = newPolyIdx

                    newPoly.FeatureVertices(1, newPolyIdx) = aPoly.FeatureVertices(1, vertnum)
                    newPoly.FeatureVertices(2, newPolyIdx) = aPoly.FeatureVertices(2, vertnum)

                Next

                For holeIdx As Integer = 1 To aPoly.NumFeatures   'add the holes found within this part to the end of this polygon
                    If partParentPolyNum(holeIdx) = j Then
                        For vertnum As Integer = aPoly.featureIndex(holeIdx) To aPoly.featureIndex(holeIdx) + aPoly.featureNumberOfVertices(holeIdx) - 1
                            newPolyIdx += 1
                            newPoly.FeatureVertices(1, newPolyIdx) = aPoly.FeatureVertices(1, vertnum)
                            newPoly.FeatureVertices(2, newPolyIdx) = aPoly.FeatureVertices(2, vertnum)
                        Next
                        newPolyIdx += 1
                        newPoly.FeatureVertices(1, newPolyIdx) = aPoly.FeatureVertices(1, subFeaturep1lastVertNum)
                        newPoly.FeatureVertices(2, newPolyIdx) = aPoly.FeatureVertices(2, subFeaturep1lastVertNum)
                    End If
                Next
                ' The length covers the outer ring, the holes and their joining vertices; with an
                ' outer ring of 5 and one hole of 4 starting at position 1, newPolyIdx ends at 10,
                ' the count is 10 - 1 + 1 = 10, and the next feature starts at 11.
                newPoly.featureNumberOfVertices(vertcnt) = newPolyIdx - newPoly.featureIndex(vertcnt) + 1

            End If


        Next

        Return newPoly

    End Function
    ''' <summary>
    ''' For each polygon of lilMapSet, finds the polygon of bigMapSet that contains the most of its
    ''' vertices, and returns those numbers indexed from 1, with 0 where no big polygon contains any
    ''' vertex. On a tie the earlier big polygon is kept, since only a strictly larger count
    ''' replaces the best.
    ''' </summary>
    Public Shared Function MapPolysInWhichPolys_IsMostlyContainedIn(ByVal lilMapSet As VectorMapSet, ByVal bigMapSet As VectorMapSet) As Integer()

        Dim parentPolys As Integer() = New Integer(lilMapSet.NumFeatures) {}
        Dim parentPoly As Integer
        Dim maxVertsContained As Integer
        Dim vertsContainedinCurrentPoly As Integer

        For lilpoly As Integer = 1 To lilMapSet.NumFeatures
            maxVertsContained = 0
            parentPoly = 0
            For bigpoly As Integer = 1 To bigMapSet.NumFeatures
                vertsContainedinCurrentPoly = 0
                ' Each vertex is tested with IsPointinMapPolygon, so a multipart big polygon
                ' counts a vertex lying in any of its parts.
                For lilPolyVertex As Integer = 1 To lilMapSet.featureNumberOfVertices(lilpoly)
                    Dim vertIdx As Integer = lilMapSet.featureIndex(lilpoly) + lilPolyVertex - 1
                    If IsPointinMapPolygon(bigMapSet, bigpoly, lilMapSet.FeatureVertices(1, vertIdx), lilMapSet.FeatureVertices(2, vertIdx)) Then
                        vertsContainedinCurrentPoly += 1
                    End If
                Next
                If vertsContainedinCurrentPoly > maxVertsContained Then
                    maxVertsContained = vertsContainedinCurrentPoly
                    parentPoly = bigpoly
                End If
                ' The search stops once the best count exceeds nine tenths of the vertex count;
                ' for 20 vertices the bound is 18.0, so 19 or more contained vertices end the scan
                ' early.
                If maxVertsContained > (lilMapSet.featureNumberOfVertices(lilpoly) * 9 / 10) Then
                    Exit For
                End If
            Next
            If maxVertsContained <> 0 Then
                parentPolys(lilpoly) = parentPoly
            End If
        Next

        Return parentPolys

    End Function
    ''' <summary>
    ''' For each polygon of lilMapSet, returns the first polygon of bigMapSet, in feature order,
    ''' that contains its centroid, or 0 when none does. The previous polygon's parent is tried
    ''' first, which saves the full scan whenever consecutive polygons share a parent.
    ''' </summary>
    Public Shared Function MapPolysInWhichPolys_IsCentreContainedIn(ByVal lilMapSet As VectorMapSet, ByVal bigMapSet As VectorMapSet) As Integer()
        Dim parentPolys As Integer() = New Integer(lilMapSet.NumFeatures) {}
        Dim centroid As MapPoint

        For lilpoly As Integer = 1 To lilMapSet.NumFeatures
            ' The centroid comes from PolygonCentroid over the whole vertex run; a concave or
            ' ring-shaped polygon can have its centroid outside itself, and the match then depends
            ' on where that point falls.
            centroid = PolygonCentroid(lilMapSet, lilpoly)
            If lilpoly > 1 Then
                If IsPointinMapPolygon(bigMapSet, parentPolys(lilpoly - 1), centroid.X, centroid.Y) Then
                    parentPolys(lilpoly) = parentPolys(lilpoly - 1)
                End If

            End If
            ' Zero here means either the first polygon or a shortcut that did not match, and the
            ' full scan then takes the first big polygon containing the centroid.
            If parentPolys(lilpoly) = 0 Then
                For bigpoly As Integer = 1 To bigMapSet.NumFeatures
                    If IsPointinMapPolygon(bigMapSet, bigpoly, centroid.X, centroid.Y) Then
                        parentPolys(lilpoly) = bigpoly
                        Exit For
                    End If
                Next
            End If
        Next

        Return parentPolys

    End Function
End Class
