' Crops and resamples an in-memory raster held as a two-dimensional array indexed (column, row).
' There are two overloads, one for Byte cells and one for Integer cells, and they follow the same
' steps. Each call passes the requested lon/lat box to WindowGrid.CalcNewWindowCoordsOnly, which
' returns a column/row window of the input. It then sizes the output from newhdr.ncols and
' newhdr.nrows. When both cell sizes match, cells are copied straight out of the window. Otherwise
' each output cell is mapped through Projection to an input cell and filled by nearest neighbour
' or by a four-quadrant bilinear scheme, which can first smooth missing values. With
' FillSpatialGaps set, a window that only partly covers the image is accepted, and uncovered cells
' take a fill value; the result is True on success, or False with the reasons in ErrorMsg.
Partial Public Class Interpolate

#Region "In-Memory Resampling Functions"

    'In-Memory Resampling Functions---------------------------------------------------------------------------------------------
    '---------------------------------------------------------------------------------------------------------------------------

#Region "Resample for Byte Arrays"

    ' Resamples an Image  ***********************************************
    Public Shared Function Resample(ByVal inparray(,) As Byte, ByVal inphdr As gisTypes.BilHeader, ByRef outarray(,) As Byte, ByVal newhdr As gisTypes.BilHeader, ByRef ErrorMsg As String, _
                                        Optional ByVal ResampleMethod As gisTypes.ResamplingTechnique = gisTypes.ResamplingTechnique.NearestNeighbour, _
                                    Optional ByVal CorrectSpatialOverflow As Boolean = True, _
                                    Optional ByVal FillSpatialGaps As Boolean = False, _
                                    Optional ByVal SpatialGapFillValue As Byte = 255, _
                                    Optional ByVal minlon As Double = -9999, Optional ByVal minlat As Double = -9999, Optional ByVal maxlon As Double = -9999, Optional ByVal maxlat As Double = -9999, _
                                    Optional ByVal missingval_from As Integer = -9999999, Optional ByVal missingval_to As Integer = -9999999) As Boolean
        ' -9999999 is the "not set" marker for both bounds. When only the lower bound is given,
        ' the missing-value range shrinks to that single value. For example, missingval_from = 0
        ' alone gives the range 0..0. When only missingval_to is given, it is left as it is, and
        ' the bilinear branch below then treats missing values as not configured.
        If missingval_from <> -9999999 And missingval_to = -9999999 Then missingval_to = missingval_from
        ' Cleared first so the caller sees only this call's messages; every later message is
        ' appended with &= or &.
        ErrorMsg = ""
        ' The flag is changed before the window is computed, so CalcNewWindowCoordsOnly receives
        ' the adjusted value.
        If FillSpatialGaps Then CorrectSpatialOverflow = False  '' Otherwise there are unwanted gaps introduced by bilinear resampling.
        ' I.e. if FillSpatialGaps is true then adjacent pixels can't be MVs and the missingval_ parameters are ignored in the rest of the code

        Dim newwin_startcol, newwin_startrow, newwin_endcol, newwin_endrow As Integer
        ' The four window bounds come back ByRef as column/row indices into inparray. They may be
        ' negative or past ncols-1/nrows-1, and each of the two branches below decides how much of
        ' that is allowed. The -9999 lon/lat defaults are passed on as they are.
        WindowGrid.CalcNewWindowCoordsOnly(inphdr, CorrectSpatialOverflow, minlon, maxlon, minlat, maxlat, newwin_startcol, newwin_startrow, newwin_endcol, newwin_endrow, newhdr)

        ' Two regimes. Without gap filling, the window must lie wholly inside the image. With gap
        ' filling, any overlap is enough.
        If Not FillSpatialGaps Then

            ' Strict containment test. For example, with ncols = 100 an end column of 100 is
            ' rejected, because the last valid column index is 99.
            If newwin_startcol >= 0 And newwin_startrow >= 0 And newwin_endcol <= inphdr.ncols - 1 And newwin_endrow <= inphdr.nrows - 1 Then

                Dim i, j As Integer

                'New Method - from window to window
                ReDim outarray(CInt(newhdr.ncols) - 1, CInt(newhdr.nrows) - 1)  'Here the input parameter outparray is not used.

                ' Exact Double comparison of the cell sizes. Only identical sizes take the
                ' direct-copy path; any other size, however close, goes through the
                ' projection-based loop.
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    'Origianl Method - from point to point. Faster but only if xdim and ydim permit.
                    For j = newwin_startrow To newwin_endrow
                        Dim linenum As Integer = j * inphdr.ncols
                        For i = newwin_startcol To newwin_endcol
                            ' The window is shifted to the output origin. With newwin_startcol =
                            ' 10, input column 10 lands in output column 0. This relies on
                            ' newhdr.ncols and newhdr.nrows matching the window width and height
                            ' (endcol - startcol + 1); otherwise the output index runs past the
                            ' array just allocated.
                            outarray(i - newwin_startcol, j - newwin_startrow) = inparray(i, j)
                        Next
                    Next
                Else
                    Dim x As Integer
                    Dim y As Integer
                    Dim cx As Double
                    Dim cy As Double
                    Dim ix As Integer
                    Dim iy As Integer
                    ' The technique is fixed for the whole call. Any value other than
                    ' NearestNeighbour or BilinearInterpolation passes the ring test below but
                    ' matches no Case, so those cells keep 0.
                    Dim ResTech As gisTypes.ResamplingTechnique = ResampleMethod
                    Dim ll1, ll2, ll3, ll4, lonstep, latstep, out1, out2, out3, out4, outb As Double '' varinames taken from centreofpixel procedure
                    Dim resb1, resb2, resb3, resb4 As Double '' raster values for bilinear interpolation of nearby points

                    ' Every output cell is visited, columns in the outer loop. Each cell is
                    ' computed independently from inparray, so the order does not affect the
                    ' result.
                    For x = 0 To outarray.GetUpperBound(0)
                        For y = 0 To outarray.GetUpperBound(1)
                            ' Converts output cell (x, y) through the new header's origin and cell
                            ' size into the lon/lat pair lonstep/latstep. That pair is the target
                            ' point for both nearest-neighbour lookup and interpolation.
                            Projection.xy_ctr2ll(x, y, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, lonstep, latstep)
                            ' Maps the target point back into input column/row (ix, iy) using the
                            ' input header, so both grids meet in map coordinates.
                            Projection.ll2xy(lonstep, latstep, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, ix, iy)
                            ' Both the 3x3 kernel and the 2x2 bilinear block read ix-1 to ix+1 and
                            ' iy-1 to iy+1, so the whole ring must exist for them. Nearest-neighbour
                            ' needs only the cell (ix, iy) itself. Skipped output cells keep the
                            ' value 0 that ReDim gave them.
                            If ResTech = gisTypes.ResamplingTechnique.NearestNeighbour Then
                                If ix < 0 OrElse ix > inparray.GetUpperBound(0) OrElse iy < 0 OrElse iy > inparray.GetUpperBound(1) Then Continue For
                            ElseIf ix - 1 < 0 OrElse ix + 1 > inparray.GetUpperBound(0) OrElse iy - 1 < 0 OrElse iy + 1 > inparray.GetUpperBound(1) Then
                                Continue For
                            End If
                            ' By this point the ring test has guaranteed that every index the
                            ' chosen technique reads lies inside inparray.
                            Select Case ResTech
                                Case gisTypes.ResamplingTechnique.NearestNeighbour
                                    ' Nearest neighbour copies the input cell containing the
                                    ' target point; no conversion is needed because both arrays
                                    ' share the element type.
                                    outarray(x, y) = inparray(ix, iy)
                                Case gisTypes.ResamplingTechnique.BilinearInterpolation
                                    ' cx/cy is the map position of input cell (ix, iy). The sides
                                    ' of the target point (lonstep, latstep) on which it falls
                                    ' pick which 2x2 block of neighbours is interpolated.
                                    Projection.xy_ctr2ll(ix, iy, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, cx, cy)
                                    ' The missing-value path runs only when both bounds are set,
                                    ' which after the defaulting at the top means at least
                                    ' missingval_from was given.
                                    If Not missingval_from = -9999999 And Not missingval_to = -9999999 Then
                                        'If first calculate a missingvalue-free local average filter with 3x3 kernel
                                        Dim kern(3, 3) As Short '' The kernel
                                        'Ensure that there are less than 5 missingvalues around. If less that 5 then calculate the kernel raster values replacing MV with average of closest neighbours (Moving window of 3 X 3)
                                        Dim counter As Integer = 0
                                        ' Counts how many of the nine cells in the 3x3 block
                                        ' around (ix, iy) fall in the missing range. The offsets
                                        ' run symmetrically from -1 to 1, so subtracting them
                                        ' visits the same nine cells as adding them would.
                                        Dim ki, kj As Integer
                                        For ki = -1 To 1
                                            For kj = -1 To 1
                                                If inparray(ix - ki, iy - kj) >= missingval_from And inparray(ix - ki, iy - kj) <= missingval_to Then counter += 1
                                            Next
                                        Next
                                        ' At most four missing cells out of nine are tolerated.
                                        ' For example, five missing neighbours skip interpolation,
                                        ' and the output cell is set to missingval_from.
                                        If counter < 5 Then
                                            ' r and c are column and row offsets from -1 to 1.
                                            ' Stored at kern(r + 2, c + 2), they fill indices
                                            ' 1..3, so kern(1, 1) is cell (ix-1, iy-1), kern(2, 2)
                                            ' is (ix, iy) and kern(3, 3) is (ix+1, iy+1).
                                            For r = -1 To 1
                                                For c = -1 To 1
                                                    Dim px As Integer = ix + r
                                                    Dim py As Integer = iy + c
                                                    ' A missing cell in the block is replaced by the
                                                    ' average of its own 3x3 neighbourhood, so the 2x2
                                                    ' interpolation below never mixes in a raw missing
                                                    ' value.
                                                    If inparray(px, py) >= missingval_from And inparray(px, py) <= missingval_to Then
                                                        'Replace the rater value that is a missingvalue with the average local 3x3 local area
                                                        Dim filterwin(9) As Short '' Holds the current 3x3 window values
                                                        ' filterwin has ten slots (0..9). w is incremented
                                                        ' before each write, so the nine neighbours go to
                                                        ' slots 1..9 and slot 0 always keeps
                                                        ' missingval_from.
                                                        For k = 0 To 9
                                                            ' Every slot starts as missingval_from. A neighbour
                                                            ' that lies outside the grid then looks the same as
                                                            ' a missing value when the window is averaged.
                                                            filterwin(k) = CShort(missingval_from)
                                                        Next
                                                        Dim w As Integer = 0
                                                        Dim u, v As Integer
                                                        For u = -1 To 1
                                                            For v = -1 To 1
                                                                w += 1
                                                                ' px and py are always inside the grid thanks to the
                                                                ' ring test, but their own neighbours can sit one
                                                                ' step outside at the image edge, so each is checked
                                                                ' before reading.
                                                                If px + u >= 0 AndAlso py + v >= 0 And px + u <= inparray.GetUpperBound(0) And py + v <= inparray.GetUpperBound(1) Then
                                                                    filterwin(w) = CShort(inparray(px + u, py + v))
                                                                    ' Every missing value is normalised to the single
                                                                    ' value missingval_from. That is the same value
                                                                    ' passed to ImageGlobalStatistics.Average as its
                                                                    ' second argument, and the same value out-of-grid
                                                                    ' slots already hold.
                                                                    If filterwin(w) >= missingval_from And filterwin(w) <= missingval_to Then filterwin(w) = CShort(missingval_from)
                                                                End If
                                                            Next
                                                        Next
                                                        ' The neighbourhood average becomes the kernel entry
                                                        ' for this missing cell; the conversion back to
                                                        ' Short fits the kernel's element type.
                                                        kern(r + 2, c + 2) = CShort(ImageGlobalStatistics.Average(filterwin, missingval_from))
                                                    Else
                                                        'If not MV then use original raster value
                                                        kern(r + 2, c + 2) = inparray(px, py)
                                                    End If
                                                Next
                                            Next
                                            'SEPERATE ARRAY KERNEL AND RUN THE REST ON THE KRENEL
                                            If cx > lonstep AndAlso cy < latstep Then
                                                'Quadrant 1 (I.E. cx > lonstep and cy < latstep
                                                ll1 = cx - inphdr.xdim
                                                ' Quadrant 1 uses the block of columns ix-1..ix and
                                                ' rows iy-1..iy. The first row of the block (resb1
                                                ' left, resb2 right) is placed at cy + ydim, and the
                                                ' second row (resb4 left, resb3 right) at cy. The
                                                ' two columns sit at cx - xdim and cx.
                                                ll2 = cy + inphdr.ydim
                                                resb1 = kern(1, 1)
                                                ll3 = cx
                                                ll4 = cy + inphdr.ydim
                                                resb2 = kern(2, 1)
                                                out1 = cx
                                                out2 = cy
                                                resb3 = kern(2, 2)
                                                out3 = cx - inphdr.xdim
                                                out4 = cy
                                                resb4 = kern(1, 2)
                                            ElseIf cx <= lonstep AndAlso cy < latstep Then
                                                'Quadrant 2 (I.E. cx <= lonstep and cy < latstep
                                                ll1 = cx
                                                ll2 = cy + inphdr.ydim
                                                ' Quadrant 2 uses columns ix..ix+1 and rows
                                                ' iy-1..iy, so the block lies to the other side of
                                                ' cx from quadrant 1 along x.
                                                resb1 = kern(2, 1)
                                                ll3 = cx + inphdr.xdim
                                                ll4 = cy + inphdr.ydim
                                                resb2 = kern(3, 1)
                                                out1 = cx + inphdr.xdim
                                                out2 = cy
                                                resb3 = kern(3, 2)
                                                out3 = cx
                                                out4 = cy
                                                resb4 = kern(2, 2)
                                            ElseIf cx <= lonstep AndAlso cy >= latstep Then
                                                'Quadrant 3 (I.E. cx <= lonstep and cy >= latstep
                                                ll1 = cx
                                                ll2 = cy
                                                ' Quadrant 3 uses columns ix..ix+1 and rows
                                                ' iy..iy+1. The first row is now at cy and the
                                                ' second at cy - ydim.
                                                resb1 = kern(2, 2)
                                                ll3 = cx + inphdr.xdim
                                                ll4 = cy
                                                resb2 = kern(3, 2)
                                                out1 = cx + inphdr.xdim
                                                out2 = cy - inphdr.ydim
                                                resb3 = kern(3, 3)
                                                out3 = cx
                                                out4 = cy - inphdr.ydim
                                                resb4 = kern(2, 3)
                                            ElseIf cx > lonstep AndAlso cy >= latstep Then
                                                'Quadrant 4(I.E. cx > lonstep and cy >= latstep
                                                ll1 = cx - inphdr.xdim
                                                ll2 = cy
                                                ' Quadrant 4 uses columns ix-1..ix and rows
                                                ' iy..iy+1. The four quadrant tests together cover
                                                ' every ordering of cx against lonstep and cy
                                                ' against latstep, so exactly one branch runs.
                                                resb1 = kern(1, 2)
                                                ll3 = cx
                                                ll4 = cy
                                                resb2 = kern(2, 2)
                                                out1 = cx
                                                out2 = cy - inphdr.ydim
                                                resb3 = kern(2, 3)
                                                out3 = cx - inphdr.xdim
                                                out4 = cy - inphdr.ydim
                                                resb4 = kern(1, 3)
                                            End If
                                            Dim outet1, outet2 As Double
                                            ' outet1 interpolates along x between the second row's
                                            ' left (resb4 at out3) and right (resb3 at out1)
                                            ' values at lonstep. outet2 does the same for the
                                            ' first row, from resb1 at ll1 to resb2 at ll3.
                                            outet1 = resb4 + CDbl(((resb3 - resb4) * (lonstep - out3)) / (out1 - out3))
                                            outet2 = resb1 + CDbl(((resb2 - resb1) * (lonstep - ll1)) / (ll3 - ll1))
                                            Dim midout2, midout3 As Double
                                            ' Each row's y position is taken as the mean of its
                                            ' two stored y values. Both values are the same within
                                            ' a row, so these equal the row's y coordinate.
                                            midout2 = (ll2 + ll4) / 2
                                            midout3 = (out2 + out4) / 2
                                            ' Linear interpolation in y between the two row
                                            ' results. For example, quadrant 3 with cx = cy = 0,
                                            ' xdim = ydim = 1, target (0.25, -0.5) and corners
                                            ' resb1 = 10, resb2 = 20, resb3 = 40, resb4 = 30 gives
                                            ' outet1 = 32.5 and outet2 = 12.5. The y step then
                                            ' gives 32.5 + (12.5 - 32.5) * 0.5 = 22.5.
                                            outb = outet1 + CDbl(((outet2 - outet1) * (latstep - midout3)) / (midout2 - midout3))
                                            ' CByte rounds half to even, so the 22.5 of that
                                            ' example stores 22. A value outside 0..255 raises
                                            ' OverflowException.
                                            outarray(x, y) = CByte(outb)
                                        Else
                                            ' missingval_from must lie in 0..255 for this Byte
                                            ' overload, otherwise CByte raises OverflowException.
                                            outarray(x, y) = CByte(missingval_from)
                                        End If
                                    Else
                                        ' Without missing-value handling, the same four-quadrant
                                        ' selection reads the corners straight from inparray. The
                                        ' ring test made every ix±1 and iy±1 index valid.
                                        If cx > lonstep AndAlso cy < latstep Then
                                            'Quadrant 1 (I.E. cx > lonstep and cy < latstep
                                            ll1 = cx - inphdr.xdim
                                            ll2 = cy + inphdr.ydim
                                            resb1 = inparray(ix - 1, iy - 1)
                                            ll3 = cx
                                            ll4 = cy + inphdr.ydim
                                            resb2 = inparray(ix, iy - 1)
                                            out1 = cx
                                            out2 = cy
                                            resb3 = inparray(ix, iy)
                                            out3 = cx - inphdr.xdim
                                            out4 = cy
                                            resb4 = inparray(ix - 1, iy)
                                        ElseIf cx <= lonstep AndAlso cy < latstep Then
                                            'Quadrant 2 (I.E. cx <= lonstep and cy < latstep
                                            ll1 = cx
                                            ll2 = cy + inphdr.ydim
                                            resb1 = inparray(ix, iy - 1)
                                            ll3 = cx + inphdr.xdim
                                            ll4 = cy + inphdr.ydim
                                            resb2 = inparray(ix + 1, iy - 1)
                                            out1 = cx + inphdr.xdim
                                            out2 = cy
                                            resb3 = inparray(ix + 1, iy)
                                            out3 = cx
                                            out4 = cy
                                            resb4 = inparray(ix, iy)
                                        ElseIf cx <= lonstep AndAlso cy >= latstep Then
                                            'Quadrant 3 (I.E. cx <= lonstep and cy >= latstep
                                            ll1 = cx
                                            ll2 = cy
                                            resb1 = inparray(ix, iy)
                                            ll3 = cx + inphdr.xdim
                                            ll4 = cy
                                            resb2 = inparray(ix + 1, iy)
                                            out1 = cx + inphdr.xdim
                                            out2 = cy - inphdr.ydim
                                            resb3 = inparray(ix + 1, iy + 1)
                                            out3 = cx
                                            out4 = cy - inphdr.ydim
                                            resb4 = inparray(ix, iy + 1)
                                        ElseIf cx > lonstep AndAlso cy >= latstep Then
                                            'Quadrant 4(I.E. cx > lonstep and cy >= latstep
                                            ll1 = cx - inphdr.xdim
                                            ll2 = cy
                                            resb1 = inparray(ix - 1, iy)
                                            ll3 = cx
                                            ll4 = cy
                                            resb2 = inparray(ix, iy)
                                            out1 = cx
                                            out2 = cy - inphdr.ydim
                                            resb3 = inparray(ix, iy + 1)
                                            out3 = cx - inphdr.xdim
                                            out4 = cy - inphdr.ydim
                                            resb4 = inparray(ix - 1, iy + 1)
                                        End If
                                        Dim outet1, outet2 As Double
                                        outet1 = resb4 + CDbl(((resb3 - resb4) * (lonstep - out3)) / (out1 - out3))
                                        outet2 = resb1 + CDbl(((resb2 - resb1) * (lonstep - ll1)) / (ll3 - ll1))
                                        Dim midout2, midout3 As Double
                                        midout2 = (ll2 + ll4) / 2
                                        midout3 = (out2 + out4) / 2
                                        outb = outet1 + CDbl(((outet2 - outet1) * (latstep - midout3)) / (midout2 - midout3))
                                        ' Same interpolation as in the kernel branch, applied to
                                        ' raw cell values; the result is rounded to Byte in the
                                        ' same way.
                                        outarray(x, y) = CByte(outb)
                                    End If
                            End Select
                        Next
                    Next
                End If

                ' Assigning to the function name sets the return value; execution falls through to
                ' End Function.
                Resample = True
            Else
                ' Rejection path. outarray is not reallocated, so the caller's array is left as it
                ' was passed in.
                ErrorMsg = ErrorMsg & "New window coordinates are outside the limits of the current image. Please specify different coords" & vbCrLf
                ' Each violated side adds its own line. The image's extent is rebuilt from the
                ' header; for example, ulxmap = 10, ncols = 100 and xdim = 0.5 report a largest
                ' longitude of 59.5.
                If newwin_startcol < 0 Then ErrorMsg &= "Min longitude specified (" & Math.Round(minlon, 5) & ") is smaller than image's (" & Math.Round(inphdr.ulxmap, 5) & ")" & vbCrLf
                ' The image's other latitude edge is taken as ulymap plus (nrows - 1) row steps of
                ' ydim.
                If newwin_startrow < 0 Then ErrorMsg &= "Min latitude specified (" & Math.Round(minlat, 5) & ") is smaller than image's (" & Math.Round(inphdr.ulymap + (inphdr.nrows - 1) * inphdr.ydim, 5) & ")" & vbCrLf
                If newwin_endcol >= inphdr.ncols Then ErrorMsg &= "Max longitude specified (" & Math.Round(maxlon, 5) & ") is larger than image's (" & Math.Round(inphdr.ulxmap + (inphdr.ncols - 1) * inphdr.xdim, 5) & ")" & vbCrLf
                If newwin_endrow >= inphdr.nrows Then ErrorMsg &= "Max latitude specified (" & Math.Round(maxlat, 5) & ") is larger than image's (" & Math.Round(inphdr.ulymap, 5) & ")" & vbCrLf
                Resample = False
            End If

        Else

            ' The window is refused only when it does not overlap the image. A window that only
            ' partly covers the image is accepted, and the uncovered cells keep the fill value.
            If newwin_startcol <= inphdr.ncols - 1 And newwin_endcol >= 0 And newwin_startrow <= inphdr.nrows - 1 And newwin_endrow >= 0 Then

                ' Only i and j are used below; each pass fills outarray in full from scratch.
                Dim i, j As Integer, counter As Integer = 0
                ' The output is sized from newhdr even though the window may extend beyond the
                ' image on any side.
                ReDim outarray(CInt(newhdr.ncols) - 1, CInt(newhdr.nrows) - 1)
                'Populate the whole outarray with the value specified by paramenter SpatialGapFillValue (default = 255)
                For i = 0 To outarray.GetUpperBound(0)
                    For j = 0 To outarray.GetUpperBound(1)
                        ' The fill value is written everywhere first. Cells that receive no input
                        ' data afterwards keep it, which is what closes the spatial gaps.
                        outarray(i, j) = SpatialGapFillValue
                    Next
                Next
                ' Same exact cell-size test as in the strict branch, choosing a direct copy over
                ' projection.
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    ' Origianl Method - from point to point. Faster but only if xdim and ydim permit.
                    For j = newwin_startrow To newwin_endrow
                        For i = newwin_startcol To newwin_endcol
                            ' Every index is checked on both arrays because the window may start
                            ' before or end after the image. For example, newwin_startcol = -3
                            ' skips i = -3..-1, and input column 0 goes to output column 3.
                            If i - newwin_startcol >= 0 And i - newwin_startcol <= outarray.GetUpperBound(0) And i <= inparray.GetUpperBound(0) And i >= 0 _
                            AndAlso j - newwin_startrow >= 0 And j - newwin_startrow <= outarray.GetUpperBound(1) And j <= inparray.GetUpperBound(1) And j >= 0 Then
                                outarray(i - newwin_startcol, j - newwin_startrow) = inparray(i, j)
                            End If
                        Next
                    Next
                Else
                    ' Only nearest-neighbour sampling happens here; ResampleMethod is not
                    ' consulted in this branch.
                    Dim x, y, ix, iy As Integer
                    Dim cx, cy As Double
                    For x = 0 To outarray.GetUpperBound(0)
                        For y = 0 To outarray.GetUpperBound(1)
                            ' The pair written by xy2ll is passed to ll2xy in the same argument
                            ' positions, so the order xy2ll fills them is the order ll2xy
                            ' receives.
                            Projection.xy2ll(x, y, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, cy, cx)
                            Projection.ll2xy(cy, cx, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, ix, iy)
                            ' Output cells whose position maps outside the input keep the fill
                            ' value written above.
                            If ix >= 0 AndAlso ix <= inparray.GetUpperBound(0) AndAlso iy >= 0 AndAlso iy <= inparray.GetUpperBound(1) Then
                                outarray(x, y) = inparray(ix, iy)
                            End If
                        Next
                    Next
                End If

                ' True means at least part of the window overlapped the image, even if most of the
                ' output holds the fill value.
                Resample = True
            Else
                ' This is reached only when the window does not overlap the image.
                ErrorMsg = ErrorMsg & "New window coordinates completely exclude the current image. Please specify different coords or a different image" & vbCrLf
                ' Reached only when the window misses the image on some side; outarray keeps
                ' whatever the caller passed in.
                Resample = False
            End If
        End If


    End Function
