' Computes experimental variograms from station data and solves point or block kriging systems
' from a variogram model. Station coordinates are passed as 2D arrays with rows from 1, x in
' column 1 and y in column 2. Distance matrices and variogram tables also start at row 1, and
' class bounds start at index 0. The variogram path runs from reading the stations through
' CalculateDistances, CalcMinMaxDist, EqualClassIntervals and CalculateExperimentalVariogram to
' WriteExperimentalVariogram. The kriging path builds the station matrix A and the target vector b
' from CalculateModelSemiVariance, solves them in CalculateKrigingWeights and forms the weighted
' sum in CalculateKrigingSolution; every member is Shared and keeps no state between calls.
Imports System.IO
Imports gisfunctions.gisTypes

Public Class GeoStatistics

    ''' <summary>
    ''' Returns numclasses+1 bounds. Element 0 stays 0 and element i is i*maxDist/numclasses, so
    ''' class i spans (bounds(i-1), bounds(i)]. For example, maxDist 100 with 4 classes gives 0, 25,
    ''' 50, 75, 100. A maxDist of 0 leaves every bound at 0, and every distance class downstream is
    ''' then empty.
    ''' </summary>
    Public Shared Function EqualClassIntervals(ByVal maxDist As Double, ByVal numclasses As Integer) As Double()
        Dim rvals(numclasses) As Double
        Dim i As Integer

        If maxDist <> 0 Then
            For i = 1 To numclasses
                rvals(i) = i * maxDist / numclasses
            Next
        End If
        Return rvals

    End Function
    ''' <summary>
    ''' With isLatLong set, gives the great-circle distance by the spherical law of cosines, with x
    ''' as longitude and y as latitude in degrees; 0.017453292519943295 converts degrees to radians.
    ''' Otherwise it gives the plain Euclidean distance in the input units. Example: (0,0) to (90,0)
    ''' gives a cosine term of 0 and Acos(0) = π/2, which times 6370.997 is about 10007.5; planar
    ''' (0,0) to (3,4) gives 5.
    ''' </summary>
    Public Shared Function CalculateDistance(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, _
                                             ByVal isLatLong As Boolean) As Double
        Dim dist, temp2 As Double
        If isLatLong Then
            temp2 = Math.Sin(y1 * 0.017453292519943295) * Math.Sin(y2 * 0.017453292519943295) + Math.Cos(y1 * 0.017453292519943295) * Math.Cos(y2 * 0.017453292519943295) * Math.Cos((x2 - x1) * 0.017453292519943295)
            ' Rounding can push the cosine slightly above 1 for identical or very close points,
            ' and Acos of anything over 1 returns NaN, so the clamp yields a distance of 0
            ' instead.
            If temp2 > 1 Then temp2 = 1
            dist = Math.Acos(temp2) * 6370.997
        Else
            dist = (x1 - x2) ^ 2 + (y1 - y2) ^ 2
            dist = dist ^ 0.5
        End If
        Return dist
    End Function
    ''' <summary>
    ''' Reads station rows 1 to the upper bound of xyzarray; row and column 0 of the result stay 0.
    ''' Both triangles are filled, so the matrix is symmetric with a zero or near-zero diagonal, at
    ''' a cost of n² distance evaluations.
    ''' </summary>
    Public Shared Function CalculateDistances(ByVal xyzarray(,) As Double, ByVal IsLatLong As Boolean) As Double(,)
        'returns matrix with distances between stations
        Dim x1, y1, x2, y2, temp2 As Double
        Dim numstations As Integer
        Dim rowcode, colcode As Integer
        numstations = xyzarray.GetUpperBound(0)
        Dim rvals(numstations, numstations) As Double
        If IsLatLong Then
            For rowcode = 1 To numstations
                For colcode = 1 To numstations
                    x1 = xyzarray(rowcode, 1)
                    y1 = xyzarray(rowcode, 2)
                    x2 = xyzarray(colcode, 1)
                    y2 = xyzarray(colcode, 2)
                    temp2 = Math.Sin(y1 * 0.017453292519943295) * Math.Sin(y2 * 0.017453292519943295) + Math.Cos(y1 * 0.017453292519943295) * Math.Cos(y2 * 0.017453292519943295) * Math.Cos((x2 - x1) * 0.017453292519943295)
                    If temp2 > 1 Then temp2 = 1
                    rvals(rowcode, colcode) = Math.Acos(temp2) * 6370.997
                Next
            Next
        Else
            For rowcode = 1 To numstations
                For colcode = 1 To numstations
                    rvals(rowcode, colcode) = (xyzarray(rowcode, 1) - xyzarray(colcode, 1)) ^ 2 + (xyzarray(rowcode, 2) - xyzarray(colcode, 2)) ^ 2
                    rvals(rowcode, colcode) = rvals(rowcode, colcode) ^ 0.5
                Next
            Next
        End If

        Return rvals
    End Function
    ''' <summary>
    ''' Same as the overload above, except that in the lat-long branch a pair whose valueflag
    ''' entries differ gets -1 instead of a distance. valueflag must be indexable from 1 to the
    ''' station count. The variogram overload that takes valueflag drops those -1 pairs.
    ''' </summary>
    Public Shared Function CalculateDistances(ByVal xyzarray(,) As Double, ByVal valueflag As String(), ByVal IsLatLong As Boolean) As Double(,)
        'returns matrix with distances between stations
        Dim x1, y1, x2, y2, temp2 As Double
        Dim numstations As Integer
        Dim rowcode, colcode As Integer
        numstations = xyzarray.GetUpperBound(0)
        Dim rvals(numstations, numstations) As Double
        If IsLatLong Then
            For rowcode = 1 To numstations
                For colcode = 1 To numstations
                    If valueflag(rowcode) = valueflag(colcode) Then
                        x1 = xyzarray(rowcode, 1)
                        y1 = xyzarray(rowcode, 2)
                        x2 = xyzarray(colcode, 1)
                        y2 = xyzarray(colcode, 2)
                        temp2 = Math.Sin(y1 * 0.017453292519943295) * Math.Sin(y2 * 0.017453292519943295) + Math.Cos(y1 * 0.017453292519943295) * Math.Cos(y2 * 0.017453292519943295) * Math.Cos((x2 - x1) * 0.017453292519943295)
                        If temp2 > 1 Then temp2 = 1
                        rvals(rowcode, colcode) = Math.Acos(temp2) * 6370.997
                    Else
                        rvals(rowcode, colcode) = -1
                    End If
                Next
            Next
        Else
            ' The planar branch does not read valueflag, so every pair gets a real distance here.
            For rowcode = 1 To numstations
                For colcode = 1 To numstations
                    rvals(rowcode, colcode) = (xyzarray(rowcode, 1) - xyzarray(colcode, 1)) ^ 2 + (xyzarray(rowcode, 2) - xyzarray(colcode, 2)) ^ 2
                    rvals(rowcode, colcode) = rvals(rowcode, colcode) ^ 0.5
                Next
            Next
        End If

        Return rvals
    End Function

    ''' <summary>
    ''' For each class i from 1 to numclasses, gathers every station pair i&lt;j whose distance lies
    ''' in (classes(i-1), classes(i)]. Row i gets the variance of the value differences in column 1,
    ''' the mean pair distance in column 2 and the pair count in column 3; row 0 is unused. Pairs at
    ''' distance exactly 0 fall in no class, because the lower bound is exclusive.
    ''' </summary>
    Public Shared Function CalculateExperimentalVariogram(ByVal values() As Double, ByVal Distances(,) As Double, ByVal classes() As Double) As Double(,)
        Dim idist, jdist, iclass, numclasses, numstns As Integer
        Dim SumDist, SumValSquared, sumvalues As Double
        Dim numsumd As Integer
        ' numclasses is the upper bound of classes, so a bounds array that EqualClassIntervals
        ' built for n classes yields n rows here.
        numclasses = classes.GetUpperBound(0)
        numstns = Distances.GetUpperBound(0)
        'variogram values saved in col1=value, col2=distance, col3=number of station pairs involved
        Dim rvals(numclasses, 3) As Double
        For iclass = 0 To numclasses - 1
            If numclasses > 0 Then
                SumDist = 0
                SumValSquared = 0
                sumvalues = 0
                numsumd = 0
                For idist = 1 To numstns
                    ' Starting jdist at idist+1 visits each unordered pair once in the upper
                    ' triangle, so the idist<>jdist test below always holds.
                    For jdist = idist + 1 To numstns
                        If idist <> jdist AndAlso Distances(idist, jdist) > classes(iclass) And Distances(idist, jdist) <= classes(iclass + 1) Then
                            SumDist = SumDist + Distances(idist, jdist)
                            SumValSquared = SumValSquared + (values(idist) - values(jdist)) ^ 2
                            sumvalues = sumvalues + (values(idist) - values(jdist))
                            numsumd = numsumd + 1
                        End If
                    Next
                Next
                ' (Σd² − (Σd)²/n)/n is the population variance of the differences d, not their
                ' mean square; for example, differences 2 and 4 give (20 − 36/2)/2 = 1. For an
                ' empty class n is 0, and the Double division then yields NaN in columns 1 and 2
                ' while column 3 holds 0.
                rvals(iclass + 1, 1) = (SumValSquared - sumvalues ^ 2 / numsumd) / numsumd 'value
                rvals(iclass + 1, 2) = SumDist / numsumd
                rvals(iclass + 1, 3) = numsumd
            End If
        Next
        Return rvals
    End Function
    ''' <summary>
    ''' Identical to the overload above, except that pairs carrying the -1 marker from the flagged
    ''' CalculateDistances overload are left out, so only pairs with matching flags contribute. The
    ''' valueflag argument itself is not read here.
    ''' </summary>
    Public Shared Function CalculateExperimentalVariogram(ByVal values() As Double, ByVal valueflag() As String, ByVal Distances(,) As Double, _
                                                          ByVal classes() As Double) As Double(,)
        Dim idist, jdist, iclass, numclasses, numstns As Integer
        Dim SumDist, SumValSquared, sumvalues As Double
        Dim numsumd As Integer
        numclasses = classes.GetUpperBound(0)
        numstns = Distances.GetUpperBound(0)
        'variogram values saved in col1=value, col2=distance, col3=number of station pairs involved
        Dim rvals(numclasses, 3) As Double
        For iclass = 0 To numclasses - 1
            If numclasses > 0 Then
                SumDist = 0
                sumvalues = 0
                SumValSquared = 0
                numsumd = 0
                For idist = 1 To numstns
                    For jdist = idist + 1 To numstns
                        If idist <> jdist And Distances(idist, jdist) <> -1 AndAlso Distances(idist, jdist) > classes(iclass) And Distances(idist, jdist) <= classes(iclass + 1) Then
                            SumDist = SumDist + Distances(idist, jdist)
                            SumValSquared = SumValSquared + (values(idist) - values(jdist)) ^ 2
                            sumvalues = sumvalues + (values(idist) - values(jdist))
                            numsumd = numsumd + 1
                        End If
                    Next
                Next
                'mean squared differences per interval
                rvals(iclass + 1, 1) = (SumValSquared - sumvalues ^ 2 / numsumd) / numsumd 'value
                'av distance
                rvals(iclass + 1, 2) = SumDist / numsumd
                'num distance/value pairs
                rvals(iclass + 1, 3) = numsumd
            End If
        Next
        Return rvals
    End Function
    ''' <summary>
    ''' Scans the upper triangle of a distance matrix that starts at row 1 and returns {0, minimum,
    ''' maximum}. Element 0 is a placeholder, so callers read indexes 1 and 2. With fewer than two
    ''' stations the loops are skipped and the starting values 1E+301 and -1E+300 are returned
    ''' unchanged.
    ''' </summary>
    Public Shared Function CalcMinMaxDist(ByVal distances(,) As Double) As Double()
        Dim mindist As Double = 1.0E+301
        Dim maxdist As Double = -1.0E+300
        Dim numstns, i, j As Integer
        numstns = distances.GetUpperBound(0)


        If numstns > 1 Then
            For i = 1 To numstns
                For j = i + 1 To numstns
                    If distances(i, j) > maxdist Then maxdist = distances(i, j)
                    If distances(i, j) < mindist Then mindist = distances(i, j)
                Next
            Next
        End If

        Return New Double() {0, mindist, maxdist}
    End Function
    ''' <summary>
    ''' Creates or overwrites outfile and writes each variogram row from 1 upward as value, distance
    ''' and pair count. The fields are separated by the list separator from ProgrammingUtilities
    ''' plus a space. Closing the StreamWriter also closes the FileStream beneath it.
    ''' </summary>
    Public Shared Sub WriteExperimentalVariogram(ByVal variogram(,) As Double, ByVal outfile As String)
        Dim delim As String = ProgrammingUtilities.GetRegionListSeparator & " "
        Dim rowcode, numrows As Integer
        Dim fs As New FileStream(outfile, FileMode.Create)
        Dim aSWr As New StreamWriter(fs)
        numrows = variogram.GetUpperBound(0)
        aSWr.WriteLine("Value, Distance")
        For rowcode = 1 To numrows
            aSWr.WriteLine(CStr(variogram(rowcode, 1)) & delim & CStr(variogram(rowcode, 2)) & delim & CStr(variogram(rowcode, 3)))
        Next
        aSWr.Close()
    End Sub
    ''' <summary>
    ''' Writes a header, then each row as distance, value and pair count, which is a different
    ''' column order from the file overload. aSWr is left open, so the caller owns the writer and
    ''' must close it.
    ''' </summary>
    Public Shared Sub WriteExperimentalVariogram(ByVal variogram(,) As Double, ByVal aSWr As StreamWriter)
        'doesn't close file, so that you can write multiple variograms to the same file
        Dim delim As String = ProgrammingUtilities.GetRegionListSeparator & " "
        Dim rowcode, numrows As Integer
        numrows = variogram.GetUpperBound(0)
        aSWr.WriteLine("Distance, ValueSquared, NumValues")
        For rowcode = 1 To numrows
            aSWr.WriteLine(CStr(variogram(rowcode, 2)) & delim & CStr(variogram(rowcode, 1)) & delim & CStr(variogram(rowcode, 3)))
        Next
    End Sub

    ''' <summary>
    ''' Reads the station file, builds the distance matrix, splits (0, maxdist] into numclasses
    ''' equal classes, computes the variogram and writes it after three preamble lines: source name,
    ''' minimum distance and maximum distance. Returns the output path. If no station rows are read,
    ''' the function result is never assigned, Nothing is returned and no file is written.
    ''' </summary>
    Public Shared Function CalcAndWriteExperimentalVariogram(ByVal stationfile As String, ByVal delimiter As String, ByVal missingvalue As Integer, _
                                                            ByVal IsLatLong As Boolean, Optional ByVal outfile As String = "", _
                                                            Optional ByVal numclasses As Integer = 10, _
                                                            Optional ByVal maxdist As Double = 0) As String
        'experimental variogram written into rows with columns Value, number of stations and Distance
        'returns the name of the outputfile
        Dim xyzarray(,) As Double
        Dim values() As Double
        Dim distances(,) As Double
        Dim minmaxdist() As Double
        Dim classes() As Double
        Dim variogram(,) As Double
        Dim directory As String
        ' With no outfile given, the output goes into the station file's folder, named after it
        ' with the suffix _variogram.csv; for example, stations.txt becomes
        ' stations_variogram.csv.
        If outfile = "" Then
            directory = Path.GetDirectoryName(stationfile)
            If Not directory.EndsWith("\") Then directory = directory + "\"
            outfile = directory & Path.GetFileNameWithoutExtension(stationfile) + "_variogram.csv"
        End If

        ' read_xyz receives xyzarray and values to fill. The checks below treat a Nothing array,
        ' or one with no row beyond 0, as no data.
        MapIO.read_xyz(xyzarray, values, stationfile, delimiter, missingvalue, Nothing)
        If Not IsNothing(xyzarray) Then
            If xyzarray.GetUpperBound(0) > 0 Then
                distances = CalculateDistances(xyzarray, IsLatLong)
                minmaxdist = CalcMinMaxDist(distances)
                ' A maxdist of 0 means the largest observed pair distance is used, so the classes
                ' span the observed range.
                If maxdist = 0 Then maxdist = minmaxdist(2)
                classes = EqualClassIntervals(maxdist, numclasses)
                variogram = CalculateExperimentalVariogram(values, distances, classes)
                Dim fs As New FileStream(outfile, FileMode.Create)
                Dim aSWr As New StreamWriter(fs)
                    aSWr.WriteLine("Variogram for " & stationfile)
                    aSWr.WriteLine("Minimum Distance: " & minmaxdist(1))
                    aSWr.WriteLine("Maximum Distance: " & minmaxdist(2))
                    ' The preamble is written before the table, and the writer is closed here
                    ' because WriteExperimentalVariogram leaves it open.
                    WriteExperimentalVariogram(variogram, aSWr)
                aSWr.Close()
                CalcAndWriteExperimentalVariogram = outfile
            End If
        End If

    End Function
    ''' <summary>
    ''' Same pipeline as CalcAndWriteExperimentalVariogram, but it returns the variogram table
    ''' instead of writing it. With FactorCol 0 the values come from read_xyz. Otherwise
    ''' read_xy_multi_z reads coordinates plus value columns, and the values are taken from column
    ''' FactorCol of those.
    ''' </summary>
    Public Shared Function CalcExperimentalVariogramIntoArray(ByVal stationfile As String, ByVal delimiter As String, ByVal missingvalue As Integer, _
                                                            ByVal IsLatLong As Boolean, Optional ByVal outfile As String = "", _
                                                            Optional ByVal numclasses As Integer = 10, _
                                                            Optional ByVal maxdist As Double = 0, _
                                                            Optional ByVal FactorCol As Integer = 0, _
                                                            Optional ByVal NumHeaderRows As Integer = 1, _
                                                            Optional ByVal stncolnum As Integer = 0) As Double(,)
    'experimental variogram written into rows with columns Value, number of stations and Distance
        Dim xyzarray(,) As Double
        Dim values() As Double
        Dim distances(,) As Double
        Dim minmaxdist() As Double
        Dim classes() As Double
        Dim factors(,) As Double
        Dim factornames(,) As String

        Dim directory As String
        If outfile = "" Then
            directory = Path.GetDirectoryName(stationfile)
            If Not directory.EndsWith("\") Then directory = directory + "\"
            outfile = directory & Path.GetFileNameWithoutExtension(stationfile) + "_variogram.csv"
        End If
        If FactorCol = 0 Then
            MapIO.read_xyz(xyzarray, values, stationfile, delimiter, missingvalue, Nothing)
            If Not IsNothing(xyzarray) Then
                If xyzarray.GetUpperBound(0) > 0 Then
                    distances = CalculateDistances(xyzarray, IsLatLong)
                End If
            End If
        Else
            ' Only whether any header rows exist is passed on, so a count of 3 is treated the same
            ' as 1.
            Dim NumFactorHeaders As Boolean
            If NumHeaderRows = 0 Then
                NumFactorHeaders = False
            Else
                NumFactorHeaders = True
            End If

            Dim numrows As Integer
            Dim NumFactorCols As Integer = 2
            MapIO.read_xy_multi_z(xyzarray, factors, stationfile, NumFactorHeaders, NumFactorCols, numrows, delimiter, missingvalue, False, factornames, stncolnum, "")
            ' The values are the factor column FactorCol of the z columns read.
            ReDim values(xyzarray.GetUpperBound(0))
            For i As Integer = 1 To values.GetUpperBound(0)
                values(i) = factors(i, FactorCol)
            Next
            distances = CalculateDistances(xyzarray, IsLatLong)
        End If
        ' In this shared tail, maxdist 0 again means the farthest pair is used, and the result has
        ' one row per class, laid out as in CalculateExperimentalVariogram.
        minmaxdist = CalcMinMaxDist(distances)
        If maxdist = 0 Then maxdist = minmaxdist(2)
        classes = EqualClassIntervals(maxdist, numclasses)
        Return CalculateExperimentalVariogram(values, distances, classes)
    End Function
    ''' <summary>
    ''' Returns nugget + w·(sill − nugget), where w is the model's shape at Dist. For the bounded
    ''' models w rises from 0 at Dist 0 to 1 at or beyond range, so the result runs from nugget to
    ''' sill. A negative Dist, or a model not listed, leaves w at 0 and returns the nugget. Example,
    ''' spherical with range 10, nugget 0 and sill 2 at Dist 5: w = 0.75 − 0.0625 = 0.6875, so the
    ''' result is 1.375.
    ''' </summary>
    Public Shared Function CalculateModelSemiVariance(ByVal variogrammodel As VariogramModel, ByVal Dist As Double, _
                                                  ByVal range As Double, ByVal nugget As Double, ByVal sill As Double) As Double
        Dim weight As Double
        Select Case variogrammodel
            Case gisTypes.VariogramModel.Nugget
                If Dist = 0 Then
                    weight = 0
                ElseIf Dist > 0 Then
                    weight = 1
                End If
            Case gisTypes.VariogramModel.Spherical
                If Dist >= 0 And Dist <= range Then
                    weight = 3 * Dist / (2 * range) - 0.5 * (Dist / range) ^ 3
                ElseIf Dist > range Then
                    weight = 1
                End If
            Case gisTypes.VariogramModel.Exponential
                If Dist >= 0 Then
                    ' Exponential and Gaussian only approach 1, so they reach the sill
                    ' asymptotically, and range acts as a scale length rather than the distance
                    ' where the sill is reached.
                    weight = 1 - Math.Exp(-1 * Dist / range)
                End If
            Case gisTypes.VariogramModel.Linear
                If Dist >= 0 Then
                    ' Linear is unbounded: w equals Dist, so the result rises by (sill − nugget)
                    ' per distance unit and range is ignored.
                    weight = Dist
                End If
            Case gisTypes.VariogramModel.LinearWithSill
                If Dist >= 0 And Dist <= range Then
                    weight = Dist / range
                ElseIf Dist > range Then
                    weight = 1
                End If
            Case gisTypes.VariogramModel.Circular
                If Dist >= 0 And Dist <= range Then
                    ' At Dist = range the square-root term is 0 and Asin(1) = π/2, so w is 1 and
                    ' the curve meets the sill without a jump.
                    weight = 2 * Dist / (Math.PI * range) * Math.Sqrt(1 - (Dist / range) ^ 2) + 2 / Math.PI * Math.Asin(Dist / range)
                ElseIf Dist > range Then
                    weight = 1
                End If
            Case gisTypes.VariogramModel.Pentaspherical
                If Dist >= 0 And Dist <= range Then
                    weight = 15 * Dist / (8 * range) - 1.25 * (Dist / range) ^ 3 + 0.375 * (Dist / range) ^ 5
                ElseIf Dist > range Then
                    weight = 1
                End If
            Case gisTypes.VariogramModel.Gaussian
                If Dist >= 0 Then
                    weight = 1 - Math.Exp(-1 * (Dist / range) ^ 2)
                End If
            Case gisTypes.VariogramModel.Logarithmic
                If Dist = 0 Then
                    weight = 0
                ElseIf Dist > 0 Then
                    ' Logarithmic uses range as an offset inside ln(Dist + range), and the result
                    ' is not limited to 1.
                    weight = Math.Log(Dist + range)
                End If
            Case gisTypes.VariogramModel.Power
                ' Power uses range as the exponent and accepts it only in (0, 2]; outside that
                ' range w stays 0 and the nugget is returned.
                If Dist >= 0 And (range > 0 And range <= 2) Then
                    weight = Dist ^ range
                End If
            Case gisTypes.VariogramModel.Periodic
                If Dist >= 0 Then
                    ' Periodic w oscillates between 0 and 2, falling back to the nugget at each
                    ' whole multiple of range.
                    weight = 1 - Math.Cos(2 * Math.PI * Dist / range)
                End If
        End Select

        Return nugget + weight * (sill - nugget)

    End Function

    ''' <summary>
    ''' Builds the kriging matrix A of model semivariances between every pair of stations. It always
    ''' uses great-circle distances, so station columns 1 and 2 must hold longitude and latitude in
    ''' degrees. Simple kriging gives an n×n matrix. Ordinary kriging adds row and column n+1 of
    ''' ones with 0 in the corner, which forces the weights to sum to 1. For two stations the
    ''' ordinary matrix is [γ11 γ12 1; γ21 γ22 1; 1 1 0].
    ''' </summary>
    Public Shared Function CalculateStationsSemiVarianceMatrix(ByVal usedstationsarray(,) As Double, ByVal variogrammodel As VariogramModel, _
                                                         ByVal Range As Double, ByVal Nugget As Double, ByVal Sill As Double, _
                                                         ByVal krigingtype As KrigingType) As Double(,)
        'calculates the left hand matrix A containing weights between all pairs of interpolation stations for different krigingtypes
        Dim numstns, stncode1, stncode2 As Integer
        Dim MatrixSize As Integer
        numstns = usedstationsarray.GetUpperBound(0)
        Dim rvals(,) As Double
        Dim stationdists(,) As Double
        If krigingtype = KrigingType.SimpleKriging Then
            MatrixSize = numstns
            ReDim rvals(MatrixSize, MatrixSize)
            ReDim stationdists(MatrixSize, MatrixSize)
        ElseIf krigingtype = KrigingType.OrdinaryKriging Then
            MatrixSize = numstns + 1
            ReDim rvals(MatrixSize, MatrixSize)
            ReDim stationdists(MatrixSize, MatrixSize)
        End If

        stationdists = CalculateDistances(usedstationsarray, True)
        For stncode1 = 1 To numstns
            For stncode2 = 1 To numstns
                If stncode1 = stncode2 Then
                    ' Forcing the diagonal to exactly 0 removes any rounding residue, so each
                    ' diagonal entry is the model value at distance 0, which is the nugget for
                    ' every listed model.
                    stationdists(stncode1, stncode2) = 0
                End If
                rvals(stncode1, stncode2) = CalculateModelSemiVariance(variogrammodel, stationdists(stncode1, stncode2), Range, Nugget, Sill)
            Next
        Next
        If krigingtype = KrigingType.OrdinaryKriging Then
            For stncode1 = 1 To numstns
                rvals(numstns + 1, stncode1) = 1
                rvals(stncode1, numstns + 1) = 1
            Next
            rvals(numstns + 1, numstns + 1) = 0
        End If
        Return rvals
    End Function


    ''' <summary>
    ''' Block version of the right-hand vector b. It lays a BlockKrigNumXsamples ×
    ''' BlockKrigNumYsamples grid of cell centres over a square of side KrigingBlockSize centred on
    ''' the target, then averages each station's model semivariance over all grid points. Results go
    ''' in row 1, columns 1..n, plus column n+1 for ordinary kriging, which is the layout
    ''' CalculateKrigingSolution reads back.
    ''' </summary>
    Public Shared Function CalculateInterpBlockSemiVarianceVector(ByVal longitude As Double, ByVal latitude As Double, _
                                                    ByVal usedstationsarray(,) As Double, ByVal krigingtype As KrigingType, _
                                                    ByVal KrigingBlockSize As Double, ByVal variogrammodel As VariogramModel, _
                                                    ByVal Range As Double, ByVal Nugget As Double, ByVal Sill As Double, _
                                                    ByVal BlockKrigNumXsamples As Integer, ByVal BlockKrigNumYsamples As Integer) As Double(,)

        'calculates the right column of the weights matrix b  containing semivariance between each station and the interpolation points 
        'Picks out sample points in the block to approximate weight underneath block kriging, returning average semivariance between stations and those points
        Dim xcode, ycode, stncode, numsamplepts As Integer
        Dim numstns As Integer
        numsamplepts = BlockKrigNumXsamples * BlockKrigNumYsamples
        Dim samplepoints(numsamplepts, 2) As Double

        Dim firstX, firstY, currX, currY, StepX, Stepy, pointdist As Double
        ' firstX is the block's west edge and firstY its north edge, so y steps downward. For
        ' example, size 1 at (10, 20) with 2×2 samples gives x values 9.75 and 10.25 and y values
        ' 20.25 and 19.75. The size is added directly to longitude and latitude, so it is in
        ' degrees.
        firstX = longitude - KrigingBlockSize / 2
        firstY = latitude + KrigingBlockSize / 2
        StepX = KrigingBlockSize / BlockKrigNumXsamples
        Stepy = KrigingBlockSize / BlockKrigNumYsamples
        For xcode = 1 To BlockKrigNumXsamples
            currX = firstX + (xcode - 1) * StepX + StepX / 2
            For ycode = 1 To BlockKrigNumYsamples
                currY = firstY - (ycode - 1) * Stepy - Stepy / 2
                ' Sample points are numbered 1..numsamplepts one x column at a time, at index
                ' (xcode−1)·NumY + ycode; row 0 is unused.
                samplepoints((xcode - 1) * BlockKrigNumYsamples + ycode, 1) = currX
                samplepoints((xcode - 1) * BlockKrigNumYsamples + ycode, 2) = currY
            Next
        Next

        Dim rvals(,) As Double
        numstns = usedstationsarray.GetUpperBound(0)
        If krigingtype = KrigingType.SimpleKriging Then
            ReDim rvals(1, numstns)
        ElseIf krigingtype = KrigingType.OrdinaryKriging Then
            ReDim rvals(1, numstns + 1)
        End If
        For stncode = 1 To numstns
            rvals(1, stncode) = 0.0
            For xcode = 1 To numsamplepts
                ' Uses the great-circle formula, which matches the distances behind the station
                ' matrix A.
                pointdist = CalculateDistance(usedstationsarray(stncode, 1), usedstationsarray(stncode, 2), _
                                              samplepoints(xcode, 1), samplepoints(xcode, 2), True)
                rvals(1, stncode) += CalculateModelSemiVariance(variogrammodel, pointdist, Range, Nugget, Sill)
            Next
            'throughout block the value is assumed constant therefore sum all of the values and divide by the number of sampling points
            rvals(1, stncode) = rvals(1, stncode) / numsamplepts
        Next
        If krigingtype = KrigingType.OrdinaryKriging Then
            'for sum of weights = 1
            rvals(1, numstns + 1) = 1.0
        End If

        Return rvals
    End Function

    ''' <summary>
    ''' Point version of b: entry i is the model semivariance between station i and the target, by
    ''' great-circle distance, in row 1. Ordinary kriging appends a 1 in column n+1 to pair with the
    ''' constraint row of A.
    ''' </summary>
    Public Shared Function CalculateInterpPointSemiVarianceVector(ByVal longitude As Double, ByVal latitude As Double, _
                                                    ByVal usedstationsarray(,) As Double, ByVal krigingtype As KrigingType, _
                                                    ByVal variogrammodel As VariogramModel, _
                                                    ByVal Range As Double, ByVal Nugget As Double, ByVal Sill As Double) As Double(,)
        'calculates the right column of the weights matrix b  containing semivariance between each station and the interpolation point 
        Dim rvals(,) As Double

        Dim stncode, numstns As Integer
        Dim pointdist As Double
        numstns = usedstationsarray.GetUpperBound(0)
        If krigingtype = KrigingType.SimpleKriging Then
            ReDim rvals(1, numstns)
        ElseIf krigingtype = KrigingType.OrdinaryKriging Then
            ReDim rvals(1, numstns + 1)
        End If

        For stncode = 1 To numstns
            pointdist = CalculateDistance(usedstationsarray(stncode, 1), usedstationsarray(stncode, 2), longitude, latitude, True)
            rvals(1, stncode) = CalculateModelSemiVariance(variogrammodel, pointdist, Range, Nugget, Sill)
        Next
        If krigingtype = KrigingType.OrdinaryKriging Then
            'for sum of weights = 1
            rvals(1, numstns + 1) = 1.0
        End If
        Return rvals
    End Function

    ''' <summary>
    ''' Solves A·w = b by inverting A with Gauss–Jordan elimination and multiplying by b. For
    ''' ordinary kriging the last entry is the Lagrange multiplier rather than a station weight. Two
    ''' stations at one location give identical rows and make A singular.
    ''' </summary>
    Public Shared Function CalculateKrigingWeights(ByVal StationSemiVarianceMatrix(,) As Double, ByVal PointSemiVarianceVector(,) As Double) As Double(,)
        'solve A.weights=b for weights
        Dim InverseMatrix(,) As Double
        InverseMatrix = MatrixOperations.Inverse_GaussJordan(StationSemiVarianceMatrix)
        Return MatrixOperations.MatrixMultiply(InverseMatrix, PointSemiVarianceVector)
    End Function

    ''' <summary>
    ''' Builds A, then builds b as a point vector when KrigingBlockSize is 0 or as a block average
    ''' otherwise, and solves for the weights. The estimate is Σ value·weight and the variance is Σ
    ''' b·weight, plus the multiplier for ordinary kriging. The parameters arrive as nugget, sill,
    ''' range, but the helpers take range, nugget, sill, so each call reorders them.
    ''' </summary>
    Public Shared Sub CalculateKrigingSolution(ByVal longitude As Double, ByVal latitude As Double, ByVal usedstnsarray(,) As Double, _
                             ByVal valuesarray() As Double, ByVal krigingtype As KrigingType, _
                             ByVal KrigingBlockSize As Double, ByVal variogrammodel As VariogramModel, _
                             ByVal nugget As Double, ByVal sill As Double, ByVal range As Double, _
                             ByRef krigingvariance As Double, ByRef krigedvalue As Double, _
                             Optional ByVal BlockKrigNumXsamples As Integer = 4, _
                             Optional ByVal BlockKrigNumYsamples As Integer = 4)

        Dim AMatrix(,), bVector(,), weightsvector(,) As Double
        Dim stncode, numstns As Integer
        AMatrix = CalculateStationsSemiVarianceMatrix(usedstnsarray, variogrammodel, range, nugget, sill, krigingtype)
        If KrigingBlockSize = 0 Then
            bVector = CalculateInterpPointSemiVarianceVector(longitude, latitude, usedstnsarray, krigingtype, variogrammodel, range, nugget, sill)
        Else
            bVector = CalculateInterpBlockSemiVarianceVector(longitude, latitude, usedstnsarray, krigingtype, KrigingBlockSize, variogrammodel, range, nugget, sill, BlockKrigNumXsamples, BlockKrigNumYsamples)
        End If
        weightsvector = CalculateKrigingWeights(AMatrix, bVector)
        krigedvalue = 0.0
        krigingvariance = 0.0
        ' valuesarray must have the same upper bound as the station rows of usedstnsarray, because
        ' that bound also locates the multiplier at numstns + 1.
        numstns = valuesarray.GetUpperBound(0)
        ' Example: two stations with values 10 and 20 and weights 0.6 and 0.4 give an estimate of
        ' 14.
        For stncode = 0 To valuesarray.GetUpperBound(0)
            krigedvalue += valuesarray(stncode) * weightsvector(1, stncode)
            krigingvariance += bVector(1, stncode) * weightsvector(1, stncode)
        Next
        If krigingtype = KrigingType.OrdinaryKriging Then krigingvariance += weightsvector(1, numstns + 1)
    End Sub

End Class
