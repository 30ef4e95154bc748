' Resamples a raster of Short values onto a new window and cell size, and estimates values at
' station locations by inverse-distance weighting of nearby stations. Resample_old maps each
' output cell to geographic coordinates through the new header and back into the input grid, then
' copies the matching cell or blends a 2x2 block bilinearly. Interpolate_Grid hands the grid work
' to the ordinary or simple IDW routine picked by a string, then optionally cross-validates and
' writes the contributing stations as a point shapefile. The two at-station routines share one
' search: snap a station to its grid cell centre, keep up to maxstns nearest valid stations within
' maxdist by great-circle distance, and average their values with weights 1/(distance +
' fuzz)^power. Station and value arrays are read from index 1, and a value inside the inclusive
' range missingvalue_from..missingvalue_to counts as missing.
Imports System.IO
Partial Public Class Interpolate

#Region "Resample"


    ''' <summary>
    ''' Returns True and fills outarray, sized from newhdr, when the window computed from the
    ''' lon/lat limits can be served; otherwise returns False with reasons appended to ErrorMsg.
    ''' Without FillSpatialGaps the window must lie wholly inside the input; with it, any overlap is
    ''' enough and uncovered cells get SpatialGapFillValue. The missingval_from and missingval_to
    ''' arguments are not read here.
    ''' </summary>
    Shared Function Resample_old(ByVal inparray(,) As Short, ByVal inphdr As gisTypes.BilHeader, ByRef outarray(,) As Short, ByVal newhdr As gisTypes.BilHeader, ByRef ErrorMsg As String, Optional ByVal ResampleMethod As gisTypes.ResamplingTechnique = gisTypes.ResamplingTechnique.NearestNeighbour, Optional ByVal CorrectSpatialOverflow As Boolean = True, Optional ByVal FillSpatialGaps As Boolean = False, Optional ByVal SpatialGapFillValue As Byte = 255, Optional ByVal minlon As Double = -9999, Optional ByVal minlat As Double = -9999, Optional ByVal maxlon As Double = -9999, Optional ByVal maxlat As Double = -9999, Optional ByVal missingval_from As Integer = -99999, Optional ByVal missingval_to As Integer = -99999) As Boolean
        'this function resamples a array (the data in an image) to a new cell size
        'assumes that the new cell size is larger
        Dim minnewx, minnewy, maxnewx, maxnewy As Integer

        ' Messages below are appended, so it is cleared first to hold only this call's reasons.
        ErrorMsg = ""

        ' Gap filling switches overflow correction off before the window is computed, and the
        ' gap-filling branch below then handles window cells that fall beyond the image.
        If FillSpatialGaps Then
            CorrectSpatialOverflow = False
        End If
        Resample_old = False
        ' Converts the lon/lat limits into input pixel bounds minnewx..maxnewx and
        ' minnewy..maxnewy, which the branches below test against the input size.
        WindowGrid.CalcNewWindowCoordsOnly(inphdr, CorrectSpatialOverflow, minlon, maxlon, minlat, maxlat, minnewx, minnewy, maxnewx, maxnewy, newhdr)
        If Not FillSpatialGaps Then
            ' Strict containment: every index of the window must be a valid input index, e.g. with
            ' 100 columns minnewx 0 and maxnewx 99 pass but maxnewx 100 fails.
            If minnewx >= 0 And minnewy >= 0 And maxnewx <= inphdr.ncols - 1 And maxnewy <= inphdr.nrows - 1 Then
                ' Output is indexed (column, row) like the input; ReDim zeroes every cell, and
                ' that zero remains wherever no source value is written.
                ReDim outarray(newhdr.ncols - 1, newhdr.nrows - 1)
                'since the entire window falls within, copy what is possible
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    ' Equal cell sizes mean a straight copy of the window, shifted so input
                    ' (minnewx, minnewy) becomes output (0, 0); ResampleMethod plays no part here.
                    For r As Integer = minnewy To maxnewy
                        Dim offset As Integer = r * inphdr.ncols
                        For c As Integer = minnewx To maxnewx
                            outarray(c - minnewx, r - minnewy) = inparray(c, r)
                        Next
                    Next
                Else
                    'figure out the ll coords from new array and translate to inparray to  figure out proper index to use
                    Dim tmpx, tmpy, cx, cy As Integer
                    Dim mnlat, mnlng As Double
                    ' Different cell sizes: each output cell is located in the input by a round
                    ' trip through geographic coordinates, so the output may be coarser or finer
                    ' than the input.
                    For tmpx = 0 To outarray.GetUpperBound(0)
                        For tmpy = 0 To outarray.GetUpperBound(1)
                            ' mnlng/mnlat become the geographic position of output cell (tmpx,
                            ' tmpy) under newhdr, and cx/cy the input cell at that position under
                            ' inphdr.
                            Projection.xy2ll(tmpx, tmpy, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, mnlng, mnlat)
                            Projection.ll2xy(mnlng, mnlat, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, cx, cy)
                            ' Bilinear needs a full 3x3 neighbourhood around the source cell and
                            ' nearest neighbour only the cell itself. Other output cells keep the
                            ' zero left by ReDim.
                            If cx >= 0 AndAlso cx <= inparray.GetUpperBound(0) AndAlso cy >= 0 AndAlso cy <= inparray.GetUpperBound(1) AndAlso (ResampleMethod = gisTypes.ResamplingTechnique.NearestNeighbour OrElse cx - 1 >= 0 AndAlso cx + 1 <= inparray.GetUpperBound(0) AndAlso cy - 1 >= 0 AndAlso cy + 1 <= inparray.GetUpperBound(1)) Then
                                Select Case ResampleMethod
                                    Case gisTypes.ResamplingTechnique.NearestNeighbour
                                        ' Nearest neighbour takes the containing input cell's
                                        ' value unchanged.
                                        outarray(tmpx, tmpy) = inparray(cx, cy)
                                    Case gisTypes.ResamplingTechnique.BilinearInterpolation
                                        Dim x11, y11, x21, y21, x12, y12, x22, y22, mnlng_ctr, mnlat_ctr, q11, q21, q12, q22 As Double
                                        ' Comparing the containing cell's centre with the sample
                                        ' point decides which of the four 2x2 blocks around that
                                        ' cell surrounds the point; each branch below picks the
                                        ' block on the side where the point lies.
                                        Projection.xy_ctr2ll(cx, cy, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, mnlng_ctr, mnlat_ctr)
                                        ' Point west of the centre and at higher latitude: the
                                        ' block uses column cx - 1 and row cy - 1, whose centre
                                        ' the code places one ydim higher in latitude.
                                        If mnlng_ctr > mnlng And mnlat_ctr < mnlat Then
                                            x22 = mnlng_ctr - inphdr.xdim
                                            y22 = mnlat_ctr + inphdr.ydim
                                            q22 = inparray(cx - 1, cy - 1)
                                            x12 = mnlng_ctr
                                            y12 = mnlat_ctr + inphdr.ydim
                                            q12 = inparray(cx, cy - 1)
                                            x21 = mnlng_ctr
                                            y21 = mnlat_ctr
                                            q21 = inparray(cx, cy)
                                            x11 = mnlng_ctr - inphdr.xdim
                                            y11 = mnlat_ctr
                                            q11 = inparray(cx - 1, cy)
                                        ElseIf mnlng_ctr <= mnlng And mnlat_ctr < mnlat Then
                                            x22 = mnlng_ctr
                                            y22 = mnlat_ctr + inphdr.ydim
                                            q22 = inparray(cx, cy - 1)
                                            x12 = mnlng_ctr + inphdr.xdim
                                            y12 = mnlat_ctr + inphdr.ydim
                                            q12 = inparray(cx + 1, cy - 1)
                                            x21 = mnlng_ctr + inphdr.xdim
                                            y21 = mnlat_ctr
                                            q21 = inparray(cx + 1, cy)
                                            x11 = mnlng_ctr
                                            y11 = mnlat_ctr
                                            q11 = inparray(cx, cy)
                                        ElseIf mnlng_ctr <= mnlng And mnlat_ctr >= mnlat Then
                                            x22 = mnlng_ctr
                                            y22 = mnlat_ctr
                                            q22 = inparray(cx, cy)
                                            x12 = mnlng_ctr + inphdr.xdim
                                            y12 = mnlat_ctr
                                            q12 = inparray(cx + 1, cy)
                                            x21 = mnlng_ctr + inphdr.xdim
                                            y21 = mnlat_ctr - inphdr.ydim
                                            q21 = inparray(cx + 1, cy + 1)
                                            x11 = mnlng_ctr
                                            y11 = mnlat_ctr - inphdr.ydim
                                            q11 = inparray(cx, cy + 1)
                                        ElseIf mnlng_ctr > mnlng And mnlat_ctr >= mnlat Then
                                            x22 = mnlng_ctr - inphdr.xdim
                                            y22 = mnlat_ctr
                                            q22 = inparray(cx - 1, cy)
                                            x12 = mnlng_ctr
                                            y12 = mnlat_ctr
                                            q12 = inparray(cx, cy)
                                            x21 = mnlng_ctr
                                            y21 = mnlat_ctr - inphdr.ydim
                                            q21 = inparray(cx, cy + 1)
                                            x11 = mnlng_ctr - inphdr.xdim
                                            y11 = mnlat_ctr - inphdr.ydim
                                            q11 = inparray(cx - 1, cy + 1)
                                        End If
                                        Dim r1, r2, x, y, v As Double
                                        ' Linear interpolation along longitude on the lower pair
                                        ' (q11, q21) and the upper pair (q22, q12); e.g. q11 = 10
                                        ' and q21 = 20 with the point a quarter cell east of x11
                                        ' give r1 = 12.5.
                                        r1 = q11 + (q21 - q11) * (mnlng - x11) / (x21 - x11)  'interpolate for r1
                                        r2 = q22 + (q12 - q22) * (mnlng - x22) / (x12 - x22)  'interpolate for r2
                                        ' Here x and y hold the latitudes of the upper and lower
                                        ' pairs, so the next line blends from r1 at the lower
                                        ' latitude to r2 at the upper one by the point's latitude.
                                        x = (y22 + y12) / 2 : y = (y11 + y21) / 2
                                        v = r1 + ((r2 - r1) * (mnlat - y) / (x - y)) 'interpolate along y axis
                                        ' CShort rounds to the nearest integer, with halves going
                                        ' to the even neighbour.
                                        outarray(tmpx, tmpy) = CShort(v)
                                End Select
                            End If
                        Next
                    Next
                End If
                Return True
            Else
                ' Each bound lying outside the image adds its own line, so several reasons can be
                ' reported together.
                ErrorMsg = ErrorMsg & "New window coordinates are outside the limits of the current image. Please specify different coords" & vbCrLf
                If minnewx < 0 Then ErrorMsg = ErrorMsg & "Min longitude specified (" & CStr(Math.Round(minlon, 5)) & ") is smaller than image's (" & CStr(Math.Round(inphdr.ulxmap, 5)) & ")" & vbCrLf
                If minnewy < 0 Then ErrorMsg = ErrorMsg & "Min latitude specified (" & CStr(Math.Round(minlat, 5)) & ") is smaller than image's (" & CStr(Math.Round(inphdr.ulymap + (inphdr.nrows - 1) * inphdr.ydim, 5)) & ")" & vbCrLf
                If maxnewx >= inphdr.ncols Then ErrorMsg = ErrorMsg & "Max longitude specified (" & CStr(Math.Round(maxlon, 5)) & ") is larger than image's (" & CStr(Math.Round(inphdr.ulxmap + (inphdr.ncols - 1) * inphdr.xdim, 5)) & ")" & vbCrLf
                If maxnewy >= inphdr.nrows Then ErrorMsg = ErrorMsg & "Max latitude specified (" & CStr(Math.Round(maxlat, 5)) & ") is larger than image's (" & CStr(Math.Round(inphdr.ulymap, 5)) & ")" & vbCrLf
                Return False
            End If
        Else
            ' Overlap test only: the window must intersect the image on both axes, e.g. maxnewx =
            ' -1 means the whole window lies left of column 0 and is rejected.
            If minnewx <= inphdr.ncols - 1 And maxnewx >= 0 And minnewy <= inphdr.nrows - 1 And maxnewy >= 0 Then
                ReDim outarray(newhdr.ncols - 1, newhdr.nrows - 1)
                ' Pre-filling with SpatialGapFillValue, a Byte so 0 to 255 widened to Short, marks
                ' every output cell that no input cell reaches.
                For ctr1 As Integer = 0 To outarray.GetUpperBound(0)
                    For ctr2 As Integer = 0 To outarray.GetUpperBound(1)
                        outarray(ctr1, ctr2) = SpatialGapFillValue
                    Next
                Next
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    For r As Integer = minnewy To maxnewy
                        For c As Integer = minnewx To maxnewx
                            ' Each cell is checked against both arrays because the window may
                            ' extend past any edge of the input.
                            If c - minnewx >= 0 And c - minnewx <= outarray.GetUpperBound(0) And c <= inparray.GetUpperBound(0) And c >= 0 AndAlso r - minnewy >= 0 And r - minnewy <= outarray.GetUpperBound(1) And r <= inparray.GetUpperBound(1) And r >= 0 Then
                                outarray(c - minnewx, r - minnewy) = inparray(c, r)
                            End If
                        Next
                    Next
                Else
                    'figure out the ll coords from new array and translate to inparray to  figure out proper index to use
                    Dim tmpx, tmpy, cx, cy As Integer
                    Dim mnlat, mnlng As Double
                    ' With gap filling, the differing-cell-size path always uses nearest neighbour
                    ' whatever ResampleMethod says, and cells mapping outside the input keep the
                    ' fill value.
                    For tmpx = 0 To outarray.GetUpperBound(0)
                        For tmpy = 0 To outarray.GetUpperBound(1)
                            Projection.xy2ll(tmpx, tmpy, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, mnlng, mnlat)
                            Projection.ll2xy(mnlng, mnlat, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, cx, cy)
                            If cx >= 0 AndAlso cx <= inparray.GetUpperBound(0) AndAlso cy >= 0 AndAlso cy <= inparray.GetUpperBound(1) Then
                                outarray(tmpx, tmpy) = inparray(cx, cy)
                            End If
                        Next
                    Next
                End If
                Return True
            Else
                ErrorMsg = ErrorMsg & "New window coordinates completely exclude the current image. Please specify different coords or a different image" & vbCrLf
                ' Both False returns leave outarray as the caller passed it.
                Return False
            End If
        End If

    End Function

#End Region

#Region "Subs: Station - Grid"

    'Interpolate using spatially the values of stations based on a regular or lat/lon grid
    Sub Interpolate_Grid(ByRef interpolatedarray() As Short, ByVal minstns As Integer, ByVal maxstns As Integer, ByVal maxdist As Double, ByVal maxeffectivedist As Double, ByVal forcedLongRangeValue As Single, ByVal fuzz_factor As Single, ByVal pow_wt As Single, ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer, ByVal numstns As Integer, ByRef stnnames() As String, ByRef allstnsarray(,) As Double, ByRef ValuesArray() As Double, ByVal outputhdr As gisTypes.BilHeader, ByRef crossvalarray(,) As Double, ByVal outputallstatsfile As String, ByVal appendtoexistingfile As Boolean, Optional ByVal stngroup_identifier As String = "", Optional ByVal int_algorithm As String = "idw_o", Optional ByVal WriteInterpStats As Boolean = False, Optional ByVal statsoutputfile As String = "", Optional ByVal ulxgeo As Double = -9999, Optional ByVal ulygeo As Double = -9999, Optional ByVal lrxgeo As Double = -9999, Optional ByVal lrygeo As Double = -9999)
        ' crossvalstns and allstnsvect are only handed to CrossValidateInterpolation; vals_vect is
        ' grown alongside allvals in the stats block.
        Dim crossvalstns(), allstnsvect(), vals_vect() As Double

        ' The algorithm is chosen by exact string match; any value other than "idw_o" or "idw_s"
        ' leaves interpolatedarray untouched here and still goes on to the stats step.
        If int_algorithm = "idw_o" Then
            interpolation_idw_ordinary(interpolatedarray, outputhdr, minstns, maxstns, maxdist, fuzz_factor, pow_wt, numstns, allstnsarray, ValuesArray, missingvalue_from, missingvalue_to)
            Console.WriteLine("Interpolation of ratio grid done using ordinary idw")
        ElseIf int_algorithm = "idw_s" Then
            'there is no such thing as simple in map interpolation
            interpolation_idw_simple(interpolatedarray, outputhdr, minstns, maxstns, maxdist, maxeffectivedist, forcedLongRangeValue, fuzz_factor, pow_wt, numstns, allstnsarray, ValuesArray, missingvalue_from, missingvalue_to)
            Console.WriteLine("Interpolation of ratio grid done using simple idw")
        End If

        ' The stats step cross-validates with the same settings, then writes every station with a
        ' non-missing value as a point feature carrying name and value attributes.
        If WriteInterpStats Then

            CrossValidateInterpolation(crossvalstns, allstnsvect, minstns, maxstns, maxdist, maxeffectivedist, forcedLongRangeValue, fuzz_factor, pow_wt, missingvalue_from, missingvalue_to, numstns, stnnames, allstnsarray, ValuesArray, outputhdr, crossvalarray, outputallstatsfile, appendtoexistingfile, stngroup_identifier, statsoutputfile, int_algorithm, 0)
            'write out stats file

            Dim numpts, ctr, ctr2, numunmaskedpts As Integer
            Dim stationnumbers As Integer()
            Dim allvals As Double()
            Dim xyzarr As Double(,)
            Dim stationnames(,) As String
            Dim unmaskedstnnames() As String

            'This goes thru the values used for the interpolation (ValuesArray starts at index 1 so the ctr starts as 1)
            numpts = 0
            ' First pass only counts non-missing values so xyzarr can be sized once; rows
            ' 1..numpts and columns 1..3 are used and index 0 stays empty.
            For ctr = 1 To ValuesArray.GetUpperBound(0)
                If Not (ValuesArray(ctr) >= missingvalue_from And ValuesArray(ctr) <= missingvalue_to) Then
                    numpts = numpts + 1
                End If
            Next
            'how many stations (X) are there?
            ReDim xyzarr(numpts, 3) '(x-y-z array)
            ctr2 = 0
            'output the station values numbers so they correspond to the shapefile
            For ctr = 1 To ValuesArray.GetUpperBound(0)
                If Not (ValuesArray(ctr) >= missingvalue_from And ValuesArray(ctr) <= missingvalue_to) Then
                    ctr2 = ctr2 + 1
                    xyzarr(ctr2, 1) = allstnsarray(ctr, 1)
                    xyzarr(ctr2, 2) = allstnsarray(ctr, 2)
                    xyzarr(ctr2, 3) = ValuesArray(ctr)
                End If
            Next

            'This goes thru the interpolated array
            numunmaskedpts = 0
            allvals = Nothing
            vals_vect = Nothing
            ' Builds 1-based parallel lists growing by one per non-missing station; stationnames
            ' holds the name in row 1 and the value, converted to text, in row 2, matching the
            ' Name and Station headers set below.
            For ctr = 1 To numstns
                If Not (ValuesArray(ctr) >= missingvalue_from And ValuesArray(ctr) <= missingvalue_to) Then
                    ReDim Preserve allvals(numunmaskedpts + 1)
                    ReDim Preserve vals_vect(numunmaskedpts + 1)
                    allvals(numunmaskedpts + 1) = ValuesArray(numunmaskedpts + 1)
                    numunmaskedpts = numunmaskedpts + 1 'used for sizing other arrays 
                    ReDim Preserve stationnumbers(numunmaskedpts)
                    stationnumbers(numunmaskedpts) = ctr
                    ReDim Preserve unmaskedstnnames(numunmaskedpts)
                    unmaskedstnnames(numunmaskedpts) = stnnames(ctr)
                    ' ReDim Preserve may only resize the last dimension of a 2D array, which is
                    ' why stations run along the second index.
                    ReDim Preserve stationnames(2, numunmaskedpts)
                    stationnames(1, numunmaskedpts) = stnnames(ctr)
                    stationnames(2, numunmaskedpts) = ValuesArray(ctr)
                End If
            Next

            'Now write out the shapefile
            Dim newstringarr(2) As String
            Dim statspts As gisTypes.VectorMapSet
            Dim ul, lr As gisTypes.MapPoint

            newstringarr(1) = "Name"
            newstringarr(2) = "Station"
            ' xyzarr and stationnames take the same stations in the same order from the same
            ' missing-value filter.
            MapIO.xyz_to_mapset(xyzarr, statspts)

            statspts.MapDataTable = MapIO.ReadDataTables.ReadColRowArrayToDataTable(stationnames, newstringarr, False)

            'more validation
            ul.X = Double.MaxValue
            ' The bounding box starts inverted (ul.X largest, lr.X smallest, ul.Y most negative)
            ' so the first point sets every edge; with no features these extremes remain.
            ul.Y = Double.MinValue
            lr.X = Double.MinValue
            lr.Y = Double.MaxValue

            For n As Integer = 1 To statspts.NumFeatures
                If statspts.FeatureVertices(1, n) < ul.X Then ul.X = statspts.FeatureVertices(1, n)
                If statspts.FeatureVertices(2, n) > ul.Y Then ul.Y = statspts.FeatureVertices(2, n)

                If statspts.FeatureVertices(1, n) > lr.X Then lr.X = statspts.FeatureVertices(1, n)
                If statspts.FeatureVertices(2, n) < lr.Y Then lr.Y = statspts.FeatureVertices(2, n)
            Next
            statspts.MapUL.X = ul.X
            statspts.MapUL.Y = ul.Y
            statspts.MapLR.X = lr.X
            statspts.MapLR.Y = lr.Y
            ' Per-feature arrays are sized NumFeatures + 1 so features are addressed from 1,
            ' matching the loops here.
            statspts.FeatureMmax = New Double(statspts.NumFeatures) {}
            statspts.FeatureMmin = New Double(statspts.NumFeatures) {}
            statspts.FeatureZmax = New Double(statspts.NumFeatures) {}
            statspts.FeatureZmin = New Double(statspts.NumFeatures) {}
            statspts.featureNumberOfSubFeatures = New Integer(statspts.NumFeatures) {}
            statspts.featureSubFeatureIndex = New Integer(statspts.NumFeatures, 1) {}
            statspts.featureSubFeatureNumVertices = New Integer(statspts.NumFeatures, 1) {}
            For n As Integer = 1 To statspts.NumFeatures
                statspts.FeatureMmax(n) = 0 'zero because besides the point location, all the other info in the vtx array is meaningless
                statspts.FeatureMmin(n) = 0
                statspts.FeatureZmax(n) = 0
                statspts.FeatureZmin(n) = 0
                ' Each point is stored as one part starting at vertex 0, with as many vertices as
                ' the feature already reports.
                statspts.featureNumberOfSubFeatures(n) = 1
                statspts.featureSubFeatureIndex(n, 1) = 0
                statspts.featureSubFeatureNumVertices(n, 1) = statspts.featureNumberOfVertices(n)
            Next
            ' The shapefile name replaces the last four characters of statsoutputfile, e.g.
            ' "stats.csv" becomes "stats.shp"; a name shorter than four characters makes Left
            ' throw.
            statspts.MapFileName = Left(statsoutputfile, Len(statsoutputfile) - 4) & ".shp"
            MapIO.WriteShapefile(statspts, statspts.MapFileName)

        End If
    End Sub

#End Region

#Region "Interpolate at station site"

    ''' <summary>
    ''' Estimates a value at each station's grid cell from the stations around it, writing one
    ''' result per station into interpolatedstationarray at indices 1..numstns. ahdr only supplies
    ''' grid geometry, used to snap stations to cell centres and to scale the fuzz distance. A
    ''' station whose own value is missing still gets an estimate, and a station's own valid value
    ''' within maxdist takes part in its estimate.
    ''' </summary>
    Sub Interpolate_AtStation_IDW(ByRef ValuesArray() As Double, ByRef allstnsarray(,) As Double, ByVal ahdr As gisTypes.BilHeader, ByVal numstns As Integer, ByRef interpolatedstationarray() As Double, ByVal minstns As Integer, ByVal maxstns As Integer, ByVal maxdist As Double, ByVal fuzz_factor As Single, ByVal pow_wt As Single, ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer)
        'SIMPLE ONLY COMPUTES WEIGHTED AVERAGE. NO OTHER RESIDUAL SOLVING TECHNIQUE IS USED TO ADJUST THE AVERAGE FOR THE LOCATION
        Dim sumn, sumd As Double
        Dim ctr, ctr2, ctr3, p1, maxstns_index, halfdist As Integer
        Dim cdistn As Object
        Dim maxstns_dist, distance, xstnpt, ystnpt As Double
        Dim mncol, mnrow As Double
        Dim intx, inty As Integer
        ' sn holds up to maxstns candidates in rows 1..maxstns: column 1 longitude, 2 latitude, 3
        ' value, 4 distance in km.
        Dim sn(maxstns, 4), sd(maxstns, 4) As Double

        Console.Write("Interpolating: ")

        Dim xgeo, ygeo, xgeo1, ygeo1 As Double
        ' The fuzz distance is measured around the middle of the grid: the great-circle distance
        ' in km (spherical law of cosines, earth radius 6370.997) from the centre point to a point
        ' one cell further along both axes, scaled by fuzz_factor.
        xgeo = ahdr.ulxmap + ahdr.ncols * ahdr.xdim / 2
        ygeo = ahdr.ulymap - ahdr.nrows * ahdr.ydim / 2
        xgeo1 = xgeo + ahdr.xdim
        ygeo1 = ygeo + ahdr.ydim
        ' Adding this to every distance smooths the weights near a station; e.g. a 0.1 degree cell
        ' near the equator gives about 15.7 km, so fuzz_factor 0.5 adds about 7.9 km.
        Dim fuzz_factortmp As Double = Math.Acos(Math.Sin(ygeo * 0.017453292519943295) * Math.Sin(ygeo1 * 0.017453292519943295) + Math.Cos(ygeo * 0.017453292519943295) * Math.Cos(ygeo1 * 0.017453292519943295) * Math.Cos((xgeo1 - xgeo) * 0.017453292519943295)) * 6370.997 * fuzz_factor

        ' Index 0 stays unused; station ctr writes slot ctr.
        ReDim interpolatedstationarray(numstns)

        ' Candidates are reset for every target station because sn is reused across the outer
        ' loop.
        For ctr = 1 To numstns
            For ctr2 = 1 To maxstns
                For ctr3 = 1 To 4
                    sn(ctr2, ctr3) = 0
                    sd(ctr2, ctr3) = 0
                Next
            Next

            p1 = 0
            'FOR EACH STATION IN THE INPUT LIST
            'FIND IF IT IS LESS THAN THE MAX DISTANCE AND SOME OF THE STATIONS ARE LESS THAN THE MINIMUM DISTANCE AWAY
            intx = Math.Floor((allstnsarray(ctr, 1) - ahdr.ulxmap) / ahdr.xdim)
            inty = Math.Floor((ahdr.ulymap - allstnsarray(ctr, 2)) / ahdr.ydim)
            ' mncol/mnrow are the centre of the cell found by the floor divisions above; e.g.
            ' ulxmap -10, xdim 0.5 and longitude -8.7 give intx = floor(2.6) = 2 and mncol = -10 +
            ' 1 + 0.25 = -8.75.
            mncol = ahdr.ulxmap + intx * ahdr.xdim + ahdr.xdim / 2 'center of lon/col
            mnrow = ahdr.ulymap - inty * ahdr.ydim - ahdr.ydim / 2 'center of lat/row

            For ctr2 = 1 To numstns
                ' Stations whose value lies in the inclusive missing range are neither candidates
                ' nor counted toward minstns.
                If Not (ValuesArray(ctr2) >= missingvalue_from And ValuesArray(ctr2) <= missingvalue_to) Then
                    xstnpt = allstnsarray(ctr2, 1)
                    ystnpt = allstnsarray(ctr2, 2)
                    ' Cosine of the central angle between the cell centre and the candidate;
                    ' rounding can push it slightly above 1, where Acos would return NaN, hence
                    ' the clamp below.
                    cdistn = Math.Sin(mnrow * 0.017453292519943295) * Math.Sin(ystnpt * 0.017453292519943295) + Math.Cos(mnrow * 0.017453292519943295) * Math.Cos(ystnpt * 0.017453292519943295) * Math.Cos((xstnpt - mncol) * 0.017453292519943295)
                    If (cdistn > 1) Then
                        cdistn = 1
                    End If
                    distance = Math.Acos(cdistn) * 6370.997
                    If distance <= maxdist Then
                        ' Until maxstns are held, every station within maxdist is added; once the
                        ' list is full, halfdist remembers the slot of the farthest one.
                        If p1 < maxstns Then 'DETERMINING THE N CLOSEST STATIONS
                            p1 = p1 + 1
                            sn(p1, 1) = xstnpt
                            sn(p1, 2) = ystnpt
                            sn(p1, 3) = ValuesArray(ctr2)

                            ' A zero distance becomes 0.1 km so the inverse weight stays finite
                            ' even when the fuzz distance is zero.
                            If distance = 0 Then
                                distance = 0.1
                            End If
                            sn(p1, 4) = distance
                            If p1 = maxstns Then
                                'FIND THE MAX DISTANCE STATION
                                maxstns_dist = 0
                                For maxstns_index = 1 To p1
                                    If sn(maxstns_index, 4) > maxstns_dist Then
                                        maxstns_dist = sn(maxstns_index, 4)
                                        halfdist = maxstns_index
                                    End If
                                Next
                            End If
                        Else
                            'COMPARING THE NEXT STATION DISTANCE TO SEE IF IT IS LESS THAN THE MINIMUM DISTANCE
                            If p1 >= maxstns Then
                                ' A full list only changes when the new station is strictly closer
                                ' than the current farthest; it takes that slot and the farthest
                                ' is searched again, so on equal distances the station scanned
                                ' earlier stays.
                                If distance < maxstns_dist Then
                                    sn(halfdist, 1) = xstnpt
                                    sn(halfdist, 2) = ystnpt
                                    sn(halfdist, 3) = ValuesArray(ctr2)
                                    If distance = 0 Then
                                        distance = 0.1
                                    End If
                                    sn(halfdist, 4) = distance
                                    'FIND THE MAX DISTANCE STATION
                                    maxstns_dist = 0
                                    For maxstns_index = 1 To p1
                                        If sn(maxstns_index, 4) > maxstns_dist Then
                                            maxstns_dist = sn(maxstns_index, 4)
                                            halfdist = maxstns_index
                                        End If
                                    Next
                                End If
                            End If
                        End If 'IF MAX STATIONS CHECK FALSE
                    End If ' IF MAX DISTANCE CHECK FALSE
                End If

            Next ctr2 'numstns
            'COMPUTING the weighted (by inverse distance) average 
            sumn = 0
            sumd = 0
            ' Inverse-distance weighting: value = sum(v/(d+f)^p) / sum(1/(d+f)^p); e.g. values 10
            ' and 20 at 1 and 3 km with f = 0 and p = 2 give weights 1 and 1/9, so (10 + 20/9) /
            ' (10/9) = 11.
            If p1 >= minstns Then
                For ctr2 = 1 To p1
                    sumd = sumd + (1 / (sn(ctr2, 4) + fuzz_factortmp) ^ pow_wt)
                    sumn = sumn + (sn(ctr2, 3) / (sn(ctr2, 4) + fuzz_factortmp) ^ pow_wt)
                Next
                ' With minstns 0 and no candidates both sums stay 0 and the division yields NaN.
                interpolatedstationarray(ctr) = sumn / sumd
            ElseIf p1 < minstns Then
                interpolatedstationarray(ctr) = missingvalue_from
                'not enough stations to make a reasonable interp.--the value is set to the missing value flag
            End If
        Next 'ctr = NUMSTNS
    End Sub

    ''' <summary>
    ''' Same search and weighting as Interpolate_AtStation_IDW, but results are kept per distinct
    ''' grid cell: stations snapping to the same cell centre produce one entry, holding the estimate
    ''' of the first such station. Output arrays are 1-based and grow by one entry per new cell: the
    ''' value, the number of stations averaged (in interpolatedstationpixelcount) and the
    ''' cell-centre longitude and latitude.
    ''' </summary>
    Sub Interpolate_AtUniqueStation_IDW_and_return_stats(ByRef ValuesArray() As Double, ByRef allstnsarray(,) As Double, ByVal ahdr As gisTypes.BilHeader, ByVal numstns As Integer, ByRef interpolateduniquestationarray() As Double, ByVal minstns As Integer, ByVal maxstns As Integer, ByVal maxdist As Double, ByVal fuzz_factor As Single, ByVal pow_wt As Single, ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer, ByRef interpolatedstationpixelcount() As Integer, ByRef interpolatedlatlong(,) As Double)
        'SIMPLE ONLY COMPUTES WEIGHTED AVERAGE. NO OTHER RESIDUAL SOLVING TECHNIQUE IS USED TO ADJUST THE AVERAGE FOR THE LOCATION
        Dim sumn, sumd As Double
        Dim ctr, ctr2, ctr3, p1, maxstns_index, halfdist As Integer
        Dim cdistn As Object
        Dim maxstns_dist, distance, xstnpt, ystnpt As Double
        Dim mncol, mnrow As Double
        Dim intx, inty As Integer
        Dim sn(maxstns, 4), sd(maxstns, 4) As Double

        Console.Write("Interpolating: ")

        Dim currvalue As Double
        Dim xgeo, ygeo, xgeo1, ygeo1 As Double
        xgeo = ahdr.ulxmap + ahdr.ncols * ahdr.xdim / 2
        ygeo = ahdr.ulymap - ahdr.nrows * ahdr.ydim / 2
        xgeo1 = xgeo + ahdr.xdim
        ygeo1 = ygeo + ahdr.ydim
        ' Same fuzz distance in km as in Interpolate_AtStation_IDW.
        Dim fuzz_factortmp As Double = Math.Acos(Math.Sin(ygeo * 0.017453292519943295) * Math.Sin(ygeo1 * 0.017453292519943295) + Math.Cos(ygeo * 0.017453292519943295) * Math.Cos(ygeo1 * 0.017453292519943295) * Math.Cos((xgeo1 - xgeo) * 0.017453292519943295)) * 6370.997 * fuzz_factor
        Dim interpolatedvaluearray() As Double
        Dim numsites As Integer = 0
        ' interpolatedvaluearray starts with only index 0 and grows as new cells are found.
        ReDim interpolatedvaluearray(0)
        ' This allocation only survives when numstns is below 1; otherwise the assignment at the
        ' end of each pass replaces it.
        ReDim interpolateduniquestationarray(numstns)

        For ctr = 1 To numstns
            For ctr2 = 1 To maxstns
                For ctr3 = 1 To 4
                    sn(ctr2, ctr3) = 0
                    sd(ctr2, ctr3) = 0
                Next
            Next

            p1 = 0

            'FOR EACH STATION IN THE INPUT LIST
            'FIND IF IT IS LESS THAN THE MAX DISTANCE AND SOME OF THE STATIONS ARE LESS THAN THE MINIMUM DISTANCE AWAY
            intx = Math.Floor((allstnsarray(ctr, 1) - ahdr.ulxmap) / ahdr.xdim)
            inty = Math.Floor((ahdr.ulymap - allstnsarray(ctr, 2)) / ahdr.ydim)
            ' This cell centre is also the key used below to detect stations sharing a cell.
            mncol = ahdr.ulxmap + intx * ahdr.xdim + ahdr.xdim / 2 'center of lon/col
            mnrow = ahdr.ulymap - inty * ahdr.ydim - ahdr.ydim / 2 'center of lat/row

            ' Candidate search identical to Interpolate_AtStation_IDW: the nearest maxstns valid
            ' stations within maxdist, zero distances raised to 0.1 km.
            For ctr2 = 1 To numstns
                If Not (ValuesArray(ctr2) >= missingvalue_from And ValuesArray(ctr2) <= missingvalue_to) Then
                    xstnpt = allstnsarray(ctr2, 1)
                    ystnpt = allstnsarray(ctr2, 2)
                    cdistn = Math.Sin(mnrow * 0.017453292519943295) * Math.Sin(ystnpt * 0.017453292519943295) + Math.Cos(mnrow * 0.017453292519943295) * Math.Cos(ystnpt * 0.017453292519943295) * Math.Cos((xstnpt - mncol) * 0.017453292519943295)
                    If (cdistn > 1) Then
                        cdistn = 1
                    End If
                    distance = Math.Acos(cdistn) * 6370.997
                    If distance <= maxdist Then
                        If p1 < maxstns Then 'DETERMINING THE N CLOSEST STATIONS
                            p1 = p1 + 1
                            sn(p1, 1) = xstnpt
                            sn(p1, 2) = ystnpt
                            sn(p1, 3) = ValuesArray(ctr2)

                            If distance = 0 Then
                                distance = 0.1
                            End If
                            sn(p1, 4) = distance
                            If p1 = maxstns Then
                                'FIND THE MAX DISTANCE STATION
                                maxstns_dist = 0
                                For maxstns_index = 1 To p1
                                    If sn(maxstns_index, 4) > maxstns_dist Then
                                        maxstns_dist = sn(maxstns_index, 4)
                                        halfdist = maxstns_index
                                    End If
                                Next
                            End If
                        Else
                            'COMPARING THE NEXT STATION DISTANCE TO SEE IF IT IS LESS THAN THE MINIMUM DISTANCE
                            If p1 >= maxstns Then
                                If distance < maxstns_dist Then
                                    sn(halfdist, 1) = xstnpt
                                    sn(halfdist, 2) = ystnpt
                                    sn(halfdist, 3) = ValuesArray(ctr2)
                                    If distance = 0 Then
                                        distance = 0.1
                                    End If
                                    sn(halfdist, 4) = distance
                                    'FIND THE MAX DISTANCE STATION
                                    maxstns_dist = 0
                                    For maxstns_index = 1 To p1
                                        If sn(maxstns_index, 4) > maxstns_dist Then
                                            maxstns_dist = sn(maxstns_index, 4)
                                            halfdist = maxstns_index
                                        End If
                                    Next
                                End If
                            End If
                        End If 'IF MAX STATIONS CHECK FALSE
                    End If ' IF MAX DISTANCE CHECK FALSE
                End If

            Next ctr2 'numstns
            'COMPUTING the weighted (by inverse distance) average 
            sumn = 0
            sumd = 0
            ' A station with fewer than minstns candidates adds no entry here, unlike
            ' Interpolate_AtStation_IDW, which stores the missing flag.
            If p1 >= minstns Then
                For ctr2 = 1 To p1
                    sumd = sumd + (1 / (sn(ctr2, 4) + fuzz_factortmp) ^ pow_wt)
                    sumn = sumn + (sn(ctr2, 3) / (sn(ctr2, 4) + fuzz_factortmp) ^ pow_wt)
                Next
                currvalue = sumn / sumd
                'now write to new stations array too
                If numsites = 0 Then
                    numsites = numsites + 1
                    ReDim Preserve interpolatedstationpixelcount(numsites)
                    ReDim Preserve interpolatedvaluearray(numsites)
                    ReDim Preserve interpolatedlatlong(2, numsites)
                    interpolatedstationpixelcount(numsites) = p1
                    interpolatedvaluearray(numsites) = currvalue
                    interpolatedlatlong(1, numsites) = mncol
                    interpolatedlatlong(2, numsites) = mnrow
                Else
                    ' notadupe becomes True when a stored site has exactly the same cell centre,
                    ' and a site is appended only when no match is found; exact Double equality
                    ' holds for stations in one cell since both centres come from identical
                    ' arithmetic.
                    Dim notadupe As Boolean = False
                    For ctr3 = 1 To interpolatedstationpixelcount.GetUpperBound(0)
                        If mncol = interpolatedlatlong(1, ctr3) And mnrow = interpolatedlatlong(2, ctr3) Then
                            notadupe = True
                            Exit For
                        End If
                    Next
                    If Not notadupe Then
                        numsites = numsites + 1
                        ' ReDim Preserve can only resize the last dimension, so
                        ' interpolatedlatlong keeps longitude and latitude in rows 1 and 2 and
                        ' sites along the second index.
                        ReDim Preserve interpolatedstationpixelcount(numsites)
                        ReDim Preserve interpolatedvaluearray(numsites)
                        ReDim Preserve interpolatedlatlong(2, numsites)
                        interpolatedstationpixelcount(numsites) = p1
                        interpolatedvaluearray(numsites) = currvalue
                        interpolatedlatlong(1, numsites) = mncol
                        interpolatedlatlong(2, numsites) = mnrow
                    End If
                End If
            End If
            ' The output parameter then refers to the same array as interpolatedvaluearray, so
            ' after the last pass it holds one value per unique cell at indices 1..numsites.
            interpolateduniquestationarray = interpolatedvaluearray
        Next 'ctr = NUMSTNS
    End Sub


#End Region

End Class
