' Builds an output grid by scaling a background raster with a surface of station-to-background
' ratios, then optionally corrects it with an interpolated residual surface. The background header
' is read first, then one of three typed buffers is filled depending on the bit depth. The
' background is sampled at each station, and stations with usable values get a capped ratio. Those
' ratios are spread over the grid by inverse-distance weighting and multiplied cell by cell into
' the background. The ratio grid must exist before the multiply, and the multiplied grid must
' exist before residuals are sampled from it; ErrorMessage is shared class state that early exits
' leave filled.
Imports System.Math

Partial Public Class Interpolate

    ''' <summary>
    ''' Station arrays are used from index 1 to numstns, with coordinates in columns 1 and 2 of
    ''' allstnsarray. The ByRef grids are reallocated here. When all four corner coordinates are
    ''' -9999, or both corners coincide, the whole background file is read instead of a window.
    ''' </summary>
    Public Sub Cointerpolate(ByRef interpolatedarray() As Int16, ByRef ratiosarray() As Single, _
    ByVal minstns As Integer, ByVal maxstns As Integer, ByVal maxdist As Double, ByVal maxeffectivedist As Double, ByVal forcedLongRangeValue As Single, _
    ByVal maxratio As Single, ByVal fuzz_factor As Single, ByVal pow_wt As Single, _
    ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer, _
    ByVal numstns As Integer, ByRef stnnames() As String, ByRef allstnsarray(,) As Double, ByRef ValuesArray() As Double, _
    ByVal bkgrdfile As String, ByVal outputfile As String, ByRef stngridarray(,) As Double, ByVal outputallstatsfile As String, ByVal appendtoexistingfile As Boolean, ByRef crossvalarray(,) As Double, ByRef stncrossvalarray(,) As Double, _
    Optional ByVal interpolationdate As String = "", Optional ByVal cointerptype As String = "ratio_and_anom", Optional ByVal int_algorithm As String = "idw_o", _
    Optional ByVal WriteInterpStats As Boolean = False, _
    Optional ByVal ulxgeo As Double = -9999, Optional ByVal ulygeo As Double = -9999, _
    Optional ByVal lrxgeo As Double = -9999, Optional ByVal lrygeo As Double = -9999, _
    Optional ByVal CorrectSpatialOverflow As Boolean = True, _
    Optional ByVal epsilon As Double = 10, Optional ByVal minCrossValDist As Double = 30)

        '  epsilon = small constant to be avoided when calculating rainfall ratios in order to avoid division errors

        ErrorMessage = ""

        ' Filled by Interpolate_AtStation_IDW, indexed by station id, and used as the numerator of
        ' each station ratio.
        Dim stnvaluesarray() As Double
        ' These two arrays are never filled here; they are only handed to
        ' CrossValidateCointerpolation.
        Dim stnratiosarray() As Double
        Dim stnanomsarray() As Double

        ' Only one of these buffers is filled, chosen by nbits: 8 and 16 go to Int16, 32 to
        ' Integer and 33 to Single. The per-cell loops must read the same buffer.
        Dim bkrnd16() As Int16
        Dim bkrnd16int() As Integer
        Dim bkrnd32() As Single

        Dim myBilHeader As gisTypes.BilHeader

        Dim row As Integer, col As Integer, stnid As Integer, i As Integer

        ' Sized numstns + 1 so stations can be indexed from 1; element 0 is never set by the
        ' station loop.
        Dim ratiosstatsarray(numstns) As Double
        ' Receives the background value sampled under each station by ExtractPointStats.
        Dim stnbkrndarray(numstns) As Double

        Dim movingstnvariables(,) As String
        Dim movingstnnames() As String
        ' Maps each compacted position 1..stnscount back to its original station id, so later
        ' arrays can pull coordinates and values for kept stations only.
        Dim movingstnpresentindices() As Integer

        Dim stnscount As Integer
        Dim ratiosregressionstats() As Double

        ' Rows 1..stnscount hold the coordinates of kept stations in columns 1 and 2, the same
        ' layout ExtractPointStats and the IDW routines read from allstnsarray.
        Dim stnsg16bkrndvaluesxy(,) As Double

        Dim stnxvals() As Double
        Dim stnyvals() As Double
        Dim stnzvals() As Double

        ' An xdim of zero is taken as a failed read, so the float header reader is tried before
        ' giving up.
        myBilHeader = MapIO.ReadBil_HeaderFile(bkgrdfile)

        If myBilHeader.xdim = 0.0 Then

            myBilHeader = MapIO.ReadFlt_HeaderFile(bkgrdfile)
            If myBilHeader.xdim = 0.0 Then
                ' Exiting here leaves every ByRef output untouched.
                ErrorMessage = ErrorMessage & "GISFunctions Error: " & "Could not read the Bil header file for " & bkgrdfile & vbNewLine
                Exit Sub
            End If

        End If

        ' Bit depths 8, 16, 32 and 33 are handled. Any other value reads no grid, so stnbkrndarray
        ' keeps its zero defaults and none of the per-cell loops below run.
        If myBilHeader.nbits = 8 Then

            '***************************************
            If (ulxgeo = -9999 And ulygeo = -9999 And lrxgeo = -9999 And lrygeo = -9999) Then
                ' The byte reader widens values into the Int16 buffer, so 8-bit and 16-bit
                ' backgrounds share the same multiply loop later.
                WindowGrid.ReadSubWindowGeoCoordsByteToShort(bkgrdfile, bkrnd16, myBilHeader, CorrectSpatialOverflow)
            ElseIf ulxgeo = lrxgeo And ulygeo = lrygeo Then
                WindowGrid.ReadSubWindowGeoCoordsByteToShort(bkgrdfile, bkrnd16, myBilHeader, CorrectSpatialOverflow)

            Else
                ' Corners are passed as ulx, lry, lrx, uly. The later loops size and index arrays
                ' from myBilHeader, so they rely on it describing the grid that was actually read.
                WindowGrid.ReadSubWindowGeoCoordsByteToShort(bkgrdfile, bkrnd16, myBilHeader, CorrectSpatialOverflow, ulxgeo, lrygeo, lrxgeo, ulygeo)

                ' A Nothing buffer after a windowed read is treated as a window that does not
                ' overlap the background file.
                If IsNothing(bkrnd16) Then
                    ErrorMessage = "There was an error. Probably the backgroundfile " & bkgrdfile & " is outside the spatial limits specified for this interpolation. The interpolation cannot proceed" & vbNewLine
                    Exit Sub
                End If

            End If
            Console.WriteLine("Byte image " & bkgrdfile & " read")
            ' Samples the background at every station in allstnsarray into stnbkrndarray, using
            ' the given missing-value range.
            ExtractStats.ExtractPointStats(allstnsarray, stnbkrndarray, bkrnd16, myBilHeader, missingvalue_from, missingvalue_to)
            '***************************************
        ElseIf myBilHeader.nbits = 16 Then

            '***************************************
            If (ulxgeo = -9999 And ulygeo = -9999 And lrxgeo = -9999 And lrygeo = -9999) Then
                ' The full read does not take the header, so the header from the first step must
                ' match the file.
                MapIO.ReadBilImageTo1Darray(bkgrdfile, bkrnd16)
            ElseIf ulxgeo = lrxgeo And ulygeo = lrygeo Then
                MapIO.ReadBilImageTo1Darray(bkgrdfile, bkrnd16)
            Else
                WindowGrid.ReadSubWindowGeoCoords(bkgrdfile, bkrnd16, myBilHeader, CorrectSpatialOverflow, ulxgeo, lrygeo, lrxgeo, ulygeo)
                If IsNothing(bkrnd16) Then
                    ErrorMessage = "There was an error. Probably the backgroundfile " & bkgrdfile & " is outside the spatial limits specified for this interpolation. The interpolation cannot proceed" & vbNewLine
                    Exit Sub
                End If
            End If
            Console.WriteLine("Short image " & bkgrdfile & " read")
            '***************************************

            ExtractStats.ExtractPointStats(allstnsarray, stnbkrndarray, bkrnd16, myBilHeader, missingvalue_from, missingvalue_to)
        ElseIf myBilHeader.nbits = 32 Then

            '***************************************
            If (ulxgeo = -9999 And ulygeo = -9999 And lrxgeo = -9999 And lrygeo = -9999) Then
                ' 32-bit backgrounds are read as whole integers into bkrnd16int.
                MapIO.ReadBilImageTo1Darray(bkgrdfile, bkrnd16int)
            ElseIf ulxgeo = lrxgeo And ulygeo = lrygeo Then
                MapIO.ReadBilImageTo1Darray(bkgrdfile, bkrnd16int)
            Else
                WindowGrid.ReadSubWindowGeoCoords(bkgrdfile, bkrnd16int, myBilHeader, CorrectSpatialOverflow, ulxgeo, lrygeo, lrxgeo, ulygeo)
                If IsNothing(bkrnd16int) Then
                    ErrorMessage = "There was an error. Probably the backgroundfile " & bkgrdfile & " is outside the spatial limits specified for this interpolation. The interpolation cannot proceed" & vbNewLine
                    Exit Sub
                End If
            End If
            Console.WriteLine("Integer image " & bkgrdfile & " read")
            '***************************************


            ExtractStats.ExtractPointStats(allstnsarray, stnbkrndarray, bkrnd16int, myBilHeader, missingvalue_from, missingvalue_to)

        ElseIf myBilHeader.nbits = 33 Then

            '***************************************
            If (ulxgeo = -9999 And ulygeo = -9999 And lrxgeo = -9999 And lrygeo = -9999) Then
                ' nbits 33 marks a floating-point grid, read into bkrnd32.
                MapIO.ReadFloatImageTo1D_FloatArray(bkgrdfile, bkrnd32)
            ElseIf ulxgeo = lrxgeo And ulygeo = lrygeo Then
                MapIO.ReadFloatImageTo1D_FloatArray(bkgrdfile, bkrnd32)
            Else
                WindowGrid.ReadSubWindowGeoCoords(bkgrdfile, bkrnd32, myBilHeader, CorrectSpatialOverflow, ulxgeo, lrygeo, lrxgeo, ulygeo)
                If IsNothing(bkrnd32) Then
                    ErrorMessage = "There was an error. Probably the backgroundfile " & bkgrdfile & " is outside the spatial limits specified for this interpolation. The interpolation cannot proceed" & vbNewLine
                    Exit Sub
                End If
            End If
            Console.WriteLine("Floating point image " & bkgrdfile & " read")
            '***************************************

            ExtractStats.ExtractPointStats(allstnsarray, stnbkrndarray, bkrnd32, myBilHeader, missingvalue_from, missingvalue_to)

        End If
        Console.WriteLine("Point stats extracted from " & bkgrdfile)

        ' Grids are flat and row-major, so cell (row, col) is at row * ncols + col.
        ReDim ratiosarray(myBilHeader.nrows * myBilHeader.ncols - 1)
        ReDim interpolatedarray(myBilHeader.nrows * myBilHeader.ncols - 1)

        Dim missingflag As Boolean

        ReDim interpolatedarray(myBilHeader.nrows * myBilHeader.ncols - 1)

        ' Produces stnvaluesarray for all numstns stations from ValuesArray and allstnsarray, with
        ' the same neighbour limits used for the grid.
        Interpolate_AtStation_IDW(ValuesArray, allstnsarray, myBilHeader, numstns, stnvaluesarray, minstns, maxstns, maxdist, fuzz_factor, pow_wt, missingvalue_from, missingvalue_to)

        stnscount = 0
        Dim stnpresentvalues() As Double = Nothing
        Dim stnpresentbkrnd() As Double = Nothing
        ' A station is kept only when both its sampled background and its estimate lie outside the
        ' missing range. Otherwise its ratio is set to missingvalue_from, which the IDW routines
        ' receive as the missing bound.
        For stnid = 1 To numstns

            If (stnbkrndarray(stnid) >= missingvalue_from And stnbkrndarray(stnid) <= missingvalue_to) Then
                'there is no raster info for this point feature (station)
                ratiosstatsarray(stnid) = missingvalue_from
            ElseIf (stnvaluesarray(stnid) >= missingvalue_from And stnvaluesarray(stnid) <= missingvalue_to) Then
                ratiosstatsarray(stnid) = missingvalue_from
            Else

                ReDim Preserve stnpresentvalues(stnscount + 1)
                ReDim Preserve stnpresentbkrnd(stnscount + 1)
                stnpresentvalues(stnscount + 1) = stnvaluesarray(stnscount + 1)
                stnpresentbkrnd(stnscount + 1) = stnbkrndarray(stnscount + 1)
                stnscount = stnscount + 1

                ' ReDim Preserve can only grow the last dimension, which is why the station index
                ' is the last index of each multi-dimensional array grown in this loop.
                ReDim Preserve movingstnpresentindices(stnscount)
                movingstnpresentindices(stnscount) = stnid

                ReDim Preserve stngridarray(2, stnscount)
                stngridarray(1, stnscount) = stnvaluesarray(stnid)
                stngridarray(2, stnscount) = stnbkrndarray(stnid)

                'if the ratio is unreasonably large, prevent it from getting larger than maxratio
                ratiosstatsarray(stnid) = (stnvaluesarray(stnid) + epsilon) / (stnbkrndarray(stnid) + epsilon)
                ' epsilon keeps the ratio finite when the background is 0. With epsilon 10, a
                ' value of 90 over a background of 0 gives 100 / 10 = 10, which a maxratio of 3
                ' cuts to 3. There is no lower limit.
                If ratiosstatsarray(stnid) > maxratio Then
                    ratiosstatsarray(stnid) = maxratio
                End If

                ReDim Preserve movingstnnames(stnscount)
                movingstnnames(stnscount) = stnnames(stnid)

                ' A String array, so the numeric values are stored as text.
                ReDim Preserve movingstnvariables(3, stnscount)
                movingstnvariables(1, stnscount) = stnnames(stnid)
                movingstnvariables(2, stnscount) = stngridarray(1, stnscount)
                movingstnvariables(3, stnscount) = stngridarray(2, stnscount)
            End If
        Next stnid
        Console.WriteLine("Calculated ratios for station locations")

        missingflag = False
        ' Any other int_algorithm leaves ratiosarray at the zeros from its ReDim.
        Select Case int_algorithm
            Case "idw_o"
                interpolation_idw_ordinary(ratiosarray, myBilHeader, minstns, maxstns, maxdist, fuzz_factor, pow_wt, numstns, allstnsarray, ratiosstatsarray, missingvalue_from, missingvalue_to)
                Console.WriteLine("Interpolation of ratio grid done using ordinary idw")
            Case "idw_s"
                ' Unlike the ordinary form, simple IDW also takes maxeffectivedist and
                ' forcedLongRangeValue.
                interpolation_idw_simple(ratiosarray, myBilHeader, minstns, maxstns, maxdist, maxeffectivedist, forcedLongRangeValue, fuzz_factor, pow_wt, numstns, allstnsarray, ratiosstatsarray, missingvalue_from, missingvalue_to)
                Console.WriteLine("Interpolation of ratio grid done using simple idw")
        End Select

        ' Both the 8-bit and 16-bit cases read bkrnd16 here.
        If myBilHeader.nbits < 32 Then 'a nbits value of 32 represents an integer grid, 33 a floating point grid
            For row = 0 To myBilHeader.nrows - 1
                Console.Write(" " & row)
                For col = 0 To myBilHeader.ncols - 1

                    ' Only an exact match with missingvalue_from counts as a missing ratio cell.
                    If ratiosarray(row * myBilHeader.ncols + col) = missingvalue_from Then
                        'data not present in original image
                        interpolatedarray(row * myBilHeader.ncols + col) = missingvalue_from
                    Else
                        ' A nonzero header missing value is matched exactly. A header value of 0
                        ' switches to the missingvalue_from..missingvalue_to range test instead.
                        If myBilHeader.missingvalue <> 0 Then
                            If bkrnd16(row * myBilHeader.ncols + col) = myBilHeader.missingvalue Then
                                missingflag = True
                            Else
                                missingflag = False
                            End If
                        Else
                            If bkrnd16(row * myBilHeader.ncols + col) >= missingvalue_from And bkrnd16(row * myBilHeader.ncols + col) <= missingvalue_to Then
                                missingflag = True
                            Else
                                missingflag = False
                            End If
                        End If
                        If missingflag = True Then
                            interpolatedarray(row * myBilHeader.ncols + col) = missingvalue_from 'this should be caught be the earlier IF condition
                        Else
                            ' A ratio of 1.25 over a background of 80 gives 100. Math.Round rounds
                            ' halves to even, so 2.5 becomes 2, and the result must fit Int16 when
                            ' it is stored.
                            interpolatedarray(row * myBilHeader.ncols + col) = Round(ratiosarray(row * myBilHeader.ncols + col) * bkrnd16(row * myBilHeader.ncols + col))
                        End If
                    End If
                Next col
            Next row

        ElseIf myBilHeader.nbits = 32 Then

            For row = 0 To myBilHeader.nrows - 1
                For col = 0 To myBilHeader.ncols - 1
                    If ratiosarray(row * myBilHeader.ncols + col) = missingvalue_from Then
                        'data not present in original image
                        interpolatedarray(row * myBilHeader.ncols + col) = missingvalue_from
                    Else
                        If myBilHeader.missingvalue <> 0 Then
                            ' Same missing-value rules as the Int16 loop, applied to the integer
                            ' buffer.
                            If bkrnd16int(row * myBilHeader.ncols + col) = myBilHeader.missingvalue Then
                                missingflag = True
                            Else
                                missingflag = False
                            End If
                        Else
                            If bkrnd16int(row * myBilHeader.ncols + col) >= missingvalue_from And bkrnd16int(row * myBilHeader.ncols + col) <= missingvalue_to Then
                                missingflag = True
                            Else
                                missingflag = False
                            End If
                        End If
                        If missingflag = True Then
                            interpolatedarray(row * myBilHeader.ncols + col) = missingvalue_from 'this should be caught be the earlier IF condition
                        Else
                            interpolatedarray(row * myBilHeader.ncols + col) = Round(ratiosarray(row * myBilHeader.ncols + col) * bkrnd16int(row * myBilHeader.ncols + col))
                        End If
                    End If
                Next col
            Next row

        ElseIf myBilHeader.nbits = 33 Then

            For row = 0 To myBilHeader.nrows - 1
                For col = 0 To myBilHeader.ncols - 1
                    If ratiosarray(row * myBilHeader.ncols + col) = missingvalue_from Then
                        'data not present in original image
                        interpolatedarray(row * myBilHeader.ncols + col) = missingvalue_from
                    Else
                        If myBilHeader.missingvalue <> 0 Then
                            ' CInt rounds the float to the nearest integer before comparing, so
                            ' -9999.4 matches a missing value of -9999.
                            If CInt(bkrnd32(row * myBilHeader.ncols + col)) = myBilHeader.missingvalue Then
                                missingflag = True
                            Else
                                missingflag = False
                            End If
                        Else
                            If CInt(bkrnd32(row * myBilHeader.ncols + col)) >= missingvalue_from And CInt(bkrnd32(row * myBilHeader.ncols + col)) <= missingvalue_to Then
                                missingflag = True
                            Else
                                missingflag = False
                            End If
                        End If
                        If missingflag = True Then
                            interpolatedarray(row * myBilHeader.ncols + col) = missingvalue_from 'this should be caught be the earlier IF condition
                        Else
                            ' The float background is multiplied unrounded, so rounding happens
                            ' only once, on the product.
                            interpolatedarray(row * myBilHeader.ncols + col) = Round(ratiosarray(row * myBilHeader.ncols + col) * bkrnd32(row * myBilHeader.ncols + col))
                        End If
                    End If
                Next col
            Next row

        End If
        '******************************************************
        '******************************************************
        '******************************************************

        ReDim stnsg16bkrndvaluesxy(stnscount, 2)
        ' Sized stnscount + 1 and filled from index 1, matching the 1-based station convention.
        ReDim stnxvals(stnscount)
        ReDim stnyvals(stnscount)
        ReDim stnzvals(stnscount)

        'collect the coordinates and values of the stations used, in double array format for subsequent stats analysis
        For i = 1 To stnscount
            ' Coordinates come from the original station id through movingstnpresentindices.
            stnsg16bkrndvaluesxy(i, 1) = allstnsarray(movingstnpresentindices(i), 1)
            stnsg16bkrndvaluesxy(i, 2) = allstnsarray(movingstnpresentindices(i), 2)
            ' x holds the station estimate, y the original observation and z the background value
            ' at the station; the statistics and printout below rely on this order.
            stnxvals(i) = stnvaluesarray(movingstnpresentindices(i))
            stnyvals(i) = ValuesArray(movingstnpresentindices(i))
            stnzvals(i) = stnbkrndarray(movingstnpresentindices(i))
        Next i

        Dim SNGstationvals() As Double
        Dim deltasurfaceanom() As Double
        Dim newanomsgrid() As Single
        Dim INT16stationvals() As Int16

        ' Only "ratio_and_anom" adds the residual correction. Any other cointerptype keeps the
        ' plain ratio × background grid.
        If cointerptype = "ratio_and_anom" Then

            ReDim SNGstationvals(stnscount)
            ' Samples the ratio-scaled grid back at the kept stations, to measure how far it
            ' misses each station estimate.
            ExtractStats.ExtractPointStats(stnsg16bkrndvaluesxy, SNGstationvals, interpolatedarray, myBilHeader, missingvalue_from, missingvalue_to)

            ReDim deltasurfaceanom(SNGstationvals.GetUpperBound(0))
            For row = 0 To deltasurfaceanom.GetUpperBound(0)
                ' The residual is the estimate minus the grid value, so an estimate of 120 over a
                ' grid value of 100 gives +20 to spread.
                deltasurfaceanom(row) = stnxvals(row) - SNGstationvals(row)
            Next row
            ' The residuals are interpolated with 0 as the long-range value and -29999 as both
            ' missing bounds; the merge loop below tests newanomsgrid for -29999.
            interpolation_idw_simple(newanomsgrid, myBilHeader, minstns, maxstns, maxdist, maxeffectivedist, 0, fuzz_factor, pow_wt, stnscount, stnsg16bkrndvaluesxy, deltasurfaceanom, -29999, -29999)

            If WriteInterpStats = True Then
                ' Left(outputfile, Len - 4) drops a four-character extension such as ".bil". A
                ' name shorter than four characters makes Left raise an exception.
                ChangeDataPrecision.ConvertTo16bit(newanomsgrid, INT16stationvals)
                MapIO.writeArrayToBilFile(Left(outputfile, Len(outputfile) - 4) & "_anom.bil", INT16stationvals, myBilHeader)
            End If

            'now perform cointerpolate
            For row = 0 To interpolatedarray.GetUpperBound(0)
                ' CShort rounds the sum and raises an overflow outside the Int16 range. A sum of
                ' 95 + (-100.4) rounds to -5 and is then clamped to 0.
                If interpolatedarray(row) <> missingvalue_from And newanomsgrid(row) <> -29999 Then
                    interpolatedarray(row) = CShort(interpolatedarray(row) + newanomsgrid(row))
                    If interpolatedarray(row) < 0 Then interpolatedarray(row) = 0 'this can sometimes happen because of edge effects when wrapping the data
                Else
                    ' A missing residual cell also makes the output cell missing, even where the
                    ' ratio grid had a value.
                    interpolatedarray(row) = missingvalue_from
                End If
            Next row

        End If

        Dim regressionresults1() As Double
        Dim regressionresults2() As Double
        Dim myMapSet As gisTypes.VectorMapSet

        If WriteInterpStats = True Then

            ' For "out.bil" this gives "out.stat.txt", since only the last three characters are
            ' replaced.
            Dim FileNameRegressionStats As String = Left(outputfile, Len(outputfile) - 3) & "stat.txt"
            If System.IO.File.Exists(FileNameRegressionStats) = True Then
                System.IO.File.Delete(FileNameRegressionStats)
            End If

            ' Regresses the station estimates (x) against the background values at the same
            ' stations (z), over the kept stations only.
            Statistics.LeastSquaresSimpleLinear(stnscount, stnxvals, stnzvals, ratiosregressionstats, missingvalue_from, missingvalue_to)
            Statistics.PrintOutLSqValidationStats(ratiosregressionstats, outputfile, "Statistical analysis comparing station values (X) with background grid values (Y) for " & outputfile, False, False)
            Dim colheaders As String = "Name, Long, Lat, OrigStationValues, InterpStationValues, OrigGridRainfall"

            ' Printed columns follow colheaders: name, the two coordinates, then the y, x and z
            ' arrays.
            Statistics.PrintOutGeographicXandYvariables(movingstnnames, stnsg16bkrndvaluesxy, stnyvals, stnxvals, stnzvals, stnscount, outputfile, colheaders, False)

            Dim interpolationdatetoprint As String
            ' The date, or the background file name, becomes the label passed to the
            ' cross-validation output.
            If interpolationdate <> "" Then
                interpolationdatetoprint = interpolationdate
            Else
                'if no interpolation date is included (ie if this is not a monthly data) then use the name of the background grid raster
                interpolationdatetoprint = System.IO.Path.GetFileNameWithoutExtension(bkgrdfile)
            End If
            ' Receives the compacted station set and every interpolation setting so each station
            ' can be tested against the others; the results come back through crossvalarray and
            ' stncrossvalarray.
            CrossValidateCointerpolation(regressionresults1, regressionresults2, stnratiosarray, stnanomsarray, minstns, maxstns, maxratio, maxdist, maxeffectivedist, forcedLongRangeValue, fuzz_factor, pow_wt, missingvalue_from, missingvalue_to, stnscount, movingstnnames, stnsg16bkrndvaluesxy, stnyvals, stnxvals, bkgrdfile, crossvalarray, stncrossvalarray, outputallstatsfile, appendtoexistingfile, interpolationdatetoprint, outputfile, cointerptype, int_algorithm, epsilon, minCrossValDist)

            'now map out the point variables to a shapefile
            Dim Stn_Index_Count As Integer = 0
            ' The first pass counts and the second fills, using the same test, so iter ends equal
            ' to Stn_Index_Count. This test uses the observations in ValuesArray, so the mapped
            ' set can differ from the stnscount set.
            For i = 1 To ValuesArray.GetUpperBound(0)
                If Not (ValuesArray(i) >= missingvalue_from And ValuesArray(i) <= missingvalue_to) And Not (stnbkrndarray(i) >= missingvalue_from And stnbkrndarray(i) <= missingvalue_to) Then
                    Stn_Index_Count = Stn_Index_Count + 1
                End If
            Next i
            ' Rows 1..Stn_Index_Count hold the two coordinates and the observed value in columns 1
            ' to 3.
            Dim myMap(Stn_Index_Count, 3) As Double
            ' Rows 1 to 4 hold name, observation, estimate and background, matching
            ' movingstnheaders 1 to 4.
            ReDim movingstnvariables(4, Stn_Index_Count)
            ReDim movingstnnames(Stn_Index_Count)
            Dim iter As Integer = 0
            For i = 1 To ValuesArray.GetUpperBound(0)
                If Not (ValuesArray(i) >= missingvalue_from And ValuesArray(i) <= missingvalue_to) And Not (stnbkrndarray(i) >= missingvalue_from And stnbkrndarray(i) <= missingvalue_to) Then
                    iter = iter + 1
                    myMap(iter, 1) = allstnsarray(i, 1)
                    myMap(iter, 2) = allstnsarray(i, 2)
                    myMap(iter, 3) = ValuesArray(i)
                    movingstnnames(iter) = stnnames(i)
                    movingstnvariables(1, iter) = stnnames(i)
                    movingstnvariables(2, iter) = ValuesArray(i)
                    movingstnvariables(3, iter) = stnvaluesarray(i) 'this is the value interpolated at the station
                    movingstnvariables(4, iter) = stnbkrndarray(i) 'this is the background grid value

                End If
            Next i

            Dim movingstnheaders(4) As String
            movingstnheaders(1) = "Name"
            movingstnheaders(2) = "Station"
            movingstnheaders(3) = "InterpStn"
            movingstnheaders(4) = "Grid"

            ' Builds a point map set from the xyz rows, then attaches the attribute table built
            ' from movingstnvariables.
            MapIO.xyz_to_mapset(myMap, myMapSet)
            myMapSet.MapDataTable = MapIO.ReadDataTables.ReadColRowArrayToDataTable(movingstnvariables, movingstnheaders, False)

            Dim ULcorner As gisTypes.MapPoint
            ' Seeded with opposite extremes so the first feature replaces them. UL takes the
            ' smallest X and largest Y, LR the largest X and smallest Y; with no features the
            ' extremes remain.
            ULcorner.X = Double.MaxValue
            ULcorner.Y = Double.MinValue

            Dim LRcorner As gisTypes.MapPoint
            LRcorner.X = Double.MinValue
            LRcorner.Y = Double.MaxValue
            Dim iter2 As Integer
            For iter2 = 1 To myMapSet.NumFeatures
                If myMapSet.FeatureVertices(1, iter2) < ULcorner.X Then ULcorner.X = myMapSet.FeatureVertices(1, iter2)
                If myMapSet.FeatureVertices(2, iter2) > ULcorner.Y Then ULcorner.Y = myMapSet.FeatureVertices(2, iter2)
                If myMapSet.FeatureVertices(1, iter2) > LRcorner.X Then LRcorner.X = myMapSet.FeatureVertices(1, iter2)
                If myMapSet.FeatureVertices(2, iter2) < LRcorner.Y Then LRcorner.Y = myMapSet.FeatureVertices(2, iter2)
            Next iter2
            myMapSet.MapUL.X = ULcorner.X
            myMapSet.MapUL.Y = ULcorner.Y
            myMapSet.MapLR.X = LRcorner.X
            myMapSet.MapLR.Y = LRcorner.Y

            ' Per-feature arrays are 1-based. Each point becomes a single sub-feature starting at
            ' vertex 0 with zero Z and M ranges, as the shapefile writer expects these fields
            ' filled.
            ReDim myMapSet.FeatureMmax(myMapSet.NumFeatures)
            ReDim myMapSet.FeatureMmin(myMapSet.NumFeatures)
            ReDim myMapSet.FeatureZmax(myMapSet.NumFeatures)
            ReDim myMapSet.FeatureZmin(myMapSet.NumFeatures)
            ReDim myMapSet.featureNumberOfSubFeatures(myMapSet.NumFeatures)
            ReDim myMapSet.featureSubFeatureIndex(myMapSet.NumFeatures, 1)
            ReDim myMapSet.featureSubFeatureNumVertices(myMapSet.NumFeatures, 1)

            For iter2 = 1 To myMapSet.NumFeatures

                myMapSet.FeatureMmax(iter2) = 0
                myMapSet.FeatureMmin(iter2) = 0
                myMapSet.FeatureZmax(iter2) = 0
                myMapSet.FeatureZmin(iter2) = 0
                myMapSet.featureNumberOfSubFeatures(iter2) = 1
                myMapSet.featureSubFeatureIndex(iter2, 1) = 0
                myMapSet.featureSubFeatureNumVertices(iter2, 1) = myMapSet.featureNumberOfVertices(iter2)

            Next iter2

            ' For "out.bil" the shapefile is written as "out.shp".
            myMapSet.MapFileName = Left(outputfile, Len(outputfile) - 4) & ".shp"
            MapIO.WriteShapefile(myMapSet, myMapSet.MapFileName)

        End If

        ' Only a run that reaches this point ends with an empty ErrorMessage.
        ErrorMessage = ""


    End Sub

End Class
