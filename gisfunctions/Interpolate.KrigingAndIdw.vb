Option Strict Off
Option Explicit On

Imports System.IO

Partial Public Class Interpolate

    ''' <summary>
    ''' Each grid cell gets a kriged value and its estimation variance, both stored as Short. A cell
    ''' with fewer than minstns usable stations gets missingvalue_from in both arrays.
    ''' </summary>
    Public Sub interpolation_kriging(ByRef interpolatedarray() As Short, ByRef estimationvariance() As Short, ByVal ahdr As gisTypes.BilHeader, ByVal minstns As Integer, ByVal maxstns As Integer, ByVal maxdist As Double,
                                     ByVal krigingtype As gisTypes.KrigingType, ByVal KrigingBlockSize As Double, ByVal variogrammodel As gisTypes.VariogramModel,
                                     ByVal nugget As Double, ByVal sill As Double, ByVal range As Double,
                                     ByRef allstnsarray(,) As Double, ByRef ValuesArray() As Double, ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer,
                                     Optional ByVal numXblockSamples As Integer = 4, Optional ByVal numYblockSamples As Integer = 4,
                                     Optional ByVal minvalue As Double = -9999999D, Optional ByVal maxvalue As Double = -9999999D)

        ReDim interpolatedarray(ahdr.nrows * ahdr.ncols - 1)
        Dim numgoodstns As Integer
        Dim row As Integer, col As Integer
        Dim usedstnsarray(maxstns, 4) As Double
        Dim found As Boolean = False

        Console.Write("Interpolating: ")
        ReDim interpolatedarray(ahdr.nrows * ahdr.ncols - 1)
        ReDim estimationvariance(ahdr.nrows * ahdr.ncols - 1)

        Dim y As Double, x As Double, mapvalue As Double, estimationvariancex As Double

        For row = 0 To ahdr.nrows - 1
            If (row Mod 10 = 0) Then
                Console.Write(" " & CStr(row))
            End If

            For col = 0 To ahdr.ncols - 1
                ' This is the cell centre. Row 0 is the top row and y decreases downward. For
                ' example, ulymap 50, ydim 0.5 and row 2 give y = 50 - 1 - 0.25 = 48.75.
                x = ahdr.ulxmap + col * ahdr.xdim + ahdr.xdim / 2
                y = ahdr.ulymap - row * ahdr.ydim - ahdr.ydim / 2
                usedstnsarray = GetUsedStationsArray(x, y, minstns, maxstns, numgoodstns, maxdist, allstnsarray, ValuesArray, missingvalue_from, missingvalue_to)

                If numgoodstns >= minstns Then
                    ' Get Used Stations in a form suitable for interpolation
                    Dim UsedStationsxyz(numgoodstns, 2) As Double
                    Dim UsedStationsValues(numgoodstns) As Double
                    For i As Integer = 0 To numgoodstns
                        UsedStationsxyz(i, 1) = usedstnsarray(i, 1)
                        UsedStationsxyz(i, 2) = usedstnsarray(i, 2)
                        UsedStationsValues(i) = usedstnsarray(i, 3)
                    Next

                    ' Calulate kriging
                    GeoStatistics.CalculateKrigingSolution(x, y, UsedStationsxyz, UsedStationsValues, krigingtype, KrigingBlockSize, variogrammodel, nugget, sill, range, estimationvariancex, mapvalue, numXblockSamples, numYblockSamples)

                    ' The default -9999999 disables each bound. The bounds are applied before the
                    ' Short range clamp.
                    If (minvalue <> -9999999.0#) Then
                        If (mapvalue < minvalue) Then
                            mapvalue = minvalue
                        End If
                    End If
                    If (maxvalue <> -9999999.0#) Then
                        If (mapvalue > maxvalue) Then
                            mapvalue = maxvalue
                        End If
                    End If
                    ' Results are clamped to the Short range before CShort, because CShort raises
                    ' OverflowException outside it. For example, 40000 is stored as 32767. CShort
                    ' rounds halves to even.
                    interpolatedarray(row * ahdr.ncols + col) = CShort(Math.Min(Math.Max(mapvalue, -32768), 32767))
                    estimationvariance(row * ahdr.ncols + col) = CShort(Math.Min(Math.Max(estimationvariancex, -32768), 32767))

                Else
                    interpolatedarray(row * ahdr.ncols + col) = CShort(missingvalue_from)
                    estimationvariance(row * ahdr.ncols + col) = CShort(missingvalue_from)
                End If
            Next
            ' Progress is set after each row, so the last row reports (nrows - 1) * 100 / nrows.
            ' For example, nrows 200 reports 99.
            PercentDone = CInt(row * 100 / ahdr.nrows)
        Next

        Console.WriteLine()
        Console.WriteLine("Interpolation Done")

    End Sub

    Public Sub interpolation_idw_ordinary(ByRef interpolatedarray() As Short, ByVal ahdr As gisTypes.BilHeader, ByVal minstns As Integer, ByVal maxstns As Integer, ByVal maxdist As Double,
                                          ByVal fuzz_factor As Single, ByVal pow_wt As Single, ByVal numstns As Integer,
                                          ByRef allstnsarray(,) As Double, ByRef ValuesArray() As Double, ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer)

        ReDim interpolatedarray(ahdr.nrows * ahdr.ncols - 1)
        Dim numgoodstns As Integer
        Dim weight As Double, row As Integer, col As Integer
        Dim row2 As Integer, col2 As Integer, distancecounter As Integer
        Dim usedstnsarray(maxstns, 4) As Double

        Dim sumWeights, sumValues As Double
        Dim found As Boolean = False

        Console.Write("Interpolating: ")

        Dim MidX As Double = ahdr.ulxmap + ahdr.ncols * ahdr.xdim / 2
        Dim MidY As Double = ahdr.ulymap - ahdr.nrows * ahdr.ydim / 2
        Dim x0 As Double = MidX
        Dim y0 As Double = MidY
        Dim x1 As Double = x0 + ahdr.xdim
        Dim y1 As Double = y0 + ahdr.ydim
        ' dist_nodata is the great-circle distance in km (earth radius 6370.997) between a
        ' reference point and a point one xdim and one ydim away from it, scaled by fuzz_factor.
        ' It is added to every station distance, so a station at distance 0 never gets an infinite
        ' weight. A fuzz_factor of 0 gives plain inverse-distance weights.
        Dim dist_nodata As Double = Math.Acos(Math.Sin(y0 * (Math.PI / 180.0#)) * Math.Sin(y1 * (Math.PI / 180.0#)) + Math.Cos(y0 * (Math.PI / 180.0#)) * Math.Cos(y1 * (Math.PI / 180.0#)) * Math.Cos((x1 - x0) * (Math.PI / 180.0#))) * 6370.997 * fuzz_factor

        'Interpolate one cell at at time
        ReDim interpolatedarray(ahdr.nrows * ahdr.ncols - 1)

        Dim y, x As Double


        For row = 0 To ahdr.nrows - 1
            If (row Mod 10 = 0) Then
                Console.Write(" " & CStr(row))
            End If


            For col = 0 To ahdr.ncols - 1

                x = ahdr.ulxmap + col * ahdr.xdim + ahdr.xdim / 2
                y = ahdr.ulymap - row * ahdr.ydim - ahdr.ydim / 2
                usedstnsarray = GetUsedStationsArray(x, y, minstns, maxstns, numgoodstns, maxdist, allstnsarray, ValuesArray, missingvalue_from, missingvalue_to)
                sumWeights = 0.0#
                sumValues = 0.0#
                If numgoodstns >= minstns Then
                    ' move through stations accumulating weighted values
                    For distancecounter = 1 To numgoodstns
                        ' Entries 1 to numgoodstns hold the stations; column 3 is the value and
                        ' column 4 the distance. For example, with dist_nodata 5 and pow_wt 2, a
                        ' station at 0 km weighs 1/25.
                        sumWeights = sumWeights + 1 / (usedstnsarray(distancecounter, 4) + dist_nodata) ^ pow_wt
                        sumValues = sumValues + usedstnsarray(distancecounter, 3) / (usedstnsarray(distancecounter, 4) + dist_nodata) ^ pow_wt
                    Next
                    ' minstns must be at least 1. With no stations, 0/0 gives NaN, and CShort
                    ' raises OverflowException on NaN or on any mean outside the Short range.
                    interpolatedarray(row * ahdr.ncols + col) = CShort(sumValues / sumWeights)
                Else
                    interpolatedarray(row * ahdr.ncols + col) = CShort(missingvalue_from)
                End If
            Next
            PercentDone = CInt(row * 100 / ahdr.nrows)
        Next

        Console.WriteLine()
        Console.WriteLine("Interpolation Done")

    End Sub

    ''' <summary>
    ''' This overload writes Single values and does its own nearest-station search. It keeps at most
    ''' maxstns stations within maxdist, replacing the farthest kept one when a closer station
    ''' appears.
    ''' </summary>
    Public Sub interpolation_idw_ordinary(ByRef interpolatedarray() As Single, ByVal ahdr As gisTypes.BilHeader, ByVal minstns As Integer, ByVal maxstns As Integer, ByVal maxdist As Double, ByVal fuzz_factor As Single, ByVal pow_wt As Single, ByVal numstns As Integer, ByRef allstnsarray(,) As Double, ByRef ValuesArray() As Double, ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer)

        Dim save_tension As Double
        Dim weight As Double, row As Integer, col As Integer
        Dim row2 As Integer, col2 As Integer, distancecounter As Integer
        ' The elements are Object, so arithmetic on them relies on late binding under Option
        ' Strict Off.
        Dim usedstnsarray(maxstns, 4) As Object

        Dim sumWeights, sumValues As Double
        Dim numgoodstns As Integer
        Dim found As Boolean = False
        Dim saveweightstation As Integer
        Dim station As Integer
        Dim stndistance As Double
        Dim save_distance As Double

        Console.Write("Interpolating: ")
        ReDim interpolatedarray(ahdr.nrows * ahdr.ncols - 1)

        Dim MidX As Double = ahdr.ulxmap + ahdr.ncols * ahdr.xdim / 2
        Dim MidY As Double = ahdr.ulymap - ahdr.nrows * ahdr.ydim / 2
        Dim x0 As Double = MidX
        Dim y0 As Double = MidY
        Dim x1 As Double = x0 + ahdr.xdim
        Dim y1 As Double = y0 + ahdr.ydim
        Dim dist_nodata As Double = Math.Acos(Math.Sin(y0 * (Math.PI / 180.0#)) * Math.Sin(y1 * (Math.PI / 180.0#)) + Math.Cos(y0 * (Math.PI / 180.0#)) * Math.Cos(y1 * (Math.PI / 180.0#)) * Math.Cos((x1 - x0) * (Math.PI / 180.0#))) * 6370.997 * fuzz_factor

        ' move down rows
        Dim y, x As Double
        For row = 0 To ahdr.nrows - 1
            If (row Mod 10 = 0) Then
                Console.Write(" " & CStr(row))
            End If

            ' move across columns
            For col = 0 To ahdr.ncols - 1
                ' clear nearest station array
                For row2 = 1 To maxstns
                    For col2 = 1 To 4
                        usedstnsarray(row2, col2) = 0
                    Next col2
                Next row2

                numgoodstns = 0

                For station = 1 To numstns
                    ' Stations are indexed from 1 to numstns. Any value inside the inclusive
                    ' missing range excludes the station.
                    If Not (ValuesArray(station) >= missingvalue_from And ValuesArray(station) <= missingvalue_to) Then
                        x = ahdr.ulxmap + col * ahdr.xdim + ahdr.xdim / 2
                        y = ahdr.ulymap - row * ahdr.ydim - ahdr.ydim / 2
                        x0 = allstnsarray(station, 1)
                        y0 = allstnsarray(station, 2)

                        x1 = x0
                        y1 = y0

                        ' This is the spherical law of cosines. Rounding can push the argument
                        ' just above 1 for coincident points, and Math.Acos then returns NaN, so
                        ' the argument is capped at 1.
                        Dim acos_arg = Math.Sin(y * (Math.PI / 180.0#)) * Math.Sin(y1 * (Math.PI / 180.0#)) + Math.Cos(y * (Math.PI / 180.0#)) * Math.Cos(y1 * (Math.PI / 180.0#)) * Math.Cos((x1 - x) * (Math.PI / 180.0#))
                        If acos_arg > 1 Then acos_arg = 1

                        stndistance = Math.Acos(acos_arg) * 6370.997
                        If stndistance <= maxdist Then
                            ' if we haven't reached max number of stations save station value
                            If numgoodstns < maxstns Then
                                numgoodstns = numgoodstns + 1
                                usedstnsarray(numgoodstns, 1) = x1
                                usedstnsarray(numgoodstns, 2) = y1
                                usedstnsarray(numgoodstns, 3) = ValuesArray(station)
                                ' A station exactly at the cell centre is stored with distance 0.1
                                ' km.
                                If stndistance = 0.0# Then
                                    stndistance = 0.1
                                End If
                                usedstnsarray(numgoodstns, 4) = stndistance
                                ' when we reach max stations find highest station distance
                                If numgoodstns = maxstns Then
                                    save_distance = 0.0#
                                    For distancecounter = 1 To numgoodstns
                                        ' if found station with larger distance, save distance and position
                                        If usedstnsarray(distancecounter, 4) > save_distance Then
                                            save_distance = CDbl(usedstnsarray(distancecounter, 4))
                                            saveweightstation = distancecounter
                                        End If
                                    Next distancecounter
                                End If
                                ' When we reach max stations and find a new one closer, bump a farthest one out
                            ElseIf stndistance < save_distance Then
                                usedstnsarray(saveweightstation, 1) = x1
                                usedstnsarray(saveweightstation, 2) = y1
                                usedstnsarray(saveweightstation, 3) = ValuesArray(station)
                                If stndistance = 0.0# Then
                                    stndistance = 0.1
                                End If
                                usedstnsarray(saveweightstation, 4) = stndistance
                                save_distance = 0.0
                                ' reevaluate all distances to find new farthest station
                                For distancecounter = 1 To numgoodstns
                                    If usedstnsarray(distancecounter, 4) > save_distance Then
                                        save_distance = CDbl(usedstnsarray(distancecounter, 4))
                                        saveweightstation = distancecounter
                                    End If
                                Next distancecounter
                            End If
                        End If
                    End If
                Next station
                sumWeights = 0.0#
                sumValues = 0.0#
                If numgoodstns >= minstns Then
                    ' move through stations accumulating weighted values
                    For distancecounter = 1 To numgoodstns
                        sumWeights = sumWeights + 1 / (usedstnsarray(distancecounter, 4) + dist_nodata) ^ pow_wt
                        sumValues = sumValues + usedstnsarray(distancecounter, 3) / (usedstnsarray(distancecounter, 4) + dist_nodata) ^ pow_wt
                    Next
                    interpolatedarray(row * ahdr.ncols + col) = CSng(sumValues / sumWeights)
                Else
                    ' A cell with too few stations holds missingvalue_from as a Single.
                    interpolatedarray(row * ahdr.ncols + col) = missingvalue_from
                End If
            Next
            PercentDone = CInt(row * 100 / ahdr.nrows)
        Next

        Console.WriteLine()
        Console.WriteLine("Interpolation Done")

    End Sub

    ''' <summary>
    ''' For each cell outside the background mask, station values are regressed on background values
    ''' at nearby stations, weighted by distance. The fit is then applied to the cell's background
    ''' value. Afterwards the stations are cross-validated and written to a shapefile. ahdr is
    ''' overwritten with the grid actually used.
    ''' </summary>
    Public Sub CointerpolateByLeastsquares(ByRef interpolatedarray() As Short, ByRef ErrorArrayx100() As Short, ByVal bgfile As String, ByRef ahdr As gisTypes.BilHeader, ByVal minstns As Integer, ByVal maxstns As Integer, ByVal maxdist As Double,
                                           ByVal numstns As Integer, ByVal stnnames() As String, ByVal allstnsarray(,) As Double, ByRef StationValuesArray() As Double, ByRef crossvalarray(,) As Double, ByRef stncrossvalarray(,) As Double, ByRef stngridarray(,) As Double,
                                           ByVal outputstatsfile As String, ByVal outputallstatsfile As String, ByVal appendtoexistingfile As Boolean,
                                           ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer,
                                           Optional ByVal minlong As Double = -9999, Optional ByVal maxlong As Double = -9999, Optional ByVal minlat As Double = -9999, Optional ByVal maxlat As Double = -9999, Optional ByVal outpixelsize As Double = -9999,
                                           Optional ByVal pow_weight As Double = 2.0#, Optional ByVal minpermissiblevalue As Integer = -32768, Optional ByVal maxpermissiblevalue As Integer = 32767, Optional ByVal maxeffectivedist As Integer = 0, Optional ByVal minCrossValDist As Double = 30.0#)
        ' This is a modified version of interpolation_idw where the values used for the interpolation are estimated from a regression between the station values and background grid values
        ' at the stations. The interpolated values are also incorporated into the original background grid within this function as well.
        ' This procedure can also be used to cotinue interporlation after interpoling in a neighbouring area if numstns is non zero and contains previously interpolated values

        Dim weight As Double, row As Integer, col As Integer
        Dim row2 As Integer, col2 As Integer, distancecounter As Integer
        Dim usedstnsarray2(,) As Double
        Dim sumWeights As Double
        Dim numgoodstns As Integer
        Dim found As Boolean = False
        Dim saveweightstation As Integer
        Dim stationcounter As Integer
        Dim stndistance As Double
        Dim save_distance As Double
        Dim UsedStationsValues() As Double, UsedStationsBackgroundValues() As Double, UsedStationsWeights() As Double
        Dim RegressionStats As gisTypes.RegressionStats
        ' numgoodstbns - numberof stations used in each point
        Dim numStationsForBackground As Double ' number of good stations for background value
        Dim bgProgressCount As Integer ' used for percent complettion on background interpolation tak to avoid miss counting due to missing values

        Dim GoodGridStnsxyz(,), GoodGrid_StationValues() As Double, GoodGrid_BackgroundValues() As Double, GoodGridStns_BG_Interpolation() As Double
        Dim n As Integer
        Dim alleffectiveweights() As Double
        Dim istationxy As Boolean
        Dim i As Integer
        Dim gridvalue As Double
        Dim GoodGridOnlyxyz(,) As Double
        Dim x, y As Double
        Dim crossvalstatsarray(,) As Double
        Dim crossvalstatsoutputarray(,) As String
        Dim stndescription() As Object ' station description
        Dim currentstn As Integer 'current station for cross validation
        Dim stnMapSet As gisTypes.VectorMapSet
        Dim ULcorner, LRcorner As gisTypes.MapPoint
        Dim stnnumber As Integer, featurecounter As Integer, ix As Integer

        ' Set up
        ' Get grid data header file from either the out put file specified in point format or the background file
        If Not (minlong = -9999 Or maxlong = -9999 Or minlat = -9999 Or maxlat = -9999) And Not (minlong = maxlong Or minlat = maxlat) Then
            ' Get output pixel size, if not specified this should be the same as the original grid pixel size
            If outpixelsize = -9999 Or outpixelsize = 0 Then
                ' A pixel size of 0 or -9999 means the background file's own pixel size.
                outpixelsize = MapIO.ReadBil_HeaderFile(bgfile).xdim
            End If
            ' create header for interpolation using the pixel size of the original background grid file and the extent of the station data.
            ahdr = MapIO.ReadBil_Header_FromMapLimitsAndPixelSize(minlong, maxlat, maxlong, minlat, outpixelsize)

        Else ' Get the grid data header file from the out put file specified in point format or the background file
            ahdr = MapIO.ReadBil_HeaderFile(bgfile)
        End If


        ' read in interpolation grid
        Dim bgarray() As Short

        ' Cells of bgarray inside the missing range form the mask; those cells are never
        ' interpolated.
        MapIO.ReadClipResampleAnyBilImageTo1DArray(bgfile, ahdr, bgarray, missingvalue_from, missingvalue_to, -9999)

        ' Get the values in any grid in standard x, y, z format with y increasing from the bottom up
        ' i.e. values then start in the bottom left hand corner of the grid

        ' first read in the station values and associated background grid values to a gis x, y, z array
        ' using an area slightly larger than the interpolation area for the rare cases that stations just outside
        ' the area are still just within the maximum distance within which grid cell values are interpolated

        ' station names
        Dim goodstnnames() As String
        numStationsForBackground = 0
        Dim goodgridleft As Double = ahdr.ulxmap
        Dim goodgridright As Double = ahdr.ulxmap + ahdr.xdim * ahdr.ncols
        Dim goodgridtop As Double = ahdr.ulymap
        Dim goodgridbottom As Double = ahdr.ulymap - ahdr.ydim * ahdr.nrows
        ' extract the grid data at the points and store the station and grid data in a new
        ' x, y array using the values from the good stations that are within the grid area

        For stationcounter = 1 To numstns
            ' Stations lying exactly on the grid edge are included.
            If allstnsarray(stationcounter, 1) >= goodgridleft And allstnsarray(stationcounter, 1) <= goodgridright And
            allstnsarray(stationcounter, 2) >= goodgridbottom And allstnsarray(stationcounter, 2) <= goodgridtop And
            Not (StationValuesArray(stationcounter) >= missingvalue_from And StationValuesArray(stationcounter) <= missingvalue_to) Then

                numStationsForBackground += 1
                ' The station index is the last dimension because ReDim Preserve can only resize
                ' the last dimension of an array. The same (coordinate, station) layout is used
                ' for useStnPointsArray.
                ReDim Preserve GoodGridStnsxyz(2, CInt(numStationsForBackground))
                ReDim Preserve GoodGrid_StationValues(CInt(numStationsForBackground))
                ReDim Preserve goodstnnames(CInt(numStationsForBackground))
                GoodGridStnsxyz(1, CInt(numStationsForBackground)) = allstnsarray(stationcounter, 1)
                GoodGridStnsxyz(2, CInt(numStationsForBackground)) = allstnsarray(stationcounter, 2)
                GoodGrid_StationValues(CInt(numStationsForBackground)) = StationValuesArray(stationcounter)
                goodstnnames(CInt(numStationsForBackground)) = stnnames(stationcounter)
            End If
        Next

        ' The coordinates are copied into (station, coordinate) layout for the extraction call.
        ReDim GoodGridOnlyxyz(CInt(numStationsForBackground), 2)
        For i = 1 To numStationsForBackground
            GoodGridOnlyxyz(i, 1) = GoodGridStnsxyz(1, i)
            GoodGridOnlyxyz(i, 2) = GoodGridStnsxyz(2, i)
        Next
        ReDim GoodGrid_BackgroundValues(CInt(numStationsForBackground))

        Dim bghdr As gisTypes.BilHeader
        ' Background values at the stations are sampled from bgfile itself, not from the resampled
        ' bgarray.
        ExtractGridValuesAtStationPoints(GoodGrid_BackgroundValues, bgfile, bghdr, missingvalue_from, missingvalue_to, CInt(numStationsForBackground), GoodGridOnlyxyz, Nothing, Nothing, Nothing)


        Dim usebgvals() As Double 'points to use to interpolate background grid values
        Dim useStnvals() As Double 'points to use to interpolate background grid values
        Dim usestnwt() As Double 'weghgting for points to use to interpolate background grid values
        Dim usebg As gisTypes.RegressionStats 'regression stats to interpolate background grid values
        Dim lenuseBG As Integer 'length of useBGvals array
        Dim interpgrid() As Double
        Dim usestnarray(,) As Double
        Dim useStnPointsArray(,) As Double
        Dim blockStnvals() As Double
        Dim numstnsinblock As Integer, numstnsinblock4 As Integer, numSt As Integer
        Dim bgXcoord_min, bgXcoord_max, bgYcoord_min, bgYcoord_max As Double
        ' 16 bits matches the Short output arrays.
        ahdr.nbits = 16
        ReDim usestnarray(5, maxstns)
        ReDim usedstnsarray2(5, maxstns)

        Console.Write("Interpolating: ")
        ReDim interpolatedarray(ahdr.nrows * ahdr.ncols - 1)
        ReDim ErrorArrayx100(ahdr.nrows * ahdr.ncols - 1)

        Dim MidX As Double = ahdr.ulxmap + ahdr.ncols * ahdr.xdim / 2
        Dim MidY As Double = ahdr.ulymap - ahdr.nrows * ahdr.ydim / 2
        Dim x0 As Double = MidX
        Dim y0 As Double = MidY
        Dim x1 As Double = x0 + ahdr.xdim
        Dim y1 As Double = y0 + ahdr.ydim
        Dim minstnsfound As Boolean, tempdist As Double

        Dim dist_nodata = Math.Acos(Math.Sin(y0 * (Math.PI / 180.0#)) * Math.Sin(y1 * (Math.PI / 180.0#)) + Math.Cos(y0 * (Math.PI / 180.0#)) * Math.Cos(y1 * (Math.PI / 180.0#)) * Math.Cos((x1 - x0) * (Math.PI / 180.0#))) * 6370.997
        bgProgressCount = 0

        ' move down rows
        For row = 0 To ahdr.nrows - 1
            bgProgressCount = 0

            ' move across columns
            For col = 0 To ahdr.ncols - 1
                ' only interpolate a grid cell if it is within the mapping mask
                If Not (bgarray(row * ahdr.ncols + col) >= missingvalue_from And bgarray(row * ahdr.ncols + col) <= missingvalue_to) Then

                    ' clear nearest station array
                    ReDim usestnarray(5, maxstns)
                    ' clear arrays for computing interpolated background values for stations
                    For row2 = 1 To maxstns
                        For col2 = 1 To 4
                            usestnarray(col2, row2) = 0
                        Next col2
                    Next row2
                    numgoodstns = 0
                    ' find stations nearest block
                    ' Get arrays of numgoodstns values for the background values and the EXPECTED values at the good stations
                    ' at point x, y

                    x = ahdr.ulxmap + col * ahdr.xdim + ahdr.xdim / 2
                    y = ahdr.ulymap - row * ahdr.ydim - ahdr.ydim / 2

                    numstnsinblock = 0
                    ' Stations are first screened by a square box of maxdist/112 either side of
                    ' the cell centre in map units. For example, maxdist 224 gives a box of plus
                    ' or minus 2. A station outside this box is never considered, even if its
                    ' great-circle distance is within maxdist.
                    bgXcoord_min = x - maxdist / 112
                    bgXcoord_max = x + maxdist / 112
                    bgYcoord_min = y - maxdist / 112
                    bgYcoord_max = y + maxdist / 112
                    For stationcounter = 1 To numStationsForBackground ' loop through stations within grid cell
                        If GoodGridStnsxyz(1, stationcounter) >= bgXcoord_min And GoodGridStnsxyz(1, stationcounter) <= bgXcoord_max _
                                    And GoodGridStnsxyz(2, stationcounter) >= bgYcoord_min And GoodGridStnsxyz(2, stationcounter) <= bgYcoord_max Then

                            numstnsinblock = numstnsinblock + 1
                            ReDim Preserve useStnPointsArray(2, numstnsinblock)
                            ReDim Preserve blockStnvals(numstnsinblock)
                            ReDim Preserve GoodGridStns_BG_Interpolation(numstnsinblock)
                            useStnPointsArray(1, numstnsinblock) = GoodGridStnsxyz(1, stationcounter)
                            useStnPointsArray(2, numstnsinblock) = GoodGridStnsxyz(2, stationcounter)
                            blockStnvals(numstnsinblock) = GoodGrid_StationValues(stationcounter)
                            GoodGridStns_BG_Interpolation(numstnsinblock) = GoodGrid_BackgroundValues(stationcounter)
                        End If
                    Next

                    numstnsinblock4 = numstnsinblock
                    For stationcounter = 1 To numstnsinblock4
                        ' only do interpolation if station not listed as having missing value for either the background grid or the station value
                        If Not (blockStnvals(stationcounter) >= missingvalue_from And blockStnvals(stationcounter) <= missingvalue_to) Then

                            ' This is a mess. trying to get working fisrt
                            x1 = useStnPointsArray(1, stationcounter)
                            y1 = useStnPointsArray(2, stationcounter)

                            Dim acos_arg = Math.Sin(y * (Math.PI / 180.0#)) * Math.Sin(y1 * (Math.PI / 180.0#)) + Math.Cos(y * (Math.PI / 180.0#)) * Math.Cos(y1 * (Math.PI / 180.0#)) * Math.Cos((x1 - x) * (Math.PI / 180.0#))
                            If acos_arg > 1 Then acos_arg = 1

                            stndistance = Math.Acos(acos_arg) * 6370.997

                            ' if we haven't reached max number of stations save station value

                            If stndistance <= maxdist Then
                                ' Save coordinates for xval routine
                                If numgoodstns < maxstns Then
                                    numgoodstns = numgoodstns + 1
                                    usestnarray(1, numgoodstns) = x1              ' x coordinate
                                    usestnarray(2, numgoodstns) = y1             ' y coordinate
                                    ' Columns of usestnarray: 1 x, 2 y, 3 background value, 4
                                    ' station value, 5 distance in km.
                                    usestnarray(3, numgoodstns) = GoodGridStns_BG_Interpolation(stationcounter) ' bg value for station
                                    usestnarray(4, numgoodstns) = blockStnvals(stationcounter) ' station value

                                    If stndistance = 0.0# Then
                                        stndistance = 0.1
                                    End If
                                    usestnarray(5, numgoodstns) = stndistance
                                    ' Save weights for interpolating
                                    ReDim Preserve usebgvals(numgoodstns) ' bg values for stations
                                    ReDim Preserve useStnvals(numgoodstns)  'station value
                                    ReDim Preserve usestnwt(numgoodstns)
                                    usebgvals(numgoodstns) = GoodGridStns_BG_Interpolation(stationcounter)
                                    useStnvals(numgoodstns) = blockStnvals(stationcounter)
                                    ' The 0.1 km floor caps the raw weight. For example,
                                    ' pow_weight 2 gives at most 100.
                                    usestnwt(numgoodstns) = (1 / stndistance) ^ pow_weight
                                    ' when we reach max stations find highest station distance
                                    If numgoodstns = maxstns Then
                                        save_distance = 0.0#
                                        For distancecounter = 1 To numgoodstns
                                            ' if found station with larger distance, save distance and position
                                            If usestnarray(5, distancecounter) > save_distance Then
                                                save_distance = CDbl(usestnarray(5, distancecounter))
                                                saveweightstation = distancecounter
                                            End If
                                        Next distancecounter
                                    End If
                                    ' When we reach max stations and find a new one closer, bump a farthest one out
                                ElseIf stndistance < save_distance Then
                                    usestnarray(1, saveweightstation) = x1
                                    usestnarray(2, saveweightstation) = y1
                                    usestnarray(3, saveweightstation) = GoodGridStns_BG_Interpolation(stationcounter) ' bg value
                                    usestnarray(4, saveweightstation) = blockStnvals(stationcounter)
                                    If stndistance = 0.0# Then
                                        stndistance = 0.1
                                    End If
                                    usestnarray(5, saveweightstation) = stndistance
                                    ' Save weights for interpolating
                                    usebgvals(saveweightstation) = GoodGridStns_BG_Interpolation(stationcounter)
                                    useStnvals(saveweightstation) = blockStnvals(stationcounter)
                                    usestnwt(saveweightstation) = (1 / stndistance) ^ pow_weight
                                    ' Now find the new max station distance
                                    save_distance = 0.0#
                                    For distancecounter = 1 To numgoodstns
                                        ' if found station with larger distance, save distance and position
                                        If usestnarray(5, distancecounter) > save_distance Then
                                            save_distance = CDbl(usestnarray(5, distancecounter))
                                            saveweightstation = distancecounter
                                        End If
                                    Next distancecounter
                                End If
                            End If
                        End If
                    Next
                    lenuseBG = numgoodstns
                    numSt = numgoodstns
                    ' Now add current grid cell to the list of station values and background values used to do the interpolation, as the last item in arrays
                    If maxeffectivedist <> 0 Then
                        numgoodstns += 1
                        ReDim Preserve usebgvals(numgoodstns) ' bg values for stations
                        ReDim Preserve useStnvals(numgoodstns)  'station value
                        ReDim Preserve usestnwt(numgoodstns)
                        usebgvals(numgoodstns) = bgarray(row * ahdr.ncols + col) ' bg value
                        useStnvals(numgoodstns) = bgarray(row * ahdr.ncols + col)
                        usestnwt(numgoodstns) = (1 / maxeffectivedist) ^ pow_weight
                    End If

                    ' move through stations accumulating weighted values

                    sumWeights = 0.0#
                    For distancecounter = 1 To numgoodstns
                        sumWeights = sumWeights + usestnwt(distancecounter)
                    Next
                    ' now adjust weights so they sum to 1
                    For distancecounter = 1 To numgoodstns
                        usestnwt(distancecounter) = usestnwt(distancecounter) / sumWeights
                    Next

                    ' resize usestnarray
                    ReDim Preserve usestnarray(5, numgoodstns)


                    ' Now do the interpolation
                    If numSt >= minstns Then
                        ' do the regression.
                        Statistics.WeightedLeastSquaresSimpleLinear(numgoodstns, usebgvals, useStnvals, usestnwt, RegressionStats, missingvalue_from, missingvalue_to)

                        ' A slope that is infinite or NaN, as when all background values in the
                        ' fit are equal, falls back to the weighted mean of the station values
                        ' using the normalised weights. ErrorArrayx100 is not written here, so it
                        ' keeps the 0 it got from ReDim.
                        If Double.IsInfinity(RegressionStats.Slope) Or Double.IsNaN(RegressionStats.Slope) Then
                            Dim weightedmean As Double = 0
                            For i = 1 To numgoodstns
                                weightedmean += useStnvals(i) * usestnwt(i)
                            Next
                            interpolatedarray(row * ahdr.ncols + col) = CShort(weightedmean)
                            ' The bounds are inclusive, and a value equal to a bound is simply
                            ' reassigned the same value.
                            If interpolatedarray(row * ahdr.ncols + col) <= minpermissiblevalue Then interpolatedarray(row * ahdr.ncols + col) = CShort(minpermissiblevalue)
                            If interpolatedarray(row * ahdr.ncols + col) >= maxpermissiblevalue Then interpolatedarray(row * ahdr.ncols + col) = CShort(maxpermissiblevalue)
                        Else
                            ' The regressed value is clamped to the permissible range before it is
                            ' stored, so a steep slope can't overflow the Short cell.
                            interpolatedarray(row * ahdr.ncols + col) = CShort(Math.Min(Math.Max(bgarray(row * ahdr.ncols + col) * RegressionStats.Slope + RegressionStats.Intercept, minpermissiblevalue), maxpermissiblevalue))
                            ' interpolate regressionstats.R-squared values also
                            Try
                                ' R-squared is stored times 100, so 0.873 becomes 87. Any
                                ' conversion failure, such as a NaN R-squared, stores -1 instead.
                                ErrorArrayx100(row * ahdr.ncols + col) = CShort(RegressionStats.R_squared * 100)
                            Catch ex As Exception
                                ErrorArrayx100(row * ahdr.ncols + col) = -1
                            End Try
                        End If
                    Else
                        interpolatedarray(row * ahdr.ncols + col) = CShort(missingvalue_from)
                    End If

                    For i = 0 To numgoodstns
                        ' Reset arrays
                        usestnarray(1, i) = 0.0#
                        usestnarray(2, i) = 0.0#
                    Next

                Else
                    bgProgressCount = bgProgressCount + 1
                    interpolatedarray(row * ahdr.ncols + col) = CShort(missingvalue_from)
                End If

            Next
            PercentDone = CInt(row * 100 / ahdr.nrows)
        Next

        ' do cross validation for flgs with cvs
        Crossvalidate_CointerpolateByLeastsquares(bgfile, ahdr, minstns, maxstns, maxdist, CInt(numStationsForBackground), GoodGridOnlyxyz, goodstnnames, GoodGrid_StationValues, crossvalarray, stncrossvalarray, outputstatsfile, outputallstatsfile, appendtoexistingfile, missingvalue_from, missingvalue_to, minlong, maxlong, minlat, maxlat, outpixelsize,
                                                  pow_weight, minpermissiblevalue, maxpermissiblevalue, maxeffectivedist, minCrossValDist)

        ' arrays for writing crossvalidations values to shapefile
        Interpolate_AtStation_IDW(GoodGrid_StationValues, GoodGridOnlyxyz, ahdr, CInt(numStationsForBackground), alleffectiveweights, minstns, maxstns, maxdist, CSng(1.0), CSng(pow_weight), missingvalue_from, missingvalue_to)
        ' crossvalstatsarray holds x, y and station value per station for xyz_to_mapset. The text
        ' table has one row per field in stncrossvalstatsfields order, and its third row is
        ' crossvalarray(1, station).
        ReDim crossvalstatsarray(numStationsForBackground, 3)
        ReDim crossvalstatsoutputarray(4, numStationsForBackground)
        ReDim stndescription(numStationsForBackground)
        ' Row 1 holds the station value and row 2 the background value at that station, returned
        ' to the caller.
        ReDim stngridarray(2, numStationsForBackground)
        For col = 1 To numStationsForBackground
            crossvalstatsarray(col, 1) = GoodGridStnsxyz(1, col)
            crossvalstatsarray(col, 2) = GoodGridStnsxyz(2, col)
            crossvalstatsarray(col, 3) = GoodGrid_StationValues(col)
            stndescription(col) = goodstnnames(col)
            crossvalstatsoutputarray(1, col) = goodstnnames(col)
            crossvalstatsoutputarray(2, col) = CStr(GoodGrid_StationValues(col))
            crossvalstatsoutputarray(3, col) = CStr(crossvalarray(1, col))
            crossvalstatsoutputarray(4, col) = CStr(GoodGrid_BackgroundValues(col))
            stngridarray(1, col) = GoodGrid_StationValues(col)
            stngridarray(2, col) = GoodGrid_BackgroundValues(col)
        Next

        Dim stncrossvalstatsfields(4) As String

        stncrossvalstatsfields(1) = "Name"
        stncrossvalstatsfields(2) = "Station"
        stncrossvalstatsfields(3) = "InterpStn"
        stncrossvalstatsfields(4) = "Grid"

        MapIO.xyz_to_mapset(crossvalstatsarray, stnMapSet)
        stnMapSet.MapDataTable = MapIO.ReadDataTables.ReadColRowArrayToDataTable(crossvalstatsoutputarray, stncrossvalstatsfields, False)

        ' compute map limmites as the max and min x and y values

        ULcorner.X = System.Double.MaxValue : ULcorner.Y = System.Double.MinValue
        LRcorner.X = System.Double.MinValue : LRcorner.Y = System.Double.MaxValue

        For col = 1 To stnMapSet.NumFeatures
            If stnMapSet.FeatureVertices(1, col) < ULcorner.X Then ULcorner.X = stnMapSet.FeatureVertices(1, col)
            If stnMapSet.FeatureVertices(2, col) > ULcorner.Y Then ULcorner.Y = stnMapSet.FeatureVertices(2, col)
            If stnMapSet.FeatureVertices(1, col) > LRcorner.X Then LRcorner.X = stnMapSet.FeatureVertices(1, col)
            If stnMapSet.FeatureVertices(2, col) < LRcorner.Y Then LRcorner.Y = stnMapSet.FeatureVertices(2, col)
        Next
        stnMapSet.MapUL.X = ULcorner.X
        stnMapSet.MapUL.Y = ULcorner.Y
        stnMapSet.MapLR.X = LRcorner.X
        stnMapSet.MapLR.Y = LRcorner.Y

        ReDim stnMapSet.FeatureMmax(stnMapSet.NumFeatures)
        ReDim stnMapSet.FeatureMmin(stnMapSet.NumFeatures)
        ReDim stnMapSet.FeatureZmax(stnMapSet.NumFeatures)
        ReDim stnMapSet.FeatureZmin(stnMapSet.NumFeatures)

        ReDim stnMapSet.featureNumberOfSubFeatures(stnMapSet.NumFeatures)
        ReDim stnMapSet.featureSubFeatureIndex(stnMapSet.NumFeatures, 1)
        ReDim stnMapSet.featureSubFeatureNumVertices(stnMapSet.NumFeatures, 1)

        ' Each point feature is a single subfeature starting at vertex 0, with M and Z set to 0.
        For row = 1 To stnMapSet.NumFeatures
            stnMapSet.FeatureMmax(row) = 0.0#
            stnMapSet.FeatureMmin(row) = 0.0#
            stnMapSet.FeatureZmax(row) = 0.0#
            stnMapSet.FeatureZmin(row) = 0.0#
            stnMapSet.featureNumberOfSubFeatures(row) = 1
            stnMapSet.featureSubFeatureIndex(row, 1) = 0
            stnMapSet.featureSubFeatureNumVertices(row, 1) = stnMapSet.featureNumberOfVertices(row)

        Next
        ' The last four characters of outputstatsfile are replaced with ".shp", so "stats.csv"
        ' becomes "stats.shp". The name must be at least four characters long, or Left raises an
        ' exception.
        stnMapSet.MapFileName = Left(outputstatsfile, Len(outputstatsfile) - 4) & ".shp"
        MapIO.WriteShapefile(stnMapSet, stnMapSet.MapFileName)

        Console.WriteLine()
        Console.WriteLine("Interpolation Done")

    End Sub

End Class
