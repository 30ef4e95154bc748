Option Strict Off
Option Explicit On

Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.IO


Partial Public Class Interpolate

    'this sub does cross-validation of the interpolated file - specifically, it goes through the stations one by one, interpolates (cointerpolates) values at seed stations
    'do statistical validation of the resulting grid, reporting the results (at several minimum Minimum Distances for stations)
    'This sub adds station number, X, Y, OBSERVED value at stn, RATIO-OF-OBSERVED BKGRD at stn, Calculated value at stn (minus this station), Calc-Obs difference at stn, 
    '  percent difference at stn, and % difference to 1 decimal place at stn
    Public Sub CrossValidateCointerpolation(ByRef interpolatedarray() As Double, ByVal interpolatedarray1rem() As Double, _
                                            ByRef ratiosarray() As Double, ByRef ratiosarray1rem() As Double, _
                                                ByVal minstns As Integer, ByVal maxstns As Integer, ByVal maxratio As Double, _
                                                   ByVal maxdist As Double, ByVal maxeffectivedist As Double, ByVal forcedLongRangeValue As Single, _
                                                       ByVal fuzz_factor As Single, ByVal pow_wt As Single, _
                                                           ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer, _
                                                               ByVal numstns As Integer, ByVal allstnnames() As String, _
                                                                   ByRef allstnsarray(,) As Double, ByRef OrigValuesArray() As Double, ByRef InterpValuesArray() As Double, _
                                                                       ByVal bkgrdfile As String, ByRef crossvalarray(,) As Double, ByRef stncrossvalarray(,) As Double, _
                                                                           ByRef outputallstatsfile As String, ByVal appendtoexistingfile As Boolean, _
                                                                               ByVal bgfilenameonly As String, ByVal outputfile As String, _
                                                       Optional ByVal cointerptype As String = "ratio_and_anom", Optional ByVal int_algorithm As String = "idw_o", _
                                                                                        Optional ByVal epsilon As Double = 10, Optional ByVal minCrossValDist As Double = 30)


        ' This overload takes two value arrays. InterpValuesArray drives the ratios and residuals
        ' against the background, while OrigValuesArray is interpolated on its own with ordinary
        ' IDW. Stations use indices 1 to numstns in every per-station array. numstns_with_data
        ' counts the stations that get a valid ratio, and it sizes every compacted array below.
        Dim numstns_with_data As Integer = 0

        ' nbits selects the reader below: 8, 16 and 32 are integer depths, and 33 is read as
        ' floating point.
        Dim hdr As gisTypes.BilHeader
        Dim shortimagedata() As Short
        Dim floatimagedata() As Single
        Dim intimagedata() As Integer
        ' Despite its name, this holds the background grid value at each station; the ratios
        ' themselves go in ratios_at_interp_stns.
        Dim ratiosallstns() As Double = New Double(numstns) {}
        Dim allstns2Darray(,) As Double
        Dim interpolatedarray1rem_wratios() As Double
        Dim ratiosarray1rem_wratios() As Double
        Dim j As Integer = 0
        Dim allstnnamesarraystats() As String
        Dim ratios_at_interp_stns() As Double = New Double(numstns) {}
        Dim interp2Darray() As Double
        Dim ratioskriged2Darray() As Double


        ' A zero xdim marks a failed read, so the Bil header is tried first and the Flt header
        ' second. On failure the method returns before any ReDim, leaving the ByRef arrays as the
        ' caller passed them.
        hdr = MapIO.ReadBil_HeaderFile(bkgrdfile)
        If hdr.xdim = 0 Then 'try the flt read function
            hdr = MapIO.ReadFlt_HeaderFile(bkgrdfile)
            If hdr.xdim = 0 Then
                ErrorMessage = ErrorMessage & "GISFunctions Error: Could not read the Bil header file for " & bkgrdfile & vbCrLf
                Exit Sub
            End If
        End If

        ReDim ratiosarray(numstns)
        ReDim ratiosarray1rem(numstns)
        ReDim interpolatedarray(numstns)
        ' interpolatedarray1rem is ByVal, so this ReDim replaces only the local copy and the
        ' caller's array is never touched. The station-excluded estimates reach the caller only
        ' through crossvalarray and stncrossvalarray.
        ReDim interpolatedarray1rem(numstns)
        ReDim ratiosarray1rem_wratios(numstns)
        ReDim interpolatedarray1rem_wratios(numstns)

        'get the values in the background grid for station locations - need to have a bil header read to read the image
        If hdr.nbits = 8 Then
            ' For a bit depth other than 8, 16, 32 or 33, nothing is read and ratiosallstns stays
            ' all zeros.
            Call MapIO.ReadByteBilImageTo1D_ShortArray(bkgrdfile, shortimagedata)
            Console.WriteLine("Byte image " & bkgrdfile & " read")
            Call ExtractStats.ExtractPointStats(allstnsarray, ratiosallstns, shortimagedata, hdr, missingvalue_from, missingvalue_to)
        ElseIf hdr.nbits = 16 Then
            Call MapIO.ReadBilImageTo1Darray(bkgrdfile, shortimagedata)
            Console.WriteLine("Short image " & bkgrdfile & " read")
            Call ExtractStats.ExtractPointStats(allstnsarray, ratiosallstns, shortimagedata, hdr, missingvalue_from, missingvalue_to)
        ElseIf hdr.nbits = 32 Then
            Call MapIO.ReadIntegerImageTo1D_IntegerArray(bkgrdfile, intimagedata)
            Console.WriteLine("Integer image " & bkgrdfile & " read")
            Call ExtractStats.ExtractPointStats(allstnsarray, ratiosallstns, intimagedata, hdr, missingvalue_from, missingvalue_to)
        ElseIf hdr.nbits = 33 Then
            Call MapIO.ReadFloatImageTo1D_FloatArray(bkgrdfile, floatimagedata)
            Console.WriteLine("Floating point image " & bkgrdfile & " read")
            Call ExtractStats.ExtractPointStats(allstnsarray, ratiosallstns, floatimagedata, hdr, missingvalue_from, missingvalue_to)
        End If

        Console.WriteLine("Point stats extracted from " & bkgrdfile)

        'now determine the ratios at the station locations
        'check to see if the point had data - set the ratioarray for that station to the missing value, so it will not be used in interpolation
        'But there is also the possibility that the station data is contained in the missingvalue_from to missingvalue_to range - so check for that
        'number the stations in which a valid ratio is calculated
        For i As Integer = 1 To numstns
            ' The missing range is inclusive at both ends. A station is dropped if either its
            ' background or its observed value falls in it. Dropped stations carry
            ' missingvalue_from as their ratio and are not counted.
            If ratiosallstns(i) >= missingvalue_from And ratiosallstns(i) <= missingvalue_to Then
                ratios_at_interp_stns(i) = missingvalue_from
            ElseIf InterpValuesArray(i) >= missingvalue_from And InterpValuesArray(i) <= missingvalue_to Then
                ratios_at_interp_stns(i) = missingvalue_from
            Else
                numstns_with_data = numstns_with_data + 1 'used for printing out statistics on the cross-validation
                ' epsilon keeps the ratio finite where the background is 0 and damps it for small
                ' values. With epsilon 10, observed 50 over background 40 gives 60 / 50 = 1.2, and
                ' observed 20 over background 0 gives 30 / 10 = 3. Only the upper end is capped,
                ' at maxratio.
                ratios_at_interp_stns(i) = (InterpValuesArray(i) + epsilon) / (ratiosallstns(i) + epsilon)
                If ratios_at_interp_stns(i) > maxratio Then ratios_at_interp_stns(i) = maxratio
            End If
        Next
        Console.WriteLine("Calculated ratios for station locations")

        Dim locstnismissingvalue As Boolean = False

        'interpolate ratios across the grid
        If int_algorithm = "idw_o" Then
            ' Only idw_s uses maxeffectivedist and forcedLongRangeValue. For any other
            ' int_algorithm neither call runs, so ratiosarray and ratiosarray1rem keep the zeros
            ' from the ReDim above.
            Call crossvalidation_idw_ordinary(ratiosarray, ratiosarray1rem, hdr, minstns, maxstns, maxdist, fuzz_factor, pow_wt, numstns, allstnsarray, _
                                            ratios_at_interp_stns, missingvalue_from, missingvalue_to, minCrossValDist)

            Console.WriteLine("Interpolation of ratio grid done using ordinary idw")

        ElseIf int_algorithm = "idw_s" Then
            Call crossvalidation_idw_simple(ratiosarray, ratiosarray1rem, hdr, minstns, maxstns, maxdist, maxeffectivedist, forcedLongRangeValue, fuzz_factor, pow_wt, _
                                          numstns, allstnsarray, ratios_at_interp_stns, missingvalue_from, missingvalue_to, minCrossValDist)
            Console.WriteLine("Interpolation of ratio grid done using simple idw")
        End If

        'krige OBSERVED ANOMALIES if cointerptype is KT_AND_ANOM_OBS
        '    OR Observed - bkgrd calculations if cointerptype is BKGRD_PLUS_OBSANOMDIFF
        Dim ObsanomObsAnomArray() As Double
        Dim ObsanomObsAnomArrayStns() As Double
        ' This run ignores the background grid and always uses ordinary IDW, whatever
        ' int_algorithm says. Going by the labels printed at the end, the first output is the
        ' estimate with the station included and the second is the estimate with it excluded.
        Call crossvalidation_idw_ordinary(interpolatedarray1rem_wratios, ratiosarray1rem_wratios, hdr, minstns, maxstns, maxdist, fuzz_factor, pow_wt, _
                                            numstns, allstnsarray, OrigValuesArray, missingvalue_from, missingvalue_to, minCrossValDist)

        'krige the ratios
        ReDim interp2Darray(interpolatedarray.GetUpperBound(0))
        For k As Integer = 0 To interp2Darray.GetUpperBound(0)
            interp2Darray(k) = missingvalue_from
        Next
        ' These are sized like interpolatedarray. Entries of interp2Darray for stations skipped in
        ' the loop below stay missingvalue_from when the residuals are interpolated.
        ReDim ratioskriged2Darray(interpolatedarray.GetUpperBound(0))

        For i As Integer = 1 To numstns
            ' A missing ratio from either run marks both estimates missing at this station, so the
            ' included and excluded values drop out together.
            If ratiosarray(i) = missingvalue_from Or ratiosarray1rem(i) = missingvalue_from Then
                interpolatedarray(i) = missingvalue_from
                'here, we ignore the uncrtainty in the first interpolated value, and set it equal to the value in teh image as read in - that is passed at findbackgroundstns
                interpolatedarray1rem(i) = missingvalue_from
            ElseIf ratiosarray(i) <> missingvalue_from And ratiosarray1rem(i) <> missingvalue_from Then

                'first check if the background value at station is a MISSING VALUE - if it is, then set interpolated valued there also to a missing value (-9999)
                If hdr.missingvalue <> 0 Then
                    If ratiosallstns(i) = hdr.missingvalue Then
                        locstnismissingvalue = True
                    Else
                        locstnismissingvalue = False
                    End If
                ElseIf ratiosallstns(i) >= missingvalue_from And ratiosallstns(i) <= missingvalue_to Then
                    locstnismissingvalue = True
                Else
                    locstnismissingvalue = False
                End If
                If locstnismissingvalue = True Then
                    interpolatedarray(i) = missingvalue_from
                    interpolatedarray1rem(i) = missingvalue_from
                Else
                    ' Ratio times background returns to data units. epsilon is not backed out, so
                    ' the product can differ from the observation: observed 50, background 40 and
                    ' epsilon 10 give 1.2 * 40 = 48, leaving a residual of 2 for the residual
                    ' step.
                    interpolatedarray(i) = ratiosarray(i) * ratiosallstns(i)
                    interpolatedarray1rem(i) = ratiosarray1rem(i) * ratiosallstns(i)

                    ' The residual is taken against the station-included estimate. It is the input
                    ' to the simple IDW whose two outputs are added back below.
                    If ratios_at_interp_stns(i) <> missingvalue_from Then
                        interp2Darray(i) = InterpValuesArray(i) - interpolatedarray(i)
                    End If
                    ratioskriged2Darray(i) = InterpValuesArray(i) - interpolatedarray1rem(i)
                End If
            End If
        Next

        'krige the interpolated OBS-BKGRD, ANOM, or anom difference values
        Call crossvalidation_idw_simple(ObsanomObsAnomArray, ObsanomObsAnomArrayStns, hdr, minstns, maxstns, maxdist, maxeffectivedist, 0, fuzz_factor, pow_wt, _
                                      numstns, allstnsarray, interp2Darray, missingvalue_from, missingvalue_to, minCrossValDist)

        'HERE ADD THE THE OBSERVED-BKGRD, ANOM, or anom difference values to the interpolated values
        For i As Integer = 0 To interpolatedarray.GetUpperBound(0)
            ' This loop runs from index 0 over every element. The residual estimates come from
            ' simple IDW run with a forced long-range value of 0. Only ratio_and_anom adds them;
            ' any other cointerptype keeps ratio times background.
            If interpolatedarray(i) <> missingvalue_from Then
                If cointerptype = "ratio_and_anom" Then
                    interpolatedarray(i) = interpolatedarray(i) + ObsanomObsAnomArray(i)
                    interpolatedarray1rem(i) = interpolatedarray1rem(i) + ObsanomObsAnomArrayStns(i)
                End If
                ' Negative results are floored at 0 for both estimates whatever cointerptype is.
                ' For example, 3 plus a residual of -5 gives 0.
                If interpolatedarray(i) < 0 Then
                    interpolatedarray(i) = 0
                End If
                If interpolatedarray1rem(i) < 0 Then
                    interpolatedarray1rem(i) = 0
                End If
            End If
        Next

        'now, do the error statistics 
        Dim interparray1remOnlyStn() As Double = New Double(numstns_with_data) {} 'this array will be used to extract non missingvalue_from
        ' These arrays hold numstns_with_data + 1 elements, indices 0 to numstns_with_data, and
        ' the loop below fills them in station order.
        Dim interparray1remwratiosOnlyStn() As Double = New Double(numstns_with_data) {}

        crossvalarray = New Double(2, numstns_with_data) {}
        stncrossvalarray = New Double(2, numstns_with_data) {}
        Dim InterpvaluesRemStnArray() As Double = New Double(numstns_with_data) {} 'this array will be used to extract non missingvalue_from
        Dim ratiosinterparray1remOnlyStn() As Double = New Double(numstns_with_data) {}
        allstnnamesarraystats = New String(numstns_with_data) {}
        Dim bkgrdvalsarrayovrlp() As Double = New Double(numstns_with_data) {}
        Dim BkgrdValuesarray1rem() As Double = New Double(numstns_with_data) {} 'this array will be used to extract non missingvalue_from
        Dim OrigValuesarray1rem() As Double = New Double(numstns_with_data) {} 'this array will be used to extract non missingvalue_from
        j = 0
        ' allstns2Darray starts as Nothing, so ReDim Preserve just creates it. Columns 1 and 2
        ' take the station X and Y, and column 0 is not filled.
        ReDim Preserve allstns2Darray(numstns_with_data, 2)
        'For the last element of the original X, Y, and Bkgrd Value arrays


        For i As Integer = 0 To numstns
            'Get the original Observed value at station (or the cross-validated OBSERVED at station
            If ratios_at_interp_stns(i) <> missingvalue_from Then
                ' j packs the kept stations into consecutive slots using the same
                ' missingvalue_from test that counted numstns_with_data. Names, coordinates and
                ' values therefore stay aligned by slot.
                interparray1remOnlyStn(j) = interpolatedarray(i)
                interparray1remwratiosOnlyStn(j) = interpolatedarray1rem(i)
                InterpvaluesRemStnArray(j) = interpolatedarray1rem_wratios(i)
                ratiosinterparray1remOnlyStn(j) = ratiosarray1rem_wratios(i)
                ' bkgrdvalsarrayovrlp gets the background value, while BkgrdValuesarray1rem gets
                ' InterpValuesArray, not the background.
                bkgrdvalsarrayovrlp(j) = ratiosallstns(i)
                BkgrdValuesarray1rem(j) = InterpValuesArray(i)
                OrigValuesarray1rem(j) = OrigValuesArray(i)

                allstns2Darray(j, 1) = allstnsarray(i, 1)
                allstns2Darray(j, 2) = allstnsarray(i, 2)

                allstnnamesarraystats(j) = allstnnames(i)
                j = j + 1
            End If
        Next

        'Fill the output X-Y array for the stations with data (note: that have data in common with those in the overlap data))
        For i As Integer = 1 To numstns_with_data
            ' Both outputs use rows 1 and 2 and columns 1 to numstns_with_data; row 0 and column 0
            ' stay 0.
            crossvalarray(1, i) = interparray1remOnlyStn(i) 'this is the cross-valueated (with station included) interpolated value at the station
            crossvalarray(2, i) = interparray1remwratiosOnlyStn(i) 'cross-valueated (with station EXCLUDED) value at the station

            stncrossvalarray(1, i) = BkgrdValuesarray1rem(i) 'this is the stations observed values for this background file
            stncrossvalarray(2, i) = interparray1remwratiosOnlyStn(i) 'cross-valueated (with station EXCLUDED) value at the station
        Next

       
        'now do multiple-linear regression for all stations with data (including those in the overlap region, and those not in the overlap region)
        Dim lsqmultpleallstns(,) As Double
        ' X is InterpValuesArray at each kept station and Y is the station-excluded estimate.
        Call Statistics.LeastSquaresSimpleLinear(numstns_with_data, BkgrdValuesarray1rem, interparray1remwratiosOnlyStn, lsqmultpleallstns, missingvalue_from, missingvalue_to)
        ' lsqmultpleallstns is reused by all three fits, so each print must come right after its
        ' own fit and before the next fit runs. The order of the print calls sets the order of the
        ' sections in outputfile.
        Call Statistics.PrintOutLSqValidationStats(lsqmultpleallstns, outputfile, "Cross-validated statistical analysis comparing interpolated station value (X) with Cross-validated BASIICS value (Y) for " & outputfile, True, False)

        'then regress the interpolated value (incorporating the station data) against cross-VALIDATED
        Call Statistics.LeastSquaresSimpleLinear(numstns_with_data, interparray1remOnlyStn, interparray1remwratiosOnlyStn, lsqmultpleallstns, missingvalue_from, missingvalue_to)
        Call Statistics.PrintOutLSqValidationStats(lsqmultpleallstns, outputfile, "Cross-validated statistical analysis comparing calculated BASIICS-At-Station value with station included (X) and station excluded (Y) for " & outputfile, True, False)

        Call Statistics.PrintOutGeographicXandYvariables(allstns2Darray, interparray1remOnlyStn, interparray1remwratiosOnlyStn, numstns_with_data, outputfile)

        'then regress the interpolated value (incorporating the station data) against the IDW - interpolated value 
        Call Statistics.LeastSquaresSimpleLinear(numstns_with_data, InterpvaluesRemStnArray, ratiosinterparray1remOnlyStn, lsqmultpleallstns, missingvalue_from, missingvalue_to)
        Call Statistics.PrintOutLSqValidationStats(lsqmultpleallstns, outputfile, "Cross-validated statistical analysis comparing IDW-interpolated value (no background grid) with station included (X) and station excluded (Y) for " & outputfile, True, False)

        Call Statistics.PrintOutGeographicXandYvariables(allstns2Darray, InterpvaluesRemStnArray, ratiosinterparray1remOnlyStn, numstns_with_data, outputfile)

        'Now, print out all the X and Y data - including multiplication of ratios by bkgrd values
        '   include 3 additional coumns: OldStation minex Observed value, OldStation minus Xvalidation Interpvalue, and At Old Station minus Bkgrd value

        Call Statistics.PrintOutAllGeographicXandY_multiplevariables(allstnnamesarraystats, allstns2Darray, OrigValuesarray1rem, bkgrdvalsarrayovrlp, interparray1remOnlyStn, interparray1remwratiosOnlyStn, ratiosinterparray1remOnlyStn, numstns_with_data, outputallstatsfile, appendtoexistingfile, bgfilenameonly)


    End Sub

    'This function does the cross-validation of the interpolated grid (file) BEFORE conversion to finl file.  In this function, the values at stations are
    '  plottedagainst values obtained from the Prismimage
    Public Sub CrossValidateCointerpolation(ByRef interpolatedarray() As Double, ByVal interpolatedarray1rem() As Double, _
                                        ByRef ratiosarray() As Double, ByRef ratiosarray1rem() As Double, _
                                            ByVal minstns As Integer, ByVal maxstns As Integer, ByVal maxratio As Double, _
                                               ByVal maxdist As Double, ByVal maxeffectivedist As Double, ByVal forcedLongRangeValue As Single, _
                                                   ByVal fuzz_factor As Single, _
                                                       ByVal pow_wt As Single, _
                                                           ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer, _
                                                               ByVal numstns As Integer, ByVal allstnnames() As String, _
                                                                       ByRef allstnsarray(,) As Double, ByRef ValuesArray() As Double, _
                                                                           ByVal bkgrdfile As String, ByRef crossvalarray(,) As Double, ByRef stncrossvalarray(,) As Double, _
                                                                               ByRef outputallstatsfile As String, ByVal appendtoexistingfile As Boolean, _
                                                                                       ByVal bgfilenameonly As String, ByVal outputfile As String, _
                                            Optional ByVal cointerptype As String = "ratio_and_anom", Optional ByVal int_algorithm As String = "idw_o", _
                                                                Optional ByVal epsilon As Double = 10, Optional ByVal minCrossValDist As Double = 30)


        ' This overload takes a single ValuesArray. It is used both for the ratios against the
        ' background and for the background-free IDW, so the two methods are compared on the same
        ' observations. The steps match the overload above apart from which arrays feed the
        ' statistics.
        Dim numstns_with_data As Integer = 0

        Dim hdr As gisTypes.BilHeader
        Dim shortimagedata() As Short
        Dim floatimagedata() As Single
        Dim intimagedata() As Integer
        Dim ratiosallstns() As Double = New Double(numstns) {}
        Dim allstns2Darray(,) As Double
        Dim interpolatedarray1rem_wratios() As Double
        Dim ratiosarray1rem_wratios() As Double
        Dim j As Integer = 0
        Dim allstnnamesarraystats() As String
        Dim ratios_at_interp_stns() As Double = New Double(numstns) {}
        Dim interp2Darray() As Double
        Dim ratioskriged2Darray() As Double

        hdr = MapIO.ReadBil_HeaderFile(bkgrdfile)
        If hdr.xdim = 0 Then 'try the flt read function
            hdr = MapIO.ReadFlt_HeaderFile(bkgrdfile)
            If hdr.xdim = 0 Then
                ErrorMessage = ErrorMessage & "GISFunctions Error: Could not read the Bil header file for " & bkgrdfile & vbCrLf
                Exit Sub
            End If
        End If

        ReDim ratiosarray(numstns)
        ReDim ratiosarray1rem(numstns)
        ReDim interpolatedarray(numstns)
        ' interpolatedarray1rem is ByVal, so this ReDim replaces only the local copy. The caller
        ' gets the station-excluded estimates only through crossvalarray and stncrossvalarray.
        ReDim interpolatedarray1rem(numstns)
        ReDim ratiosarray1rem_wratios(numstns)
        ReDim interpolatedarray1rem_wratios(numstns)

        'get the values in the background grid for station locations - need to have a bil header read to read the image
        If hdr.nbits = 8 Then
            Call MapIO.ReadByteBilImageTo1D_ShortArray(bkgrdfile, shortimagedata)
            Console.WriteLine("Byte image " & bkgrdfile & " read")
            Call ExtractStats.ExtractPointStats(allstnsarray, ratiosallstns, shortimagedata, hdr, missingvalue_from, missingvalue_to)
        ElseIf hdr.nbits = 16 Then
            Call MapIO.ReadBilImageTo1Darray(bkgrdfile, shortimagedata)
            Console.WriteLine("Short image " & bkgrdfile & " read")
            Call ExtractStats.ExtractPointStats(allstnsarray, ratiosallstns, shortimagedata, hdr, missingvalue_from, missingvalue_to)
        ElseIf hdr.nbits = 32 Then
            Call MapIO.ReadIntegerImageTo1D_IntegerArray(bkgrdfile, intimagedata)
            Console.WriteLine("Integer image " & bkgrdfile & " read")
            Call ExtractStats.ExtractPointStats(allstnsarray, ratiosallstns, intimagedata, hdr, missingvalue_from, missingvalue_to)
        ElseIf hdr.nbits = 33 Then
            Call MapIO.ReadFloatImageTo1D_FloatArray(bkgrdfile, floatimagedata)
            Console.WriteLine("Floating point image " & bkgrdfile & " read")
            Call ExtractStats.ExtractPointStats(allstnsarray, ratiosallstns, floatimagedata, hdr, missingvalue_from, missingvalue_to)
        End If

        Console.WriteLine("Point stats extracted from " & bkgrdfile)

        'now determine the ratios at the station locations
        'check to see if the point had data - set the ratioarray for that station to the missing value, so it will not be used in interpolation
        'But there is also the possibility that the station data is contained in the missingvalue_from to missingvalue_to range - so check for that
        'number the stations in which a valid ratio is calculated
        For i As Integer = 1 To numstns
            If ratiosallstns(i) >= missingvalue_from And ratiosallstns(i) <= missingvalue_to Then
                ratios_at_interp_stns(i) = missingvalue_from
            ElseIf ValuesArray(i) >= missingvalue_from And ValuesArray(i) <= missingvalue_to Then
                ratios_at_interp_stns(i) = missingvalue_from
            Else
                numstns_with_data = numstns_with_data + 1 'used for printing out statistics on the cross-validation
                ' This is the same epsilon ratio as above: with epsilon 10, a value of 50 over a
                ' background of 40 gives 1.2, capped at maxratio.
                ratios_at_interp_stns(i) = (ValuesArray(i) + epsilon) / (ratiosallstns(i) + epsilon)
                If ratios_at_interp_stns(i) > maxratio Then ratios_at_interp_stns(i) = maxratio
            End If
        Next
        Console.WriteLine("Calculated ratios for station locations")

        Dim locstnismissingvalue As Boolean = False

        'interpolate ratios across the grid
        If int_algorithm = "idw_o" Then
            Call crossvalidation_idw_ordinary(ratiosarray, ratiosarray1rem, hdr, minstns, maxstns, maxdist, fuzz_factor, pow_wt, numstns, allstnsarray, _
                                            ratios_at_interp_stns, missingvalue_from, missingvalue_to, minCrossValDist)

            Console.WriteLine("Interpolation of ratio grid done using ordinary idw")

        ElseIf int_algorithm = "idw_s" Then
            Call crossvalidation_idw_simple(ratiosarray, ratiosarray1rem, hdr, minstns, maxstns, maxdist, maxeffectivedist, forcedLongRangeValue, fuzz_factor, pow_wt, _
                                          numstns, allstnsarray, ratios_at_interp_stns, missingvalue_from, missingvalue_to, minCrossValDist)
            Console.WriteLine("Interpolation of ratio grid done using simple idw")
        End If

        'krige OBSERVED ANOMALIES if cointerptype is KT_AND_ANOM_OBS
        '    OR Observed - bkgrd calculations if cointerptype is BKGRD_PLUS_OBSANOMDIFF
        Dim ObsanomnObsAnomArray() As Double
        Dim ObsanomnObsAnomArrayStns() As Double
        ' This is background-free ordinary IDW of the same ValuesArray used for the ratios, run
        ' whatever int_algorithm says.
        Call crossvalidation_idw_ordinary(interpolatedarray1rem_wratios, ratiosarray1rem_wratios, hdr, minstns, maxstns, maxdist, fuzz_factor, pow_wt, _
                                            numstns, allstnsarray, ValuesArray, missingvalue_from, missingvalue_to, minCrossValDist)

        'krige the ratios
        ReDim interp2Darray(interpolatedarray.GetUpperBound(0))
        For k As Integer = 0 To interp2Darray.GetUpperBound(0)
            interp2Darray(k) = missingvalue_from
        Next
        ReDim ratioskriged2Darray(interpolatedarray.GetUpperBound(0))

        For i As Integer = 1 To numstns
            If ratiosarray(i) = missingvalue_from Or ratiosarray1rem(i) = missingvalue_from Then
                interpolatedarray(i) = missingvalue_from
                'here, we ignore the uncrtainty in the first interpolated value, and set it equal to the value in teh image as read in - that is passed at findbackgroundstns
                interpolatedarray1rem(i) = missingvalue_from
            ElseIf ratiosarray(i) <> missingvalue_from And ratiosarray1rem(i) <> missingvalue_from Then

                'first check if the background value at station is a MISSING VALUE - if it is, then set interpolated valued there also to a missing value (-9999)
                If hdr.missingvalue <> 0 Then
                    If ratiosallstns(i) = hdr.missingvalue Then
                        locstnismissingvalue = True
                    Else
                        locstnismissingvalue = False
                    End If
                ElseIf ratiosallstns(i) >= missingvalue_from And ratiosallstns(i) <= missingvalue_to Then
                    locstnismissingvalue = True
                Else
                    locstnismissingvalue = False
                End If
                If locstnismissingvalue = True Then
                    interpolatedarray(i) = missingvalue_from
                    interpolatedarray1rem(i) = missingvalue_from
                Else
                    ' With epsilon 10, a value of 50 and a background of 40 give 1.2 * 40 = 48, so
                    ' the residual two lines down is 2.
                    interpolatedarray(i) = ratiosarray(i) * ratiosallstns(i)
                    interpolatedarray1rem(i) = ratiosarray1rem(i) * ratiosallstns(i)

                    If ratios_at_interp_stns(i) <> missingvalue_from Then
                        interp2Darray(i) = ValuesArray(i) - interpolatedarray(i)
                    End If
                    ratioskriged2Darray(i) = ValuesArray(i) - interpolatedarray1rem(i)
                End If
            End If
        Next

        'krige the interpolated OBS-BKGRD, ANOM, or anom difference values
        Call crossvalidation_idw_simple(ObsanomnObsAnomArray, ObsanomnObsAnomArrayStns, hdr, minstns, maxstns, maxdist, maxeffectivedist, 0, fuzz_factor, pow_wt, _
                                      numstns, allstnsarray, interp2Darray, missingvalue_from, missingvalue_to, minCrossValDist)


        'HERE ADD THE THE OBSERVED-BKGRD, ANOM, or anom difference values to the interpolated values
        For i As Integer = 0 To interpolatedarray.GetUpperBound(0)
            If interpolatedarray(i) <> missingvalue_from Then
                If cointerptype = "ratio_and_anom" Then
                    ' Only ratio_and_anom adds the residual estimates; other cointerptype values
                    ' keep ratio times background before the floor at 0.
                    interpolatedarray(i) = interpolatedarray(i) + ObsanomnObsAnomArray(i)
                    interpolatedarray1rem(i) = interpolatedarray1rem(i) + ObsanomnObsAnomArrayStns(i)
                End If
                If interpolatedarray(i) < 0 Then
                    interpolatedarray(i) = 0
                End If
                If interpolatedarray1rem(i) < 0 Then
                    interpolatedarray1rem(i) = 0
                End If
            End If
        Next


        'now, do the error statistics 
        Dim interparray1remOnlyStn() As Double = New Double(numstns_with_data) {} 'this array will be used to extract non missingvalue_from
        Dim interparray1remwratiosOnlyStn() As Double = New Double(numstns_with_data) {}

        crossvalarray = New Double(2, numstns_with_data) {}
        stncrossvalarray = New Double(2, numstns_with_data) {}
        Dim interparrayOnlyNoMissingValue() As Double = New Double(numstns_with_data) {} 'this array will be used to extract non missingvalue_from
        Dim ratiosinterparray1remOnlyStn() As Double = New Double(numstns_with_data) {}
        allstnnamesarraystats = New String(numstns_with_data) {}
        Dim BkgrdValuesarray1rem() As Double = New Double(numstns_with_data) {}
        Dim ValuesRemStnArray() As Double = New Double(numstns_with_data) {}
        j = 0
        ReDim Preserve allstns2Darray(numstns_with_data, 2)
        'For the last element of the original X, Y, and  Values arrays


        For i As Integer = 0 To numstns
            'Get the original point value at station (or the cross-validated OBSERVED at station 
            If ratios_at_interp_stns(i) <> missingvalue_from Then
                interparray1remOnlyStn(j) = interpolatedarray(i)
                interparray1remwratiosOnlyStn(j) = interpolatedarray1rem(i)
                interparrayOnlyNoMissingValue(j) = interpolatedarray1rem_wratios(i)
                ratiosinterparray1remOnlyStn(j) = ratiosarray1rem_wratios(i)
                ' Here BkgrdValuesarray1rem holds the background value and ValuesRemStnArray holds
                ' the station value, unlike the array of the same name in the other overload.
                BkgrdValuesarray1rem(j) = ratiosallstns(i)
                ValuesRemStnArray(j) = ValuesArray(i)

                allstns2Darray(j, 1) = allstnsarray(i, 1)
                allstns2Darray(j, 2) = allstnsarray(i, 2)

                allstnnamesarraystats(j) = allstnnames(i)
                j = j + 1
            End If
        Next

        'Fill the output X-Y array for the stations with data (note: that have data in common with those in the overlap data))
        For i As Integer = 1 To numstns_with_data
            crossvalarray(1, i) = interparray1remOnlyStn(i) 'this is the cross-valueated (with station included) interpolated value at the station
            crossvalarray(2, i) = interparray1remwratiosOnlyStn(i) 'cross-valueated (with station EXCLUDED) value at the station

            ' Row 1 of stncrossvalarray is the station value itself here.
            stncrossvalarray(1, i) = ValuesRemStnArray(i) 'this is the stations observed values for this background file
            stncrossvalarray(2, i) = interparray1remwratiosOnlyStn(i) 'cross-valueated (with station EXCLUDED) value at the station
        Next

        'now do multiple-linear regression for all stations with data (including those in the overlap region, and those not in the overlap region)
        Dim lsqmultpleallstns(,) As Double

        ' X is the station value and Y is the station-excluded estimate. lsqmultpleallstns is
        ' reused by each fit, so each print must come right after its own fit.
        Call Statistics.LeastSquaresSimpleLinear(numstns_with_data, ValuesRemStnArray, interparray1remwratiosOnlyStn, lsqmultpleallstns, missingvalue_from, missingvalue_to)
        Call Statistics.PrintOutLSqValidationStats(lsqmultpleallstns, outputfile, "Cross-validated statistical analysis comparing Point station value (X) with Cross-validated BASIICS value (Y) for " & outputfile, True, False)

        'then regress the interpolated value (incorporating the station data) against cross-VALIDATED
        Call Statistics.LeastSquaresSimpleLinear(numstns_with_data, interparray1remOnlyStn, interparray1remwratiosOnlyStn, lsqmultpleallstns, missingvalue_from, missingvalue_to)
        Call Statistics.PrintOutLSqValidationStats(lsqmultpleallstns, outputfile, "Cross-validated statistical analysis comparing calculated BASIICS-At-Station value with station included (X) and station excluded (Y) for " & outputfile, True, False)

        Call Statistics.PrintOutGeographicXandYvariables(allstns2Darray, interparray1remOnlyStn, interparray1remwratiosOnlyStn, numstns_with_data, outputfile)

        'then regress the interpolated value (incorporating the station data) against the IDW - interpolated value 
        Call Statistics.LeastSquaresSimpleLinear(numstns_with_data, interparrayOnlyNoMissingValue, ratiosinterparray1remOnlyStn, lsqmultpleallstns, missingvalue_from, missingvalue_to)
        Call Statistics.PrintOutLSqValidationStats(lsqmultpleallstns, outputfile, "Cross-validated statistical analysis comparing interpolated station value (X) and station-excluded IDW-interpolated value(Y) for " & outputfile, True, False)

        Call Statistics.PrintOutGeographicXandYvariables(allstns2Darray, interparrayOnlyNoMissingValue, ratiosinterparray1remOnlyStn, numstns_with_data, outputfile)

        'Now, print out all the X and Y data - including multiplication of ratios by bkgrd values
        '   include 3 additional coumns: OldStation minex Observed value, OldStation minus Xvalidation Interpvalue, and At Old Station minus Bkgrd value

        Call Statistics.PrintOutAllGeographicXandY_multiplevariables(allstnnamesarraystats, allstns2Darray, ValuesRemStnArray, BkgrdValuesarray1rem, interparray1remOnlyStn, interparray1remwratiosOnlyStn, interparrayOnlyNoMissingValue, ratiosinterparray1remOnlyStn, numstns_with_data, outputallstatsfile, appendtoexistingfile, bgfilenameonly)


    End Sub

End Class
