' Resamples a georeferenced grid, held as a column-by-row 2D array with a BilHeader, into a new
' grid described by a second header and an optional lon/lat window; there is one overload for
' Single cells and one for Int16 cells, both with the same logic. Each overload first has
' WindowGrid.CalcNewWindowCoordsOnly turn the window into source column and row bounds. It then
' takes one of two paths. Without gap filling, the window must lie wholly inside the source: cells
' are copied directly when the cell sizes match, or else mapped through Projection to a source
' cell and taken by nearest neighbour or bilinear interpolation. With gap filling, the window only
' needs to overlap the source; the output is pre-filled with a fill value and only the overlapping
' cells are copied. The result comes back through the ByRef outarray with True, or as False with a
' reason in ErrorMsg.
Partial Public Class Interpolate

    ''' <summary>
    ''' The output keeps the input's index order: the first index is the column and the second the
    ''' row, so outarray is sized from newhdr.ncols by newhdr.nrows. The sentinel defaults, -9999D
    ''' for the window bounds and -9999999 for the missing range, mean "not given". The missing
    ''' range is inclusive at both ends and only the strict bilinear path consults it. On either
    ''' failure return, outarray is never resized, so it keeps whatever the caller passed in.
    ''' </summary>
    Public Shared Function Resample(ByVal inparray(,) As Single, ByVal inphdr As gisTypes.BilHeader, ByRef outarray(,) As Single, ByVal newhdr As gisTypes.BilHeader, ByRef ErrorMsg As String, Optional ByVal ResampleMethod As gisTypes.ResamplingTechnique = gisTypes.ResamplingTechnique.NearestNeighbour, Optional ByVal CorrectSpatialOverflow As Boolean = True, Optional ByVal FillSpatialGaps As Boolean = False, Optional ByVal SpatialGapFillValue As Byte = 255, Optional ByVal minlon As Double = -9999D, Optional ByVal minlat As Double = -9999D, Optional ByVal maxlon As Double = -9999D, Optional ByVal maxlat As Double = -9999D, Optional ByVal missingval_from As Integer = -9999999, Optional ByVal missingval_to As Integer = -9999999) As Boolean
        'If only one of the missing values is specified, then both the from and to are equal
        If missingval_from <> -9999999 And missingval_to = -9999999 Then
            ' With only the lower bound given, the range shrinks to that one value; e.g. from = -1
            ' and to unset gives the range -1..-1.
            missingval_to = missingval_from
        End If

        Dim i, j, k, m, n As Integer
        Dim x, y As Integer 'These are the coords of the UL point in the old image which corresponds to the UL of the new image
        ' xcoord1/ycoord1 hold the map position of the current output cell, and xcoord2/ycoord2
        ' the centre of the source cell it falls in; comparing the two picks which neighbours
        ' bilinear interpolation uses.
        Dim xcoord1, ycoord1 As Double
        Dim xcoord2, ycoord2 As Double
        ' Source column and row used only by the gap-filling resample path.
        Dim x2, y2 As Integer
        ' Window bounds as source column and row indices, set by CalcNewWindowCoordsOnly; the
        ' tests below allow for them lying outside 0..ncols-1 and 0..nrows-1.
        Dim newminx, newminy, newmaxx, newmaxy As Integer
        ' Corners of the 2 by 2 source block for bilinear interpolation: corners 1 and 2 share one
        ' row and 4 and 3 the other, while 1 and 4 share one column and 2 and 3 the other;
        ' point1..point4 hold their values.
        Dim px1, py1, px2, py2, px3, py3, px4, py4 As Double
        Dim point1, point2, point3, point4 As Double
        Dim bilinval As Double

        ' Cleared first, so on return the message holds only text from this call.
        ErrorMsg = ""
        ' Gap filling overrides overflow correction: whenever FillSpatialGaps is True,
        ' CalcNewWindowCoordsOnly receives False for CorrectSpatialOverflow, whatever the caller
        ' passed.
        If FillSpatialGaps = True Then CorrectSpatialOverflow = False

        ' Converts the requested lon/lat window into source column and row bounds and passes
        ' newhdr along; every newhdr field read below (ncols, nrows, ulxmap, ulymap, xdim, ydim)
        ' is read after this call.
        WindowGrid.CalcNewWindowCoordsOnly(inphdr, CorrectSpatialOverflow, minlon, maxlon, minlat, maxlat, newminx, newminy, newmaxx, newmaxy, newhdr)
        ' Two independent paths follow: the strict one needs the window to fit inside the source,
        ' and the gap-filling one only needs it to overlap.
        If FillSpatialGaps = False Then
            ' Every bound must be a valid source index; e.g. with ncols = 100, a window with
            ' newmaxx = 100 fails here because the last column index is 99.
            If newminx >= 0 And newminy >= 0 And newmaxx <= inphdr.ncols - 1 And newmaxy <= inphdr.nrows - 1 Then
                'All new coords lie within the current image
                ReDim outarray(newhdr.ncols - 1, newhdr.nrows - 1)
                ' Equal cell sizes need no resampling, so the output is a straight sub-block copy.
                ' The sizes are compared with exact Double equality, so headers that differ only
                ' by rounding go to the resampling branch instead.
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    '!!POSSIBLE PROBLEM
                    'When the new coordinates don't start at the step of the old image, then there is a small shift in co-ordinates in the new image,
                    'meaning that it cannot be overlaid properly over existing bil grids.
                    'This is why we are making the x and y resolution the same
                    For j = newminy To newmaxy
                        k = j * inphdr.ncols
                        For i = newminx To newmaxx
                            ' Shifts the window so its first column and row land at output index
                            ' 0; e.g. with newminx = 10 and newminy = 5, source cell (12, 7) goes
                            ' to output (2, 2).
                            outarray(i - newminx, j - newminy) = inparray(i, j)
                        Next
                    Next

                Else
                    'resample the image
                    For j = 0 To outarray.GetUpperBound(0)
                        ' Here j walks the first index (columns) and i the second (rows), the
                        ' reverse of the names in the copy loop above; outarray(j, i) keeps the
                        ' column-then-row order.
                        For i = 0 To outarray.GetUpperBound(1)
                            '1) For each coordinate in the new image, find the corresponding coordinate in the original image.
                            Projection.xy_ctr2ll(j, i, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, xcoord1, ycoord1)
                            ' Maps the output cell's map position back to a source column x and
                            ' row y; either can fall outside inparray when the output grid reaches
                            ' past the source, which the test below catches.
                            Projection.ll2xy(xcoord1, ycoord1, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, x, y)

                            ' A full 3 by 3 block around (x, y) must exist for bilinear, because
                            ' it reads x ± 1 and y ± 1; nearest-neighbour needs only (x, y). Output
                            ' cells that fail this test keep the 0 set by ReDim.
                            If x >= 0 AndAlso x <= inparray.GetUpperBound(0) AndAlso y >= 0 AndAlso y <= inparray.GetUpperBound(1) AndAlso (ResampleMethod = gisTypes.ResamplingTechnique.NearestNeighbour OrElse x - 1 >= 0 AndAlso x + 1 <= inparray.GetUpperBound(0) AndAlso y - 1 >= 0 AndAlso y + 1 <= inparray.GetUpperBound(1)) Then
                                ' Any other ResampleMethod value passes the 3 by 3 test but
                                ' matches no case, so those cells also keep 0.
                                Select Case ResampleMethod
                                    ' Takes the single source cell the output position falls in,
                                    ' with no weighting by distance.
                                    Case gisTypes.ResamplingTechnique.NearestNeighbour
                                        'Nearest neighbour
                                        outarray(j, i) = inparray(x, y)
                                    ' Bilinear blends a 2 by 2 block of source cells around the
                                    ' output position, taken from the 3 by 3 block centred on (x,
                                    ' y) that was bounds-checked above.
                                    Case gisTypes.ResamplingTechnique.BilinearInterpolation
                                        'Bilinear interpolation
                                        '2) Find the geographical coords of the respective point in the original image
                                        Projection.xy_ctr2ll(x, y, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, xcoord2, ycoord2)
                                        ' Missing-value handling applies when both ends are set;
                                        ' because from was copied into to at the start, giving
                                        ' only from is enough to turn it on.
                                        If missingval_from <> -9999999 And missingval_to <> -9999999 Then
                                            'Take into account the missing values.
                                            '3) Find the 4 nearest points in the original image. 1 of Those will be the original point
                                            Dim cost(3, 3) As Double
                                            ' cost is indexed 1..3 in both dimensions, offset by 2
                                            ' from the -1..1 neighbour offsets, and index 0 is
                                            ' never used.
                                            Dim numofmissingvalues As Integer = 0
                                            ' Counts missing cells in the 3 by 3 block. The
                                            ' offsets are subtracted here and added later, but the
                                            ' block is symmetric, so both loops visit the same
                                            ' nine cells.
                                            For k = -1 To 1
                                                For m = -1 To 1
                                                    If inparray(x - k, y - m) >= missingval_from And inparray(x - k, y - m) <= missingval_to Then numofmissingvalues += 1
                                                Next
                                            Next
                                            ' Five or more missing cells out of nine make the
                                            ' output cell missing: e.g. 5 missing cells write
                                            ' missingval_from and leave the Select, while 4 go on
                                            ' to patching and interpolation.
                                            If numofmissingvalues >= 5 Then
                                                outarray(j, i) = missingval_from
                                                Exit Select
                                            Else
                                                ' Builds cost as a copy of the 3 by 3 block in which
                                                ' each missing cell is replaced by an average over
                                                ' that cell's own 3 by 3 neighbourhood, so
                                                ' interpolation works on patched values rather than
                                                ' on the missing code.
                                                For k = -1 To 1
                                                    For m = -1 To 1
                                                        Dim cx As Integer = x + k
                                                        Dim cy As Integer = y + m
                                                        If inparray(cx, cy) >= missingval_from And inparray(cx, cy) <= missingval_to Then
                                                            ' vtmp has ten slots, but the loop below writes only
                                                            ' slots 1..9 because numofvaliditems is incremented
                                                            ' before use; slot 0, and any slot whose neighbour
                                                            ' lies outside inparray, keeps missingval_from.
                                                            Dim vtmp(9) As Double
                                                            Dim numofvaliditems As Integer = 0
                                                            ' Every slot is prefilled with the same value later
                                                            ' passed to Average as its second argument, so slots
                                                            ' that are never overwritten carry that value.
                                                            For n = 0 To 9
                                                                vtmp(n) = missingval_from
                                                            Next
                                                            For k2 As Integer = -1 To 1
                                                                For m2 As Integer = -1 To 1
                                                                    numofvaliditems = numofvaliditems + 1
                                                                    ' Neighbours of a cell on the source border can fall
                                                                    ' outside inparray, and those reads are skipped. The
                                                                    ' mixed And/AndAlso still evaluates every test, but
                                                                    ' none of the tests indexes the array.
                                                                    If cx + k2 >= 0 AndAlso cy + m2 >= 0 And cx + k2 <= inparray.GetUpperBound(0) And cy + m2 <= inparray.GetUpperBound(1) Then
                                                                        vtmp(numofvaliditems) = inparray(cx + k2, cy + m2)
                                                                        ' A neighbour anywhere in the missing range is
                                                                        ' normalised to missingval_from, so a range such as
                                                                        ' 0..10 still leaves one single marker value for
                                                                        ' Average to receive.
                                                                        If vtmp(numofvaliditems) >= missingval_from And vtmp(numofvaliditems) <= missingval_to Then
                                                                            vtmp(numofvaliditems) = missingval_from
                                                                        End If
                                                                    End If
                                                                Next
                                                            Next
                                                            ' Average receives the nine neighbour slots plus
                                                            ' slot 0 together with the marker value, and its
                                                            ' result takes the missing cell's place in cost.
                                                            cost(k + 2, m + 2) = ImageGlobalStatistics.Average(vtmp, missingval_from)
                                                        Else
                                                            ' Valid cells go into cost unchanged.
                                                            cost(k + 2, m + 2) = inparray(cx, cy)
                                                        End If
                                                    Next
                                                Next

                                                '4) Carry out interpolation.
                                                If xcoord2 > xcoord1 And ycoord2 < ycoord1 Then
                                                    ' Source centre east of the output point and ycoord2
                                                    ' < ycoord1: the block is columns x-1 and x with
                                                    ' rows y-1 and y, i.e. cost indices 1..2 in both
                                                    ' directions. For any non-NaN coordinates, exactly
                                                    ' one of the four tests matches, since they cover
                                                    ' every combination of > or <= with < or >=.
                                                    px1 = xcoord2 - inphdr.xdim
                                                    py1 = ycoord2 + inphdr.ydim
                                                    point1 = cost(1, 1)
                                                    px2 = xcoord2
                                                    py2 = ycoord2 + inphdr.ydim
                                                    point2 = cost(2, 1)
                                                    px3 = xcoord2
                                                    py3 = ycoord2
                                                    point3 = cost(2, 2)
                                                    px4 = xcoord2 - inphdr.xdim
                                                    py4 = ycoord2
                                                    point4 = cost(1, 2)
                                                ElseIf xcoord2 <= xcoord1 And ycoord2 < ycoord1 Then
                                                    ' Source centre at or west of the output point and
                                                    ' ycoord2 < ycoord1: the block is columns x and x+1
                                                    ' with rows y-1 and y.
                                                    px1 = xcoord2
                                                    py1 = ycoord2 + inphdr.ydim
                                                    point1 = cost(2, 1)
                                                    px2 = xcoord2 + inphdr.xdim
                                                    py2 = ycoord2 + inphdr.ydim
                                                    point2 = cost(3, 1)
                                                    px3 = xcoord2 + inphdr.xdim
                                                    py3 = ycoord2
                                                    point3 = cost(3, 2)
                                                    px4 = xcoord2
                                                    py4 = ycoord2
                                                    point4 = cost(2, 2)
                                                ElseIf xcoord2 <= xcoord1 And ycoord2 >= ycoord1 Then
                                                    ' Source centre at or west and ycoord2 >= ycoord1:
                                                    ' the block is columns x and x+1 with rows y and
                                                    ' y+1.
                                                    px1 = xcoord2
                                                    py1 = ycoord2
                                                    point1 = cost(2, 2)
                                                    px2 = xcoord2 + inphdr.xdim
                                                    py2 = ycoord2
                                                    point2 = cost(3, 2)
                                                    px3 = xcoord2 + inphdr.xdim
                                                    py3 = ycoord2 - inphdr.ydim
                                                    point3 = cost(3, 3)
                                                    px4 = xcoord2
                                                    py4 = ycoord2 - inphdr.ydim
                                                    point4 = cost(2, 3)
                                                ElseIf xcoord2 > xcoord1 And ycoord2 >= ycoord1 Then
                                                    ' Source centre east and ycoord2 >= ycoord1: the
                                                    ' block is columns x-1 and x with rows y and y+1.
                                                    px1 = xcoord2 - inphdr.xdim
                                                    py1 = ycoord2
                                                    point1 = cost(1, 2)
                                                    px2 = xcoord2
                                                    py2 = ycoord2
                                                    point2 = cost(2, 2)
                                                    px3 = xcoord2
                                                    py3 = ycoord2 - inphdr.ydim
                                                    point3 = cost(2, 3)
                                                    px4 = xcoord2 - inphdr.xdim
                                                    py4 = ycoord2 - inphdr.ydim
                                                    point4 = cost(1, 3)
                                                End If

                                                Dim a1, b1, p1, p2 As Double
                                                ' Interpolates along the row of corners 4 and 3 at
                                                ' xcoord1; e.g. px4 = 10, px3 = 11, point4 = 100,
                                                ' point3 = 200 and xcoord1 = 10.25 give a1 = 100 +
                                                ' 100 * 0.25 = 125.
                                                a1 = point4 + (point3 - point4) * (xcoord1 - px4) / (px3 - px4)
                                                ' Does the same along the row of corners 1 and 2;
                                                ' with point1 = 200 and point2 = 300 at the same x
                                                ' positions, b1 = 225.
                                                b1 = point1 + (point2 - point1) * (xcoord1 - px1) / (px2 - px1)
                                                ' Each row's y is taken as the mean of its two
                                                ' corners; those corners share one y, so p2 is the y
                                                ' of the row through corners 1 and 2, and p1 the y
                                                ' of the row through corners 4 and 3.
                                                p2 = (py1 + py2) / 2
                                                p1 = (py4 + py3) / 2
                                                ' Blends the two row results by ycoord1's position
                                                ' between p1 and p2; with p1 = 5, p2 = 6 and ycoord1
                                                ' = 5.5, the example gives 125 + (225 - 125) * 0.5 =
                                                ' 175.
                                                bilinval = a1 + (b1 - a1) * (ycoord1 - p1) / (p2 - p1)
                                                outarray(j, i) = bilinval
                                            End If
                                        Else
                                            '4) Carry out interpolation.
                                            If xcoord2 > xcoord1 And ycoord2 < ycoord1 Then
                                                ' Without missing values, the same quadrant choice
                                                ' reads the 2 by 2 block straight from inparray; the
                                                ' 3 by 3 test above guarantees that x ± 1 and y ± 1
                                                ' are valid indices.
                                                px1 = xcoord2 - inphdr.xdim
                                                py1 = ycoord2 + inphdr.ydim
                                                point1 = inparray(x - 1, y - 1)
                                                px2 = xcoord2
                                                py2 = ycoord2 + inphdr.ydim
                                                point2 = inparray(x, y - 1)
                                                px3 = xcoord2
                                                py3 = ycoord2
                                                point3 = inparray(x, y)
                                                px4 = xcoord2 - inphdr.xdim
                                                py4 = ycoord2
                                                point4 = inparray(x - 1, y)
                                            ElseIf xcoord2 <= xcoord1 And ycoord2 < ycoord1 Then
                                                px1 = xcoord2
                                                py1 = ycoord2 + inphdr.ydim
                                                point1 = inparray(x, y - 1)
                                                px2 = xcoord2 + inphdr.xdim
                                                py2 = ycoord2 + inphdr.ydim
                                                point2 = inparray(x + 1, y - 1)
                                                px3 = xcoord2 + inphdr.xdim
                                                py3 = ycoord2
                                                point3 = inparray(x + 1, y)
                                                px4 = xcoord2
                                                py4 = ycoord2
                                                point4 = inparray(x, y)
                                            ElseIf xcoord2 <= xcoord1 And ycoord2 >= ycoord1 Then
                                                px1 = xcoord2
                                                py1 = ycoord2
                                                point1 = inparray(x, y)
                                                px2 = xcoord2 + inphdr.xdim
                                                py2 = ycoord2
                                                point2 = inparray(x + 1, y)
                                                px3 = xcoord2 + inphdr.xdim
                                                py3 = ycoord2 - inphdr.ydim
                                                point3 = inparray(x + 1, y + 1)
                                                px4 = xcoord2
                                                py4 = ycoord2 - inphdr.ydim
                                                point4 = inparray(x, y + 1)
                                            ElseIf xcoord2 > xcoord1 And ycoord2 >= ycoord1 Then
                                                px1 = xcoord2 - inphdr.xdim
                                                py1 = ycoord2
                                                point1 = inparray(x - 1, y)
                                                px2 = xcoord2
                                                py2 = ycoord2
                                                point2 = inparray(x, y)
                                                px3 = xcoord2
                                                py3 = ycoord2 - inphdr.ydim
                                                point3 = inparray(x, y + 1)
                                                px4 = xcoord2 - inphdr.xdim
                                                py4 = ycoord2 - inphdr.ydim
                                                point4 = inparray(x - 1, y + 1)
                                            End If

                                            Dim a, b, p1, p2 As Double
                                            ' Same two-step interpolation as in the missing-value
                                            ' branch, applied to raw source values, so a missing
                                            ' code in the block is blended like any other number.
                                            a = point4 + (point3 - point4) * (xcoord1 - px4) / (px3 - px4)
                                            b = point1 + (point2 - point1) * (xcoord1 - px1) / (px2 - px1)
                                            p2 = (py1 + py2) / 2
                                            p1 = (py4 + py3) / 2
                                            bilinval = a + (b - a) * (ycoord1 - p1) / (p2 - p1)
                                            outarray(j, i) = bilinval
                                        End If
                                End Select
                            End If
                        Next
                    Next
                End If
                ' Success for both the copy branch and the resampling branch; output cells that
                ' the resampler skipped hold the 0 from ReDim.
                Resample = True

            Else
                ' The window overshoots the source on at least one side; each test below adds one
                ' line naming that side and the image's limit there.
                ErrorMsg = ErrorMsg & "New window coordinates are outside the limits of the current image. Please specify different coords" & vbNewLine
                ' Values are rounded to 5 decimals for display only; the image's western limit is
                ' ulxmap.
                If newminx < 0 Then ErrorMsg = ErrorMsg & "Min longitude specified (" & Math.Round(minlon, 5) & ") is smaller than image's (" & Math.Round(inphdr.ulxmap, 5) & ")" & vbNewLine
                ' The image's limit here is ulymap + (nrows - 1) * ydim, the coordinate of the
                ' last row; e.g. ulymap = 40, nrows = 11 and ydim = -0.5 give 35.
                If newminy < 0 Then ErrorMsg = ErrorMsg & "Min latitude specified (" & Math.Round(minlat, 5) & ") is smaller than image's (" & Math.Round(inphdr.ulymap + (inphdr.nrows - 1) * inphdr.ydim, 5) & ")" & vbNewLine
                ' The image's eastern limit is the last column's coordinate, ulxmap + (ncols - 1)
                ' * xdim.
                If newmaxx >= inphdr.ncols Then ErrorMsg = ErrorMsg & "Max longitude specified (" & Math.Round(maxlon, 5) & ") is larger than image's (" & Math.Round(inphdr.ulxmap + (inphdr.ncols - 1) * inphdr.xdim, 5) & ")" & vbNewLine
                If newmaxy >= inphdr.nrows Then ErrorMsg = ErrorMsg & "Max latitude specified (" & Math.Round(maxlat, 5) & ") is larger than image's (" & Math.Round(inphdr.ulymap, 5) & ")" & vbNewLine
                ' outarray was not resized on this path, so it keeps whatever the caller passed
                ' in.
                Resample = False
            End If

        Else
            'FillSpatialGaps = True
            If newminx <= inphdr.ncols - 1 And newmaxx >= 0 And newminy <= inphdr.nrows - 1 And newmaxy >= 0 Then
                'Some of the new coords lie within the current image
                ReDim outarray(newhdr.ncols - 1, newhdr.nrows - 1)
                ' Pre-fills every output cell with SpatialGapFillValue (a Byte, default 255), so
                ' cells that no source cell reaches keep it. The overlap test above only requires
                ' the window and the source to share some columns and some rows.
                For i = 0 To outarray.GetUpperBound(0)
                    For j = 0 To outarray.GetUpperBound(1)
                        outarray(i, j) = SpatialGapFillValue
                    Next
                Next
                ' Same cell sizes: copies only the overlapping sub-block. The window can now start
                ' before or end after the source, so each cell is checked against both arrays.
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    For j = newminy To newmaxy
                        For i = newminx To newmaxx
                            ' E.g. with newminx = -3, source columns -3..-1 are rejected by i >=
                            ' 0, so output columns 0..2 keep the fill value and source column 0
                            ' lands at output column 3.
                            If i - newminx >= 0 And i - newminx <= outarray.GetUpperBound(0) And i <= inparray.GetUpperBound(0) And i >= 0 AndAlso j - newminy >= 0 And j - newminy <= outarray.GetUpperBound(1) And j <= inparray.GetUpperBound(1) And j >= 0 Then
                                outarray(i - newminx, j - newminy) = inparray(i, j)
                            End If
                        Next
                    Next
                Else
                    '!!POSSIBLE PROBLEM
                    'When the new coordinates don't start at the step of the old image, then there is a small shift in co-ordinates in the new image,
                    'meaning that it cannot be overlaid properly over existing bil grids.
                    'This is why we are making the x and y resolution the same
                    For j = 0 To outarray.GetUpperBound(0)
                        For i = 0 To outarray.GetUpperBound(1)
                            ' This path reads one source cell per output cell, whatever
                            ' ResampleMethod says, and never consults the missing range. It uses
                            ' xy2ll rather than the centre-based xy_ctr2ll of the strict path; its
                            ' outputs are named (ycoord1, xcoord1) and are passed to ll2xy in that
                            ' same order.
                            Projection.xy2ll(j, i, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, ycoord1, xcoord1)
                            Projection.ll2xy(ycoord1, xcoord1, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, x2, y2)
                            ' Output cells that map outside the source keep the fill value.
                            If x2 >= 0 AndAlso x2 <= inparray.GetUpperBound(0) AndAlso y2 >= 0 AndAlso y2 <= inparray.GetUpperBound(1) Then
                                outarray(j, i) = inparray(x2, y2)
                            End If
                        Next
                    Next
                End If
                ' Returns True even when only part of the window overlaps the source.
                Resample = True
            Else
                ' Reached only when the window lies wholly to one side of the source; outarray is
                ' not resized here.
                ErrorMsg = ErrorMsg & "New window coordinates completely exclude the current image. Please specify different coords or a different image" & vbNewLine
                Resample = False
            End If
        End If

    End Function
    ''' <summary>
    ''' Same algorithm as the Single overload, on Int16 cells. The differences come from narrowing:
    ''' cost and vtmp are Int16, so patched averages become whole numbers before interpolation, and
    ''' every Double or Integer stored into outarray is narrowed to Int16. VB's narrowing conversion
    ''' rounds halves to even and throws OverflowException outside -32768..32767.
    ''' </summary>
    Public Shared Function Resample(ByVal inparray(,) As Int16, ByVal inphdr As gisTypes.BilHeader, ByRef outarray(,) As Int16, ByVal newhdr As gisTypes.BilHeader, ByRef ErrorMsg As String, Optional ByVal ResampleMethod As gisTypes.ResamplingTechnique = gisTypes.ResamplingTechnique.NearestNeighbour, Optional ByVal CorrectSpatialOverflow As Boolean = True, Optional ByVal FillSpatialGaps As Boolean = False, Optional ByVal SpatialGapFillValue As Byte = 255, Optional ByVal minlon As Double = -9999D, Optional ByVal minlat As Double = -9999D, Optional ByVal maxlon As Double = -9999D, Optional ByVal maxlat As Double = -9999D, Optional ByVal missingval_from As Integer = -9999999, Optional ByVal missingval_to As Integer = -9999999) As Boolean
        'If only one of the missing values is specified, then both the from and to are equal
        If missingval_from <> -9999999 And missingval_to = -9999999 Then
            ' As in the Single overload, giving only the lower bound makes a one-value range.
            missingval_to = missingval_from
        End If

        Dim i, j, k, m, n As Integer
        Dim x, y As Integer 'These are the coords of the UL point in the old image which corresponds to the UL of the new image
        Dim xcoord1, ycoord1 As Double
        Dim xcoord2, ycoord2 As Double
        Dim x2, y2 As Integer
        Dim newminx, newminy, newmaxx, newmaxy As Integer
        Dim px1, py1, px2, py2, px3, py3, px4, py4 As Double
        Dim point1, point2, point3, point4 As Double
        Dim bilinval As Double

        ErrorMsg = ""
        ' Gap filling forces CorrectSpatialOverflow off here as well.
        If FillSpatialGaps = True Then CorrectSpatialOverflow = False

        ' The newhdr fields used below are read after this call, as in the Single overload.
        WindowGrid.CalcNewWindowCoordsOnly(inphdr, CorrectSpatialOverflow, minlon, maxlon, minlat, maxlat, newminx, newminy, newmaxx, newmaxy, newhdr)
        If FillSpatialGaps = False Then
            ' The strict path requires every window bound to be a valid source index.
            If newminx >= 0 And newminy >= 0 And newmaxx <= inphdr.ncols - 1 And newmaxy <= inphdr.nrows - 1 Then
                'All new coords lie within the current image
                ReDim outarray(newhdr.ncols - 1, newhdr.nrows - 1)
                ' An exact match of cell sizes selects the direct sub-block copy.
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    '!!POSSIBLE PROBLEM
                    'When the new coordinates don't start at the step of the old image, then there is a small shift in co-ordinates in the new image,
                    'meaning that it cannot be overlaid properly over existing bil grids.
                    'This is why we are making the x and y resolution the same
                    For j = newminy To newmaxy
                        k = j * inphdr.ncols
                        For i = newminx To newmaxx
                            ' Window-relative copy; e.g. with newminx = 10 and newminy = 5, source
                            ' (12, 7) goes to output (2, 2).
                            outarray(i - newminx, j - newminy) = inparray(i, j)
                        Next
                    Next

                Else
                    'resample the image
                    For j = 0 To outarray.GetUpperBound(0)
                        ' j walks columns and i rows, so outarray(j, i) stays column-first.
                        For i = 0 To outarray.GetUpperBound(1)
                            '1) For each coordinate in the new image, find the corresponding coordinate in the original image.
                            Projection.xy_ctr2ll(j, i, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, xcoord1, ycoord1)
                            ' Source column x and row y containing the output cell's map position;
                            ' either may fall outside inparray.
                            Projection.ll2xy(xcoord1, ycoord1, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, x, y)

                            ' As in the Single overload, bilinear needs a full 3 by 3 source block
                            ' and nearest-neighbour only (x, y); the rest keep the 0 from ReDim.
                            If x >= 0 AndAlso x <= inparray.GetUpperBound(0) AndAlso y >= 0 AndAlso y <= inparray.GetUpperBound(1) AndAlso (ResampleMethod = gisTypes.ResamplingTechnique.NearestNeighbour OrElse x - 1 >= 0 AndAlso x + 1 <= inparray.GetUpperBound(0) AndAlso y - 1 >= 0 AndAlso y + 1 <= inparray.GetUpperBound(1)) Then
                                ' A ResampleMethod other than the two cases leaves the cell at 0.
                                Select Case ResampleMethod
                                    Case gisTypes.ResamplingTechnique.NearestNeighbour
                                        'Nearest neighbour
                                        outarray(j, i) = inparray(x, y)
                                    ' Bilinear works on the 2 by 2 block chosen from the
                                    ' bounds-checked 3 by 3 block around (x, y).
                                    Case gisTypes.ResamplingTechnique.BilinearInterpolation
                                        'Bilinear interpolation
                                        '2) Find the geographical coords of the respective point in the original image
                                        Projection.xy_ctr2ll(x, y, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, xcoord2, ycoord2)
                                        ' Missing-value handling is on when missingval_from was
                                        ' given.
                                        If missingval_from <> -9999999 And missingval_to <> -9999999 Then
                                            'Take into account the missing values.
                                            '3) Find the 4 nearest points in the original image. 1 of Those will be the original point
                                            Dim cost(3, 3) As Int16
                                            ' Five or more missing cells out of the nine decide
                                            ' that the output cell is missing.
                                            Dim numofmissingvalues As Integer = 0
                                            For k = -1 To 1
                                                For m = -1 To 1
                                                    If inparray(x - k, y - m) >= missingval_from And inparray(x - k, y - m) <= missingval_to Then numofmissingvalues += 1
                                                Next
                                            Next
                                            If numofmissingvalues >= 5 Then
                                                ' The Integer marker is narrowed into Int16 on
                                                ' store, so a marker outside -32768..32767 throws
                                                ' here.
                                                outarray(j, i) = missingval_from
                                                Exit Select
                                            Else
                                                ' Patches each missing cell of the 3 by 3 block with
                                                ' an average over its own neighbourhood.
                                                For k = -1 To 1
                                                    For m = -1 To 1
                                                        Dim cx As Integer = x + k
                                                        Dim cy As Integer = y + m
                                                        If inparray(cx, cy) >= missingval_from And inparray(cx, cy) <= missingval_to Then
                                                            ' vtmp is Int16, so missingval_from must fit
                                                            ' -32768..32767.
                                                            Dim vtmp(9) As Int16
                                                            ' Only slots 1..9 are written, because the counter
                                                            ' is incremented before use; slot 0 keeps the
                                                            ' marker.
                                                            Dim numofvaliditems As Integer = 0
                                                            For n = 0 To 9
                                                                vtmp(n) = missingval_from
                                                            Next
                                                            For k2 As Integer = -1 To 1
                                                                For m2 As Integer = -1 To 1
                                                                    numofvaliditems = numofvaliditems + 1
                                                                    ' Neighbours outside inparray are skipped and keep
                                                                    ' the marker.
                                                                    If cx + k2 >= 0 AndAlso cy + m2 >= 0 And cx + k2 <= inparray.GetUpperBound(0) And cy + m2 <= inparray.GetUpperBound(1) Then
                                                                        vtmp(numofvaliditems) = inparray(cx + k2, cy + m2)
                                                                        ' Values in the missing range are normalised to the
                                                                        ' single marker.
                                                                        If vtmp(numofvaliditems) >= missingval_from And vtmp(numofvaliditems) <= missingval_to Then
                                                                            vtmp(numofvaliditems) = missingval_from
                                                                        End If
                                                                    End If
                                                                Next
                                                            Next
                                                            ' cost is Int16, so whatever Average returns is
                                                            ' stored as a whole number, rounded halves to even;
                                                            ' e.g. an average of 12.5 becomes 12.
                                                            cost(k + 2, m + 2) = ImageGlobalStatistics.Average(vtmp, missingval_from)
                                                        Else
                                                            ' Valid cells are copied as they are.
                                                            cost(k + 2, m + 2) = inparray(cx, cy)
                                                        End If
                                                    Next
                                                Next

                                                '4) Carry out interpolation.
                                                If xcoord2 > xcoord1 And ycoord2 < ycoord1 Then
                                                    ' Quadrant choice is the same as in the Single
                                                    ' overload, but reads the Int16 cost cells into
                                                    ' Double corners.
                                                    px1 = xcoord2 - inphdr.xdim
                                                    py1 = ycoord2 + inphdr.ydim
                                                    point1 = cost(1, 1)
                                                    px2 = xcoord2
                                                    py2 = ycoord2 + inphdr.ydim
                                                    point2 = cost(2, 1)
                                                    px3 = xcoord2
                                                    py3 = ycoord2
                                                    point3 = cost(2, 2)
                                                    px4 = xcoord2 - inphdr.xdim
                                                    py4 = ycoord2
                                                    point4 = cost(1, 2)
                                                ElseIf xcoord2 <= xcoord1 And ycoord2 < ycoord1 Then
                                                    px1 = xcoord2
                                                    py1 = ycoord2 + inphdr.ydim
                                                    point1 = cost(2, 1)
                                                    px2 = xcoord2 + inphdr.xdim
                                                    py2 = ycoord2 + inphdr.ydim
                                                    point2 = cost(3, 1)
                                                    px3 = xcoord2 + inphdr.xdim
                                                    py3 = ycoord2
                                                    point3 = cost(3, 2)
                                                    px4 = xcoord2
                                                    py4 = ycoord2
                                                    point4 = cost(2, 2)
                                                ElseIf xcoord2 <= xcoord1 And ycoord2 >= ycoord1 Then
                                                    px1 = xcoord2
                                                    py1 = ycoord2
                                                    point1 = cost(2, 2)
                                                    px2 = xcoord2 + inphdr.xdim
                                                    py2 = ycoord2
                                                    point2 = cost(3, 2)
                                                    px3 = xcoord2 + inphdr.xdim
                                                    py3 = ycoord2 - inphdr.ydim
                                                    point3 = cost(3, 3)
                                                    px4 = xcoord2
                                                    py4 = ycoord2 - inphdr.ydim
                                                    point4 = cost(2, 3)
                                                ElseIf xcoord2 > xcoord1 And ycoord2 >= ycoord1 Then
                                                    px1 = xcoord2 - inphdr.xdim
                                                    py1 = ycoord2
                                                    point1 = cost(1, 2)
                                                    px2 = xcoord2
                                                    py2 = ycoord2
                                                    point2 = cost(2, 2)
                                                    px3 = xcoord2
                                                    py3 = ycoord2 - inphdr.ydim
                                                    point3 = cost(2, 3)
                                                    px4 = xcoord2 - inphdr.xdim
                                                    py4 = ycoord2 - inphdr.ydim
                                                    point4 = cost(1, 3)
                                                End If

                                                Dim a1, b1, p1, p2 As Double
                                                ' Row interpolation between corners 4 and 3 at
                                                ' xcoord1, done in Double.
                                                a1 = point4 + (point3 - point4) * (xcoord1 - px4) / (px3 - px4)
                                                b1 = point1 + (point2 - point1) * (xcoord1 - px1) / (px2 - px1)
                                                p2 = (py1 + py2) / 2
                                                p1 = (py4 + py3) / 2
                                                ' Final blend in y; e.g. a1 = 125, b1 = 225 at the
                                                ' row midpoint gives 175.
                                                bilinval = a1 + (b1 - a1) * (ycoord1 - p1) / (p2 - p1)
                                                ' Narrowed to Int16 on store: 175.5 would become
                                                ' 176, and a result outside the Int16 range throws
                                                ' OverflowException.
                                                outarray(j, i) = bilinval
                                            End If
                                        Else
                                            '4) Carry out interpolation.
                                            If xcoord2 > xcoord1 And ycoord2 < ycoord1 Then
                                                ' Raw-value quadrant read; the 3 by 3 test
                                                ' guarantees the indices are valid.
                                                px1 = xcoord2 - inphdr.xdim
                                                py1 = ycoord2 + inphdr.ydim
                                                point1 = inparray(x - 1, y - 1)
                                                px2 = xcoord2
                                                py2 = ycoord2 + inphdr.ydim
                                                point2 = inparray(x, y - 1)
                                                px3 = xcoord2
                                                py3 = ycoord2
                                                point3 = inparray(x, y)
                                                px4 = xcoord2 - inphdr.xdim
                                                py4 = ycoord2
                                                point4 = inparray(x - 1, y)
                                            ElseIf xcoord2 <= xcoord1 And ycoord2 < ycoord1 Then
                                                px1 = xcoord2
                                                py1 = ycoord2 + inphdr.ydim
                                                point1 = inparray(x, y - 1)
                                                px2 = xcoord2 + inphdr.xdim
                                                py2 = ycoord2 + inphdr.ydim
                                                point2 = inparray(x + 1, y - 1)
                                                px3 = xcoord2 + inphdr.xdim
                                                py3 = ycoord2
                                                point3 = inparray(x + 1, y)
                                                px4 = xcoord2
                                                py4 = ycoord2
                                                point4 = inparray(x, y)
                                            ElseIf xcoord2 <= xcoord1 And ycoord2 >= ycoord1 Then
                                                px1 = xcoord2
                                                py1 = ycoord2
                                                point1 = inparray(x, y)
                                                px2 = xcoord2 + inphdr.xdim
                                                py2 = ycoord2
                                                point2 = inparray(x + 1, y)
                                                px3 = xcoord2 + inphdr.xdim
                                                py3 = ycoord2 - inphdr.ydim
                                                point3 = inparray(x + 1, y + 1)
                                                px4 = xcoord2
                                                py4 = ycoord2 - inphdr.ydim
                                                point4 = inparray(x, y + 1)
                                            ElseIf xcoord2 > xcoord1 And ycoord2 >= ycoord1 Then
                                                px1 = xcoord2 - inphdr.xdim
                                                py1 = ycoord2
                                                point1 = inparray(x - 1, y)
                                                px2 = xcoord2
                                                py2 = ycoord2
                                                point2 = inparray(x, y)
                                                px3 = xcoord2
                                                py3 = ycoord2 - inphdr.ydim
                                                point3 = inparray(x, y + 1)
                                                px4 = xcoord2 - inphdr.xdim
                                                py4 = ycoord2 - inphdr.ydim
                                                point4 = inparray(x - 1, y + 1)
                                            End If

                                            Dim a, b, p1, p2 As Double
                                            a = point4 + (point3 - point4) * (xcoord1 - px4) / (px3 - px4)
                                            b = point1 + (point2 - point1) * (xcoord1 - px1) / (px2 - px1)
                                            p2 = (py1 + py2) / 2
                                            p1 = (py4 + py3) / 2
                                            ' The same blend on raw values; the store below
                                            ' narrows to Int16 with rounding.
                                            bilinval = a + (b - a) * (ycoord1 - p1) / (p2 - p1)
                                            outarray(j, i) = bilinval
                                        End If
                                End Select
                            End If
                        Next
                    Next
                End If
                ' True for both strict branches.
                Resample = True

            Else
                ' Error text matches the Single overload, one line per violated side.
                ErrorMsg = ErrorMsg & "New window coordinates are outside the limits of the current image. Please specify different coords" & vbNewLine
                If newminx < 0 Then ErrorMsg = ErrorMsg & "Min longitude specified (" & Math.Round(minlon, 5) & ") is smaller than image's (" & Math.Round(inphdr.ulxmap, 5) & ")" & vbNewLine
                If newminy < 0 Then ErrorMsg = ErrorMsg & "Min latitude specified (" & Math.Round(minlat, 5) & ") is smaller than image's (" & Math.Round(inphdr.ulymap + (inphdr.nrows - 1) * inphdr.ydim, 5) & ")" & vbNewLine
                If newmaxx >= inphdr.ncols Then ErrorMsg = ErrorMsg & "Max longitude specified (" & Math.Round(maxlon, 5) & ") is larger than image's (" & Math.Round(inphdr.ulxmap + (inphdr.ncols - 1) * inphdr.xdim, 5) & ")" & vbNewLine
                If newmaxy >= inphdr.nrows Then ErrorMsg = ErrorMsg & "Max latitude specified (" & Math.Round(maxlat, 5) & ") is larger than image's (" & Math.Round(inphdr.ulymap, 5) & ")" & vbNewLine
                ' outarray is left as the caller passed it.
                Resample = False
            End If

        Else
            'FillSpatialGaps = True
            If newminx <= inphdr.ncols - 1 And newmaxx >= 0 And newminy <= inphdr.nrows - 1 And newmaxy >= 0 Then
                'Some of the new coords lie within the current image
                ReDim outarray(newhdr.ncols - 1, newhdr.nrows - 1)
                ' Pre-fill; the Byte fill value always fits in Int16.
                For i = 0 To outarray.GetUpperBound(0)
                    For j = 0 To outarray.GetUpperBound(1)
                        outarray(i, j) = SpatialGapFillValue
                    Next
                Next
                ' Overlapping sub-block copy with per-cell bounds checks.
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    For j = newminy To newmaxy
                        For i = newminx To newmaxx
                            ' Rejects cells outside either array, so window parts beyond the
                            ' source keep the fill value.
                            If i - newminx >= 0 And i - newminx <= outarray.GetUpperBound(0) And i <= inparray.GetUpperBound(0) And i >= 0 AndAlso j - newminy >= 0 And j - newminy <= outarray.GetUpperBound(1) And j <= inparray.GetUpperBound(1) And j >= 0 Then
                                outarray(i - newminx, j - newminy) = inparray(i, j)
                            End If
                        Next
                    Next
                Else
                    '!!POSSIBLE PROBLEM
                    'When the new coordinates don't start at the step of the old image, then there is a small shift in co-ordinates in the new image,
                    'meaning that it cannot be overlaid properly over existing bil grids.
                    'This is why we are making the x and y resolution the same
                    For j = 0 To outarray.GetUpperBound(0)
                        For i = 0 To outarray.GetUpperBound(1)
                            ' Nearest-cell lookup through xy2ll, regardless of ResampleMethod.
                            Projection.xy2ll(j, i, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, ycoord1, xcoord1)
                            Projection.ll2xy(ycoord1, xcoord1, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, x2, y2)
                            ' Cells that map outside the source keep the fill value.
                            If x2 >= 0 AndAlso x2 <= inparray.GetUpperBound(0) AndAlso y2 >= 0 AndAlso y2 <= inparray.GetUpperBound(1) Then
                                outarray(j, i) = inparray(x2, y2)
                            End If
                        Next
                    Next
                End If
                ' True even for a partial overlap.
                Resample = True
            Else
                ' The window shares no column or row range with the source.
                ErrorMsg = ErrorMsg & "New window coordinates completely exclude the current image. Please specify different coords or a different image" & vbNewLine
                Resample = False
            End If
        End If

    End Function

End Class
