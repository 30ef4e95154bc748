' Estimates values at weather-station locations from their neighbours for cross-validation, by
' inverse-distance weighting or kriging, and provides helpers that pick the nearest stations to a
' point. Every distance is a great-circle distance in km on a sphere of radius 6370.997 km.
' Stations whose value lies in the inclusive range missingvalue_from..missingvalue_to are skipped
' everywhere. Station arrays are 1-based: allstnsarray(n, 1) is longitude, allstnsarray(n, 2) is
' latitude in degrees, and ValuesArray(n) is the value. The cross-validation routines place each
' station at the centre of its grid cell in the BilHeader. They then build two neighbour sets: a
' full one and a "1rem" one that leaves the station out. Each set goes through the same
' fill-then-replace-the-furthest selection, and the results are written to output arrays resized
' to numstns.
Option Strict Off
Option Explicit On

Imports gisconversions
Imports gisTypes

Partial Public Class Interpolate

    ''' <summary>
    ''' Backing value for PercentDone; none of the routines below read or write it, so it holds
    ''' whatever the caller last set.
    ''' </summary>
    Private pcdone As Integer

    Public ErrorMessage As String = ""
    Public userMaps() As VectorMapSet

    ''' <summary>
    ''' Passes values straight through to pcdone with no range check, so any integer can be stored.
    ''' </summary>
    Public Property PercentDone() As Integer
        Get
            PercentDone = pcdone
        End Get
        Set(ByVal Value As Integer)
            pcdone = Value
        End Set
    End Property

    ''' <summary>
    ''' For every station with a valid value, finds the distance to its nearest other valid station
    ''' within maxdist, then averages those nearest distances. Only stations that had at least one
    ''' such neighbour count. Pairs 0.1 km apart or closer are treated as the same site and ignored.
    ''' Example: nearest-neighbour distances of 10, 10 and 25 km give (10 + 10 + 25) / 3 = 15 km. If
    ''' no station has a neighbour in range, the return value is never assigned and the function
    ''' returns 0. The work grows with the square of numstns.
    ''' </summary>
    Public Function CalcAvgNearestStationDistance(ByVal maxdist As Double, ByVal numstns As Integer, ByRef allstnsarray(,) As Double, ByRef ValuesArray() As Double, ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer) As Double

        Dim numValid As Integer = 0

        numValid = 0

        'Calculate average nearest station distance

        Dim dist As Double
        Dim lat1 As Double, lon1 As Double, lat2 As Double, lon2 As Double
        Dim tmpdist As Double

        Dim i, s_i As Integer

        Dim totdist As Double
        ' Set when station i finds at least one qualifying neighbour, which decides whether i
        ' enters the average.
        Dim CalcSampleDistanceSum As Boolean

        ' Station indices run 1..numstns; index 0 of both arrays is never read.
        For i = 1 To numstns

            ' Reset for each station so a neighbour found for the previous station cannot count
            ' for this one.
            CalcSampleDistanceSum = False

            'Skip missing values
            If Not (ValuesArray(i) >= missingvalue_from And ValuesArray(i) <= missingvalue_to) Then

                'id is excluded from nearest distance calc
                tmpdist = maxdist + 1

                ' The inner scan compares station i with every valid station, itself included.
                ' tmpdist is seeded one km beyond maxdist, so the first accepted neighbour, at
                ' most maxdist away, always lowers it.
                For s_i = 1 To numstns
                    'Skip missing values
                    If Not (ValuesArray(s_i) >= missingvalue_from And ValuesArray(s_i) <= missingvalue_to) Then

                        ' Column 1 holds longitude and column 2 latitude, both in degrees.
                        lon1 = allstnsarray(i, 1)
                        lat1 = allstnsarray(i, 2)
                        lon2 = allstnsarray(s_i, 1)
                        lat2 = allstnsarray(s_i, 2)

                        ' Declared without a type, so with Option Strict Off it is an Object
                        ' holding the Double; the comparison and Math.Acos below work on it
                        ' through late binding.
                        Dim tmparg
                        ' Spherical law of cosines: the cosine of the central angle between the
                        ' two points, with degrees turned into radians by multiplying by pi/180.
                        tmparg = (Math.Sin(lat1 * 0.017453292519943295) * Math.Sin(lat2 * 0.017453292519943295) + Math.Cos(lat1 * 0.017453292519943295) * Math.Cos(lat2 * 0.017453292519943295) * Math.Cos((lon2 - lon1) * 0.017453292519943295))
                        'if due to precision problems tmparg comes out significantly larger than 1 - set to exactly 1
                        If tmparg > 1 Then tmparg = 1

                        ' The central angle in radians times the radius gives km; two points one
                        ' degree of latitude apart come out at about 111.2 km.
                        dist = Math.Acos(tmparg) * 6370.997

                        If dist <= maxdist Then
                            ' Drops the station itself and any neighbour at 0.1 km or closer, so
                            ' co-located stations never produce a nearest distance of zero.
                            If Not i = s_i And Not dist <= 0.1 Then
                                If dist < tmpdist Then tmpdist = dist
                                CalcSampleDistanceSum = True
                            End If
                        End If

                    End If
                Next s_i

                ' Stations with no neighbour in range are left out entirely, so they do not pull
                ' the average toward maxdist + 1.
                If CalcSampleDistanceSum Then
                    numValid = numValid + 1
                    totdist = totdist + tmpdist
                End If
            End If

        Next

        ' With numValid = 0 the division is skipped and the function keeps its default result of
        ' 0.
        If numValid > 0 Then
            CalcAvgNearestStationDistance = totdist / numValid
        End If


    End Function

    ''' <summary>
    ''' Removes the crossvalidation station value from the interpolated value.This ensures that crossvalidation results for stations are not esimiated from the station. (see below for kriging)
    ''' </summary>
    Public Sub crossvalidation_idw_ordinary(ByRef interpolatedstationarray() As Double, ByRef interpolatedStationArrayOneRemoved() As Double, _
                                            ByVal ahdr As BilHeader, _
                                            ByVal minstns As Integer, _
                                            ByVal maxstns As Integer, _
                                            ByVal maxdist As Double, _
                                            ByVal fuzz_factor As Single, _
                                            ByVal pow_wt As Single, _
                                            ByVal numstns As Integer, ByRef allstnsarray(,) As Double, ByRef ValuesArray() As Double, _
                                            ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer, ByVal minCrossValDist As Double)


        ' For each station, interpolates a value at the centre of the grid cell holding it, twice.
        ' The full set (stncount, usedstnsarray) may include the station itself. The leave-one-out
        ' set (the 1rem variables) drops the station itself, neighbours within 0.1 km, and
        ' neighbours nearer than minCrossValDist. Both use inverse-distance weights 1/(d +
        ' tmplimit)^pow_wt over at most maxstns neighbours within maxdist. If fewer than minstns
        ' neighbours are found, the result is missingvalue_from.
        Dim stncount As Integer
        Dim stncount1rem As Integer

        ' slot is the row that currently holds the furthest selected neighbour, and furthestdist
        ' is its distance. Both are recomputed in the same station pass when the set first fills,
        ' before any read.
        Dim slot As Integer, slot1rem As Integer
        Dim furthestdist As Double, furthestdist1rem As Double
        Dim weitotal As Double, weitotal1rem As Double
        Dim weivaltotal As Double, weivaltotal1rem As Double

        Dim pstn As Integer
        Dim stn As Integer
        Dim datacolumn As Integer
        Dim i As Integer

        Dim pstn_col As Integer
        Dim pstn_row As Integer
        Dim pstn_x As Double
        Dim pstn_y As Double

        Dim dist As Double
        Dim stn_x As Double
        Dim stn_y As Double

        Dim tmplimit As Double

        ' Rows 1..maxstns hold one neighbour each: column 1 longitude, 2 latitude, 3 value, 4
        ' distance in km. Row 0 and column 0 stay unused. The tables are allocated once and
        ' cleared for every station.
        Dim usedstnsarray(maxstns, 4) As Double
        Dim usedstnsarray1rem(maxstns, 4) As Double

        Console.Write("Interpolating: ")

        Dim pix_longitude, pix_latitude, pix_ll_longitude, pix_ll_latitude As Double

        ' Centre of the whole grid: the upper-left corner plus half the grid extent, with ydim
        ' subtracted because rows run downward from ulymap.
        pix_longitude = ahdr.ulxmap + ahdr.ncols * ahdr.xdim / 2
        pix_latitude = ahdr.ulymap - ahdr.nrows * ahdr.ydim / 2

        ' A second point shifted from the grid centre by one xdim in longitude and one ydim in
        ' latitude, i.e. one cell diagonal away.
        pix_ll_longitude = pix_longitude + ahdr.xdim
        ' tmplimit below is the great-circle distance between these two points times fuzz_factor.
        ' With 0.1 degree cells at the equator the diagonal is about 15.7 km, and fuzz_factor 0.5
        ' makes tmplimit about 7.9 km. It is added to every neighbour distance, so even a
        ' neighbour at the cell centre gets a finite weight.
        pix_ll_latitude = pix_latitude + ahdr.ydim

        'fuzz factor is in km - since dist is calculated in km so also tmplimit will be in km.
        ' its purpose is to prevent to strong local influence of a single stations which may lead to interpolation artefacts
        tmplimit = Math.Acos(Math.Sin(pix_latitude * 0.017453292519943295) * Math.Sin(pix_ll_latitude * 0.017453292519943295) + Math.Cos(pix_latitude * 0.017453292519943295) * Math.Cos(pix_ll_latitude * 0.017453292519943295) * Math.Cos((pix_ll_longitude - pix_longitude) * 0.017453292519943295)) * 6370.997 * fuzz_factor


        ' Both outputs are replaced with fresh zero-filled arrays indexed 0..numstns, discarding
        ' anything the caller passed in.
        ReDim interpolatedStationArrayOneRemoved(numstns)
        ReDim interpolatedstationarray(numstns)

        For pstn = 1 To numstns

            ' Clears both neighbour tables so entries from the previous station cannot leak into
            ' this one.
            For stn = 1 To maxstns
                For datacolumn = 1 To 4
                    usedstnsarray(stn, datacolumn) = 0
                    usedstnsarray1rem(stn, datacolumn) = 0
                Next datacolumn
            Next stn

            stncount = 0
            stncount1rem = 0

            ' Column and row of the cell containing the station, found by flooring its offset from
            ' the upper-left corner in cell units. With ulxmap 10, xdim 0.5 and longitude 11.3 the
            ' column is floor(2.6) = 2.
            pstn_col = Math.Floor((allstnsarray(pstn, 1) - ahdr.ulxmap) / ahdr.xdim)
            pstn_row = Math.Floor((ahdr.ulymap - allstnsarray(pstn, 2)) / ahdr.ydim)

            ' Centre of that cell: in the example, 10 + 2 * 0.5 + 0.25 = 11.25. All distances for
            ' this station are measured from here, not from its exact coordinates.
            pstn_x = ahdr.ulxmap + pstn_col * ahdr.xdim + (ahdr.xdim / 2)
            pstn_y = ahdr.ulymap - pstn_row * ahdr.ydim - (ahdr.ydim / 2)

            ' Every station with a valid value is a candidate, the target included; the full and
            ' leave-one-out sets are filled independently from this one scan.
            For stn = 1 To numstns

                'Skip missing values
                If Not (ValuesArray(stn) >= missingvalue_from And ValuesArray(stn) <= missingvalue_to) Then

                    stn_x = allstnsarray(stn, 1)
                    stn_y = allstnsarray(stn, 2)

                    Dim tmparg
                    ' Same great-circle formula as above, from the cell centre to the candidate
                    ' station.
                    tmparg = (Math.Sin(pstn_y * 0.017453292519943295) * Math.Sin(stn_y * 0.017453292519943295) + Math.Cos(pstn_y * 0.017453292519943295) * Math.Cos(stn_y * 0.017453292519943295) * Math.Cos((stn_x - pstn_x) * 0.017453292519943295))
                    'if due to precision problems tmparg comes out significantly larger than 1 - set to exactly 1
                    If tmparg > 1 Then tmparg = 1

                    dist = Math.Acos(tmparg) * 6370.997

                    ' A candidate beyond maxdist enters neither set.
                    If dist <= maxdist Then
                        ' Leave-one-out filter. Besides the target itself, it drops anything 0.1
                        ' km or closer to the cell centre or nearer than minCrossValDist, so a
                        ' duplicate of the target at the same spot cannot stand in for it.
                        If Not pstn = stn And Not dist <= 0.1 And dist >= minCrossValDist Then

                            'Finds x most close values and substitues id for first, second, etc. closest

                            If stncount1rem < maxstns Then
                                ' While the set has room, the candidate is appended. When the
                                ' count reaches maxstns, the furthest entry is located for later
                                ' replacement.
                                stncount1rem = stncount1rem + 1
                                usedstnsarray1rem(stncount1rem, 1) = stn_x
                                usedstnsarray1rem(stncount1rem, 2) = stn_y
                                usedstnsarray1rem(stncount1rem, 3) = ValuesArray(stn)
                                usedstnsarray1rem(stncount1rem, 4) = dist

                                ' Example with maxstns 3: distances 5, 8 and 12 fill the set and
                                ' mark slot 3 (12 km) as the furthest.
                                If stncount1rem = maxstns Then
                                    furthestdist1rem = 0
                                    For i = 1 To stncount1rem
                                        If usedstnsarray1rem(i, 4) > furthestdist1rem Then
                                            furthestdist1rem = usedstnsarray1rem(i, 4)
                                            slot1rem = i
                                        End If
                                    Next i
                                End If
                            Else
                                ' A full set accepts a new candidate only if it is strictly closer
                                ' than the current furthest. The candidate overwrites that row,
                                ' and the furthest is searched again. In the example, a 7 km
                                ' candidate replaces the 12 km row, leaving 5, 8 and 7 with slot 2
                                ' (8 km) as the furthest; a candidate at exactly 8 km would be
                                ' rejected.
                                If stncount1rem >= maxstns Then
                                    If dist < furthestdist1rem Then
                                        usedstnsarray1rem(slot1rem, 1) = stn_x
                                        usedstnsarray1rem(slot1rem, 2) = stn_y
                                        usedstnsarray1rem(slot1rem, 3) = ValuesArray(stn)
                                        usedstnsarray1rem(slot1rem, 4) = dist

                                        ' Linear rescan of the full set; with equal distances the
                                        ' first such row stays the furthest because the comparison
                                        ' is strict.
                                        furthestdist1rem = 0
                                        For i = 1 To stncount1rem
                                            If usedstnsarray1rem(i, 4) > furthestdist1rem Then
                                                furthestdist1rem = usedstnsarray1rem(i, 4)
                                                slot1rem = i
                                            End If
                                        Next i
                                    End If
                                End If
                            End If
                        End If

                        'Finds x most close values and substitues id for first, second, etc. closest
                        If stncount < maxstns Then
                            ' The full set has no leave-one-out filter, so the target station,
                            ' usually the nearest, is included here.
                            stncount = stncount + 1
                            usedstnsarray(stncount, 1) = stn_x
                            usedstnsarray(stncount, 2) = stn_y
                            usedstnsarray(stncount, 3) = ValuesArray(stn)

                            ' A zero distance is raised to 0.1 km before it is stored, keeping the
                            ' weight finite even when tmplimit is 0.
                            If dist = 0 Then dist = 0.1
                            usedstnsarray(stncount, 4) = dist

                            If stncount = maxstns Then
                                furthestdist = 0
                                For i = 1 To stncount
                                    If usedstnsarray(i, 4) > furthestdist Then
                                        furthestdist = usedstnsarray(i, 4)
                                        slot = i
                                    End If
                                Next i
                            End If
                        Else
                            If stncount >= maxstns Then

                                'Note... changed "=" to "<" below.  If you're sitting directly on a station, you
                                'get a div0 error since tmplimit = 0, and the station is excluded by the crossvalidation
                                'conditions.
                                If dist < furthestdist Then
                                    usedstnsarray(slot, 1) = stn_x
                                    usedstnsarray(slot, 2) = stn_y
                                    usedstnsarray(slot, 3) = ValuesArray(stn)

                                    If dist = 0 Then dist = 0.1
                                    usedstnsarray(slot, 4) = dist

                                    furthestdist = 0
                                    For i = 1 To stncount
                                        If usedstnsarray(i, 4) > furthestdist Then
                                            furthestdist = usedstnsarray(i, 4)
                                            slot = i
                                        End If
                                    Next i
                                End If
                            End If
                        End If

                    End If

                End If
            Next stn

            ' Sums are reset for each station: weitotal accumulates the weights and weivaltotal
            ' the weighted values.
            weitotal = 0
            weivaltotal = 0

            If stncount >= minstns Then

                'From Gruber 2005 Assessment of ESA's...
                ' interpolatedvalue = Sum_i=1toN(w_i*val_i)/Sum_i=1toN(w_i)

                For i = 1 To stncount
                    ' Example with neighbours at 10 and 30 km holding values 5 and 15, tmplimit 0
                    ' and pow_wt 2: the weights are 0.01 and 0.00111, so the estimate is (0.05 +
                    ' 0.01667) / 0.01111 = 6.0.
                    weitotal = weitotal + 1 / ((usedstnsarray(i, 4) + tmplimit) ^ (pow_wt))
                    weivaltotal = weivaltotal + usedstnsarray(i, 3) / ((usedstnsarray(i, 4) + tmplimit) ^ (pow_wt))
                Next

                ' Every weight is positive because each distance is at least 0.1 km, so the result
                ' always lies between the smallest and largest neighbour values.
                interpolatedstationarray(pstn) = weivaltotal / weitotal
            Else
                If stncount < minstns Then
                    ' Too few neighbours: the station gets missingvalue_from, the same marker the
                    ' inputs use for a missing value.
                    interpolatedstationarray(pstn) = missingvalue_from
                End If
            End If

            ' The leave-one-out estimate below follows the same steps on the 1rem table.
            weitotal1rem = 0
            weivaltotal1rem = 0

            If stncount1rem >= minstns Then

                'From Gruber 2005 Assessment of ESA's...
                ' interpolatedvalue = Sum_i=1toN(w_i*val_i)/Sum_i=1toN(w_i)

                For i = 1 To stncount1rem
                    weitotal1rem = weitotal1rem + 1 / ((usedstnsarray1rem(i, 4) + tmplimit) ^ (pow_wt))
                    weivaltotal1rem = weivaltotal1rem + usedstnsarray1rem(i, 3) / ((usedstnsarray1rem(i, 4) + tmplimit) ^ (pow_wt))
                Next
                ' The target's own value never enters this set, so the difference between this
                ' result and ValuesArray(pstn) is the cross-validation error for the station.
                interpolatedStationArrayOneRemoved(pstn) = weivaltotal1rem / weitotal1rem
            Else
                If stncount1rem < minstns Then
                    interpolatedStationArrayOneRemoved(pstn) = missingvalue_from
                End If
            End If

        Next pstn

    End Sub

    ''' <summary>
    ''' Uses the same neighbour selection and leave-one-out scheme as crossvalidation_idw_ordinary.
    ''' The difference is that both weighted sums start from one extra pseudo-observation placed at
    ''' maxeffectivedist. Its value is forcedLongRangeValue, or the mean of all valid station values
    ''' when forcedLongRangeValue itself falls in the missing range. When the real neighbours are
    ''' far away, this term draws estimates toward the long-range value; close neighbours outweigh
    ''' it.
    ''' </summary>
    Public Sub crossvalidation_idw_simple(ByRef interpolatedstationarray() As Double, ByRef interpolatedStationArrayOneRemoved() As Double, _
                                          ByVal ahdr As BilHeader, _
                                          ByVal minstns As Integer, ByVal maxstns As Integer, ByVal maxdist As Double, ByVal maxeffectivedist As Double, ByVal forcedLongRangeValue As Single, ByVal fuzz_factor As Single, ByVal pow_wt As Single, _
                                          ByVal numstns As Integer, _
                                          ByRef allstnsarray(,) As Double, _
                                          ByRef ValuesArray() As Double, _
                                          ByVal missingvalue_from As Integer, _
                                          ByVal missingvalue_to As Integer, _
                                          ByVal minCrossValDist As Double)


        Dim stncount As Integer
        Dim stncount1rem As Integer

        Dim slot As Integer
        Dim slot1rem As Integer
        Dim furthestdist As Double
        Dim furthestdist1rem As Double
        Dim weitotal As Double
        Dim weivaltotal As Double
        Dim weitotal1rem As Double
        Dim weivaltotal1rem As Double

        Dim pstn As Integer
        Dim stn As Integer
        Dim datacolumn As Integer
        Dim i As Integer

        Dim pstn_col As Integer
        Dim pstn_row As Integer
        Dim pstn_x As Double
        Dim pstn_y As Double

        Dim dist As Double
        Dim stn_x As Double
        Dim stn_y As Double

        Dim tmplimit As Double

        Dim pix_longitude, pix_latitude, pix_ll_longitude, pix_ll_latitude As Double


        ' Running total and count for the mean of every valid station value, used only when the
        ' forced value is itself marked missing.
        Dim force_long_range_value_sum As Double = 0
        Dim force_long_range_value_count As Integer = 0
        Dim global_force_long_range_value_avg As Double

        ' CInt rounds the Single to the nearest integer before the range test; for example,
        ' -9999.4 becomes -9999 and is compared with the integer missing range.
        If CInt(forcedLongRangeValue) >= missingvalue_from And CInt(forcedLongRangeValue) <= missingvalue_to Then

            For stn = 1 To numstns
                If Not (ValuesArray(stn) >= missingvalue_from And ValuesArray(stn) <= missingvalue_to) Then
                    force_long_range_value_count += 1
                    force_long_range_value_sum += ValuesArray(stn)
                End If
            Next

            ' With no valid station value, this becomes 0 / 0 in Double arithmetic and gives NaN,
            ' which then flows into every estimate.
            global_force_long_range_value_avg = force_long_range_value_sum / force_long_range_value_count
        Else
            global_force_long_range_value_avg = forcedLongRangeValue
        End If

        Dim usedstnsarray(maxstns, 4) As Double
        Dim usedstnsarray1rem(maxstns, 4) As Double

        Console.Write("Interpolating: ")

        ' Same grid-centre and one-cell-diagonal construction as in crossvalidation_idw_ordinary,
        ' feeding tmplimit.
        pix_longitude = ahdr.ulxmap + ahdr.ncols * ahdr.xdim / 2
        pix_latitude = ahdr.ulymap - ahdr.nrows * ahdr.ydim / 2

        'gets the lowerleft corner of the pixel
        pix_ll_longitude = pix_longitude + ahdr.xdim
        pix_ll_latitude = pix_latitude + ahdr.ydim

        'fuzz factor is in km - since dist is calculated in km so also tmplimit will be in km.
        ' its purpose is to prevent to strong local influence of a single stations which may lead to interpolation artefacts
        tmplimit = Math.Acos(Math.Sin(pix_latitude * 0.017453292519943295) * Math.Sin(pix_ll_latitude * 0.017453292519943295) + Math.Cos(pix_latitude * 0.017453292519943295) * Math.Cos(pix_ll_latitude * 0.017453292519943295) * Math.Cos((pix_ll_longitude - pix_longitude) * 0.017453292519943295)) * 6370.997 * fuzz_factor

        ' if no grid value is found than forced long range is used

        Dim global_const_weighted_value, global_const_weight As Double

        ' Weight and weighted value of the pseudo-observation. With maxeffectivedist 100 km,
        ' tmplimit 0, pow_wt 2 and a long-range value of 10, the weight is 1 / 100^2 = 0.0001 and
        ' the weighted value is 0.001.
        global_const_weighted_value = global_force_long_range_value_avg / ((maxeffectivedist + tmplimit) ^ (pow_wt))
        global_const_weight = 1 / ((maxeffectivedist + tmplimit) ^ (pow_wt))

        ' Prints both constants once per call, before any station is processed.
        Console.WriteLine("global_const_weighted_value: " & global_const_weighted_value)
        Console.WriteLine("global_const_weight: " & global_const_weight)

        ' Outputs are reallocated as zero-filled arrays indexed 0..numstns.
        ReDim interpolatedStationArrayOneRemoved(numstns)
        ReDim interpolatedstationarray(numstns)

        For pstn = 1 To numstns

            For stn = 1 To maxstns
                For datacolumn = 1 To 4
                    usedstnsarray(stn, datacolumn) = 0
                    usedstnsarray1rem(stn, datacolumn) = 0
                Next datacolumn
            Next stn

            stncount = 0
            stncount1rem = 0

            ' Snaps the station to its cell centre exactly as in crossvalidation_idw_ordinary.
            pstn_col = Math.Floor((allstnsarray(pstn, 1) - ahdr.ulxmap) / ahdr.xdim)
            pstn_row = Math.Floor((ahdr.ulymap - allstnsarray(pstn, 2)) / ahdr.ydim)

            pstn_x = ahdr.ulxmap + pstn_col * ahdr.xdim + (ahdr.xdim / 2)
            pstn_y = ahdr.ulymap - pstn_row * ahdr.ydim - (ahdr.ydim / 2)

            For stn = 1 To numstns

                'Skip missing values
                If Not (ValuesArray(stn) >= missingvalue_from And ValuesArray(stn) <= missingvalue_to) Then

                    stn_x = allstnsarray(stn, 1)
                    stn_y = allstnsarray(stn, 2)

                    Dim tmparg
                    tmparg = (Math.Sin(pstn_y * 0.017453292519943295) * Math.Sin(stn_y * 0.017453292519943295) + Math.Cos(pstn_y * 0.017453292519943295) * Math.Cos(stn_y * 0.017453292519943295) * Math.Cos((stn_x - pstn_x) * 0.017453292519943295))
                    'if due to precision problems tmparg comes out significantly larger than 1 - set to exactly 1
                    If tmparg > 1 Then tmparg = 1

                    dist = Math.Acos(tmparg) * 6370.997

                    If dist <= maxdist Then

                        ' Same leave-one-out filter: the target itself, anything within 0.1 km,
                        ' and anything nearer than minCrossValDist are kept out of the 1rem set.
                        If Not pstn = stn And Not dist <= 0.1 And dist >= minCrossValDist Then

                            'Finds x most close values and substitues id for first, second, etc. closest

                            If stncount1rem < maxstns Then

                                stncount1rem = stncount1rem + 1
                                usedstnsarray1rem(stncount1rem, 1) = stn_x
                                usedstnsarray1rem(stncount1rem, 2) = stn_y
                                usedstnsarray1rem(stncount1rem, 3) = ValuesArray(stn)
                                usedstnsarray1rem(stncount1rem, 4) = dist

                                If stncount1rem = maxstns Then
                                    furthestdist1rem = 0
                                    For i = 1 To stncount1rem
                                        If usedstnsarray1rem(i, 4) > furthestdist1rem Then
                                            furthestdist1rem = usedstnsarray1rem(i, 4)
                                            slot1rem = i
                                        End If
                                    Next i
                                End If
                            Else
                                If stncount1rem >= maxstns Then
                                    If dist < furthestdist1rem Then
                                        usedstnsarray1rem(slot1rem, 1) = stn_x
                                        usedstnsarray1rem(slot1rem, 2) = stn_y
                                        usedstnsarray1rem(slot1rem, 3) = ValuesArray(stn)
                                        usedstnsarray1rem(slot1rem, 4) = dist

                                        furthestdist1rem = 0
                                        For i = 1 To stncount1rem
                                            If usedstnsarray1rem(i, 4) > furthestdist1rem Then
                                                furthestdist1rem = usedstnsarray1rem(i, 4)
                                                slot1rem = i
                                            End If
                                        Next i
                                    End If
                                End If
                            End If

                        End If


                        'Finds x most close values and substitues id for first, second, etc. closest
                        If stncount < maxstns Then
                            stncount = stncount + 1
                            usedstnsarray(stncount, 1) = stn_x
                            usedstnsarray(stncount, 2) = stn_y
                            usedstnsarray(stncount, 3) = ValuesArray(stn)
                            ' Zero distances are raised to 0.1 km only in the full set; the
                            ' leave-one-out set already excludes them.
                            If dist = 0 Then dist = 0.1
                            usedstnsarray(stncount, 4) = dist

                            If stncount = maxstns Then
                                furthestdist = 0
                                For i = 1 To stncount
                                    If usedstnsarray(i, 4) > furthestdist Then
                                        furthestdist = usedstnsarray(i, 4)
                                        slot = i
                                    End If
                                Next i
                            End If
                        Else
                            If stncount >= maxstns Then

                                'Note... changed "=" to "<" below.  If you're sitting directly on a station, you
                                'get a div0 error since tmplimit = 0, and the station is excluded by the crossvalidation
                                'conditions.
                                If dist < furthestdist Then
                                    usedstnsarray(slot, 1) = stn_x
                                    usedstnsarray(slot, 2) = stn_y
                                    usedstnsarray(slot, 3) = ValuesArray(stn)
                                    If dist = 0 Then dist = 0.1
                                    usedstnsarray(slot, 4) = dist

                                    furthestdist = 0
                                    For i = 1 To stncount
                                        If usedstnsarray(i, 4) > furthestdist Then
                                            furthestdist = usedstnsarray(i, 4)
                                            slot = i
                                        End If
                                    Next i
                                End If
                            End If
                        End If

                    End If
                End If

            Next stn

            ' Both sums are seeded with the pseudo-observation. Continuing the example, one
            ' neighbour at 10 km with value 5 gives (0.001 + 0.05) / (0.0001 + 0.01), about 5.05,
            ' instead of exactly 5.
            weitotal = global_const_weight
            weivaltotal = global_const_weighted_value


            If stncount >= minstns Then

                'From Gruber 2005 Assessment of ESA's...
                '=Sum_i=1toN(w_i*val_i)/Sum_i=1toN(w_i)

                For i = 1 To stncount

                    'Fuzz factor is considered as a distance between pixel center and cornerpoint at llcorner and thus reducing influence of stations close to center
                    'Using this as a distance reducing the dominance of every single station on its closest surrounding
                    weitotal = weitotal + 1 / ((usedstnsarray(i, 4) + tmplimit) ^ (pow_wt))
                    weivaltotal = weivaltotal + usedstnsarray(i, 3) / ((usedstnsarray(i, 4) + tmplimit) ^ (pow_wt))
                Next

                interpolatedstationarray(pstn) = weivaltotal / weitotal
            Else
                ' The sums already contain the long-range term, but too few real neighbours still
                ' yields missingvalue_from; the pseudo-observation never counts toward minstns.
                If stncount < minstns Then
                    interpolatedstationarray(pstn) = missingvalue_from
                End If
            End If

            ' The leave-one-out sums get the same seed, so both estimates carry the same
            ' long-range influence.
            weitotal1rem = global_const_weight
            weivaltotal1rem = global_const_weighted_value

            If stncount1rem >= minstns Then

                'From Gruber 2005 Assessment of ESA's...
                '=Sum_i=1toN(w_i*val_i)/Sum_i=1toN(w_i)

                For i = 1 To stncount1rem

                    'Fuzz factor is considered as a distance between pixel center and cornerpoint at llcorner and thus reducing influence of stations close to center
                    'Using this as a distance reducing the dominance of every single station on its closest surrounding
                    weitotal1rem = weitotal1rem + 1 / ((usedstnsarray1rem(i, 4) + tmplimit) ^ (pow_wt))
                    weivaltotal1rem = weivaltotal1rem + usedstnsarray1rem(i, 3) / ((usedstnsarray1rem(i, 4) + tmplimit) ^ (pow_wt))
                Next

                interpolatedStationArrayOneRemoved(pstn) = weivaltotal1rem / weitotal1rem
            Else
                If stncount1rem < minstns Then
                    interpolatedStationArrayOneRemoved(pstn) = missingvalue_from
                End If
            End If

        Next pstn


    End Sub

    ''' <summary>
    ''' Kriging functions that hold variogram, uncertainty and interpolation
    ''' </summary>
    Public Sub crossvalidation_kriging(ByRef interpolatedstationarray() As Double, ByRef interpolatedStationArray1rem() As Double, _
                                       ByRef estimationvariance() As Double, ByRef estimationvariance1rem() As Double, _
                                       ByVal ahdr As BilHeader, _
                                       ByVal minstns As Integer, _
                                       ByVal maxstns As Integer, _
                                       ByVal maxdist As Double, _
                                       ByVal krigingtype As KrigingType, _
                                       ByVal KrigingBlockSize As Double, _
                                       ByVal VariogramModel As VariogramModel, _
                                       ByVal nugget As Double, _
                                       ByVal sill As Double, _
                                       ByVal range As Double, _
                                       ByVal numstns As Integer, _
                                       ByRef allstnsarray(,) As Double, _
                                       ByRef ValuesArray() As Double, ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer, ByVal minCrossValDist As Double)


        ' For each station, selects the same two neighbour sets as the inverse-distance routines
        ' and copies them into coordinate and value arrays. Each set then goes to
        ' GeoStatistics.CalculateKrigingSolution at the station's cell centre, with the given
        ' kriging type, block size and variogram parameters. That call receives the station's
        ' estimate element and variance element. No tmplimit offset is used here; distances only
        ' decide which neighbours are kept.
        Dim stncount As Integer
        Dim stncount1rem As Integer
        Dim slot As Integer
        Dim slot1rem As Integer
        Dim furthestdist As Double
        Dim furthestdist1rem As Double
        Dim pstn As Integer
        Dim stn As Integer
        Dim datacolumn As Integer
        Dim i As Integer
        Dim pstn_col As Integer, pstn_row As Integer
        Dim pstn_x As Double, pstn_y As Double
        Dim dist As Double
        Dim stn_x As Double, stn_y As Double

        ' Same table layout as in the inverse-distance routines: longitude, latitude, value and
        ' distance in km for rows 1..maxstns.
        Dim usedstnsarray(maxstns, 4) As Double, usedstnsarray1rem(maxstns, 4) As Double

        Console.Write("Interpolating: ")

        'Ensure array is large enough
        ReDim interpolatedStationArray1rem(numstns)
        ' All four outputs, the two variance arrays included, are reallocated as zero-filled
        ' arrays indexed 0..numstns.
        ReDim interpolatedstationarray(numstns)
        ReDim estimationvariance1rem(numstns)
        ReDim estimationvariance(numstns)

        ' Declared outside the station loop, so they keep their contents from one station to the
        ' next until they are rebuilt.
        Dim krigingObservations(,) As Double
        Dim krigingObservationsValues() As Double
        Dim krigingObservations1rem(,) As Double
        Dim krigingObservationsValues1rem() As Double

        'Start cross-validation
        For pstn = 1 To numstns

            'Clear array
            For stn = 1 To maxstns
                For datacolumn = 1 To 4
                    usedstnsarray(stn, datacolumn) = 0
                    usedstnsarray1rem(stn, datacolumn) = 0
                Next datacolumn
            Next stn

            stncount = 0
            stncount1rem = 0
            ' Cell centre of the target station, from which every candidate distance is measured.
            pstn_col = Math.Floor((allstnsarray(pstn, 1) - ahdr.ulxmap) / ahdr.xdim)
            pstn_row = Math.Floor((ahdr.ulymap - allstnsarray(pstn, 2)) / ahdr.ydim)
            pstn_x = ahdr.ulxmap + pstn_col * ahdr.xdim + (ahdr.xdim / 2)
            pstn_y = ahdr.ulymap - pstn_row * ahdr.ydim - (ahdr.ydim / 2)

            'Ïnitialize kriginStation Array
            For stn = 1 To numstns

                'Skip missing values
                If Not (ValuesArray(stn) >= missingvalue_from And ValuesArray(stn) <= missingvalue_to) Then

                    stn_x = allstnsarray(stn, 1)
                    stn_y = allstnsarray(stn, 2)

                    Dim tmparg
                    ' Great-circle cosine from the cell centre to the candidate, as in the other
                    ' routines.
                    tmparg = (Math.Sin(pstn_y * 0.017453292519943295) * Math.Sin(stn_y * 0.017453292519943295) + Math.Cos(pstn_y * 0.017453292519943295) * Math.Cos(stn_y * 0.017453292519943295) * Math.Cos((stn_x - pstn_x) * 0.017453292519943295))
                    'if due to precision problems tmparg comes out significantly larger than 1 - set to exactly 1
                    If tmparg > 1 Then tmparg = 1

                    dist = Math.Acos(tmparg) * 6370.997

                    ' Each in-range candidate updates the sets and then triggers a rebuild of both
                    ' observation arrays.
                    If dist <= maxdist Then

                        'does not calculate uncertainty for stations with identical position or extremly close to each other to avoid numerical instability and overestimation of uncertainty
                        'Purely numeric effect may result if location of kriging coincides exactly with location of station which should be avoided.

                        If Not pstn = stn And Not dist <= 0.1 And dist >= minCrossValDist Then

                            'Finds x most close values and substitues id for first, second, etc. closest
                            If stncount1rem < maxstns Then

                                stncount1rem = stncount1rem + 1
                                usedstnsarray1rem(stncount1rem, 1) = stn_x
                                usedstnsarray1rem(stncount1rem, 2) = stn_y
                                usedstnsarray1rem(stncount1rem, 3) = ValuesArray(stn)
                                usedstnsarray1rem(stncount1rem, 4) = dist

                                If stncount1rem = maxstns Then
                                    furthestdist1rem = 0
                                    For i = 1 To stncount1rem
                                        If usedstnsarray1rem(i, 4) > furthestdist1rem Then
                                            furthestdist1rem = usedstnsarray1rem(i, 4)
                                            slot1rem = i
                                        End If
                                    Next i
                                End If
                            Else
                                If stncount1rem >= maxstns Then
                                    If dist < furthestdist1rem Then
                                        usedstnsarray1rem(slot1rem, 1) = stn_x
                                        usedstnsarray1rem(slot1rem, 2) = stn_y
                                        usedstnsarray1rem(slot1rem, 3) = ValuesArray(stn)
                                        usedstnsarray1rem(slot1rem, 4) = dist

                                        furthestdist1rem = 0
                                        For i = 1 To stncount1rem
                                            If usedstnsarray1rem(i, 4) > furthestdist1rem Then
                                                furthestdist1rem = usedstnsarray1rem(i, 4)
                                                slot1rem = i
                                            End If
                                        Next i
                                    End If
                                End If
                            End If

                        End If

                        ' ReDim Preserve can only change the last dimension of a multi-dimensional
                        ' array, which is why observations are stored as (coordinate, observation)
                        ' with the observation index last. The arrays are rebuilt after every
                        ' in-range candidate, so after the scan they match the final leave-one-out
                        ' selection; index 0 stays unused.
                        ReDim Preserve krigingObservations1rem(2, stncount1rem)
                        ReDim Preserve krigingObservationsValues1rem(stncount1rem)
                        For obs As Integer = 1 To stncount1rem
                            ' Row 1 takes longitude and row 2 latitude; the values go to the
                            ' separate 1-based values array.
                            krigingObservations1rem(1, obs) = usedstnsarray1rem(obs, 1)
                            krigingObservations1rem(2, obs) = usedstnsarray1rem(obs, 2)
                            krigingObservationsValues1rem(obs) = usedstnsarray1rem(obs, 3)
                        Next


                        'Finds x most close values and substitues id for first, second, etc. closest
                        If stncount < maxstns Then
                            stncount = stncount + 1
                            usedstnsarray(stncount, 1) = stn_x
                            usedstnsarray(stncount, 2) = stn_y
                            usedstnsarray(stncount, 3) = ValuesArray(stn)

                            ' Zero distances become 0.1 km in the full set, matching the
                            ' inverse-distance routines.
                            If dist = 0 Then dist = 0.1
                            usedstnsarray(stncount, 4) = dist

                            If stncount = maxstns Then
                                furthestdist = 0
                                For i = 1 To stncount
                                    If usedstnsarray(i, 4) > furthestdist Then
                                        furthestdist = usedstnsarray(i, 4)
                                        slot = i
                                    End If
                                Next i
                            End If
                        Else
                            If stncount >= maxstns Then
                                'Note... changed "=" to "<" below.  If you're sitting directly on a station, you
                                'get a div0 error since tmplimit = 0, and the station is excluded by the crossvalidation
                                'conditions.
                                If dist < furthestdist Then
                                    usedstnsarray(slot, 1) = stn_x
                                    usedstnsarray(slot, 2) = stn_y
                                    usedstnsarray(slot, 3) = ValuesArray(stn)

                                    If dist = 0 Then dist = 0.1
                                    usedstnsarray(slot, 4) = dist

                                    furthestdist = 0
                                    For i = 1 To stncount
                                        If usedstnsarray(i, 4) > furthestdist Then
                                            furthestdist = usedstnsarray(i, 4)
                                            slot = i
                                        End If
                                    Next i
                                End If
                            End If
                        End If

                        ' Same rebuild for the full set, sized to the current stncount.
                        ReDim Preserve krigingObservations(2, stncount)
                        ReDim Preserve krigingObservationsValues(stncount)
                        For obs As Integer = 1 To stncount
                            krigingObservations(1, obs) = usedstnsarray(obs, 1)
                            krigingObservations(2, obs) = usedstnsarray(obs, 2)
                            krigingObservationsValues(obs) = usedstnsarray(obs, 3)
                        Next
                    End If
                End If 'missing value check
            Next stn

            ' When at least one neighbour was kept, the observation arrays hold exactly this
            ' station's stncount entries, because they were rebuilt after the last change to the
            ' selection.
            If stncount >= minstns Then
                'Get pixel X,Y from pstn_X,Y
                pstn_col = Math.Floor((allstnsarray(pstn, 1) - ahdr.ulxmap) / ahdr.xdim)
                pstn_row = Math.Floor((ahdr.ulymap - allstnsarray(pstn, 2)) / ahdr.ydim)
                pstn_x = ahdr.ulxmap + pstn_col * ahdr.xdim + (ahdr.xdim / 2)
                pstn_y = ahdr.ulymap - pstn_row * ahdr.ydim - (ahdr.ydim / 2)
                'Perform Kriging on one Grid Cell and return result and variance
                GeoStatistics.CalculateKrigingSolution(pstn_x, pstn_y, krigingObservations, krigingObservationsValues, krigingtype, KrigingBlockSize, VariogramModel, nugget, sill, range, estimationvariance(pstn), interpolatedstationarray(pstn), 4, 4)

            Else
                ' Too few neighbours: the estimate is set to missingvalue_from and the variance
                ' element keeps the 0 from the ReDim.
                If stncount < minstns Then
                    interpolatedstationarray(pstn) = missingvalue_from
                End If
            End If


            ' Leave-one-out kriging at the same cell centre, with the variance element taken from
            ' estimationvariance1rem.
            If stncount1rem >= minstns Then
                'Get pixel X,Y from pstn_X,Y
                pstn_col = Math.Floor((allstnsarray(pstn, 1) - ahdr.ulxmap) / ahdr.xdim)
                pstn_row = Math.Floor((ahdr.ulymap - allstnsarray(pstn, 2)) / ahdr.ydim)
                pstn_x = ahdr.ulxmap + pstn_col * ahdr.xdim + (ahdr.xdim / 2)
                pstn_y = ahdr.ulymap - pstn_row * ahdr.ydim - (ahdr.ydim / 2)
                'Perform Kriging on grid cell
                GeoStatistics.CalculateKrigingSolution(pstn_x, pstn_y, krigingObservations1rem, krigingObservationsValues1rem, krigingtype, KrigingBlockSize, VariogramModel, nugget, sill, range, estimationvariance1rem(pstn), interpolatedStationArray1rem(pstn), 4, 4)
            Else
                ' As for the full set, the leave-one-out variance stays 0 when the estimate is
                ' marked missing.
                If stncount1rem < minstns Then
                    interpolatedStationArray1rem(pstn) = missingvalue_from
                End If
            End If

        Next pstn


    End Sub

    ''' <summary>
    ''' Returns the maxstns nearest valid stations within maxdist of the given point, with no
    ''' leave-one-out exclusion. The result is indexed 0..maxstns by 0..4. Rows 1..totalstnsused
    ''' hold longitude, latitude, value and distance in km, with a zero distance raised to 0.1.
    ''' These rows are in selection order, not sorted, and the remaining rows are zero.
    ''' </summary>
    Public Function GetUsedStationsArray(ByVal longitude As Double, ByVal latitude As Double, _
                                         ByVal minstns As Integer, ByVal maxstns As Integer, _
                                         ByRef totalstnsused As Integer, ByVal maxdist As Double, _
                                         ByRef allstnsarray(,) As Double, ByRef ValuesArray() As Double, _
                                         ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer) As Double(,)

        Dim numstns As Integer
        ' The station count is the upper bound of the first dimension, so every row 1..upper bound
        ' is scanned; ValuesArray must have at least that many entries.
        numstns = allstnsarray.GetUpperBound(0)

        '-- Find the maxstns closest stations
        Dim usedstnsarray(maxstns, 4) As Double
        Dim stn As Integer
        Dim datacolumn As Integer
        Dim i As Integer
        Dim slot As Integer
        Dim furthestdist As Double
        Dim dist As Double
        Dim stn_x As Double, stn_y As Double

        'Clear array
        For stn = 1 To maxstns
            For datacolumn = 1 To 4
                usedstnsarray(stn, datacolumn) = 0
            Next
        Next

        ' The ByRef count is reset so the caller receives only this call's count.
        totalstnsused = 0

        For stn = 1 To numstns
            'Skip missing values
            If Not (ValuesArray(stn) >= missingvalue_from And ValuesArray(stn) <= missingvalue_to) Then

                stn_x = allstnsarray(stn, 1)
                stn_y = allstnsarray(stn, 2)

                Dim tmparg
                ' Great-circle cosine from the given longitude and latitude to the candidate
                ' station.
                tmparg = (Math.Sin(latitude * 0.017453292519943295) * Math.Sin(stn_y * 0.017453292519943295) + Math.Cos(latitude * 0.017453292519943295) * Math.Cos(stn_y * 0.017453292519943295) * Math.Cos((stn_x - longitude) * 0.017453292519943295))
                'if due to precision problems tmparg comes out significantly larger than 1 - set to exactly 1
                If tmparg > 1 Then tmparg = 1

                dist = Math.Acos(tmparg) * 6370.997

                If dist <= maxdist Then

                    If totalstnsused < maxstns Then

                        totalstnsused += 1

                        usedstnsarray(totalstnsused, 1) = stn_x
                        usedstnsarray(totalstnsused, 2) = stn_y
                        usedstnsarray(totalstnsused, 3) = ValuesArray(stn)

                        If dist = 0 Then dist = 0.1
                        usedstnsarray(totalstnsused, 4) = dist

                        If totalstnsused = maxstns Then
                            furthestdist = 0
                            For i = 1 To totalstnsused
                                If usedstnsarray(i, 4) > furthestdist Then
                                    furthestdist = usedstnsarray(i, 4)
                                    slot = i
                                End If
                            Next i
                        End If
                    Else
                        ' Reached only once the set is full, when furthestdist and slot were set
                        ' as the count reached maxstns. A candidate at exactly the furthest
                        ' distance is not taken.
                        If dist < furthestdist Then

                            usedstnsarray(slot, 1) = stn_x
                            usedstnsarray(slot, 2) = stn_y
                            usedstnsarray(slot, 3) = ValuesArray(stn)

                            If dist = 0 Then dist = 0.1
                            usedstnsarray(slot, 4) = dist

                            furthestdist = 0
                            For i = 1 To totalstnsused
                                If usedstnsarray(i, 4) > furthestdist Then
                                    furthestdist = usedstnsarray(i, 4)
                                    slot = i
                                End If
                            Next i
                        End If
                    End If
                End If
            End If
        Next

        ' A new array is built on every call, so callers get their own table for each point.
        Return usedstnsarray

    End Function


    ''' <summary>
    ''' Fills two neighbour tables for a pixel. usedstnsarray gets the maxstns nearest valid
    ''' stations within maxdist. usedstnsarray1rem gets the same selection but skips any station
    ''' whose coordinates exactly equal the pixel's. Both ByRef arrays are reallocated, so whatever
    ''' the caller passed in is lost. As a Shared method it uses no instance state.
    ''' </summary>
    Public Shared Sub GetUsedStationsArray4CrossVal(ByVal pix_longitude As Double, ByVal pix_latitude As Double, ByVal stn_longitude As Double, ByVal stn_latitude As Double,
                                        ByVal minstns As Integer, ByVal maxstns As Integer,
                                        ByRef totalstnsused As Integer, ByRef totalstnsused1rem As Integer, ByVal maxdist As Double,
                                        ByVal numstns As Integer,
                                        ByRef allstnsarray(,) As Double, ByRef ValuesArray() As Double,
                                        ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer, ByRef usedstnsarray(,) As Double, ByRef usedstnsarray1rem(,) As Double)


        ' ReDim without Preserve gives both tables fresh zeros with bounds 0..maxstns by 0..4.
        ReDim usedstnsarray(maxstns, 4)
        ReDim usedstnsarray1rem(maxstns, 4)

        Dim stn As Integer
        Dim datacolumn As Integer
        Dim i As Integer
        Dim slot As Integer, slot1rem As Integer
        Dim furthestdist As Double, furthestdist1rem As Double
        Dim x_dist As Double
        Dim stn_x As Double, stn_y As Double

        'Clear array
        For stn = 1 To maxstns
            For datacolumn = 1 To 4
                usedstnsarray(stn, datacolumn) = 0
            Next
        Next

        ' Only totalstnsused is zeroed here; totalstnsused1rem continues from the value the caller
        ' passes, so a fresh selection needs 0 passed in.
        totalstnsused = 0

        For stn = 1 To numstns
            'Skip missing values
            If Not (ValuesArray(stn) >= missingvalue_from And ValuesArray(stn) <= missingvalue_to) Then

                stn_x = allstnsarray(stn, 1)
                stn_y = allstnsarray(stn, 2)

                Dim tmparg
                tmparg = (Math.Sin(pix_latitude * 0.017453292519943295) * Math.Sin(stn_y * 0.017453292519943295) + Math.Cos(pix_latitude * 0.017453292519943295) * Math.Cos(stn_y * 0.017453292519943295) * Math.Cos((stn_x - pix_longitude) * 0.017453292519943295))
                'if due to precision problems tmparg comes out significantly larger than 1 - set to exactly 1
                If tmparg > 1 Then tmparg = 1

                ' Great-circle distance in km from the pixel to the candidate.
                x_dist = Math.Acos(tmparg) * 6370.997

                If x_dist <= maxdist Then

                    'Note, this code is used in crossvalidation and therefore sorts and saves the closest
                    'maxstn number of stations which are NOT from the actual station, interpolating at pixel
                    'values only.
                    If Not (stn_x = pix_longitude And stn_y = pix_latitude) Then

                        If totalstnsused1rem < maxstns Then

                            totalstnsused1rem += 1

                            usedstnsarray1rem(totalstnsused1rem, 1) = stn_x
                            usedstnsarray1rem(totalstnsused1rem, 2) = stn_y
                            usedstnsarray1rem(totalstnsused1rem, 3) = ValuesArray(stn)
                            ' Stored as computed, without the 0.1 km floor applied to the full set
                            ' below.
                            usedstnsarray1rem(totalstnsused1rem, 4) = x_dist

                            If totalstnsused1rem = maxstns Then
                                furthestdist1rem = 0
                                For i = 1 To totalstnsused1rem
                                    If usedstnsarray1rem(i, 4) > furthestdist1rem Then
                                        furthestdist1rem = usedstnsarray1rem(i, 4)
                                        slot1rem = i
                                    End If
                                Next i
                            End If
                        ElseIf totalstnsused1rem >= maxstns Then
                            ' A full leave-one-out set accepts a candidate only if it is strictly
                            ' closer than its current furthest, then searches for the new
                            ' furthest.
                            If x_dist < furthestdist1rem Then

                                usedstnsarray1rem(slot1rem, 1) = stn_x
                                usedstnsarray1rem(slot1rem, 2) = stn_y
                                usedstnsarray1rem(slot1rem, 3) = ValuesArray(stn)
                                usedstnsarray1rem(slot1rem, 4) = x_dist

                                furthestdist1rem = 0
                                For i = 1 To totalstnsused1rem
                                    If usedstnsarray1rem(i, 4) > furthestdist1rem Then
                                        furthestdist1rem = usedstnsarray1rem(i, 4)
                                        slot1rem = i
                                    End If
                                Next i
                            End If
                        End If

                    End If

                    ' The full set takes every in-range station, including one that sits exactly
                    ' on the pixel.
                    If totalstnsused < maxstns Then

                        totalstnsused += 1

                        usedstnsarray(totalstnsused, 1) = stn_x
                        usedstnsarray(totalstnsused, 2) = stn_y
                        usedstnsarray(totalstnsused, 3) = ValuesArray(stn)
                        ' A zero distance becomes 0.1 km, so a station on the pixel still gets a
                        ' finite distance for later weighting.
                        If x_dist = 0 Then x_dist = 0.1
                        usedstnsarray(totalstnsused, 4) = x_dist

                        If totalstnsused = maxstns Then
                            furthestdist = 0
                            For i = 1 To totalstnsused
                                If usedstnsarray(i, 4) > furthestdist Then
                                    furthestdist = usedstnsarray(i, 4)
                                    slot = i
                                End If
                            Next i
                        End If
                    Else
                        ' Same strict replace-the-furthest rule for the full set, followed by a
                        ' rescan for the new furthest row.
                        If x_dist < furthestdist Then

                            usedstnsarray(slot, 1) = stn_x
                            usedstnsarray(slot, 2) = stn_y
                            usedstnsarray(slot, 3) = ValuesArray(stn)
                            If x_dist = 0 Then x_dist = 0.1
                            usedstnsarray(slot, 4) = x_dist

                            furthestdist = 0
                            For i = 1 To totalstnsused
                                If usedstnsarray(i, 4) > furthestdist Then
                                    furthestdist = usedstnsarray(i, 4)
                                    slot = i
                                End If
                            Next i
                        End If
                    End If
                End If
            End If 'missing value test
        Next

    End Sub

End Class