#End Region

#Region "Resample for Integer Arrays"

    ' Resamples an Image  ***********************************************
    Public Shared Function Resample(ByVal inparray(,) As Integer, ByVal inphdr As gisTypes.BilHeader, ByRef outarray(,) As Integer, ByVal newhdr As gisTypes.BilHeader, ByRef ErrorMsg As String, _
                                        Optional ByVal ResampleMethod As gisTypes.ResamplingTechnique = gisTypes.ResamplingTechnique.NearestNeighbour, _
                                    Optional ByVal CorrectSpatialOverflow As Boolean = True, _
                                    Optional ByVal FillSpatialGaps As Boolean = False, _
                                    Optional ByVal SpatialGapFillValue As Byte = 255, _
                                    Optional ByVal minlon As Double = -9999, Optional ByVal minlat As Double = -9999, Optional ByVal maxlon As Double = -9999, Optional ByVal maxlat As Double = -9999, _
                                    Optional ByVal missingval_from As Integer = -9999999, Optional ByVal missingval_to As Integer = -9999999) As Boolean
        ' Same defaulting as the Byte overload: a lone missingval_from turns the missing range
        ' into that single value.
        If missingval_from <> -9999999 And missingval_to = -9999999 Then missingval_to = missingval_from
        ErrorMsg = ""
        ' As in the Byte overload, gap filling forces the overflow correction off before the
        ' window is computed.
        If FillSpatialGaps Then CorrectSpatialOverflow = False  '' Otherwise there are unwanted gaps introduced by bilinear resampling.
        ' I.e. if FillSpatialGaps is true then adjacent pixels can't be MVs and the missingval_ parameters are ignored in the rest of the code

        Dim newwin_startcol, newwin_startrow, newwin_endcol, newwin_endrow As Integer
        ' Returns the column/row window of the requested lon/lat box. Its bounds may fall outside
        ' the image, and the branches below judge that.
        WindowGrid.CalcNewWindowCoordsOnly(inphdr, CorrectSpatialOverflow, minlon, maxlon, minlat, maxlat, newwin_startcol, newwin_startrow, newwin_endcol, newwin_endrow, newhdr)

        If Not FillSpatialGaps Then

            ' Strict containment: every window index must be a valid column/row of inparray.
            If newwin_startcol >= 0 And newwin_startrow >= 0 And newwin_endcol <= inphdr.ncols - 1 And newwin_endrow <= inphdr.nrows - 1 Then

                Dim i, j As Integer

                'New Method - from window to window
                ReDim outarray(CInt(newhdr.ncols) - 1, CInt(newhdr.nrows) - 1)  'Here the input parameter outparray is not used.

                ' Exact cell-size equality selects the direct copy.
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    'Origianl Method - from point to point. Faster but only if xdim and ydim permit.
                    For j = newwin_startrow To newwin_endrow
                        Dim linenum As Integer = j * inphdr.ncols
                        For i = newwin_startcol To newwin_endcol
                            ' Window-to-output shift, as in the Byte overload; newhdr's size must
                            ' match the window width and height.
                            outarray(i - newwin_startcol, j - newwin_startrow) = inparray(i, j)
                        Next
                    Next
                Else
                    Dim x As Integer
                    Dim y As Integer
                    Dim cx As Double
                    Dim cy As Double
                    Dim ix As Integer
                    Dim iy As Integer
                    Dim ResTech As gisTypes.ResamplingTechnique = ResampleMethod
                    Dim ll1, ll2, ll3, ll4, lonstep, latstep, out1, out2, out3, out4, outb As Double '' varinames taken from centreofpixel procedure
                    Dim resb1, resb2, resb3, resb4 As Double '' raster values for bilinear interpolation of nearby points

                    ' Per-cell projection loop, identical in flow to the Byte overload but
                    ' carrying Integer values.
                    For x = 0 To outarray.GetUpperBound(0)
                        For y = 0 To outarray.GetUpperBound(1)
                            Projection.xy_ctr2ll(x, y, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, lonstep, latstep)
                            ' Target point back to input column/row; the ring test below depends
                            ' on the technique.
                            Projection.ll2xy(lonstep, latstep, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, ix, iy)
                            ' Same ring test as the Byte version. Nearest-neighbour needs only the
                            ' cell (ix, iy) itself; skipped output cells stay 0.
                            If ResTech = gisTypes.ResamplingTechnique.NearestNeighbour Then
                                If ix < 0 OrElse ix > inparray.GetUpperBound(0) OrElse iy < 0 OrElse iy > inparray.GetUpperBound(1) Then Continue For
                            ElseIf ix - 1 < 0 OrElse ix + 1 > inparray.GetUpperBound(0) OrElse iy - 1 < 0 OrElse iy + 1 > inparray.GetUpperBound(1) Then
                                Continue For
                            End If
                            Select Case ResTech
                                Case gisTypes.ResamplingTechnique.NearestNeighbour
                                    ' Nearest neighbour copies the containing input cell
                                    ' unchanged.
                                    outarray(x, y) = inparray(ix, iy)
                                Case gisTypes.ResamplingTechnique.BilinearInterpolation
                                    ' Position of input cell (ix, iy), used to pick the quadrant
                                    ' around the target point.
                                    Projection.xy_ctr2ll(ix, iy, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, cx, cy)
                                    If Not missingval_from = -9999999 And Not missingval_to = -9999999 Then
                                        'If first calculate a missingvalue-free local average filter with 3x3 kernel
                                        Dim kern(3, 3) As Integer '' The kernel
                                        'Ensure that there are less than 5 missingvalues around. If less that 5 then calculate the kernel raster values replacing MV with average of closest neighbours (Moving window of 3 X 3)
                                        Dim counter As Integer = 0
                                        Dim ki, kj As Integer
                                        For ki = -1 To 1
                                            For kj = -1 To 1
                                                ' Counts missing cells in the 3x3 block around (ix,
                                                ' iy). Because the offsets are symmetric, the
                                                ' subtraction covers the same nine cells.
                                                If inparray(ix - ki, iy - kj) >= missingval_from And inparray(ix - ki, iy - kj) <= missingval_to Then counter += 1
                                            Next
                                        Next
                                        ' Fewer than five missing cells out of nine allows
                                        ' interpolation; otherwise the output gets missingval_from
                                        ' directly.
                                        If counter < 5 Then
                                            For r = -1 To 1
                                                For c = -1 To 1
                                                    ' kern(r + 2, c + 2) maps offsets -1..1 to indices
                                                    ' 1..3, with kern(2, 2) holding (ix, iy).
                                                    Dim px As Integer = ix + r
                                                    Dim py As Integer = iy + c
                                                    If inparray(px, py) >= missingval_from And inparray(px, py) <= missingval_to Then
                                                        'Replace the rater value that is a missingvalue with the average local 3x3 local area
                                                        Dim filterwin(9) As Double '' Holds the current 3x3 window values
                                                        For k = 0 To 9
                                                            filterwin(k) = missingval_from
                                                        Next
                                                        Dim w As Integer = 0
                                                        Dim u, v As Integer
                                                        For u = -1 To 1
                                                            For v = -1 To 1
                                                                w += 1
                                                                ' Neighbours of an edge-of-ring cell can fall one
                                                                ' step outside the grid; those slots stay at
                                                                ' missingval_from.
                                                                If px + u >= 0 AndAlso py + v >= 0 And px + u <= inparray.GetUpperBound(0) And py + v <= inparray.GetUpperBound(1) Then
                                                                    filterwin(w) = inparray(px + u, py + v)
                                                                    ' Missing values are collapsed to missingval_from,
                                                                    ' the value handed to ImageGlobalStatistics.Average.
                                                                    If filterwin(w) >= missingval_from And filterwin(w) <= missingval_to Then filterwin(w) = missingval_from
                                                                End If
                                                            Next
                                                        Next
                                                        ' The neighbourhood average replaces the missing
                                                        ' cell in the kernel, converted to Integer.
                                                        kern(r + 2, c + 2) = CInt(ImageGlobalStatistics.Average(filterwin, missingval_from))
                                                    Else
                                                        'If not MV then use original raster value
                                                        kern(r + 2, c + 2) = inparray(px, py)
                                                    End If
                                                Next
                                            Next
                                            'SEPERATE ARRAY KERNEL AND RUN THE REST ON THE KRENEL
                                            If cx > lonstep AndAlso cy < latstep Then
                                                'Quadrant 1 (I.E. cx > lonstep and cy < latstep
                                                ll1 = cx - inphdr.xdim
                                                ll2 = cy + inphdr.ydim
                                                ' Quadrant 1 block: columns ix-1..ix, rows iy-1..iy,
                                                ' with the first row at cy + ydim and the second at
                                                ' cy.
                                                resb1 = kern(1, 1)
                                                ll3 = cx
                                                ll4 = cy + inphdr.ydim
                                                resb2 = kern(2, 1)
                                                out1 = cx
                                                out2 = cy
                                                resb3 = kern(2, 2)
                                                out3 = cx - inphdr.xdim
                                                out4 = cy
                                                resb4 = kern(1, 2)
                                            ElseIf cx <= lonstep AndAlso cy < latstep Then
                                                'Quadrant 2 (I.E. cx <= lonstep and cy < latstep
                                                ll1 = cx
                                                ll2 = cy + inphdr.ydim
                                                ' Quadrant 2 block: columns ix..ix+1, rows iy-1..iy.
                                                resb1 = kern(2, 1)
                                                ll3 = cx + inphdr.xdim
                                                ll4 = cy + inphdr.ydim
                                                resb2 = kern(3, 1)
                                                out1 = cx + inphdr.xdim
                                                out2 = cy
                                                resb3 = kern(3, 2)
                                                out3 = cx
                                                out4 = cy
                                                resb4 = kern(2, 2)
                                            ElseIf cx <= lonstep AndAlso cy >= latstep Then
                                                'Quadrant 3 (I.E. cx <= lonstep and cy >= latstep
                                                ll1 = cx
                                                ll2 = cy
                                                ' Quadrant 3 block: columns ix..ix+1, rows iy..iy+1,
                                                ' with the second row at cy - ydim.
                                                resb1 = kern(2, 2)
                                                ll3 = cx + inphdr.xdim
                                                ll4 = cy
                                                resb2 = kern(3, 2)
                                                out1 = cx + inphdr.xdim
                                                out2 = cy - inphdr.ydim
                                                resb3 = kern(3, 3)
                                                out3 = cx
                                                out4 = cy - inphdr.ydim
                                                resb4 = kern(2, 3)
                                            ElseIf cx > lonstep AndAlso cy >= latstep Then
                                                'Quadrant 4(I.E. cx > lonstep and cy >= latstep
                                                ll1 = cx - inphdr.xdim
                                                ll2 = cy
                                                ' Quadrant 4 block: columns ix-1..ix, rows iy..iy+1.
                                                resb1 = kern(1, 2)
                                                ll3 = cx
                                                ll4 = cy
                                                resb2 = kern(2, 2)
                                                out1 = cx
                                                out2 = cy - inphdr.ydim
                                                resb3 = kern(2, 3)
                                                out3 = cx - inphdr.xdim
                                                out4 = cy - inphdr.ydim
                                                resb4 = kern(1, 3)
                                            End If
                                            Dim outet1, outet2 As Double
                                            ' Interpolation along x in each row, then along y
                                            ' between the row results, as traced in the Byte
                                            ' overload's example.
                                            outet1 = resb4 + CDbl(((resb3 - resb4) * (lonstep - out3)) / (out1 - out3))
                                            outet2 = resb1 + CDbl(((resb2 - resb1) * (lonstep - ll1)) / (ll3 - ll1))
                                            Dim midout2, midout3 As Double
                                            midout2 = (ll2 + ll4) / 2
                                            midout3 = (out2 + out4) / 2
                                            outb = outet1 + CDbl(((outet2 - outet1) * (latstep - midout3)) / (midout2 - midout3))
                                            ' CInt rounds half to even, so an interpolated 22.5
                                            ' becomes 22; Integer holds the full range of any mix
                                            ' of Integer corners.
                                            outarray(x, y) = CInt(outb)
                                        Else
                                            ' Too many missing cells: the output cell gets
                                            ' missingval_from as is, with no range restriction for
                                            ' Integer.
                                            outarray(x, y) = missingval_from
                                        End If
                                    Else
                                        ' Raw-value bilinear path, taken when missing values are
                                        ' not configured; the ring test guarantees every neighbour
                                        ' index.
                                        If cx > lonstep AndAlso cy < latstep Then
                                            'Quadrant 1 (I.E. cx > lonstep and cy < latstep
                                            ll1 = cx - inphdr.xdim
                                            ll2 = cy + inphdr.ydim
                                            resb1 = inparray(ix - 1, iy - 1)
                                            ll3 = cx
                                            ll4 = cy + inphdr.ydim
                                            resb2 = inparray(ix, iy - 1)
                                            out1 = cx
                                            out2 = cy
                                            resb3 = inparray(ix, iy)
                                            out3 = cx - inphdr.xdim
                                            out4 = cy
                                            resb4 = inparray(ix - 1, iy)
                                        ElseIf cx <= lonstep AndAlso cy < latstep Then
                                            'Quadrant 2 (I.E. cx <= lonstep and cy < latstep
                                            ll1 = cx
                                            ll2 = cy + inphdr.ydim
                                            resb1 = inparray(ix, iy - 1)
                                            ll3 = cx + inphdr.xdim
                                            ll4 = cy + inphdr.ydim
                                            resb2 = inparray(ix + 1, iy - 1)
                                            out1 = cx + inphdr.xdim
                                            out2 = cy
                                            resb3 = inparray(ix + 1, iy)
                                            out3 = cx
                                            out4 = cy
                                            resb4 = inparray(ix, iy)
                                        ElseIf cx <= lonstep AndAlso cy >= latstep Then
                                            'Quadrant 3 (I.E. cx <= lonstep and cy >= latstep
                                            ll1 = cx
                                            ll2 = cy
                                            resb1 = inparray(ix, iy)
                                            ll3 = cx + inphdr.xdim
                                            ll4 = cy
                                            resb2 = inparray(ix + 1, iy)
                                            out1 = cx + inphdr.xdim
                                            out2 = cy - inphdr.ydim
                                            resb3 = inparray(ix + 1, iy + 1)
                                            out3 = cx
                                            out4 = cy - inphdr.ydim
                                            resb4 = inparray(ix, iy + 1)
                                        ElseIf cx > lonstep AndAlso cy >= latstep Then
                                            'Quadrant 4(I.E. cx > lonstep and cy >= latstep
                                            ll1 = cx - inphdr.xdim
                                            ll2 = cy
                                            resb1 = inparray(ix - 1, iy)
                                            ll3 = cx
                                            ll4 = cy
                                            resb2 = inparray(ix, iy)
                                            out1 = cx
                                            out2 = cy - inphdr.ydim
                                            resb3 = inparray(ix, iy + 1)
                                            out3 = cx - inphdr.xdim
                                            out4 = cy - inphdr.ydim
                                            resb4 = inparray(ix - 1, iy + 1)
                                        End If
                                        Dim outet1, outet2 As Double
                                        outet1 = resb4 + CDbl(((resb3 - resb4) * (lonstep - out3)) / (out1 - out3))
                                        outet2 = resb1 + CDbl(((resb2 - resb1) * (lonstep - ll1)) / (ll3 - ll1))
                                        Dim midout2, midout3 As Double
                                        midout2 = (ll2 + ll4) / 2
                                        midout3 = (out2 + out4) / 2
                                        outb = outet1 + CDbl(((outet2 - outet1) * (latstep - midout3)) / (midout2 - midout3))
                                        ' Same interpolation on raw cell values, rounded with
                                        ' CInt.
                                        outarray(x, y) = CInt(outb)
                                    End If
                            End Select
                        Next
                    Next
                End If

                ' Success; the function's return value is set by name.
                Resample = True
            Else
                ' Rejection path; outarray is not reallocated, and each violated side adds its own
                ' message line.
                ErrorMsg = ErrorMsg & "New window coordinates are outside the limits of the current image. Please specify different coords" & vbCrLf
                If newwin_startcol < 0 Then ErrorMsg &= "Min longitude specified (" & Math.Round(minlon, 5) & ") is smaller than image's (" & Math.Round(inphdr.ulxmap, 5) & ")" & vbCrLf
                ' The image's other latitude edge is ulymap plus (nrows - 1) steps of ydim,
                ' mirroring the Byte overload.
                If newwin_startrow < 0 Then ErrorMsg &= "Min latitude specified (" & Math.Round(minlat, 5) & ") is smaller than image's (" & Math.Round(inphdr.ulymap + (inphdr.nrows - 1) * inphdr.ydim, 5) & ")" & vbCrLf
                If newwin_endcol >= inphdr.ncols Then ErrorMsg &= "Max longitude specified (" & Math.Round(maxlon, 5) & ") is larger than image's (" & Math.Round(inphdr.ulxmap + (inphdr.ncols - 1) * inphdr.xdim, 5) & ")" & vbCrLf
                If newwin_endrow >= inphdr.nrows Then ErrorMsg &= "Max latitude specified (" & Math.Round(maxlat, 5) & ") is larger than image's (" & Math.Round(inphdr.ulymap, 5) & ")" & vbCrLf
                Resample = False
            End If

        Else

            ' Overlap test: the window is refused only when it lies wholly beyond one side of the
            ' image.
            If newwin_startcol <= inphdr.ncols - 1 And newwin_endcol >= 0 And newwin_startrow <= inphdr.nrows - 1 And newwin_endrow >= 0 Then

                Dim i, j As Integer, counter As Integer = 0
                ' The output is sized from newhdr regardless of how much of the window overlaps
                ' the image.
                ReDim outarray(CInt(newhdr.ncols) - 1, CInt(newhdr.nrows) - 1)
                'Populate the whole outarray with the value specified by paramenter SpatialGapFillValue (default = 255)
                For i = 0 To outarray.GetUpperBound(0)
                    For j = 0 To outarray.GetUpperBound(1)
                        ' SpatialGapFillValue is a Byte even in this Integer overload, so the fill
                        ' value is limited to 0..255 and widened on assignment.
                        outarray(i, j) = SpatialGapFillValue
                    Next
                Next
                ' Exact cell-size equality selects the bounds-checked direct copy.
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    ' Origianl Method - from point to point. Faster but only if xdim and ydim permit.
                    For j = newwin_startrow To newwin_endrow
                        For i = newwin_startcol To newwin_endcol
                            ' Both the input and the output index are checked because the window
                            ' may extend past the image on any side.
                            If i - newwin_startcol >= 0 And i - newwin_startcol <= outarray.GetUpperBound(0) And i <= inparray.GetUpperBound(0) And i >= 0 _
                            AndAlso j - newwin_startrow >= 0 And j - newwin_startrow <= outarray.GetUpperBound(1) And j <= inparray.GetUpperBound(1) And j >= 0 Then
                                outarray(i - newwin_startcol, j - newwin_startrow) = inparray(i, j)
                            End If
                        Next
                    Next
                Else
                    ' Nearest-neighbour mapping only; ResampleMethod is ignored when gaps are
                    ' filled.
                    Dim x, y, ix, iy As Integer
                    Dim cx, cy As Double
                    For x = 0 To outarray.GetUpperBound(0)
                        For y = 0 To outarray.GetUpperBound(1)
                            ' The two values written by xy2ll are passed to ll2xy in the same
                            ' positions.
                            Projection.xy2ll(x, y, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, cy, cx)
                            Projection.ll2xy(cy, cx, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, ix, iy)
                            ' Positions that map outside the input keep the fill value.
                            If ix >= 0 AndAlso ix <= inparray.GetUpperBound(0) AndAlso iy >= 0 AndAlso iy <= inparray.GetUpperBound(1) Then
                                outarray(x, y) = inparray(ix, iy)
                            End If
                        Next
                    Next
                End If

                ' True whenever the window overlaps the image at all.
                Resample = True
            Else
                ' Only a window with no overlap at all is rejected here.
                ErrorMsg = ErrorMsg & "New window coordinates completely exclude the current image. Please specify different coords or a different image" & vbCrLf
                Resample = False
            End If
        End If


    End Function
#End Region

#End Region

End Class
