Imports System
Imports System.IO
Imports System.Configuration


Partial Public Class Interpolate

#Region "IDW INTERPOLATION METHODS TO POINT GRIDS AND BACKGROUND FILES"
    'VB 1 --> 3
    'CSharpName: Interpolate.CompareGridToStns

    '5/20/2015 Fixed another problem in calculating the background file stats when it had to be smaller than the study area
    '  Note that the background file stats have to be calculated separately from the interpolation since the interpolation
    '  does a stats extraction based on the min and max limits of the stations.
    '3/9/2015 Added variable dekad to the output from this function: outputfile, so that it can set the output filename
    '   correspondingly
    '2/25/2015 Added the parameter CorrectSpatialOverflow that allows passing ahead to Interpolators and WindowGrid
    '   whether spatial overflow should be automatically avoided if the user accidently enters geographic coordinates
    '   beyond the limits of the spatial grid being read.
    '2/10/2015 Fixed a big problem in this routine where it counted the NumStns as only those that were non-missing
    '   value. This points to my carelessness in not changing the semantics to using TrueNumStns instead. Now
    '   getting the sum of all true values in stations ValuesArray. Still need to test this against the alternative.
    '10/1/2014 Added minimum station separation variable minCrossValDist
    '5/16/2013 Changed the original function crossvalidation which is unequally weighting to idw_ordinary which assumes
    '   all weights equal
    '5/20/2012 Edited the description of the output filename
    'Shifted to this class--MapClasses.ReadStationDataFile
    'Shifted code that was deeply embedded elsewhere to the following
    'function--MapClasses.CalculateErrorTerms and eliminated these redundant lines.
    'Previously, the readStationdatafile and selectstationdatafile parts of
    'selectStationsDataFile were treated as subroutines that depended on each
    'other for internal project variables. Now they take variables as parameters.
    '5/17/2012 Fixed the problem of whether 'xrange' is range of longitudes or range
    'of eastings and 'yrange' is range of latitudes or of eastings. I set things
    'on the basis of which map projection it is.
    '12/16/2010 Previous bug that looked like we were reading a point
    'data set instead of a grid data set within stats extract code.
    'Should be fine now with fixed parameters to ExtractSingleSubWindowStatsByte function
    'that initially didn't have missingvalue2 as a parameter.
    '1/28/2010 This function is now a windowgrid function.
    'Earlier, needed a check for the overflow of upper values even after correcting for
    'underflow. The check is now incorporated in the original code in GetvaluesArray.
    'No reason to recheck the entire array for this.
    'Previously, not correcting for underflow in this earlier version, but allowing
    'the grid to correct for its own underflow
    '1/28/2010 Removed the check that 'If SpatialExtentInterp is
    'entirely contained within the values grid
    '11/15/2008 Added performance check before pushing comparison between Station Values
    '  and Grid Values to gridmatch. Moved output from gridmatch--verison_for_overall
    '  to this lower level where comparisons are made only to those stations that are in
    '  both data sets
    'Added check that if interpgridheader file is different from values grid header
    'file, then there is the need for a shift (which needs to be implemented).
    'Checked for problem with transforming from UTM into geographic coordinates
    'Turned off checking for whether grid overflow different from grid underflow.
    '  Good to check this only when we are worried that grid values near the edge
    '  may not cover the extent of the interpolation area, like when we are
    '  interpolating climatic averages. I have planned to implement this in
    '  idw_ordinary. But it is not currently implemented.
    '7/16/2007 Added a function CheckWindowUnderflowAndOverFlow
    ' to check that if the extracted Values grid extends from ulx 3827000
    ' to lrx 5171000, in Northings it extends beyond the interp
    ' grid values from ulx 3654000 to lrx 4957000. Then we need to
    ' add
    '  missingvalue2 to those pixels outside the interp grids
    'summarystatstextfilename can be different from the interpolation
    'summary statistics file. This difference is meant to help when comparing
    'a smaller study area grid against the entire area grid and when you
    'want to calculate the summary statistics of pixels
    '2/17/2009 This routine will basically serve as a template for a general compareGridToStns
    'routine. I think this is the best way to handle problems. Solve problem in
    'the simplest case, then generalize.

    'This function allows for setting the interpaveragingflag (in idw_ordinary)
    Public Sub CompareGridToStns(ByVal missingvalue_from As Integer, ByVal missingvalue_to As Integer, _
                                 ByVal numstns As Integer, ByRef stnnames() As String, ByRef allstnsarray(,) As Double, _
                                 ByRef ValuesArray() As Double, _
                                 ByVal bkgrdfile As String, ByVal outputfile As String, ByRef stngridarray(,) As Double, _
                                 ByVal outputallstatsfile As String, ByVal appendtoexistingfile As Boolean, _
                                 Optional ByVal ulxgeo As Double = -9999, Optional ByVal ulygeo As Double = -9999, _
                                 Optional ByVal lrxgeo As Double = -9999, Optional ByVal lrygeo As Double = -9999, _
                                 Optional ByVal CorrectSpatialOverflow As Boolean = True, _
                                 Optional ByVal epsilon As Double = 10, _
                                 Optional ByVal dekad As Integer = 0, Optional ByVal month As Integer = 0, _
                                 Optional ByVal year As Integer = 0, _
                                 Optional ByVal minCrossValDist As Double = 0)
        ' Extracts the bkgrdfile grid value at each station and interpolates each station from the
        ' others. Writes value tables and two least-squares comparisons to outputfile and
        ' outputallstatsfile, then saves the kept stations as a point shapefile named after
        ' outputfile.
        ErrorMessage = ""

        Dim i As Integer, j As Integer, k As Integer
        Dim bkgrdheader As gisTypes.BilHeader

        ' Tries the Bil header first and falls back to the Flt header. An xdim of 0 from both ends
        ' the Sub with only ErrorMessage set.
        bkgrdheader = MapIO.ReadBil_HeaderFile(bkgrdfile)
        If bkgrdheader.xdim = 0 Then
            bkgrdheader = MapIO.ReadFlt_HeaderFile(bkgrdfile)
            If bkgrdheader.xdim = 0 Then
                ErrorMessage &= "GISFunctions Error: Could not read the Bil header file for " & bkgrdfile & vbCrLf
                Exit Sub
            End If
        End If

        Dim backgrdarray() As Short
        Dim backgrdarray4() As Single


        Dim backgrdarray8() As Integer
        ' Sized numstns + 1 so that stations use indexes 1 to numstns, matching the loops below.
        Dim stngridvalue(numstns) As Double
        ' Only nbits 8, 16, 32 and 33 are read, with 33 selecting the floating-point reader. Any
        ' other value reads nothing, so stngridvalue keeps its default zeros, which count as data
        ' unless zero lies in the missing range.
        If bkgrdheader.nbits = 8 Then
            ' Having all four corners at -9999, or a window collapsed to a single point, reads the
            ' whole grid. Any other corners read only that window.
            If ulxgeo = -9999 And ulygeo = -9999 And _
            lrxgeo = -9999 And lrygeo = -9999 Then
                MapIO.ReadByteBilImageTo1D_ShortArray(bkgrdfile, backgrdarray)
            ElseIf ulxgeo = lrxgeo And _
               ulygeo = lrygeo Then
                MapIO.ReadByteBilImageTo1D_ShortArray(bkgrdfile, backgrdarray)
            Else
                'Calculate the stats of the background grid FOR THE WINDOW ONLY
                WindowGrid.ReadSubWindowGeoCoordsByteToShort(bkgrdfile, backgrdarray, bkgrdheader, CorrectSpatialOverflow, ulxgeo, lrygeo, lrxgeo, ulygeo)
                ' A window read that returns Nothing replaces ErrorMessage rather than appending
                ' to it.
                If IsNothing(backgrdarray) = True Then
                    ErrorMessage = "There was an error. Probably the backgroundfile " & _
                    bkgrdfile & _
                    " is outside the spatial limits specified for this interpolation. The interpolation cannot proceed" & vbCrLf
                    Exit Sub
                End If
            End If
            Console.WriteLine("Byte image " & bkgrdfile & " read")

            'next, extract values of backgrdfile image for "Values" locations and  assign the
            'value to "Values" in gridtopoint_values
            ExtractStats.ExtractPointStats(allstnsarray, stngridvalue, backgrdarray, bkgrdheader, missingvalue_from, missingvalue_to)
        ElseIf bkgrdheader.nbits = 16 Then
            If ulxgeo = -9999 And ulygeo = -9999 And _
            lrxgeo = -9999 And lrygeo = -9999 Then
                MapIO.ReadBilImageTo1Darray(bkgrdfile, backgrdarray)
            ElseIf ulxgeo = lrxgeo And _
               ulygeo = lrygeo Then
                MapIO.ReadBilImageTo1Darray(bkgrdfile, backgrdarray)
            Else
                'Calculate the stats of the background grid FOR THE WINDOW ONLY
                WindowGrid.ReadSubWindowGeoCoords(bkgrdfile, backgrdarray, bkgrdheader, CorrectSpatialOverflow, ulxgeo, lrygeo, lrxgeo, ulygeo)
                If IsNothing(backgrdarray) = True Then
                    ErrorMessage = "There was an error. Probably the backgroundfile " & _
                   bkgrdfile & " is outside the spatial limits specified for this interpolation. The interpolation cannot proceed" & vbCrLf
                    Exit Sub
                End If
            End If
            Console.WriteLine("Short image " & bkgrdfile & " read")

            'next, extract values of backgrdfile image for "Values" locations and  assign the
            'value to "Values" in gridtopoint_values
            ExtractStats.ExtractPointStats(allstnsarray, stngridvalue, backgrdarray, bkgrdheader, _
                                           missingvalue_from, missingvalue_to)
        ElseIf bkgrdheader.nbits = 32 Then
            If ulxgeo = -9999 And ulygeo = -9999 And _
         lrxgeo = -9999 And lrygeo = -9999 Then
                MapIO.ReadBilImageTo1Darray(bkgrdfile, backgrdarray8)
            ElseIf ulxgeo = lrxgeo And _
               ulygeo = lrygeo Then
                MapIO.ReadBilImageTo1Darray(bkgrdfile, backgrdarray8)
            Else
                'Calculate the stats of the background grid FOR THE WINDOW ONLY
                WindowGrid.ReadSubWindowGeoCoords(bkgrdfile, backgrdarray8, bkgrdheader, CorrectSpatialOverflow, ulxgeo, lrygeo, lrxgeo, ulygeo)
                If IsNothing(backgrdarray8) = True Then
                    ErrorMessage = "There was an error. Probably the backgroundfile " & _
                   bkgrdfile & " is outside the spatial limits specified for this interpolation. The interpolation cannot proceed" & vbCrLf
                    Exit Sub
                End If
            End If

            Console.WriteLine("Integer image " & bkgrdfile & " read")
            'next, extract values of backgrdfile image for "Values" locations and  assign the
            'value to "Values" in gridtopoint_values
            ExtractStats.ExtractPointStats(allstnsarray, stngridvalue, backgrdarray8, bkgrdheader, _
                                           missingvalue_from, missingvalue_to)

        ElseIf bkgrdheader.nbits = 33 Then
            If ulxgeo = -9999 And ulygeo = -9999 And _
            lrxgeo = -9999 And lrygeo = -9999 Then
                MapIO.ReadFloatImageTo1D_FloatArray(bkgrdfile, backgrdarray4)
            ElseIf ulxgeo = lrxgeo And _
               ulygeo = lrygeo Then
                MapIO.ReadFloatImageTo1D_FloatArray(bkgrdfile, backgrdarray4)
            Else
                'Calculate the stats of the background grid FOR THE WINDOW ONLY
                WindowGrid.ReadSubWindowGeoCoords(bkgrdfile, backgrdarray4, bkgrdheader, CorrectSpatialOverflow, ulxgeo, lrygeo, lrxgeo, ulygeo)
                If IsNothing(backgrdarray4) = True Then
                    ErrorMessage = "There was an error. Probably the backgroundfile " & _
                   bkgrdfile & " is outside the spatial limits specified for this interpolation. The interpolation cannot proceed" & vbCrLf
                    Exit Sub
                End If
            End If
            Console.WriteLine("Floating point image " & bkgrdfile & " read")
            'next, extract values of backgrdfile image for "Values" locations and  assign the
            'value to "Values" in gridtopoint_values

            ExtractStats.ExtractPointStats(allstnsarray, stngridvalue, backgrdarray4, bkgrdheader, missingvalue_from, missingvalue_to)
        End If
        Console.WriteLine("Point stats extracted from " & bkgrdfile)


        Dim InterpAtStationValue() As Double
        Dim InterpWithoutStationValue() As Double
        Dim numpowerparameters As Integer
        numpowerparameters = 1
        Dim maxdistance As Integer
        maxdistance = 10
        Dim maxneighbors As Double
        maxneighbors = 500
        Dim xcoef As Double
        Dim ycoef As Double

        xcoef = 1
        ycoef = 2
        ' InterpAtStationValue is read by original station index below, so it must be indexed like
        ' ValuesArray.
        crossvalidation_idw_ordinary(InterpAtStationValue, InterpWithoutStationValue, bkgrdheader, numpowerparameters, _
                 maxdistance, maxneighbors, xcoef, ycoef, _
                 numstns, allstnsarray, ValuesArray, missingvalue_from, missingvalue_to, minCrossValDist)
        'CALCULATE ERROR TERMS FOR EACH STATION IN FOR LOOP
        Dim TrueNumStns As Integer
        TrueNumStns = 0


        'To calculate the statistics using PrintOutLSqValidationStats among others and PointstoSurfaceStats
        Dim TrueNumStns_array() As Integer 'Sorry about the confusion in names
        'but it seemed the most meaningful. Points to Stations. Sorry.
        Dim StnNames_array() As String
        Dim StngridwNames(,) As String

        Dim stattextheader As String
        Dim titleofst3 As String
        For i = 1 To numstns

            ' A station is kept only when neither its grid value nor its station value falls in
            ' the inclusive missing range. And binds tighter than OrElse, so each pair of tests
            ' forms one range check. With from = -9999 and to = -9990, a reading of -9995 drops
            ' the station.
            If stngridvalue(i) >= missingvalue_from And stngridvalue(i) <= missingvalue_to OrElse _
               ValuesArray(i) >= missingvalue_from And ValuesArray(i) <= missingvalue_to Then
            Else
                TrueNumStns = TrueNumStns + 1
                ReDim Preserve TrueNumStns_array(TrueNumStns)
                TrueNumStns_array(TrueNumStns) = i
                ' ReDim Preserve can only resize the last dimension, so the station index is kept
                ' last in stngridarray and StngridwNames. Row 1 holds the station value and row 2
                ' the grid value. Index 0 stays unused.
                ReDim Preserve stngridarray(2, TrueNumStns)
                stngridarray(1, TrueNumStns) = ValuesArray(i)
                stngridarray(2, TrueNumStns) = stngridvalue(i)

                ReDim Preserve StnNames_array(TrueNumStns)
                StnNames_array(TrueNumStns) = stnnames(i)

                ReDim Preserve StngridwNames(3, TrueNumStns)
                StngridwNames(1, TrueNumStns) = stnnames(i)
                StngridwNames(2, TrueNumStns) = stngridarray(1, TrueNumStns)
                StngridwNames(3, TrueNumStns) = stngridarray(2, TrueNumStns)

            End If
        Next i

        ' If no station passes, TrueNumStns_array, StnNames_array and StngridwNames stay Nothing,
        ' and stngridarray keeps whatever the caller passed in.
        Dim Values_AllTrueStns(,) As Double
        ' This array is sized once to its final size, so unlike stngridarray the station index can
        ' come first. Column 1 is longitude and column 2 latitude, as the output header names
        ' them.
        ReDim Values_AllTrueStns(TrueNumStns, 2)
        Dim val1_array() As Double
        Dim val2_array() As Double
        Dim interpatstn_array() As Double
        ReDim val1_array(TrueNumStns)
        ReDim val2_array(TrueNumStns)
        ReDim interpatstn_array(TrueNumStns)
        For k = 1 To TrueNumStns

            Values_AllTrueStns(k, 1) = allstnsarray(TrueNumStns_array(k), 1)
            Values_AllTrueStns(k, 2) = allstnsarray(TrueNumStns_array(k), 2)
            val1_array(k) = ValuesArray(TrueNumStns_array(k))
            val2_array(k) = stngridvalue(TrueNumStns_array(k))
            interpatstn_array(k) = InterpAtStationValue(TrueNumStns_array(k))
        Next k

        stattextheader = "Name, Long, Lat, StationValue, " & _
        "InterpAtStationValue, ExtractedValue"
        Statistics.PrintOutAllGeographicXandY_multiplevariables(StnNames_array, Values_AllTrueStns, val1_array, interpatstn_array, val2_array, _
                   stattextheader, TrueNumStns, _
                   outputfile, False, "")
        'third option for following is used so that it returns sumst3
        Dim sumst3() As Double

        ' sumst3 is refilled by each fit, so each print must come before the next fit. The first
        ' fit takes the station value as X and the grid value as Y; the second takes the
        ' at-station interpolation as X.
        Statistics.LeastSquaresSimpleLinear(TrueNumStns, val1_array, val2_array, sumst3, missingvalue_from, missingvalue_to)
        'When Outputfile is called outputallstatsfile, then everything is sent to one file
        titleofst3 = "Statistical analysis comparing Station Value (X) against Grid Value (Y) for " _
        & outputfile
        Statistics.PrintOutLSqValidationStats(sumst3, outputfile, titleofst3, True, True)
        Statistics.LeastSquaresSimpleLinear(TrueNumStns, interpatstn_array, val2_array, sumst3, missingvalue_from, missingvalue_to)
        'When Outputfile is called outputallstatsfile, then everything is sent to one file
        titleofst3 = "Comparison statistics for At-Station Interpolated Pixel Value (X) against Grid Value (Y)"
        Statistics.PrintOutLSqValidationStats(sumst3, outputfile, titleofst3, True, True)

        stattextheader = "Name, Filename, Long, Lat, StationValue, " & _
       "InterpAtStationValue, ExtractedValue"

        ' This copy goes to outputallstatsfile, appended when appendtoexistingfile is True. It
        ' passes the background file name without extension to match the Filename column, which
        ' the first table lacks.
        Statistics.PrintOutAllGeographicXandY_multiplevariables(StnNames_array, Values_AllTrueStns, val1_array, interpatstn_array, val2_array, _
                   stattextheader, TrueNumStns, _
                   outputallstatsfile, appendtoexistingfile, System.IO.Path.GetFileNameWithoutExtension(bkgrdfile))

        'size output array
        Dim numstnswithdata_from_vb1 As Integer
        numstnswithdata_from_vb1 = 0
        ' This pass repeats the filter of the station loop above, so the count equals TrueNumStns
        ' when ValuesArray's upper bound equals numstns. ValuesArray must not run past numstns,
        ' because stngridvalue is sized by numstns.
        For i = 1 To ValuesArray.GetUpperBound(0)
            If Not (ValuesArray(i) >= missingvalue_from And ValuesArray(i) <= missingvalue_to) And _
            Not (stngridvalue(i) >= missingvalue_from And stngridvalue(i) <= missingvalue_to) Then
                numstnswithdata_from_vb1 = numstnswithdata_from_vb1 + 1
            End If
        Next i

        Dim xyz_array_for_mapset(,) As Double
        ReDim xyz_array_for_mapset(numstnswithdata_from_vb1, 3)
        j = 0
        For i = 1 To ValuesArray.GetUpperBound(0)
            If Not (ValuesArray(i) >= missingvalue_from And ValuesArray(i) <= missingvalue_to) And _
            Not (stngridvalue(i) >= missingvalue_from And stngridvalue(i) <= missingvalue_to) Then
                j = j + 1
                xyz_array_for_mapset(j, 1) = allstnsarray(i, 1)
                xyz_array_for_mapset(j, 2) = allstnsarray(i, 2)
                xyz_array_for_mapset(j, 3) = ValuesArray(i)
            End If
        Next i

        Dim StnVarWStngridvalue_ColRowNames(3) As String
        StnVarWStngridvalue_ColRowNames(1) = "Name"
        StnVarWStngridvalue_ColRowNames(2) = "Station"
        StnVarWStngridvalue_ColRowNames(3) = "Grid"
        Dim MapSet As gisTypes.VectorMapSet
        MapIO.xyz_to_mapset(xyz_array_for_mapset, MapSet)
        ' Row k of this table and point k of the mapset come from the same filtered station order,
        ' which keeps attributes lined up with features. The numbers in StngridwNames were turned
        ' to text when they were stored.
        MapSet.MapDataTable = _
            MapIO.ReadDataTables.ReadColRowArrayToDataTable(StngridwNames, StnVarWStngridvalue_ColRowNames, False)

        'Another problem that need not be replicated in this code. Everytime we
        'do a Shapefiles.ReadShapefile, it gets MapSet.MapUL and MapSet.MapLR from
        'the shapefile even if this information is not available.
        'It is available in shapefiles if the shapefile for example is written
        'with writeshapefile which specifies the coordinate boundaries of the rectangle.
        'Below this is done by doing it by hand
        'I need a function to test whether this is the first coordinate read by
        'readshapefile. If it is not, then simply stop reading the file. Use
        '"numfeatures" as a label for this.


        Dim ULbound As gisTypes.MapPoint
        Dim LRbound As gisTypes.MapPoint
        ' UL takes the smallest X and largest Y, and LR the largest X and smallest Y. Each bound
        ' therefore starts at the opposite extreme so that the first point replaces it. With no
        ' features the bounds stay at these extremes.
        ULbound.X = Double.MaxValue
        ULbound.Y = Double.MinValue
        LRbound.X = Double.MinValue
        LRbound.Y = Double.MaxValue

        ' Vertex j is read as feature j's point, which treats every feature as a single station
        ' point.
        For j = 1 To MapSet.NumFeatures
            If MapSet.FeatureVertices(1, j) < ULbound.X Then
                ULbound.X = MapSet.FeatureVertices(1, j)
            End If
            If MapSet.FeatureVertices(2, j) > ULbound.Y Then
                ULbound.Y = MapSet.FeatureVertices(2, j)
            End If
            If MapSet.FeatureVertices(1, j) > LRbound.X Then
                LRbound.X = MapSet.FeatureVertices(1, j)
            End If
            If MapSet.FeatureVertices(2, j) < LRbound.Y Then
                LRbound.Y = MapSet.FeatureVertices(2, j)
            End If
        Next j
        MapSet.MapUL.X = ULbound.X
        MapSet.MapUL.Y = ULbound.Y
        MapSet.MapLR.X = LRbound.X
        MapSet.MapLR.Y = LRbound.Y

        ' Each point is written as one part starting at vertex offset 0, with zero M and Z ranges.
        ' These arrays are sized to NumFeatures with slot 0 unused.
        ReDim MapSet.FeatureMmax(MapSet.NumFeatures)
        ReDim MapSet.FeatureMmin(MapSet.NumFeatures)
        ReDim MapSet.FeatureZmax(MapSet.NumFeatures)
        ReDim MapSet.FeatureZmin(MapSet.NumFeatures)
        ReDim MapSet.featureNumberOfSubFeatures(MapSet.NumFeatures)
        ReDim MapSet.featureSubFeatureIndex(MapSet.NumFeatures, 1)
        ReDim MapSet.featureSubFeatureNumVertices(MapSet.NumFeatures, 1)
        For i = 1 To MapSet.NumFeatures
            MapSet.FeatureMmax(i) = 0
            MapSet.FeatureMmin(i) = 0
            MapSet.FeatureZmax(i) = 0
            MapSet.FeatureZmin(i) = 0
            MapSet.featureNumberOfSubFeatures(i) = 1
            MapSet.featureSubFeatureIndex(i, 1) = 0
            MapSet.featureSubFeatureNumVertices(i, 1) = MapSet.featureNumberOfVertices(i)

        Next

        'to be done only when version of function compares two variables
        'and their error terms
        'Include region name data in this
        MapSet.MapFileName = Left(outputfile, Len(outputfile) - 4) & ".shp"
        MapIO.WriteShapefile(MapSet, MapSet.MapFileName)
        ' This is reached only when nothing exited early, so an empty ErrorMessage means the run
        ' finished. Each early exit leaves its message in place.
        ErrorMessage = ""
    End Sub

#End Region

End Class
