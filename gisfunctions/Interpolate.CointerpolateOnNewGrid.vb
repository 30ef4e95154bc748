' Builds an interpolated raster from station point values by scaling a background grid with an
' interpolated field of station-to-grid ratios, optionally corrected by an interpolated field of
' residual anomalies. Cointerpolate fixes the output header, then calls
' ExtractGridValuesAtStationPoints to read the background grid and sample it at each station; the
' grid goes into a 16-bit, 32-bit integer or float array chosen by its bit depth. It estimates
' each station's own value by IDW and turns each station-grid pair into a capped ratio, which is
' then interpolated over the grid. The ratio grid times the background grid gives the first
' estimate, and the "ratio_and_anom" type then adds interpolated station residuals. The shared
' ErrorMessage carries failures from the extraction step back to Cointerpolate, which checks it
' before using the arrays, and when statistics are requested it also writes regression,
' cross-validation and point shapefile output.
Imports System.Math
Imports System.IO

Partial Public Class Interpolate
    ''' <summary>
    ''' Samples the background grid at every station and leaves those values in ExtractedValues,
    ''' indexed like the rows of allstnsarray. The header ahdr decides the grid the background is
    ''' clipped and resampled to. Whichever optional array matches the file's bit depth comes back
    ''' filled, so the caller can reuse the full grid without reading the file again. On a failed
    ''' read it sets ErrorMessage and returns with ExtractedValues still all zero.
    ''' </summary>
    Public Sub ExtractGridValuesAtStationPoints(ByRef ExtractedValues() As Double, _
                ByVal bkgrdfile As String, ByRef ahdr As gisTypes.BilHeader, ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer, _
                ByVal numstns As Integer, ByRef allstnsarray(,) As Double, _
                Optional ByRef bkgshortarray() As Int16 = Nothing, _
                Optional ByRef bkgfloatarray() As Single = Nothing, _
                Optional ByRef bkgintegerarray() As Int32 = Nothing)

        Dim bkghdr As gisTypes.BilHeader

        Dim backdata(numstns) As Double
        ' Sized numstns, so indices 0 to numstns exist and station m can sit at index m.
        ReDim ExtractedValues(numstns)

        If ahdr.ncols = 0 Then
            'if the header has not been initialized prior to calling this sub,
            'then it is read from the background file
            ahdr = MapIO.ReadBil_HeaderFile(bkgrdfile)
        End If
        ' The file's own header is read separately from ahdr because only its nbits is used here,
        ' to pick the array type; ahdr keeps the target geometry.
        bkghdr = MapIO.ReadBilOrFloat_Headerfile(bkgrdfile)
        ' 8- and 16-bit files share the Int16 array, 32 is read as Int32, and 33 is the value this
        ' code routes to the Single array; any other nbits reads nothing, sets no ErrorMessage and
        ' leaves ExtractedValues as zeros.
        If bkghdr.nbits = 8 Or bkghdr.nbits = 16 Then
            MapIO.ReadClipResampleAnyBilImageTo1DArray(bkgrdfile, ahdr, bkgshortarray, -9999999, -9999999, -9999)
            ' A Nothing array after the read is taken as failure; the message lets Cointerpolate
            ' stop before using any extracted values.
            If IsNothing(bkgshortarray) Then
                ErrorMessage = "There was an error. Probably the backgroundfile " & bkgrdfile & " is outside the spatial limits specified for this interpolation. The interpolation cannot proceed" + Chr(13) + Chr(10)
                Exit Sub
            End If
            Console.WriteLine("Byte image " & bkgrdfile & " read")

            'then interate through lat's and long's
            'get px_x, px_y, then array index
            ExtractStats.ExtractPointStats(allstnsarray, ExtractedValues, bkgshortarray, ahdr, missingvalue_from, missingvalue_to)
        ElseIf bkghdr.nbits = 32 Then
            MapIO.ReadClipResampleAnyBilImageTo1DArray(bkgrdfile, ahdr, bkgintegerarray, -9999999, -9999999, -9999)
            If IsNothing(bkgintegerarray) Then
                ErrorMessage = "There was an error. Probably the backgroundfile " & bkgrdfile & " is outside the spatial limits specified for this interpolation. The interpolation cannot proceed" + Chr(13) + Chr(10)
                Exit Sub
            End If
            Console.WriteLine("Byte image " & bkgrdfile & " read")

            'then interate through lat's and long's
            'get px_x, px_y, then array index
            ExtractStats.ExtractPointStats(allstnsarray, ExtractedValues, bkgintegerarray, ahdr, missingvalue_from, missingvalue_to)
        ElseIf bkghdr.nbits = 33 Then
            MapIO.ReadClipResampleAnyBilImageTo1DArray(bkgrdfile, ahdr, bkgfloatarray, -9999999, -9999999, -9999)
            If IsNothing(bkgfloatarray) Then
                ErrorMessage = "There was an error. Probably the backgroundfile " & bkgrdfile & " is outside the spatial limits specified for this interpolation. The interpolation cannot proceed" + Chr(13) + Chr(10)
                Exit Sub
            End If
            Console.WriteLine("Byte image " & bkgrdfile & " read")

            'then interate through lat's and long's
            'get px_x, px_y, then array index
            ExtractStats.ExtractPointStats(allstnsarray, ExtractedValues, bkgfloatarray, ahdr, missingvalue_from, missingvalue_to)
        End If


    End Sub
    ''' <summary>
    ''' Produces interpolatedarray (Int16) and ratiosarray over the grid described by ahdr, which it
    ''' rebuilds from the background file and the optional output extent. Stations are 1-based:
    ''' allstnsarray(m,1) and allstnsarray(m,2) hold the longitude and latitude of station m, and
    ''' ValuesArray(m) and stnnames(m) hold its value and name. Values inside the inclusive range
    ''' missingvalue_from to missingvalue_to count as missing, and missing cells are written as
    ''' missingvalue_from. Callers should check ErrorMessage on return.
    ''' </summary>
    Public Sub Cointerpolate(ByVal outpixelsize As Double, ByRef ahdr As gisTypes.BilHeader, ByRef interpolatedarray() As Int16, ByRef ratiosarray() As Single, _
                             ByVal minstns As Integer, ByVal maxstns As Integer, ByVal maxdist As Double, ByVal maxeffectivedist As Double, ByVal forcedLongRangeValue As Single, _
                             ByVal maxratio As Single, ByVal fuzz_factor As Single, ByVal pow_wt As Single, _
                             ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer, ByVal numstns As Integer, _
                             ByRef stnnames() As String, ByRef allstnsarray(,) As Double, ByRef ValuesArray() As Double, _
                             ByVal bkgrdfile As String, ByVal outputfile As String, ByRef stngridarray(,) As Double, _
                             ByVal outputallstatsfile As String, ByVal appendtoexistingfile As Boolean, _
                             ByRef crossvalarray(,) As Double, ByRef stncrossvalarray(,) As Double, _
                             Optional ByVal interpolationdate As String = "", Optional ByVal cointerptype As String = "ratio_and_anom", _
                             Optional ByVal int_algorithm As String = "idw_o", Optional ByVal WriteInterpStats As Boolean = False, _
                             Optional ByVal ulxgeo As Double = -9999, Optional ByVal ulygeo As Double = -9999, _
                             Optional ByVal lrxgeo As Double = -9999, Optional ByVal lrygeo As Double = -9999, _
                             Optional ByVal CorrectSpatialOverflow As Boolean = True, Optional ByVal epsilon As Double = 10, Optional ByVal minCrossValDist As Double = 30)
        ErrorMessage = ""
        Dim backshortarray() As Int16
        Dim backfloatarray() As Single
        Dim backintegerarray() As Int32
        Dim mapset As gisTypes.VectorMapSet
        Dim stnratioarray(numstns) As Double
        Dim selectedcrossvalvaluesarray(), selectedcrossvalIDWestimatevaluesarray() As Double
        Dim delallstnscropvalue(numstns), IDWObsStationRainfall() As Double
        ' The caller's header is always replaced by the background file's header, so any ahdr
        ' passed in serves only as an output.
        ahdr = MapIO.ReadBil_HeaderFile(bkgrdfile)
        Dim m As Integer
        Dim index As Integer
        Dim stnnamearray(,) As String
        Dim selectedarraycolumns() As Integer
        Dim selectedallstnsarray(,) As Double
        Dim selectedValuesArray(), selectedIdwValuesArray(), selectedGridValuesArray(), selectedinterpvaluesarray(), LsqValidationArray() As Double
        Dim selectedstnnames() As String
        Dim HasMissingValue As Boolean
        ' An xdim of zero means the BIL header read gave no usable cell size, so the float header
        ' format is tried next; if both fail, the run ends with an error.
        If ahdr.xdim = 0 Then
            ahdr = MapIO.ReadFlt_HeaderFile(bkgrdfile)
            If ahdr.xdim = 0 Then
                ErrorMessage &= "GISFunctions Error: Could not read the Bil header file for " & bkgrdfile & vbCr & vbLf
                Exit Sub
            End If
        End If
        'this part sets the resolution of the interpolated image to be equal to the ratio image
        If outpixelsize <> 0 Then
            ' Without a full, non-degenerate output extent, the background extent is kept and only
            ' the cell size changes. Example: xdim 0.05, outpixelsize 0.1 and ncols 200 give
            ' Floor(0.05 / 0.1 * 200) = 100 columns; rows are scaled the same way.
            If ulxgeo = -9999 Or ulygeo = -9999 Or lrxgeo = -9999 Or lrygeo = -9999 Or (ulxgeo = lrxgeo And ulygeo = lrygeo) Then
                Dim newcols = Floor(ahdr.xdim / outpixelsize * ahdr.ncols)
                ahdr.ncols = Floor(newcols)
                Dim newrows = Floor(ahdr.ydim / outpixelsize * ahdr.nrows)
                ahdr.nrows = Floor(newrows)
                ahdr.xdim = outpixelsize
                ahdr.ydim = outpixelsize
                ' Row byte counts are reset to one per column only when the header already carried
                ' them, so headers that leave them at zero stay that way.
                If ahdr.bandrowbytes <> 0 Then
                    ahdr.bandrowbytes = ahdr.ncols
                    ahdr.totalrowbytes = ahdr.ncols
                End If
            Else
                ' With an explicit extent, the grid is anchored at the given upper-left corner,
                ' and its column and row counts are derived from the corner coordinates and
                ' outpixelsize.
                ahdr.ulxmap = ulxgeo
                ahdr.ulymap = ulygeo
                ahdr.ncols = ProgrammingUtilities.CalcNumColsFromMinMaxLongitude(lrxgeo, ulxgeo, outpixelsize)
                ahdr.nrows = ProgrammingUtilities.CalcNumRowsFromMinMaxLatitude(ulygeo, lrygeo, outpixelsize)
                ahdr.xdim = outpixelsize
                ahdr.ydim = outpixelsize
                If ahdr.bandrowbytes <> 0 Then
                    ahdr.bandrowbytes = ahdr.ncols
                    ahdr.totalrowbytes = ahdr.ncols
                End If
            End If
        End If
        'firstly extract crop values for each station in the background grid data -> cropvalue()
        ExtractGridValuesAtStationPoints(delallstnscropvalue, bkgrdfile, ahdr, missingvalue_from, missingvalue_to, numstns, allstnsarray, backshortarray, backfloatarray, backintegerarray)
        ' ErrorMessage was cleared at the start and the header check has already passed, so a
        ' message here comes from the extraction; returning keeps it for the caller.
        If ErrorMessage <> "" Then Exit Sub
        Console.WriteLine("Point stats extracted from " & bkgrdfile)
        ' Both output grids are row-major: pixel (row py_y, column py_x) sits at py_y * ncols +
        ' py_x, so with 100 columns, row 2 and column 5 is index 205.
        ReDim ratiosarray(ahdr.nrows * ahdr.ncols - 1)
        ReDim interpolatedarray(ahdr.nrows * ahdr.ncols - 1)
        ReDim interpolatedarray(ahdr.nrows * ahdr.ncols - 1)

        'then interpolate the station values at the station locations
        Interpolate_AtStation_IDW(ValuesArray, allstnsarray, ahdr, numstns, IDWObsStationRainfall, minstns, maxstns, maxdist, fuzz_factor, pow_wt, missingvalue_from, missingvalue_to)
        'NOW ASSIGN STATION RATIOS FOR THE STATION RATIOS INTERPOLATION
        Dim countgoodrecords As Integer = 0
        Dim selrecords() As Double = Nothing
        Dim selvalues() As Double = Nothing
        ' Splits stations into usable ones, whose grid value and IDW estimate both lie outside the
        ' missing range, and the rest, whose ratio is set to missingvalue_from so the ratio
        ' interpolation treats them as missing. Usable stations are appended to 1-based compacted
        ' arrays, and selectedarraycolumns(k) records the original station number of the k-th
        ' usable one.
        For m = 1 To numstns
            If delallstnscropvalue(m) >= missingvalue_from And delallstnscropvalue(m) <= missingvalue_to Then
                stnratioarray(m) = missingvalue_from
            ElseIf IDWObsStationRainfall(m) >= missingvalue_from And IDWObsStationRainfall(m) <= missingvalue_to Then
                stnratioarray(m) = missingvalue_from
            Else
                ReDim Preserve selrecords(countgoodrecords + 1)
                ReDim Preserve selvalues(countgoodrecords + 1)

                selrecords(countgoodrecords + 1) = IDWObsStationRainfall(countgoodrecords + 1)
                selvalues(countgoodrecords + 1) = delallstnscropvalue(countgoodrecords + 1)
                countgoodrecords = countgoodrecords + 1
                ReDim Preserve selectedarraycolumns(countgoodrecords)
                selectedarraycolumns(countgoodrecords) = m

                ' ReDim Preserve may only resize the last dimension, so these arrays keep the
                ' record count in the second dimension: row 1 holds the IDW estimate and row 2 the
                ' grid value.
                ReDim Preserve stngridarray(2, countgoodrecords)
                stngridarray(1, countgoodrecords) = IDWObsStationRainfall(m)
                stngridarray(2, countgoodrecords) = delallstnscropvalue(m)
                ' epsilon is added to both sides so a zero grid value still gives a finite ratio.
                ' Example with epsilon 10: IDW 20 and grid 10 give 30 / 20 = 1.5, and IDW 0 and
                ' grid 0 give 1. The cap below limits only large ratios.
                stnratioarray(m) = (IDWObsStationRainfall(m) + epsilon) / (delallstnscropvalue(m) + epsilon)
                'limit the ratio to the specified maximum
                If stnratioarray(m) > maxratio Then
                    stnratioarray(m) = maxratio
                End If
                'add to the station grid
                ReDim Preserve selectedstnnames(countgoodrecords)
                selectedstnnames(countgoodrecords) = stnnames(m)
                ReDim Preserve stnnamearray(3, countgoodrecords)
                stnnamearray(1, countgoodrecords) = stnnames(m)
                stnnamearray(2, countgoodrecords) = CStr(stngridarray(1, countgoodrecords))
                stnnamearray(3, countgoodrecords) = CStr(stngridarray(2, countgoodrecords))
            End If
        Next

        Console.WriteLine("Calculated ratios for station locations")
        HasMissingValue = False
        ' The ratio field is interpolated from stnratioarray with the chosen IDW variant; only the
        ' simple variant takes maxeffectivedist and forcedLongRangeValue. Any other int_algorithm
        ' leaves ratiosarray as the zeros from the ReDim.
        If int_algorithm = "idw_o" Then
            interpolation_idw_ordinary(ratiosarray, ahdr, minstns, maxstns, maxdist, fuzz_factor, pow_wt, numstns, allstnsarray, stnratioarray, missingvalue_from, missingvalue_to)
            Console.WriteLine("Interpolation of ratio grid done using ordinary idw")
        ElseIf int_algorithm = "idw_s" Then
            interpolation_idw_simple(ratiosarray, ahdr, minstns, maxstns, maxdist, maxeffectivedist, forcedLongRangeValue, fuzz_factor, pow_wt, numstns, allstnsarray, stnratioarray, missingvalue_from, missingvalue_to)
            Console.WriteLine("Interpolation of ratio grid done using simple idw")
        End If
        ' Multiplies the ratio grid by the resampled background array that matches the header bit
        ' depth. A pixel becomes missingvalue_from when its ratio or its background value is
        ' missing; otherwise it is the rounded product, e.g. ratio 1.5 times background 40 gives
        ' 60. Math.Round rounds halves to even, so 2.5 becomes 2.
        If ahdr.nbits < 32 Then
            For py_y = 0 To ahdr.nrows - 1
                ' Prints each row number as progress output.
                Console.Write(" " & CStr(py_y))
                For py_x = 0 To ahdr.ncols - 1
                    If ratiosarray(py_y * ahdr.ncols + py_x) = missingvalue_from Then
                        interpolatedarray(py_y * ahdr.ncols + py_x) = missingvalue_from
                    Else
                        'start check 26-5-2010
                        If ahdr.missingvalue Then
                            If backshortarray(py_y * ahdr.ncols + py_x) = ahdr.missingvalue Then
                                HasMissingValue = True
                            Else
                                HasMissingValue = False
                            End If
                        Else
                            If backshortarray(py_y * ahdr.ncols + py_x) >= missingvalue_from And backshortarray(py_y * ahdr.ncols + py_x) <= missingvalue_to Then
                                HasMissingValue = True
                            Else
                                HasMissingValue = False
                            End If
                        End If
                        If HasMissingValue Then
                            interpolatedarray(py_y * ahdr.ncols + py_x) = missingvalue_from
                        Else
                            interpolatedarray(py_y * ahdr.ncols + py_x) = Round(ratiosarray(py_y * ahdr.ncols + py_x) * backshortarray(py_y * ahdr.ncols + py_x))
                        End If
                        'end check 26-5-2010
                    End If

                Next py_x
            Next py_y
        ElseIf ahdr.nbits = 32 Then
            For py_y = 0 To ahdr.nrows - 1
                For py_x = 0 To ahdr.ncols - 1
                    If ratiosarray(py_y * ahdr.ncols + py_x) = missingvalue_from Then
                        interpolatedarray(py_y * ahdr.ncols + py_x) = missingvalue_from
                    Else
                        'start check 26-5-2010
                        If ahdr.missingvalue Then
                            If backintegerarray(py_y * ahdr.ncols + py_x) = ahdr.missingvalue Then
                                HasMissingValue = True
                            Else
                                HasMissingValue = False
                            End If
                        Else
                            If backintegerarray(py_y * ahdr.ncols + py_x) >= missingvalue_from And backintegerarray(py_y * ahdr.ncols + py_x) <= missingvalue_to Then
                                HasMissingValue = True
                            Else
                                HasMissingValue = False
                            End If
                        End If
                        If HasMissingValue Then
                            interpolatedarray(py_y * ahdr.ncols + py_x) = missingvalue_from
                        Else
                            interpolatedarray(py_y * ahdr.ncols + py_x) = Round(ratiosarray(py_y * ahdr.ncols + py_x) * backintegerarray(py_y * ahdr.ncols + py_x))
                        End If
                        'end check 26-5-2010
                    End If
                Next py_x
            Next py_y
        ElseIf ahdr.nbits = 33 Then
            For py_y = 0 To ahdr.nrows - 1
                For py_x = 0 To ahdr.ncols - 1
                    If ratiosarray(py_y * ahdr.ncols + py_x) = missingvalue_from Then
                        interpolatedarray(py_y * ahdr.ncols + py_x) = missingvalue_from
                    Else
                        'start check 26-5-2010
                        If ahdr.missingvalue Then
                            ' The float background is converted with CInt, which rounds to the
                            ' nearest integer, before the missing-value tests, so a value such as
                            ' -9999.4 matches -9999.
                            If CInt(backfloatarray(py_y * ahdr.ncols + py_x)) = ahdr.missingvalue Then
                                HasMissingValue = True
                            Else
                                HasMissingValue = False
                            End If
                        Else
                            If CInt(backfloatarray(py_y * ahdr.ncols + py_x)) >= missingvalue_from And CInt(backfloatarray(py_y * ahdr.ncols + py_x)) <= missingvalue_to Then
                                HasMissingValue = True
                            Else
                                HasMissingValue = False
                            End If
                        End If
                        If HasMissingValue Then
                            interpolatedarray(py_y * ahdr.ncols + py_x) = missingvalue_from
                        Else
                            interpolatedarray(py_y * ahdr.ncols + py_x) = Round(ratiosarray(py_y * ahdr.ncols + py_x) * backfloatarray(py_y * ahdr.ncols + py_x))
                        End If
                        'end check 26-5-2010
                    End If
                Next py_x
            Next py_y
        End If
        'here if we assume everything is accurate... we can simply use the ratio field to multiply the background grid rainfall and produce the interpolated field.
        'the next step is to get an interpolation of the error for each record, then add this when multiplying up the 
        'ratio grid by the source data.

        ReDim selectedallstnsarray(countgoodrecords, 2)
        ReDim selectedIdwValuesArray(countgoodrecords)
        ReDim selectedValuesArray(countgoodrecords)
        ReDim selectedGridValuesArray(countgoodrecords)
        For index = 1 To countgoodrecords
            selectedallstnsarray(index, 1) = allstnsarray(selectedarraycolumns(index), 1)
            selectedallstnsarray(index, 2) = allstnsarray(selectedarraycolumns(index), 2)
            selectedIdwValuesArray(index) = IDWObsStationRainfall(selectedarraycolumns(index))
            selectedValuesArray(index) = ValuesArray(selectedarraycolumns(index))
            selectedGridValuesArray(index) = delallstnscropvalue(selectedarraycolumns(index))
        Next
        Dim interpanomarray() As Single
        Dim int16anomarray() As Int16
        ' Samples the first estimate back at the usable stations and takes each station's IDW
        ' estimate minus that sampled value. These residuals are interpolated with simple IDW,
        ' using a forced long-range value of 0 and -29999 as the missing marker, so they can be
        ' added to the grid.
        If cointerptype = "ratio_and_anom" Then
            ReDim selectedinterpvaluesarray(countgoodrecords)
            ExtractStats.ExtractPointStats(selectedallstnsarray, selectedinterpvaluesarray, interpolatedarray, ahdr, missingvalue_from, missingvalue_to)
            Dim anomarray(selectedinterpvaluesarray.GetUpperBound(0)) As Double
            For index = 0 To anomarray.GetUpperBound(0)
                anomarray(index) = selectedIdwValuesArray(index) - selectedinterpvaluesarray(index)
            Next
            interpolation_idw_simple(interpanomarray, ahdr, minstns, maxstns, maxdist, maxeffectivedist, 0, fuzz_factor, pow_wt, countgoodrecords, selectedallstnsarray, anomarray, -29999, -29999)
            If WriteInterpStats Then
                ' The anomaly grid is converted to 16 bits and written beside the output, e.g.
                ' "rain.bil" gives "rain.anom.bil".
                ChangeDataPrecision.ConvertTo16bit(interpanomarray, int16anomarray)
                MapIO.writeArrayToBilFile(Left(outputfile, Len(outputfile) - 4) & ".anom" & ".bil", int16anomarray, ahdr)
            End If
            ' Adds the residual to each cell and clamps the result at zero; a cell is set to
            ' missing when the first estimate is missing or the anomaly grid holds -29999.
            ' Example: 60 plus 4.6 rounds to 65, while 3 plus -5 gives -2 and is set to 0.
            For index = 0 To interpolatedarray.GetUpperBound(0)
                If Not (interpolatedarray(index) = missingvalue_from Or interpanomarray(index) = -29999) Then
                    interpolatedarray(index) = Round(interpolatedarray(index) + interpanomarray(index))
                    If interpolatedarray(index) < 0 Then
                        interpolatedarray(index) = 0
                    End If
                Else
                    interpolatedarray(index) = missingvalue_from
                End If
            Next
        End If
        Dim selectecrossvalnamearray(), selectedcrossvalallstnsarray() As Double
        If WriteInterpStats = True Then
            ' Drops the last three characters of the output name, so "rain.bil" gives
            ' "rain.stat.txt"; any earlier file of that name is removed first.
            Dim outputstatsfilename As String = Left(outputfile, Len(outputfile) - 3) & "stat.txt"
            If File.Exists(outputstatsfilename) Then File.Delete(outputstatsfilename)
            ' Regresses the background grid values (Y) on the stations' IDW estimates (X) over the
            ' usable stations only.
            Statistics.LeastSquaresSimpleLinear(countgoodrecords, selectedIdwValuesArray, selectedGridValuesArray, LsqValidationArray, missingvalue_from, missingvalue_to)
            Statistics.PrintOutLSqValidationStats(LsqValidationArray, outputfile, "Statistical analysis comparing station values (X) with background grid values (Y) for " & outputfile, False, False)

            Dim headerstring As String = "Name, Long, Lat, OrigStationValues, InterpStationValues, OrigGridRainfall"
            Statistics.PrintOutGeographicXandYvariables(selectedstnnames, selectedallstnsarray, selectedValuesArray, selectedIdwValuesArray, selectedGridValuesArray, countgoodrecords, outputfile, headerstring, False)

            Dim interpdate As String
            ' Without an explicit date, the background file name without its extension labels the
            ' cross-validation output.
            If interpolationdate <> "" Then interpdate = interpolationdate Else interpdate = Path.GetFileNameWithoutExtension(bkgrdfile)
            CrossValidateCointerpolation(selectecrossvalnamearray, selectedcrossvalallstnsarray, selectedcrossvalvaluesarray, selectedcrossvalIDWestimatevaluesarray, minstns, maxstns, maxratio, maxdist, maxeffectivedist, forcedLongRangeValue, fuzz_factor, pow_wt, missingvalue_from, missingvalue_to, countgoodrecords, selectedstnnames, selectedallstnsarray, selectedValuesArray, selectedIdwValuesArray, bkgrdfile, crossvalarray, stncrossvalarray, outputallstatsfile, appendtoexistingfile, interpdate, outputfile, cointerptype, int_algorithm, epsilon, minCrossValDist)

            'create a 2D array with the station long, lat and value.
            'then send it to xyz_to_MapSet to create a Mapset, storing the names in the Mapset,
            'and write it out as a point shapefile

            Dim selcol As Integer
            Dim numpointfeatures As Integer = 0

            ' Two passes over the stations: the first counts those whose observed value and grid
            ' value both lie outside the missing range, to size the point arrays, and the second
            ' fills them in the same order. This test uses ValuesArray, not the IDW estimate used
            ' for the usable-station set, so the two sets can differ.
            For index = 1 To ValuesArray.GetUpperBound(0)
                If Not (ValuesArray(index) >= missingvalue_from And ValuesArray(index) <= missingvalue_to) And Not (delallstnscropvalue(index) >= missingvalue_from And delallstnscropvalue(index) <= missingvalue_to) Then
                    numpointfeatures = numpointfeatures + 1
                End If
            Next
            Dim selectedpointstnsarray(numpointfeatures, 3) As Double
            ' Rebuilt with rows 1 to 4 holding name, observed value, IDW estimate and grid value
            ' for each feature column, matching Station_dataheader entries 1 to 4.
            stnnamearray = New String(4, numpointfeatures) {}
            selectedstnnames = New String(numpointfeatures) {}
            selcol = 0
            For index = 1 To ValuesArray.GetUpperBound(0)
                If Not (ValuesArray(index) >= missingvalue_from And ValuesArray(index) <= missingvalue_to) And Not (delallstnscropvalue(index) >= missingvalue_from And delallstnscropvalue(index) <= missingvalue_to) Then
                    selcol = selcol + 1
                    selectedpointstnsarray(selcol, 1) = allstnsarray(index, 1)
                    selectedpointstnsarray(selcol, 2) = allstnsarray(index, 2)
                    selectedpointstnsarray(selcol, 3) = ValuesArray(index)
                    selectedstnnames(selcol) = stnnames(index)
                    stnnamearray(1, selcol) = stnnames(index)
                    stnnamearray(2, selcol) = ValuesArray(index)
                    stnnamearray(3, selcol) = IDWObsStationRainfall(index)
                    stnnamearray(4, selcol) = delallstnscropvalue(index)
                End If
            Next
            Dim Station_dataheader(4) As String : Station_dataheader(1) = "Name" : Station_dataheader(2) = "Station" : Station_dataheader(3) = "InterpStn" : Station_dataheader(4) = "Grid"
            ' Builds the point features from the longitude, latitude and value columns of
            ' selectedpointstnsarray.
            MapIO.xyz_to_mapset(selectedpointstnsarray, mapset)
            mapset.MapDataTable = MapIO.ReadDataTables.ReadColRowArrayToDataTable(stnnamearray, Station_dataheader, False) 'actually the coloumns are rows, and rows are columns... the data should be entered into the datatable column-wise, so have transposed the stnname array

            'this next section checks the internal extents of the mapset
            'for the stations, and then sets the mapset max and min extents accordingly
            Dim testpoint0 As gisTypes.MapPoint
            Dim testpoint1 As gisTypes.MapPoint

            ' Starts each extreme at the opposite limit so the first feature replaces it:
            ' testpoint0 collects the smallest X and largest Y (upper-left), and testpoint1 the
            ' largest X and smallest Y (lower-right). Double.MinValue is the most negative double.
            ' With no features, the extents keep these limits.
            testpoint0.X = Double.MaxValue
            testpoint0.Y = Double.MinValue
            testpoint1.X = Double.MinValue
            testpoint1.Y = Double.MaxValue

            Dim stnindex As Integer
            For stnindex = 1 To mapset.NumFeatures
                If mapset.FeatureVertices(1, stnindex) < testpoint0.X Then testpoint0.X = mapset.FeatureVertices(1, stnindex)
                If mapset.FeatureVertices(2, stnindex) > testpoint0.Y Then testpoint0.Y = mapset.FeatureVertices(2, stnindex)
                If mapset.FeatureVertices(1, stnindex) > testpoint1.X Then testpoint1.X = mapset.FeatureVertices(1, stnindex)
                If mapset.FeatureVertices(2, stnindex) < testpoint1.Y Then testpoint1.Y = mapset.FeatureVertices(2, stnindex)
            Next
            mapset.MapUL.X = testpoint0.X
            mapset.MapUL.Y = testpoint0.Y
            mapset.MapLR.X = testpoint1.X
            mapset.MapLR.Y = testpoint1.Y


            'assign useful value to the required new members of the MapSet structure
            ReDim mapset.FeatureMmax(mapset.NumFeatures)
            ReDim mapset.FeatureMmin(mapset.NumFeatures)
            ReDim mapset.FeatureZmax(mapset.NumFeatures)
            ReDim mapset.FeatureZmin(mapset.NumFeatures)
            ReDim mapset.featureNumberOfSubFeatures(mapset.NumFeatures)
            ReDim mapset.featureSubFeatureIndex(mapset.NumFeatures, 1)
            ReDim mapset.featureSubFeatureNumVertices(mapset.NumFeatures, 1)

            For index = 1 To mapset.NumFeatures
                mapset.FeatureMmax(index) = 0
                mapset.FeatureMmin(index) = 0
                mapset.FeatureZmax(index) = 0
                mapset.FeatureZmin(index) = 0
                mapset.featureNumberOfSubFeatures(index) = 1
                mapset.featureSubFeatureIndex(index, 1) = 0
                mapset.featureSubFeatureNumVertices(index, 1) = mapset.featureNumberOfVertices(index)
            Next

            ' The shapefile takes the output name with its last four characters replaced, e.g.
            ' "rain.bil" gives "rain.shp".
            mapset.MapFileName = Left(outputfile, Len(outputfile) - 4) & ".shp"

            MapIO.WriteShapefile(mapset, mapset.MapFileName)

        End If
        ' Reaching this line leaves ErrorMessage empty. The early exits after the header read and
        ' after a background read that returns nothing keep their message.
        ErrorMessage = ""
    End Sub

End Class
