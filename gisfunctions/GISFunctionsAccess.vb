' Runs grid interpolation, filtering and zonal statistics from file names: station point files and
' raster headers are read, a computation is run, and the resulting grids or string tables are
' written or handed back. The station methods check a background or sample grid header (BIL first,
' then FLT), read stations with MapIO and call the shared Interpolate instance, copying its error
' text into ErrorMessage. A window applies only when ulx differs from lrx and uly from lry. The
' multi-step methods split station totals into per-step shares, interpolate them and apply them to
' an interpolated total grid. The extraction overloads pick a label field, sample point or polygon
' features against each grid and append one column per grid to a caller-owned table, passing
' polygon pixel references back between calls.
Option Explicit On

Imports System
Imports System.Math
Imports Microsoft.VisualBasic
Public Class GISFunctionsAccess
    ''' <summary>
    ''' Holds the last percentage read from the interpolator; it changes only when PercentDone is
    ''' called.
    ''' </summary>
    Dim PCDone As Integer
    ''' <summary>
    ''' One Interpolate instance used by most methods here, so its PercentDone and ErrorMessage
    ''' reflect whichever of those calls last ran on this object. KrigeAndWrite creates its own
    ''' instance instead.
    ''' </summary>
    Dim interpolator As New Interpolate
    ''' <summary>
    ''' Set only by Cointerpolate3deksGridsAndWrite, to the monthly grid or monthly ratio file it is
    ''' about to write.
    ''' </summary>
    Public CurrentOutFile As String
    ''' <summary>
    ''' Progress text that each long-running method overwrites before calling the interpolator; only
    ''' the second Cointerpolate3deksAndWrite overload clears it when it finishes.
    ''' </summary>
    Public CurrentProcess As String
    ''' <summary>
    ''' Header failures append to this with a line break, while other failures replace it. Several
    ''' methods reset it to empty only after their header check passes, so text from an earlier call
    ''' can remain in front of a header failure message.
    ''' </summary>
    Public ErrorMessage As String = ""
    Public decimalplaces As Integer = 5

    Public Function PercentDone() As Integer
        ' Polls the shared interpolator and caches the value in PCDone before returning it;
        ' progress of the kriging in KrigeAndWrite is not seen here because that method uses a
        ' separate instance.
        PCDone = interpolator.PercentDone
        Return PCDone
    End Function

    Public Sub LowPassFilterAndGridContour(ByVal inputBilFile As String, ByVal OutputBilFile As String, ByVal WindowFilterSize As Integer, ByVal ContourInterval As Integer, ByVal missingval As Integer)
        ' Runs the low-pass filter with the Average statistic over a WindowFilterSize window,
        ' writing to OutputBilFile; missingval and the two trailing flags are passed to the filter
        ' as given.
        Filter.LowPassFilter(inputBilFile, OutputBilFile, WindowFilterSize, gisTypes.StatisticType.Average, missingval, False, True)
    End Sub

    ''' <summary>
    ''' Reads the station file and returns what CalcAvgNearestStationDistance computes from the
    ''' stations, limited by maxdist and given the missing-value range. If the file yields no
    ''' stations the interpolator is not called and -9999 is returned instead.
    ''' </summary>
    Public Function CalculateAverageSmallestDist(ByVal stnsfilename As String, ByVal stnsfiledelimiter As String, ByVal maxdist As Single, ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer) As Double
        Dim mapReader As New MapIO
        ' The file name and delimiter are copied into locals before read_xyz receives them, so the
        ' caller's parameters are never the variables handed on.
        Dim partial_stnsfilename As String = stnsfilename, partial_stnsfiledelimiter As String = stnsfiledelimiter
        Dim totnumstns As Integer
        Dim stnYXZarray(,) As Double, stnlist() As Double
        Dim filehead As String()
        ' read_xyz fills the coordinate array and station value list and returns the station
        ' count; a count of 0 is the only failure this method checks.
        totnumstns = mapReader.read_xyz(stnYXZarray, stnlist, partial_stnsfilename, partial_stnsfiledelimiter, filehead)
        If totnumstns <> 0 Then
            CalculateAverageSmallestDist = interpolator.CalcAvgNearestStationDistance(maxdist, totnumstns, stnYXZarray, stnlist, missingvalue_from, missingvalue_to)
        Else
            CalculateAverageSmallestDist = -9999
        End If
    End Function

    ''' <summary>
    ''' Compares a grid with station observations: after its header is verified, the stations are
    ''' read and both go to CompareGridToStns along with the output and statistics file names, the
    ''' append flag, the optional window and the period numbers. stngridarray is passed by reference
    ''' for the interpolator to fill. Problems are reported through ErrorMessage, not a return
    ''' value.
    ''' </summary>
    Public Sub ValidateRFEAndWrite(ByVal stnsfilename As String, ByVal stnsfiledelimiter As String, ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer, ByVal bgfile As String, ByVal outputfile As String, ByRef stngridarray(,) As Double, ByVal outputallstatsfile As String, ByVal appendtoexistingfile As Boolean, Optional ByVal ulx As Double = -9999, Optional ByVal uly As Double = -9999, Optional ByVal lrx As Double = -9999, Optional ByVal lry As Double = -9999, Optional ByVal dekad As Integer = 0, Optional ByVal month As Integer = 0, Optional ByVal year As Integer = 0)

        Dim partial_bgfile As String = bgfile
        Dim partial_outputfile As String
        Dim totnumstns As Integer
        Dim partial_stnsfilename As String = stnsfilename, partial_stnsfiledelimiter As String = stnsfiledelimiter
        Dim stnYXZarray(,) As Double, stnlist() As Double
        Dim filehead As String()

        'check that the file header information can be read before attempting the interpolation
        If MapIO.ReadBil_HeaderFile(partial_bgfile).xdim = 0 Then
            ' An xdim of 0 is taken to mean the header could not be read; the grid may be BIL or
            ' FLT, and only when both readers fail does the method stop, before any stations are
            ' read.
            If MapIO.ReadFlt_HeaderFile(partial_bgfile).xdim = 0 Then
                ErrorMessage = ErrorMessage & "GISFunctions Error: Could not read the Bil header file for " & partial_bgfile & vbCrLf
                Exit Sub
            End If
        End If

        partial_outputfile = outputfile
        ' Cleared here, after the header check, so a header failure above returns with any earlier
        ' text still ahead of its own message.
        ErrorMessage = ""
        Dim mapReader As New MapIO
        totnumstns = mapReader.read_xyz(stnYXZarray, stnlist, partial_stnsfilename, partial_stnsfiledelimiter, filehead)
        If totnumstns <> 0 Then
            CurrentProcess = "Interpolating Grid for " & System.IO.Path.GetFileName(outputfile)
            ' True, 10 and 0 are fixed settings handed to CompareGridToStns. The window bounds
            ' default to -9999, so unless a caller supplies them all four are equal.
            interpolator.CompareGridToStns(missingvalue_from, missingvalue_to, totnumstns, filehead, stnYXZarray, stnlist, partial_bgfile, partial_outputfile, stngridarray, outputallstatsfile, appendtoexistingfile, ulx, uly, lrx, lry, True, 10, dekad, month, year, 0)
        Else
            ' The no-stations message is put on the interpolator so the check below copies it into
            ' ErrorMessage on the same path as an interpolator failure.
            interpolator.ErrorMessage = "No stations were found. Please check the validity of the station file"
        End If
        If interpolator.ErrorMessage <> "" Then
            ErrorMessage = interpolator.ErrorMessage
        End If
    End Sub


    ''' <summary>
    ''' Builds a grid from stations combined with a background grid and writes it. The exact
    ''' lowercase type regression runs the least-squares routine and writes the grid plus an _err
    ''' grid; any other type runs Cointerpolate, using the overload without a pixel size when
    ''' outpixelsize is 0 and the one that also takes the size and header otherwise. The
    ''' cross-validation arrays, station/grid array and append flag go by reference and carry back
    ''' what the interpolator leaves in them.
    ''' </summary>
    Public Sub CointerpolateAndWrite(ByVal stnsfilename As String, ByVal stnsfiledelimiter As String, ByVal minstns As Integer, ByVal maxstns As Integer, ByVal maxdist As Single, ByVal maxeffectivedist As Single, ByVal forcedLongRangeValue As Single, ByVal maxratio As Single, ByVal fuzz_factor As Single, ByVal pow_wt As Single, ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer, ByVal bgfile As String, ByVal outputfile As String, ByVal cointerptype As String, ByVal int_algorithm As String, ByVal WriteCoInterpStats As Boolean, ByRef stngridarray(,) As Double, ByVal outputallstatsfile As String, ByRef appendtoexistingfile As Boolean, ByRef crossvalarray(,) As Double, ByRef stncrossvalarray(,) As Double, ByVal ulx As Double, ByVal uly As Double, ByVal lrx As Double, ByVal lry As Double, Optional ByVal interpolationdate As String = "", Optional ByVal outpixelsize As Double = 0, Optional ByVal epsilon As Single = 10.0, Optional ByVal minpermissiblevalue As Integer = -32768, Optional ByVal maxpermissiblevalue As Integer = 32767, Optional ByVal minCrossValDist As Double = 30)
        Dim partial_bgfile As String = bgfile
        Dim totnumstns As Integer
        Dim partial_stnsfilename As String = stnsfilename, partial_stnsfiledelimiter As String = stnsfiledelimiter
        Dim stnnumarray() As Double
        Dim stnYXZarray(,) As Double
        Dim statsoutputfile As String
        Dim aBilHead As gisTypes.BilHeader
        Dim filehead As String()
        Dim bar() As Short
        Dim stderrarray() As Single, SinglePointErrStatsArray() As Short
        Dim aBilHeadCoInterp As gisTypes.BilHeader

        'check that the file header information can be read before attempting the interpolation
        aBilHead = MapIO.ReadBil_HeaderFile(partial_bgfile)
        ' aBilHead is kept as the base header for the files written below; an FLT header is tried
        ' when the BIL read gives xdim 0.
        If aBilHead.xdim = 0 Then
            aBilHead = MapIO.ReadFlt_HeaderFile(partial_bgfile)
            If aBilHead.xdim = 0 Then
                ErrorMessage &= "GISFunctions Error: Could not read the Bil header file for " & partial_bgfile & vbCrLf
                Exit Sub
            End If
        End If

        ' The statistics file is named by swapping the last three characters of the output name,
        ' e.g. C:\out\rain.bil gives C:\out\rain.txt, which assumes a three-letter extension.
        statsoutputfile = Left(outputfile, Len(outputfile) - 3) & "txt"
        ErrorMessage = ""
        Dim mapReader As New MapIO
        totnumstns = mapReader.read_xyz(stnYXZarray, stnnumarray, partial_stnsfilename, partial_stnsfiledelimiter, filehead)

        If totnumstns <> 0 Then
            ' The comparison is case-sensitive: only regression in lower case picks the
            ' least-squares path, and any other value, empty included, goes to Cointerpolate as
            ' the cointerpolation type.
            If cointerptype <> "regression" Then
                CurrentProcess = "Interpolating Grid for " & System.IO.Path.GetFileName(outputfile)
                If outpixelsize = 0 Then
                    interpolator.Cointerpolate(bar, stderrarray, minstns, maxstns, maxdist, maxeffectivedist, forcedLongRangeValue, maxratio, fuzz_factor, pow_wt, missingvalue_from, missingvalue_to, totnumstns, filehead, stnYXZarray, stnnumarray, partial_bgfile, statsoutputfile, stngridarray, outputallstatsfile, appendtoexistingfile, crossvalarray, stncrossvalarray, interpolationdate, cointerptype, int_algorithm, WriteCoInterpStats, ulx, uly, lrx, lry, True, epsilon, minCrossValDist)
                    ' An interpolator error ends the method before writing, so an existing output
                    ' file is left as it was.
                    If interpolator.ErrorMessage <> "" Then
                        ErrorMessage = interpolator.ErrorMessage
                        Exit Sub
                    End If
                    ' A window is used only when both the x bounds and the y bounds differ; equal
                    ' values such as -9999 on every side leave the full background header.
                    ' GetNewHeader takes the bounds in the order ulx, lrx, lry, uly.
                    If ulx <> lrx And uly <> lry Then
                        aBilHeadCoInterp = GISFunctions.WindowGrid.GetNewHeader(aBilHead, True, ulx, lrx, lry, uly)
                        MapIO.writeArrayToBilFile(outputfile, bar, aBilHeadCoInterp)
                    Else
                        MapIO.writeArrayToBilFile(outputfile, bar, aBilHead)
                    End If
                Else
                    ' aBilHead is passed into this overload and the same variable is the header
                    ' written below, so whatever the call leaves in it is what describes the
                    ' output.
                    interpolator.Cointerpolate(outpixelsize, aBilHead, bar, stderrarray, minstns, maxstns, maxdist, maxeffectivedist, forcedLongRangeValue, maxratio, fuzz_factor, pow_wt, missingvalue_from, missingvalue_to, totnumstns, filehead, stnYXZarray, stnnumarray, partial_bgfile, statsoutputfile, stngridarray, outputallstatsfile, appendtoexistingfile, crossvalarray, stncrossvalarray, interpolationdate, cointerptype, int_algorithm, WriteCoInterpStats, ulx, uly, lrx, lry, True, epsilon, minCrossValDist)
                    If interpolator.ErrorMessage <> "" Then
                        ErrorMessage = interpolator.ErrorMessage
                        Exit Sub
                    End If
                    MapIO.writeArrayToBilFile(outputfile, bar, aBilHead)
                End If
            Else
                ' The window bounds go in the order ulx, lrx, lry, uly, and maxeffectivedist is
                ' turned into an Integer with CInt, which rounds halves to even (2.5 becomes 2).
                ' No interpolator error check follows on this path; both the grid and the per-cell
                ' array are written with the background header.
                interpolator.CointerpolateByLeastsquares(bar, SinglePointErrStatsArray, partial_bgfile, aBilHead, minstns, maxstns, maxdist, totnumstns, filehead, stnYXZarray, stnnumarray, crossvalarray, stncrossvalarray, stngridarray, statsoutputfile, outputallstatsfile, appendtoexistingfile, missingvalue_from, missingvalue_to, ulx, lrx, lry, uly, outpixelsize, pow_wt, minpermissiblevalue, maxpermissiblevalue, CInt(maxeffectivedist), minCrossValDist)
                MapIO.writeArrayToBilFile(outputfile, bar, aBilHead)
                ' The second grid sits beside the output with _err before the extension, e.g.
                ' C:\out\rain.bil gives C:\out\rain_err.bil.
                MapIO.writeArrayToBilFile(System.IO.Path.Combine(System.IO.Path.GetDirectoryName(outputfile), System.IO.Path.GetFileNameWithoutExtension(outputfile) & "_err" & System.IO.Path.GetExtension(outputfile)), SinglePointErrStatsArray, aBilHead)
            End If
        Else
            ' Here the message is also copied straight into ErrorMessage, since no later check
            ' reads the interpolator.
            interpolator.ErrorMessage = "No stations were found. Please check the validity of the station file"
            ErrorMessage = interpolator.ErrorMessage
        End If
    End Sub

    ''' <summary>
    ''' Kriges station values onto the grid described by samplefile and writes two Short grids,
    ''' akrigfile_e to outputfile and akrigfile_v beside it. The delimiter is the system list
    ''' separator rather than a parameter, and the sample header is read as BIL only, with no xdim
    ''' check. minvalue and maxvalue both default to the same large negative number and are passed
    ''' straight to the kriging routine.
    ''' </summary>
    Public Sub KrigeAndWrite(ByVal stnfile As String, ByVal outputfile As String, ByVal samplefile As String, ByVal minstns As Integer, ByVal maxstns As Integer, ByVal maxdist As Double, ByVal krigingtype As gisTypes.KrigingType, ByVal KrigingBlockSize As Double, ByVal variogrammodel As gisTypes.VariogramModel, ByVal nugget As Double, ByVal sill As Double, ByVal range As Double, ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer, Optional ByVal numXblockSamples As Integer = 4, Optional ByVal numYblockSamples As Integer = 4, Optional ByVal minvalue As Double = -9.999999E+06, Optional ByVal maxvalue As Double = -9.999999E+06)
        Dim partial_delimiter As String = ProgrammingUtilities.GetRegionListSeparator()
        Dim akrigfile_e() As Short, akrigfile_v() As Short
        Dim stnYXZarray(,) As Double
        Dim stnlist() As Double
        Dim totnumstns As Integer
        Dim filehead As String()
        Dim aBilHead As gisTypes.BilHeader
        aBilHead = MapIO.ReadBil_HeaderFile(samplefile)

        ' This shared read_xyz overload also receives missingvalue_from, unlike the instance
        ' overload used by the other methods.
        totnumstns = MapIO.read_xyz(stnYXZarray, stnlist, stnfile, partial_delimiter, missingvalue_from, filehead)

        ' A separate Interpolate instance is used, so PercentDone does not follow this run and any
        ' error it records is not copied into ErrorMessage.
        Dim invtrpr As New Interpolate
        If totnumstns <> 0 Then
            invtrpr.interpolation_kriging(akrigfile_e, akrigfile_v, aBilHead, minstns, maxstns, maxdist, krigingtype, KrigingBlockSize, variogrammodel, nugget, sill, range, stnYXZarray, stnlist, missingvalue_from, missingvalue_to, numXblockSamples, numYblockSamples, minvalue, maxvalue)

            ' The last four characters are dropped before _v.bil is added, e.g. C:\out\k.bil gives
            ' C:\out\k_v.bil.
            Dim varianceFile As String = Left(outputfile, Len(outputfile) - 4) & "_v.bil"
            MapIO.writeArrayToBilFile(outputfile, akrigfile_e, aBilHead)
            MapIO.writeArrayToBilFile(varianceFile, akrigfile_v, aBilHead)
        Else
            interpolator.ErrorMessage = "No stations were found. Please check the validity of the station file"
            ErrorMessage = interpolator.ErrorMessage
        End If
    End Sub

    ''' <summary>
    ''' Splits each station's first value into three period values in proportion to three background
    ''' grids sampled at the station, cointerpolates each period against its own background and
    ''' writes three grids. The backgrounds must be collocated; the third one's header, windowed if
    ''' a window is given, is used for all outputs. stngridarray is replaced by the three runs'
    ''' station arrays stacked end to end.
    ''' </summary>
    Public Sub Cointerpolate3deksAndWrite(ByVal stnsfilename As String, ByVal delimiter As String, ByVal minstns As Integer, ByVal maxstns As Integer, ByVal maxdist As Single, ByVal maxeffectivedist As Single, ByVal forcedLongRangeValue As Single, ByVal maxratio As Single, ByVal fuzz_factor As Single, ByVal pow_wt As Single, ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer, ByVal grid3dekfiles() As String, ByVal dekoutputfilenames() As String, ByVal outputfilemainnamepart As String, ByVal inttype As Integer, ByVal int_algo_month As String, ByVal int_algo_dekad As String, ByVal forcedlongdistvalue_dekad As Single, ByVal WriteCoInterpStats As Boolean, ByRef stngridarray(,) As Double, ByVal outputallstatsfile As String, ByRef appendtoexistingfile As Boolean, ByRef crossvalarray(,) As Double, ByRef stncrossvalarray(,) As Double, ByVal ulx As Double, ByVal uly As Double, ByVal lrx As Double, ByVal lry As Double)
        Dim mapReader As New MapIO
        Dim stnYXZarray(,) As Double, stnTimeListArray(,) As Double, numtimes As Integer
        Dim filehead() As String, totnumstns As Integer, totstnsum() As Double, partial_stnsfilename As String = stnsfilename, partial_delimiter As String = delimiter
        ' read_xy_multi_z returns the station count, fills stnTimeListArray with stations in rows
        ' and time steps in columns, both from index 1, and sets numtimes to the number of steps.
        totnumstns = mapReader.read_xy_multi_z(stnYXZarray, stnTimeListArray, partial_stnsfilename, numtimes, partial_delimiter, filehead, True)
        ReDim totstnsum(0 To totnumstns)
        For i As Integer = 1 To totnumstns
            totstnsum(i) = 0
            For j As Integer = 1 To numtimes
                totstnsum(i) = totstnsum(i) + stnTimeListArray(i, j)
            Next
        Next

        ' Indices 1 to 3 are used and element 0 stays empty; grid3dekfiles and dekoutputfilenames
        ' are also read at 1 to 3, so both need at least four slots.
        Dim bgfile(3) As gisTypes.BilHeader
        Dim aArray1e(0 To totnumstns) As Double, aArray2e(0 To totnumstns) As Double, aArray3e(0 To totnumstns) As Double
        Dim backgrd1Array(0 To totnumstns) As Double, backgrd2Array(0 To totnumstns) As Double, backgrd3Array(0 To totnumstns) As Double
        Dim newakrigfile_e1() As Short, newakrigfile_e2() As Short, newakrigfile_e3() As Short
        Dim stderrarray() As Single
        Dim stngridarray1(,) As Double, stngridarray2(,) As Double, stngridarray3(,) As Double
        Dim aBilHead As gisTypes.BilHeader

        For i As Integer = 1 To 3
            bgfile(i) = MapIO.ReadBilOrFloat_Headerfile(grid3dekfiles(i))
        Next

        Dim imagecomp As New ImageCompare
        ' Grid 1 must match grid 2 and grid 2 must match grid 3; if either pair fails, nothing is
        ' sampled or written.
        If Not imagecomp.Image1IsCollocatedWithImage2(bgfile(1), bgfile(2)) Or Not imagecomp.Image1IsCollocatedWithImage2(bgfile(2), bgfile(3)) Then
            ErrorMessage = ErrorMessage & "GISFunctions Error: Could not read the background image gridfiles incl" & grid3dekfiles(1) & vbCrLf
            Exit Sub
        End If

        ' The third background's header is the one the outputs will use.
        aBilHead = bgfile(3)

        ' Each call samples one background grid at every station, so backgrdNArray(i) holds that
        ' grid's value at station i.
        ExtractStats.ExtractPointStats(stnYXZarray, backgrd1Array, grid3dekfiles(1), missingvalue_from, missingvalue_to)
        ExtractStats.ExtractPointStats(stnYXZarray, backgrd2Array, grid3dekfiles(2), missingvalue_from, missingvalue_to)
        ExtractStats.ExtractPointStats(stnYXZarray, backgrd3Array, grid3dekfiles(3), missingvalue_from, missingvalue_to)

        Dim percentratio As Double, sumback As Double
        ' The station's first value is shared out in the ratio of its three background values.
        ' With 30 and backgrounds 10, 20 and 30 (sum 60) the ratio is 0.5 and the periods get 5,
        ' 10 and 15, which add back to 30.
        For i As Integer = 1 To totnumstns
            sumback = backgrd1Array(i) + backgrd2Array(i) + backgrd3Array(i)
            ' Tested first so that 0 divided by 0 never reaches the Else branch; every period gets
            ' 0.
            If sumback = 0 And stnTimeListArray(i, 1) = 0 Then
                percentratio = 0
                aArray1e(i) = backgrd1Array(i) * percentratio
                aArray2e(i) = backgrd2Array(i) * percentratio
                aArray3e(i) = backgrd3Array(i) * percentratio
            ElseIf sumback = 0 And stnTimeListArray(i, 1) <> 0 Then
                aArray1e(i) = stnTimeListArray(i, 1) / 3
                aArray2e(i) = stnTimeListArray(i, 1) / 3
                aArray3e(i) = stnTimeListArray(i, 1) / 3
            Else
                percentratio = stnTimeListArray(i, 1) / sumback
                aArray1e(i) = backgrd1Array(i) * percentratio
                aArray2e(i) = backgrd2Array(i) * percentratio
                aArray3e(i) = backgrd3Array(i) * percentratio
            End If
        Next

        ' The header is windowed only after sampling, so station values come from the full
        ' backgrounds while the outputs use the windowed extent.
        If ulx <> lrx And uly <> lry Then
            aBilHead = GISFunctions.WindowGrid.GetNewHeader(aBilHead, True, ulx, lrx, lry, uly)
        End If

        ' The station file name without extension, e.g. rain_03 from C:\in\rain_03.csv, gets 1, 2
        ' and 3 appended to label each period's run.
        Dim dekadstr As String = System.IO.Path.GetFileNameWithoutExtension(stnsfilename)

        CurrentProcess = "Creating new cointerp grids"
        ' Each run uses its own background and period values but shares stderrarray, the
        ' cross-validation arrays and the by-reference append flag, so the next run receives what
        ' the previous one left. inttype is passed as text in the cointerpolation-type position,
        ' and the trailing 10 and 30 match the epsilon and minCrossValDist defaults of
        ' CointerpolateAndWrite.
        interpolator.Cointerpolate(newakrigfile_e1, stderrarray, minstns, maxstns, maxdist, maxeffectivedist, forcedLongRangeValue, maxratio, fuzz_factor, pow_wt, missingvalue_from, missingvalue_to, totnumstns, filehead, stnYXZarray, aArray1e, grid3dekfiles(1), dekoutputfilenames(1), stngridarray1, outputallstatsfile, appendtoexistingfile, crossvalarray, stncrossvalarray, dekadstr & "1", CStr(inttype), int_algo_month, WriteCoInterpStats, ulx, uly, lrx, lry, True, 10, 30)
        interpolator.Cointerpolate(newakrigfile_e2, stderrarray, minstns, maxstns, maxdist, maxeffectivedist, forcedLongRangeValue, maxratio, fuzz_factor, pow_wt, missingvalue_from, missingvalue_to, totnumstns, filehead, stnYXZarray, aArray2e, grid3dekfiles(2), dekoutputfilenames(2), stngridarray2, outputallstatsfile, appendtoexistingfile, crossvalarray, stncrossvalarray, dekadstr & "2", CStr(inttype), int_algo_month, WriteCoInterpStats, ulx, uly, lrx, lry, True, 10, 30)
        interpolator.Cointerpolate(newakrigfile_e3, stderrarray, minstns, maxstns, maxdist, maxeffectivedist, forcedLongRangeValue, maxratio, fuzz_factor, pow_wt, missingvalue_from, missingvalue_to, totnumstns, filehead, stnYXZarray, aArray3e, grid3dekfiles(3), dekoutputfilenames(3), stngridarray3, outputallstatsfile, appendtoexistingfile, crossvalarray, stncrossvalarray, dekadstr & "3", CStr(inttype), int_algo_month, WriteCoInterpStats, ulx, uly, lrx, lry, True, 10, 30)

        Dim array1Dto3d(,) As Double
        ' The three per-dekad station arrays are stacked end to end. With 4 stations, dekad 1
        ' fills columns 1 to 4, dekad 2 columns 5 to 8 and dekad 3 columns 9 to 12. Only rows 1
        ' and 2 are copied, and row 0 and column 0 stay zero. Each dekad holds only the stations
        ' its run kept (none outside the window or on a missing background), and the columns of
        ' the stations it dropped stay zero.
        ReDim array1Dto3d(0 To 2, 0 To totnumstns * 3)

        For i As Integer = 1 To stngridarray1.GetUpperBound(1)
            array1Dto3d(1, i) = stngridarray1(1, i)
            array1Dto3d(2, i) = stngridarray1(2, i)
        Next
        For i As Integer = totnumstns + 1 To totnumstns + stngridarray2.GetUpperBound(1)
            array1Dto3d(1, i) = stngridarray2(1, i - totnumstns)
            array1Dto3d(2, i) = stngridarray2(2, i - totnumstns)
        Next
        For i As Integer = totnumstns * 2 + 1 To totnumstns * 2 + stngridarray3.GetUpperBound(1)
            array1Dto3d(1, i) = stngridarray3(1, i - 2 * totnumstns)
            array1Dto3d(2, i) = stngridarray3(2, i - 2 * totnumstns)
        Next

        ' The caller's array is replaced outright; what it held on entry is never read by this
        ' overload.
        stngridarray = array1Dto3d

        ' All three grids are written after the three runs finish, each with the single header
        ' chosen above.
        MapIO.writeArrayToBilFile(dekoutputfilenames(1), newakrigfile_e1, aBilHead)
        MapIO.writeArrayToBilFile(dekoutputfilenames(2), newakrigfile_e2, aBilHead)
        MapIO.writeArrayToBilFile(dekoutputfilenames(3), newakrigfile_e3, aBilHead)
    End Sub

    ''' <summary>
    ''' Builds one grid per time step from one background grid: station totals over all steps are
    ''' cointerpolated into a monthly grid, each step's share of the total is interpolated as a
    ''' percentage, and the two are multiplied cell by cell. WriteMonthlyGrids writes the monthly
    ''' grid, with its ratio array when WriteRatioGrids is also set; WriteRatioGrids adds a CSV of
    ''' station shares and a float grid of interpolated shares for each step.
    ''' </summary>
    Public Sub Cointerpolate3deksGridsAndWrite(ByVal stnsfilename As String, ByVal delimiter As String, ByVal minstns As Integer, ByVal maxstns As Integer, ByVal maxdist As Single, ByVal maxeffectivedist As Single, ByVal forcedLongRangeValue As Single, ByVal maxratio As Single, ByVal fuzz_factor As Single, ByVal pow_wt As Single, ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer, ByVal gridfile As String, ByVal dekoutputfilenames() As String, ByVal outputfilemainnamepart As String, ByVal inttype As Integer, ByVal int_algo_month As String, ByVal int_algo_dekad As String, ByVal forcedlongdistvalue_dekad As Single, ByVal WriteRatioGrids As Boolean, ByVal WriteMonthlyGrids As Boolean, ByVal WriteCoInterpStats As Boolean, ByRef stngridarray(,) As Double, ByVal outputallstatsfile As String, ByRef appendtoexistingfile As Boolean, ByRef crossvalarray(,) As Double, ByRef stncrossvalarray(,) As Double, ByVal ulx As Double, ByVal uly As Double, ByVal lrx As Double, ByVal lry As Double)
        Dim stnYXZarray(,) As Double, aBilHead As gisTypes.BilHeader
        Dim stnTimeListArray(,) As Double, numtimes As Integer, decadalstnTimeListArray() As Double
        Dim filehead() As String, partial_stnsfilename As String = stnsfilename, partial_delimiter As String = delimiter
        Dim totnumstns As Integer

        Dim decadalstnlist() As Double
        Dim grid_e() As Short, ratioarray_e() As Single, ratioarray() As Single
        Dim outputarray() As Short, newratio As Double
        Dim partial_gridfile As String = gridfile
        aBilHead = MapIO.ReadBil_HeaderFile(gridfile)

        ' An xdim of 0 means the BIL header could not be read; the FLT reader is the fallback
        ' before giving up.
        If aBilHead.xdim = 0 Then
            aBilHead = MapIO.ReadFlt_HeaderFile(gridfile)
            If aBilHead.xdim = 0 Then
                ErrorMessage = ErrorMessage & "GISFunctions Error: Could not read the Bil header file for " & gridfile & vbCrLf
                Exit Sub
            End If
        End If

        ' The window replaces the header before the buffer is sized, so outputarray covers the
        ' windowed grid; e.g. 200 columns by 150 rows gives indices 0 to 29999.
        If ulx <> lrx And uly <> lry Then
            aBilHead = GISFunctions.WindowGrid.GetNewHeader(aBilHead, True, ulx, lrx, lry, uly)
            ReDim outputarray(0 To aBilHead.ncols * aBilHead.nrows - 1)
        Else
            ReDim outputarray(0 To aBilHead.ncols * aBilHead.nrows - 1)
        End If

        ' Names come from outputfilemainnamepart with its extension dropped: C:\o\rainm.bil yields
        ' C:\o\rainm.txt for statistics, C:\o\rainmM.bil for the monthly grid and C:\o\rainmMR.flt
        ' for its ratio array.
        Dim totnumstnstatsoutputfile As String = Left(outputfilemainnamepart, Len(outputfilemainnamepart) - 3) & "txt"
        Dim monthlygridoutputfile As String = Left(outputfilemainnamepart, Len(outputfilemainnamepart) - 4) & "M.bil"
        Dim monthlyratiogridoutputfile As String = Left(outputfilemainnamepart, Len(outputfilemainnamepart) - 4) & "MR.flt"
        Dim decadalratiofile As String
        Dim decadalFreeFile As Integer

        Dim mapReader As New MapIO
        totnumstns = mapReader.read_xy_multi_z(stnYXZarray, stnTimeListArray, partial_stnsfilename, numtimes, partial_delimiter, filehead, True)

        ReDim decadalstnTimeListArray(0 To totnumstns)
        ReDim decadalstnlist(0 To totnumstns)

        ' decadalstnlist(i) becomes station i's total over all steps; it is the value behind the
        ' monthly grid and the denominator of each step's share.
        For i As Integer = 1 To totnumstns
            decadalstnlist(i) = 0
            For j As Integer = 1 To numtimes
                decadalstnlist(i) = decadalstnlist(i) + stnTimeListArray(i, j)
            Next
        Next

        CurrentProcess = "Creating Monthly CoInterp Grid"
        ' grid_e comes back from this call and is read below at every index of outputarray, so it
        ' must cover the same cells.
        interpolator.Cointerpolate(grid_e, ratioarray, minstns, maxstns, maxdist, maxeffectivedist, forcedLongRangeValue, maxratio, fuzz_factor, pow_wt, missingvalue_from, missingvalue_to, totnumstns, filehead, stnYXZarray, decadalstnlist, partial_gridfile, totnumstnstatsoutputfile, stngridarray, outputallstatsfile, appendtoexistingfile, crossvalarray, stncrossvalarray, "", CStr(inttype), int_algo_month, WriteCoInterpStats, ulx, uly, lrx, lry, True, 10, 30)

        ' Both branches write the same files; aBilHead already holds the windowed or full header.
        If ulx <> lrx And uly <> lry Then
            If WriteMonthlyGrids Then
                CurrentOutFile = monthlygridoutputfile
                MapIO.writeArrayToBilFile(monthlygridoutputfile, grid_e, aBilHead)
                If WriteRatioGrids Then
                    CurrentOutFile = monthlyratiogridoutputfile
                    MapIO.writeArrayTofltFile(monthlyratiogridoutputfile, ratioarray, aBilHead)
                End If
            End If
        Else
            If WriteMonthlyGrids Then
                CurrentOutFile = monthlygridoutputfile
                MapIO.writeArrayToBilFile(monthlygridoutputfile, grid_e, aBilHead)
                If WriteRatioGrids Then
                    CurrentOutFile = monthlyratiogridoutputfile
                    MapIO.writeArrayTofltFile(monthlyratiogridoutputfile, ratioarray, aBilHead)
                End If
            End If
        End If

        ' The CSV uses the system list separator, each followed by a space.
        Dim delim As String = ProgrammingUtilities.GetRegionListSeparator()

        ' dekoutputfilenames is read at indices 1 to numtimes, so it needs one name per step from
        ' index 1.
        For j As Integer = 1 To numtimes
            ' e.g. C:\o\dek1.bil gives C:\o\dek1R.csv for the station shares.
            decadalratiofile = Left(dekoutputfilenames(j), Len(dekoutputfilenames(j)) - 4) & "R.csv"
            ' FreeFile gives an unused file number each pass; the file is opened and closed only
            ' when WriteRatioGrids is set.
            decadalFreeFile = FreeFile()

            If WriteRatioGrids Then FileOpen(decadalFreeFile, decadalratiofile, OpenMode.Output)
            For i As Integer = 1 To totnumstns
                ' A share is a percentage of the station total: values 10, 20 and 30 over a total
                ' of 60 give 16.67, 33.33 and 50. A zero total would divide by zero, so such a
                ' station gets 33.33 for every step.
                If decadalstnlist(i) <> 0 Then
                    newratio = stnTimeListArray(i, j) * 100 / decadalstnlist(i)
                Else
                    newratio = 33.33
                End If
                decadalstnTimeListArray(i) = newratio
                ' One line per station: column 1 of its coordinates, column 2, then its share.
                If WriteRatioGrids Then PrintLine(decadalFreeFile, stnYXZarray(i, 1) & delim & " " & stnYXZarray(i, 2) & delim & " " & decadalstnTimeListArray(i))
            Next

            If WriteRatioGrids Then FileClose(decadalFreeFile)
            CurrentProcess = "Interpolating Ratio Grid for " & System.IO.Path.GetFileName(dekoutputfilenames(j))

            If ulx <> lrx And uly <> lry Then
                ' The algorithm name is lowered first, so idw_s in any case selects simple IDW,
                ' which also takes maxeffectivedist and forcedlongdistvalue_dekad; any other name
                ' selects ordinary IDW, which takes neither.
                If LCase(int_algo_dekad) = "idw_s" Then
                    interpolator.interpolation_idw_simple(ratioarray_e, aBilHead, minstns, maxstns, maxdist, maxeffectivedist, forcedlongdistvalue_dekad, fuzz_factor, pow_wt, totnumstns, stnYXZarray, decadalstnTimeListArray, missingvalue_from, missingvalue_to)
                Else
                    interpolator.interpolation_idw_ordinary(ratioarray_e, aBilHead, minstns, maxstns, maxdist, fuzz_factor, pow_wt, totnumstns, stnYXZarray, decadalstnTimeListArray, missingvalue_from, missingvalue_to)
                End If

                CurrentProcess = "Creating Grid File for " & System.IO.Path.GetFileName(dekoutputfilenames(j))
                For i As Integer = 0 To aBilHead.nrows * aBilHead.ncols - 1
                    ' A cell is missing when the interpolated share, rounded by CInt, or the
                    ' monthly value equals missingvalue_from exactly; the rest of the missing
                    ' range is not checked here. Otherwise the cell is monthly times share over
                    ' 100, e.g. 120 × 25 / 100 = 30. CShort rounds halves to even and throws
                    ' OverflowException outside the Short range.
                    If CInt(ratioarray_e(i)) = missingvalue_from Or grid_e(i) = missingvalue_from Then
                        outputarray(i) = CShort(missingvalue_from)
                    Else
                        newratio = CDbl(grid_e(i)) * ratioarray_e(i) / 100
                        outputarray(i) = CShort(newratio)
                    End If
                Next

                MapIO.writeArrayToBilFile(dekoutputfilenames(j), outputarray, aBilHead)
                ' The step's interpolated shares are written as float data next to the grid, e.g.
                ' C:\o\dek1.bil gives C:\o\dek1R.bil.
                If WriteRatioGrids Then MapIO.writeArrayTofltFile(Left(dekoutputfilenames(j), Len(dekoutputfilenames(j)) - 4) & "R.bil", ratioarray_e, aBilHead)
            Else
                ' This branch repeats the windowed one step for step, with aBilHead holding the
                ' full header.
                If LCase(int_algo_dekad) = "idw_s" Then
                    interpolator.interpolation_idw_simple(ratioarray_e, aBilHead, minstns, maxstns, maxdist, maxeffectivedist, forcedlongdistvalue_dekad, fuzz_factor, pow_wt, totnumstns, stnYXZarray, decadalstnTimeListArray, missingvalue_from, missingvalue_to)
                Else
                    interpolator.interpolation_idw_ordinary(ratioarray_e, aBilHead, minstns, maxstns, maxdist, fuzz_factor, pow_wt, totnumstns, stnYXZarray, decadalstnTimeListArray, missingvalue_from, missingvalue_to)
                End If

                CurrentProcess = "Creating Grid File for " & System.IO.Path.GetFileName(dekoutputfilenames(j))
                For i As Integer = 0 To aBilHead.nrows * aBilHead.ncols - 1
                    If CInt(ratioarray_e(i)) = missingvalue_from Or grid_e(i) = missingvalue_from Then
                        outputarray(i) = CShort(missingvalue_from)
                    Else
                        newratio = CDbl(grid_e(i)) * ratioarray_e(i) / 100
                        outputarray(i) = CShort(newratio)
                    End If
                Next

                MapIO.writeArrayToBilFile(dekoutputfilenames(j), outputarray, aBilHead)
                If WriteRatioGrids Then MapIO.writeArrayTofltFile(Left(dekoutputfilenames(j), Len(dekoutputfilenames(j)) - 4) & "R.bil", ratioarray_e, aBilHead)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Follows the same total-and-share scheme as Cointerpolate3deksGridsAndWrite over the whole
    ''' background grid. There are no window parameters; the monthly cointerpolation gets -9999 for
    ''' all four bounds, which are equal and so mean no window in this class. dekoutputfilenames
    ''' comes before gridfile, unlike the other overload of this name.
    ''' </summary>
    Public Sub Cointerpolate3deksAndWrite(ByVal stnsfilename As String, ByVal stnsfiledelimiter As String, ByVal minstns As Integer, ByVal maxstns As Integer, ByVal maxdist As Single, ByVal maxeffectivedist As Single, ByVal forcedLongRangeValue As Single, ByVal maxratio As Single, ByVal fuzz_factor As Single, ByVal pow_wt As Single, ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer, ByVal dekoutputfilenames() As String, ByVal gridfile As String, ByVal outputfilemainnamepart As String, ByVal inttype As Integer, ByVal int_algo_month As String, ByVal int_algo_dekad As String, ByVal forcedlongdistvalue_dekad As Single, ByVal WriteRatioGrids As Boolean, ByVal WriteMonthlyGrids As Boolean, ByVal WriteCoInterpStats As Boolean, ByRef stngridarray(,) As Double, ByVal outputallstatsfile As String, ByRef appendtoexistingfile As Boolean, ByRef crossvalarray(,) As Double, ByRef stncrossvalarray(,) As Double)
        Dim stnYXZarray(,) As Double, aBilHead As gisTypes.BilHeader
        Dim stnTimeListArray(,) As Double, numtimes As Integer, decadalstnTimeListArray() As Double
        Dim filehead() As String, partial_stnsfilename As String = stnsfilename, partial_delimiter As String = stnsfiledelimiter
        Dim decadalstnlist() As Double
        Dim partial_gridfile As String = gridfile
        aBilHead = MapIO.ReadBil_HeaderFile(gridfile)

        If aBilHead.xdim = 0 Then
            aBilHead = MapIO.ReadFlt_HeaderFile(gridfile)
            If aBilHead.xdim = 0 Then
                ErrorMessage = ErrorMessage & "GISFunctions Error: Could not read the Bil header file for " & gridfile & vbCrLf
                Exit Sub
            End If
        End If

        Dim delim As String = ProgrammingUtilities.GetRegionListSeparator()

        Dim outputarray() As Short, newratio As Double
        ' Sized once from the full header and reused each step; every cell is overwritten on each
        ' pass.
        ReDim outputarray(0 To aBilHead.ncols * aBilHead.nrows - 1)

        Dim totnumstnstatsoutputfile As String = Left(outputfilemainnamepart, Len(outputfilemainnamepart) - 3) & "txt"
        Dim monthlygridoutputfile As String = Left(outputfilemainnamepart, Len(outputfilemainnamepart) - 4) & "M.bil"
        Dim monthlyratiogridoutputfile As String = Left(outputfilemainnamepart, Len(outputfilemainnamepart) - 4) & "MR.flt"
        Dim decadalratiofile As String

        Dim grid_e() As Short, ratioarray() As Single, ratioarray_e() As Single, totnumstns As Integer, decadalFreeFile As Integer

        Dim mapReader As New MapIO
        totnumstns = mapReader.read_xy_multi_z(stnYXZarray, stnTimeListArray, partial_stnsfilename, numtimes, partial_delimiter, filehead, True)

        ReDim decadalstnTimeListArray(0 To totnumstns)
        ReDim decadalstnlist(0 To totnumstns)

        For i As Integer = 1 To totnumstns
            decadalstnlist(i) = 0
            For j As Integer = 1 To numtimes
                decadalstnlist(i) = decadalstnlist(i) + stnTimeListArray(i, j)
            Next
        Next

        CurrentProcess = "Creating Monthly CoInterp Grid"
        interpolator.Cointerpolate(grid_e, ratioarray, minstns, maxstns, maxdist, maxeffectivedist, forcedLongRangeValue, maxratio, fuzz_factor, pow_wt, missingvalue_from, missingvalue_to, totnumstns, filehead, stnYXZarray, decadalstnlist, partial_gridfile, totnumstnstatsoutputfile, stngridarray, outputallstatsfile, appendtoexistingfile, crossvalarray, stncrossvalarray, "", CStr(inttype), int_algo_month, WriteCoInterpStats, -9999, -9999, -9999, -9999, True, 10, 30)

        ' CurrentOutFile is not updated here, unlike in the windowed method.
        If WriteMonthlyGrids Then
            MapIO.writeArrayToBilFile(monthlygridoutputfile, grid_e, aBilHead)
            If WriteRatioGrids Then
                MapIO.writeArrayTofltFile(monthlyratiogridoutputfile, ratioarray, aBilHead)
            End If
        End If

        ' Each step computes shares, optionally writes them to CSV, interpolates them over the
        ' full grid and combines them with the monthly grid by the same rule as the windowed
        ' method.
        For j As Integer = 1 To numtimes
            decadalratiofile = Left(dekoutputfilenames(j), Len(dekoutputfilenames(j)) - 4) & "R.csv"
            decadalFreeFile = FreeFile()

            If WriteRatioGrids Then FileOpen(decadalFreeFile, decadalratiofile, OpenMode.Output)
            For i As Integer = 1 To totnumstns
                If decadalstnlist(i) <> 0 Then
                    newratio = stnTimeListArray(i, j) * 100 / decadalstnlist(i)
                Else
                    newratio = 33.33
                End If
                decadalstnTimeListArray(i) = newratio
                If WriteRatioGrids Then PrintLine(decadalFreeFile, stnYXZarray(i, 1) & delim & " " & stnYXZarray(i, 2) & delim & " " & decadalstnTimeListArray(i))
            Next

            If WriteRatioGrids Then FileClose(decadalFreeFile)
            CurrentProcess = "Interpolating Ratio Grid for " & System.IO.Path.GetFileName(dekoutputfilenames(j))

            If LCase(int_algo_dekad) = "idw_s" Then
                interpolator.interpolation_idw_simple(ratioarray_e, aBilHead, minstns, maxstns, maxdist, maxeffectivedist, forcedlongdistvalue_dekad, fuzz_factor, pow_wt, totnumstns, stnYXZarray, decadalstnTimeListArray, missingvalue_from, missingvalue_to)
            Else
                interpolator.interpolation_idw_ordinary(ratioarray_e, aBilHead, minstns, maxstns, maxdist, fuzz_factor, pow_wt, totnumstns, stnYXZarray, decadalstnTimeListArray, missingvalue_from, missingvalue_to)
            End If

            CurrentProcess = "Creating Grid File for " & System.IO.Path.GetFileName(dekoutputfilenames(j))
            With aBilHead
                For i As Integer = 0 To .nrows * .ncols - 1
                    ' Example: a monthly cell of 90 with an interpolated share of 33.33 gives
                    ' 29.997, stored as 30; a cell missing in either input is written as
                    ' missingvalue_from.
                    If CInt(ratioarray_e(i)) = missingvalue_from Or grid_e(i) = missingvalue_from Then
                        outputarray(i) = CShort(missingvalue_from)
                    Else
                        newratio = CDbl(grid_e(i)) * ratioarray_e(i) / 100
                        outputarray(i) = CShort(newratio)
                    End If
                Next
            End With

            MapIO.writeArrayToBilFile(dekoutputfilenames(j), outputarray, aBilHead)
            If WriteRatioGrids Then MapIO.writeArrayTofltFile(Left(dekoutputfilenames(j), Len(dekoutputfilenames(j)) - 4) & "R.bil", ratioarray_e, aBilHead)
        Next
        ' Cleared only after every step's grid has been written.
        CurrentProcess = ""
    End Sub

    ''' <summary>
    ''' Interpolates station values onto a grid and writes it as 16-bit BIL data. The grid comes
    ''' from sampleoutputfile's header when one is named; otherwise a single-band header is built
    ''' from outpixsize and either the window or the station extent. crossvalarray and allstatsfile
    ''' are passed by reference to Interpolate_Grid.
    ''' </summary>
    Public Sub InterpolateAndWrite(ByVal stnsfilename As String, ByVal stnsfiledelimiter As String, ByVal minstns As Integer, ByVal maxstns As Integer, ByVal maxdist As Single, ByVal maxeffectivedist As Single, ByVal forcedLongRangeValue As Single, ByVal fuzz_factor As Single, ByVal pow_wt As Single, ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer, ByRef allstatsfile As String, ByVal appendtoexistingfile As Boolean, ByVal outputfile As String, ByRef crossvalarray(,) As Double, ByVal int_algorithm As String, ByVal WriteInterpStats As Boolean, Optional ByVal outpixsize As Double = 0.1, Optional ByVal sampleoutputfile As String = "", Optional ByVal ulx As Double = -9999, Optional ByVal uly As Double = -9999, Optional ByVal lrx As Double = -9999, Optional ByVal lry As Double = -9999)
        ' statfilename is the bare output name, e.g. rain from C:\out\rain.bil, while
        ' statsoutputfile is C:\out\rain.txt.
        Dim statfilename As String = System.IO.Path.GetFileNameWithoutExtension(outputfile)
        Dim stnYXZarray(,) As Double, stnlist() As Double
        Dim statsoutputfile As String = Left(outputfile, Len(outputfile) - 3) & "txt"
        Dim mapReader As New MapIO
        Dim totnumstns As Integer
        Dim filehead As String()
        Dim akrigfile_e() As Short
        Dim aBilHead As gisTypes.BilHeader
        totnumstns = mapReader.read_xyz(stnYXZarray, stnlist, stnsfilename, stnsfiledelimiter, filehead)

        If totnumstns <> 0 Then

            ' A named sample file must exist and have a readable BIL or FLT header; otherwise a
            ' message is appended and nothing is interpolated.
            If sampleoutputfile <> "" Then
                If System.IO.File.Exists(sampleoutputfile) Then
                    aBilHead = MapIO.ReadBil_HeaderFile(sampleoutputfile)
                    If aBilHead.xdim = 0 Then
                        aBilHead = MapIO.ReadFlt_HeaderFile(sampleoutputfile)
                        If aBilHead.xdim = 0 Then
                            ErrorMessage = ErrorMessage & "GISFunctions Error: Could not read the Bil header file for " & sampleoutputfile & vbCrLf
                            Exit Sub
                        End If
                    End If
                Else
                    ErrorMessage = ErrorMessage & "GISFunctions Error: Could not read the Bil header file for " & sampleoutputfile & vbCrLf
                    Exit Sub
                End If
            Else
                'no sampleoutputfile was specified, so a new blank grid is created
                aBilHead.xdim = CSng(outpixsize)
                aBilHead.ydim = CSng(outpixsize)
                ' Bounds start at extremes so the first station replaces them: ulxmap and minlat
                ' from the largest Single downwards, ulymap from its negative upwards and minlon
                ' from Single.MinValue upwards.
                aBilHead.ulxmap = Single.MaxValue
                aBilHead.ulymap = -Single.MaxValue
                Dim minlon As Single
                Dim minlat As Single

                minlon = Single.MinValue
                minlat = Single.MaxValue

                ' A window is taken as given: its corners set the header, minlon receives lrx and
                ' minlat lry, with no padding.
                If ulx <> lrx And uly <> lry Then
                    aBilHead.ulxmap = ulx
                    aBilHead.ulymap = uly
                    minlon = CSng(lrx)
                    minlat = CSng(lry)
                Else
                    Dim h As Integer
                    'because of the way the interpolator checks if a station is within the bounds of the interpolated grid, add 2 x pixel sizes
                    For h = 1 To stnYXZarray.GetUpperBound(0)
                        ' Column 1 is compared with x and column 2 with y. With outpixsize 0.1 and
                        ' stations spanning x 30 to 32 and y -5 to -1, ulxmap becomes 29.8, minlon
                        ' 32.2, ulymap -0.8 and minlat -5.2, so minlon ends as the eastern edge.
                        If aBilHead.ulxmap > stnYXZarray(h, 1) - (2 * aBilHead.xdim) Then
                            aBilHead.ulxmap = stnYXZarray(h, 1) - (2 * aBilHead.xdim)
                        End If
                        If aBilHead.ulymap < stnYXZarray(h, 2) + (2 * aBilHead.ydim) Then
                            aBilHead.ulymap = stnYXZarray(h, 2) + (2 * aBilHead.ydim)
                        End If
                        If minlon < stnYXZarray(h, 1) + (2 * aBilHead.xdim) Then
                            minlon = stnYXZarray(h, 1) + (2 * aBilHead.xdim)
                        End If
                        If minlat > stnYXZarray(h, 2) - (2 * aBilHead.ydim) Then
                            minlat = stnYXZarray(h, 2) - (2 * aBilHead.ydim)
                        End If
                    Next
                End If

                ' minlon is passed as the east edge and minlat as the south edge, with the pixel
                ' sizes set from outpixsize above.
                aBilHead.ncols = ProgrammingUtilities.CalcNumColsFromMinMaxLongitude(minlon, aBilHead.ulxmap, aBilHead.xdim)
                aBilHead.nrows = ProgrammingUtilities.CalcNumRowsFromMinMaxLatitude(aBilHead.ulymap, minlat, aBilHead.ydim)
                ' A built header describes a 16-bit, single-band BIL grid with byte order I, the
                ' layout the Short result is written in.
                aBilHead.nbits = 16
                aBilHead.byteorder = "I"
                aBilHead.layout = "BIL"
                aBilHead.nbands = 1

            End If

            CurrentProcess = "Interpolating Grid for " & System.IO.Path.GetFileName(outputfile)
            ' The header and the window bounds are both passed; without a window the bounds remain
            ' at their -9999 defaults.
            interpolator.Interpolate_Grid(akrigfile_e, minstns, maxstns, maxdist, maxeffectivedist, forcedLongRangeValue, fuzz_factor, pow_wt, missingvalue_from, missingvalue_to, totnumstns, filehead, stnYXZarray, stnlist, aBilHead, crossvalarray, allstatsfile, appendtoexistingfile, statfilename, int_algorithm, WriteInterpStats, statsoutputfile, ulx, uly, lrx, lry)

            MapIO.writeArrayToBilFile(outputfile, akrigfile_e, aBilHead)
        Else
            interpolator.ErrorMessage = "No stations were found. Please check the validity of the station file"
            ErrorMessage = "No stations were found. Please check the validity of the station file"
        End If
    End Sub

    ''' <summary>
    ''' Reads the vector file with ReadShapefileAndCombineHoles for .shp or ReadBNA for .bna,
    ''' matching the extension without regard to case, picks the label field by name and hands the
    ''' map to the map-set overload that adds one grid's column to OutputArray. Any other extension
    ''' sets ErrorMessage and returns with OutputArray untouched.
    ''' </summary>
    Public Sub ExtractAnyStatsToValuesArray(ByVal mapfile As String, ByVal aFieldName As String, ByVal bkgrdfile As String, ByRef OutputArray(,) As String, ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer, ByRef feature_pixref_start() As Integer, ByRef feature_pixref_ordered() As Integer, ByRef totnumpix_infeature_() As Integer, ByRef totnumpixrefd_ As Integer, ByRef First_ExtractPolygonStats_Run As Boolean, ByRef First_nBits_ As Integer, Optional ByVal agridfiletitle As String = "", Optional ByVal extractionType As Integer = 1)
        Dim avectormap As gisTypes.VectorMapSet
        If System.IO.Path.GetExtension(mapfile).ToLower() = ".shp" Then
            MapIO.ReadShapefileAndCombineHoles(avectormap, mapfile)
        ElseIf System.IO.Path.GetExtension(mapfile).ToLower() = ".bna" Then
            MapIO.ReadBNA(avectormap, mapfile)
        Else
            ErrorMessage = "The vector file specified is not valid."
            Exit Sub
        End If
        ' A name not found in the attribute table is dropped so it falls back like an empty one.
        If aFieldName <> "" Then
            If Not avectormap.MapDataTable.Columns.Contains(aFieldName) Then
                aFieldName = ""
            End If
        End If

        ' Fallback order is Prim_ID, Primary, ID, Name and finally the first column; the first
        ' match labels the features.
        If aFieldName = "" Then
            If avectormap.MapDataTable.Columns.Contains("Prim_ID") Then
                aFieldName = "Prim_ID"
            ElseIf avectormap.MapDataTable.Columns.Contains("Primary") Then
                aFieldName = "Primary"
            ElseIf avectormap.MapDataTable.Columns.Contains("ID") Then
                aFieldName = "ID"
            ElseIf avectormap.MapDataTable.Columns.Contains("Name") Then
                aFieldName = "Name"
            Else
                aFieldName = avectormap.MapDataTable.Columns(0).ColumnName
            End If
        End If
        ExtractAnyStatsToValuesArray(avectormap, aFieldName, bkgrdfile, OutputArray, missingvalue_from, missingvalue_to, feature_pixref_start, feature_pixref_ordered, totnumpix_infeature_, totnumpixrefd_, First_ExtractPolygonStats_Run, First_nBits_, agridfiletitle, extractionType)

    End Sub

    ''' <summary>
    ''' Same as the name-based overload but the label column is chosen by number, and a map with no
    ''' features is rejected with a message.
    ''' </summary>
    Public Sub ExtractAnyStatsToValuesArray(ByVal mapfile As String, ByVal aFieldNum As Integer, ByVal bkgrdfile As String, ByRef OutputArray(,) As String, ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer, ByRef feature_pixref_start() As Integer, ByRef feature_pixref_ordered() As Integer, ByRef totnumpix_infeature_() As Integer, ByRef totnumpixrefd_ As Integer, ByRef First_ExtractPolygonStats_Run As Boolean, ByRef First_nBits_ As Integer, Optional ByVal agridfiletitle As String = "", Optional ByVal extractionType As Integer = 1)
        Dim avectormap As gisTypes.VectorMapSet
        If System.IO.Path.GetExtension(mapfile).ToLower() = ".shp" Then
            MapIO.ReadShapefileAndCombineHoles(avectormap, mapfile)
        ElseIf System.IO.Path.GetExtension(mapfile).ToLower() = ".bna" Then
            MapIO.ReadBNA(avectormap, mapfile)
        Else
            ErrorMessage = "The vector file specified is not valid."
            Exit Sub
        End If
        If avectormap.NumFeatures = 0 Then
            ErrorMessage = "The vector file specified is not valid."
            Exit Sub
        End If

        Dim aFieldName As String

        ' aFieldNum is 1-based: 1 selects Columns(0). Zero, a negative number or one past the
        ' column count falls back through Prim_ID, Primary, ID, Name and the first column.
        If aFieldNum > 0 AndAlso aFieldNum <= avectormap.MapDataTable.Columns.Count Then
            aFieldName = avectormap.MapDataTable.Columns(aFieldNum - 1).ColumnName
        ElseIf avectormap.MapDataTable.Columns.Contains("Prim_ID") Then
            aFieldName = "Prim_ID"
        ElseIf avectormap.MapDataTable.Columns.Contains("Primary") Then
            aFieldName = "Primary"
        ElseIf avectormap.MapDataTable.Columns.Contains("ID") Then
            aFieldName = "ID"
        ElseIf avectormap.MapDataTable.Columns.Contains("Name") Then
            aFieldName = "Name"
        Else
            aFieldName = avectormap.MapDataTable.Columns(0).ColumnName
        End If

        ExtractAnyStatsToValuesArray(avectormap, aFieldName, bkgrdfile, OutputArray, missingvalue_from, missingvalue_to, feature_pixref_start, feature_pixref_ordered, totnumpix_infeature_, totnumpixrefd_, First_ExtractPolygonStats_Run, First_nBits_, agridfiletitle, extractionType)
    End Sub

    ''' <summary>
    ''' Picks the label column by number for an already loaded map set, then delegates; there is no
    ''' file read or feature-count check here.
    ''' </summary>
    Public Sub ExtractAnyStatsToValuesArray(ByVal aMapset As gisTypes.VectorMapSet, ByVal aFieldNum As Integer, ByVal bkgrdfile As String, ByRef OutputArray(,) As String, ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer, ByRef feature_pixref_start() As Integer, ByRef feature_pixref_ordered() As Integer, ByRef totnumpix_infeature_() As Integer, ByRef totnumpixrefd_ As Integer, ByRef First_ExtractPolygonStats_Run As Boolean, ByRef First_nBits_ As Integer, Optional ByVal agridfiletitle As String = "", Optional ByVal extractionType As Integer = 1)


        Dim aFieldName As String

        If aFieldNum > 0 AndAlso aFieldNum <= aMapset.MapDataTable.Columns.Count Then
            aFieldName = aMapset.MapDataTable.Columns(aFieldNum - 1).ColumnName
        ElseIf aMapset.MapDataTable.Columns.Contains("Prim_ID") Then
            aFieldName = "Prim_ID"
        ElseIf aMapset.MapDataTable.Columns.Contains("Primary") Then
            aFieldName = "Primary"
        ElseIf aMapset.MapDataTable.Columns.Contains("ID") Then
            aFieldName = "ID"
        ElseIf aMapset.MapDataTable.Columns.Contains("Name") Then
            aFieldName = "Name"
        Else
            aFieldName = aMapset.MapDataTable.Columns(0).ColumnName
        End If

        ExtractAnyStatsToValuesArray(aMapset, aFieldName, bkgrdfile, OutputArray, missingvalue_from, missingvalue_to, feature_pixref_start, feature_pixref_ordered, totnumpix_infeature_, totnumpixrefd_, First_ExtractPolygonStats_Run, First_nBits_, agridfiletitle, extractionType)
    End Sub

    ''' <summary>
    ''' Reads one vector map, then a list file of grids, and extracts statistics from each usable
    ''' grid into OutputArray, one column per grid. If the first list line has more than one field,
    ''' every line is read as title then grid path; otherwise each line is a grid path. Lines whose
    ''' grid header cannot be read are skipped.
    ''' </summary>
    Public Sub ExtractManyStats(ByVal amapfilename As String, ByVal aFieldName As String, ByVal ListFile As String, ByRef OutputArray(,) As String, ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer, ByVal outputfile As String, Optional ByVal extractionType As Integer = 1)
        ' The list stream is opened before the map is checked, which is why each early exit closes
        ' the reader; closing the StreamReader also closes the FileStream.
        Dim FS As System.IO.FileStream = New System.IO.FileStream(ListFile, System.IO.FileMode.Open)
        Dim StrMReader As System.IO.StreamReader = New System.IO.StreamReader(FS)

        Dim ListHasHeader As Boolean = False

        Dim line As String, bkgrndfileline() As String
        Dim RecordCount As Integer = 0, bkgrndfiles() As String, gridfiletitle() As String
        Dim delimiter As String = ProgrammingUtilities.GetRegionListSeparator()

        Dim avectormap As gisTypes.VectorMapSet
        If System.IO.Path.GetExtension(amapfilename).ToLower() = ".shp" Then
            MapIO.ReadShapefileAndCombineHoles(avectormap, amapfilename)
        ElseIf System.IO.Path.GetExtension(amapfilename).ToLower() = ".bna" Then
            MapIO.ReadBNA(avectormap, amapfilename)
        Else
            ErrorMessage = "The vector file specified is not valid."
            StrMReader.Close()
            Exit Sub
        End If
        If avectormap.NumFeatures = 0 Then
            ErrorMessage = "The vector file specified is not valid."
            StrMReader.Close()
            Exit Sub
        End If

        If aFieldName <> "" Then
            If Not avectormap.MapDataTable.Columns.Contains(aFieldName) Then
                aFieldName = ""
            End If
        End If

        If aFieldName = "" Then
            If avectormap.MapDataTable.Columns.Contains("Prim_ID") Then
                aFieldName = "Prim_ID"
            ElseIf avectormap.MapDataTable.Columns.Contains("Primary") Then
                aFieldName = "Primary"
            ElseIf avectormap.MapDataTable.Columns.Contains("ID") Then
                aFieldName = "ID"
            ElseIf avectormap.MapDataTable.Columns.Contains("Name") Then
                aFieldName = "Name"
            Else
                aFieldName = avectormap.MapDataTable.Columns(0).ColumnName
            End If
        End If

        While StrMReader.EndOfStream = False
            line = StrMReader.ReadLine()
            ' Only the first line decides the form; CChar keeps just the first character of the
            ' separator. That line is then processed as a record too.
            If RecordCount = 0 Then 'Check if list has headers
                bkgrndfileline = line.Split(CChar(delimiter))
                If bkgrndfileline.GetUpperBound(0) > 0 Then
                    ListHasHeader = True
                End If
            End If

            If ListHasHeader = True Then 'if the list file has headers
                bkgrndfileline = line.Split(CChar(delimiter))
                ' Field 1 is the grid path and field 0 its title; an unreadable header means the
                ' line is not counted, so arrays grow with ReDim Preserve only for usable grids,
                ' from index 1.
                If MapIO.ReadBilOrFloat_Headerfile(bkgrndfileline(1)).xdim <> 0 Then
                    RecordCount = RecordCount + 1
                    ReDim Preserve gridfiletitle(RecordCount), bkgrndfiles(RecordCount)
                    gridfiletitle(RecordCount) = bkgrndfileline(0)
                    bkgrndfiles(RecordCount) = bkgrndfileline(1)
                End If
            Else 'if the list file has no headers
                If MapIO.ReadBilOrFloat_Headerfile(line).xdim <> 0 Then
                    RecordCount = RecordCount + 1
                    ReDim Preserve gridfiletitle(RecordCount), bkgrndfiles(RecordCount)
                    ' Without titles the slot stays Nothing, which the extraction overload treats
                    ' as empty and replaces with the grid file name.
                    bkgrndfiles(RecordCount) = line
                End If
            End If

        End While
        StrMReader.Close()

        Dim totnumpix_infeature_() As Integer, totnumpixrefd_ As Integer, feature_pixref_start() As Integer, feature_pixref_ordered() As Integer
        Dim First_ExtractPolygonStats_Run As Boolean = True, First_nBits_ As Integer

        ' The first call runs with the flag True and later ones with False, while the pixel
        ' reference arrays and First_nBits_ are passed back each time, so what the first polygon
        ' pass leaves in them reaches the later grids.
        For i As Integer = 1 To RecordCount
            ExtractAnyStatsToValuesArray(avectormap, aFieldName, bkgrndfiles(i), OutputArray, missingvalue_from, missingvalue_to, feature_pixref_start, feature_pixref_ordered, totnumpix_infeature_, totnumpixrefd_, First_ExtractPolygonStats_Run, First_nBits_, gridfiletitle(i), extractionType)
            First_ExtractPolygonStats_Run = False
        Next

    End Sub

    ''' <summary>
    ''' Extracts one grid's values for every feature and appends them as a new OutputArray column.
    ''' Points are sampled at their coordinates from the grid read at its bit depth; polygons are
    ''' summarised by ExtractPolygonStats with extractionType and the pixel reference arrays passed
    ''' in. Row 1 holds titles and column 1 labels, feature i sits in row i + 1, and row 0 and
    ''' column 0 are unused.
    ''' </summary>
    Public Sub ExtractAnyStatsToValuesArray(ByVal aMapset As gisTypes.VectorMapSet, ByVal aFieldName As String, ByVal bkgrdfile As String, ByRef OutputArray(,) As String, ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer, ByRef feature_pixref_start() As Integer, ByRef feature_pixref_ordered() As Integer, ByRef totnumpix_infeature_() As Integer, ByRef totnumpixrefd_ As Integer, ByRef First_ExtractPolygonStats_Run As Boolean, ByRef First_nBits_ As Integer, Optional ByVal agridfiletitle As String = "", Optional ByVal extractionType As Integer = 1)

        Dim aBilHead As gisTypes.BilHeader
        Dim barr() As Byte, sharr() As Short, flarr() As Single, array() As Integer
        Dim stnlist(,) As Double, backgrnd1Array() As Double, statsArray(,) As Double, numcolsArrayrows_stnlist As Integer


        ' The header is read only for .bil or .flt in any case; an unreadable one appends a
        ' message and returns before OutputArray changes. A missing title defaults to the grid
        ' name without extension.
        If System.IO.Path.GetExtension(bkgrdfile).ToLower() = ".bil" Or System.IO.Path.GetExtension(bkgrdfile).ToLower() = ".flt" Then
            aBilHead = MapIO.ReadBilOrFloat_Headerfile(bkgrdfile)
            If aBilHead.xdim <> 0 Then
                If agridfiletitle = "" Then agridfiletitle = System.IO.Path.GetFileNameWithoutExtension(bkgrdfile)
                ReDim statsArray(0 To aMapset.NumFeatures, 0)
                numcolsArrayrows_stnlist = 1
            Else
                ErrorMessage = ErrorMessage & "GISFunctions Error: Could not read the Bil header file for " & bkgrdfile & vbCrLf
                Exit Sub
            End If
        End If

        CurrentProcess = "Extracting stats for " & System.IO.Path.GetFileName(aMapset.MapFileName)

        ' Only point and polygon types, with their Z and M forms, are handled; any other type
        ' reaches the output step with statsArray as sized above.
        Select Case aMapset.MapFeaturesType
            Case gisTypes.ShapeType.Point, gisTypes.ShapeType.MultiPoint, gisTypes.ShapeType.PointZ, gisTypes.ShapeType.MultiPointZ, gisTypes.ShapeType.PointM, gisTypes.ShapeType.MultiPointM
                ReDim statsArray(0 To aMapset.NumFeatures, 0 To 1)
                ReDim backgrnd1Array(0 To aMapset.NumFeatures)
                ReDim stnlist(0 To aMapset.NumFeatures, 0 To 2)
                For i As Integer = 1 To aMapset.NumFeatures
                    ' FeatureVertices row 1 gives x and row 2 gives y, filling columns 1 and 2 of
                    ' stnlist for feature i.
                    stnlist(i, 1) = aMapset.FeatureVertices(1, i)
                    stnlist(i, 2) = aMapset.FeatureVertices(2, i)
                Next

                ' nbits picks the reader: 8 into Byte, 16 into Short, 32 into Integer and 33 into
                ' a float array; any other depth reads nothing and every value stays 0.
                If aBilHead.nbits = 8 Then
                    MapIO.ReadBilImageTo1Darray(bkgrdfile, barr)
                    System.Console.WriteLine("Image " & bkgrdfile & " read")
                    ExtractStats.ExtractPointStats(stnlist, backgrnd1Array, barr, aBilHead, missingvalue_from, missingvalue_to)
                ElseIf aBilHead.nbits = 16 Then
                    MapIO.ReadBilImageTo1Darray(bkgrdfile, sharr)
                    System.Console.WriteLine("Image " & bkgrdfile & " read")
                    ExtractStats.ExtractPointStats(stnlist, backgrnd1Array, sharr, aBilHead, missingvalue_from, missingvalue_to)
                ElseIf aBilHead.nbits = 32 Then
                    MapIO.ReadBilImageTo1Darray(bkgrdfile, array)
                    System.Console.WriteLine("Integer image " & bkgrdfile & " read")
                    ExtractStats.ExtractPointStats(stnlist, backgrnd1Array, array, aBilHead, missingvalue_from, missingvalue_to)
                ElseIf aBilHead.nbits = 33 Then
                    MapIO.ReadFloatImageTo1D_FloatArray(bkgrdfile, flarr)
                    System.Console.WriteLine("Floating point image " & bkgrdfile & " read")
                    ExtractStats.ExtractPointStats(stnlist, backgrnd1Array, flarr, aBilHead, missingvalue_from, missingvalue_to)
                End If

                For i As Integer = 1 To aMapset.NumFeatures
                    statsArray(i, 1) = backgrnd1Array(i)
                Next

            Case gisTypes.ShapeType.Polygon, gisTypes.ShapeType.PolygonZ, gisTypes.ShapeType.PolygonM
                Dim calledExtrStats As New ExtractStats
                calledExtrStats.ExtractPolygonStats(bkgrdfile, aMapset, statsArray, missingvalue_from, missingvalue_to, feature_pixref_ordered, feature_pixref_start, totnumpix_infeature_, totnumpixrefd_, First_ExtractPolygonStats_Run, First_nBits_, extractionType)

        End Select

        Dim skipcolumn As Integer
        ' The caller passes Nothing on the first call: the table is created with Feature in row 1,
        ' column 1 and one label per feature, DBNull labels becoming empty strings. Later calls
        ' continue after the last column.
        If IsNothing(OutputArray) Then
            skipcolumn = 1
            ReDim Preserve OutputArray(0 To aMapset.NumFeatures + 1, 0 To 1)
            OutputArray(1, 1) = "Feature"
            For i As Integer = 1 To (aMapset.NumFeatures)
                If Not IsDBNull(aMapset.MapDataTable.Rows((i) - 1)(aFieldName)) Then
                    OutputArray(i + 1, 1) = aMapset.MapDataTable.Rows((i) - 1)(aFieldName)
                Else
                    OutputArray(i + 1, 1) = ""
                End If
            Next
        Else
            skipcolumn = OutputArray.GetUpperBound(1)
        End If
        ' ReDim Preserve may change only the last dimension, so every call adding to one table
        ' must use a map with the same feature count. First call: skipcolumn 1, data in column 2;
        ' the next call finds upper bound 2 and writes column 3.
        ReDim Preserve OutputArray(0 To aMapset.NumFeatures + 1, 0 To skipcolumn + 1)
        OutputArray(1, skipcolumn + 1) = agridfiletitle

        For i As Integer = 1 To (statsArray.GetUpperBound(0))
            ' Rounded to four decimals with Math.Round, which rounds halves to even, then turned
            ' into text in the current culture's format.
            OutputArray(i + 1, skipcolumn + 1) = CStr(Math.Round(statsArray(i, 1), 4))
        Next

        System.Console.WriteLine("Stats extracted from " & bkgrdfile)

    End Sub

    ''' <summary>
    ''' Like the single-label map-set overload, but writes two label columns, aFieldName in column 1
    ''' and aField2Name in column 2, and picks the data column from First_ExtractPolygonStats_Run as
    ''' it was on entry.
    ''' </summary>
    Public Sub ExtractAnyStatsToValuesArray(ByVal aMapset As gisTypes.VectorMapSet, ByVal aFieldName As String, ByVal aField2Name As String, ByVal bkgrdfile As String, ByRef OutputArray(,) As String, ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer, ByRef feature_pixref_start() As Integer, ByRef feature_pixref_ordered() As Integer, ByRef totnumpix_infeature_() As Integer, ByRef totnumpixrefd_ As Integer, ByRef First_ExtractPolygonStats_Run As Boolean, ByRef First_nBits_ As Integer, Optional ByVal agridfiletitle As String = "", Optional ByVal extractionType As Integer = 1)
        Dim Newgridfile As Boolean
        ' Captured before ExtractPolygonStats receives the flag, so the column choice below
        ' follows the value the caller passed in.
        Newgridfile = First_ExtractPolygonStats_Run

        Dim aBilHead As gisTypes.BilHeader
        Dim barr() As Byte, sharr() As Short, flarr() As Single, array() As Integer
        Dim stnlist(,) As Double, backgrnd1Array() As Double, statsArray(,) As Double, numcolsArrayrows_stnlist As Integer


        If System.IO.Path.GetExtension(bkgrdfile).ToLower() = ".bil" Or System.IO.Path.GetExtension(bkgrdfile).ToLower() = ".flt" Then
            aBilHead = MapIO.ReadBilOrFloat_Headerfile(bkgrdfile)
            If aBilHead.xdim <> 0 Then
                If agridfiletitle = "" Then agridfiletitle = System.IO.Path.GetFileNameWithoutExtension(bkgrdfile)
                ReDim statsArray(0 To aMapset.NumFeatures, 0)
                numcolsArrayrows_stnlist = 1
            Else
                ErrorMessage = ErrorMessage & "GISFunctions Error: Could not read the Bil header file for " & bkgrdfile & vbCrLf
                Exit Sub
            End If
        End If

        CurrentProcess = "Extracting stats for " & System.IO.Path.GetFileName(aMapset.MapFileName)

        Select Case aMapset.MapFeaturesType
            Case gisTypes.ShapeType.Point, gisTypes.ShapeType.MultiPoint, gisTypes.ShapeType.PointZ, gisTypes.ShapeType.MultiPointZ, gisTypes.ShapeType.PointM, gisTypes.ShapeType.MultiPointM
                ReDim statsArray(0 To aMapset.NumFeatures, 0 To 1)
                ReDim backgrnd1Array(0 To aMapset.NumFeatures)
                ReDim stnlist(0 To aMapset.NumFeatures, 0 To 2)
                For i As Integer = 1 To aMapset.NumFeatures
                    stnlist(i, 1) = aMapset.FeatureVertices(1, i)
                    stnlist(i, 2) = aMapset.FeatureVertices(2, i)
                Next

                If aBilHead.nbits = 8 Then
                    MapIO.ReadBilImageTo1Darray(bkgrdfile, barr)
                    System.Console.WriteLine("Image " & bkgrdfile & " read")
                    ExtractStats.ExtractPointStats(stnlist, backgrnd1Array, barr, aBilHead, missingvalue_from, missingvalue_to)
                ElseIf aBilHead.nbits = 16 Then
                    MapIO.ReadBilImageTo1Darray(bkgrdfile, sharr)
                    System.Console.WriteLine("Image " & bkgrdfile & " read")
                    ExtractStats.ExtractPointStats(stnlist, backgrnd1Array, sharr, aBilHead, missingvalue_from, missingvalue_to)
                ElseIf aBilHead.nbits = 32 Then
                    MapIO.ReadBilImageTo1Darray(bkgrdfile, array)
                    System.Console.WriteLine("Integer image " & bkgrdfile & " read")
                    ExtractStats.ExtractPointStats(stnlist, backgrnd1Array, array, aBilHead, missingvalue_from, missingvalue_to)
                ElseIf aBilHead.nbits = 33 Then
                    MapIO.ReadFloatImageTo1D_FloatArray(bkgrdfile, flarr)
                    System.Console.WriteLine("Floating point image " & bkgrdfile & " read")
                    ExtractStats.ExtractPointStats(stnlist, backgrnd1Array, flarr, aBilHead, missingvalue_from, missingvalue_to)
                End If

                For i As Integer = 1 To aMapset.NumFeatures
                    statsArray(i, 1) = backgrnd1Array(i)
                Next

            Case gisTypes.ShapeType.Polygon, gisTypes.ShapeType.PolygonZ, gisTypes.ShapeType.PolygonM
                Dim calledExtrStats As New ExtractStats
                calledExtrStats.ExtractPolygonStats(bkgrdfile, aMapset, statsArray, missingvalue_from, missingvalue_to, feature_pixref_ordered, feature_pixref_start, totnumpix_infeature_, totnumpixrefd_, First_ExtractPolygonStats_Run, First_nBits_, extractionType)

        End Select


        Dim skipcolumn As Integer
        If IsNothing(OutputArray) Then
            skipcolumn = 1
            ' A new table has columns 0 to 2: both labels fill columns 1 and 2, Feature heads
            ' column 1 and column 2 has no heading.
            ReDim Preserve OutputArray(0 To aMapset.NumFeatures + 1, 0 To 2)
            OutputArray(1, 1) = "Feature"
            For i As Integer = 1 To (aMapset.NumFeatures)
                If Not IsDBNull(aMapset.MapDataTable.Rows((i) - 1)(aFieldName)) Then
                    OutputArray(i + 1, 1) = aMapset.MapDataTable.Rows((i) - 1)(aFieldName)
                Else
                    OutputArray(i + 1, 1) = ""
                End If
                If Not IsDBNull(aMapset.MapDataTable.Rows((i) - 1)(aField2Name)) Then
                    OutputArray(i + 1, 2) = aMapset.MapDataTable.Rows((i) - 1)(aField2Name)
                Else
                    OutputArray(i + 1, 2) = ""
                End If
            Next

        Else
            skipcolumn = OutputArray.GetUpperBound(1)
        End If

        ' With the flag True the data goes two past skipcolumn: for a new table skipcolumn is 1,
        ' so the first grid lands in column 3 after both labels. Later calls with the flag False
        ' write one past the last column, 4 then 5.
        If Newgridfile = True Then
            ReDim Preserve OutputArray(0 To aMapset.NumFeatures + 1, 0 To skipcolumn + 2)


            OutputArray(1, skipcolumn + 2) = agridfiletitle

            For i As Integer = 1 To (statsArray.GetUpperBound(0))
                OutputArray(i + 1, skipcolumn + 2) = CStr(Math.Round(statsArray(i, 1), 4))
            Next
        Else
            ReDim Preserve OutputArray(0 To aMapset.NumFeatures + 1, 0 To skipcolumn + 1)

            OutputArray(1, skipcolumn + 1) = agridfiletitle

            For i As Integer = 1 To (statsArray.GetUpperBound(0))
                OutputArray(i + 1, skipcolumn + 1) = CStr(Math.Round(statsArray(i, 1), 4))
            Next
        End If

        System.Console.WriteLine("Stats extracted from " & bkgrdfile)

    End Sub

    ''' <summary>
    ''' Same as the two-label map-set overload, but the vector file is loaded first with
    ''' ReadVectorFile, with no extension or feature-count check.
    ''' </summary>
    Public Sub ExtractAnyStatsToValuesArray(ByVal avectorfilename As String, ByVal aFieldName As String, ByVal aField2Name As String, ByVal bkgrdfile As String, ByRef OutputArray(,) As String, ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer, ByRef feature_pixref_start() As Integer, ByRef feature_pixref_ordered() As Integer, ByRef totnumpix_infeature_() As Integer, ByRef totnumpixrefd_ As Integer, ByRef First_ExtractPolygonStats_Run As Boolean, ByRef First_nBits_ As Integer, Optional ByVal agridfiletitle As String = "", Optional ByVal extractionType As Integer = 1)

        Dim amapset As gisTypes.VectorMapSet
        MapIO.ReadVectorFile(amapset, avectorfilename)
        Dim Newgridfile As Boolean
        Newgridfile = First_ExtractPolygonStats_Run

        Dim aBilHead As gisTypes.BilHeader
        Dim barr() As Byte, sharr() As Short, flarr() As Single, array() As Integer
        Dim stnlist(,) As Double, backgrnd1Array() As Double, statsArray(,) As Double, numcolsArrayrows_stnlist As Integer


        If System.IO.Path.GetExtension(bkgrdfile).ToLower() = ".bil" Or System.IO.Path.GetExtension(bkgrdfile).ToLower() = ".flt" Then
            aBilHead = MapIO.ReadBilOrFloat_Headerfile(bkgrdfile)
            If aBilHead.xdim <> 0 Then
                If agridfiletitle = "" Then agridfiletitle = System.IO.Path.GetFileNameWithoutExtension(bkgrdfile)
                ReDim statsArray(0 To amapset.NumFeatures, 0)
                numcolsArrayrows_stnlist = 1
            Else
                ErrorMessage = ErrorMessage & "GISFunctions Error: Could not read the Bil header file for " & bkgrdfile & vbCrLf
                Exit Sub
            End If
        End If

        CurrentProcess = "Extracting stats for " & System.IO.Path.GetFileName(amapset.MapFileName)

        Select Case amapset.MapFeaturesType
            Case gisTypes.ShapeType.Point, gisTypes.ShapeType.MultiPoint, gisTypes.ShapeType.PointZ, gisTypes.ShapeType.MultiPointZ, gisTypes.ShapeType.PointM, gisTypes.ShapeType.MultiPointM
                ReDim statsArray(0 To amapset.NumFeatures, 0 To 1)
                ReDim backgrnd1Array(0 To amapset.NumFeatures)
                ReDim stnlist(0 To amapset.NumFeatures, 0 To 2)
                For i As Integer = 1 To amapset.NumFeatures
                    stnlist(i, 1) = amapset.FeatureVertices(1, i)
                    stnlist(i, 2) = amapset.FeatureVertices(2, i)
                Next

                If aBilHead.nbits = 8 Then
                    MapIO.ReadBilImageTo1Darray(bkgrdfile, barr)
                    System.Console.WriteLine("Image " & bkgrdfile & " read")
                    ExtractStats.ExtractPointStats(stnlist, backgrnd1Array, barr, aBilHead, missingvalue_from, missingvalue_to)
                ElseIf aBilHead.nbits = 16 Then
                    MapIO.ReadBilImageTo1Darray(bkgrdfile, sharr)
                    System.Console.WriteLine("Image " & bkgrdfile & " read")
                    ExtractStats.ExtractPointStats(stnlist, backgrnd1Array, sharr, aBilHead, missingvalue_from, missingvalue_to)
                ElseIf aBilHead.nbits = 32 Then
                    MapIO.ReadBilImageTo1Darray(bkgrdfile, array)
                    System.Console.WriteLine("Integer image " & bkgrdfile & " read")
                    ExtractStats.ExtractPointStats(stnlist, backgrnd1Array, array, aBilHead, missingvalue_from, missingvalue_to)
                ElseIf aBilHead.nbits = 33 Then
                    MapIO.ReadFloatImageTo1D_FloatArray(bkgrdfile, flarr)
                    System.Console.WriteLine("Floating point image " & bkgrdfile & " read")
                    ExtractStats.ExtractPointStats(stnlist, backgrnd1Array, flarr, aBilHead, missingvalue_from, missingvalue_to)
                End If

                For i As Integer = 1 To amapset.NumFeatures
                    statsArray(i, 1) = backgrnd1Array(i)
                Next

            Case gisTypes.ShapeType.Polygon, gisTypes.ShapeType.PolygonZ, gisTypes.ShapeType.PolygonM
                Dim calledExtrStats As New ExtractStats
                calledExtrStats.ExtractPolygonStats(bkgrdfile, amapset, statsArray, missingvalue_from, missingvalue_to, feature_pixref_ordered, feature_pixref_start, totnumpix_infeature_, totnumpixrefd_, First_ExtractPolygonStats_Run, First_nBits_, extractionType)

        End Select

        Dim skipcolumn As Integer

        If IsNothing(OutputArray) Then
            skipcolumn = 1
            ReDim Preserve OutputArray(0 To amapset.NumFeatures + 1, 0 To 2)
            OutputArray(1, 1) = "Feature"
            For i As Integer = 1 To (amapset.NumFeatures)
                If Not IsDBNull(amapset.MapDataTable.Rows((i) - 1)(aFieldName)) Then
                    OutputArray(i + 1, 1) = amapset.MapDataTable.Rows((i) - 1)(aFieldName)
                Else
                    OutputArray(i + 1, 1) = ""
                End If
                If Not IsDBNull(amapset.MapDataTable.Rows((i) - 1)(aField2Name)) Then
                    OutputArray(i + 1, 2) = amapset.MapDataTable.Rows((i) - 1)(aField2Name)
                Else
                    OutputArray(i + 1, 2) = ""
                End If
            Next

        Else
            skipcolumn = OutputArray.GetUpperBound(1)
        End If

        If Newgridfile = True Then
            ReDim Preserve OutputArray(0 To amapset.NumFeatures + 1, 0 To skipcolumn + 2)

            OutputArray(1, skipcolumn + 2) = agridfiletitle

            For i As Integer = 1 To (statsArray.GetUpperBound(0))
                OutputArray(i + 1, skipcolumn + 2) = CStr(Math.Round(statsArray(i, 1), 4))
            Next
        Else
            ReDim Preserve OutputArray(0 To amapset.NumFeatures + 1, 0 To skipcolumn + 1)

            OutputArray(1, skipcolumn + 1) = agridfiletitle

            For i As Integer = 1 To (statsArray.GetUpperBound(0))
                OutputArray(i + 1, skipcolumn + 1) = CStr(Math.Round(statsArray(i, 1), 4))
            Next
        End If

        System.Console.WriteLine("Stats extracted from " & bkgrdfile)

    End Sub

    ''' <summary>
    ''' Builds the statistics table for a list of grids, writes it as delimited text and opens it in
    ''' Notepad. Each row from 1 is one line with columns 1 onwards joined by the list separator and
    ''' a space; row 0 and column 0 are not written.
    ''' </summary>
    Public Shared Sub ExtractImageStatsWithArray(ByVal mapfilename As String, ByVal fieldname As String, ByVal extract_missingvalue_from_ As Integer, ByVal extract_missingvalue_to_ As Integer, ByVal extract_fileListArray_(,) As String, ByVal extract_outputfilename_ As String, ByVal extractionType As gisTypes.SummaryType)
        Dim extractedstatsListArray_(,) As String = ExtractImageStatsWithArray(mapfilename, fieldname, extract_missingvalue_from_, extract_missingvalue_to_, extract_fileListArray_, extractionType)

        ' FileMode.Create replaces any existing output file.
        Dim writelineString As String = ProgrammingUtilities.GetRegionListSeparator, writeovrallstatsWriter As System.IO.FileStream = New System.IO.FileStream(extract_outputfilename_, System.IO.FileMode.Create)

        Dim writestatsWriter As System.IO.StreamWriter = New System.IO.StreamWriter(writeovrallstatsWriter)
        For ij As Integer = 1 To extractedstatsListArray_.GetUpperBound(0)
            Dim astatsline As String = ""
            For jj As Integer = 1 To extractedstatsListArray_.GetUpperBound(1) - 1
                astatsline = astatsline & extractedstatsListArray_(ij, jj) & writelineString & " "
            Next
            ' The last column is appended without a trailing separator.
            astatsline = astatsline & extractedstatsListArray_(ij, extractedstatsListArray_.GetUpperBound(1))
            writestatsWriter.WriteLine(astatsline)
        Next

        ' Closing the StreamWriter also closes the FileStream, so the file is complete before
        ' Notepad opens it.
        writestatsWriter.Close()
        ' Notepad from the system folder is started with the path in quotes, so paths with spaces
        ' stay one argument; Shell returns without waiting for Notepad to close.
        Shell(Environment.GetFolderPath(Environment.SpecialFolder.System) & "\notepad.exe" & " """ & extract_outputfilename_ & """", AppWinStyle.NormalFocus)

    End Sub

    ''' <summary>
    ''' Builds the table for grids listed in extract_fileListArray_, where row 1 holds titles, row 2
    ''' paths, one column per grid from index 1. Each grid and title go to the file-name overload
    ''' that takes a field name, so the vector map is read again for every grid, while the same
    ''' table and pixel reference arrays are passed along.
    ''' </summary>
    Public Shared Function ExtractImageStatsWithArray(ByVal mapfilename As String, ByVal fieldname As String, ByVal extract_missingvalue_from_ As Integer, ByVal extract_missingvalue_to_ As Integer, ByVal extract_fileListArray_(,) As String, ByVal extractionType As gisTypes.SummaryType) As String(,)

        Dim numcolsArrayrows As Integer = extract_fileListArray_.GetUpperBound(1)
        Dim extractedstatsListArray_(,) As String
        Dim ij As Integer

        Dim aheader As gisTypes.BilHeader, bheader As gisTypes.BilHeader, sameheader As Boolean = True
        Dim feature_pixref_start() As Integer, feature_pixref_ordered() As Integer, totnumpix_infeature_() As Integer, totnumpixrefd_ As Integer, First_nBits_ As Integer

        For ij = 1 To numcolsArrayrows
            If ij > 1 Then
                aheader = MapIO.ReadBil_HeaderFile(extract_fileListArray_(2, ij - 1))
                bheader = MapIO.ReadBil_HeaderFile(extract_fileListArray_(2, ij))
                If bheader.ncols <> aheader.ncols Or bheader.nrows <> aheader.nrows Or bheader.ulxmap <> aheader.ulxmap Or bheader.ulymap <> aheader.ulymap Or bheader.xdim <> aheader.xdim Or bheader.xdim <> aheader.xdim Then
                    sameheader = True
                End If
            End If

            ' The method is Shared, so a new instance does the work for each grid; ErrorMessage
            ' set on it is not read afterwards.
            Dim statsExtractor As New GISFunctionsAccess
            ' The summary type is passed as its Integer value to fit the Integer extractionType
            ' parameter.
            Dim extr As Integer = CInt(extractionType)
            statsExtractor.ExtractAnyStatsToValuesArray(mapfilename, fieldname, extract_fileListArray_(2, ij), extractedstatsListArray_, extract_missingvalue_from_, extract_missingvalue_to_, feature_pixref_start, feature_pixref_ordered, totnumpix_infeature_, totnumpixrefd_, sameheader, First_nBits_, extract_fileListArray_(1, ij), extr)

        Next

        ' Returns Nothing when the list has no columns, since only the first extraction creates
        ' the table.
        Return extractedstatsListArray_

    End Function

    ''' <summary>
    ''' Builds a whole string table in one call for either a single .bil/.flt grid or a list file of
    ''' grids, sampling points or summarising polygons for each. Titles go in row 1 from column 2,
    ''' labels from aFieldName in column 1, and values unrounded; row 1, column 1 stays empty.
    ''' Nothing is returned when a single grid's header cannot be read.
    ''' </summary>
    Public Function ExtractAnyStatsToValuesArray_old(ByVal aMapset As gisTypes.VectorMapSet, ByVal aFieldName As String, ByVal bkgrdfile As String, ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer, ByRef ValuesArray() As Double, ByVal outputfile As String) As String(,)

        Dim aBilHead As gisTypes.BilHeader
        Dim sharr() As Short, flarr() As Single, array() As Integer, j As Integer
        Dim stnlist(,) As Double, backgrnd1Array() As Double, statsArray(,) As Double
        Dim OutputArray(,) As String
        Dim newgridfile As Boolean = True
        Dim gridfiletitle() As String
        Dim delimiter As String = ProgrammingUtilities.GetRegionListSeparator()
        Dim bkgrndfiles() As String, RecordCount As Integer = 0, i As Integer

        aBilHead = MapIO.ReadBil_HeaderFile(bkgrdfile)
        ' Only a grid must have a header; a list file's grids are checked as they are read.
        If aBilHead.xdim = 0 And (System.IO.Path.GetExtension(bkgrdfile).ToLower() = ".bil" Or System.IO.Path.GetExtension(bkgrdfile).ToLower() = ".flt") Then
            aBilHead = MapIO.ReadFlt_HeaderFile(bkgrdfile)
            If aBilHead.xdim = 0 Then
                ErrorMessage = ErrorMessage & "GISFunctions Error: Could not read the Bil header file for " & bkgrdfile & vbCrLf
                Return Nothing
            End If
        End If

        ' A single grid gives one record titled by its file name; any other extension is read as a
        ' list in the same title-and-path or path-only form as ExtractManyStats.
        If System.IO.Path.GetExtension(bkgrdfile).ToLower() = ".bil" Or System.IO.Path.GetExtension(bkgrdfile).ToLower() = ".flt" Then
            aBilHead = MapIO.ReadBilOrFloat_Headerfile(bkgrdfile)
            If aBilHead.xdim <> 0 Then
                ReDim bkgrndfiles(1), gridfiletitle(1)
                bkgrndfiles(1) = bkgrdfile
                gridfiletitle(1) = System.IO.Path.GetFileNameWithoutExtension(bkgrdfile)
                ReDim statsArray(0 To aMapset.NumFeatures, 0 To 1)
                RecordCount = 1
            End If

        Else
            Dim FS As System.IO.FileStream = New System.IO.FileStream(bkgrdfile, System.IO.FileMode.Open)
            Dim StrMReader As System.IO.StreamReader = New System.IO.StreamReader(FS)
            Dim ListHasHeader As Boolean = False
            Dim line As String, bkgrndfileline() As String

            While StrMReader.EndOfStream = False
                line = StrMReader.ReadLine()
                If RecordCount = 0 Then 'Check if list has headers
                    bkgrndfileline = line.Split(CChar(delimiter))
                    If bkgrndfileline.GetUpperBound(0) > 0 Then
                        ListHasHeader = True
                    End If
                End If

                If ListHasHeader = True Then 'if the list file has headers
                    bkgrndfileline = line.Split(CChar(delimiter))
                    aBilHead = MapIO.ReadBilOrFloat_Headerfile(bkgrndfileline(1))
                    If aBilHead.xdim <> 0 Then
                        RecordCount = RecordCount + 1
                        ReDim Preserve gridfiletitle(RecordCount), bkgrndfiles(RecordCount)
                        gridfiletitle(RecordCount) = bkgrndfileline(0)
                        bkgrndfiles(RecordCount) = bkgrndfileline(1)
                    End If
                Else 'if the list file has no headers
                    aBilHead = MapIO.ReadBilOrFloat_Headerfile(line)
                    If aBilHead.xdim <> 0 Then
                        RecordCount = RecordCount + 1
                        ReDim Preserve gridfiletitle(RecordCount), bkgrndfiles(RecordCount)
                        bkgrndfiles(RecordCount) = line
                    End If
                End If

            End While
            StrMReader.Close()
            ' One column per usable grid, with features indexed from 1.
            ReDim statsArray(0 To aMapset.NumFeatures, 0 To RecordCount)
        End If

        For i = 1 To RecordCount
            aBilHead = MapIO.ReadBilOrFloat_Headerfile(bkgrndfiles(i))
            Select Case aMapset.MapFeaturesType
                Case gisTypes.ShapeType.Point, gisTypes.ShapeType.MultiPoint, gisTypes.ShapeType.PointZ, gisTypes.ShapeType.MultiPointZ, gisTypes.ShapeType.PointM, gisTypes.ShapeType.MultiPointM
                    ReDim backgrnd1Array(0 To aMapset.NumFeatures)
                    ReDim stnlist(0 To aMapset.NumFeatures, 0 To 2)
                    For j = 1 To aMapset.NumFeatures
                        stnlist(j, 1) = aMapset.FeatureVertices(1, j)
                        stnlist(j, 2) = aMapset.FeatureVertices(2, j)
                    Next

                    ' Here 8-bit and 16-bit grids are both read into a Short array.
                    If aBilHead.nbits = 8 Or aBilHead.nbits = 16 Then
                        MapIO.ReadBilImageTo1Darray(bkgrndfiles(i), sharr)
                        System.Console.WriteLine("Image " & bkgrndfiles(i) & " read")
                        ExtractStats.ExtractPointStats(stnlist, backgrnd1Array, sharr, aBilHead, missingvalue_from, missingvalue_to)
                    ElseIf aBilHead.nbits = 32 Then
                        MapIO.ReadBilImageTo1Darray(bkgrndfiles(i), array)
                        System.Console.WriteLine("Integer image " & bkgrndfiles(i) & " read")
                        ExtractStats.ExtractPointStats(stnlist, backgrnd1Array, array, aBilHead, missingvalue_from, missingvalue_to)
                    ElseIf aBilHead.nbits = 33 Then
                        MapIO.ReadFloatImageTo1D_FloatArray(bkgrndfiles(i), flarr)
                        System.Console.WriteLine("Floating point image " & bkgrndfiles(i) & " read")
                        ExtractStats.ExtractPointStats(stnlist, backgrnd1Array, flarr, aBilHead, missingvalue_from, missingvalue_to)
                    End If

                    For k As Integer = 1 To aMapset.NumFeatures
                        statsArray(k, i) = backgrnd1Array(k)
                    Next

                Case gisTypes.ShapeType.Polygon, gisTypes.ShapeType.PolygonZ, gisTypes.ShapeType.PolygonM
                    Dim totnumpix_infeature_() As Integer, totnumpixrefd_ As Integer, feature_pixref_start() As Integer, feature_pixref_ordered() As Integer
                    Dim First_nBits_ As Integer
                    Dim calledExtrStats As New ExtractStats
                    ' Each polygon pass starts with empty pixel reference arrays and newgridfile,
                    ' which starts True, and uses extraction type 1.
                    calledExtrStats.ExtractPolygonStats(bkgrndfiles(i), aMapset, statsArray, missingvalue_from, missingvalue_to, feature_pixref_ordered, feature_pixref_start, totnumpix_infeature_, totnumpixrefd_, newgridfile, First_nBits_, 1)
                    ' Progress is the share of grids done, e.g. the 3rd of 4 gives 75; it is set
                    ' only for polygon maps.
                    ExtractStats.PercentDone = CInt((i / RecordCount) * 100)


            End Select


        Next

        ReDim OutputArray(0 To aMapset.NumFeatures + 1, 0 To RecordCount + 1)
        For i = 1 To RecordCount
            OutputArray(1, i + 1) = gridfiletitle(i)
        Next

        For k As Integer = 1 To (statsArray.GetUpperBound(0))
            OutputArray(k + 1, 1) = aMapset.MapDataTable.Rows(k - 1)(aFieldName)
            For j = 1 To statsArray.GetUpperBound(1)
                ' Values are stored with CStr and no rounding, unlike the four-decimal rounding of
                ' the newer overloads.
                OutputArray(k + 1, j + 1) = CStr(statsArray(k, j))
            Next
        Next
        ExtractAnyStatsToValuesArray_old = OutputArray

    End Function

End Class
