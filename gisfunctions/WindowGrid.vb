' Cuts rectangular windows, given as longitude and latitude bounds, out of raster grids described
' by gisTypes.BilHeader. It works either on files read whole through MapIO or on arrays already in
' memory. CalcNewWindowCoords, CalcNewWindowCoordsOnly and GetNewHeader share one conversion:
' -9999 bounds fall back to the image's edge cells, offsets divided by the cell size are rounded
' to inclusive column and row indices, and an optional clamp cuts an overlapping window at the
' image's edges. The readers then copy the window cell by cell, map cells through Projection when
' cell sizes differ, or average source cells onto a coarser grid the caller supplies.
Imports System.Runtime.InteropServices

Public Class WindowGrid

    ''' <summary>
    ''' Instance error log. It starts empty and is only appended to, by WindowGeoCoords_old when
    ''' neither header reader gives a nonzero xdim, so text from earlier calls stays in it until a
    ''' caller clears it.
    ''' </summary>
    Public ErrorMessage As String = ""

    ''' <summary>
    ''' Writes the part of inpfilename that lies inside the window to outfilename, together with the
    ''' window's header. The whole image is read into memory first. nbits selects the element type:
    ''' 8 or 1 is Byte, 16 is Short, 32 is Integer, and 33 is Single. Any other nbits writes no file
    ''' and prints nothing. With CorrectSpatialOverflow on, a window that overlaps the image is cut
    ''' at its edges. Otherwise the window must lie entirely inside the image, or nothing is
    ''' written and console text is the only report. Pass -9999 for a bound to use the image's edge
    ''' on that side.
    ''' </summary>
    Public Sub WindowGeoCoords(inpfilename As String, outfilename As String, minlon As Double, minlat As Double, maxlon As Double, maxlat As Double, Optional ByVal CorrectSpatialOverflow As Boolean = True)
        Dim minx As Integer, maxx As Integer, miny As Integer, maxy As Integer, calcminlon As Double, calcminlat As Double, calcmaxlon As Double, calcmaxlat As Double
        Dim i As Integer, j As Integer, rc As Integer
        Dim fullhdr As gisTypes.BilHeader, newhdr As gisTypes.BilHeader
        ' Reads the header itself and returns fullhdr, newhdr and the four inclusive indices
        ' through ByRef arguments. The bounds go in ByVal, so its -9999 substitutions stay inside
        ' it. When neither header reader yields a nonzero xdim it returns early, and minx, miny,
        ' maxx and maxy keep the 0 they were declared with.
        CalcNewWindowCoords(inpfilename, CorrectSpatialOverflow, minlon, maxlon, minlat, maxlat, minx, miny, maxx, maxy, fullhdr, newhdr)
        Dim utils As New ProgrammingUtilities()
        ' Only the array that matches nbits gets filled; the others stay Nothing. The copy loops
        ' below read cell (col, row) from offset row * ncols + col of whichever array was read.
        Dim bytefullimg() As Byte, shortfullImg() As Short, integerfullImg() As Integer, floatfullImg() As Single
        ' A window that CorrectSpatialOverflow has cut at the image's edges passes this test. One
        ' that misses the image, or runs past an edge with clamping off, fails here.
        If minx >= 0 And miny >= 0 And maxx < fullhdr.ncols And maxy < fullhdr.nrows Then
            ' nbits 1 and nbits 8 both take this Byte path, with one array element per cell.
            If fullhdr.nbits = 8 Or fullhdr.nbits = 1 Then
                Dim bytenewimg() As Byte
                ' The array's element type picks which MapIO reader is bound: a Byte array here, a
                ' Short array in the 16-bit branch under the same method name.
                MapIO.ReadBilImageTo1Darray(inpfilename, bytefullimg)
                Console.WriteLine("Byte image " & inpfilename & " read")
                ' CalcNewWindowCoords set newhdr.ncols and nrows to maxx - minx + 1 and maxy -
                ' miny + 1, so this array has one element per window cell and the loops fill each
                ' element exactly once.
                ReDim bytenewimg(newhdr.ncols * newhdr.nrows - 1)
                ' i walks source rows from miny, the northern row of the window, down to maxy. rc
                ' is where row i starts in the flat source array.
                For i = miny To maxy
                    rc = i * fullhdr.ncols
                    For j = minx To maxx
                        ' Source cell (j, i) sits at i * fullhdr.ncols + j and goes to (i - miny)
                        ' * newhdr.ncols + (j - minx). With fullhdr.ncols 40, columns 4..8 and
                        ' rows 4..10, source 4*40+4 = 164 goes to 0, and source 10*40+8 = 408 goes
                        ' to 6*5+4 = 34, the last element.
                        bytenewimg((i - miny) * newhdr.ncols + (j - minx)) = bytefullimg(rc + j)
                    Next
                Next
                ' newhdr is fullhdr with only ulxmap, ulymap, ncols and nrows changed, so the
                ' written header keeps the source's nbits and cell size.
                MapIO.writeArrayToBilFile(outfilename, bytenewimg, newhdr)
            ElseIf fullhdr.nbits = 16 Then
                Dim shortnewimg() As Short
                ' 16-bit images are read and copied exactly like the Byte case, with Short
                ' elements.
                MapIO.ReadBilImageTo1Darray(inpfilename, shortfullImg)
                Console.WriteLine("Short image " & inpfilename & " read")
                ReDim shortnewimg(newhdr.ncols * newhdr.nrows - 1)
                For i = miny To maxy
                    rc = i * fullhdr.ncols
                    For j = minx To maxx
                        ' Same offset arithmetic as the Byte branch; only the element width
                        ' differs.
                        shortnewimg((i - miny) * newhdr.ncols + (j - minx)) = shortfullImg(rc + j)
                    Next
                Next
                MapIO.writeArrayToBilFile(outfilename, shortnewimg, newhdr)
            ElseIf fullhdr.nbits = 32 Then
                Dim integernewimg() As Integer
                ' 32-bit images use a dedicated Integer reader rather than the shared
                ' ReadBilImageTo1Darray name.
                MapIO.ReadIntegerImageTo1D_IntegerArray(inpfilename, integerfullImg)
                Console.WriteLine("Integer image " & inpfilename & " read")
                ReDim integernewimg(newhdr.ncols * newhdr.nrows - 1)
                For i = miny To maxy
                    rc = i * fullhdr.ncols
                    For j = minx To maxx
                        ' Integer cells are copied unchanged into the window array.
                        integernewimg((i - miny) * newhdr.ncols + (j - minx)) = integerfullImg(rc + j)
                    Next
                Next
                MapIO.writeArrayToBilFile(outfilename, integernewimg, newhdr)
            ElseIf fullhdr.nbits = 33 Then
                Dim floatnewimg() As Single
                ' nbits 33 is read through the float reader into Single elements.
                MapIO.ReadFloatImageTo1D_FloatArray(inpfilename, floatfullImg)
                Console.WriteLine("Floating point image " & inpfilename & " read")
                ReDim floatnewimg(newhdr.ncols * newhdr.nrows - 1)
                For i = miny To maxy
                    rc = i * fullhdr.ncols
                    For j = minx To maxx
                        floatnewimg((i - miny) * newhdr.ncols + (j - minx)) = floatfullImg(rc + j)
                    Next
                Next
                ' As in the other branches, newhdr's nbits is the source's 33, so the written file
                ' is read back as floating point.
                MapIO.writeArrayToBilFile(outfilename, floatnewimg, newhdr)
            End If
        Else
            ' With the clamp on, only a window that misses the image reaches here;
            ' CalcNewWindowCoords has snapped its indices to 0 and to ncols or nrows. With the
            ' clamp off, any index past an edge does.
            Console.WriteLine("New window coordinates are outside the limits of the current image. Please specify different coords")
            ' These tests use <= 0, unlike the >= 0 pass test above, so a side sitting exactly on
            ' index 0 is also listed whenever another side failed.
            If minx <= 0 Then Console.WriteLine("Min longitude specified (" & calcminlon & ") is smaller than image's (" & fullhdr.ulxmap & ")")
            If miny <= 0 Then Console.WriteLine("Min latitude specified (" & calcminlat & ") is smaller than image's (" & fullhdr.ulymap + fullhdr.nrows * fullhdr.ydim & ")")
            If maxx >= fullhdr.ncols Then Console.WriteLine("Max longitude specified (" & calcmaxlon & ") is larger than image's (" & fullhdr.ulxmap + fullhdr.ncols * fullhdr.xdim & ")")
            If maxy >= fullhdr.nrows Then Console.WriteLine("Max latitude specified (" & calcmaxlat & ") is larger than image's (" & fullhdr.ulymap & ")")
        End If
    End Sub


    ''' <summary>
    ''' Clips an image to the grid coordinates give
    ''' </summary>
    ''' <param name="inpfilename">Input image filename</param>
    ''' <param name="outfilename">Output image filename</param>
    ''' <param name="minlon">Min longitude (WGS84)</param>
    ''' <param name="minlat">Min latitude (WGS84)</param>
    ''' <param name="maxlon">Max longitude (WGS84)</param>
    ''' <param name="maxlat">Max latitude (WGS84)</param>
    ''' <remarks>This function is flawed if default (default=global lon, lat) coordinates are used</remarks>
    Private Sub WindowGeoCoords_old(inpfilename As String, outfilename As String, minlon As Double, minlat As Double, maxlon As Double, maxlat As Double, Optional ByVal CorrectSpatialOverflow As Boolean = True, Optional ByVal FillOverflowValues As Boolean = False)
        Dim minx As Integer, maxx As Integer, miny As Integer, maxy As Integer, calcminlon As Double, calcminlat As Double, calcmaxlon As Double, calcmaxlat As Double
        Dim i As Integer, j As Integer, rc As Integer
        ' The header is read here and read again inside CalcNewWindowCoords below. This copy is
        ' the one the arithmetic in this method uses.
        Dim fullhdr As gisTypes.BilHeader = MapIO.ReadBil_HeaderFile(inpfilename)
        Dim newhdr As gisTypes.BilHeader
        Dim fullimg() As Single
        Dim bytefullimg() As Byte, shortfullImg() As Short, integerfullImg() As Integer
        ' A zero xdim marks a failed read. The flt header reader is tried next. If it also gives
        ' 0, the message is appended to ErrorMessage and the method ends before any image data is
        ' read.
        If fullhdr.xdim = 0 Then
            fullhdr = MapIO.ReadFlt_HeaderFile(inpfilename)
            If fullhdr.xdim = 0 Then
                ErrorMessage &= "GISFunctions Error: Could not read the Bil header file for " & inpfilename & vbCrLf
                Exit Sub
            End If
        End If
        ' newhdr starts as a whole copy of fullhdr, so nbits and the other fields carried into the
        ' written file match the source.
        newhdr = fullhdr
        ' CalcNewWindowCoords overwrites its ByRef header argument with a fresh read, so it is
        ' handed this copy and fullhdr stays as read above.
        Dim fullhdr2 As gisTypes.BilHeader = fullhdr
        ' Everything it sets in minx..maxy and newhdr is recomputed just below from the raw
        ' bounds, with no -9999 substitution and no clamping. The result therefore does not change
        ' with CorrectSpatialOverflow.
        CalcNewWindowCoords(inpfilename, CorrectSpatialOverflow, minlon, maxlon, minlat, maxlat, minx, miny, maxx, maxy, fullhdr2, newhdr)
        Dim utils As New ProgrammingUtilities()
        ' Example: ulxmap 10, xdim 0.5 and minlon 12.3 give 4.6, which is stored as 5 because the
        ' Double is rounded to the nearest Integer. An exact half such as 4.5 rounds to the even
        ' neighbour, 4.
        minx = (minlon - fullhdr.ulxmap) / fullhdr.xdim
        ' maxx adds the rounded span to the already rounded minx, so the width depends only on
        ' maxlon - minlon. A 2.0 span at xdim 0.5 adds 4 whatever minlon was.
        maxx = (minx + (maxlon - minlon) / fullhdr.xdim)
        ' Rows grow southward from ulymap, so the southern bound minlat fixes the largest row.
        ' ulymap 50, ydim 0.5 and minlat 45 give row 10.
        maxy = (fullhdr.ulymap - minlat) / fullhdr.ydim
        ' miny backs off the rounded latitude span from maxy. maxlat 48 with minlat 45 spans 6
        ' rows, which gives row 4.
        miny = (maxy - (maxlat - minlat) / fullhdr.ydim)
        ' The raw indices are printed before the range test below, so a refused window still shows
        ' them.
        Console.WriteLine("minx " & minx)
        Console.WriteLine("maxx " & maxx)
        Console.WriteLine("maxy " & maxy)
        Console.WriteLine("miny " & miny)
        ' The calc* values turn indices back into coordinates for the messages at the end: minlon
        ' from minx, minlat from maxy (the southern row) and maxlat from miny, each passed through
        ' RoundToSignificant with 5.
        calcminlon = minx * fullhdr.xdim + fullhdr.ulxmap
        calcminlon = utils.RoundToSignificant(calcminlon, 5)
        calcminlat = fullhdr.ulymap - maxy * fullhdr.ydim
        calcminlat = utils.RoundToSignificant(calcminlat, 5)
        calcmaxlon = maxx * fullhdr.xdim + fullhdr.ulxmap
        calcmaxlon = utils.RoundToSignificant(calcmaxlon, 5)
        calcmaxlat = fullhdr.ulymap - miny * fullhdr.ydim
        calcmaxlat = utils.RoundToSignificant(calcmaxlat, 5)
        Console.WriteLine("calcminlon " & calcminlon)
        Console.WriteLine("calcminlat " & calcminlat)
        Console.WriteLine("calcmaxlon " & calcmaxlon)
        Console.WriteLine("calcmaxlat " & calcmaxlat)
        ' The new origin is the source origin moved by whole cells: 10 + 4 * 0.5 = 12 and 50 - 4 *
        ' 0.5 = 48 in the example above.
        newhdr.ulxmap = fullhdr.ulxmap + minx * fullhdr.xdim
        newhdr.ulymap = fullhdr.ulymap - miny * fullhdr.ydim
        newhdr.ulxmap = utils.RoundToSignificant(newhdr.ulxmap, 5)
        newhdr.ulymap = utils.RoundToSignificant(newhdr.ulymap, 5)
        ' The ranges are inclusive: columns 4..8 give 5 and rows 4..10 give 7.
        newhdr.ncols = maxx - minx + 1
        newhdr.nrows = maxy - miny + 1
        ' This is checked after newhdr is built. A failing window writes nothing, and the reasons
        ' are printed below.
        If minx >= 0 And miny >= 0 And maxx < fullhdr.ncols And maxy < fullhdr.nrows Then
            If fullhdr.nbits = 8 Or fullhdr.nbits = 1 Then
                Dim bytenewimg() As Byte
                MapIO.ReadBilImageTo1Darray(inpfilename, bytefullimg)
                Console.WriteLine("Byte image " & inpfilename & " read")
                ReDim bytenewimg(newhdr.ncols * newhdr.nrows - 1)
                For i = miny To maxy
                    rc = i * fullhdr.ncols
                    For j = minx To maxx
                        bytenewimg((i - miny) * newhdr.ncols + (j - minx)) = bytefullimg(rc + j)
                    Next
                Next
                MapIO.writeArrayToBilFile(outfilename, bytenewimg, newhdr)
            ElseIf fullhdr.nbits = 16 Then
                Dim shortnewimg() As Short
                ' 16-bit path, copied exactly as the Byte branch with Short cells.
                MapIO.ReadBilImageTo1Darray(inpfilename, shortfullImg)
                Console.WriteLine("Short image " & inpfilename & " read")
                ReDim shortnewimg(newhdr.ncols * newhdr.nrows - 1)
                For i = miny To maxy
                    rc = i * fullhdr.ncols
                    For j = minx To maxx
                        shortnewimg((i - miny) * newhdr.ncols + (j - minx)) = shortfullImg(rc + j)
                    Next
                Next
                MapIO.writeArrayToBilFile(outfilename, shortnewimg, newhdr)
            ElseIf fullhdr.nbits = 32 Then
                Dim integernewimg() As Integer
                ' 32-bit images go through the Integer reader.
                MapIO.ReadIntegerImageTo1D_IntegerArray(inpfilename, integerfullImg)
                Console.WriteLine("Integer image " & inpfilename & " read")
                ReDim integernewimg(newhdr.ncols * newhdr.nrows - 1)
                For i = miny To maxy
                    rc = i * fullhdr.ncols
                    For j = minx To maxx
                        integernewimg((i - miny) * newhdr.ncols + (j - minx)) = integerfullImg(rc + j)
                    Next
                Next
                MapIO.writeArrayToBilFile(outfilename, integernewimg, newhdr)
            ElseIf fullhdr.nbits = 33 Then
                Dim floatnewimg() As Single
                ' The float path reads into fullimg, declared at the top as Single, rather than
                ' into a branch-local array.
                MapIO.ReadFloatImageTo1D_FloatArray(inpfilename, fullimg)
                Console.WriteLine("Floating point image " & inpfilename & " read")
                ReDim floatnewimg(newhdr.ncols * newhdr.nrows - 1)
                For i = miny To maxy
                    rc = i * fullhdr.ncols
                    For j = minx To maxx
                        floatnewimg((i - miny) * newhdr.ncols + (j - minx)) = fullimg(rc + j)
                    Next
                Next
                MapIO.writeArrayToBilFile(outfilename, floatnewimg, newhdr)
            End If
        Else
            ' Unlike the missing-header case, an out-of-range window is reported only on the
            ' console and not in ErrorMessage.
            Console.WriteLine("New window coordinates are outside the limits of the current image. Please specify different coords")
            If minx <= 0 Then Console.WriteLine("Min longitude specified (" & calcminlon & ") is smaller than image's (" & fullhdr.ulxmap & ")")
            If miny <= 0 Then Console.WriteLine("Min latitude specified (" & calcminlat & ") is smaller than image's (" & fullhdr.ulymap + fullhdr.nrows * fullhdr.ydim & ")")
            If maxx >= fullhdr.ncols Then Console.WriteLine("Max longitude specified (" & calcmaxlon & ") is larger than image's (" & fullhdr.ulxmap + fullhdr.ncols * fullhdr.xdim & ")")
            If maxy >= fullhdr.nrows Then Console.WriteLine("Max latitude specified (" & calcmaxlat & ") is larger than image's (" & fullhdr.ulymap & ")")
        End If
    End Sub

    ''' <summary>
    ''' Returns the header of the window that minlon..maxlat cuts from the grid described by
    ''' fullhdr, without reading any pixel data. The function sets ulxmap, ulymap, ncols and nrows;
    ''' every other field comes from fullhdr. The -9999 defaults stop at the origin of the last row
    ''' and column, as in CalcNewWindowCoords, so a fully defaulted window is the whole image.
    ''' </summary>
    Public Shared Function GetNewHeader(ByVal fullhdr As gisTypes.BilHeader, ByVal CorrectSpatialOverflow As Boolean, ByVal minlon As Double, ByVal maxlon As Double, ByVal minlat As Double, ByVal maxlat As Double) As gisTypes.BilHeader

        ' The calc* values hold the window's bounds rebuilt from the final indices; they are only
        ' printed.
        Dim calcminlon As Double, calcminlat As Double, calcmaxlon As Double, calcmaxlat As Double
        ' Copy of fullhdr; only the origin and size are overwritten below.
        Dim newhdr As gisTypes.BilHeader = fullhdr

        Dim utils As New ProgrammingUtilities()

        ' With ulxmap 10, ulymap 50, cell size 0.5 and 40 by 20 cells, the four defaults come to
        ' minlon 10, minlat 40.5, maxlon 29.5 and maxlat 50.
        If minlon = -9999 Then minlon = fullhdr.ulxmap
        If minlat = -9999 Then minlat = fullhdr.ulymap - fullhdr.ydim * (fullhdr.nrows - 1)
        If maxlon = -9999 Then maxlon = fullhdr.ulxmap + fullhdr.xdim * (fullhdr.ncols - 1)
        If maxlat = -9999 Then maxlat = fullhdr.ulymap

        ' Tracing those defaults: minx 0, maxx 0 + 19.5 / 0.5 = 39, maxy (50 - 40.5) / 0.5 = 19
        ' and miny 19 - 9.5 / 0.5 = 0, which gives ncols 40 and nrows 20.
        Dim minx As Integer = (minlon - fullhdr.ulxmap) / fullhdr.xdim
        ' The quotient is rounded to the nearest Integer with halves to even: a span of 2.25 at
        ' xdim 0.5 is 4.5 cells and adds 4, while 2.3 adds 5. A quotient outside the Integer range
        ' raises OverflowException.
        Dim maxx As Integer = (minx + (maxlon - minlon) / fullhdr.xdim)
        ' Row indices grow southward, so minlat yields maxy and maxlat, through the span, yields
        ' miny.
        Dim maxy As Integer = (fullhdr.ulymap - minlat) / fullhdr.ydim
        Dim miny As Integer = (maxy - (maxlat - minlat) / fullhdr.ydim)

        ' A window that overlaps the image but runs past its east or south edge ends at the last
        ' column or row. Other out-of-range indices snap to 0 or to ncols (nrows), so a window
        ' that misses the image is still refused.
        If CorrectSpatialOverflow = True Then
            ' With 40 columns, a window at 35..45 is cut to 35..39. This test must read minx
            ' before it is reset below. If it ran after the resets, a window at 45..50, wholly
            ' east, would have minx reset to 0 and then maxx capped to 39, and would pass as the
            ' whole width.
            If maxx >= fullhdr.ncols And minx < fullhdr.ncols Then maxx = fullhdr.ncols - 1
            If maxy >= fullhdr.nrows And miny < fullhdr.nrows Then maxy = fullhdr.nrows - 1
            ' A window wholly west, columns -10..-3, ends with minx 0 and, because maxx is
            ' negative, maxx equal to ncols, one past the last column.
            If minx < 0 Or minx > fullhdr.ncols Then minx = 0
            If maxx < 0 Or maxx > fullhdr.ncols Then maxx = fullhdr.ncols
            ' Rows are snapped the same way: a window wholly south of a 20-row image, rows 25..30,
            ' skips the maxy cap and ends with miny 0 and maxy 20.
            If miny < 0 Or miny > fullhdr.nrows Then miny = 0
            If maxy < 0 Or maxy > fullhdr.nrows Then maxy = fullhdr.nrows
        End If
        ' This console trace runs on every call; the return value is the only other output.
        Console.WriteLine("minx " & minx)
        Console.WriteLine("maxx " & maxx)
        Console.WriteLine("maxy " & maxy)
        Console.WriteLine("miny " & miny)
        ' These four rebuilt bounds are printed only and do not feed newhdr.
        calcminlon = minx * fullhdr.xdim + fullhdr.ulxmap
        calcminlon = utils.RoundToSignificant(calcminlon, 5)
        calcminlat = fullhdr.ulymap - maxy * fullhdr.ydim
        calcminlat = utils.RoundToSignificant(calcminlat, 5)
        calcmaxlon = maxx * fullhdr.xdim + fullhdr.ulxmap
        calcmaxlon = utils.RoundToSignificant(calcmaxlon, 5)
        calcmaxlat = fullhdr.ulymap - miny * fullhdr.ydim
        calcmaxlat = utils.RoundToSignificant(calcmaxlat, 5)
        Console.WriteLine("calcminlon " & calcminlon)
        Console.WriteLine("calcminlat " & calcminlat)
        Console.WriteLine("calcmaxlon " & calcmaxlon)
        Console.WriteLine("calcmaxlat " & calcmaxlat)

        ' Origin example: minx 4 and miny 4 on ulxmap 10, ulymap 50 and cell size 0.5 give 12 and
        ' 48.
        newhdr.ulxmap = fullhdr.ulxmap + minx * fullhdr.xdim
        newhdr.ulymap = fullhdr.ulymap - miny * fullhdr.ydim

        ' Both origins pass through RoundToSignificant with 5, so the returned header carries the
        ' rounded values rather than the raw products.
        newhdr.ulxmap = utils.RoundToSignificant(newhdr.ulxmap, 5)
        newhdr.ulymap = utils.RoundToSignificant(newhdr.ulymap, 5)

        ' Nothing here tests whether the window lies in the image. A window snapped to 0 and ncols
        ' gets a width of ncols + 1.
        newhdr.ncols = maxx - minx + 1
        newhdr.nrows = maxy - miny + 1

        Return newhdr

    End Function

    ''' <summary>
    ''' File form: reads the bil header, falls back to the flt header when xdim is 0, and if that
    ''' also gives 0 exits with BilHeader's default value and prints nothing.
    ''' </summary>
    Public Shared Function GetNewHeader(ByVal inpfilename As String, ByVal CorrectSpatialOverflow As Boolean, ByVal minlon As Double, ByVal maxlon As Double, ByVal minlat As Double, ByVal maxlat As Double) As gisTypes.BilHeader
        Dim newhdr As gisTypes.BilHeader
        Dim fullhdr As gisTypes.BilHeader = MapIO.ReadBil_HeaderFile(inpfilename)
        If fullhdr.xdim = 0 Then
            fullhdr = MapIO.ReadFlt_HeaderFile(inpfilename)
            If fullhdr.xdim = 0 Then
                Exit Function
            End If
        End If
        ' Delegates to the header form, so both forms give the same header for the same header
        ' data.
        newhdr = GetNewHeader(fullhdr, CorrectSpatialOverflow, minlon, maxlon, minlat, maxlat)
        Return newhdr
    End Function

    ''' <summary>
    ''' Reads the file's header and derives the window's inclusive indices and header, returning
    ''' them all through ByRef arguments: fullhdr gets the header as read, and newhdr gets a copy
    ''' with a new origin and size. The arithmetic matches GetNewHeader step for step. The
    ''' file-based readers call this first, then test the indices against fullhdr before reading any
    ''' pixels.
    ''' </summary>
    Public Shared Sub CalcNewWindowCoords(inpfilename As String, CorrectSpatialOverflow As Boolean, minlon As Double, maxlon As Double, minlat As Double, maxlat As Double, ByRef minx As Integer, ByRef miny As Integer, ByRef maxx As Integer, ByRef maxy As Integer, ByRef fullhdr As gisTypes.BilHeader, ByRef newhdr As gisTypes.BilHeader)
        Dim calcminlon As Double, calcminlat As Double, calcmaxlon As Double, calcmaxlat As Double
        ' xdim 0 counts as a failed read here and at the fallback below. On a second failure the
        ' method returns without assigning newhdr or the indices, so they keep the caller's
        ' values.
        fullhdr = MapIO.ReadBil_HeaderFile(inpfilename)
        If fullhdr.xdim = 0 Then
            fullhdr = MapIO.ReadFlt_HeaderFile(inpfilename)
            If fullhdr.xdim = 0 Then
                Exit Sub
            End If
        End If
        ' newhdr starts as a full copy, so fields other than the origin and size carry over.
        newhdr = fullhdr
        Dim utils As New ProgrammingUtilities()

        ' The substitution works on ByVal copies of the bounds, so the caller's variables still
        ' hold -9999 afterwards.
        If minlon = -9999 Then minlon = fullhdr.ulxmap
        If minlat = -9999 Then minlat = fullhdr.ulymap - fullhdr.ydim * (fullhdr.nrows - 1)
        If maxlon = -9999 Then maxlon = fullhdr.ulxmap + fullhdr.xdim * (fullhdr.ncols - 1)
        If maxlat = -9999 Then maxlat = fullhdr.ulymap

        ' Implicit Double-to-Integer conversion rounds to the nearest integer with halves to even,
        ' and raises OverflowException for a quotient outside the Integer range.
        minx = (minlon - fullhdr.ulxmap) / fullhdr.xdim
        maxx = (minx + (maxlon - minlon) / fullhdr.xdim)
        maxy = (fullhdr.ulymap - minlat) / fullhdr.ydim
        ' Example with ulymap 50 and ydim 0.5: minlat 45 gives maxy 10, and maxlat 48 spans 3 /
        ' 0.5 = 6 rows, so miny is 4.
        miny = (maxy - (maxlat - minlat) / fullhdr.ydim)

        ' A window that overlaps the image but runs past its east or south edge ends at the last
        ' column or row. Other out-of-range indices go to 0 or to ncols (nrows), one past the last
        ' valid index, so a window that misses the image is still refused.
        If CorrectSpatialOverflow = True Then
            ' Example: on 40 columns, a window at 35..45 keeps 35..39, while one at 40..45 skips
            ' this cap because minx is not below ncols.
            If maxx >= fullhdr.ncols And minx < fullhdr.ncols Then maxx = fullhdr.ncols - 1
            If maxy >= fullhdr.nrows And miny < fullhdr.nrows Then maxy = fullhdr.nrows - 1
            ' A window wholly west, columns -10..-3, ends with minx 0 and maxx equal to ncols. The
            ' range tests in the readers then refuse it.
            If minx < 0 Or minx > fullhdr.ncols Then minx = 0
            If maxx < 0 Or maxx > fullhdr.ncols Then maxx = fullhdr.ncols
            ' For rows, a window at -4..6 keeps its maxy and starts at row 0. One at 25..30 on 20
            ' rows becomes 0 and 20.
            If miny < 0 Or miny > fullhdr.nrows Then miny = 0
            If maxy < 0 Or maxy > fullhdr.nrows Then maxy = fullhdr.nrows
        End If
        ' Console trace only; the real outputs are the ByRef indices.
        Console.WriteLine("minx " & minx)
        Console.WriteLine("maxx " & maxx)
        Console.WriteLine("maxy " & maxy)
        Console.WriteLine("miny " & miny)
        ' The calc* values are rebuilt from the final indices and only printed.
        calcminlon = minx * fullhdr.xdim + fullhdr.ulxmap
        calcminlon = utils.RoundToSignificant(calcminlon, 5)
        calcminlat = fullhdr.ulymap - maxy * fullhdr.ydim
        calcminlat = utils.RoundToSignificant(calcminlat, 5)
        calcmaxlon = maxx * fullhdr.xdim + fullhdr.ulxmap
        calcmaxlon = utils.RoundToSignificant(calcmaxlon, 5)
        calcmaxlat = fullhdr.ulymap - miny * fullhdr.ydim
        calcmaxlat = utils.RoundToSignificant(calcmaxlat, 5)
        Console.WriteLine("calcminlon " & calcminlon)
        Console.WriteLine("calcminlat " & calcminlat)
        Console.WriteLine("calcmaxlon " & calcmaxlon)
        Console.WriteLine("calcmaxlat " & calcmaxlat)

        ' The origin moves by whole source cells: columns from minx, and rows from miny, the
        ' northern edge of the window.
        newhdr.ulxmap = fullhdr.ulxmap + minx * fullhdr.xdim
        newhdr.ulymap = fullhdr.ulymap - miny * fullhdr.ydim

        newhdr.ulxmap = utils.RoundToSignificant(newhdr.ulxmap, 5)
        newhdr.ulymap = utils.RoundToSignificant(newhdr.ulymap, 5)

        ' Inclusive bounds, hence the + 1.
        newhdr.ncols = maxx - minx + 1
        newhdr.nrows = maxy - miny + 1
    End Sub

    ''' <summary>
    ''' Header-based form of the same computation. No file is read and there is no early exit, so an
    ''' xdim or ydim of 0 gives an infinite or NaN quotient, and converting that to Integer raises
    ''' OverflowException. newhdr is ByRef and receives the window header.
    ''' </summary>
    Public Shared Sub CalcNewWindowCoords(inputimg_hdr As gisTypes.BilHeader, CorrectSpatialOverflow As Boolean, minlon As Double, maxlon As Double, minlat As Double, maxlat As Double, ByRef minx As Integer, ByRef miny As Integer, ByRef maxx As Integer, ByRef maxy As Integer, ByRef newhdr As gisTypes.BilHeader)
        Dim calcminlon As Double, calcminlat As Double, calcmaxlon As Double, calcmaxlat As Double
        ' newhdr begins as the input header; only its origin and size change below.
        newhdr = inputimg_hdr
        Dim utils As New ProgrammingUtilities()

        ' The bounds are ByVal, so substituting edge values here does not reach the caller.
        If minlon = -9999 Then minlon = inputimg_hdr.ulxmap
        If minlat = -9999 Then minlat = inputimg_hdr.ulymap - inputimg_hdr.ydim * (inputimg_hdr.nrows - 1)
        If maxlon = -9999 Then maxlon = inputimg_hdr.ulxmap + inputimg_hdr.xdim * (inputimg_hdr.ncols - 1)
        If maxlat = -9999 Then maxlat = inputimg_hdr.ulymap

        ' Same rounding as the file form: (12.25 - 10) / 0.5 = 4.5 rounds to 4, the even
        ' neighbour, while 4.6 would give 5.
        minx = (minlon - inputimg_hdr.ulxmap) / inputimg_hdr.xdim
        maxx = (minx + (maxlon - minlon) / inputimg_hdr.xdim)
        maxy = (inputimg_hdr.ulymap - minlat) / inputimg_hdr.ydim
        miny = (maxy - (maxlat - minlat) / inputimg_hdr.ydim)

        ' Clamped as in the file-based form: an overlapping window is cut at the image's edges.
        If CorrectSpatialOverflow = True Then
            ' On 20 rows, rows 15..25 are cut to 15..19. Rows 25..30, wholly south, skip this cap
            ' because miny is not below nrows, and end as 0 and 20 after the resets.
            If maxx >= inputimg_hdr.ncols And minx < inputimg_hdr.ncols Then maxx = inputimg_hdr.ncols - 1
            If maxy >= inputimg_hdr.nrows And miny < inputimg_hdr.nrows Then maxy = inputimg_hdr.nrows - 1
            If minx < 0 Or minx > inputimg_hdr.ncols Then minx = 0
            If maxx < 0 Or maxx > inputimg_hdr.ncols Then maxx = inputimg_hdr.ncols
            If miny < 0 Or miny > inputimg_hdr.nrows Then miny = 0
            If maxy < 0 Or maxy > inputimg_hdr.nrows Then maxy = inputimg_hdr.nrows
        End If
        ' Prints the indices on each call, as the file form does.
        Console.WriteLine("minx " & minx)
        Console.WriteLine("maxx " & maxx)
        Console.WriteLine("maxy " & maxy)
        Console.WriteLine("miny " & miny)
        calcminlon = minx * inputimg_hdr.xdim + inputimg_hdr.ulxmap
        calcminlon = utils.RoundToSignificant(calcminlon, 5)
        calcminlat = inputimg_hdr.ulymap - maxy * inputimg_hdr.ydim
        calcminlat = utils.RoundToSignificant(calcminlat, 5)
        calcmaxlon = maxx * inputimg_hdr.xdim + inputimg_hdr.ulxmap
        calcmaxlon = utils.RoundToSignificant(calcmaxlon, 5)
        calcmaxlat = inputimg_hdr.ulymap - miny * inputimg_hdr.ydim
        calcmaxlat = utils.RoundToSignificant(calcmaxlat, 5)
        Console.WriteLine("calcminlon " & calcminlon)
        Console.WriteLine("calcminlat " & calcminlat)
        Console.WriteLine("calcmaxlon " & calcmaxlon)
        Console.WriteLine("calcmaxlat " & calcmaxlat)

        ' Example: ulxmap 10, ulymap 50, cell size 0.5, minx 4 and miny 4 give the origin 12, 48.
        newhdr.ulxmap = inputimg_hdr.ulxmap + minx * inputimg_hdr.xdim
        newhdr.ulymap = inputimg_hdr.ulymap - miny * inputimg_hdr.ydim

        newhdr.ulxmap = utils.RoundToSignificant(newhdr.ulxmap, 5)
        newhdr.ulymap = utils.RoundToSignificant(newhdr.ulymap, 5)

        ' Columns 4..8 and rows 4..10 give 5 columns by 7 rows.
        newhdr.ncols = maxx - minx + 1
        newhdr.nrows = maxy - miny + 1
    End Sub

    ''' <summary>
    ''' Same steps as CalcNewWindowCoords, but newhdr is taken ByVal here and reassigned to fullhdr
    ''' at the start, so the caller's own newhdr variable is never replaced by this call.
    ''' </summary>
    Public Shared Sub CalcNewWindowCoordsOnly(inpfilename As String, CorrectSpatialOverflow As Boolean, minlon As Double, maxlon As Double, minlat As Double, maxlat As Double, ByRef minx As Integer, ByRef miny As Integer, ByRef maxx As Integer, ByRef maxy As Integer, ByRef fullhdr As gisTypes.BilHeader, newhdr As gisTypes.BilHeader)
        Dim calcminlon As Double, calcminlat As Double, calcmaxlon As Double, calcmaxlat As Double
        ' The file is read first as bil, then as flt when xdim comes back 0; a second failure
        ' leaves the indices as the caller had them.
        fullhdr = MapIO.ReadBil_HeaderFile(inpfilename)
        If fullhdr.xdim = 0 Then
            fullhdr = MapIO.ReadFlt_HeaderFile(inpfilename)
            If fullhdr.xdim = 0 Then
                Exit Sub
            End If
        End If
        newhdr = fullhdr
        Dim utils As New ProgrammingUtilities()

        ' Edge substitution on ByVal bounds, as in the other forms.
        If minlon = -9999 Then minlon = fullhdr.ulxmap
        If minlat = -9999 Then minlat = fullhdr.ulymap - fullhdr.ydim * (fullhdr.nrows - 1)
        If maxlon = -9999 Then maxlon = fullhdr.ulxmap + fullhdr.xdim * (fullhdr.ncols - 1)
        If maxlat = -9999 Then maxlat = fullhdr.ulymap

        ' Indices are rounded to nearest with halves to even, as in CalcNewWindowCoords.
        minx = (minlon - fullhdr.ulxmap) / fullhdr.xdim
        maxx = (minx + (maxlon - minlon) / fullhdr.xdim)
        maxy = (fullhdr.ulymap - minlat) / fullhdr.ydim
        miny = (maxy - (maxlat - minlat) / fullhdr.ydim)

        If CorrectSpatialOverflow = True Then
            ' The east and south caps read the unreset minx and miny, so windows wholly past those
            ' edges are not pulled back inside.
            If maxx >= fullhdr.ncols And minx < fullhdr.ncols Then maxx = fullhdr.ncols - 1
            If maxy >= fullhdr.nrows And miny < fullhdr.nrows Then maxy = fullhdr.nrows - 1
            If minx < 0 Or minx > fullhdr.ncols Then minx = 0
            If maxx < 0 Or maxx > fullhdr.ncols Then maxx = fullhdr.ncols
            If miny < 0 Or miny > fullhdr.nrows Then miny = 0
            If maxy < 0 Or maxy > fullhdr.nrows Then maxy = fullhdr.nrows
        End If

        ' Eight console lines per call, as in the other forms.
        Console.WriteLine("minx " & minx)
        Console.WriteLine("maxx " & maxx)
        Console.WriteLine("maxy " & maxy)
        Console.WriteLine("miny " & miny)
        calcminlon = minx * fullhdr.xdim + fullhdr.ulxmap
        calcminlon = utils.RoundToSignificant(calcminlon, 5)
        calcminlat = fullhdr.ulymap - maxy * fullhdr.ydim
        calcminlat = utils.RoundToSignificant(calcminlat, 5)
        calcmaxlon = maxx * fullhdr.xdim + fullhdr.ulxmap
        calcmaxlon = utils.RoundToSignificant(calcmaxlon, 5)
        calcmaxlat = fullhdr.ulymap - miny * fullhdr.ydim
        calcmaxlat = utils.RoundToSignificant(calcmaxlat, 5)
        Console.WriteLine("calcminlon " & calcminlon)
        Console.WriteLine("calcminlat " & calcminlat)
        Console.WriteLine("calcmaxlon " & calcmaxlon)
        Console.WriteLine("calcmaxlat " & calcmaxlat)

        ' The origin is moved by whole cells, then rounded below.
        newhdr.ulxmap = fullhdr.ulxmap + minx * fullhdr.xdim
        newhdr.ulymap = fullhdr.ulymap - miny * fullhdr.ydim

        newhdr.ulxmap = utils.RoundToSignificant(newhdr.ulxmap, 5)
        newhdr.ulymap = utils.RoundToSignificant(newhdr.ulymap, 5)

        newhdr.ncols = maxx - minx + 1
        newhdr.nrows = maxy - miny + 1
    End Sub

    ''' <summary>
    ''' Header-based form used by each in-memory ReadSubWindowGeoCoords overload. newhdr is ByVal
    ''' and reassigned at once, so the caller's variable is not replaced; the ByRef outputs are
    ''' minx, miny, maxx and maxy.
    ''' </summary>
    Public Shared Sub CalcNewWindowCoordsOnly(inputimg_hdr As gisTypes.BilHeader, CorrectSpatialOverflow As Boolean, minlon As Double, maxlon As Double, minlat As Double, maxlat As Double, ByRef minx As Integer, ByRef miny As Integer, ByRef maxx As Integer, ByRef maxy As Integer, newhdr As gisTypes.BilHeader)
        Dim calcminlon As Double, calcminlat As Double, calcmaxlon As Double, calcmaxlat As Double
        newhdr = inputimg_hdr
        Dim utils As New ProgrammingUtilities()

        ' There is no header check here. With xdim 0 the divisions below give infinite or NaN
        ' quotients, and converting them to Integer throws.
        If minlon = -9999 Then minlon = inputimg_hdr.ulxmap
        If minlat = -9999 Then minlat = inputimg_hdr.ulymap - inputimg_hdr.ydim * (inputimg_hdr.nrows - 1)
        If maxlon = -9999 Then maxlon = inputimg_hdr.ulxmap + inputimg_hdr.xdim * (inputimg_hdr.ncols - 1)
        If maxlat = -9999 Then maxlat = inputimg_hdr.ulymap

        ' Example: ulxmap 0, xdim 1, minlon -3 and maxlon 5 give minx -3 and maxx 5 when the clamp
        ' is off, which is what the gap-filling readers rely on.
        minx = (minlon - inputimg_hdr.ulxmap) / inputimg_hdr.xdim
        maxx = (minx + (maxlon - minlon) / inputimg_hdr.xdim)
        maxy = (inputimg_hdr.ulymap - minlat) / inputimg_hdr.ydim
        miny = (maxy - (maxlat - minlat) / inputimg_hdr.ydim)

        ' The ReadSubWindowGeoCoords overloads pass False here whenever FillSpatialGaps is True,
        ' so raw and possibly negative indices come back to them.
        If CorrectSpatialOverflow = True Then
            If maxx >= inputimg_hdr.ncols And minx < inputimg_hdr.ncols Then maxx = inputimg_hdr.ncols - 1
            If maxy >= inputimg_hdr.nrows And miny < inputimg_hdr.nrows Then maxy = inputimg_hdr.nrows - 1
            If minx < 0 Or minx > inputimg_hdr.ncols Then minx = 0
            If maxx < 0 Or maxx > inputimg_hdr.ncols Then maxx = inputimg_hdr.ncols
            If miny < 0 Or miny > inputimg_hdr.nrows Then miny = 0
            If maxy < 0 Or maxy > inputimg_hdr.nrows Then maxy = inputimg_hdr.nrows
        End If

        ' Together with the four lines below, each in-memory read writes eight lines to the
        ' console.
        Console.WriteLine("minx " & minx)
        Console.WriteLine("maxx " & maxx)
        Console.WriteLine("maxy " & maxy)
        Console.WriteLine("miny " & miny)
        calcminlon = minx * inputimg_hdr.xdim + inputimg_hdr.ulxmap
        calcminlon = utils.RoundToSignificant(calcminlon, 5)
        calcminlat = inputimg_hdr.ulymap - maxy * inputimg_hdr.ydim
        calcminlat = utils.RoundToSignificant(calcminlat, 5)
        calcmaxlon = maxx * inputimg_hdr.xdim + inputimg_hdr.ulxmap
        calcmaxlon = utils.RoundToSignificant(calcmaxlon, 5)
        calcmaxlat = inputimg_hdr.ulymap - miny * inputimg_hdr.ydim
        calcmaxlat = utils.RoundToSignificant(calcmaxlat, 5)
        Console.WriteLine("calcminlon " & calcminlon)
        Console.WriteLine("calcminlat " & calcminlat)
        Console.WriteLine("calcmaxlon " & calcmaxlon)
        Console.WriteLine("calcmaxlat " & calcmaxlat)

        ' The origin and size computed here describe the window on inputimg_hdr's grid.
        newhdr.ulxmap = inputimg_hdr.ulxmap + minx * inputimg_hdr.xdim
        newhdr.ulymap = inputimg_hdr.ulymap - miny * inputimg_hdr.ydim

        newhdr.ulxmap = utils.RoundToSignificant(newhdr.ulxmap, 5)
        newhdr.ulymap = utils.RoundToSignificant(newhdr.ulymap, 5)

        newhdr.ncols = maxx - minx + 1
        newhdr.nrows = maxy - miny + 1
    End Sub

    ''' <summary>
    ''' Copies a window of an in-memory flat Short grid into outarray and returns True, or returns
    ''' False with the reasons in ErrorMsg. inphdr describes inparray; newhdr, supplied by the
    ''' caller, fixes the output's size, origin and cell size. With FillSpatialGaps on, any overlap
    ''' is accepted and cells outside the input keep SpatialGapFillValue. With it off, the window
    ''' must lie inside the input after optional clamping. Equal cell sizes copy directly; otherwise
    ''' each output cell takes the input cell that Projection maps it to.
    ''' </summary>
    Public Shared Function ReadSubWindowGeoCoords(ByVal inparray() As Short, ByVal inphdr As gisTypes.BilHeader, ByRef outarray() As Short, ByVal newhdr As gisTypes.BilHeader, ByRef ErrorMsg As String, Optional ByVal CorrectSpatialOverflow As Boolean = True, Optional ByVal FillSpatialGaps As Boolean = True, Optional ByVal SpatialGapFillValue As Byte = 255, Optional ByVal minlon As Double = -9999, Optional ByVal minlat As Double = -9999, Optional ByVal maxlon As Double = -9999, Optional ByVal maxlat As Double = -9999) As Boolean
        ' ErrorMsg is reset on entry, so after a call it holds only this call's text.
        ErrorMsg = ""
        ' Gap filling needs the raw indices. A window starting 3 columns west of the image must
        ' keep minx -3 so its data lands 3 cells in; clamping would move minx to 0 and shift the
        ' data west.
        If FillSpatialGaps = True Then CorrectSpatialOverflow = False
        Dim minx As Integer, miny As Integer, maxx As Integer, maxy As Integer
        ' The four indices come back through ByRef; the size of outarray below comes from newhdr.
        CalcNewWindowCoordsOnly(inphdr, CorrectSpatialOverflow, minlon, maxlon, minlat, maxlat, minx, miny, maxx, maxy, newhdr)

        If FillSpatialGaps = False Then
            ' Strict test: each window index must be a valid input index. After clamping, this
            ' fails only for a window that misses the image.
            If minx >= 0 And miny >= 0 And maxx <= (inphdr.ncols - 1) And maxy <= (inphdr.nrows - 1) Then
                ' The size follows newhdr, not the window. The direct copy below fills it exactly
                ' when newhdr.ncols and nrows equal maxx - minx + 1 and maxy - miny + 1.
                ReDim outarray(newhdr.ncols * newhdr.nrows - 1)

                ' Both cell sizes are compared as exact Doubles. Any difference, even from
                ' rounding, sends the grid through the per-cell Projection mapping.
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    Dim i, j, rc As Integer
                    For i = miny To maxy
                        rc = i * inphdr.ncols
                        For j = minx To maxx
                            ' Flat row-major offsets: input row i starts at i * inphdr.ncols, and
                            ' output row i - miny starts at (i - miny) * newhdr.ncols.
                            outarray((i - miny) * newhdr.ncols + (j - minx)) = inparray(rc + j)
                        Next
                    Next
                Else
                    ' x counts 1..ncols and x - 1 is the output column; y is the output row.
                    Dim indx As Integer = 0
                    Dim x As Integer = 0
                    Dim y As Integer = 0
                    Dim lon, lat As Double
                    Dim inpcol, inprow As Integer
                    ' Walks the output in storage order. With newhdr.ncols 3, indx 0, 1 and 2 give
                    ' (0, 0), (1, 0) and (2, 0); at indx 3, x is 3, so it resets to 1 and the walk
                    ' moves to (0, 1).
                    For indx = 0 To outarray.GetUpperBound(0)
                        If x = newhdr.ncols Then
                            x = 1
                            y += 1
                        Else
                            x += 1
                        End If
                        ' Output cell (column, row) to its coordinates on newhdr's grid.
                        Projection.xy2ll(x - 1, y, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, lat, lon)
                        ' Those coordinates back to a column and row of inphdr; ll2xy's own
                        ' rounding decides which input cell is picked.
                        Projection.ll2xy(lat, lon, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, inpcol, inprow)
                        ' Output cells whose mapped position lies off the input keep the 0 that
                        ' ReDim gave them.
                        If inpcol >= 0 AndAlso inpcol < inphdr.ncols AndAlso inprow >= 0 AndAlso inprow < inphdr.nrows Then
                            outarray(indx) = inparray(inpcol + inphdr.ncols * inprow)
                        End If
                    Next
                End If
                Return True
            Else
                ' With the clamp on, only a window that misses the image gets here. Its snapped
                ' indices, 0 and ncols or nrows, trigger the Max lines below.
                ErrorMsg &= "New window coordinates are outside the limits of the current image. Please specify different coords" & vbCrLf
                ' The bounds printed here are the caller's own values; -9999 defaults are replaced
                ' only inside CalcNewWindowCoordsOnly.
                If minx < 0 Then ErrorMsg &= "Min longitude specified (" & Math.Round(minlon, 5) & ") is smaller than image's (" & Math.Round(inphdr.ulxmap, 5) & ")" & vbCrLf
                If miny < 0 Then ErrorMsg &= "Min latitude specified (" & Math.Round(minlat, 5) & ") is smaller than image's (" & Math.Round(inphdr.ulymap + (inphdr.nrows - 1) * inphdr.ydim, 5) & ")" & vbCrLf
                If maxx >= inphdr.ncols Then ErrorMsg &= "Max longitude specified (" & Math.Round(maxlon, 5) & ") is larger than image's (" & Math.Round(inphdr.ulxmap + (inphdr.ncols - 1) * inphdr.xdim, 5) & ")" & vbCrLf
                If maxy >= inphdr.nrows Then ErrorMsg &= "Max latitude specified (" & Math.Round(maxlat, 5) & ") is larger than image's (" & Math.Round(inphdr.ulymap, 5) & ")" & vbCrLf
                Return False
            End If
        Else
            ' Accepts the window only when it overlaps the image by at least one cell.
            If minx <= inphdr.ncols - 1 And maxx >= 0 And miny <= inphdr.nrows - 1 And maxy >= 0 Then
                ' Every output cell starts as the fill value, so any cell the copy below does not
                ' reach reads as a gap. The Byte default of 255 widens to Short 255.
                ReDim outarray(newhdr.ncols * newhdr.nrows - 1)
                Dim i, j, k, rc As Integer
                For i = 0 To outarray.GetUpperBound(0)
                    outarray(i) = SpatialGapFillValue
                Next
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    For i = miny To maxy
                        rc = i * inphdr.ncols
                        For j = minx To maxx
                            ' Output offset for input cell (j, i): with minx -3, input column 0
                            ' lands at output column 3.
                            k = (i - miny) * newhdr.ncols + (j - minx)
                            ' Both arrays are guarded because the raw indices may run past either
                            ' of them. With miny -2, rows -2 and -1 are skipped, and their output
                            ' rows keep the fill value.
                            If k >= 0 And k <= outarray.GetUpperBound(0) And i >= 0 And i < inphdr.nrows And j >= 0 And j < inphdr.ncols Then
                                outarray(k) = inparray(rc + j)
                            End If
                        Next
                    Next
                Else
                    Dim indx As Integer = 0
                    Dim x As Integer = 0
                    Dim y As Integer = 0
                    Dim lon, lat As Double
                    Dim inpcol, inprow As Integer
                    For indx = 0 To outarray.GetUpperBound(0)
                        If x = newhdr.ncols Then
                            x = 1
                            y += 1
                        Else
                            x += 1
                        End If
                        ' Same mapping as the strict branch, but cells mapped off the input keep
                        ' the fill value instead of 0.
                        Projection.xy2ll(x - 1, y, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, lat, lon)
                        Projection.ll2xy(lat, lon, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, inpcol, inprow)
                        If inpcol >= 0 AndAlso inpcol < inphdr.ncols AndAlso inprow >= 0 AndAlso inprow < inphdr.nrows Then
                            outarray(indx) = inparray(inpcol + inphdr.ncols * inprow)
                        End If
                    Next
                End If
                Return True
            Else
                ' Raised only when the window and the image share no cell, even though gaps are
                ' allowed.
                ErrorMsg &= "New window coordinates completely exclude the current image. Please specify different coords or a different image" & vbCrLf
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Integer version of the flat Short overload, with the same branches, messages and return
    ''' values.
    ''' </summary>
    Public Shared Function ReadSubWindowGeoCoords(ByVal inparray() As Integer, ByVal inphdr As gisTypes.BilHeader, ByRef outarray() As Integer, ByVal newhdr As gisTypes.BilHeader, ByRef ErrorMsg As String, Optional ByVal CorrectSpatialOverflow As Boolean = True, Optional ByVal FillSpatialGaps As Boolean = True, Optional ByVal SpatialGapFillValue As Byte = 255, Optional ByVal minlon As Double = -9999, Optional ByVal minlat As Double = -9999, Optional ByVal maxlon As Double = -9999, Optional ByVal maxlat As Double = -9999) As Boolean
        ErrorMsg = ""
        ' Clamping is turned off when gaps are filled, so a window hanging past the west or north
        ' edge keeps its negative start and its data stays in place.
        If FillSpatialGaps = True Then CorrectSpatialOverflow = False
        Dim minx As Integer, miny As Integer, maxx As Integer, maxy As Integer
        CalcNewWindowCoordsOnly(inphdr, CorrectSpatialOverflow, minlon, maxlon, minlat, maxlat, minx, miny, maxx, maxy, newhdr)

        If FillSpatialGaps = False Then
            ' Each window cell must be an input cell. A window that is partly outside passes only
            ' when the clamp has already cut it.
            If minx >= 0 And miny >= 0 And maxx <= (inphdr.ncols - 1) And maxy <= (inphdr.nrows - 1) Then
                ReDim outarray(newhdr.ncols * newhdr.nrows - 1)

                ' Equal cell sizes mean a plain copy; unequal ones go through Projection cell by
                ' cell.
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    Dim i, j, rc As Integer
                    For i = miny To maxy
                        rc = i * inphdr.ncols
                        For j = minx To maxx
                            ' With inphdr.ncols 100, minx 10, miny 5 and newhdr.ncols 20, input
                            ' cell (12, 7) at 7*100+12 = 712 goes to (7-5)*20+2 = 42.
                            outarray((i - miny) * newhdr.ncols + (j - minx)) = inparray(rc + j)
                        Next
                    Next
                Else
                    Dim indx As Integer = 0
                    Dim x As Integer = 0
                    Dim y As Integer = 0
                    Dim lon, lat As Double
                    Dim inpcol, inprow As Integer
                    ' indx walks outarray once, while x and y track its column and row without a
                    ' division.
                    For indx = 0 To outarray.GetUpperBound(0)
                        If x = newhdr.ncols Then
                            x = 1
                            y += 1
                        Else
                            x += 1
                        End If
                        Projection.xy2ll(x - 1, y, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, lat, lon)
                        Projection.ll2xy(lat, lon, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, inpcol, inprow)
                        If inpcol >= 0 AndAlso inpcol < inphdr.ncols AndAlso inprow >= 0 AndAlso inprow < inphdr.nrows Then
                            ' Flat input offset of the mapped cell: column plus row times
                            ' inphdr.ncols.
                            outarray(indx) = inparray(inpcol + inphdr.ncols * inprow)
                        End If
                    Next
                End If
                Return True
            Else
                ErrorMsg &= "New window coordinates are outside the limits of the current image. Please specify different coords" & vbCrLf
                If minx < 0 Then ErrorMsg &= "Min longitude specified (" & Math.Round(minlon, 5) & ") is smaller than image's (" & Math.Round(inphdr.ulxmap, 5) & ")" & vbCrLf
                If miny < 0 Then ErrorMsg &= "Min latitude specified (" & Math.Round(minlat, 5) & ") is smaller than image's (" & Math.Round(inphdr.ulymap + (inphdr.nrows - 1) * inphdr.ydim, 5) & ")" & vbCrLf
                If maxx >= inphdr.ncols Then ErrorMsg &= "Max longitude specified (" & Math.Round(maxlon, 5) & ") is larger than image's (" & Math.Round(inphdr.ulxmap + (inphdr.ncols - 1) * inphdr.xdim, 5) & ")" & vbCrLf
                If maxy >= inphdr.nrows Then ErrorMsg &= "Max latitude specified (" & Math.Round(maxlat, 5) & ") is larger than image's (" & Math.Round(inphdr.ulymap, 5) & ")" & vbCrLf
                Return False
            End If
        Else
            ' Accepts the window only when it overlaps the image by at least one cell.
            If minx <= inphdr.ncols - 1 And maxx >= 0 And miny <= inphdr.nrows - 1 And maxy >= 0 Then
                ' Filled first with SpatialGapFillValue. The parameter is a Byte, so the gap
                ' marker widened into these Integers is always in 0..255.
                ReDim outarray(newhdr.ncols * newhdr.nrows - 1)
                Dim i, j, k, rc As Integer
                For i = 0 To outarray.GetUpperBound(0)
                    outarray(i) = SpatialGapFillValue
                Next
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    For i = miny To maxy
                        rc = i * inphdr.ncols
                        For j = minx To maxx
                            k = (i - miny) * newhdr.ncols + (j - minx)
                            ' k is checked against outarray as well, because newhdr's size need
                            ' not match the window's.
                            If k >= 0 And k <= outarray.GetUpperBound(0) And i >= 0 And i < inphdr.nrows And j >= 0 And j < inphdr.ncols Then
                                outarray(k) = inparray(rc + j)
                            End If
                        Next
                    Next
                Else
                    Dim indx As Integer = 0
                    Dim x As Integer = 0
                    Dim y As Integer = 0
                    Dim lon, lat As Double
                    Dim inpcol, inprow As Integer
                    For indx = 0 To outarray.GetUpperBound(0)
                        If x = newhdr.ncols Then
                            x = 1
                            y += 1
                        Else
                            x += 1
                        End If
                        Projection.xy2ll(x - 1, y, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, lat, lon)
                        Projection.ll2xy(lat, lon, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, inpcol, inprow)
                        If inpcol >= 0 AndAlso inpcol < inphdr.ncols AndAlso inprow >= 0 AndAlso inprow < inphdr.nrows Then
                            ' A mapped cell overwrites the fill value only when it falls inside
                            ' the input grid.
                            outarray(indx) = inparray(inpcol + inphdr.ncols * inprow)
                        End If
                    Next
                End If
                Return True
            Else
                ErrorMsg &= "New window coordinates completely exclude the current image. Please specify different coords or a different image" & vbCrLf
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Single version of the flat Short overload; the flow, messages and results match.
    ''' </summary>
    Public Shared Function ReadSubWindowGeoCoords(ByVal inparray() As Single, ByVal inphdr As gisTypes.BilHeader, ByRef outarray() As Single, ByVal newhdr As gisTypes.BilHeader, ByRef ErrorMsg As String, Optional ByVal CorrectSpatialOverflow As Boolean = True, Optional ByVal FillSpatialGaps As Boolean = True, Optional ByVal SpatialGapFillValue As Byte = 255, Optional ByVal minlon As Double = -9999, Optional ByVal minlat As Double = -9999, Optional ByVal maxlon As Double = -9999, Optional ByVal maxlat As Double = -9999) As Boolean
        ErrorMsg = ""
        ' Gap filling overrides the clamp here too.
        If FillSpatialGaps = True Then CorrectSpatialOverflow = False
        Dim minx As Integer, miny As Integer, maxx As Integer, maxy As Integer
        CalcNewWindowCoordsOnly(inphdr, CorrectSpatialOverflow, minlon, maxlon, minlat, maxlat, minx, miny, maxx, maxy, newhdr)

        If FillSpatialGaps = False Then
            If minx >= 0 And miny >= 0 And maxx <= (inphdr.ncols - 1) And maxy <= (inphdr.nrows - 1) Then
                ReDim outarray(newhdr.ncols * newhdr.nrows - 1)

                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    Dim i, j, rc As Integer
                    For i = miny To maxy
                        rc = i * inphdr.ncols
                        For j = minx To maxx
                            ' Single cells are copied unchanged.
                            outarray((i - miny) * newhdr.ncols + (j - minx)) = inparray(rc + j)
                        Next
                    Next
                Else
                    Dim indx As Integer = 0
                    Dim x As Integer = 0
                    Dim y As Integer = 0
                    Dim lon, lat As Double
                    Dim inpcol, inprow As Integer
                    For indx = 0 To outarray.GetUpperBound(0)
                        If x = newhdr.ncols Then
                            x = 1
                            y += 1
                        Else
                            x += 1
                        End If
                        ' The output cell's position on newhdr's grid, then the input cell at that
                        ' position.
                        Projection.xy2ll(x - 1, y, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, lat, lon)
                        Projection.ll2xy(lat, lon, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, inpcol, inprow)
                        If inpcol >= 0 AndAlso inpcol < inphdr.ncols AndAlso inprow >= 0 AndAlso inprow < inphdr.nrows Then
                            outarray(indx) = inparray(inpcol + inphdr.ncols * inprow)
                        End If
                    Next
                End If
                Return True
            Else
                ErrorMsg &= "New window coordinates are outside the limits of the current image. Please specify different coords" & vbCrLf
                If minx < 0 Then ErrorMsg &= "Min longitude specified (" & Math.Round(minlon, 5) & ") is smaller than image's (" & Math.Round(inphdr.ulxmap, 5) & ")" & vbCrLf
                If miny < 0 Then ErrorMsg &= "Min latitude specified (" & Math.Round(minlat, 5) & ") is smaller than image's (" & Math.Round(inphdr.ulymap + (inphdr.nrows - 1) * inphdr.ydim, 5) & ")" & vbCrLf
                If maxx >= inphdr.ncols Then ErrorMsg &= "Max longitude specified (" & Math.Round(maxlon, 5) & ") is larger than image's (" & Math.Round(inphdr.ulxmap + (inphdr.ncols - 1) * inphdr.xdim, 5) & ")" & vbCrLf
                If maxy >= inphdr.nrows Then ErrorMsg &= "Max latitude specified (" & Math.Round(maxlat, 5) & ") is larger than image's (" & Math.Round(inphdr.ulymap, 5) & ")" & vbCrLf
                Return False
            End If
        Else
            ' Accepts the window only when it overlaps the image by at least one cell.
            If minx <= inphdr.ncols - 1 And maxx >= 0 And miny <= inphdr.nrows - 1 And maxy >= 0 Then
                ReDim outarray(newhdr.ncols * newhdr.nrows - 1)
                Dim i, j, k, rc As Integer
                For i = 0 To outarray.GetUpperBound(0)
                    ' The Byte fill value becomes the Single 255.0 by default.
                    outarray(i) = SpatialGapFillValue
                Next
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    For i = miny To maxy
                        rc = i * inphdr.ncols
                        For j = minx To maxx
                            k = (i - miny) * newhdr.ncols + (j - minx)
                            ' With maxx beyond the image, say maxx 45 on 40 columns, j values
                            ' 40..44 fail j < inphdr.ncols and their output cells keep the fill
                            ' value.
                            If k >= 0 And k <= outarray.GetUpperBound(0) And i >= 0 And i < inphdr.nrows And j >= 0 And j < inphdr.ncols Then
                                outarray(k) = inparray(rc + j)
                            End If
                        Next
                    Next
                Else
                    Dim indx As Integer = 0
                    Dim x As Integer = 0
                    Dim y As Integer = 0
                    Dim lon, lat As Double
                    Dim inpcol, inprow As Integer
                    For indx = 0 To outarray.GetUpperBound(0)
                        If x = newhdr.ncols Then
                            x = 1
                            y += 1
                        Else
                            x += 1
                        End If
                        Projection.xy2ll(x - 1, y, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, lat, lon)
                        Projection.ll2xy(lat, lon, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, inpcol, inprow)
                        If inpcol >= 0 AndAlso inpcol < inphdr.ncols AndAlso inprow >= 0 AndAlso inprow < inphdr.nrows Then
                            outarray(indx) = inparray(inpcol + inphdr.ncols * inprow)
                        End If
                    Next
                End If
                Return True
            Else
                ' No output array is allocated on this path, so outarray stays as passed.
                ErrorMsg &= "New window coordinates completely exclude the current image. Please specify different coords or a different image" & vbCrLf
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Long (64-bit integer) version of the flat overload, with the same flow.
    ''' </summary>
    Public Shared Function ReadSubWindowGeoCoords(ByVal inparray() As Long, ByVal inphdr As gisTypes.BilHeader, ByRef outarray() As Long, ByVal newhdr As gisTypes.BilHeader, ByRef ErrorMsg As String, Optional ByVal CorrectSpatialOverflow As Boolean = True, Optional ByVal FillSpatialGaps As Boolean = True, Optional ByVal SpatialGapFillValue As Byte = 255, _
                                 Optional ByVal minlon As Double = -9999, Optional ByVal minlat As Double = -9999, Optional ByVal maxlon As Double = -9999, Optional ByVal maxlat As Double = -9999) As Boolean
        ErrorMsg = ""
        If FillSpatialGaps = True Then CorrectSpatialOverflow = False
        Dim minx As Integer, miny As Integer, maxx As Integer, maxy As Integer
        ' Same index computation as in the other flat overloads.
        CalcNewWindowCoordsOnly(inphdr, CorrectSpatialOverflow, minlon, maxlon, minlat, maxlat, minx, miny, maxx, maxy, newhdr)

        If FillSpatialGaps = False Then
            If minx >= 0 And miny >= 0 And maxx <= (inphdr.ncols - 1) And maxy <= (inphdr.nrows - 1) Then
                ReDim outarray(newhdr.ncols * newhdr.nrows - 1)
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    Dim i, j, rc As Integer
                    For i = miny To maxy
                        rc = i * inphdr.ncols
                        For j = minx To maxx
                            ' Long cells are copied unchanged.
                            outarray((i - miny) * newhdr.ncols + (j - minx)) = inparray(rc + j)
                        Next
                    Next
                Else
                    Dim indx As Integer = 0
                    Dim x As Integer = 0
                    Dim y As Integer = 0
                    Dim lon, lat As Double
                    Dim inpcol, inprow As Integer
                    For indx = 0 To outarray.GetUpperBound(0)
                        If x = newhdr.ncols Then
                            x = 1
                            y += 1
                        Else
                            x += 1
                        End If
                        ' Mapping through geographic coordinates lets an output grid with a
                        ' different cell size sample this input.
                        Projection.xy2ll(x - 1, y, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, lat, lon)
                        Projection.ll2xy(lat, lon, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, inpcol, inprow)
                        If inpcol >= 0 AndAlso inpcol < inphdr.ncols AndAlso inprow >= 0 AndAlso inprow < inphdr.nrows Then
                            outarray(indx) = inparray(inpcol + inphdr.ncols * inprow)
                        End If
                    Next
                End If
                Return True
            Else
                ErrorMsg &= "New window coordinates are outside the limits of the current image. Please specify different coords" & vbCrLf
                If minx < 0 Then ErrorMsg &= "Min longitude specified (" & Math.Round(minlon, 5) & ") is smaller than image's (" & Math.Round(inphdr.ulxmap, 5) & ")" & vbCrLf
                If miny < 0 Then ErrorMsg &= "Min latitude specified (" & Math.Round(minlat, 5) & ") is smaller than image's (" & Math.Round(inphdr.ulymap + (inphdr.nrows - 1) * inphdr.ydim, 5) & ")" & vbCrLf
                If maxx >= inphdr.ncols Then ErrorMsg &= "Max longitude specified (" & Math.Round(maxlon, 5) & ") is larger than image's (" & Math.Round(inphdr.ulxmap + (inphdr.ncols - 1) * inphdr.xdim, 5) & ")" & vbCrLf
                If maxy >= inphdr.nrows Then ErrorMsg &= "Max latitude specified (" & Math.Round(maxlat, 5) & ") is larger than image's (" & Math.Round(inphdr.ulymap, 5) & ")" & vbCrLf
                Return False
            End If
        Else
            ' Accepts the window only when it overlaps the image by at least one cell.
            If minx <= inphdr.ncols - 1 And maxx >= 0 And miny <= inphdr.nrows - 1 And maxy >= 0 Then
                ReDim outarray(newhdr.ncols * newhdr.nrows - 1)
                Dim i, j, k, rc As Integer
                For i = 0 To outarray.GetUpperBound(0)
                    ' The Byte fill value widens to Long.
                    outarray(i) = SpatialGapFillValue
                Next
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    For i = miny To maxy
                        rc = i * inphdr.ncols
                        For j = minx To maxx
                            k = (i - miny) * newhdr.ncols + (j - minx)
                            ' The k bound and the input bounds are all tested, so a raw window
                            ' larger than the image on every side copies the whole image into its
                            ' middle.
                            If k >= 0 And k <= outarray.GetUpperBound(0) And i >= 0 And i < inphdr.nrows And j >= 0 And j < inphdr.ncols Then
                                outarray(k) = inparray(rc + j)
                            End If
                        Next
                    Next
                Else
                    Dim indx As Integer = 0
                    Dim x As Integer = 0
                    Dim y As Integer = 0
                    Dim lon, lat As Double
                    Dim inpcol, inprow As Integer
                    For indx = 0 To outarray.GetUpperBound(0)
                        If x = newhdr.ncols Then
                            x = 1
                            y += 1
                        Else
                            x += 1
                        End If
                        Projection.xy2ll(x - 1, y, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, lat, lon)
                        Projection.ll2xy(lat, lon, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, inpcol, inprow)
                        If inpcol >= 0 AndAlso inpcol < inphdr.ncols AndAlso inprow >= 0 AndAlso inprow < inphdr.nrows Then
                            outarray(indx) = inparray(inpcol + inphdr.ncols * inprow)
                        End If
                    Next
                End If
                Return True
            Else
                ' Same message as the other overloads when no cell overlaps.
                ErrorMsg &= "New window coordinates completely exclude the current image. Please specify different coords or a different image" & vbCrLf
                Return False
            End If
        End If
    End Function


    ''' <summary>
    ''' Version for arrays whose elements are themselves Arrays. Each output cell receives a
    ''' reference to an input element, not a copy of its contents.
    ''' </summary>
    Public Shared Function ReadSubWindowGeoCoords(ByVal inparray() As Array, ByVal inphdr As gisTypes.BilHeader, ByRef outarray() As Array, ByVal newhdr As gisTypes.BilHeader, ByRef ErrorMsg As String, Optional ByVal CorrectSpatialOverflow As Boolean = True, Optional ByVal FillSpatialGaps As Boolean = True, Optional ByVal SpatialGapFillValue As Byte = 255, Optional ByVal minlon As Double = -9999, Optional ByVal minlat As Double = -9999, Optional ByVal maxlon As Double = -9999, Optional ByVal maxlat As Double = -9999) As Boolean
        ErrorMsg = ""
        If FillSpatialGaps = True Then CorrectSpatialOverflow = False
        Dim minx As Integer, miny As Integer, maxx As Integer, maxy As Integer
        CalcNewWindowCoordsOnly(inphdr, CorrectSpatialOverflow, minlon, maxlon, minlat, maxlat, minx, miny, maxx, maxy, newhdr)

        If FillSpatialGaps = False Then
            If minx >= 0 And miny >= 0 And maxx <= (inphdr.ncols - 1) And maxy <= (inphdr.nrows - 1) Then
                ' ReDim creates Nothing elements, so cells that receive no input reference stay
                ' Nothing.
                ReDim outarray(newhdr.ncols * newhdr.nrows - 1)
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    Dim i, j, rc As Integer
                    For i = miny To maxy
                        rc = i * inphdr.ncols
                        For j = minx To maxx
                            ' Copies the element reference; both arrays then share the same inner
                            ' Array objects.
                            outarray((i - miny) * newhdr.ncols + (j - minx)) = inparray(rc + j)
                        Next
                    Next
                Else
                    Dim indx As Integer = 0
                    Dim x As Integer = 0
                    Dim y As Integer = 0
                    Dim lon, lat As Double
                    Dim inpcol, inprow As Integer
                    For indx = 0 To outarray.GetUpperBound(0)
                        If x = newhdr.ncols Then
                            x = 1
                            y += 1
                        Else
                            x += 1
                        End If
                        Projection.xy2ll(x - 1, y, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, lat, lon)
                        Projection.ll2xy(lat, lon, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, inpcol, inprow)
                        If inpcol >= 0 AndAlso inpcol < inphdr.ncols AndAlso inprow >= 0 AndAlso inprow < inphdr.nrows Then
                            ' As above, a reference is copied and not the inner array's contents.
                            outarray(indx) = inparray(inpcol + inphdr.ncols * inprow)
                        End If
                    Next
                End If
                Return True
            Else
                ErrorMsg &= "New window coordinates are outside the limits of the current image. Please specify different coords" & vbCrLf
                If minx < 0 Then ErrorMsg &= "Min longitude specified (" & Math.Round(minlon, 5) & ") is smaller than image's (" & Math.Round(inphdr.ulxmap, 5) & ")" & vbCrLf
                If miny < 0 Then ErrorMsg &= "Min latitude specified (" & Math.Round(minlat, 5) & ") is smaller than image's (" & Math.Round(inphdr.ulymap + (inphdr.nrows - 1) * inphdr.ydim, 5) & ")" & vbCrLf
                If maxx >= inphdr.ncols Then ErrorMsg &= "Max longitude specified (" & Math.Round(maxlon, 5) & ") is larger than image's (" & Math.Round(inphdr.ulxmap + (inphdr.ncols - 1) * inphdr.xdim, 5) & ")" & vbCrLf
                If maxy >= inphdr.nrows Then ErrorMsg &= "Max latitude specified (" & Math.Round(maxlat, 5) & ") is larger than image's (" & Math.Round(inphdr.ulymap, 5) & ")" & vbCrLf
                Return False
            End If
        Else
            ' Accepts the window only when it overlaps the image by at least one cell.
            If minx <= inphdr.ncols - 1 And maxx >= 0 And miny <= inphdr.nrows - 1 And maxy >= 0 Then
                ReDim outarray(newhdr.ncols * newhdr.nrows - 1)
                Dim i, j, k, rc As Integer
                For i = 0 To outarray.GetUpperBound(0)
                    outarray.SetValue(SpatialGapFillValue, i)
                Next
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    For i = miny To maxy
                        rc = i * inphdr.ncols
                        For j = minx To maxx
                            k = (i - miny) * newhdr.ncols + (j - minx)
                            If k >= 0 And k <= outarray.GetUpperBound(0) And i >= 0 And i < inphdr.nrows And j >= 0 And j < inphdr.ncols Then
                                ' In range, the output cell receives the same inner Array object
                                ' that the input cell holds.
                                outarray(k) = inparray(rc + j)
                            End If
                        Next
                    Next
                Else
                    Dim indx As Integer = 0
                    Dim x As Integer = 0
                    Dim y As Integer = 0
                    Dim lon, lat As Double
                    Dim inpcol, inprow As Integer
                    For indx = 0 To outarray.GetUpperBound(0)
                        If x = newhdr.ncols Then
                            x = 1
                            y += 1
                        Else
                            x += 1
                        End If
                        Projection.xy2ll(x - 1, y, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, lat, lon)
                        Projection.ll2xy(lat, lon, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, inpcol, inprow)
                        If inpcol >= 0 AndAlso inpcol < inphdr.ncols AndAlso inprow >= 0 AndAlso inprow < inphdr.nrows Then
                            outarray(indx) = inparray(inpcol + inphdr.ncols * inprow)
                        End If
                    Next
                End If
                Return True
            Else
                ErrorMsg &= "New window coordinates completely exclude the current image. Please specify different coords or a different image" & vbCrLf
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Byte version of the flat overload; the Byte fill value is stored as is.
    ''' </summary>
    Public Shared Function ReadSubWindowGeoCoords(ByVal inparray() As Byte, ByVal inphdr As gisTypes.BilHeader, ByRef outarray() As Byte, ByVal newhdr As gisTypes.BilHeader, ByRef ErrorMsg As String, Optional ByVal CorrectSpatialOverflow As Boolean = True, Optional ByVal FillSpatialGaps As Boolean = True, Optional ByVal SpatialGapFillValue As Byte = 255, Optional ByVal minlon As Double = -9999, Optional ByVal minlat As Double = -9999, Optional ByVal maxlon As Double = -9999, Optional ByVal maxlat As Double = -9999) As Boolean
        ErrorMsg = ""
        If FillSpatialGaps = True Then CorrectSpatialOverflow = False
        Dim minx As Integer, miny As Integer, maxx As Integer, maxy As Integer
        ' Indices only; the output size comes from newhdr below.
        CalcNewWindowCoordsOnly(inphdr, CorrectSpatialOverflow, minlon, maxlon, minlat, maxlat, minx, miny, maxx, maxy, newhdr)

        If FillSpatialGaps = False Then
            If minx >= 0 And miny >= 0 And maxx <= (inphdr.ncols - 1) And maxy <= (inphdr.nrows - 1) Then
                ReDim outarray(newhdr.ncols * newhdr.nrows - 1)
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    Dim i, j, rc As Integer
                    For i = miny To maxy
                        rc = i * inphdr.ncols
                        For j = minx To maxx
                            ' Byte cells are copied unchanged.
                            outarray((i - miny) * newhdr.ncols + (j - minx)) = inparray(rc + j)
                        Next
                    Next
                Else
                    Dim indx As Integer = 0
                    Dim x As Integer = 0
                    Dim y As Integer = 0
                    Dim lon, lat As Double
                    Dim inpcol, inprow As Integer
                    For indx = 0 To outarray.GetUpperBound(0)
                        If x = newhdr.ncols Then
                            x = 1
                            y += 1
                        Else
                            x += 1
                        End If
                        Projection.xy2ll(x - 1, y, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, lat, lon)
                        Projection.ll2xy(lat, lon, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, inpcol, inprow)
                        If inpcol >= 0 AndAlso inpcol < inphdr.ncols AndAlso inprow >= 0 AndAlso inprow < inphdr.nrows Then
                            ' Off-grid cells keep the 0 from ReDim.
                            outarray(indx) = inparray(inpcol + inphdr.ncols * inprow)
                        End If
                    Next
                End If
                Return True
            Else
                ErrorMsg &= "New window coordinates are outside the limits of the current image. Please specify different coords" & vbCrLf
                If minx < 0 Then ErrorMsg &= "Min longitude specified (" & Math.Round(minlon, 5) & ") is smaller than image's (" & Math.Round(inphdr.ulxmap, 5) & ")" & vbCrLf
                If miny < 0 Then ErrorMsg &= "Min latitude specified (" & Math.Round(minlat, 5) & ") is smaller than image's (" & Math.Round(inphdr.ulymap + (inphdr.nrows - 1) * inphdr.ydim, 5) & ")" & vbCrLf
                If maxx >= inphdr.ncols Then ErrorMsg &= "Max longitude specified (" & Math.Round(maxlon, 5) & ") is larger than image's (" & Math.Round(inphdr.ulxmap + (inphdr.ncols - 1) * inphdr.xdim, 5) & ")" & vbCrLf
                If maxy >= inphdr.nrows Then ErrorMsg &= "Max latitude specified (" & Math.Round(maxlat, 5) & ") is larger than image's (" & Math.Round(inphdr.ulymap, 5) & ")" & vbCrLf
                Return False
            End If
        Else
            ' Accepts the window only when it overlaps the image by at least one cell.
            If minx <= inphdr.ncols - 1 And maxx >= 0 And miny <= inphdr.nrows - 1 And maxy >= 0 Then
                ReDim outarray(newhdr.ncols * newhdr.nrows - 1)
                Dim i, j, k, rc As Integer
                For i = 0 To outarray.GetUpperBound(0)
                    ' The Byte fill value needs no conversion here.
                    outarray(i) = SpatialGapFillValue
                Next
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    For i = miny To maxy
                        rc = i * inphdr.ncols
                        For j = minx To maxx
                            k = (i - miny) * newhdr.ncols + (j - minx)
                            ' Raw indices can be negative or past the image on any side; only
                            ' cells inside both arrays are copied.
                            If k >= 0 And k <= outarray.GetUpperBound(0) And i >= 0 And i < inphdr.nrows And j >= 0 And j < inphdr.ncols Then
                                outarray(k) = inparray(rc + j)
                            End If
                        Next
                    Next
                Else
                    Dim indx As Integer = 0
                    Dim x As Integer = 0
                    Dim y As Integer = 0
                    Dim lon, lat As Double
                    Dim inpcol, inprow As Integer
                    For indx = 0 To outarray.GetUpperBound(0)
                        If x = newhdr.ncols Then
                            x = 1
                            y += 1
                        Else
                            x += 1
                        End If
                        Projection.xy2ll(x - 1, y, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, lat, lon)
                        Projection.ll2xy(lat, lon, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, inpcol, inprow)
                        If inpcol >= 0 AndAlso inpcol < inphdr.ncols AndAlso inprow >= 0 AndAlso inprow < inphdr.nrows Then
                            outarray(indx) = inparray(inpcol + inphdr.ncols * inprow)
                        End If
                    Next
                End If
                Return True
            Else
                ' A window with no overlap leaves outarray untouched.
                ErrorMsg &= "New window coordinates completely exclude the current image. Please specify different coords or a different image" & vbCrLf
                Return False
            End If
        End If
    End Function


    ''' <summary>
    ''' Two-dimensional Byte version. The arrays are indexed (column, row), so dimension 0 runs
    ''' along x and dimension 1 along y. The branches match the flat overloads, but the guards take
    ''' their limits from the arrays' own GetUpperBound rather than from inphdr.
    ''' </summary>
    Public Shared Function ReadSubWindowGeoCoords(ByVal inparray(,) As Byte, ByVal inphdr As gisTypes.BilHeader, ByRef outarray(,) As Byte, ByVal newhdr As gisTypes.BilHeader, ByRef ErrorMsg As String, Optional ByVal CorrectSpatialOverflow As Boolean = True, Optional ByVal FillSpatialGaps As Boolean = True, Optional ByVal SpatialGapFillValue As Byte = 255, Optional ByVal minlon As Double = -9999, Optional ByVal minlat As Double = -9999, Optional ByVal maxlon As Double = -9999, Optional ByVal maxlat As Double = -9999) As Boolean
        ErrorMsg = ""
        If FillSpatialGaps = True Then CorrectSpatialOverflow = False
        Dim minx As Integer, miny As Integer, maxx As Integer, maxy As Integer
        CalcNewWindowCoordsOnly(inphdr, CorrectSpatialOverflow, minlon, maxlon, minlat, maxlat, minx, miny, maxx, maxy, newhdr)
        ' lat, lon, x1 and y1 are shared by both Projection loops below.
        Dim lat, lon As Double
        Dim x1, y1 As Integer

        If FillSpatialGaps = False Then
            If minx >= 0 And miny >= 0 And maxx <= (inphdr.ncols - 1) And maxy <= (inphdr.nrows - 1) Then 'Data are available for the specified image window
                ' Dimension 0 gets the columns: a 5 by 7 window gives upper bounds 4 and 6.
                ReDim outarray(newhdr.ncols - 1, newhdr.nrows - 1)
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    Dim i, j, rc As Integer
                    For i = miny To maxy
                        rc = i * inphdr.ncols
                        For j = minx To maxx
                            ' Input (j, i) goes to output (j - minx, i - miny); with minx 4 and
                            ' miny 4, input (6, 9) lands at (2, 5).
                            outarray(j - minx, i - miny) = inparray(j, i)
                        Next
                    Next
                Else
                    ' Column-major walk: for each output column x2, every row y2 is mapped. The
                    ' order does not change the result, since each cell is written at most once.
                    For x2 = 0 To outarray.GetUpperBound(0)
                        For y2 = 0 To outarray.GetUpperBound(1)
                            Projection.xy2ll(x2, y2, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, lat, lon)
                            Projection.ll2xy(lat, lon, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, x1, y1)
                            ' The range test uses inparray's own bounds, which equal ncols - 1 and
                            ' nrows - 1 only when the array matches inphdr.
                            If x1 >= 0 AndAlso x1 <= inparray.GetUpperBound(0) AndAlso y1 >= 0 AndAlso y1 <= inparray.GetUpperBound(1) Then
                                outarray(x2, y2) = inparray(x1, y1)
                            End If
                        Next
                    Next
                End If
                Return True
            Else
                ErrorMsg &= "New window coordinates are outside the limits of the current image. Please specify different coords" & vbCrLf
                If minx < 0 Then ErrorMsg &= "Min longitude specified (" & Math.Round(minlon, 5) & ") is smaller than image's (" & Math.Round(inphdr.ulxmap, 5) & ")" & vbCrLf
                If miny < 0 Then ErrorMsg &= "Min latitude specified (" & Math.Round(minlat, 5) & ") is smaller than image's (" & Math.Round(inphdr.ulymap + (inphdr.nrows - 1) * inphdr.ydim, 5) & ")" & vbCrLf
                If maxx >= inphdr.ncols Then ErrorMsg &= "Max longitude specified (" & Math.Round(maxlon, 5) & ") is larger than image's (" & Math.Round(inphdr.ulxmap + (inphdr.ncols - 1) * inphdr.xdim, 5) & ")" & vbCrLf
                If maxy >= inphdr.nrows Then ErrorMsg &= "Max latitude specified (" & Math.Round(maxlat, 5) & ") is larger than image's (" & Math.Round(inphdr.ulymap, 5) & ")" & vbCrLf
                Return False
            End If
        Else
            ' Accepts the window only when it overlaps the image by at least one cell.
            If minx <= inphdr.ncols - 1 And maxx >= 0 And miny <= inphdr.nrows - 1 And maxy >= 0 Then
                ReDim outarray(newhdr.ncols - 1, newhdr.nrows - 1)
                ' A fill pass over the whole output runs before the copy.
                For i = 0 To outarray.GetUpperBound(0)
                    For j = 0 To outarray.GetUpperBound(1)
                        outarray(i, j) = SpatialGapFillValue
                    Next
                Next
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    Dim i, j As Integer
                    For i = miny To maxy
                        For j = minx To maxx
                            ' Both halves check the output and input ranges, columns first. For
                            ' minx -3, j - minx starts at 0 while j starts at -3, so those first
                            ' columns are skipped.
                            If (j - minx >= 0 And j - minx <= outarray.GetUpperBound(0) And j <= inparray.GetUpperBound(0) And j >= 0) AndAlso (i - miny >= 0 And i - miny <= outarray.GetUpperBound(1) And i <= inparray.GetUpperBound(1) And i >= 0) Then
                                outarray(j - minx, i - miny) = inparray(j, i)
                            End If
                        Next
                    Next
                Else
                    For x2 = 0 To outarray.GetUpperBound(0)
                        For y2 = 0 To outarray.GetUpperBound(1)
                            Projection.xy2ll(x2, y2, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, lat, lon)
                            Projection.ll2xy(lat, lon, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, x1, y1)
                            ' A mapped cell replaces the fill value only when it lies inside
                            ' inparray.
                            If x1 >= 0 AndAlso x1 <= inparray.GetUpperBound(0) AndAlso y1 >= 0 AndAlso y1 <= inparray.GetUpperBound(1) Then
                                outarray(x2, y2) = inparray(x1, y1)
                            End If
                        Next
                    Next
                End If
                Return True
            Else
                ErrorMsg &= "New window coordinates completely exclude the current image. Please specify different coords or a different image" & vbCrLf
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Two-dimensional Short version that can also interpolate. When cell sizes differ and gaps are
    ''' not filled, ResampleMethod chooses between the nearest mapped cell and a bilinear blend of
    ''' the 2 by 2 input cells around the output cell's position. The gap-filling branch takes the
    ''' mapped cell directly.
    ''' </summary>
    Public Shared Function ReadSubWindowGeoCoords(ByVal inparray(,) As Short, ByVal inphdr As gisTypes.BilHeader, ByRef outarray(,) As Short, ByVal newhdr As gisTypes.BilHeader, ByRef ErrorMsg As String, Optional ByVal CorrectSpatialOverflow As Boolean = True, Optional ByVal FillSpatialGaps As Boolean = True, Optional ByVal SpatialGapFillValue As Byte = 255, _
                                                  Optional ByVal minlon As Double = -9999, Optional ByVal minlat As Double = -9999, Optional ByVal maxlon As Double = -9999, Optional ByVal maxlat As Double = -9999, Optional ByVal ResampleMethod As gisTypes.ResamplingTechnique = gisTypes.ResamplingTechnique.NearestNeighbour) As Boolean
        ErrorMsg = ""
        If FillSpatialGaps = True Then CorrectSpatialOverflow = False
        Dim minx As Integer, miny As Integer, maxx As Integer, maxy As Integer
        CalcNewWindowCoordsOnly(inphdr, CorrectSpatialOverflow, minlon, maxlon, minlat, maxlat, minx, miny, maxx, maxy, newhdr)
        ' lon1 and lat1 hold the position of the mapped input cell; x00..z11 are the four corner
        ' positions and values; b1, b2, w, v and interp hold the interpolation steps.
        Dim lat, lon, lat1, lon1 As Double
        Dim x1, y1 As Integer
        Dim x00, y00, z00, x10, y10, z10, x01, y01, z01, x11, y11, z11 As Double
        Dim b1, b2, w, v, interp As Double

        If FillSpatialGaps = False Then
            If minx >= 0 And miny >= 0 And maxx <= (inphdr.ncols - 1) And maxy <= (inphdr.nrows - 1) Then 'Data are available for the specified image window
                ReDim outarray(newhdr.ncols - 1, newhdr.nrows - 1)
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    Dim i, j, rc As Integer
                    For i = miny To maxy
                        rc = i * inphdr.ncols
                        For j = minx To maxx
                            ' Same (column, row) copy as in the Byte 2-D overload.
                            outarray(j - minx, i - miny) = inparray(j, i)
                        Next
                    Next
                Else
                    For x2 = 0 To outarray.GetUpperBound(0)
                        For y2 = 0 To outarray.GetUpperBound(1)
                            ' The two coordinates land in lon and lat in this order, and they go
                            ' back into ll2xy and the interpolation in the same slots, so the
                            ' names only need to stay consistent within this block.
                            Projection.xy2ll(x2, y2, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, lon, lat)
                            Projection.ll2xy(lon, lat, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, x1, y1)
                            If x1 >= 0 AndAlso x1 <= inparray.GetUpperBound(0) AndAlso y1 >= 0 AndAlso y1 <= inparray.GetUpperBound(1) Then
                                Select Case ResampleMethod
                                    Case gisTypes.ResamplingTechnique.NearestNeighbour
                                        'Select nearest neighbor
                                        outarray(x2, y2) = inparray(x1, y1)
                                    Case gisTypes.ResamplingTechnique.BilinearInterpolation
                                        'Use bilinear interpolation
                                        'First, find the 4 closest ll coords
                                        Projection.xy2ll(x1, y1, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, lon1, lat1)
                                        ' When the mapped cell's lon1 is greater and its lat1
                                        ' smaller than the point's, the block spans lon1 -
                                        ' xdim..lon1 and lat1..lat1 + ydim: columns x1 - 1 and x1,
                                        ' rows y1 - 1 and y1.
                                        If lon1 > lon And lat1 < lat Then
                                            'First quadrant
                                            x00 = lon1 - inphdr.xdim : y00 = lat1 + inphdr.ydim
                                            z00 = inparray(x1 - 1, y1 - 1)
                                            x10 = lon1 : y10 = lat1 + inphdr.ydim
                                            z10 = inparray(x1, y1 - 1)
                                            x01 = lon1 : y01 = lat1
                                            z01 = inparray(x1, y1)
                                            x11 = lon1 - inphdr.xdim : y11 = lat1
                                            z11 = inparray(x1 - 1, y1)
                                        ElseIf lon1 <= lon And lat1 < lat Then
                                            'Second quadrant
                                            x00 = lon1 : y00 = lat1 + inphdr.ydim
                                            ' Second block: lon1..lon1 + xdim and lat1..lat1 +
                                            ' ydim, using columns x1 and x1 + 1 and rows y1 - 1
                                            ' and y1.
                                            z00 = inparray(x1, y1 - 1)
                                            x10 = lon1 + inphdr.xdim : y10 = lat1 + inphdr.ydim
                                            z10 = inparray(x1 + 1, y1 - 1)
                                            x01 = lon1 + inphdr.xdim : y01 = lat1
                                            z01 = inparray(x1 + 1, y1)
                                            x11 = lon1 : y11 = lat1
                                            z11 = inparray(x1, y1)
                                        ElseIf lon1 <= lon And lat1 >= lat Then
                                            'Third quadrant
                                            x00 = lon1 : y00 = lat1
                                            ' Third block: lon1..lon1 + xdim and lat1 -
                                            ' ydim..lat1, using columns x1 and x1 + 1 and rows y1
                                            ' and y1 + 1.
                                            z00 = inparray(x1, y1)
                                            x10 = lon1 + inphdr.xdim : y10 = lat1
                                            z10 = inparray(x1 + 1, y1)
                                            x01 = lon1 + inphdr.xdim : y01 = lat1 - inphdr.ydim
                                            z01 = inparray(x1 + 1, y1 + 1)
                                            x11 = lon1 : y11 = lat1 - inphdr.ydim
                                            z11 = inparray(x1, y1 + 1)
                                        ElseIf lon1 > lon And lat1 >= lat Then
                                            'Fourth quadrant
                                            x00 = lon1 - inphdr.xdim : y00 = lat1
                                            ' Fourth block: lon1 - xdim..lon1 and lat1 -
                                            ' ydim..lat1, using columns x1 - 1 and x1 and rows y1
                                            ' and y1 + 1.
                                            z00 = inparray(x1 - 1, y1)
                                            x10 = lon1 : y10 = lat1
                                            z10 = inparray(x1, y1)
                                            x01 = lon1 : y01 = lat1 - inphdr.ydim
                                            z01 = inparray(x1, y1 + 1)
                                            x11 = lon1 - inphdr.xdim : y11 = lat1 - inphdr.ydim
                                            z11 = inparray(x1 - 1, y1 + 1)
                                        End If
                                        ' Step 1, interpolate between z11 and z01 and then between z00 and z10
                                        b1 = z11 + (z01 - z11) * (lon - x11) / (x01 - x11)
                                        ' b1 runs along the row of y11 and y01, and b2 along the
                                        ' row of y00 and y10, both at the output position's lon.
                                        b2 = z00 + (z10 - z00) * (lon - x00) / (x10 - x00)
                                        'Step 2, interpolate between those two results: 
                                        w = (y00 + y10) / 2
                                        ' w and v are each the mean of two equal values, the lat
                                        ' of the block's two rows.
                                        v = (y11 + y01) / 2
                                        ' Third-block example, cell size 1: lon1 10, lat1 20,
                                        ' point (10.25, 19.5), z00 100, z10 200, z01 300, z11 400.
                                        ' Then b1 = 400 - 100*0.25 = 375, b2 = 100 + 100*0.25 =
                                        ' 125, w 20, v 19, and interp = 375 + (125 - 375)*0.5 =
                                        ' 250.
                                        interp = b1 + (b2 - b1) * (lat - v) / (w - v) 'v<w
                                        ' CShort rounds to the nearest value with halves to even,
                                        ' and throws OverflowException outside -32768..32767.
                                        outarray(x2, y2) = CShort(interp)
                                End Select
                            End If
                        Next
                    Next
                End If
                Return True
            Else
                ErrorMsg &= "New window coordinates are outside the limits of the current image. Please specify different coords" & vbCrLf
                If minx < 0 Then ErrorMsg &= "Min longitude specified (" & Math.Round(minlon, 5) & ") is smaller than image's (" & Math.Round(inphdr.ulxmap, 5) & ")" & vbCrLf
                If miny < 0 Then ErrorMsg &= "Min latitude specified (" & Math.Round(minlat, 5) & ") is smaller than image's (" & Math.Round(inphdr.ulymap + (inphdr.nrows - 1) * inphdr.ydim, 5) & ")" & vbCrLf
                If maxx >= inphdr.ncols Then ErrorMsg &= "Max longitude specified (" & Math.Round(maxlon, 5) & ") is larger than image's (" & Math.Round(inphdr.ulxmap + (inphdr.ncols - 1) * inphdr.xdim, 5) & ")" & vbCrLf
                If maxy >= inphdr.nrows Then ErrorMsg &= "Max latitude specified (" & Math.Round(maxlat, 5) & ") is larger than image's (" & Math.Round(inphdr.ulymap, 5) & ")" & vbCrLf
                Return False
            End If
        Else
            ' Accepts the window only when it overlaps the image by at least one cell.
            If minx <= inphdr.ncols - 1 And maxx >= 0 And miny <= inphdr.nrows - 1 And maxy >= 0 Then
                ReDim outarray(newhdr.ncols - 1, newhdr.nrows - 1)
                For i = 0 To outarray.GetUpperBound(0)
                    For j = 0 To outarray.GetUpperBound(1)
                        ' The Byte fill value widens to Short.
                        outarray(i, j) = SpatialGapFillValue
                    Next
                Next
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    Dim i, j As Integer
                    For i = miny To maxy
                        For j = minx To maxx
                            ' Only cells inside both the output and the input are copied, so raw
                            ' negative indices leave the fill value in place.
                            If (j - minx >= 0 And j - minx <= outarray.GetUpperBound(0) And j <= inparray.GetUpperBound(0) And j >= 0) AndAlso (i - miny >= 0 And i - miny <= outarray.GetUpperBound(1) And i <= inparray.GetUpperBound(1) And i >= 0) Then
                                outarray(j - minx, i - miny) = inparray(j, i)
                            End If
                        Next
                    Next
                Else
                    For x2 = 0 To outarray.GetUpperBound(0)
                        For y2 = 0 To outarray.GetUpperBound(1)
                            Projection.xy2ll(x2, y2, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, lat, lon)
                            Projection.ll2xy(lat, lon, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, x1, y1)
                            If x1 >= 0 AndAlso x1 <= inparray.GetUpperBound(0) AndAlso y1 >= 0 AndAlso y1 <= inparray.GetUpperBound(1) Then
                                ' Nearest mapped cell only; ResampleMethod is not consulted in
                                ' this branch.
                                outarray(x2, y2) = inparray(x1, y1)
                            End If
                        Next
                    Next
                End If
                Return True
            Else
                ErrorMsg &= "New window coordinates completely exclude the current image. Please specify different coords or a different image" & vbCrLf
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Two-dimensional Integer version, indexed (column, row) like the other 2-D overloads.
    ''' </summary>
    Public Shared Function ReadSubWindowGeoCoords(ByVal inparray(,) As Integer, ByVal inphdr As gisTypes.BilHeader, ByRef outarray(,) As Integer, ByVal newhdr As gisTypes.BilHeader, ByRef ErrorMsg As String, Optional ByVal CorrectSpatialOverflow As Boolean = True, Optional ByVal FillSpatialGaps As Boolean = True, Optional ByVal SpatialGapFillValue As Byte = 255, Optional ByVal minlon As Double = -9999, Optional ByVal minlat As Double = -9999, Optional ByVal maxlon As Double = -9999, Optional ByVal maxlat As Double = -9999) As Boolean
        ErrorMsg = ""
        If FillSpatialGaps = True Then CorrectSpatialOverflow = False
        Dim minx As Integer, miny As Integer, maxx As Integer, maxy As Integer
        ' Indices come back unclamped when gaps are filled, clamped otherwise if requested.
        CalcNewWindowCoordsOnly(inphdr, CorrectSpatialOverflow, minlon, maxlon, minlat, maxlat, minx, miny, maxx, maxy, newhdr)
        Dim lat, lon As Double
        Dim x1, y1 As Integer

        If FillSpatialGaps = False Then
            If minx >= 0 And miny >= 0 And maxx <= (inphdr.ncols - 1) And maxy <= (inphdr.nrows - 1) Then
                ' Dimension 0 holds newhdr.ncols columns and dimension 1 holds newhdr.nrows rows.
                ReDim outarray(newhdr.ncols - 1, newhdr.nrows - 1)
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    Dim i, j, rc As Integer
                    For i = miny To maxy
                        rc = i * inphdr.ncols
                        For j = minx To maxx
                            ' Integer cells are copied unchanged.
                            outarray(j - minx, i - miny) = inparray(j, i)
                        Next
                    Next
                Else
                    For x2 = 0 To outarray.GetUpperBound(0)
                        For y2 = 0 To outarray.GetUpperBound(1)
                            ' Maps output (x2, y2) to coordinates on newhdr's grid, then to an
                            ' input cell.
                            Projection.xy2ll(x2, y2, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, lat, lon)
                            Projection.ll2xy(lat, lon, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, x1, y1)
                            If x1 >= 0 AndAlso x1 <= inparray.GetUpperBound(0) AndAlso y1 >= 0 AndAlso y1 <= inparray.GetUpperBound(1) Then
                                outarray(x2, y2) = inparray(x1, y1)
                            End If
                        Next
                    Next
                End If
                Return True
            Else
                ErrorMsg &= "New window coordinates are outside the limits of the current image. Please specify different coords" & vbCrLf
                If minx < 0 Then ErrorMsg &= "Min longitude specified (" & Math.Round(minlon, 5) & ") is smaller than image's (" & Math.Round(inphdr.ulxmap, 5) & ")" & vbCrLf
                If miny < 0 Then ErrorMsg &= "Min latitude specified (" & Math.Round(minlat, 5) & ") is smaller than image's (" & Math.Round(inphdr.ulymap + (inphdr.nrows - 1) * inphdr.ydim, 5) & ")" & vbCrLf
                If maxx >= inphdr.ncols Then ErrorMsg &= "Max longitude specified (" & Math.Round(maxlon, 5) & ") is larger than image's (" & Math.Round(inphdr.ulxmap + (inphdr.ncols - 1) * inphdr.xdim, 5) & ")" & vbCrLf
                If maxy >= inphdr.nrows Then ErrorMsg &= "Max latitude specified (" & Math.Round(maxlat, 5) & ") is larger than image's (" & Math.Round(inphdr.ulymap, 5) & ")" & vbCrLf
                Return False
            End If
        Else
            ' Accepts the window only when it overlaps the image by at least one cell.
            If minx <= inphdr.ncols - 1 And maxx >= 0 And miny <= inphdr.nrows - 1 And maxy >= 0 Then
                ' The window overlaps the image here, so the output is allocated and prefilled.
                ReDim outarray(newhdr.ncols - 1, newhdr.nrows - 1)
                For i = 0 To outarray.GetUpperBound(0)
                    For j = 0 To outarray.GetUpperBound(1)
                        ' The Byte fill value widens to Integer.
                        outarray(i, j) = SpatialGapFillValue
                    Next
                Next
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    Dim i, j As Integer
                    For i = miny To maxy
                        For j = minx To maxx
                            ' Out-of-range columns and rows on either side are skipped.
                            If (j - minx >= 0 And j - minx <= outarray.GetUpperBound(0) And j <= inparray.GetUpperBound(0) And j >= 0) AndAlso (i - miny >= 0 And i - miny <= outarray.GetUpperBound(1) And i <= inparray.GetUpperBound(1) And i >= 0) Then
                                outarray(j - minx, i - miny) = inparray(j, i)
                            End If
                        Next
                    Next
                Else
                    For x2 = 0 To outarray.GetUpperBound(0)
                        For y2 = 0 To outarray.GetUpperBound(1)
                            Projection.xy2ll(x2, y2, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, lat, lon)
                            Projection.ll2xy(lat, lon, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, x1, y1)
                            If x1 >= 0 AndAlso x1 <= inparray.GetUpperBound(0) AndAlso y1 >= 0 AndAlso y1 <= inparray.GetUpperBound(1) Then
                                outarray(x2, y2) = inparray(x1, y1)
                            End If
                        Next
                    Next
                End If
                Return True
            Else
                ' No overlap: nothing is allocated and False is returned.
                ErrorMsg &= "New window coordinates completely exclude the current image. Please specify different coords or a different image" & vbCrLf
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Two-dimensional Single version of the same flow.
    ''' </summary>
    Public Shared Function ReadSubWindowGeoCoords(ByVal inparray(,) As Single, ByVal inphdr As gisTypes.BilHeader, ByRef outarray(,) As Single, ByVal newhdr As gisTypes.BilHeader, ByRef ErrorMsg As String, Optional ByVal CorrectSpatialOverflow As Boolean = True, Optional ByVal FillSpatialGaps As Boolean = True, Optional ByVal SpatialGapFillValue As Byte = 255, Optional ByVal minlon As Double = -9999, Optional ByVal minlat As Double = -9999, Optional ByVal maxlon As Double = -9999, Optional ByVal maxlat As Double = -9999) As Boolean
        ErrorMsg = ""
        ' Gap filling forces raw indices here as well.
        If FillSpatialGaps = True Then CorrectSpatialOverflow = False
        Dim minx As Integer, miny As Integer, maxx As Integer, maxy As Integer
        CalcNewWindowCoordsOnly(inphdr, CorrectSpatialOverflow, minlon, maxlon, minlat, maxlat, minx, miny, maxx, maxy, newhdr)
        Dim lat, lon As Double
        Dim x1, y1 As Integer

        If FillSpatialGaps = False Then
            If minx >= 0 And miny >= 0 And maxx <= (inphdr.ncols - 1) And maxy <= (inphdr.nrows - 1) Then
                ' Size comes from newhdr, with columns in dimension 0.
                ReDim outarray(newhdr.ncols - 1, newhdr.nrows - 1)
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    Dim i, j, rc As Integer
                    For i = miny To maxy
                        rc = i * inphdr.ncols
                        For j = minx To maxx
                            ' Single cells are copied unchanged.
                            outarray(j - minx, i - miny) = inparray(j, i)
                        Next
                    Next
                Else
                    For x2 = 0 To outarray.GetUpperBound(0)
                        For y2 = 0 To outarray.GetUpperBound(1)
                            ' Position of output cell (x2, y2), then the input cell under it.
                            Projection.xy2ll(x2, y2, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, lat, lon)
                            Projection.ll2xy(lat, lon, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, x1, y1)
                            If x1 >= 0 AndAlso x1 <= inparray.GetUpperBound(0) AndAlso y1 >= 0 AndAlso y1 <= inparray.GetUpperBound(1) Then
                                outarray(x2, y2) = inparray(x1, y1)
                            End If
                        Next
                    Next
                End If
                Return True
            Else
                ErrorMsg &= "New window coordinates are outside the limits of the current image. Please specify different coords" & vbCrLf
                If minx < 0 Then ErrorMsg &= "Min longitude specified (" & Math.Round(minlon, 5) & ") is smaller than image's (" & Math.Round(inphdr.ulxmap, 5) & ")" & vbCrLf
                If miny < 0 Then ErrorMsg &= "Min latitude specified (" & Math.Round(minlat, 5) & ") is smaller than image's (" & Math.Round(inphdr.ulymap + (inphdr.nrows - 1) * inphdr.ydim, 5) & ")" & vbCrLf
                If maxx >= inphdr.ncols Then ErrorMsg &= "Max longitude specified (" & Math.Round(maxlon, 5) & ") is larger than image's (" & Math.Round(inphdr.ulxmap + (inphdr.ncols - 1) * inphdr.xdim, 5) & ")" & vbCrLf
                If maxy >= inphdr.nrows Then ErrorMsg &= "Max latitude specified (" & Math.Round(maxlat, 5) & ") is larger than image's (" & Math.Round(inphdr.ulymap, 5) & ")" & vbCrLf
                Return False
            End If
        Else
            ' Accepts the window only when it overlaps the image by at least one cell.
            If minx <= inphdr.ncols - 1 And maxx >= 0 And miny <= inphdr.nrows - 1 And maxy >= 0 Then
                ' Allocated only once an overlap is confirmed.
                ReDim outarray(newhdr.ncols - 1, newhdr.nrows - 1)
                For i = 0 To outarray.GetUpperBound(0)
                    For j = 0 To outarray.GetUpperBound(1)
                        ' The Byte fill value becomes a Single.
                        outarray(i, j) = SpatialGapFillValue
                    Next
                Next
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    Dim i, j As Integer
                    For i = miny To maxy
                        For j = minx To maxx
                            ' Guards keep both indices inside both arrays.
                            If (j - minx >= 0 And j - minx <= outarray.GetUpperBound(0) And j <= inparray.GetUpperBound(0) And j >= 0) AndAlso (i - miny >= 0 And i - miny <= outarray.GetUpperBound(1) And i <= inparray.GetUpperBound(1) And i >= 0) Then
                                outarray(j - minx, i - miny) = inparray(j, i)
                            End If
                        Next
                    Next
                Else
                    For x2 = 0 To outarray.GetUpperBound(0)
                        For y2 = 0 To outarray.GetUpperBound(1)
                            Projection.xy2ll(x2, y2, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, lat, lon)
                            Projection.ll2xy(lat, lon, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, x1, y1)
                            If x1 >= 0 AndAlso x1 <= inparray.GetUpperBound(0) AndAlso y1 >= 0 AndAlso y1 <= inparray.GetUpperBound(1) Then
                                outarray(x2, y2) = inparray(x1, y1)
                            End If
                        Next
                    Next
                End If
                Return True
            Else
                ' Same no-overlap message as the other overloads.
                ErrorMsg &= "New window coordinates completely exclude the current image. Please specify different coords or a different image" & vbCrLf
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Two-dimensional Long version of the same flow.
    ''' </summary>
    Public Shared Function ReadSubWindowGeoCoords(ByVal inparray(,) As Long, ByVal inphdr As gisTypes.BilHeader, ByRef outarray(,) As Long, ByVal newhdr As gisTypes.BilHeader, ByRef ErrorMsg As String, Optional ByVal CorrectSpatialOverflow As Boolean = True, Optional ByVal FillSpatialGaps As Boolean = True, Optional ByVal SpatialGapFillValue As Byte = 255, Optional ByVal minlon As Double = -9999, Optional ByVal minlat As Double = -9999, Optional ByVal maxlon As Double = -9999, Optional ByVal maxlat As Double = -9999) As Boolean
        ErrorMsg = ""
        ' The clamp is dropped when gaps are filled.
        If FillSpatialGaps = True Then CorrectSpatialOverflow = False
        Dim minx As Integer, miny As Integer, maxx As Integer, maxy As Integer
        CalcNewWindowCoordsOnly(inphdr, CorrectSpatialOverflow, minlon, maxlon, minlat, maxlat, minx, miny, maxx, maxy, newhdr)
        Dim lat, lon As Double
        Dim x1, y1 As Integer

        If FillSpatialGaps = False Then
            If minx >= 0 And miny >= 0 And maxx <= (inphdr.ncols - 1) And maxy <= (inphdr.nrows - 1) Then
                ' Output sized from newhdr, columns first.
                ReDim outarray(newhdr.ncols - 1, newhdr.nrows - 1)
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    Dim i, j, rc As Integer
                    For i = miny To maxy
                        rc = i * inphdr.ncols
                        For j = minx To maxx
                            ' Long cells are copied unchanged.
                            outarray(j - minx, i - miny) = inparray(j, i)
                        Next
                    Next
                Else
                    For x2 = 0 To outarray.GetUpperBound(0)
                        For y2 = 0 To outarray.GetUpperBound(1)
                            ' Each output cell is mapped through coordinates to an input cell.
                            Projection.xy2ll(x2, y2, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, lat, lon)
                            Projection.ll2xy(lat, lon, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, x1, y1)
                            If x1 >= 0 AndAlso x1 <= inparray.GetUpperBound(0) AndAlso y1 >= 0 AndAlso y1 <= inparray.GetUpperBound(1) Then
                                outarray(x2, y2) = inparray(x1, y1)
                            End If
                        Next
                    Next
                End If
                Return True
            Else
                ErrorMsg &= "New window coordinates are outside the limits of the current image. Please specify different coords" & vbCrLf
                If minx < 0 Then ErrorMsg &= "Min longitude specified (" & Math.Round(minlon, 5) & ") is smaller than image's (" & Math.Round(inphdr.ulxmap, 5) & ")" & vbCrLf
                If miny < 0 Then ErrorMsg &= "Min latitude specified (" & Math.Round(minlat, 5) & ") is smaller than image's (" & Math.Round(inphdr.ulymap + (inphdr.nrows - 1) * inphdr.ydim, 5) & ")" & vbCrLf
                If maxx >= inphdr.ncols Then ErrorMsg &= "Max longitude specified (" & Math.Round(maxlon, 5) & ") is larger than image's (" & Math.Round(inphdr.ulxmap + (inphdr.ncols - 1) * inphdr.xdim, 5) & ")" & vbCrLf
                If maxy >= inphdr.nrows Then ErrorMsg &= "Max latitude specified (" & Math.Round(maxlat, 5) & ") is larger than image's (" & Math.Round(inphdr.ulymap, 5) & ")" & vbCrLf
                Return False
            End If
        Else
            ' Accepts the window only when it overlaps the image by at least one cell.
            If minx <= inphdr.ncols - 1 And maxx >= 0 And miny <= inphdr.nrows - 1 And maxy >= 0 Then
                ' Prefilled output for the gap-filling copy.
                ReDim outarray(newhdr.ncols - 1, newhdr.nrows - 1)
                For i = 0 To outarray.GetUpperBound(0)
                    For j = 0 To outarray.GetUpperBound(1)
                        ' The Byte fill value widens to Long.
                        outarray(i, j) = SpatialGapFillValue
                    Next
                Next
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    Dim i, j As Integer
                    For i = miny To maxy
                        For j = minx To maxx
                            ' Copies only where the raw indices fall inside both arrays.
                            If (j - minx >= 0 And j - minx <= outarray.GetUpperBound(0) And j <= inparray.GetUpperBound(0) And j >= 0) AndAlso (i - miny >= 0 And i - miny <= outarray.GetUpperBound(1) And i <= inparray.GetUpperBound(1) And i >= 0) Then
                                outarray(j - minx, i - miny) = inparray(j, i)
                            End If
                        Next
                    Next
                Else
                    For x2 = 0 To outarray.GetUpperBound(0)
                        For y2 = 0 To outarray.GetUpperBound(1)
                            Projection.xy2ll(x2, y2, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, lat, lon)
                            Projection.ll2xy(lat, lon, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, x1, y1)
                            If x1 >= 0 AndAlso x1 <= inparray.GetUpperBound(0) AndAlso y1 >= 0 AndAlso y1 <= inparray.GetUpperBound(1) Then
                                outarray(x2, y2) = inparray(x1, y1)
                            End If
                        Next
                    Next
                End If
                Return True
            Else
                ' No cell of the window overlaps the image.
                ErrorMsg &= "New window coordinates completely exclude the current image. Please specify different coords or a different image" & vbCrLf
                Return False
            End If
        End If
    End Function
    ''' <summary>
    ''' Two-dimensional version for Array elements; like the flat Array overload, it copies element
    ''' references.
    ''' </summary>
    Public Shared Function ReadSubWindowGeoCoords(ByVal inparray(,) As Array, ByVal inphdr As gisTypes.BilHeader, ByRef outarray(,) As Array, ByVal newhdr As gisTypes.BilHeader, ByRef ErrorMsg As String, Optional ByVal CorrectSpatialOverflow As Boolean = True, Optional ByVal FillSpatialGaps As Boolean = True, Optional ByVal SpatialGapFillValue As Byte = 255, Optional ByVal minlon As Double = -9999, Optional ByVal minlat As Double = -9999, Optional ByVal maxlon As Double = -9999, Optional ByVal maxlat As Double = -9999) As Boolean
        Dim inparray_short() As Short
        Dim convertstart As System.Converter(Of Short, Array)
        If Not IsNothing(inparray_short) Then System.Array.ConvertAll(inparray_short, convertstart)
        ErrorMsg = ""
        ' Gap filling turns the clamp off so offsets stay raw.
        If FillSpatialGaps = True Then CorrectSpatialOverflow = False
        Dim minx As Integer, miny As Integer, maxx As Integer, maxy As Integer
        CalcNewWindowCoordsOnly(inphdr, CorrectSpatialOverflow, minlon, maxlon, minlat, maxlat, minx, miny, maxx, maxy, newhdr)
        Dim lat, lon As Double
        Dim x1, y1 As Integer

        If FillSpatialGaps = False Then
            If minx >= 0 And miny >= 0 And maxx <= (inphdr.ncols - 1) And maxy <= (inphdr.nrows - 1) Then
                ' New elements start as Nothing.
                ReDim outarray(newhdr.ncols - 1, newhdr.nrows - 1)
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    Dim i, j, rc As Integer
                    For i = miny To maxy
                        rc = i * inphdr.ncols
                        For j = minx To maxx
                            ' Copies the inner Array reference from (j, i) to (j - minx, i -
                            ' miny).
                            outarray(j - minx, i - miny) = inparray(j, i)
                        Next
                    Next
                Else
                    ' Cells mapped off the input stay Nothing.
                    For x2 = 0 To outarray.GetUpperBound(0)
                        For y2 = 0 To outarray.GetUpperBound(1)
                            Projection.xy2ll(x2, y2, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, lat, lon)
                            Projection.ll2xy(lat, lon, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, x1, y1)
                            If x1 >= 0 AndAlso x1 <= inparray.GetUpperBound(0) AndAlso y1 >= 0 AndAlso y1 <= inparray.GetUpperBound(1) Then
                                outarray(x2, y2) = inparray(x1, y1)
                            End If
                        Next
                    Next
                End If
                Return True
            Else
                ErrorMsg &= "New window coordinates are outside the limits of the current image. Please specify different coords" & vbCrLf
                If minx < 0 Then ErrorMsg &= "Min longitude specified (" & Math.Round(minlon, 5) & ") is smaller than image's (" & Math.Round(inphdr.ulxmap, 5) & ")" & vbCrLf
                If miny < 0 Then ErrorMsg &= "Min latitude specified (" & Math.Round(minlat, 5) & ") is smaller than image's (" & Math.Round(inphdr.ulymap + (inphdr.nrows - 1) * inphdr.ydim, 5) & ")" & vbCrLf
                If maxx >= inphdr.ncols Then ErrorMsg &= "Max longitude specified (" & Math.Round(maxlon, 5) & ") is larger than image's (" & Math.Round(inphdr.ulxmap + (inphdr.ncols - 1) * inphdr.xdim, 5) & ")" & vbCrLf
                If maxy >= inphdr.nrows Then ErrorMsg &= "Max latitude specified (" & Math.Round(maxlat, 5) & ") is larger than image's (" & Math.Round(inphdr.ulymap, 5) & ")" & vbCrLf
                Return False
            End If
        Else
            ' Accepts the window only when it overlaps the image by at least one cell.
            If minx <= inphdr.ncols - 1 And maxx >= 0 And miny <= inphdr.nrows - 1 And maxy >= 0 Then
                ' Allocated once an overlap is confirmed.
                ReDim outarray(newhdr.ncols - 1, newhdr.nrows - 1)
                For i = 0 To outarray.GetUpperBound(0)
                    For j = 0 To outarray.GetUpperBound(1)
                        outarray.SetValue(SpatialGapFillValue, i, j)
                    Next
                Next
                If inphdr.xdim = newhdr.xdim And inphdr.ydim = newhdr.ydim Then
                    Dim i, j As Integer
                    For i = miny To maxy
                        For j = minx To maxx
                            If (j - minx >= 0 And j - minx <= outarray.GetUpperBound(0) And j <= inparray.GetUpperBound(0) And j >= 0) AndAlso (i - miny >= 0 And i - miny <= outarray.GetUpperBound(1) And i <= inparray.GetUpperBound(1) And i >= 0) Then
                                ' In-range cells get the input element's reference.
                                outarray(j - minx, i - miny) = inparray(j, i)
                            End If
                        Next
                    Next
                Else
                    For x2 = 0 To outarray.GetUpperBound(0)
                        For y2 = 0 To outarray.GetUpperBound(1)
                            Projection.xy2ll(x2, y2, newhdr.ulxmap, newhdr.ulymap, newhdr.xdim, newhdr.ydim, lat, lon)
                            Projection.ll2xy(lat, lon, inphdr.ulxmap, inphdr.ulymap, inphdr.xdim, inphdr.ydim, x1, y1)
                            If x1 >= 0 AndAlso x1 <= inparray.GetUpperBound(0) AndAlso y1 >= 0 AndAlso y1 <= inparray.GetUpperBound(1) Then
                                outarray(x2, y2) = inparray(x1, y1)
                            End If
                        Next
                    Next
                End If
                Return True
            Else
                ' No overlap: outarray stays as passed.
                ErrorMsg &= "New window coordinates completely exclude the current image. Please specify different coords or a different image" & vbCrLf
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Reads a subwindow identified by window criteria and returns it in the byte array numOutarray
    ''' </summary>
    ''' <param name="inpfilename">Input bil image filename</param>
    ''' <param name="outarray">Output array</param>
    ''' <param name="Resample">If set on, then the output array will be resampled based on the newhdr specified. If new pixels cover more/less than 1 old pixels, then the average value over that area is computed.</param>
    ''' <param name="newhdr">Output bil header of the output array</param>
    ''' <param name="CorrectSpatialOverflow">Set to true to return partial results if no data are available for some or all the grid defined.</param>
    ''' <param name="minlon">Window minimum longitude</param>
    ''' <param name="minlat">Window minimum latitude</param>
    ''' <param name="maxlon">Window maximum longitude</param>
    ''' <param name="maxlat">Window maximum latitude</param>
    ''' <remarks>If the input data are not resampled then the output is correct. If the output is resampled (and sometimes even if it is not) then the latitudinal/longitudinal dimensions of the output array dimensions need to be used to ensure that no rounding errors will result in erroneous statistics (e.g. unintentional average)</remarks>
    ''' <remarks>Also this should use the lat lon values instead of the min, max values calculated, and not allow fuzzy parameters</remarks>
    Public Shared Sub ReadSubWindowGeoCoords_old(ByVal inpfilename As String, ByRef outarray() As Byte, ByVal Resample As Boolean, ByRef newhdr As gisTypes.BilHeader, Optional ByVal CorrectSpatialOverflow As Boolean = True, Optional ByVal minlon As Double = -9999, Optional ByVal minlat As Double = -9999, Optional ByVal maxlon As Double = -9999, Optional ByVal maxlat As Double = -9999, Optional ByVal missingvaluefrom As Integer = -9999, Optional ByVal missingvalueto As Integer = -9999, Optional ByVal missingvalueout As Integer = -9999)
        ' Reads the whole file as Single values and returns a window, either at source resolution
        ' (Resample False) or regridded onto newhdr, the caller's target grid (Resample True).
        ' newhdr itself is left as passed; the source-resolution window header goes to the local
        ' newhdr4calc.
        Dim minx As Integer, maxx As Integer, miny As Integer, maxy As Integer, fullhdr As gisTypes.BilHeader
        Dim fullimg() As Single
        Dim rc As Integer
        ' Copy of the caller's target grid. CalcNewWindowCoords then overwrites it with the source
        ' window's header, so from here on it carries the source cell size.
        Dim newhdr4calc As gisTypes.BilHeader = newhdr
        ' A second header read kept apart from fullhdr, whose nbits is changed below. This one,
        ' from the bil reader only, drives the regridding.
        Dim fullhdr2 As gisTypes.BilHeader = MapIO.ReadBil_HeaderFile(inpfilename)
        ' The bounds below are the caller's own values. CalcNewWindowCoords takes them ByVal, so
        ' its -9999 substitutions stay inside it.
        CalcNewWindowCoords(inpfilename, CorrectSpatialOverflow, minlon, maxlon, minlat, maxlat, minx, miny, maxx, maxy, fullhdr, newhdr4calc)
        fullhdr.nbits = 33 'Set float to account for nodata values
        'Sanity
        If minx >= 0 And miny >= 0 And maxx <= (fullhdr.ncols - 1) And maxy <= (fullhdr.nrows - 1) Then
            ' The whole image is read as Singles, whatever its stored type, row by row.
            MapIO.ReadAnyBilImageTo1D_FloatArray(inpfilename, fullimg)
            Console.WriteLine("Byte image " & inpfilename & " read")
            If Resample = False Then
                ReDim outarray(newhdr4calc.ncols * newhdr4calc.nrows - 1)
                For i = miny To maxy
                    rc = i * fullhdr.ncols
                    For j = minx To maxx
                        ' Each Single is converted to Byte as CByte would: rounded to nearest with
                        ' halves to even, and OverflowException outside 0..255.
                        outarray((i - miny) * newhdr4calc.ncols + (j - minx)) = fullimg(rc + j)
                    Next
                Next
            Else
                ' First sized to the whole target grid. It is resized below once the target window
                ' is known, or left at this size, all zeros, if the window turns out empty.
                ReDim outarray(newhdr.ncols * newhdr.nrows - 1)
                Dim minx2, maxx2, miny2, maxy2 As Integer
                Dim minlon2 As Double = minlon
                ' Target-grid column of minlon, rounded. A bound west of the grid becomes column
                ' 0, and minlon2 moves to the grid's origin so the span below is measured from
                ' there.
                minx2 = (minlon - newhdr.ulxmap) / newhdr.xdim
                If minx2 < 0 Then
                    minx2 = 0
                    minlon2 = newhdr.ulxmap
                End If
                Dim newMinxDbl As Double
                ' Example: target ulxmap 0, xdim 0.5, minlon 1 and maxlon 3 give minx2 2 and maxx2
                ' 2 + 4 = 6. Only a value above ncols is capped to ncols - 1.
                maxx2 = (minx2 + (maxlon - minlon2) / newhdr.xdim)
                If maxx2 > newhdr.ncols Then
                    maxx2 = newhdr.ncols - 1
                    newMinxDbl = maxx2 * newhdr.xdim
                End If
                Dim newMaxyDbl As Double
                ' Rows are counted from the target origin: ulymap 10, ydim 0.5 and minlat 7 give
                ' maxy2 6, and maxlat 9 then gives miny2 6 - 4 = 2.
                maxy2 = (newhdr.ulymap - minlat) / newhdr.ydim
                If maxy2 > newhdr.nrows Then
                    maxy2 = newhdr.nrows - 1
                    newMaxyDbl = maxy2 * newhdr.ydim
                End If
                miny2 = (maxy2 - (maxlat - minlat) / newhdr.ydim)
                If miny2 < 0 Then miny2 = 0
                ' An inverted range means no target cell is covered; the method returns with
                ' outarray as sized above.
                If maxy2 < miny2 Or maxx2 < minx2 Then
                    Console.WriteLine("New window coordinates are outside the limits of the current image. Please specify different coords")
                    Return
                Else
                    ' Resized to the window's rows times columns; when the window covers the whole
                    ' target grid this equals the size set above.
                    ReDim outarray((maxy2 - miny2 + 1) * (maxx2 - minx2 + 1) - 1)
                    Dim lon2, lat1, lat2 As Double
                    Dim lon1, aggregRes As Integer
                    Dim aggregRes2 As Integer
                    'Img window aggreg 'ratio'
                    aggregRes = newhdr.xdim / newhdr4calc.xdim
                    aggregRes2 = Math.Ceiling(aggregRes / 2)
                    Dim lat2x, lon2x, lon2xMin, lat2xMin As Object
                    Dim lat1j As Integer
                    Dim n As Integer
                    Dim avgVal As Double
                    For i = miny2 To maxy2
                        ' Centre latitude of target row i, and lat1j, the source row holding it.
                        ' For target ulymap 10, ydim 0.5 and row 0 this gives 9.75; with a source
                        ' at ulymap 10, ydim 0.1, lat1j is floor(2.5) = 2.
                        lat1 = newhdr.ulymap - i * newhdr.ydim - 0.5 * newhdr.ydim
                        lat1j = Math.Floor((fullhdr2.ulymap - lat1) / fullhdr2.ydim)
                        ' The accepted band runs from lat1 - ydim / 2 to lat1 + ydim / 2, and
                        ' lon2xMin..lon2x below spans xdim, the target cell's edges.
                        lat2xMin = lat1 + newhdr.ydim / 2
                        lat2x = lat1 - newhdr.ydim / 2
                        rc = i * fullhdr.ncols
                        For j = minx2 To maxx2
                            ' Centre longitude of target column j. lon2 is reused below for source
                            ' centres, but the band edges are taken from it first.
                            lon2 = newhdr.ulxmap + j * newhdr.xdim + 0.5 * newhdr.xdim
                            If lon2 = -91.25 And lat1 = 14.75 Then
                                j = j
                            End If
                            ' Source column holding that centre, by floor: 0.25 over 0.1 gives 2.
                            lon1 = Math.Floor((lon2 - fullhdr2.ulxmap) / fullhdr2.xdim)
                            lon2xMin = lon2 - newhdr.xdim / 2
                            lon2x = lon2 + newhdr.xdim / 2
                            avgVal = 0
                            n = 0
                            ' Averaging runs only when more than two source cells fit across a
                            ' target cell. At ratios 1 and 2, the target takes the single source
                            ' cell under its centre.
                            If aggregRes > 2 Then
                                ' Scans aggregRes2 rows on either side of lat1j and keeps rows
                                ' whose centre, rounded to 5 decimals, lies inside the target
                                ' band. In the example, rows -1..5 are scanned: row -1 fails k >=
                                ' 0, rows 0..4 (centres 9.95..9.55) pass, and row 5 (9.45) is
                                ' outside.
                                For k = lat1j - aggregRes2 To lat1j + aggregRes2
                                    lat2 = Math.Round(fullhdr2.ulymap - (k + 0.5) * fullhdr2.ydim, 5)
                                    If lat2 <= lat2xMin And lat2 >= lat2x And k >= 0 And k < fullhdr2.nrows Then
                                        ' Columns are chosen the same way, which gives 5 by 5 = 25
                                        ' source cells per target cell in the example.
                                        For l = lon1 - aggregRes2 To lon1 + aggregRes2
                                            lon2 = Math.Round(fullhdr2.ulxmap + (l + 0.5) * fullhdr2.xdim, 5)
                                            If lon2 >= lon2xMin And lon2 <= lon2x And l >= 0 And l < fullhdr2.ncols Then
                                                ' Values between missingvaluefrom and
                                                ' missingvalueto, inclusive, are left out of the
                                                ' mean. With both at -9999, only -9999 itself is
                                                ' skipped.
                                                If Not (fullimg(k * fullhdr2.ncols + l) >= missingvaluefrom And fullimg(k * fullhdr2.ncols + l) <= missingvalueto) Then
                                                    avgVal += fullimg(k * fullhdr2.ncols + l)
                                                    n += 1
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                                If n > 0 Then
                                    ' The mean is converted to Byte by rounding. The index uses
                                    ' newhdr.ncols as the row stride.
                                    outarray((i - miny2) * newhdr.ncols + (j - minx2)) = avgVal / n
                                Else
                                    ' missingvalueout is an Integer; the -9999 default is outside
                                    ' the Byte range, so storing it raises OverflowException.
                                    outarray((i - miny2) * newhdr.ncols + (j - minx2)) = missingvalueout
                                End If
                            Else
                                ' Nearest source cell. A centre off the source grid leaves the
                                ' cell at 0 from ReDim.
                                If lat1j >= 0 And lat1j < fullhdr2.nrows And lon1 >= 0 And lon1 < fullhdr2.ncols Then
                                    outarray((i - miny2) * newhdr.ncols + (j - minx2)) = fullimg(lat1j * fullhdr2.ncols + lon1)
                                End If
                            End If
                        Next
                    Next
                End If
            End If
        Else
            ' Only the source-index test leads here; in Resample mode the target window is not
            ' checked against it.
            Console.WriteLine("New window coordinates are outside the limits of the current image. Please specify different coords")
            If minx <= 0 Then Console.WriteLine("Min longitude specified (" & minlon & ") is smaller than image's (" & fullhdr.ulxmap & ")")
            If miny <= 0 Then Console.WriteLine("Min latitude specified (" & minlat & ") is smaller than image's (" & fullhdr.ulymap + fullhdr.nrows * fullhdr.ydim & ")")
            If maxx >= fullhdr.ncols Then Console.WriteLine("Max longitude specified (" & maxlon & ") is larger than image's (" & fullhdr.ulxmap + fullhdr.ncols * fullhdr.xdim & ")")
            If maxy >= fullhdr.nrows Then Console.WriteLine("Max latitude specified (" & maxlat & ") is larger than image's (" & fullhdr.ulymap & ")")
        End If
    End Sub

    ''' <summary>
    ''' Reads a subwindow identified by window criteria and returns it in the integer array numOutarray
    ''' </summary>
    ''' <param name="inpfilename">Input bil image filename</param>
    ''' <param name="outarray">Output array</param>
    ''' <param name="Resample">If set on, then the output array will be resampled based on the newhdr specified. If new pixels cover more/less than 1 old pixels, then the average value over that area is computed.</param>
    ''' <param name="newhdr">Output bil header of the output array</param>
    ''' <param name="CorrectSpatialOverflow">Set to true to return partial results if no data are available for some or all the grid defined.</param>
    ''' <param name="minlon">Window minimum longitude</param>
    ''' <param name="minlat">Window minimum latitude</param>
    ''' <param name="maxlon">Window maximum longitude</param>
    ''' <param name="maxlat">Window maximum latitude</param>
    ''' <remarks>If the input data are not resampled then the output is correct. If the output is resampled (and sometimes even if it is not) then the latitudinal/longitudinal dimensions of the output array dimensions need to be used to ensure that no rounding errors will result in erroneous statistics (e.g. unintentional average)</remarks>
    ''' <remarks>Also this should use the lat lon values instead of the min, max values calculated, and not allow fuzzy parameters</remarks>
    Public Shared Sub ReadSubWindowGeoCoords(ByVal inpfilename As String, ByRef outarray() As Integer, ByVal Resample As Boolean, ByRef newhdr As gisTypes.BilHeader, Optional ByVal CorrectSpatialOverflow As Boolean = True, Optional ByVal minlon As Double = -9999, Optional ByVal minlat As Double = -9999, Optional ByVal maxlon As Double = -9999, Optional ByVal maxlat As Double = -9999, Optional ByVal missingvaluefrom As Integer = -9999, Optional ByVal missingvalueto As Integer = -9999, Optional ByVal missingvalueout As Integer = -9999)
        ' Integer-output form of the regridding reader. Unlike the Byte form above, fullhdr2 comes
        ' from ReadBilOrFloat_Headerfile, and a target cell whose centre is off the source gets
        ' missingvaluefrom.
        Dim minx As Integer, maxx As Integer, miny As Integer, maxy As Integer, fullhdr As gisTypes.BilHeader
        Dim fullimg() As Single
        Dim rc As Integer
        Dim newhdr4calc As gisTypes.BilHeader = newhdr
        Dim fullhdr2 As gisTypes.BilHeader = MapIO.ReadBilOrFloat_Headerfile(inpfilename)
        ' Fills fullhdr and the source-resolution window in newhdr4calc; the caller's newhdr is
        ' untouched.
        CalcNewWindowCoords(inpfilename, CorrectSpatialOverflow, minlon, maxlon, minlat, maxlat, minx, miny, maxx, maxy, fullhdr, newhdr4calc)
        fullhdr.nbits = 33 'Set float to account for nodata values
        'Sanity
        If minx >= 0 And miny >= 0 And maxx <= (fullhdr.ncols - 1) And maxy <= (fullhdr.nrows - 1) Then
            ' The Single buffer lets the missing-value range be tested the same way for any stored
            ' type.
            MapIO.ReadAnyBilImageTo1D_FloatArray(inpfilename, fullimg)
            Console.WriteLine("Byte image " & inpfilename & " read")
            If Resample = False Then
                ReDim outarray(newhdr4calc.ncols * newhdr4calc.nrows - 1)
                For i = miny To maxy
                    rc = i * fullhdr.ncols
                    For j = minx To maxx
                        ' Singles convert to Integer by rounding to nearest with halves to even.
                        outarray((i - miny) * newhdr4calc.ncols + (j - minx)) = fullimg(rc + j)
                    Next
                Next
            Else
                ReDim outarray(newhdr.ncols * newhdr.nrows - 1)
                Dim minx2, maxx2, miny2, maxy2 As Integer
                Dim minlon2 As Double = minlon
                ' The same target-window arithmetic as the Byte form, on the caller's grid.
                minx2 = (minlon - newhdr.ulxmap) / newhdr.xdim
                If minx2 < 0 Then
                    minx2 = 0
                    minlon2 = newhdr.ulxmap
                End If
                Dim newMinxDbl As Double
                maxx2 = (minx2 + (maxlon - minlon2) / newhdr.xdim)
                If maxx2 > newhdr.ncols Then
                    maxx2 = newhdr.ncols - 1
                    newMinxDbl = maxx2 * newhdr.xdim
                End If
                Dim newMaxyDbl As Double
                maxy2 = (newhdr.ulymap - minlat) / newhdr.ydim
                If maxy2 > newhdr.nrows Then
                    maxy2 = newhdr.nrows - 1
                    newMaxyDbl = maxy2 * newhdr.ydim
                End If
                miny2 = (maxy2 - (maxlat - minlat) / newhdr.ydim)
                If miny2 < 0 Then miny2 = 0
                If maxy2 < miny2 Or maxx2 < minx2 Then
                    Console.WriteLine("New window coordinates are outside the limits of the current image. Please specify different coords")
                    Return
                Else
                    ReDim outarray((maxy2 - miny2 + 1) * (maxx2 - minx2 + 1) - 1)
                    Dim lon2, lat1, lat2 As Double
                    Dim lon1, aggregRes As Integer
                    Dim aggregRes2 As Integer
                    'Img window aggreg 'ratio'
                    aggregRes = newhdr.xdim / newhdr4calc.xdim
                    aggregRes2 = Math.Ceiling(aggregRes / 2)
                    Dim lat2x, lon2x, lon2xMin, lat2xMin As Object
                    Dim lat1j As Integer
                    Dim n As Integer
                    Dim avgVal As Double
                    For i = miny2 To maxy2
                        lat1 = newhdr.ulymap - i * newhdr.ydim - 0.5 * newhdr.ydim
                        ' lat1j uses Math.Floor, not the rounding used for window indices, so a
                        ' centre exactly on a row boundary belongs to the row south of it.
                        lat1j = Math.Floor((fullhdr2.ulymap - lat1) / fullhdr2.ydim)
                        ' These band edges are the target cell's edges.
                        lat2xMin = lat1 + newhdr.ydim / 2
                        lat2x = lat1 - newhdr.ydim / 2
                        rc = i * fullhdr.ncols
                        For j = minx2 To maxx2
                            lon2 = newhdr.ulxmap + j * newhdr.xdim + 0.5 * newhdr.xdim
                            If lon2 = -91.25 And lat1 = 14.75 Then
                                j = j
                            End If
                            lon1 = Math.Floor((lon2 - fullhdr2.ulxmap) / fullhdr2.xdim)
                            lon2xMin = lon2 - newhdr.xdim / 2
                            lon2x = lon2 + newhdr.xdim / 2
                            avgVal = 0
                            n = 0
                            If aggregRes > 2 Then
                                ' Averaging is over the source rows whose centres fall inside the
                                ' target row's band.
                                For k = lat1j - aggregRes2 To lat1j + aggregRes2
                                    lat2 = Math.Round(fullhdr2.ulymap - (k + 0.5) * fullhdr2.ydim, 5)
                                    If lat2 <= lat2xMin And lat2 >= lat2x And k >= 0 And k < fullhdr2.nrows Then
                                        For l = lon1 - aggregRes2 To lon1 + aggregRes2
                                            lon2 = Math.Round(fullhdr2.ulxmap + (l + 0.5) * fullhdr2.xdim, 5)
                                            If lon2 >= lon2xMin And lon2 <= lon2x And l >= 0 And l < fullhdr2.ncols Then
                                                If Not (fullimg(k * fullhdr2.ncols + l) >= missingvaluefrom And fullimg(k * fullhdr2.ncols + l) <= missingvalueto) Then
                                                    avgVal += fullimg(k * fullhdr2.ncols + l)
                                                    n += 1
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                                If n > 0 Then
                                    ' The index uses newhdr.ncols as the row stride, so rows line
                                    ' up with the resized array when the window spans every target
                                    ' column.
                                    outarray((i - miny2) * newhdr.ncols + (j - minx2)) = avgVal / n
                                Else
                                    ' -9999 fits an Integer, so the default marker is stored
                                    ' unchanged.
                                    outarray((i - miny2) * newhdr.ncols + (j - minx2)) = missingvalueout
                                End If
                            Else
                                ' The cell must fall inside the source grid. Otherwise it gets
                                ' missingvaluefrom, not missingvalueout.
                                If lat1j >= 0 And lat1j < fullhdr2.nrows And lon1 >= 0 And lon1 < fullhdr2.ncols Then
                                    outarray((i - miny2) * newhdr.ncols + (j - minx2)) = fullimg(lat1j * fullhdr2.ncols + lon1)
                                Else
                                    outarray((i - miny2) * newhdr.ncols + (j - minx2)) = missingvaluefrom
                                End If
                            End If
                        Next
                    Next
                End If
            End If
        Else
            ' Printed only when the source window itself was out of range.
            Console.WriteLine("New window coordinates are outside the limits of the current image. Please specify different coords")
            If minx <= 0 Then Console.WriteLine("Min longitude specified (" & minlon & ") is smaller than image's (" & fullhdr.ulxmap & ")")
            If miny <= 0 Then Console.WriteLine("Min latitude specified (" & minlat & ") is smaller than image's (" & fullhdr.ulymap + fullhdr.nrows * fullhdr.ydim & ")")
            If maxx >= fullhdr.ncols Then Console.WriteLine("Max longitude specified (" & maxlon & ") is larger than image's (" & fullhdr.ulxmap + fullhdr.ncols * fullhdr.xdim & ")")
            If maxy >= fullhdr.nrows Then Console.WriteLine("Max latitude specified (" & maxlat & ") is larger than image's (" & fullhdr.ulymap & ")")
        End If
    End Sub

    ''' <summary>
    ''' Reads a subwindow identified by window criteria and returns it in the short array numOutarray
    ''' </summary>
    ''' <param name="inpfilename">Input bil image filename</param>
    ''' <param name="outarray">Output array</param>
    ''' <param name="Resample">If set on, then the output array will be resampled based on the newhdr specified. If new pixels cover more/less than 1 old pixels, then the average value over that area is computed.</param>
    ''' <param name="newhdr">Output bil header of the output array</param>
    ''' <param name="CorrectSpatialOverflow">Set to true to return partial results if no data are available for some or all the grid defined.</param>
    ''' <param name="minlon">Window minimum longitude</param>
    ''' <param name="minlat">Window minimum latitude</param>
    ''' <param name="maxlon">Window maximum longitude</param>
    ''' <param name="maxlat">Window maximum latitude</param>
    ''' <remarks>If the input data are not resampled then the output is correct. If the output is resampled (and sometimes even if it is not) then the latitudinal/longitudinal dimensions of the output array dimensions need to be used to ensure that no rounding errors will result in erroneous statistics (e.g. unintentional average)</remarks>
    ''' <remarks>Also this should use the lat lon values instead of the min, max values calculated, and not allow fuzzy parameters</remarks>
    Public Shared Sub ReadSubWindowGeoCoords(ByVal inpfilename As String, ByRef outarray() As Short, ByVal Resample As Boolean, ByRef newhdr As gisTypes.BilHeader, Optional ByVal CorrectSpatialOverflow As Boolean = True, Optional ByVal minlon As Double = -9999, Optional ByVal minlat As Double = -9999, Optional ByVal maxlon As Double = -9999, Optional ByVal maxlat As Double = -9999, Optional ByVal missingvaluefrom As Integer = -9999, Optional ByVal missingvalueto As Integer = -9999, Optional ByVal missingvalueout As Integer = -9999)
        ' Short-output form, identical in flow to the Integer one.
        Dim minx As Integer, maxx As Integer, miny As Integer, maxy As Integer, fullhdr As gisTypes.BilHeader
        Dim fullimg() As Single
        Dim rc As Integer
        Dim newhdr4calc As gisTypes.BilHeader = newhdr
        Dim fullhdr2 As gisTypes.BilHeader = MapIO.ReadBilOrFloat_Headerfile(inpfilename)
        ' The window at source resolution goes to newhdr4calc; newhdr keeps the target grid.
        CalcNewWindowCoords(inpfilename, CorrectSpatialOverflow, minlon, maxlon, minlat, maxlat, minx, miny, maxx, maxy, fullhdr, newhdr4calc)
        fullhdr.nbits = 33 'Set float to account for nodata values
        'Sanity
        If minx >= 0 And miny >= 0 And maxx <= (fullhdr.ncols - 1) And maxy <= (fullhdr.nrows - 1) Then
            MapIO.ReadAnyBilImageTo1D_FloatArray(inpfilename, fullimg)
            Console.WriteLine("Byte image " & inpfilename & " read")
            If Resample = False Then
                ReDim outarray(newhdr4calc.ncols * newhdr4calc.nrows - 1)
                For i = miny To maxy
                    rc = i * fullhdr.ncols
                    For j = minx To maxx
                        ' Singles outside -32768..32767 raise OverflowException when converted to
                        ' Short.
                        outarray((i - miny) * newhdr4calc.ncols + (j - minx)) = fullimg(rc + j)
                    Next
                Next
            Else
                ReDim outarray(newhdr.ncols * newhdr.nrows - 1)
                Dim minx2, maxx2, miny2, maxy2 As Integer
                Dim minlon2 As Double = minlon
                minx2 = (minlon - newhdr.ulxmap) / newhdr.xdim
                If minx2 < 0 Then
                    minx2 = 0
                    minlon2 = newhdr.ulxmap
                End If
                Dim newMinxDbl As Double
                maxx2 = (minx2 + (maxlon - minlon2) / newhdr.xdim)
                If maxx2 > newhdr.ncols Then
                    maxx2 = newhdr.ncols - 1
                    newMinxDbl = maxx2 * newhdr.xdim
                End If
                Dim newMaxyDbl As Double
                ' Target row of the southern bound; capped only when it is above nrows.
                maxy2 = (newhdr.ulymap - minlat) / newhdr.ydim
                If maxy2 > newhdr.nrows Then
                    maxy2 = newhdr.nrows - 1
                    newMaxyDbl = maxy2 * newhdr.ydim
                End If
                miny2 = (maxy2 - (maxlat - minlat) / newhdr.ydim)
                If miny2 < 0 Then miny2 = 0
                If maxy2 < miny2 Or maxx2 < minx2 Then
                    Console.WriteLine("New window coordinates are outside the limits of the current image. Please specify different coords")
                    Return
                Else
                    ReDim outarray((maxy2 - miny2 + 1) * (maxx2 - minx2 + 1) - 1)
                    Dim lon2, lat1, lat2 As Double
                    Dim lon1, aggregRes As Integer
                    Dim aggregRes2 As Integer
                    'Img window aggreg 'ratio'
                    aggregRes = newhdr.xdim / newhdr4calc.xdim
                    ' aggregRes is an Integer, so aggregRes / 2 is a Double division: 4 gives 2
                    ' and 5 gives 2.5, whose Ceiling is 3.
                    aggregRes2 = Math.Ceiling(aggregRes / 2)
                    Dim lat2x, lon2x, lon2xMin, lat2xMin As Object
                    Dim lat1j As Integer
                    Dim n As Integer
                    Dim avgVal As Double
                    For i = miny2 To maxy2
                        lat1 = newhdr.ulymap - i * newhdr.ydim - 0.5 * newhdr.ydim
                        lat1j = Math.Floor((fullhdr2.ulymap - lat1) / fullhdr2.ydim)
                        ' The band edges are the target cell's edges.
                        lat2xMin = lat1 + newhdr.ydim / 2
                        lat2x = lat1 - newhdr.ydim / 2
                        rc = i * fullhdr.ncols
                        For j = minx2 To maxx2
                            lon2 = newhdr.ulxmap + j * newhdr.xdim + 0.5 * newhdr.xdim
                            ' Source column holding the target column's centre.
                            lon1 = Math.Floor((lon2 - fullhdr2.ulxmap) / fullhdr2.xdim)
                            lon2xMin = lon2 - newhdr.xdim / 2
                            lon2x = lon2 + newhdr.xdim / 2
                            avgVal = 0
                            n = 0
                            If aggregRes > 2 Then
                                For k = lat1j - aggregRes2 To lat1j + aggregRes2
                                    lat2 = Math.Round(fullhdr2.ulymap - (k + 0.5) * fullhdr2.ydim, 5)
                                    ' Both band edges are inclusive, so a source centre lying
                                    ' exactly on the line between two target rows counts in both.
                                    If lat2 <= lat2xMin And lat2 >= lat2x And k >= 0 And k < fullhdr2.nrows Then
                                        For l = lon1 - aggregRes2 To lon1 + aggregRes2
                                            lon2 = Math.Round(fullhdr2.ulxmap + (l + 0.5) * fullhdr2.xdim, 5)
                                            If lon2 >= lon2xMin And lon2 <= lon2x And l >= 0 And l < fullhdr2.ncols Then
                                                If Not (fullimg(k * fullhdr2.ncols + l) >= missingvaluefrom And fullimg(k * fullhdr2.ncols + l) <= missingvalueto) Then
                                                    avgVal += fullimg(k * fullhdr2.ncols + l)
                                                    n += 1
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                                If n > 0 Then
                                    ' The Double mean is rounded to the nearest Short.
                                    outarray((i - miny2) * newhdr.ncols + (j - minx2)) = avgVal / n
                                Else
                                    ' -9999 fits a Short, so the default marker is stored as is.
                                    outarray((i - miny2) * newhdr.ncols + (j - minx2)) = missingvalueout
                                End If
                            Else
                                ' A cell outside the source grid gives missingvaluefrom.
                                If lat1j >= 0 And lat1j < fullhdr2.nrows And lon1 >= 0 And lon1 < fullhdr2.ncols Then
                                    outarray((i - miny2) * newhdr.ncols + (j - minx2)) = fullimg(lat1j * fullhdr2.ncols + lon1)
                                Else
                                    outarray((i - miny2) * newhdr.ncols + (j - minx2)) = missingvaluefrom
                                End If
                            End If
                        Next
                    Next
                End If
            End If
        Else
            Console.WriteLine("New window coordinates are outside the limits of the current image. Please specify different coords")
            If minx <= 0 Then Console.WriteLine("Min longitude specified (" & minlon & ") is smaller than image's (" & fullhdr.ulxmap & ")")
            If miny <= 0 Then Console.WriteLine("Min latitude specified (" & minlat & ") is smaller than image's (" & fullhdr.ulymap + fullhdr.nrows * fullhdr.ydim & ")")
            If maxx >= fullhdr.ncols Then Console.WriteLine("Max longitude specified (" & maxlon & ") is larger than image's (" & fullhdr.ulxmap + fullhdr.ncols * fullhdr.xdim & ")")
            If maxy >= fullhdr.nrows Then Console.WriteLine("Max latitude specified (" & maxlat & ") is larger than image's (" & fullhdr.ulymap & ")")
        End If
    End Sub

    ''' <summary>
    ''' Reads a subwindow identified by window criteria and returns it in the output array
    ''' </summary>
    ''' <param name="inpfilename">Input bil image filename</param>
    ''' <param name="outarray">Output array</param>
    ''' <param name="Resample">If set on, then the output array will be resampled based on the newhdr specified. If new pixels cover more/less than 1 old pixels, then the average value over that area is computed.</param>
    ''' <param name="newhdr">Output bil header of the output array</param>
    ''' <param name="CorrectSpatialOverflow">Set to true to return partial results if no data are available for some or all the grid defined.</param>
    ''' <param name="minlon">Window minimum longitude</param>
    ''' <param name="minlat">Window minimum latitude</param>
    ''' <param name="maxlon">Window maximum longitude</param>
    ''' <param name="maxlat">Window maximum latitude</param>
    ''' <remarks>If the input data are not resampled then the output is correct. If the output is resampled (and sometimes even if it is not) then the latitudinal/longitudinal dimensions of the output array dimensions need to be used to ensure that no rounding errors will result in erroneous statistics (e.g. unintentional average)</remarks>
    ''' <remarks>Also this should use the lat lon values instead of the min, max values calculated, and not allow fuzzy parameters</remarks>
    Public Shared Sub ReadSubWindowGeoCoords(ByVal inpfilename As String, ByRef outarray(,) As Byte, ByVal Resample As Boolean, ByRef newhdr As gisTypes.BilHeader, Optional ByVal CorrectSpatialOverflow As Boolean = True, Optional ByVal minlon As Double = -9999, Optional ByVal minlat As Double = -9999, Optional ByVal maxlon As Double = -9999, Optional ByVal maxlat As Double = -9999, Optional ByVal missingvaluefrom As Integer = -9999, Optional ByVal missingvalueto As Integer = -9999, Optional ByVal missingvalueout As Integer = -9999)
        ' Two-dimensional Byte form: the same regridding, but outarray is indexed (column, row),
        ' so no row stride is involved.
        Dim minx As Integer, maxx As Integer, miny As Integer, maxy As Integer, fullhdr As gisTypes.BilHeader
        Dim fullimg() As Single
        Dim rc As Integer
        Dim newhdr4calc As gisTypes.BilHeader = newhdr
        Dim fullhdr2 As gisTypes.BilHeader = MapIO.ReadBilOrFloat_Headerfile(inpfilename)
        ' Window on the source grid; the target grid stays in newhdr.
        CalcNewWindowCoords(inpfilename, CorrectSpatialOverflow, minlon, maxlon, minlat, maxlat, minx, miny, maxx, maxy, fullhdr, newhdr4calc)
        fullhdr.nbits = 33 'Set float to account for nodata values
        'Sanity
        If minx >= 0 And miny >= 0 And maxx <= (fullhdr.ncols - 1) And maxy <= (fullhdr.nrows - 1) Then
            MapIO.ReadAnyBilImageTo1D_FloatArray(inpfilename, fullimg)
            Console.WriteLine("Byte image " & inpfilename & " read")
            If Resample = False Then
                ' Dimension 0 holds the window's columns and dimension 1 its rows.
                ReDim outarray(newhdr4calc.ncols - 1, newhdr4calc.nrows - 1)
                For i = miny To maxy
                    rc = i * fullhdr.ncols
                    For j = minx To maxx
                        ' Single to Byte conversion with rounding, and OverflowException outside
                        ' 0..255.
                        outarray((j - minx), (i - miny)) = fullimg(rc + j)
                    Next
                Next
            Else
                ReDim outarray(newhdr.ncols - 1, newhdr.nrows - 1)
                Dim minx2, maxx2, miny2, maxy2 As Integer
                Dim minlon2 As Double = minlon
                minx2 = (minlon - newhdr.ulxmap) / newhdr.xdim
                If minx2 < 0 Then
                    minx2 = 0
                    minlon2 = newhdr.ulxmap
                End If
                Dim newMinxDbl As Double
                maxx2 = (minx2 + (maxlon - minlon2) / newhdr.xdim)
                If maxx2 > newhdr.ncols Then
                    maxx2 = newhdr.ncols - 1
                    newMinxDbl = maxx2 * newhdr.xdim
                End If
                Dim newMaxyDbl As Double
                maxy2 = (newhdr.ulymap - minlat) / newhdr.ydim
                If maxy2 > newhdr.nrows Then
                    maxy2 = newhdr.nrows - 1
                    newMaxyDbl = maxy2 * newhdr.ydim
                End If
                miny2 = (maxy2 - (maxlat - minlat) / newhdr.ydim)
                If miny2 < 0 Then miny2 = 0
                If maxy2 < miny2 Or maxx2 < minx2 Then
                    Console.WriteLine("New window coordinates are outside the limits of the current image. Please specify different coords")
                    Return
                Else
                    ' Sized to the window's column and row counts directly.
                    ReDim outarray(maxx2 - minx2, maxy2 - miny2)
                    Dim lon2, lat1, lat2 As Double
                    Dim lon1, aggregRes As Integer
                    Dim aggregRes2 As Integer
                    'Img window aggreg 'ratio'
                    aggregRes = newhdr.xdim / newhdr4calc.xdim
                    aggregRes2 = Math.Ceiling(aggregRes / 2)
                    Dim lat2x, lon2x, lon2xMin, lat2xMin As Object
                    Dim lat1j As Integer
                    Dim n As Integer
                    Dim avgVal As Double
                    For i = miny2 To maxy2
                        lat1 = newhdr.ulymap - i * newhdr.ydim - 0.5 * newhdr.ydim
                        lat1j = Math.Floor((fullhdr2.ulymap - lat1) / fullhdr2.ydim)
                        ' The band edges are the target cell's edges.
                        lat2xMin = lat1 + newhdr.ydim / 2
                        lat2x = lat1 - newhdr.ydim / 2
                        rc = i * fullhdr.ncols
                        For j = minx2 To maxx2
                            lon2 = newhdr.ulxmap + j * newhdr.xdim + 0.5 * newhdr.xdim
                            lon1 = Math.Floor((lon2 - fullhdr2.ulxmap) / fullhdr2.xdim)
                            lon2xMin = lon2 - newhdr.xdim / 2
                            lon2x = lon2 + newhdr.xdim / 2
                            avgVal = 0
                            n = 0
                            If aggregRes > 2 Then
                                For k = lat1j - aggregRes2 To lat1j + aggregRes2
                                    lat2 = Math.Round(fullhdr2.ulymap - (k + 0.5) * fullhdr2.ydim, 5)
                                    If lat2 <= lat2xMin And lat2 >= lat2x And k >= 0 And k < fullhdr2.nrows Then
                                        For l = lon1 - aggregRes2 To lon1 + aggregRes2
                                            lon2 = Math.Round(fullhdr2.ulxmap + (l + 0.5) * fullhdr2.xdim, 5)
                                            If lon2 >= lon2xMin And lon2 <= lon2x And l >= 0 And l < fullhdr2.ncols Then
                                                If Not (fullimg(k * fullhdr2.ncols + l) >= missingvaluefrom And fullimg(k * fullhdr2.ncols + l) <= missingvalueto) Then
                                                    ' Only values outside the missing range enter the
                                                    ' sum.
                                                    avgVal += fullimg(k * fullhdr2.ncols + l)
                                                    n += 1
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                                If n > 0 Then
                                    ' The mean is converted to Byte with rounding.
                                    outarray((j - minx2), (i - miny2)) = avgVal / n
                                Else
                                    ' Byte conversion of missingvalueout: the -9999 default raises
                                    ' OverflowException.
                                    outarray((j - minx2), (i - miny2)) = missingvalueout
                                End If
                            Else
                                If lat1j >= 0 And lat1j < fullhdr2.nrows And lon1 >= 0 And lon1 < fullhdr2.ncols Then
                                    outarray((j - minx2), (i - miny2)) = fullimg(lat1j * fullhdr2.ncols + lon1)
                                Else
                                    ' missingvaluefrom, default -9999, is likewise converted to
                                    ' Byte here.
                                    outarray((j - minx2), (i - miny2)) = missingvaluefrom
                                End If
                            End If
                        Next
                    Next
                End If
            End If
        Else
            Console.WriteLine("New window coordinates are outside the limits of the current image. Please specify different coords")
            If minx <= 0 Then Console.WriteLine("Min longitude specified (" & minlon & ") is smaller than image's (" & fullhdr.ulxmap & ")")
            If miny <= 0 Then Console.WriteLine("Min latitude specified (" & minlat & ") is smaller than image's (" & fullhdr.ulymap + fullhdr.nrows * fullhdr.ydim & ")")
            If maxx >= fullhdr.ncols Then Console.WriteLine("Max longitude specified (" & maxlon & ") is larger than image's (" & fullhdr.ulxmap + fullhdr.ncols * fullhdr.xdim & ")")
            If maxy >= fullhdr.nrows Then Console.WriteLine("Max latitude specified (" & maxlat & ") is larger than image's (" & fullhdr.ulymap & ")")
        End If
    End Sub

    ''' <summary>
    ''' Reads a subwindow identified by window criteria and returns it in the output array
    ''' </summary>
    ''' <param name="inpfilename">Input bil image filename</param>
    ''' <param name="outarray">Output array</param>
    ''' <param name="Resample">If set on, then the output array will be resampled based on the newhdr specified. If new pixels cover more/less than 1 old pixels, then the average value over that area is computed.</param>
    ''' <param name="newhdr">Output bil header of the output array</param>
    ''' <param name="CorrectSpatialOverflow">Set to true to return partial results if no data are available for some or all the grid defined.</param>
    ''' <param name="minlon">Window minimum longitude</param>
    ''' <param name="minlat">Window minimum latitude</param>
    ''' <param name="maxlon">Window maximum longitude</param>
    ''' <param name="maxlat">Window maximum latitude</param>
    ''' <remarks>If the input data are not resampled then the output is correct. If the output is resampled (and sometimes even if it is not) then the latitudinal/longitudinal dimensions of the output array dimensions need to be used to ensure that no rounding errors will result in erroneous statistics (e.g. unintentional average)</remarks>
    ''' <remarks>Also this should use the lat lon values instead of the min, max values calculated, and not allow fuzzy parameters</remarks>
    Public Shared Sub ReadSubWindowGeoCoords(ByVal inpfilename As String, ByRef outarray(,) As Short, ByVal Resample As Boolean, ByRef newhdr As gisTypes.BilHeader, Optional ByVal CorrectSpatialOverflow As Boolean = True, Optional ByVal minlon As Double = -9999, Optional ByVal minlat As Double = -9999, Optional ByVal maxlon As Double = -9999, Optional ByVal maxlat As Double = -9999, Optional ByVal missingvaluefrom As Integer = -9999, Optional ByVal missingvalueto As Integer = -9999, Optional ByVal missingvalueout As Integer = -9999)
        ' Two-dimensional Short form of the regridding reader, indexed (column, row).
        Dim minx As Integer, maxx As Integer, miny As Integer, maxy As Integer, fullhdr As gisTypes.BilHeader
        Dim fullimg() As Single
        Dim rc As Integer
        Dim newhdr4calc As gisTypes.BilHeader = newhdr
        Dim fullhdr2 As gisTypes.BilHeader = MapIO.ReadBilOrFloat_Headerfile(inpfilename)
        ' Indices on the source grid; newhdr stays as the caller's target grid.
        CalcNewWindowCoords(inpfilename, CorrectSpatialOverflow, minlon, maxlon, minlat, maxlat, minx, miny, maxx, maxy, fullhdr, newhdr4calc)
        fullhdr.nbits = 33 'Set float to account for nodata values
        'Sanity
        If minx >= 0 And miny >= 0 And maxx <= (fullhdr.ncols - 1) And maxy <= (fullhdr.nrows - 1) Then
            MapIO.ReadAnyBilImageTo1D_FloatArray(inpfilename, fullimg)
            Console.WriteLine("Byte image " & inpfilename & " read")
            If Resample = False Then
                ReDim outarray(newhdr4calc.ncols - 1, newhdr4calc.nrows - 1)
                For i = miny To maxy
                    rc = i * fullhdr.ncols
                    For j = minx To maxx
                        ' Singles are rounded to Short.
                        outarray((j - minx), (i - miny)) = fullimg(rc + j)
                    Next
                Next
            Else
                ReDim outarray(newhdr.ncols - 1, newhdr.nrows - 1)
                Dim minx2, maxx2, miny2, maxy2 As Integer
                Dim minlon2 As Double = minlon
                minx2 = (minlon - newhdr.ulxmap) / newhdr.xdim
                If minx2 < 0 Then
                    minx2 = 0
                    minlon2 = newhdr.ulxmap
                End If
                Dim newMinxDbl As Double
                maxx2 = (minx2 + (maxlon - minlon2) / newhdr.xdim)
                If maxx2 > newhdr.ncols Then
                    maxx2 = newhdr.ncols - 1
                    newMinxDbl = maxx2 * newhdr.xdim
                End If
                Dim newMaxyDbl As Double
                maxy2 = (newhdr.ulymap - minlat) / newhdr.ydim
                If maxy2 > newhdr.nrows Then
                    maxy2 = newhdr.nrows - 1
                    newMaxyDbl = maxy2 * newhdr.ydim
                End If
                miny2 = (maxy2 - (maxlat - minlat) / newhdr.ydim)
                If miny2 < 0 Then miny2 = 0
                If maxy2 < miny2 Or maxx2 < minx2 Then
                    Console.WriteLine("New window coordinates are outside the limits of the current image. Please specify different coords")
                    Return
                Else
                    ' Window-sized output, columns first.
                    ReDim outarray(maxx2 - minx2, maxy2 - miny2)
                    Dim lon2, lat1, lat2 As Double
                    Dim lon1, aggregRes As Integer
                    Dim aggregRes2 As Integer
                    'Img window aggreg 'ratio'
                    aggregRes = newhdr.xdim / newhdr4calc.xdim
                    aggregRes2 = Math.Ceiling(aggregRes / 2)
                    Dim lat2x, lon2x, lon2xMin, lat2xMin As Object
                    Dim lat1j As Integer
                    Dim n As Integer
                    Dim avgVal As Double
                    For i = miny2 To maxy2
                        lat1 = newhdr.ulymap - i * newhdr.ydim - 0.5 * newhdr.ydim
                        lat1j = Math.Floor((fullhdr2.ulymap - lat1) / fullhdr2.ydim)
                        ' The band edges are the target cell's edges.
                        lat2xMin = lat1 + newhdr.ydim / 2
                        lat2x = lat1 - newhdr.ydim / 2
                        rc = i * fullhdr.ncols
                        For j = minx2 To maxx2
                            lon2 = newhdr.ulxmap + j * newhdr.xdim + 0.5 * newhdr.xdim
                            lon1 = Math.Floor((lon2 - fullhdr2.ulxmap) / fullhdr2.xdim)
                            lon2xMin = lon2 - newhdr.xdim / 2
                            lon2x = lon2 + newhdr.xdim / 2
                            avgVal = 0
                            n = 0
                            If aggregRes > 2 Then
                                For k = lat1j - aggregRes2 To lat1j + aggregRes2
                                    lat2 = Math.Round(fullhdr2.ulymap - (k + 0.5) * fullhdr2.ydim, 5)
                                    If lat2 <= lat2xMin And lat2 >= lat2x And k >= 0 And k < fullhdr2.nrows Then
                                        For l = lon1 - aggregRes2 To lon1 + aggregRes2
                                            lon2 = Math.Round(fullhdr2.ulxmap + (l + 0.5) * fullhdr2.xdim, 5)
                                            If lon2 >= lon2xMin And lon2 <= lon2x And l >= 0 And l < fullhdr2.ncols Then
                                                If Not (fullimg(k * fullhdr2.ncols + l) >= missingvaluefrom And fullimg(k * fullhdr2.ncols + l) <= missingvalueto) Then
                                                    ' Sum of kept source values for this target cell.
                                                    avgVal += fullimg(k * fullhdr2.ncols + l)
                                                    n += 1
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                                If n > 0 Then
                                    ' The mean is rounded to Short.
                                    outarray((j - minx2), (i - miny2)) = avgVal / n
                                Else
                                    outarray((j - minx2), (i - miny2)) = missingvalueout
                                End If
                            Else
                                If lat1j >= 0 And lat1j < fullhdr2.nrows And lon1 >= 0 And lon1 < fullhdr2.ncols Then
                                    outarray((j - minx2), (i - miny2)) = fullimg(lat1j * fullhdr2.ncols + lon1)
                                Else
                                    ' Off-grid target cells get missingvaluefrom, which fits a
                                    ' Short at its default.
                                    outarray((j - minx2), (i - miny2)) = missingvaluefrom
                                End If
                            End If
                        Next
                    Next
                End If
            End If
        Else
            Console.WriteLine("New window coordinates are outside the limits of the current image. Please specify different coords")
            If minx <= 0 Then Console.WriteLine("Min longitude specified (" & minlon & ") is smaller than image's (" & fullhdr.ulxmap & ")")
            If miny <= 0 Then Console.WriteLine("Min latitude specified (" & minlat & ") is smaller than image's (" & fullhdr.ulymap + fullhdr.nrows * fullhdr.ydim & ")")
            If maxx >= fullhdr.ncols Then Console.WriteLine("Max longitude specified (" & maxlon & ") is larger than image's (" & fullhdr.ulxmap + fullhdr.ncols * fullhdr.xdim & ")")
            If maxy >= fullhdr.nrows Then Console.WriteLine("Max latitude specified (" & maxlat & ") is larger than image's (" & fullhdr.ulymap & ")")
        End If
    End Sub

    ''' <summary>
    ''' Reads a subwindow identified by window criteria and returns it in the byte numOutarray
    ''' </summary>
    ''' <param name="inpfilename">Input bil image filename</param>
    ''' <param name="outarray">Output array</param>
    ''' <param name="Resample">If set on, then the output array will be resampled based on the newhdr specified. If new pixels cover more/less than 1 old pixels, then the average value over that area is computed.</param>
    ''' <param name="newhdr">Output bil header of the output array</param>
    ''' <param name="CorrectSpatialOverflow">Set to true to return partial results if no data are available for some or all the grid defined.</param>
    ''' <param name="minlon">Window minimum longitude</param>
    ''' <param name="minlat">Window minimum latitude</param>
    ''' <param name="maxlon">Window maximum longitude</param>
    ''' <param name="maxlat">Window maximum latitude</param>
    ''' <remarks>If the input data are not resampled then the output is correct. If the output is resampled (and sometimes even if it is not) then the latitudinal/longitudinal dimensions of the output array dimensions need to be used to ensure that no rounding errors will result in erroneous statistics (e.g. unintentional average)</remarks>
    ''' <remarks>Also this should use the lat lon values instead of the min, max values calculated, and not allow fuzzy parameters</remarks>
    Public Shared Sub ReadSubWindowGeoCoords(ByVal inpfilename As String, ByRef outarray() As Byte, ByVal Resample As Boolean, ByRef newhdr As gisTypes.BilHeader, Optional ByVal CorrectSpatialOverflow As Boolean = True, Optional ByVal minlon As Double = -9999, Optional ByVal minlat As Double = -9999, Optional ByVal maxlon As Double = -9999, Optional ByVal maxlat As Double = -9999, Optional ByVal missingvaluefrom As Integer = -9999, Optional ByVal missingvalueto As Integer = -9999, Optional ByVal missingvalueout As Integer = -9999)
        ' Flat Byte form of the regridding reader, with the missingvaluefrom fallback for cells
        ' off the source grid.
        Dim minx As Integer, maxx As Integer, miny As Integer, maxy As Integer, fullhdr As gisTypes.BilHeader
        Dim fullimg() As Single
        Dim rc As Integer
        Dim newhdr4calc As gisTypes.BilHeader = newhdr
        Dim fullhdr2 As gisTypes.BilHeader = MapIO.ReadBilOrFloat_Headerfile(inpfilename)
        CalcNewWindowCoords(inpfilename, CorrectSpatialOverflow, minlon, maxlon, minlat, maxlat, minx, miny, maxx, maxy, fullhdr, newhdr4calc)
        fullhdr.nbits = 33 'Set float to account for nodata values
        'Sanity
        If minx >= 0 And miny >= 0 And maxx < fullhdr.ncols And maxy < fullhdr.nrows Then
            MapIO.ReadAnyBilImageTo1D_FloatArray(inpfilename, fullimg)
            Console.WriteLine("Byte image " & inpfilename & " read")
            If Resample = False Then
                ReDim outarray(newhdr4calc.ncols * newhdr4calc.nrows - 1)
                For i = miny To maxy
                    rc = i * fullhdr.ncols
                    For j = minx To maxx
                        ' Singles are rounded to Byte, and values outside 0..255 throw.
                        outarray((i - miny) * newhdr4calc.ncols + (j - minx)) = fullimg(rc + j)
                    Next
                Next
            Else
                ReDim outarray(newhdr.ncols * newhdr.nrows - 1)
                Dim minx2, maxx2, miny2, maxy2 As Integer
                Dim minlon2 As Double = minlon
                minx2 = (minlon - newhdr.ulxmap) / newhdr.xdim
                If minx2 < 0 Then
                    minx2 = 0
                    minlon2 = newhdr.ulxmap
                End If
                Dim newMinxDbl As Double
                maxx2 = (minx2 + (maxlon - minlon2) / newhdr.xdim)
                If maxx2 > newhdr.ncols Then
                    maxx2 = newhdr.ncols - 1
                    newMinxDbl = maxx2 * newhdr.xdim
                End If
                Dim newMaxyDbl As Double
                maxy2 = (newhdr.ulymap - minlat) / newhdr.ydim
                If maxy2 > newhdr.nrows Then
                    maxy2 = newhdr.nrows - 1
                    newMaxyDbl = maxy2 * newhdr.ydim
                End If
                miny2 = (maxy2 - (maxlat - minlat) / newhdr.ydim)
                If miny2 < 0 Then miny2 = 0
                If maxy2 < miny2 Or maxx2 < minx2 Then
                    Console.WriteLine("New window coordinates are outside the limits of the current image. Please specify different coords")
                    Return
                Else
                    ' The window covers (maxy2 - miny2 + 1) rows of (maxx2 - minx2 + 1) cells.
                    ReDim outarray((maxy2 - miny2 + 1) * (maxx2 - minx2 + 1) - 1)
                    Dim lon2, lat1, lat2 As Double
                    Dim lon1, aggregRes As Integer
                    Dim aggregRes2 As Integer
                    'Img window aggreg 'ratio'
                    aggregRes = newhdr.xdim / newhdr4calc.xdim
                    aggregRes2 = Math.Ceiling(aggregRes / 2)
                    Dim lat2x, lon2x, lon2xMin, lat2xMin As Object
                    Dim lat1j As Integer
                    Dim n As Integer
                    Dim avgVal As Double
                    For i = miny2 To maxy2
                        lat1 = newhdr.ulymap - i * newhdr.ydim - 0.5 * newhdr.ydim
                        lat1j = Math.Floor((fullhdr2.ulymap - lat1) / fullhdr2.ydim)
                        ' The band edges are the target cell's edges.
                        lat2xMin = lat1 + newhdr.ydim / 2
                        lat2x = lat1 - newhdr.ydim / 2
                        rc = i * fullhdr.ncols
                        For j = minx2 To maxx2
                            lon2 = newhdr.ulxmap + j * newhdr.xdim + 0.5 * newhdr.xdim
                            If lon2 = -91.25 And lat1 = 14.75 Then
                                j = j
                            End If
                            lon1 = Math.Floor((lon2 - fullhdr2.ulxmap) / fullhdr2.xdim)
                            lon2xMin = lon2 - newhdr.xdim / 2
                            lon2x = lon2 + newhdr.xdim / 2
                            avgVal = 0
                            n = 0
                            If aggregRes > 2 Then
                                For k = lat1j - aggregRes2 To lat1j + aggregRes2
                                    lat2 = Math.Round(fullhdr2.ulymap - (k + 0.5) * fullhdr2.ydim, 5)
                                    If lat2 <= lat2xMin And lat2 >= lat2x And k >= 0 And k < fullhdr2.nrows Then
                                        For l = lon1 - aggregRes2 To lon1 + aggregRes2
                                            lon2 = Math.Round(fullhdr2.ulxmap + (l + 0.5) * fullhdr2.xdim, 5)
                                            If lon2 >= lon2xMin And lon2 <= lon2x And l >= 0 And l < fullhdr2.ncols Then
                                                If Not (fullimg(k * fullhdr2.ncols + l) >= missingvaluefrom And fullimg(k * fullhdr2.ncols + l) <= missingvalueto) Then
                                                    avgVal += fullimg(k * fullhdr2.ncols + l)
                                                    n += 1
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                                If n > 0 Then
                                    ' The mean is rounded to Byte, and values outside 0..255
                                    ' throw.
                                    outarray((i - miny2) * newhdr.ncols + (j - minx2)) = avgVal / n
                                Else
                                    ' The -9999 default for missingvalueout does not fit a Byte.
                                    outarray((i - miny2) * newhdr.ncols + (j - minx2)) = missingvalueout
                                End If
                            Else
                                ' A cell outside the source grid gives missingvaluefrom.
                                If lat1j >= 0 And lat1j < fullhdr2.nrows And lon1 >= 0 And lon1 < fullhdr2.ncols Then
                                    outarray((i - miny2) * newhdr.ncols + (j - minx2)) = fullimg(lat1j * fullhdr2.ncols + lon1)
                                Else
                                    ' missingvaluefrom is converted to Byte here.
                                    outarray((i - miny2) * newhdr.ncols + (j - minx2)) = missingvaluefrom
                                End If
                            End If
                        Next
                    Next
                End If
            End If
        Else
            Console.WriteLine("New window coordinates are outside the limits of the current image. Please specify different coords")
            If minx <= 0 Then Console.WriteLine("Min longitude specified (" & minlon & ") is smaller than image's (" & fullhdr.ulxmap & ")")
            If miny <= 0 Then Console.WriteLine("Min latitude specified (" & minlat & ") is smaller than image's (" & fullhdr.ulymap + fullhdr.nrows * fullhdr.ydim & ")")
            If maxx >= fullhdr.ncols Then Console.WriteLine("Max longitude specified (" & maxlon & ") is larger than image's (" & fullhdr.ulxmap + fullhdr.ncols * fullhdr.xdim & ")")
            If maxy >= fullhdr.nrows Then Console.WriteLine("Max latitude specified (" & maxlat & ") is larger than image's (" & fullhdr.ulymap & ")")
        End If
    End Sub

    ''' <summary>
    ''' Reads a subwindow identified by window criteria and returns it in the float numOutarray
    ''' </summary>
    ''' <param name="inpfilename">Input bil image filename</param>
    ''' <param name="outarray">Output array</param>
    ''' <param name="Resample">If set on, then the output array will be resampled based on the newhdr specified. If new pixels cover more/less than 1 old pixels, then the average value over that area is computed.</param>
    ''' <param name="newhdr">Output bil header of the output array</param>
    ''' <param name="CorrectSpatialOverflow">Set to true to return partial results if no data are available for some or all the grid defined.</param>
    ''' <param name="minlon">Window minimum longitude</param>
    ''' <param name="minlat">Window minimum latitude</param>
    ''' <param name="maxlon">Window maximum longitude</param>
    ''' <param name="maxlat">Window maximum latitude</param>
    ''' <remarks>If the input data are not resampled then the output is correct. If the output is resampled (and sometimes even if it is not) then the latitudinal/longitudinal dimensions of the output array dimensions need to be used to ensure that no rounding errors will result in erroneous statistics (e.g. unintentional average)</remarks>
    ''' <remarks>Also this should use the lat lon values instead of the min, max values calculated, and not allow fuzzy parameters</remarks>
    Public Shared Sub ReadSubWindowGeoCoords(ByVal inpfilename As String, ByRef outarray() As Single, ByVal Resample As Boolean, ByRef newhdr As gisTypes.BilHeader, Optional ByVal CorrectSpatialOverflow As Boolean = True, Optional ByVal minlon As Double = -9999, Optional ByVal minlat As Double = -9999, Optional ByVal maxlon As Double = -9999, Optional ByVal maxlat As Double = -9999, Optional ByVal missingvaluefrom As Integer = -9999, Optional ByVal missingvalueto As Integer = -9999, Optional ByVal missingvalueout As Integer = -9999)
        ' Single-output form of the regridding reader; values keep their fractional part.
        Dim minx As Integer, maxx As Integer, miny As Integer, maxy As Integer, fullhdr As gisTypes.BilHeader
        Dim fullimg() As Single
        Dim rc As Integer
        Dim newhdr4calc As gisTypes.BilHeader = newhdr
        Dim fullhdr2 As gisTypes.BilHeader = MapIO.ReadBilOrFloat_Headerfile(inpfilename)
        ' Source-grid window goes to newhdr4calc.
        CalcNewWindowCoords(inpfilename, CorrectSpatialOverflow, minlon, maxlon, minlat, maxlat, minx, miny, maxx, maxy, fullhdr, newhdr4calc)
        fullhdr.nbits = 33 'Set float to account for nodata values
        'Sanity
        If minx >= 0 And miny >= 0 And maxx < fullhdr.ncols And maxy < fullhdr.nrows Then
            MapIO.ReadAnyBilImageTo1D_FloatArray(inpfilename, fullimg)
            Console.WriteLine("Byte image " & inpfilename & " read")
            If Resample = False Then
                ReDim outarray(newhdr4calc.ncols * newhdr4calc.nrows - 1)
                For i = miny To maxy
                    rc = i * fullhdr.ncols
                    For j = minx To maxx
                        ' Single to Single, so there is no conversion.
                        outarray((i - miny) * newhdr4calc.ncols + (j - minx)) = fullimg(rc + j)
                    Next
                Next
            Else
                ReDim outarray(newhdr.ncols * newhdr.nrows - 1)
                Dim minx2, maxx2, miny2, maxy2 As Integer
                Dim minlon2 As Double = minlon
                minx2 = (minlon - newhdr.ulxmap) / newhdr.xdim
                If minx2 < 0 Then
                    minx2 = 0
                    minlon2 = newhdr.ulxmap
                End If
                Dim newMinxDbl As Double
                maxx2 = (minx2 + (maxlon - minlon2) / newhdr.xdim)
                If maxx2 > newhdr.ncols Then
                    maxx2 = newhdr.ncols - 1
                    newMinxDbl = maxx2 * newhdr.xdim
                End If
                Dim newMaxyDbl As Double
                maxy2 = (newhdr.ulymap - minlat) / newhdr.ydim
                If maxy2 > newhdr.nrows Then
                    maxy2 = newhdr.nrows - 1
                    newMaxyDbl = maxy2 * newhdr.ydim
                End If
                miny2 = (maxy2 - (maxlat - minlat) / newhdr.ydim)
                If miny2 < 0 Then miny2 = 0
                If maxy2 < miny2 Or maxx2 < minx2 Then
                    Console.WriteLine("New window coordinates are outside the limits of the current image. Please specify different coords")
                    Return
                Else
                    ReDim outarray((maxy2 - miny2 + 1) * (maxx2 - minx2 + 1) - 1)
                    Dim lon2, lat1, lat2 As Double
                    Dim lon1, aggregRes As Integer
                    Dim aggregRes2 As Integer
                    'Img window aggreg 'ratio'
                    aggregRes = newhdr.xdim / newhdr4calc.xdim
                    aggregRes2 = Math.Ceiling(aggregRes / 2)
                    Dim lat2x, lon2x, lon2xMin, lat2xMin As Object
                    Dim lat1j As Integer
                    Dim n As Integer
                    Dim avgVal As Double
                    For i = miny2 To maxy2
                        lat1 = newhdr.ulymap - i * newhdr.ydim - 0.5 * newhdr.ydim
                        lat1j = Math.Floor((fullhdr2.ulymap - lat1) / fullhdr2.ydim)
                        ' The band edges are the target cell's edges.
                        lat2xMin = lat1 + newhdr.ydim / 2
                        lat2x = lat1 - newhdr.ydim / 2
                        rc = i * fullhdr.ncols
                        For j = minx2 To maxx2
                            lon2 = newhdr.ulxmap + j * newhdr.xdim + 0.5 * newhdr.xdim
                            If lon2 = -91.25 And lat1 = 14.75 Then
                                j = j
                            End If
                            lon1 = Math.Floor((lon2 - fullhdr2.ulxmap) / fullhdr2.xdim)
                            lon2xMin = lon2 - newhdr.xdim / 2
                            lon2x = lon2 + newhdr.xdim / 2
                            avgVal = 0
                            n = 0
                            If aggregRes > 2 Then
                                For k = lat1j - aggregRes2 To lat1j + aggregRes2
                                    lat2 = Math.Round(fullhdr2.ulymap - (k + 0.5) * fullhdr2.ydim, 5)
                                    If lat2 <= lat2xMin And lat2 >= lat2x And k >= 0 And k < fullhdr2.nrows Then
                                        For l = lon1 - aggregRes2 To lon1 + aggregRes2
                                            lon2 = Math.Round(fullhdr2.ulxmap + (l + 0.5) * fullhdr2.xdim, 5)
                                            If lon2 >= lon2xMin And lon2 <= lon2x And l >= 0 And l < fullhdr2.ncols Then
                                                If Not (fullimg(k * fullhdr2.ncols + l) >= missingvaluefrom And fullimg(k * fullhdr2.ncols + l) <= missingvalueto) Then
                                                    avgVal += fullimg(k * fullhdr2.ncols + l)
                                                    n += 1
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                                If n > 0 Then
                                    ' The mean is stored as a Single without rounding.
                                    outarray((i - miny2) * newhdr.ncols + (j - minx2)) = avgVal / n
                                Else
                                    outarray((i - miny2) * newhdr.ncols + (j - minx2)) = missingvalueout
                                End If
                            Else
                                ' A cell outside the source grid gives missingvaluefrom.
                                If lat1j >= 0 And lat1j < fullhdr2.nrows And lon1 >= 0 And lon1 < fullhdr2.ncols Then
                                    outarray((i - miny2) * newhdr.ncols + (j - minx2)) = fullimg(lat1j * fullhdr2.ncols + lon1)
                                Else
                                    ' -9999 is stored as -9999.0.
                                    outarray((i - miny2) * newhdr.ncols + (j - minx2)) = missingvaluefrom
                                End If
                            End If
                        Next
                    Next
                End If
            End If
        Else
            Console.WriteLine("New window coordinates are outside the limits of the current image. Please specify different coords")
            If minx <= 0 Then Console.WriteLine("Min longitude specified (" & minlon & ") is smaller than image's (" & fullhdr.ulxmap & ")")
            If miny <= 0 Then Console.WriteLine("Min latitude specified (" & minlat & ") is smaller than image's (" & fullhdr.ulymap + fullhdr.nrows * fullhdr.ydim & ")")
            If maxx >= fullhdr.ncols Then Console.WriteLine("Max longitude specified (" & maxlon & ") is larger than image's (" & fullhdr.ulxmap + fullhdr.ncols * fullhdr.xdim & ")")
            If maxy >= fullhdr.nrows Then Console.WriteLine("Max latitude specified (" & maxlat & ") is larger than image's (" & fullhdr.ulymap & ")")
        End If
    End Sub

    ''' <summary>
    ''' Reads a subwindow identified by window criteria and returns it in the output array
    ''' </summary>
    ''' <param name="inpfilename">Input bil image filename</param>
    ''' <param name="outarray">Output array</param>
    ''' <param name="newhdr">Output bil header of the output array</param>
    ''' <param name="CorrectSpatialOverflow">Set to true to return partial results if no data are available for some or all the grid defined.</param>
    ''' <param name="minlon">Window minimum longitude</param>
    ''' <param name="minlat">Window minimum latitude</param>
    ''' <param name="maxlon">Window maximum longitude</param>
    ''' <param name="maxlat">Window maximum latitude</param>
    ''' <remarks>If the input data are not resampled then the output is correct. If the output is resampled (and sometimes even if it is not) then the latitudinal/longitudinal dimensions of the output array dimensions need to be used to ensure that no rounding errors will result in erroneous statistics (e.g. unintentional average)</remarks>
    ''' <remarks>Also this should use the lat lon values instead of the min, max values calculated, and not allow fuzzy parameters</remarks>
    Public Shared Sub ReadSubWindowGeoCoords(ByVal inpfilename As String, ByRef outarray() As Byte, ByRef newhdr As gisTypes.BilHeader, Optional ByVal CorrectSpatialOverflow As Boolean = True, Optional ByVal minlon As Double = -9999, Optional ByVal minlat As Double = -9999, Optional ByVal maxlon As Double = -9999, Optional ByVal maxlat As Double = -9999)
        ' Plain window read from a file into Bytes, with no regridding.
        Dim minx As Integer, maxx As Integer, miny As Integer, maxy As Integer, calcminlon As Double, calcminlat As Double, calcmaxlon As Double, calcmaxlat As Double, fullhdr As gisTypes.BilHeader
        Dim rc As Integer
        ' newhdr is passed straight through, so the caller's header is replaced by the window's
        ' header. If the header read fails, it keeps the caller's value.
        CalcNewWindowCoords(inpfilename, CorrectSpatialOverflow, minlon, maxlon, minlat, maxlat, minx, miny, maxx, maxy, fullhdr, newhdr)
        Dim bytefullimg() As Byte
        ' A window cut at the image's edges by CorrectSpatialOverflow passes this test.
        If minx >= 0 And miny >= 0 And maxx < fullhdr.ncols And maxy < fullhdr.nrows Then
            ' The whole file is read as Bytes before the window is copied.
            MapIO.ReadAnyBilImageTo1D_ByteArray(inpfilename, bytefullimg)
            Console.WriteLine("Byte image " & inpfilename & " read")
            ' One element per window cell, sized from the header CalcNewWindowCoords just set.
            ReDim outarray(newhdr.ncols * newhdr.nrows - 1)
            For i = miny To maxy
                rc = i * fullhdr.ncols
                For j = minx To maxx
                    ' Flat offsets as in WindowGeoCoords.
                    outarray((i - miny) * newhdr.ncols + (j - minx)) = bytefullimg(rc + j)
                Next
            Next
        Else
            ' A refused window leaves outarray as the caller passed it.
            Console.WriteLine("New window coordinates are outside the limits of the current image. Please specify different coords")
            If minx <= 0 Then Console.WriteLine("Min longitude specified (" & minlon & ") is smaller than image's (" & fullhdr.ulxmap & ")")
            If miny <= 0 Then Console.WriteLine("Min latitude specified (" & minlat & ") is smaller than image's (" & fullhdr.ulymap + fullhdr.nrows * fullhdr.ydim & ")")
            If maxx >= fullhdr.ncols Then Console.WriteLine("Max longitude specified (" & maxlon & ") is larger than image's (" & fullhdr.ulxmap + fullhdr.ncols * fullhdr.xdim & ")")
            If maxy >= fullhdr.nrows Then Console.WriteLine("Max latitude specified (" & maxlat & ") is larger than image's (" & fullhdr.ulymap & ")")
        End If
    End Sub

    ''' <summary>
    ''' Reads a subwindow identified by window criteria and returns it in the output array
    ''' </summary>
    ''' <param name="inpfilename">Input bil image filename</param>
    ''' <param name="outarray">Output array</param>
    ''' <param name="newhdr">Output bil header of the output array</param>
    ''' <param name="CorrectSpatialOverflow">Set to true to return partial results if no data are available for some or all the grid defined.</param>
    ''' <param name="minlon">Window minimum longitude</param>
    ''' <param name="minlat">Window minimum latitude</param>
    ''' <param name="maxlon">Window maximum longitude</param>
    ''' <param name="maxlat">Window maximum latitude</param>
    ''' <remarks>If the input data are not resampled then the output is correct. If the output is resampled (and sometimes even if it is not) then the latitudinal/longitudinal dimensions of the output array dimensions need to be used to ensure that no rounding errors will result in erroneous statistics (e.g. unintentional average)</remarks>
    ''' <remarks>Also this should use the lat lon values instead of the min, max values calculated, and not allow fuzzy parameters</remarks>
    Public Shared Sub ReadSubWindowGeoCoords(ByVal inpfilename As String, ByRef outarray() As Integer, ByRef newhdr As gisTypes.BilHeader, Optional ByVal CorrectSpatialOverflow As Boolean = True, Optional ByVal minlon As Double = -9999, Optional ByVal minlat As Double = -9999, Optional ByVal maxlon As Double = -9999, Optional ByVal maxlat As Double = -9999)
        ' Integer plain read. Only 32-bit files are copied; for any other nbits an accepted window
        ' leaves outarray untouched and prints nothing.
        Dim minx As Integer, maxx As Integer, miny As Integer, maxy As Integer, calcminlon As Double, calcminlat As Double, calcmaxlon As Double, calcmaxlat As Double, fullhdr As gisTypes.BilHeader
        Dim rc As Integer
        ' The window header is returned in newhdr.
        CalcNewWindowCoords(inpfilename, CorrectSpatialOverflow, minlon, maxlon, minlat, maxlat, minx, miny, maxx, maxy, fullhdr, newhdr)
        Dim fullimgintarray() As Int32
        If minx >= 0 And miny >= 0 And maxx < fullhdr.ncols And maxy < fullhdr.nrows Then
            If fullhdr.nbits = 32 Then
                ' Int32 array, read through the shared ReadBilImageTo1Darray name.
                MapIO.ReadBilImageTo1Darray(inpfilename, fullimgintarray)
                Console.WriteLine("Byte image " & inpfilename & " read")
                ReDim outarray(newhdr.ncols * newhdr.nrows - 1)
                For i = miny To maxy
                    rc = i * fullhdr.ncols
                    For j = minx To maxx
                        ' Int32 cells are copied unchanged.
                        outarray((i - miny) * newhdr.ncols + (j - minx)) = fullimgintarray(rc + j)
                    Next
                Next
            End If
        Else
            Console.WriteLine("New window coordinates are outside the limits of the current image. Please specify different coords")
            If minx <= 0 Then Console.WriteLine("Min longitude specified (" & minlon & ") is smaller than image's (" & fullhdr.ulxmap & ")")
            If miny <= 0 Then Console.WriteLine("Min latitude specified (" & minlat & ") is smaller than image's (" & fullhdr.ulymap + fullhdr.nrows * fullhdr.ydim & ")")
            If maxx >= fullhdr.ncols Then Console.WriteLine("Max longitude specified (" & maxlon & ") is larger than image's (" & fullhdr.ulxmap + fullhdr.ncols * fullhdr.xdim & ")")
            If maxy >= fullhdr.nrows Then Console.WriteLine("Max latitude specified (" & maxlat & ") is larger than image's (" & fullhdr.ulymap & ")")
        End If
    End Sub

    ''' <summary>
    ''' Reads a subwindow identified by window criteria and returns it in the output array
    ''' </summary>
    ''' <param name="inpfilename">Input bil image filename</param>
    ''' <param name="outarray">Output array</param>
    ''' <param name="newhdr">Output bil header of the output array</param>
    ''' <param name="CorrectSpatialOverflow">Set to true to return partial results if no data are available for some or all the grid defined.</param>
    ''' <param name="minlon">Window minimum longitude</param>
    ''' <param name="minlat">Window minimum latitude</param>
    ''' <param name="maxlon">Window maximum longitude</param>
    ''' <param name="maxlat">Window maximum latitude</param>
    ''' <remarks>If the input data are not resampled then the output is correct. If the output is resampled (and sometimes even if it is not) then the latitudinal/longitudinal dimensions of the output array dimensions need to be used to ensure that no rounding errors will result in erroneous statistics (e.g. unintentional average)</remarks>
    ''' <remarks>Also this should use the lat lon values instead of the min, max values calculated, and not allow fuzzy parameters</remarks>
    Public Shared Sub ReadSubWindowGeoCoords(ByVal inpfilename As String, ByRef outarray() As Short, ByRef newhdr As gisTypes.BilHeader, Optional ByVal CorrectSpatialOverflow As Boolean = True, Optional ByVal minlon As Double = -9999, Optional ByVal minlat As Double = -9999, Optional ByVal maxlon As Double = -9999, Optional ByVal maxlat As Double = -9999)
        ' Short plain read: the window header is returned in newhdr and the cells in outarray.
        Dim minx As Integer, maxx As Integer, miny As Integer, maxy As Integer, calcminlon As Double, calcminlat As Double, calcmaxlon As Double, calcmaxlat As Double, fullhdr As gisTypes.BilHeader
        Dim rc As Integer
        CalcNewWindowCoords(inpfilename, CorrectSpatialOverflow, minlon, maxlon, minlat, maxlat, minx, miny, maxx, maxy, fullhdr, newhdr)
        Dim shortfullimg() As Short
        If minx >= 0 And miny >= 0 And maxx < fullhdr.ncols And maxy < fullhdr.nrows Then
            ' The whole file is read as Shorts.
            MapIO.ReadAnyBilImageTo1D_ShortArray(inpfilename, shortfullimg)
            Console.WriteLine("Byte image " & inpfilename & " read")
            ReDim outarray(newhdr.ncols * newhdr.nrows - 1)
            For i = miny To maxy
                rc = i * fullhdr.ncols
                For j = minx To maxx
                    ' Same row-major window copy.
                    outarray((i - miny) * newhdr.ncols + (j - minx)) = shortfullimg(rc + j)
                Next
            Next
        Else
            Console.WriteLine("New window coordinates are outside the limits of the current image. Please specify different coords")
            If minx <= 0 Then Console.WriteLine("Min longitude specified (" & minlon & ") is smaller than image's (" & fullhdr.ulxmap & ")")
            If miny <= 0 Then Console.WriteLine("Min latitude specified (" & minlat & ") is smaller than image's (" & fullhdr.ulymap + fullhdr.nrows * fullhdr.ydim & ")")
            If maxx >= fullhdr.ncols Then Console.WriteLine("Max longitude specified (" & maxlon & ") is larger than image's (" & fullhdr.ulxmap + fullhdr.ncols * fullhdr.xdim & ")")
            If maxy >= fullhdr.nrows Then Console.WriteLine("Max latitude specified (" & maxlat & ") is larger than image's (" & fullhdr.ulymap & ")")
        End If
    End Sub

    ''' <summary>
    ''' Reads a subwindow identified by window criteria and returns it in the output array
    ''' </summary>
    ''' <param name="inpfilename">Input bil image filename</param>
    ''' <param name="outarray">Output array</param>
    ''' <param name="newhdr">Output bil header of the output array</param>
    ''' <param name="CorrectSpatialOverflow">Set to true to return partial results if no data are available for some or all the grid defined.</param>
    ''' <param name="minlon">Window minimum longitude</param>
    ''' <param name="minlat">Window minimum latitude</param>
    ''' <param name="maxlon">Window maximum longitude</param>
    ''' <param name="maxlat">Window maximum latitude</param>
    ''' <remarks>If the input data are not resampled then the output is correct. If the output is resampled (and sometimes even if it is not) then the latitudinal/longitudinal dimensions of the output array dimensions need to be used to ensure that no rounding errors will result in erroneous statistics (e.g. unintentional average)</remarks>
    ''' <remarks>Also this should use the lat lon values instead of the min, max values calculated, and not allow fuzzy parameters</remarks>
    Public Shared Sub ReadSubWindowGeoCoords(ByVal inpfilename As String, ByRef outarray() As Single, ByRef newhdr As gisTypes.BilHeader, Optional ByVal CorrectSpatialOverflow As Boolean = True, Optional ByVal minlon As Double = -9999, Optional ByVal minlat As Double = -9999, Optional ByVal maxlon As Double = -9999, Optional ByVal maxlat As Double = -9999)
        ' Single plain read: the window header is returned in newhdr.
        Dim minx As Integer, maxx As Integer, miny As Integer, maxy As Integer, calcminlon As Double, calcminlat As Double, calcmaxlon As Double, calcmaxlat As Double, fullhdr As gisTypes.BilHeader
        Dim rc As Integer
        CalcNewWindowCoords(inpfilename, CorrectSpatialOverflow, minlon, maxlon, minlat, maxlat, minx, miny, maxx, maxy, fullhdr, newhdr)
        fullhdr.nbits = 33
        Dim singlefullimg() As Single
        If minx >= 0 And miny >= 0 And maxx < fullhdr.ncols And maxy < fullhdr.nrows Then
            ' The whole file is read as Singles.
            MapIO.ReadAnyBilImageTo1D_FloatArray(inpfilename, singlefullimg)
            Console.WriteLine("Byte image " & inpfilename & " read")
            ReDim outarray(newhdr.ncols * newhdr.nrows - 1)
            For i = miny To maxy
                rc = i * fullhdr.ncols
                For j = minx To maxx
                    ' Single cells are copied unchanged.
                    outarray((i - miny) * newhdr.ncols + (j - minx)) = singlefullimg(rc + j)
                Next
            Next
        Else
            Console.WriteLine("New window coordinates are outside the limits of the current image. Please specify different coords")
            If minx <= 0 Then Console.WriteLine("Min longitude specified (" & minlon & ") is smaller than image's (" & fullhdr.ulxmap & ")")
            If miny <= 0 Then Console.WriteLine("Min latitude specified (" & minlat & ") is smaller than image's (" & fullhdr.ulymap + fullhdr.nrows * fullhdr.ydim & ")")
            If maxx >= fullhdr.ncols Then Console.WriteLine("Max longitude specified (" & maxlon & ") is larger than image's (" & fullhdr.ulxmap + fullhdr.ncols * fullhdr.xdim & ")")
            If maxy >= fullhdr.nrows Then Console.WriteLine("Max latitude specified (" & maxlat & ") is larger than image's (" & fullhdr.ulymap & ")")
        End If
    End Sub


    ''' <summary>
    ''' Reads a subwindow identified by window criteria and returns it in the output array
    ''' </summary>
    ''' <param name="inpfilename">Input bil image filename</param>
    ''' <param name="outarray">Output array</param>
    ''' <param name="newhdr">Output bil header of the output array</param>
    ''' <param name="CorrectSpatialOverflow">Set to true to return partial results if no data are available for some or all the grid defined.</param>
    ''' <param name="minlon">Window minimum longitude</param>
    ''' <param name="minlat">Window minimum latitude</param>
    ''' <param name="maxlon">Window maximum longitude</param>
    ''' <param name="maxlat">Window maximum latitude</param>
    ''' <remarks>If the input data are not resampled then the output is correct. If the output is resampled (and sometimes even if it is not) then the latitudinal/longitudinal dimensions of the output array dimensions need to be used to ensure that no rounding errors will result in erroneous statistics (e.g. unintentional average)</remarks>
    ''' <remarks>Also this should use the lat lon values instead of the min, max values calculated, and not allow fuzzy parameters</remarks>
    Public Shared Sub ReadSubWindowGeoCoordsByteToShort(ByVal inpfilename As String, ByRef outarray() As Short, ByRef newhdr As gisTypes.BilHeader, Optional ByVal CorrectSpatialOverflow As Boolean = True, Optional ByVal minlon As Double = -9999, Optional ByVal minlat As Double = -9999, Optional ByVal maxlon As Double = -9999, Optional ByVal maxlat As Double = -9999)
        ' Reads through the same Short reader as the Short overload and copies the window into a
        ' Short array.
        Dim minx As Integer, maxx As Integer, miny As Integer, maxy As Integer, calcminlon As Double, calcminlat As Double, calcmaxlon As Double, calcmaxlat As Double, fullhdr As gisTypes.BilHeader
        Dim rc As Integer
        CalcNewWindowCoords(inpfilename, CorrectSpatialOverflow, minlon, maxlon, minlat, maxlat, minx, miny, maxx, maxy, fullhdr, newhdr)
        Dim shortfullimg() As Short
        If minx >= 0 And miny >= 0 And maxx < fullhdr.ncols And maxy < fullhdr.nrows Then
            ' The whole file is read as Shorts.
            MapIO.ReadAnyBilImageTo1D_ShortArray(inpfilename, shortfullimg)
            Console.WriteLine("Byte image " & inpfilename & " read")
            ReDim outarray(newhdr.ncols * newhdr.nrows - 1)
            For i = miny To maxy
                rc = i * fullhdr.ncols
                For j = minx To maxx
                    ' Same window copy as the other plain readers.
                    outarray((i - miny) * newhdr.ncols + (j - minx)) = shortfullimg(rc + j)
                Next
            Next
        Else
            Console.WriteLine("New window coordinates are outside the limits of the current image. Please specify different coords")
            If minx <= 0 Then Console.WriteLine("Min longitude specified (" & minlon & ") is smaller than image's (" & fullhdr.ulxmap & ")")
            If miny <= 0 Then Console.WriteLine("Min latitude specified (" & minlat & ") is smaller than image's (" & fullhdr.ulymap + fullhdr.nrows * fullhdr.ydim & ")")
            If maxx >= fullhdr.ncols Then Console.WriteLine("Max longitude specified (" & maxlon & ") is larger than image's (" & fullhdr.ulxmap + fullhdr.ncols * fullhdr.xdim & ")")
            If maxy >= fullhdr.nrows Then Console.WriteLine("Max latitude specified (" & maxlat & ") is larger than image's (" & fullhdr.ulymap & ")")
        End If
    End Sub
End Class
