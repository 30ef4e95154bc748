Imports System.IO
Imports System.Math
Partial Public Class Interpolate
    ''' <summary>
    ''' For each station, finds up to maxstns stations within maxdist km of the center of its
    ''' grid cell. It fits a weighted least-squares line from background values to station
    ''' values and evaluates it at that station's background value. Results go to
    ''' AtStationInterpolatedEstimates(1..numstns), with missingvalue_from where the station or
    ''' its neighborhood falls short.
    ''' </summary>
    Public Sub CointerpolateByLeastsquaresAtStationsOnly(ByVal bgfile As String, ByRef ahdr As gisTypes.BilHeader, ByVal minstns As Integer, ByVal maxstns As Integer, ByVal maxdist As Double, ByVal numstns As Integer, ByRef allstnsarray As Double(,), ByRef StationValuesArray As Double(), ByRef AtStationInterpolatedEstimates As Double(), ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer, Optional ByVal minlong As Double = -9999, Optional ByVal maxlong As Double = -9999, Optional ByVal minlat As Double = -9999, Optional ByVal maxlat As Double = -9999, Optional ByVal outpixelsize As Double = -9999, Optional ByVal pow_weight As Double = 2, Optional ByVal minpermissiblevalue As Integer = -32768, Optional ByVal maxpermissiblevalue As Integer = 32767, Optional ByVal maxeffectivedist As Integer = 0)
        'maxeffectivedist is added to the distance for inverse-weighting - the basic idea being to decrease weighting of distance when far-away stations 

        Dim minxy(,), xy(,), values() As Double, xcoord(), ycoord(), stnvalue(), bgval() As Double
        Dim StationValues() As Double
        Dim bgvals() As Short, stationnames() As String
        Dim allhdr As gisTypes.BilHeader
        Dim l, i, maxpt, cel As Integer
        Dim maxval, sumWt As Double

        'If any of the minlong, maxlong,minlat, maxlat is not supplied, assume the bg file's limits for all not-supplied values..
        If (minlong <> -9999 And maxlong <> -9999 And minlat <> -9999 And maxlat <> -9999) And (minlong <> maxlong And minlat <> maxlat) Then
            If outpixelsize = -9999 Or outpixelsize = 0 Then  'since interpolating masked data, purposeful resampling is unlikely. Instead, we set pixel sizes to that of the base grid grid handed to the ws
                outpixelsize = MapIO.ReadBil_HeaderFile(bgfile).xdim
            End If
            ahdr = MapIO.ReadBil_Header_FromMapLimitsAndPixelSize(minlong, maxlat, maxlong, minlat, outpixelsize)
        Else
            ahdr = MapIO.ReadBil_HeaderFile(bgfile)
        End If


        Dim StnValuesArray As Double()
        Dim AtStnInterpolatedvalues As Double()

        'Instead of repeatedly reading the base grid as a new 1d byteheader array, read it as such once for all the interpolations to come
        ReDim StnValuesArray(numstns)
        ' StnValuesArray(1..numstns) receives the background grid value at each station.
        ExtractGridValuesAtStationPoints(StnValuesArray, bgfile, allhdr, missingvalue_from, missingvalue_to, numstns, allstnsarray, Nothing, Nothing, Nothing)
        MapIO.ReadClipResampleAnyBilImageTo1DArray(bgfile, ahdr, bgvals, missingvalue_from, missingvalue_to, -9999)
        ahdr.nbits = 16       'after the above statement, ahdr.nbits is messed up. This statement makes reads it appropriately

        'This 2d array will allow sorting by distance. In calculations,take the row with the shortest distance as never having been taken before
        ReDim xy(5, maxstns)
        ReDim minxy(5, maxstns)
        Dim progress As Integer


        Console.Write("Interpolating: ")
        Dim tlx, tly, brx, bry As Double 'These are geographic coords of the cell within which the station falls.
        Dim xavg, yavg, dist As Double

        tlx = ahdr.ulxmap + (ahdr.ncols / 2)
        tly = ahdr.ulymap - (ahdr.nrows / 2)
        brx = tlx + ahdr.xdim
        bry = tly + ahdr.ydim
        'cell center
        dist = Acos(Sin(tly * (PI / 180)) * Sin(bry * (PI / 180)) + Cos(tly * (PI / 180)) * Cos(bry * (PI / 180)) * Cos((brx - tlx) * (PI / 180))) * 6370.997
        'this is the distance in km -- NB: Earth's radius=6370.997km, and formula for distance gives answer in radians


        ReDim AtStationInterpolatedEstimates(numstns)
        'After this interpolation, the estimates must be co-interpolated from the relationship of the interpolation and the input. To do this, we need to first use least squares to establish the relationship between the input and output. The relationship found works ONLY for the values included within the LS analyis, so the whole thing depends on getting the input and output values DURING the LS analysis AND NOWHERE ELSE (especially not as in the interpolation routine below which must know not of the actual values at station data is actually being interpolated).
        'Put the values in the allstnsarray() as input x values,
        'then make the output y values the same value as input
        'The relationship created SHOULD be y=x
        Dim StationValuesLeastSquares As gisTypes.RegressionStats
        Dim InterpdValuesLeastSquares As gisTypes.RegressionStats
        Dim CointerpdValuesLeastSquares As gisTypes.RegressionStats
        Dim CoUninterpdValuesLeastSquares As gisTypes.RegressionStats


        Dim pntCnt As Integer

        'interpolate the points along the static energy ratio line
        Dim Station_X_value, Station_Y_value As Double, stn As Integer

        For stn = 1 To numstns
            ' A station whose background value lies in the missing range gets
            ' missingvalue_from without any neighbor search.
            If Not (StnValuesArray(stn) >= missingvalue_from And StnValuesArray(stn) <= missingvalue_to) Then
                If IEEERemainder(progress, 10) = 0 Then
                    Console.Write(" " & progress)
                End If
                progress = progress + 1

                ' Each station starts with a fresh neighbor buffer, and l counts the filled
                ' slots.
                ReDim xy(5, maxstns)

                For pntCnt = 1 To maxstns
                    For cel = 1 To 4
                        xy(cel, pntCnt) = 0
                    Next
                Next
                l = 0
                For pntCnt = 1 To numstns
                    ' Neighbors are screened on their own station value. Station stn itself is
                    ' also a candidate.
                    If Not (StationValuesArray(pntCnt) >= missingvalue_from And StationValuesArray(pntCnt) <= missingvalue_to) Then
                        ' Distances are measured from the center of the grid cell that holds
                        ' station stn, not from the station itself. Example: ulxmap 10, xdim
                        ' 0.5 and station x 11.3 give cell floor(2.6) = 2 and center 10 + 1 +
                        ' 0.25 = 11.25.
                        Dim tlcelx As Integer = Math.Floor((allstnsarray(stn, 1) - ahdr.ulxmap) / ahdr.xdim) 'this will keep giving the same value for increasing x, until the next cell and a higher value is reached
                        Dim tlcely As Integer = Math.Floor((ahdr.ulymap - allstnsarray(stn, 2)) / ahdr.ydim)
                        xavg = ahdr.ulxmap + (tlcelx * (ahdr.xdim)) + ahdr.xdim / 2
                        yavg = ahdr.ulymap - (tlcely * (ahdr.ydim)) - ahdr.ydim / 2
                        Station_X_value = allstnsarray(stn, 1)
                        Station_Y_value = allstnsarray(stn, 2)
                        Dim xval As Double = allstnsarray(pntCnt, 1)
                        Dim yval As Double = allstnsarray(pntCnt, 2)


                        'find the distance between station and the point being interpolated (in interpolation loop below)
                        If Sin(yavg * (PI / 180)) * Sin(yval * (PI / 180)) + Cos(yavg * (PI / 180)) * Cos(yval * (PI / 180)) * Cos((xval - xavg) * (PI / 180)) > 1 Then
                            dist = Acos(1) * 6370.997
                        Else
                            ' Spherical law of cosines: the central angle in radians times an
                            ' Earth radius of 6370.997 km. One degree of longitude along the
                            ' equator is 0.017453 rad, about 111.2 km.
                            dist = Acos(Sin(yavg * (PI / 180)) * Sin(yval * (PI / 180)) + Cos(yavg * (PI / 180)) * Cos(yval * (PI / 180)) * Cos((xval - xavg) * (PI / 180))) * 6370.997
                        End If
                        'the equation gives the distance in rads. Need to convert to degs and then to kms
                        'distance is in km,instead of deg used earlier

                        If dist <= maxdist Then
                            If (l < maxstns) Then
                                l = l + 1   '# of points within the shortest distance seen. This droping the 0 value on first round
                                xy(1, l) = xval
                                xy(2, l) = yval
                                xy(3, l) = StnValuesArray(pntCnt)
                                xy(4, l) = StationValuesArray(pntCnt)
                                ' A station exactly at the target would get weight 1/0. The
                                ' 0.1 km floor caps it, e.g. (1/0.1)^2 = 100 with pow_weight
                                ' 2.
                                If dist = 0 Then
                                    dist = 0.1
                                End If
                                xy(5, l) = dist
                                'put the distance in minxy(5..and find the cell/station data having the max distance so far
                                ReDim Preserve xcoord(l), ycoord(l), values(l)
                                'retain only those distances which meet the maridistnce condition: below we break out of the loop when l=maxstns

                                xcoord(l) = StnValuesArray(pntCnt)
                                ycoord(l) = StationValuesArray(pntCnt)
                                values(l) = (1 / dist) ^ pow_weight


                                If l = maxstns Then
                                    maxval = 0
                                    For i = 1 To l
                                        If xy(5, i) > maxval Then
                                            maxval = xy(5, i)
                                            maxpt = i   'the point satisfying, ie the station close enough and "responsible" for this point
                                        End If
                                    Next
                                End If
                            Else
                                ' The buffer is full here, so a new station gets in only by
                                ' replacing the farthest one kept (maxpt, at distance maxval).
                                ' A tie with maxval keeps the old station. maxval is computed
                                ' when l first reaches maxstns, so it is set before this
                                ' branch can run.
                                If dist < maxval Then

                                    xy(1, maxpt) = xval
                                    xy(2, maxpt) = yval
                                    xy(3, maxpt) = StnValuesArray(pntCnt)
                                    xy(4, maxpt) = StationValuesArray(pntCnt)
                                    If dist = 0 Then
                                        dist = 0.1
                                    End If
                                    xy(5, maxpt) = dist
                                    xcoord(maxpt) = StnValuesArray(pntCnt)
                                    ycoord(maxpt) = StationValuesArray(pntCnt)
                                    values(maxpt) = (1 / dist) ^ pow_weight

                                    'find the max dist again and then continue with next l++ in ml.cnt 
                                    maxval = 0
                                    For i = 1 To l
                                        If xy(5, i) > maxval Then
                                            maxval = xy(5, i)
                                            maxpt = i
                                        End If
                                    Next
                                End If
                            End If

                        End If
                    End If
                Next

                ' Normalize the weights so they sum to 1. Example: distances 1 and 2 km with
                ' pow_weight 2 give raw weights 1 and 0.25, which become 0.8 and 0.2. With l =
                ' 0 both loops are skipped.
                sumWt = 0
                For i = 1 To l
                    sumWt = sumWt + values(i) 'compute total weight 
                Next
                For i = 1 To l
                    values(i) = values(i) / sumWt
                Next
                ' ReDim Preserve may change only the last dimension, which here trims xy to
                ' the l stations actually kept.
                ReDim Preserve xy(5, l)


                'ok, just run the weighted regression. the results of interpolated value at station versus station value can be printed by calling regswa.bas/linregress ws to give the correlation and estimates of interpolation coefficients at station data values

                'interpoltaed at station values versus actual at stations - with backgrd
                If l >= minstns Then
                    'interpolate AND stick the interpolated values in the strninterpdvalue array
                    WeightedLeastSquaresSimpleLinear(l, xcoord, ycoord, values, CointerpdValuesLeastSquares, missingvalue_from, missingvalue_to)

                    'the errors below should be simply the result of bad data. For the present, skip.
                    If Double.IsInfinity(CointerpdValuesLeastSquares.Slope) Or Double.IsNaN(CointerpdValuesLeastSquares.Slope) Then
                        AtStationInterpolatedEstimates(stn) = 0
                        For i = 1 To l
                            AtStationInterpolatedEstimates(stn) += ycoord(i) * values(i) 'since both are actually same data, there is single value in the x values equal to y values
                            'values above are the weights
                        Next
                        ' Both branches clamp the estimate to
                        ' minpermissiblevalue..maxpermissiblevalue.
                        If AtStationInterpolatedEstimates(stn) <= minpermissiblevalue Then
                            AtStationInterpolatedEstimates(stn) = minpermissiblevalue
                        End If
                        If AtStationInterpolatedEstimates(stn) >= maxpermissiblevalue Then
                            AtStationInterpolatedEstimates(stn) = maxpermissiblevalue
                        End If
                    Else
                        'we can't use LS cointerpd value for stations ratios where the ratio where the x values (ie.the interpd value) all tend to itself owing to weighting...got to do with the weighting and the fact that apart from station closet, the rest tend to be far away, so their values are viurtually nonexistent and the x value,s ie the interpd values, tend to be a constant equal the that of the closest station (see IEEE.Remainder line in the code to create the x and y coordinates in the ingir data files).
                        'hence the value above using weighted average

                        'Reason - for some reasons (perhaps when doing many years at the same time), some of the values are being groups at the values around 7.3 to 7.4 in the x-axis.These values by chance seem to have the y values around 2 which result in a slope of 0.6 or so which is obviously infinity which, unless controlled, introduces unduly big values for interpolating ucertain stations which have these values.
                        AtStationInterpolatedEstimates(stn) = StnValuesArray(stn) * CointerpdValuesLeastSquares.Slope + CointerpdValuesLeastSquares.Intercept

                        If AtStationInterpolatedEstimates(stn) <= minpermissiblevalue Then
                            AtStationInterpolatedEstimates(stn) = minpermissiblevalue
                        End If
                        If AtStationInterpolatedEstimates(stn) >= maxpermissiblevalue Then
                            AtStationInterpolatedEstimates(stn) = maxpermissiblevalue
                        End If
                    End If
                Else
                    ' With fewer than minstns neighbors within maxdist, the estimate is
                    ' missingvalue_from.
                    AtStationInterpolatedEstimates(stn) = missingvalue_from
                End If
            Else
                AtStationInterpolatedEstimates(stn) = missingvalue_from
            End If


        Next
        Console.WriteLine()
        Console.WriteLine("Interpolation Done")
    End Sub

    ''' <summary>
    ''' Fills every grid cell, row-major and 0-based, with an inverse-distance average of up to
    ''' maxstns nearest stations within maxdist, blended with a constant default term. Results
    ''' are converted to Short.
    ''' </summary>
    Overloads Public Sub interpolation_idw_simple(ByRef interpolatedarray As Short(), ByVal ahdr As gisTypes.BilHeader, ByVal minstns As Integer, ByVal maxstns As Integer, ByVal maxdist As Double, ByVal maxeffectivedist As Double, ByVal forcedLongRangeValue As Single, ByVal fuzz_factor As Single, ByVal pow_wt As Single, ByVal numstns As Integer, ByRef allstnsarray As Double(,), ByRef ValuesArray As Double(), ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer)
        'idw as simple as can be

        ReDim interpolatedarray(ahdr.nrows * ahdr.ncols - 1)
        Dim maxpt As Integer, tempval As Int16
        Dim maxval, sumWeightedval, sumWt, xavg, yavg, dist As Double
        Dim r, c, i, ii, l, cel, j As Integer
        Dim defaultlongrangevalue As Double


        'short ratios are produced by interpolating using the station monthly ratios and the NORMALS MONTHLY grids. Note that when short ratio is multipled by the normal grid, the synoptic is produced.We keep the UNFORCED long term pattern to interpolate the short term pattern. Instead of a plain default (say, 0 and 1 for ratios and absolute monthly respectively) or plain average(after excluding all 0s of course) we find, using the extracted station values of the normals grids, maps of calculated long-term patterns (see logbook vol3 for code snippets) .


        'these defatult values are used in the IDW interpolation
        Dim sumvalue As Double = 0
        Dim counter As Integer = 0
        ' The forced value is used unless, converted to an integer, it falls inside the
        ' missing range. In that case the default is the mean of all non-missing station
        ' values. If every station is missing, counter is 0 and the mean is NaN.
        If CInt(forcedLongRangeValue) >= missingvalue_from And CInt(forcedLongRangeValue) <= missingvalue_to Then
            For i = 1 To numstns
                'Ocassionally (rarely) there s2: occur "background" 0 values where normal is actually zero but sun is positive. These sort n terms result in the ratio (0+1)/0+1) having 0/0 and giving a long term pattern value of 0 which messess up the interp. so if 
                'a background value occurs, dont include in calc of monthly "default"
                If Not (ValuesArray(i) >= missingvalue_from And ValuesArray(i) <= missingvalue_to) Then
                    counter = counter + 1
                    sumvalue = sumvalue + ValuesArray(i)
                End If
            Next
            defaultlongrangevalue = sumvalue / counter
        Else
            defaultlongrangevalue = forcedLongRangeValue
        End If

        Dim tlx, tly, brx, bry As Double 'These are geographic coords of the cell within which the station falls.
        ' distFromStation is the great-circle length of one cell diagonal near the grid
        ' center, scaled by fuzz_factor. It is added to every station distance, so no weight
        ' can exceed 1/distFromStation^pow_wt. Example: 0.1 degree cells near the equator give
        ' about 15.7 km, and fuzz_factor 0.5 makes that about 7.9 km.
        tlx = ahdr.ulxmap + (ahdr.ncols * ahdr.xdim / 2)
        tly = ahdr.ulymap - (ahdr.nrows * ahdr.ydim / 2)
        brx = tlx + ahdr.xdim
        bry = tly + ahdr.ydim
        'cell center
        Dim distFromStation As Double = Acos(Sin(tly * (PI / 180)) * Sin(bry * (PI / 180)) + Cos(tly * (PI / 180)) * Cos(bry * (PI / 180)) * Cos((brx - tlx) * (PI / 180))) * 6370.997 * fuzz_factor
        'this is the distance in km -- NB: Earth's radius=6370.997km, and formula for distance gives answer in radians

        Dim global_const_weightedValue As Double = defaultlongrangevalue / (maxeffectivedist + distFromStation) ^ pow_wt
        Dim global_const_weight As Double = 1 / (maxeffectivedist + distFromStation) ^ pow_wt
        Console.WriteLine("global_const_weighted_value: " & global_const_weightedValue)
        Console.WriteLine("global_const_weight: " & global_const_weight)
        'interpolate the points along the static energy ratio line
        Dim tempArray(maxstns, 4) As Double
        Console.Write("Interpolating: ")
        For r = 0 To ahdr.nrows - 1
            If (IEEERemainder(r, 10) = 0) Then
                Console.Write(" " & r)
            End If

            For c = 0 To ahdr.ncols - 1

                For i = 1 To maxstns
                    For cel = 1 To 4
                        tempArray(i, cel) = 0
                    Next
                Next
                l = 0
                For j = 1 To numstns
                    If Not (ValuesArray(j) >= missingvalue_from And ValuesArray(j) <= missingvalue_to) Then
                        'defaultlongrangevalue is a constant computed from all the non-missing stations. Where there are no stations at all, a constant MeteoNorm value should be MeteoNorm's pattern value for the point exactly at the center of the subgrid
                        xavg = ahdr.ulxmap + (c * ahdr.xdim) + ahdr.xdim / 2
                        yavg = ahdr.ulymap - (r * ahdr.ydim) - ahdr.ydim / 2
                        Dim xval As Double = allstnsarray(j, 1)
                        Dim yval As Double = allstnsarray(j, 2)

                        'find the distance between station and the point being interpolated (in interpolation loop below)
                        If Sin(yavg * (PI / 180)) * Sin(yval * (PI / 180)) + Cos(yavg * (PI / 180)) * Cos(yval * (PI / 180)) * Cos((xval - xavg) * (PI / 180)) > 1 Then
                            dist = Acos(1) * 6370.997
                        Else
                            dist = Acos(Sin(yavg * (PI / 180)) * Sin(yval * (PI / 180)) + Cos(yavg * (PI / 180)) * Cos(yval * (PI / 180)) * Cos((xval - xavg) * (PI / 180))) * 6370.997
                        End If

                        'the equation gives the distance in rads. Need to convert to degs and then to kms
                        'distance is in km,instead of deg used earlier
                        If dist <= maxdist Then
                            If (l < maxstns) Then
                                l = l + 1   '# of points within the shortest distance seen. This droping the 0 value on first round
                                tempArray(l, 1) = xval
                                tempArray(l, 2) = yval
                                tempArray(l, 3) = ValuesArray(j)

                                ' 0.1 km floor keeps 1/(d + distFromStation) finite even when
                                ' distFromStation is 0.
                                If dist = 0 Then
                                    dist = 0.1
                                End If
                                tempArray(l, 4) = dist

                                'put the distance in minxy(5..and find the cell/station data having the max distance so far
                                If l = maxstns Then
                                    maxVal = 0
                                    For i = 1 To l
                                        If tempArray(i, 4) > maxVal Then
                                            maxVal = tempArray(i, 4)
                                            maxpt = i   'the point satisfying, ie the station close enough and "responsible" for this point
                                        End If
                                    Next
                                End If
                            Else
                                ' Buffer full: a nearer station replaces the farthest kept
                                ' one, and the farthest is then found again.
                                If dist < maxVal Then
                                    tempArray(maxpt, 1) = xval
                                    tempArray(maxpt, 2) = yval
                                    tempArray(maxpt, 3) = ValuesArray(j)
                                    If dist = 0 Then
                                        dist = 0.1
                                    End If
                                    tempArray(maxpt, 4) = dist
                                    'find the max dist again and then continue with next i++ in ml.cnt 
                                    maxVal = 0
                                    For i = 1 To l
                                        If tempArray(i, 4) > maxVal Then
                                            maxVal = tempArray(i, 4)
                                            maxpt = i
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                Next

                'compute inverse distance to a power weighted sum of values for the case of 3 or more values
                sumWeightedval = global_const_weightedValue
                sumWt = global_const_weight

                If l >= minstns Then
                    'this removes distant stations (outside the search radius) from impacting the interpolated value
                    For i = 1 To l
                        sumWt += 1 / (tempArray(i, 4) + distFromStation) ^ pow_wt
                        sumWeightedval += tempArray(i, 3) / (tempArray(i, 4) + distFromStation) ^ pow_wt
                    Next
                    ' CShort rounds half to even and throws OverflowException outside
                    ' -32768..32767.
                    interpolatedarray((r * ahdr.ncols) + c) = CShort(sumWeightedval / sumWt)
                Else
                    ' With fewer than minstns neighbors, the cell takes missingvalue_from, not
                    ' a default-only estimate.
                    interpolatedarray((r * ahdr.ncols) + c) = missingvalue_from
                End If
            Next

            PercentDone = (r * 100) / ahdr.nrows
        Next
        Console.WriteLine()
        Console.WriteLine("Interpolation Done")
    End Sub

    ''' <summary>
    ''' Same as the Short overload, but it stores the unrounded result as Single, with no Short
    ''' range limit.
    ''' </summary>
    Overloads Public Sub interpolation_idw_simple(ByRef interpolatedarray As Single(), ByVal ahdr As gisTypes.BilHeader, ByVal minstns As Integer, ByVal maxstns As Integer, ByVal maxdist As Double, ByVal maxeffectivedist As Double, ByVal forcedLongRangeValue As Single, ByVal fuzz_factor As Single, ByVal pow_wt As Single, ByVal numstns As Integer, ByRef allstnsarray As Double(,), ByRef ValuesArray As Double(), ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer)
        'idw as simple as can be

        ReDim interpolatedarray(ahdr.nrows * ahdr.ncols - 1)
        Dim maxpt As Integer, tempval As Int16
        Dim maxval, sumWeightedval, sumWt, xavg, yavg, dist As Double
        Dim r, c, i, ii, l, cel, j As Integer
        Dim defaultlongrangevalue As Double


        'short ratios are produced by interpolating using the station monthly ratios and the NORMALS MONTHLY grids. Note that when short ratio is multipled by the normal grid, the synoptic is produced.We keep the UNFORCED long term pattern to interpolate the short term pattern. Instead of a plain default (say, 0 and 1 for ratios and absolute monthly respectively) or plain average(after excluding all 0s of course) we find, using the extracted station values of the normals grids, maps of calculated long-term patterns (see logbook vol3 for code snippets) .


        'these defatult values are used in the IDW interpolation
        Dim sumvalue As Double = 0
        Dim counter As Integer = 0
        ' The same default rule as the Short overload: the forced value is used unless it
        ' falls in the missing range, in which case the default is the station mean.
        If CInt(forcedLongRangeValue) >= missingvalue_from And CInt(forcedLongRangeValue) <= missingvalue_to Then
            For i = 1 To numstns
                'Ocassionally (rarely) there s2: occur "background" 0 values where normal is actually zero but sun is positive. These sort n terms result in the ratio (0+1)/0+1) having 0/0 and giving a long term pattern value of 0 which messess up the interp. so if 
                'a background value occurs, dont include in calc of monthly "default"
                If Not (ValuesArray(i) >= missingvalue_from And ValuesArray(i) <= missingvalue_to) Then
                    counter = counter + 1
                    sumvalue = sumvalue + ValuesArray(i)
                End If
            Next
            defaultlongrangevalue = sumvalue / counter
        Else
            defaultlongrangevalue = forcedLongRangeValue
        End If

        Dim tlx, tly, brx, bry As Double 'These are geographic coords of the cell within which the station falls.
        tlx = ahdr.ulxmap + (ahdr.ncols * ahdr.xdim / 2)
        tly = ahdr.ulymap - (ahdr.nrows * ahdr.ydim / 2)
        brx = tlx + ahdr.xdim
        bry = tly + ahdr.ydim
        'cell center
        Dim distFromStation As Double = Acos(Sin(tly * (PI / 180)) * Sin(bry * (PI / 180)) + Cos(tly * (PI / 180)) * Cos(bry * (PI / 180)) * Cos((brx - tlx) * (PI / 180))) * 6370.997 * fuzz_factor
        'this is the distance in km -- NB: Earth's radius=6370.997km, and formula for distance gives answer in radians
        Dim global_const_weightedValue As Double = defaultlongrangevalue / (maxeffectivedist + distFromStation) ^ pow_wt
        Dim global_const_weight As Double = 1 / (maxeffectivedist + distFromStation) ^ pow_wt
        Console.WriteLine("global_const_weighted_value: " & global_const_weightedValue)
        Console.WriteLine("global_const_weight: " & global_const_weight)

        'interpolate the points along the static energy ratio line
        Dim tempArray(maxstns, 4) As Double
        Console.Write("Interpolating: ")
        For r = 0 To ahdr.nrows - 1
            If (IEEERemainder(r, 10) = 0) Then
                Console.Write(" " & r)
            End If

            For c = 0 To ahdr.ncols - 1

                For i = 1 To maxstns
                    For cel = 1 To 4
                        tempArray(i, cel) = 0
                    Next
                Next
                l = 0
                For j = 1 To numstns
                    If Not (ValuesArray(j) >= missingvalue_from And ValuesArray(j) <= missingvalue_to) Then
                        'defaultlongrangevalue is a constant computed from all the non-missing stations. Where there are no stations at all, a constant MeteoNorm value should be MeteoNorm's pattern value for the point exactly at the center of the subgrid
                        xavg = ahdr.ulxmap + (c * ahdr.xdim) + ahdr.xdim / 2
                        yavg = ahdr.ulymap - (r * ahdr.ydim) - ahdr.ydim / 2
                        Dim xval As Double = allstnsarray(j, 1)
                        Dim yval As Double = allstnsarray(j, 2)

                        'find the distance between station and the point being interpolated (in interpolation loop below)
                        If Sin(yavg * (PI / 180)) * Sin(yval * (PI / 180)) + Cos(yavg * (PI / 180)) * Cos(yval * (PI / 180)) * Cos((xval - xavg) * (PI / 180)) > 1 Then
                            dist = Acos(1) * 6370.997
                        Else
                            dist = Acos(Sin(yavg * (PI / 180)) * Sin(yval * (PI / 180)) + Cos(yavg * (PI / 180)) * Cos(yval * (PI / 180)) * Cos((xval - xavg) * (PI / 180))) * 6370.997
                        End If

                        'the equation gives the distance in rads. Need to convert to degs and then to kms
                        'distance is in km,instead of deg used earlier
                        If dist <= maxdist Then
                            If (l < maxstns) Then
                                l = l + 1   '# of points within the shortest distance seen. This droping the 0 value on first round
                                tempArray(l, 1) = xval
                                tempArray(l, 2) = yval
                                tempArray(l, 3) = ValuesArray(j)

                                If dist = 0 Then
                                    dist = 0.1
                                End If
                                tempArray(l, 4) = dist

                                'put the distance in minxy(5..and find the cell/station data having the max distance so far
                                If l = maxstns Then
                                    maxVal = 0
                                    For i = 1 To l
                                        If tempArray(i, 4) > maxVal Then
                                            maxVal = tempArray(i, 4)
                                            maxpt = i   'the point satisfying, ie the station close enough and "responsible" for this point
                                        End If
                                    Next
                                End If
                            Else
                                If dist < maxVal Then
                                    tempArray(maxpt, 1) = xval
                                    tempArray(maxpt, 2) = yval
                                    tempArray(maxpt, 3) = ValuesArray(j)
                                    If dist = 0 Then
                                        dist = 0.1
                                    End If
                                    tempArray(maxpt, 4) = dist
                                    'find the max dist again and then continue with next i++ in ml.cnt 
                                    maxVal = 0
                                    For i = 1 To l
                                        If tempArray(i, 4) > maxVal Then
                                            maxVal = tempArray(i, 4)
                                            maxpt = i
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                Next

                'compute inverse distance to a power weighted sum of values for the case of 3 or more values
                sumWeightedval = global_const_weightedValue
                sumWt = global_const_weight

                If l >= minstns Then
                    'this removes distant stations (outside the search radius) from impacting the interpolated value
                    For i = 1 To l
                        sumWt += 1 / (tempArray(i, 4) + distFromStation) ^ pow_wt
                        sumWeightedval += tempArray(i, 3) / (tempArray(i, 4) + distFromStation) ^ pow_wt
                    Next
                    ' Unlike the Short overload, the ratio is stored without rounding.
                    interpolatedarray((r * ahdr.ncols) + c) = (sumWeightedval / sumWt)
                Else
                    interpolatedarray((r * ahdr.ncols) + c) = missingvalue_from
                End If
            Next

            PercentDone = (r * 100) / ahdr.nrows
        Next
        Console.WriteLine()
        Console.WriteLine("Interpolation Done")
    End Sub
    ''' <summary>
    ''' Runs cross-validation with the chosen IDW variant, producing estimates with and without
    ''' each station. It then writes the station-by-station results and a regression of the
    ''' with-station estimates (X) against the left-out estimates (Y).
    ''' </summary>
    Public Sub CrossValidateInterpolation(ByRef interpolatedarrayNoBackgrd As Double(), ByRef interpolatedarray1remNoBackgrd As Double(), ByVal minstns As Integer, ByVal maxstns As Integer, ByVal maxdist As Double, ByVal maxeffectivedist As Double, ByVal forcedLongRangeValue As Single, ByVal fuzz_factor As Single, ByVal pow_wt As Single, ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer, ByVal numstns As Integer, ByVal allstnnames As String(), ByRef allstnsarray As Double(,), ByRef ValuesArray As Double(), ByVal ahdr As gisTypes.BilHeader, ByRef crossvalarray As Double(,), ByVal outputallstatsfile As String, ByVal appendtoexistingfile As Boolean, ByVal stngroup_identifier As String, ByVal outputfile As String, Optional ByVal int_algorithm As String = "idw_o", Optional ByVal minCrossValDist As Double = 0)
        ' Any int_algorithm other than "idw_o" or "idw_s" leaves both arrays filled with the
        ' zeros that ReDim gives.
        ReDim interpolatedarray1remNoBackgrd(numstns), interpolatedarrayNoBackgrd(numstns)

        If int_algorithm = "idw_o" Then
            Console.WriteLine("Interpolation of ratio grid done using ordinary idw")
            ' The ordinary variant takes neither maxeffectivedist nor forcedLongRangeValue.
            crossvalidation_idw_ordinary( _
                    interpolatedarrayNoBackgrd, _
                    interpolatedarray1remNoBackgrd, _
                    ahdr, minstns, maxstns, maxdist, _
                    fuzz_factor, pow_wt, numstns, _
                    allstnsarray, ValuesArray, _
                    missingvalue_from, missingvalue_to, _
                    minCrossValDist)


        ElseIf int_algorithm = "idw_s" Then
            Console.WriteLine("Interpolation of ratio grid done using simple idw")

            crossvalidation_idw_simple( _
                    interpolatedarrayNoBackgrd, _
                    interpolatedarray1remNoBackgrd, _
                    ahdr, minstns, maxstns, maxdist, _
                    maxeffectivedist, forcedLongRangeValue, _
                    fuzz_factor, pow_wt, numstns, _
                    allstnsarray, ValuesArray, _
                    missingvalue_from, missingvalue_to, _
                    minCrossValDist)
        End If

        Dim wscoeffs() As Double
        Dim r, i As Integer
        Dim stncnt As Integer = 0
        Dim strnames() As String
        Dim stnxyarray(,) As Double, strninterpdvalueatstn() As Double, strninterpdvalueoutofstn() As Double, strnvalue() As Double

        ' Compacts the stations with non-missing values into 1-based arrays. crossvalarray row
        ' 1 holds the with-station estimate and row 2 the left-out one. Stations index the
        ' second dimension because ReDim Preserve can grow only the last one.
        For i = 1 To numstns
            If Not (ValuesArray(i) >= missingvalue_from And ValuesArray(i) <= missingvalue_to) Then
                stncnt = stncnt + 1
                ReDim Preserve crossvalarray(2, stncnt)
                ReDim Preserve strnames(stncnt), strninterpdvalueatstn(stncnt), strninterpdvalueoutofstn(stncnt), strnvalue(stncnt)
                strninterpdvalueatstn(stncnt) = interpolatedarrayNoBackgrd(i)
                strninterpdvalueoutofstn(stncnt) = interpolatedarray1remNoBackgrd(i)
                crossvalarray(1, stncnt) = interpolatedarrayNoBackgrd(i)
                crossvalarray(2, stncnt) = interpolatedarray1remNoBackgrd(i)
                strnames(stncnt) = allstnnames(i)
                strnvalue(stncnt) = ValuesArray(i)
            End If
        Next
        ReDim stnxyarray(stncnt, 2)
        Dim n As Integer = 0
        ' This pass must use the same filter as the one above so that coordinates line up with
        ' strnames by index.
        For i = 1 To numstns
            If Not (ValuesArray(i) >= missingvalue_from And ValuesArray(i) <= missingvalue_to) Then
                n = n + 1
                stnxyarray(n, 1) = allstnsarray(i, 1)
                stnxyarray(n, 2) = allstnsarray(i, 2)
            End If
        Next


        Dim sublabel_text As String
        'stnxyarray dimensions is stations by x and y - must be been loaded when exctracted grids can be made as would need station coords
        sublabel_text = "Name, Long, Lat, StationValue, " & _
                        "IDW-InterpolatedAtStationValue, " & _
                        "Crossvalidated-IDW-Interpolatedvalue"
        'These are for the predicted x and y coords for the interpolation in and out of stations respectively
        PrintOutAllGeographicXandY_multiplevariables(strnames, stnxyarray, strnvalue, strninterpdvalueatstn, _
                                        strninterpdvalueoutofstn, sublabel_text, stncnt, outputfile, False, "")


        ' The regression is given all numstns entries, together with the missing-range bounds.
        LeastSquaresSimpleLinear(numstns, interpolatedarrayNoBackgrd, interpolatedarray1remNoBackgrd, wscoeffs, missingvalue_from, missingvalue_to)
        PrintOutLSqValidationStats(wscoeffs, outputfile, "Cross-validated statistical analysis comparing IDW-interpolated value with station included (X) and station excluded (Y) for " + outputfile, True, False)


        'Overload BELOW with stnxyarray and stncnt
        sublabel_text = "Name, FileName, Long, Lat, StationValue, " & _
                        "IDW-InterpolatedAtStationValue, " & _
                        "Crossvalidated-IDW-Interpolatedvalue"
        ' Writes the same rows again to the combined stats file, using appendtoexistingfile
        ' and the group tag. This header lists an extra FileName column.
        PrintOutAllGeographicXandY_multiplevariables(strnames, stnxyarray, strnvalue, strninterpdvalueatstn, _
                                        strninterpdvalueoutofstn, sublabel_text, stncnt, _
                                        outputallstatsfile, appendtoexistingfile, stngroup_identifier)

    End Sub

End Class
