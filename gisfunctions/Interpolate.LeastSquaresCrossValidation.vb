Imports System.IO
Imports System.Math
Imports System.Runtime.InteropServices
Imports gisfunctions.mapio
Imports gisfunctions.gisTypes
Partial Public Class Interpolate
#Region " Co-Interpolate by least squares "


    ''' <summary>
    ''' Interpolates a BIL image from station data. Where the BIL has missing values, or where the value about 1, the points are used as stations to give values to the other cells.
    ''' </summary>
    ''' <param name="interpolatedarray">Variable in which to place the interpolated array</param>
    ''' <param name="bgfile">Background file</param>
    ''' <param name="ahdr">Background file BIL header</param>
    ''' <param name="minstns">Minimum number of stations to run interpolation (can also be 1)</param>
    ''' <param name="maxstns">Maximum number of stations to use in the equation (will use the nearest maxstns number of stations)</param>
    ''' <param name="maxdist">Maximum distance to use a station in the calculation (in km)</param>
    ''' <param name="numstns">Total number of stations entered</param>
    ''' <param name="stnnames">Name for each station</param>
    ''' <param name="allstnsarray">All stations idendifier, latitude and longitude</param>
    ''' <param name="StationValuesArray">The value to be interpolated from each station. For co-interpolation if bgfile<>"" then this is the list of ratio values at the stations to be interpolated from.</param>
    ''' <param name="crossvalarray">Array holding cross-validation results</param>
    ''' <param name="stncrossvalarray">Array holding cross-validation results</param>
    ''' <param name="stngridarray">Array holding actual station values and values in map at those locations</param>
    ''' <param name="outputstatsfile">Location to put outputstats file</param>
    ''' <param name="outputallstatsfile"></param>
    ''' <param name="appendtoexistingfile"></param>
    ''' <param name="missingvalue_from">What is to be read as a missing value (from)</param>
    ''' <param name="missingvalue_to">What is to be read as a missing value (to)</param>
    ''' <param name="minlong"></param>
    ''' <param name="maxlong"></param>
    ''' <param name="minlat"></param>
    ''' <param name="maxlat"></param>
    ''' <param name="outpixelsize"></param>
    ''' <param name="pow_weight"></param>
    ''' <remarks>Also does a cross-validation - compare to Crossval_Weightandinterp_stations and can fairly easily be combined</remarks>
    Public Sub CointerpolateByLeastsquares_Old(ByRef interpolatedarray() As Int16, ByVal bgfile As String, ByRef ahdr As BilHeader, ByVal minstns As Integer, ByVal maxstns As Integer, ByVal maxdist As Double, ByVal numstns As Integer, ByVal stnnames() As String, ByVal allstnsarray As Double(,), ByRef StationValuesArray() As Double, ByRef crossvalarray(,) As Double, ByRef stncrossvalarray(,) As Double, ByRef stngridarray(,) As Double, ByVal outputstatsfile As String, ByVal outputallstatsfile As String, ByVal appendtoexistingfile As Boolean, ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer, Optional ByVal minlong As Double = -9999, Optional ByVal maxlong As Double = -9999, Optional ByVal minlat As Double = -9999, Optional ByVal maxlat As Double = -9999, Optional ByVal outpixelsize As Double = -9999, Optional ByVal pow_weight As Double = 2.0)

        ' Degrees to radians (pi / 180).
        Const RAD As Double = 0.017453292519943295

        '#Create a Header file from the bouding coordinates given
        If (minlong <> -9999 And maxlong <> -9999 And minlat <> -9999 And maxlat <> -9999) And (minlong <> maxlong And minlat <> maxlat) Then
            ' A pixel size of -9999 or 0 falls back to the background file's own xdim.
            If outpixelsize = -9999 Or outpixelsize = 0 Then
                outpixelsize = ReadBil_HeaderFile(bgfile).xdim
            End If
            ' Create an empty Header Object to store this info
            ahdr = ReadBil_Header_FromMapLimitsAndPixelSize(minlong, maxlat, maxlong, minlat, outpixelsize)
        Else
            ' If any bound is left at -9999, or the bounds enclose no area, the background file's
            ' own extent is used.
            ahdr = ReadBil_HeaderFile(bgfile)
        End If


        '########## Calculate Areal Interpolation Data ###############
        '#Stores all data in a new stations array so that previous arrays are not changed
        Dim stnlatlonarray(,) As Double, stnnames_inside() As String

        'First place all stations in a 1D array
        Dim vals() As Int16
        ' The background is clipped and resampled onto ahdr in row-major order, so cell (i, j)
        ' sits at i * ncols + j.
        ReadClipResampleAnyBilImageTo1DArray(bgfile, ahdr, vals, missingvalue_from, missingvalue_to, -9999)

        'Then check which stations are within the map limits and have data
        Dim numstns_inside, i As Integer
        numstns_inside = 0
        Dim mapmins As Double = ahdr.ulxmap
        Dim mapmaxs As Double = ahdr.ulymap
        ' The eastern and southern edges come from the cell counts, e.g. ulxmap 110, xdim 0.05 and
        ' 800 columns give 150.
        Dim mapmaxe As Double = ahdr.ulxmap + (ahdr.xdim * ahdr.ncols)
        Dim mapmine As Double = ahdr.ulymap - (ahdr.ydim * ahdr.nrows)
        Dim vals_int As Double()
        For i = 1 To numstns
            If allstnsarray(i, 1) >= mapmins And allstnsarray(i, 1) <= mapmaxe And allstnsarray(i, 2) >= mapmine And allstnsarray(i, 2) <= mapmaxs Then
                ' A station is kept only if it lies within the map extent, edges included, and its
                ' value falls outside the missing range.
                If StationValuesArray(i) >= missingvalue_from And StationValuesArray(i) <= missingvalue_to Then
                Else
                    numstns_inside = numstns_inside + 1
                    ' VB's ReDim Preserve can resize only the last dimension, so this array keeps
                    ' stations in its second index; index 0 is never filled and stations run from
                    ' 1 to numstns_inside.
                    ReDim Preserve stnlatlonarray(2, numstns_inside)
                    ReDim Preserve vals_int(numstns_inside)
                    ReDim Preserve stnnames_inside(numstns_inside)
                    stnlatlonarray(1, numstns_inside) = allstnsarray(i, 1)
                    stnlatlonarray(2, numstns_inside) = allstnsarray(i, 2)
                    vals_int(numstns_inside) = StationValuesArray(i)
                    stnnames_inside(numstns_inside) = stnnames(i)
                End If
            End If
        Next

        'Copy X and T values from this array into a new work array
        Dim stnlonlatarray(numstns_inside, 2) As Double
        ' This copy puts the station first, (station, lon/lat), the layout that
        ' ExtractGridValuesAtStationPoints and the cross-validation expect.
        For i = 1 To numstns_inside
            stnlonlatarray(i, 1) = stnlatlonarray(1, i)
            stnlonlatarray(i, 2) = stnlatlonarray(2, i)
        Next


        Dim linvals(numstns_inside) As Double
        Call ExtractGridValuesAtStationPoints(linvals, bgfile, New BilHeader, missingvalue_from, missingvalue_to, numstns_inside, stnlonlatarray, Nothing, Nothing, Nothing)

        ' The output raster is Int16, so the header records 16 bits.
        ahdr.nbits = 16

        Dim tempdata(5, maxstns) As Double, krigedataarr(5, maxstns) As Double
        Dim temparr() As Double, tempsweight() As Double, tempswt() As Double 'These arrays store the values to be interpolated from

        Console.Write("Interpolating: ")
        ' One Int16 per cell, zero-based, matching the indexing of vals.
        ReDim interpolatedarray(ahdr.nrows * ahdr.ncols - 1)

        Dim xdimmidon, ydimmidon, xdimmidoff, ydimmidoff, dcalc As Double
        Dim seconddegralm As Double
        xdimmidon = ahdr.ulxmap + (ahdr.ncols / 2)
        ydimmidon = ahdr.ulymap - (ahdr.nrows / 2)
        xdimmidoff = xdimmidon + ahdr.xdim
        ydimmidoff = ydimmidon + ahdr.ydim

        seconddegralm = Sin(ydimmidon * RAD) * Sin(ydimmidoff * RAD) + Cos(ydimmidon * RAD) * Cos(ydimmidoff * RAD) * Cos((xdimmidoff - xdimmidon) * RAD)
        dcalc = Acos(seconddegralm)

        Dim stndist As Double, stnpcpval As Double
        Dim stnx As Double, stny As Double, yval As Double, xval As Double

        Dim stnnum As Integer, stnmaxpos As Integer, stnmaxdist As Double
        Dim reg_stats As RegressionStats
        Dim outptarr(,) As Double
        Dim stnnamearr(,) As String

        For i = 0 To (ahdr.nrows - 1)
            ' IEEERemainder is 0 on multiples of 10, so progress is printed every tenth row.
            If IEEERemainder(i, 10) = 0 Then Console.Write(" " & i)
            For j = 0 To (ahdr.ncols - 1)

                ReDim tempdata(5, maxstns)

                For stn_i = 1 To maxstns
                    For stn_k = 1 To 4
                        tempdata(stn_k, stn_i) = 0
                    Next
                Next

                'Set up number of variables
                stnnum = 0

                ' yval holds the longitude of the cell centre and xval its latitude. For example,
                ' ulxmap 110, xdim 0.05 and j 3 give 110.175.
                yval = ahdr.ulxmap + (j * ahdr.xdim) + (ahdr.xdim / 2)
                xval = ahdr.ulymap - (i * ahdr.ydim) - (ahdr.ydim / 2)

                Dim countstns As Integer = 0, minxval As Double, maxxval As Double, minyval As Double, maxyval As Double
                'Find an approximation to the stations within range to speed things up when calculating which stations near
                minxval = yval - (maxdist / 112)
                maxxval = yval + (maxdist / 112)
                minyval = xval - (maxdist / 112)
                maxyval = xval - (maxdist / 112)

                For stn_i = 1 To numstns_inside
                    If stnlatlonarray(1, stn_i) >= minxval And stnlatlonarray(1, stn_i) <= maxxval Then
                        If stnlatlonarray(2, stn_i) >= minyval And stnlatlonarray(2, stn_i) >= minyval Then
                            countstns = countstns + 1
                            ReDim Preserve outptarr(2, countstns)
                        End If
                    End If
                Next

                For stn_i = 1 To (numstns_inside)
                    If vals_int(stn_i) >= missingvalue_from And vals_int(stn_i) <= missingvalue_to Then
                        'If there is no data at the station point then go on to the next point
                    Else
                        stnx = stnlatlonarray(1, stn_i)
                        stny = stnlatlonarray(2, stn_i)

                        seconddegralm = Sin(xval * RAD) * Sin(stny * RAD) + Cos(xval * RAD) * Cos(stny * RAD) * Cos((stnx - yval) * RAD)
                        ' Rounding can push the cosine slightly above 1, where Acos returns NaN.
                        ' Clamping makes a coincident station give distance 0.
                        If seconddegralm > 1 Then seconddegralm = 1
                        ' Spherical law of cosines on a sphere of radius 6370.997 km gives stndist
                        ' in km, matching maxdist. One degree of longitude at the equator gives
                        ' about 111.2 km.
                        stndist = Acos(seconddegralm) * 6370.997

                        If stndist <= maxdist Then
                            If stnnum < maxstns Then
                                stnnum = stnnum + 1
                                tempdata(1, stnnum) = stnx
                                tempdata(2, stnnum) = stny
                                tempdata(3, stnnum) = linvals(stn_i)
                                tempdata(4, stnnum) = vals_int(stn_i)
                                ' A station exactly at the cell centre is treated as 0.1 km away
                                ' so that 1/stndist stays finite. The check against maxdist has
                                ' already used the true distance.
                                If stndist = 0 Then stndist = 0.1
                                tempdata(5, stnnum) = stndist

                                ReDim Preserve temparr(stnnum)
                                ReDim Preserve tempsweight(stnnum)
                                ReDim Preserve tempswt(stnnum)
                                temparr(stnnum) = linvals(stn_i)
                                tempsweight(stnnum) = vals_int(stn_i)
                                ' Inverse-distance weight. With pow_weight 2, stations at 10 km
                                ' and 20 km get 0.01 and 0.0025, so the nearer counts four times
                                ' as much.
                                tempswt(stnnum) = (1 / stndist) ^ pow_weight

                                ' Once the list first reaches maxstns, the farthest entry is
                                ' located. From then on a closer station replaces it and the
                                ' farthest is searched again, so the list always holds the nearest
                                ' maxstns found so far. A station at exactly stnmaxdist does not
                                ' replace it.
                                If stnnum = maxstns Then
                                    'Store the position of the location with the largest distance
                                    stnmaxdist = 0
                                    For stn_j = 1 To stnnum
                                        If tempdata(5, stn_j) > stnmaxdist Then
                                            stnmaxdist = tempdata(5, stn_j)
                                            stnmaxpos = stn_j
                                        End If
                                    Next
                                End If
                            Else
                                If stndist < stnmaxdist Then
                                    tempdata(1, stnmaxpos) = stnx
                                    tempdata(2, stnmaxpos) = stny
                                    tempdata(3, stnmaxpos) = linvals(stn_i)
                                    tempdata(4, stnmaxpos) = vals_int(stn_i)
                                    If stndist = 0 Then stndist = 0.1
                                    tempdata(5, stnmaxpos) = stndist
                                    temparr(stnmaxpos) = linvals(stn_i)
                                    tempsweight(stnmaxpos) = vals_int(stn_i)
                                    tempswt(stnmaxpos) = (1 / stndist) ^ pow_weight

                                    stnmaxdist = 0
                                    For stn_j = 1 To stnnum
                                        If tempdata(5, stn_j) > stnmaxdist Then
                                            stnmaxdist = tempdata(5, stn_j)
                                            stnmaxpos = stn_j
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                Next

                ' The weights are normalised to sum to 1, e.g. 0.01 and 0.0025 become 0.8 and 0.2.
                ' When no station is in range, neither loop runs.
                Dim sumweight As Double = 0
                For stn_i = 1 To stnnum
                    sumweight = sumweight + tempswt(stn_i)
                Next
                For stn_i = 1 To stnnum
                    tempswt(stn_i) = tempswt(stn_i) / sumweight
                Next


                ReDim Preserve tempdata(5, stnnum)
                'Perform the interpolation
                If stnnum >= minstns Then
                    Statistics.WeightedLeastSquaresSimpleLinear(stnnum, temparr, tempsweight, tempswt, reg_stats, missingvalue_from, missingvalue_to)
                    ' A NaN or infinite slope falls back to the weighted mean of station values
                    ' instead of the fitted line.
                    If Double.IsInfinity(reg_stats.Slope) Or Double.IsNaN(reg_stats.Slope) Then
                        'in case regression is not possible, use weighted average
                        'interpolated value reflects the overall rainshadow ratio
                        Dim wmean As Double = 0
                        For stn_i = 1 To stnnum
                            ' The running total is kept as a Double and converted to Int16 once
                            ' at the end. Because the weights sum to 1, the result is a
                            ' weighted mean of the station values.
                            wmean += tempsweight(stn_i) * tempswt(stn_i)
                        Next
                        interpolatedarray(i * ahdr.ncols + j) = wmean
                    Else
                        'interpolated value reflects the overall pattern of the background image. Note that ratio may be very large when background image is near zero, but such anomalies should be picked up by the regression
                        If vals(i * ahdr.ncols + j) = -9999 Or (vals(i * ahdr.ncols + j) >= missingvalue_from And vals(i * ahdr.ncols + j) <= missingvalue_to) Then
                            interpolatedarray(i * ahdr.ncols + j) = missingvalue_from
                        Else
                            interpolatedarray(i * ahdr.ncols + j) = Max(CDbl(Int16.MinValue), Min(CDbl(Int16.MaxValue), vals(i * ahdr.ncols + j) * reg_stats.Slope + reg_stats.Intercept))
                        End If
                    End If
                Else
                    ' A cell with fewer than minstns stations within maxdist is marked with
                    ' missingvalue_from.
                    interpolatedarray(i * ahdr.ncols + j) = missingvalue_from
                End If

                'Copy array of stns used to the stngridarray and blank out the temp array
                For stn_i = 0 To stnnum
                    krigedataarr(1, stn_i) = tempdata(1, stn_i)
                    krigedataarr(2, stn_i) = tempdata(2, stn_i)
                    tempdata(1, stn_i) = 0
                    tempdata(2, stn_i) = 0
                Next
            Next
            ' Progress is updated after each full row.
            PercentDone = (i * 100) / ahdr.nrows
        Next

        ' Cross-validation runs only on stations inside the map that have data, using the same
        ' settings as the surface. ahdr is passed ByRef and is rebuilt from the same bounds inside
        ' the call.
        Call Crossvalidate_CointerpolateByLeastsquares(bgfile, ahdr, minstns, maxstns, maxdist, numstns_inside, stnlonlatarray, stnnames_inside, vals_int, crossvalarray, stncrossvalarray, outputstatsfile, outputallstatsfile, appendtoexistingfile, missingvalue_from, missingvalue_to, minlong, maxlong, minlat, maxlat, outpixelsize, pow_weight, minpermissiblevalue:=Int16.MinValue, maxpermissiblevalue:=Int16.MaxValue)

        'We should now have a points based co-interpolated surface
        'Write a shapefile for the station data
        'First create the empty array
        Dim allstninfo(,) As Double
        ReDim allstninfo(numstns_inside, 3)
        Dim vrtxArr(4, numstns_inside) As String
        Dim colNames() As String
        Dim test(numstns_inside) As Object
        ReDim stngridarray(2, numstns_inside)
        For i = 1 To (numstns_inside)
            allstninfo(i, 1) = stnlatlonarray(1, i)
            allstninfo(i, 2) = stnlatlonarray(2, i)
            allstninfo(i, 3) = vals_int(i) 'allstninfo(i, 3) = orig values, [4] = gridvals values
            test(i) = stnnames_inside(i)

            vrtxArr(1, i) = stnnames_inside(i)
            vrtxArr(2, i) = vals_int(i)
            ' crossvalarray(1, i) was filled during cross-validation with the estimate made using
            ' all stations, not the left-out one.
            vrtxArr(3, i) = crossvalarray(1, i)
            vrtxArr(4, i) = linvals(i)

            ' stngridarray row 1 holds the observed station value and row 2 the background value
            ' at that station.
            stngridarray(1, i) = vals_int(i)
            stngridarray(2, i) = linvals(i)
        Next

        ReDim colNames(4)
        colNames(1) = "Name"
        colNames(2) = "Station"
        colNames(3) = "InterpStn"
        colNames(4) = "Grid"
        Dim stngridmapset As VectorMapSet

        Call xyz_to_mapset(allstninfo, stngridmapset)
        stngridmapset.MapDataTable = ReadDataTables.ReadColRowArrayToDataTable(vrtxArr, colNames, False)

        'Recalculate the bounding coordinates for the map
        Dim MapUL As MapPoint, MapLR As MapPoint
        ' The bounds start at opposite extremes so the first feature sets them. In .NET,
        ' Double.MinValue is the most negative double.
        MapUL.X = Double.MaxValue : MapUL.Y = Double.MinValue
        MapLR.X = Double.MinValue : MapLR.Y = Double.MaxValue
        For i = 1 To stngridmapset.NumFeatures
            If stngridmapset.FeatureVertices(1, i) < MapUL.X Then MapUL.X = stngridmapset.FeatureVertices(1, i)
            If stngridmapset.FeatureVertices(2, i) > MapUL.Y Then MapUL.Y = stngridmapset.FeatureVertices(2, i)
            If stngridmapset.FeatureVertices(1, i) > MapLR.X Then MapLR.X = stngridmapset.FeatureVertices(1, i)
            If stngridmapset.FeatureVertices(2, i) < MapLR.Y Then MapLR.Y = stngridmapset.FeatureVertices(2, i)
        Next
        stngridmapset.MapUL.X = MapUL.X : stngridmapset.MapUL.Y = MapUL.Y
        stngridmapset.MapLR.X = MapLR.X : stngridmapset.MapLR.Y = MapLR.Y

        ReDim stngridmapset.FeatureMmax(stngridmapset.NumFeatures)
        ReDim stngridmapset.FeatureMmin(stngridmapset.NumFeatures)
        ReDim stngridmapset.FeatureZmax(stngridmapset.NumFeatures)
        ReDim stngridmapset.FeatureZmin(stngridmapset.NumFeatures)
        ReDim stngridmapset.featureNumberOfSubFeatures(stngridmapset.NumFeatures)
        ReDim stngridmapset.featureSubFeatureIndex(stngridmapset.NumFeatures, 1)
        ReDim stngridmapset.featureSubFeatureNumVertices(stngridmapset.NumFeatures, 1)

        ' Each station becomes a single point sub-feature starting at vertex 0, with M and Z set
        ' to zero.
        For i = 1 To stngridmapset.NumFeatures
            stngridmapset.FeatureMmax(i) = 0
            stngridmapset.FeatureMmin(i) = 0
            stngridmapset.FeatureZmax(i) = 0
            stngridmapset.FeatureZmin(i) = 0
            stngridmapset.featureNumberOfSubFeatures(i) = 1
            stngridmapset.featureSubFeatureIndex(i, 1) = 0
            stngridmapset.featureSubFeatureNumVertices(i, 1) = stngridmapset.featureNumberOfVertices(i)
        Next

        'Save the station data to a file
        stngridmapset.MapFileName = Left(outputstatsfile, Len(outputstatsfile) - 4) & ".shp"
        ' The shapefile name replaces the last four characters of outputstatsfile, e.g. stats.csv
        ' becomes stats.shp. A name shorter than four characters makes Left throw.
        Call WriteShapefile(stngridmapset, stngridmapset.MapFileName)

        Console.WriteLine() : Console.WriteLine("Interpolation Done")

    End Sub

    ''' <summary>
    ''' Cross validation for the Interpolates a BIL image from station data. Where the BIL has missing values, or where the value about 1, the points are used as stations to give values to the other cells.
    ''' </summary>
    ''' <param name="bgfile">Background file</param>
    ''' <param name="ahdr">Background file BIL header</param>
    ''' <param name="minstns">Minimum number of stations to run interpolation (can also be 1)</param>
    ''' <param name="maxstns">Maximum number of stations to use in the equation (will use the nearest maxstns number of stations)</param>
    ''' <param name="maxdist">Maximum distance to use a station in the calculation (in km)</param>
    ''' <param name="numstns">Total number of stations entered</param>
    ''' <param name="allstnsarray">All stations idendifier, latitude and longitude</param>
    ''' <param name="stnnames">Name of each station for outputting stats</param>
    ''' <param name="StationValuesArray">The value to be interpolated from each station.</param>
    ''' <param name="crossvalarray">Array holding cross-validation results</param>
    ''' <param name="stncrossvalarray">Array holding cross-validation results</param>
    ''' <param name="outputfile">Location to put outputstats file</param>
    ''' <param name="outputallstatsfile"></param>
    ''' <param name="appendtoexistingfile"></param>
    ''' <param name="missingvalue_from">What is to be read as a missing value (from)</param>
    ''' <param name="missingvalue_to">What is to be read as a missing value (to)</param>
    ''' <param name="minlong"></param>
    ''' <param name="maxlong"></param>
    ''' <param name="minlat"></param>
    ''' <param name="maxlat"></param>
    ''' <param name="outpixelsize"></param>
    ''' <param name="pow_weight"></param>
    ''' <remarks>Does interpolate by removing one at a time cross validation to test interpolation results. Compare to CointerpolateByLeastsquares_Old and can fairly easily be combined</remarks>
    Public Sub Crossvalidate_CointerpolateByLeastsquares(ByVal bgfile As String, ByRef ahdr As BilHeader, ByVal minstns As Integer, ByVal maxstns As Integer, ByVal maxdist As Double, ByVal numstns As Integer, ByRef allstnsarray(,) As Double, ByVal stnnames() As String, ByRef StationValuesArray() As Double, ByRef crossvalarray(,) As Double, ByRef stncrossvalarray(,) As Double, ByVal outputfile As String, ByVal outputallstatsfile As String, ByVal appendtoexistingfile As Boolean, ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer, Optional ByVal minlong As Double = -9999, Optional ByVal maxlong As Double = -9999, Optional ByVal minlat As Double = -9999, Optional ByVal maxlat As Double = -9999, Optional ByVal outpixelsize As Double = -9999, Optional ByVal pow_weight As Double = 2.0, Optional ByVal minpermissiblevalue As Integer = Int16.MinValue, Optional ByVal maxpermissiblevalue As Integer = 32767, Optional ByVal maxeffectivedist As Integer = 0, Optional ByVal minCrossValDist As Double = 30)

        Const RAD As Double = 0.017453292519943295

        '#Create a Header file from the bouding coordinates given
        If (minlong <> -9999 And maxlong <> -9999 And minlat <> -9999 And maxlat <> -9999) And (minlong <> maxlong And minlat <> maxlat) Then
            If outpixelsize = -9999 Or outpixelsize = 0 Then
                outpixelsize = ReadBil_HeaderFile(bgfile).xdim
            End If
            ' Create an empty Header Object to store this info
            ahdr = ReadBil_Header_FromMapLimitsAndPixelSize(minlong, maxlat, maxlong, minlat, outpixelsize)
        Else
            ahdr = ReadBil_HeaderFile(bgfile)
        End If


        Dim linvals(numstns) As Double
        Call ExtractGridValuesAtStationPoints(linvals, bgfile, New BilHeader, missingvalue_from, missingvalue_to, numstns, allstnsarray, Nothing, Nothing, Nothing)
        Dim vals() As Int16
        ReadClipResampleAnyBilImageTo1DArray(bgfile, ahdr, vals, missingvalue_from, missingvalue_to, -9999)

        ahdr.nbits = 16

        Dim tempdata(5, maxstns) As Double, krigedata(5, maxstns) As Double
        Dim temparr() As Double, tempsweight() As Double, tempswt() As Double 'These arrays store the values to be interpolated from

        Console.Write("Interpolating: ")

        Dim xdimmidon, ydimmidon, xdimmidoff, ydimmidoff, dcalc As Double
        Dim seconddegralm As Double
        xdimmidon = ahdr.ulxmap + (ahdr.ncols / 2)
        ydimmidon = ahdr.ulymap - (ahdr.nrows / 2)
        xdimmidoff = xdimmidon + ahdr.xdim
        ydimmidoff = ydimmidon + ahdr.ydim
        seconddegralm = Sin(ydimmidon * RAD) * Sin(ydimmidoff * RAD) + Cos(ydimmidon * RAD) * Cos(ydimmidoff * RAD) * Cos((xdimmidoff - xdimmidon) * RAD)
        dcalc = Acos(seconddegralm)

        Dim stndist As Double, stnpcpval As Double

        Dim stnx As Double, stny As Double, yval As Double, xval As Double

        Dim stnnum As Integer, stnmaxpos As Integer, stnmaxdist As Double
        Dim tmpinterpstation_values(numstns) As Double

        'Start by interpolating without removing any stations anything less than minstns can be set as missing data 
        'we are trying to estimate the data value at this point, ignoring the data already there
        For stnorigonal = 1 To numstns
            ' A station whose background value is missing gets no estimate and keeps
            ' missingvalue_from in its result.
            If linvals(stnorigonal) >= missingvalue_from And linvals(stnorigonal) <= missingvalue_to Then
                'If there is no data at the station point then go on to the next point
                tmpinterpstation_values(stnorigonal) = missingvalue_from
            Else

                'First create a mini array with the value at the station in question removed
                'This will be reduced the station array used to calculate the other distances, 
                Dim tmp_stnlatlonarray(2, numstns - 1) As Double, tmpcrossvalarray(numstns - 1) As Double, tmpcrossvalarray2(numstns - 1) As Double

                ' The leave-one-out copies shift later stations down one place, so index stn_i
                ' here is not the same station as stn_i in allstnsarray.
                Dim tmpcrossvalnum As Integer = 0
                For stn_i = 1 To numstns  'loop through all stations
                    If stn_i <> stnorigonal Then 'Skip the original station
                        tmpcrossvalnum = tmpcrossvalnum + 1 'Increment the number of stations
                        tmp_stnlatlonarray(1, tmpcrossvalnum) = allstnsarray(stn_i, 1)
                        tmp_stnlatlonarray(2, tmpcrossvalnum) = allstnsarray(stn_i, 2)
                        tmpcrossvalarray(tmpcrossvalnum) = StationValuesArray(stn_i) 'stn value
                        tmpcrossvalarray2(tmpcrossvalnum) = linvals(stn_i)  ' Grid values at stn point
                    End If
                Next

                'Interpolate from the Background Onto the points
                If IEEERemainder(stnorigonal, 10) = 0 Then Console.Write(" " & stnorigonal)

                ' The neighbour table is cleared for each left-out station. stnmaxpos is used only
                ' after the table has refilled to maxstns.
                ReDim tempdata(5, maxstns)
                For stn_i = 1 To maxstns
                    For stn_k = 1 To 4
                        tempdata(stn_k, stn_i) = 0
                    Next
                Next

                stnnum = 0

                'Find raster cell the stn is  in and the initial TL raster location to start from
                Dim tmp_stncol_int As Integer = Math.Floor((allstnsarray(stnorigonal, 1) - ahdr.ulxmap) / ahdr.xdim)
                ' Math.Floor gives the cell holding the station, e.g. lon 110.12 with ulxmap 110
                ' and xdim 0.05 gives column 2, origin 110.10 and centre 110.125.
                Dim tmp_stnrow_int As Integer = Math.Floor((ahdr.ulymap - allstnsarray(stnorigonal, 2)) / ahdr.ydim)
                Dim tmp_x_raster_origin = ahdr.ulxmap + (tmp_stncol_int * ahdr.xdim)
                Dim tmp_y_raster_origin = ahdr.ulymap - (tmp_stnrow_int * ahdr.ydim)
                Dim tmp_xval_raster_centre As Double = tmp_x_raster_origin + ahdr.xdim / 2
                Dim tmp_yval_raster_centre As Double = tmp_y_raster_origin - ahdr.ydim / 2

                Dim tmp_xval_station = allstnsarray(stnorigonal, 1)
                Dim tmp_yval_station = allstnsarray(stnorigonal, 2)

                'Loop through stations and perform interpolation
                For stn_i = 1 To numstns - 1

                    If tmpcrossvalarray(stn_i) >= missingvalue_from And tmpcrossvalarray(stn_i) <= missingvalue_to Then
                        'If there is no data at the station point then go on to the next point
                    Else
                        stnx = tmp_stnlatlonarray(1, stn_i)
                        stny = tmp_stnlatlonarray(2, stn_i)

                        'We know that stndist to the station's grid location is <1/2 stn's spacing to remove some of these calculations we can do a rasterised calc
                        seconddegralm = Sin(tmp_yval_raster_centre * RAD) * Sin(stny * RAD) + Cos(tmp_yval_raster_centre * RAD) * Cos(stny * RAD) * Cos((stnx - tmp_xval_raster_centre) * RAD)
                        ' Distance is measured from the centre of the raster cell that holds the
                        ' left-out station, not from the station itself. It can therefore differ
                        ' by up to half a cell diagonal.
                        If seconddegralm > 1 Then seconddegralm = 1
                        stndist = Acos(seconddegralm) * 6370.997

                        'We know what the value should be at the originating station and we know where the staion in question should be, hence we know what value to assign to this station at the gridded locaiton
                        ' We know what the raser grid cell value should be from the back ground image, but we do not know where this is in the point location

                        If stndist <= maxdist And stndist >= minCrossValDist Then
                            ' Neighbours nearer than minCrossValDist km (30 by default) are
                            ' skipped as well as those beyond maxdist. The 0.1 km substitute below
                            ' is therefore reached only when minCrossValDist is zero or negative.
                            If stnnum < maxstns Then
                                stnnum = stnnum + 1
                                'The information required to be held is the x and y locaitons of all the stations, the distance of the interpolated value to these stations and the associated values at those stations
                                tempdata(1, stnnum) = stnx
                                tempdata(2, stnnum) = stny
                                tempdata(3, stnnum) = tmpcrossvalarray2(stn_i)
                                tempdata(4, stnnum) = tmpcrossvalarray(stn_i)
                                If stndist = 0 Then stndist = 0.1
                                tempdata(5, stnnum) = stndist

                                ReDim Preserve temparr(stnnum)
                                ReDim Preserve tempsweight(stnnum)
                                ReDim Preserve tempswt(stnnum)
                                temparr(stnnum) = tmpcrossvalarray2(stn_i)
                                tempsweight(stnnum) = tmpcrossvalarray(stn_i)
                                tempswt(stnnum) = (1 / stndist) ^ pow_weight

                                If stnnum = maxstns Then
                                    'Store the position of the location with the largest distance
                                    'Keep track of where the farthest point in the kriginng is
                                    stnmaxdist = 0
                                    For stn_j = 1 To stnnum
                                        If tempdata(5, stn_j) > stnmaxdist Then
                                            stnmaxdist = tempdata(5, stn_j)
                                            stnmaxpos = stn_j
                                        End If
                                    Next
                                End If
                            Else
                                If stndist < stnmaxdist Then
                                    tempdata(1, stnmaxpos) = stnx
                                    tempdata(2, stnmaxpos) = stny
                                    tempdata(3, stnmaxpos) = tmpcrossvalarray2(stn_i)
                                    tempdata(4, stnmaxpos) = tmpcrossvalarray(stn_i)
                                    If stndist = 0 Then stndist = 0.1
                                    tempdata(5, stnmaxpos) = stndist
                                    temparr(stnmaxpos) = tmpcrossvalarray2(stn_i)
                                    tempsweight(stnmaxpos) = tmpcrossvalarray(stn_i)
                                    tempswt(stnmaxpos) = (1 / stndist) ^ pow_weight

                                    stnmaxdist = 0
                                    For stn_j = 1 To stnnum
                                        If tempdata(5, stn_j) > stnmaxdist Then
                                            stnmaxdist = tempdata(5, stn_j)
                                            stnmaxpos = stn_j
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                Next

                ' Only real neighbours are counted here, so the pseudo-station added below never
                ' helps reach minstns.
                Dim stnnum_cross As Integer = stnnum

                ' When maxeffectivedist is set, a pseudo-station is added that pairs the
                ' background value at the left-out station with itself. It is weighted as if it
                ' lay maxeffectivedist km away, e.g. 50 km with pow_weight 2 gives 0.0004 before
                ' normalising. This pulls the fit toward the background image.
                If maxeffectivedist <> 0 Then
                    stnnum = stnnum + 1
                    ReDim Preserve temparr(stnnum)
                    ReDim Preserve tempsweight(stnnum)
                    ReDim Preserve tempswt(stnnum)
                    temparr(stnnum) = linvals(stnorigonal)
                    tempsweight(stnnum) = linvals(stnorigonal)
                    tempswt(stnnum) = (1 / maxeffectivedist) ^ pow_weight

                End If

                Dim sumweight As Double = 0
                For stn_i = 1 To stnnum
                    sumweight = sumweight + tempswt(stn_i)
                Next
                For stn_i = 1 To stnnum
                    tempswt(stn_i) = tempswt(stn_i) / sumweight
                Next

                'Perform the interpolation
                ReDim Preserve tempdata(5, stnnum)
                ' Fewer than minstns real neighbours leaves the left-out station at
                ' missingvalue_from.
                If stnnum_cross >= minstns Then
                    Dim reg_stats As RegressionStats
                    ' The pseudo-station, if added, takes part in the fit because stnnum includes
                    ' it.
                    Statistics.WeightedLeastSquaresSimpleLinear(stnnum, temparr, tempsweight, tempswt, reg_stats, missingvalue_from, missingvalue_to)
                    If Double.IsInfinity(reg_stats.Slope) Or Double.IsNaN(reg_stats.Slope) Then
                        'in case regression is not possible, use weighted average
                        'interpolated value reflects the overall rainshadow ratio
                        tmpinterpstation_values(stnorigonal) = 0
                        For stn_i = 1 To stnnum
                            tmpinterpstation_values(stnorigonal) += tempsweight(stn_i) * tempswt(stn_i)
                        Next
                        'restrict the values within the permissible range
                        If tmpinterpstation_values(stnorigonal) <= minpermissiblevalue Then tmpinterpstation_values(stnorigonal) = minpermissiblevalue
                        ' Both branches clamp to the permissible range, boundaries included. The
                        ' caller above passes the Int16 limits.
                        If tmpinterpstation_values(stnorigonal) >= maxpermissiblevalue Then tmpinterpstation_values(stnorigonal) = maxpermissiblevalue
                    Else
                        'interpolated value reflects the overall pattern of the background image.
                        'note that ratio may be very large when background image is near zero, but such anomalies should be picked up by the regression
                        tmpinterpstation_values(stnorigonal) = linvals(stnorigonal) * reg_stats.Slope + reg_stats.Intercept
                        'restrict the values within the permissible range
                        If tmpinterpstation_values(stnorigonal) <= minpermissiblevalue Then tmpinterpstation_values(stnorigonal) = minpermissiblevalue
                        If tmpinterpstation_values(stnorigonal) >= maxpermissiblevalue Then tmpinterpstation_values(stnorigonal) = maxpermissiblevalue
                    End If
                Else
                    tmpinterpstation_values(stnorigonal) = missingvalue_from
                End If

            End If
        Next

        Dim stninterp_values() As Double, lsqstats() As Double
        Call CointerpolateByLeastsquaresAtStationsOnly(bgfile, ahdr, minstns, maxstns, maxdist, numstns, allstnsarray, StationValuesArray, stninterp_values, missingvalue_from, missingvalue_to, minlong, maxlong, minlat, maxlat, outpixelsize, pow_weight, minpermissiblevalue, maxpermissiblevalue, 0)

        ' Both arrays are reallocated here, so anything the caller put in them is discarded. Row 1
        ' holds the all-station estimate or the observed value, and row 2 the leave-one-out
        ' estimate.
        ReDim crossvalarray(2, numstns)
        ReDim stncrossvalarray(2, numstns)

        Dim cross_int As Integer
        For cross_int = 1 To numstns
            crossvalarray(1, cross_int) = stninterp_values(cross_int)
            crossvalarray(2, cross_int) = tmpinterpstation_values(cross_int)
            stncrossvalarray(1, cross_int) = StationValuesArray(cross_int)
            stncrossvalarray(2, cross_int) = tmpinterpstation_values(cross_int)
        Next

        ' Three regressions are written to outputfile in turn: observed against estimated,
        ' estimated against leave-one-out, and estimated against background.
        Statistics.LeastSquaresSimpleLinear(numstns, StationValuesArray, stninterp_values, lsqstats, missingvalue_from, missingvalue_to)
        Call Statistics.PrintOutLSqValidationStats(lsqstats, outputfile, "Statistical analysis comparing Point station value (X) with Interpolated station value (Y) for " & outputfile, True, False)
        Statistics.LeastSquaresSimpleLinear(numstns, stninterp_values, tmpinterpstation_values, lsqstats, missingvalue_from, missingvalue_to)
        Call Statistics.PrintOutLSqValidationStats(lsqstats, outputfile, "Cross-validated statistical analysis comparing Interpolated station value (X) with Cross-validated interpolated value (Y) for " & outputfile, True, False)
        Statistics.LeastSquaresSimpleLinear(numstns, stninterp_values, linvals, lsqstats, missingvalue_from, missingvalue_to)
        Call Statistics.PrintOutLSqValidationStats(lsqstats, outputfile, "Statistical analysis comparing interpolated station value (X) with original grid values (Y) for " & outputfile, True, False)

        Dim lonlat_array(numstns) As Double
        Call Statistics.PrintOutAllGeographicXandY_multiplevariables(stnnames, allstnsarray, StationValuesArray, linvals, stninterp_values, tmpinterpstation_values, lonlat_array, lonlat_array, numstns, outputfile, appendtoexistingfile, IO.Path.GetFileNameWithoutExtension(bgfile))
        Call Statistics.PrintOutAllGeographicXandY_multiplevariables(stnnames, allstnsarray, StationValuesArray, stninterp_values, linvals, stninterp_values, tmpinterpstation_values, lonlat_array, lonlat_array, numstns, outputallstatsfile, appendtoexistingfile, IO.Path.GetFileNameWithoutExtension(bgfile))

        Console.WriteLine() : Console.WriteLine("Interpolation Done")

    End Sub

#End Region

End Class
