''' <summary>
''' Windowing (WindowGrid) and resampling (Interpolate.Resample) of small grids whose cell at
''' row r, column c holds 10 * r + c unless a test says otherwise. Every grid has xdim = ydim = 1
''' and its origin at (0, nrows), so cell (r, c) spans x c..c+1 and y nrows-r-1..nrows-r.
''' </summary>
Public Class WindowResampleTests
    Inherits TempDirTest

    Private Shared Function Hdr(ncols As Integer, nrows As Integer, Optional cell As Single = 1) As gisTypes.BilHeader
        Return New gisTypes.BilHeader With {.byteorder = "I", .layout = "bil", .nbands = 1, .ncols = ncols, .nrows = nrows,
                                            .xdim = cell, .ydim = cell, .ulxmap = 0, .ulymap = nrows * cell}
    End Function

    Private Shared Function Values(ncols As Integer, nrows As Integer, Optional f As Func(Of Integer, Integer, Double) = Nothing) As Double()
        If f Is Nothing Then f = Function(r, c) 10 * r + c
        Return Enumerable.Range(0, ncols * nrows).Select(Function(i) f(i \ ncols, i Mod ncols)).ToArray()
    End Function

    ''' <summary>Writes a BIL file of the given nbits (8, 16, 32 or 33 for Single) and its .hdr.</summary>
    Private Function WriteGrid(name As String, nbits As Integer, ncols As Integer, nrows As Integer, v As Double()) As String
        Dim f = Path.Combine(dir, name & ".bil")
        Using w As New BinaryWriter(File.Create(f))
            For Each x In v
                Select Case nbits
                    Case 8 : w.Write(CByte(x))
                    Case 16 : w.Write(CShort(x))
                    Case 32 : w.Write(CInt(x))
                    Case Else : w.Write(CSng(x))
                End Select
            Next
        End Using
        File.WriteAllText(Path.ChangeExtension(f, ".hdr"), String.Join(vbLf, {"byteorder I", "layout bil", "nbits " & nbits, "nbands 1",
            "ncols " & ncols, "nrows " & nrows, "xdim 1", "ydim 1", "ulxmap 0", "ulymap " & nrows}) & vbLf)
        Return f
    End Function

    Private Shared Function ReadGrid(f As String, nbits As Integer) As Double()
        Dim b = File.ReadAllBytes(f)
        Select Case nbits
            Case 8 : Return b.Select(Function(x) CDbl(x)).ToArray()
            Case 16 : Return Enumerable.Range(0, b.Length \ 2).Select(Function(i) CDbl(BitConverter.ToInt16(b, 2 * i))).ToArray()
            Case 32 : Return Enumerable.Range(0, b.Length \ 4).Select(Function(i) CDbl(BitConverter.ToInt32(b, 4 * i))).ToArray()
            Case Else : Return Enumerable.Range(0, b.Length \ 4).Select(Function(i) CDbl(BitConverter.ToSingle(b, 4 * i))).ToArray()
        End Select
    End Function

    ' ---------------- WindowGrid ----------------

    ' Window lon 1..2, lat 1..2 of a 4 x 3 grid: columns 1..2 and rows 1..2 (rows count down
    ' from y = 3), so origin (1, 2) and cells 11 12 / 21 22.
    <Theory>
    <InlineData(8)>
    <InlineData(16)>
    <InlineData(32)>
    <InlineData(33)>
    Public Sub WindowGeoCoordsCutsFileGridToWindow(nbits As Integer)
        Dim src = WriteGrid("src", nbits, 4, 3, Values(4, 3))
        Dim outf = Path.Combine(dir, "win.bil")
        Call New WindowGrid().WindowGeoCoords(src, outf, 1, 1, 2, 2)
        Dim h = MapIO.ReadBil_HeaderFile(outf)
        Assert.Equal({2, 2, 1.0, 2.0}, {h.ncols, h.nrows, h.ulxmap, h.ulymap})
        Assert.Equal({11.0, 12, 21, 22}, ReadGrid(outf, nbits))
    End Sub

    <Fact>
    Public Sub WindowGeoCoordsPastImageEdgeIsCutAtTheEdge()
        Dim src = WriteGrid("src", 16, 4, 3, Values(4, 3))
        Dim outf = Path.Combine(dir, "win.bil")
        ' maxlon 5 and minlat -1 give column 5 and row 4 of a 4 x 3 grid: the window ends at
        ' column 3 and row 2.
        Call New WindowGrid().WindowGeoCoords(src, outf, 1, -1, 5, 2)
        Dim h = MapIO.ReadBil_HeaderFile(outf)
        Assert.Equal({3, 2, 1.0, 2.0}, {h.ncols, h.nrows, h.ulxmap, h.ulymap})
        Assert.Equal({11.0, 12, 13, 21, 22, 23}, ReadGrid(outf, 16))
        ' A window east of the image, or one past its edge with clamping off, writes nothing.
        Dim east = Path.Combine(dir, "east.bil"), unclamped = Path.Combine(dir, "unclamped.bil")
        Call New WindowGrid().WindowGeoCoords(src, east, 5, 1, 6, 2)
        Call New WindowGrid().WindowGeoCoords(src, unclamped, 1, 1, 5, 2, False)
        Assert.False(File.Exists(east) Or File.Exists(unclamped))
    End Sub

    <Fact>
    Public Sub GetNewHeaderSnapsWindowOntoSourceCells()
        ' Lon 1.2 and 2.2 round to columns 1 and 2; lat 0.8 to row 2 (3 - 0.8 = 2.2) and the
        ' 1-cell height above it to row 1, so the origin snaps to (1, 2).
        Dim h = WindowGrid.GetNewHeader(Hdr(4, 3), True, 1.2, 2.2, 0.8, 1.8)
        Assert.Equal({2, 2, 1.0, 2.0}, {h.ncols, h.nrows, h.ulxmap, h.ulymap})
        ' The -9999 defaults give the whole image.
        h = WindowGrid.GetNewHeader(Hdr(4, 3), False, -9999, -9999, -9999, -9999)
        Assert.Equal({4, 3, 0.0, 3.0}, {h.ncols, h.nrows, h.ulxmap, h.ulymap})
    End Sub

    <Fact>
    Public Sub ReadSubWindowInMemoryCopiesWindow1DAnd2D()
        Dim inp = Hdr(4, 3)
        Dim newhdr = WindowGrid.GetNewHeader(inp, True, 1, 2, 1, 2)
        Dim err As String = Nothing
        Dim out1() As Short = Nothing
        Assert.True(WindowGrid.ReadSubWindowGeoCoords(Values(4, 3).Select(Function(x) CShort(x)).ToArray(), inp, out1, newhdr, err, True, False, 255, 1, 1, 2, 2))
        Assert.Equal(New Short() {11, 12, 21, 22}, out1)
        ' A window past the east edge is cut at it, header and cells alike.
        Dim cut = WindowGrid.GetNewHeader(inp, True, 1, 10, 1, 2)
        Assert.True(WindowGrid.ReadSubWindowGeoCoords(Values(4, 3).Select(Function(x) CShort(x)).ToArray(), inp, out1, cut, err, True, False, 255, 1, 1, 10, 2))
        Assert.Equal(New Short() {11, 12, 13, 21, 22, 23}, out1)
        ' Two-dimensional arrays are indexed (column, row).
        Dim in2(3, 2) As Byte
        For r = 0 To 2 : For c = 0 To 3 : in2(c, r) = CByte(10 * r + c) : Next : Next
        Dim out2(,) As Byte = Nothing
        Assert.True(WindowGrid.ReadSubWindowGeoCoords(in2, inp, out2, newhdr, err, True, False, 255, 1, 1, 2, 2))
        Assert.Equal({11, 12, 21, 22}, {out2(0, 0), out2(1, 0), out2(0, 1), out2(1, 1)})
        Dim in3(3, 2) As Array
        For r = 0 To 2 : For c = 0 To 3 : in3(c, r) = {10 * r + c} : Next : Next
        Dim out3(,) As Array = Nothing
        Assert.True(WindowGrid.ReadSubWindowGeoCoords(in3, inp, out3, newhdr, err, True, False, 255, 1, 1, 2, 2))
        Assert.Equal({11, 12, 21, 22}, {out3(0, 0)(0), out3(1, 0)(0), out3(0, 1)(0), out3(1, 1)(0)})
    End Sub

    ' A 3 x 3 window that hangs over the south-east (then north-west) corner of the 4 x 3 grid:
    ' cells the grid does not cover keep the fill value 99.
    <Theory>
    <InlineData(2.0, 4.0, -1.0, 1.0, "22 23 99 99 99 99 99 99 99")>
    <InlineData(-1.0, 1.0, 2.0, 4.0, "99 99 99 99 0 1 99 10 11")>
    Public Sub ReadSubWindowInMemoryFillsCellsOutsideGrid(minlon As Double, maxlon As Double, minlat As Double, maxlat As Double, expected As String)
        Dim inp = Hdr(4, 3)
        Dim newhdr = inp
        newhdr.ncols = 3 : newhdr.nrows = 3 : newhdr.ulxmap = minlon : newhdr.ulymap = maxlat
        Dim out() As Integer = Nothing
        Dim err As String = Nothing
        Assert.True(WindowGrid.ReadSubWindowGeoCoords(Values(4, 3).Select(Function(x) CInt(x)).ToArray(), inp, out, newhdr, err, True, True, 99, minlon, minlat, maxlon, maxlat))
        Assert.Equal(expected, String.Join(" ", out))
    End Sub

    <Fact>
    Public Sub ReadSubWindowInMemoryOntoCoarserCellsTakesCellAtEachCorner()
        ' A 4 x 4 grid read onto 2 x 2 cells of size 2: output corners (0,4), (2,4), (0,2), (2,2)
        ' fall on source cells (r 0, c 0), (0, 2), (2, 0), (2, 2).
        Dim newhdr = Hdr(2, 2, 2)
        Dim out() As Single = Nothing
        Dim err As String = Nothing
        Assert.True(WindowGrid.ReadSubWindowGeoCoords(Values(4, 4).Select(Function(x) CSng(x)).ToArray(), Hdr(4, 4), out, newhdr, err, True, False))
        Assert.Equal(New Single() {0, 2, 20, 22}, out)
    End Sub

    <Fact>
    Public Sub ReadSubWindowFromFileWithoutResampling()
        Dim src = WriteGrid("src", 16, 4, 3, Values(4, 3))
        Dim out() As Short = Nothing
        Dim newhdr As gisTypes.BilHeader
        WindowGrid.ReadSubWindowGeoCoords(src, out, False, newhdr, True, 1, 1, 2, 2)
        Assert.Equal(New Short() {11, 12, 21, 22}, out)
        ' A window that ends one column past the grid, with clamping off, is refused by every form.
        Dim outs() As Single = Nothing, outb() As Byte = Nothing
        WindowGrid.ReadSubWindowGeoCoords(src, outs, False, newhdr, False, 1, 1, 4, 2)
        WindowGrid.ReadSubWindowGeoCoords(src, outb, False, newhdr, False, 1, 1, 4, 2)
        Assert.Null(outs) : Assert.Null(outb)
    End Sub

    ' Target grids 0.5 cell right of and below, or 0.9 left of and 0.9 above, a 4 x 4 source of
    ' 10 * r + c + 1. Cells whose centres lie outside the source take the missing value (the older
    ' Byte form leaves them 0); none wraps into the next row. The 2-D forms list column by column,
    ' the 1-D forms row by row.
    <Theory>
    <InlineData(0.5, 3.5, 0, 0.6, 3.4, 3.5, "12 22 32 M 13 23 33 M 14 24 34 M M M M M", "12 13 14 0 22 23 24 0 32 33 34 0 0 0 0 0")>
    <InlineData(-0.9, 4.9, -0.4, 1.5, 3.0, 4.4, "M M M M M 1 11 21 M 2 12 22 M 3 13 23", "0 0 0 0 0 1 2 3 0 11 12 13 0 21 22 23")>
    Public Sub ReadSubWindowResampledMarksTargetCellsOutsideTheSource(ulx As Double, uly As Double, minlon As Double, minlat As Double, maxlon As Double, maxlat As Double, columns As String, old As String)
        Dim src = WriteGrid("src", 16, 4, 4, Values(4, 4, Function(r, c) 10 * r + c + 1))
        Dim target = Hdr(4, 4)
        target.ulxmap = ulx : target.ulymap = uly
        Dim s2(,) As Short = Nothing, b2(,) As Byte = Nothing, b1() As Byte = Nothing
        WindowGrid.ReadSubWindowGeoCoords(src, s2, True, target, True, minlon, minlat, maxlon, maxlat)
        WindowGrid.ReadSubWindowGeoCoords(src, b2, True, target, True, minlon, minlat, maxlon, maxlat, 255, 255, 255)
        WindowGrid.ReadSubWindowGeoCoords_old(src, b1, True, target, True, minlon, minlat, maxlon, maxlat, 255, 255, 255)
        Dim s1() As Short = Nothing
        WindowGrid.ReadSubWindowGeoCoords(src, s1, True, target, True, minlon, minlat, maxlon, maxlat)
        Assert.Equal(columns.Replace("M", "-9999"), String.Join(" ", s2.Cast(Of Short)()))
        Assert.Equal(columns.Replace("M", "255"), String.Join(" ", b2.Cast(Of Byte)()))
        Assert.Equal(old, String.Join(" ", b1))
        Assert.Equal(old.Split(" "c).Select(Function(t) If(t = "0", "-9999", t)), s1.Select(Function(v) CStr(v)))
    End Sub

    ' 8 x 4 grid of 10 * r + 2 * c onto 4-wide cells, 4 or 2 high. A target cell averages the
    ' source cells whose centres it holds: columns 0..3 give 3 and 4..7 give 11; rows 0..3 give
    ' 15, rows 0..1 give 5 and rows 2..3 give 25. Cell (0, 7) = -9999 counts as missing and is
    ' left out: the top-right block of 16 then averages (26 * 16 - 14) / 15 = 26.8, stored as 27,
    ' and the 8-cell one (16 * 8 - 14) / 7 = 16.3, stored as 16.
    <Theory>
    <InlineData(4.0F, "18 27")>
    <InlineData(2.0F, "8 16 28 36")>
    Public Sub ReadSubWindowFromFileResampledAveragesSourceCells(ydim As Single, expected As String)
        Dim v = Values(8, 4, Function(r, c) 10 * r + 2 * c)
        v(7) = -9999
        Dim src = WriteGrid("src", 33, 8, 4, v)
        Dim target = Hdr(2, CInt(4 / ydim), 4)
        target.ydim = ydim : target.ulymap = 4
        Dim out() As Integer = Nothing
        WindowGrid.ReadSubWindowGeoCoords(src, out, True, target, True, 0, 4 - (target.nrows - 1) * ydim, 4, 4)
        Assert.Equal(expected, String.Join(" ", out))
    End Sub

    ' ---------------- Interpolate.Resample ----------------

    ''' <summary>6 x 6 (column, row) array of 10 * column + row.</summary>
    Private Shared Function Plane() As Single(,)
        Dim a(5, 5) As Single
        For c = 0 To 5 : For r = 0 To 5 : a(c, r) = 10 * c + r : Next : Next
        Return a
    End Function

    ' Onto 3 x 3 cells of size 2: target centres (1, 5) and (3, 3) lie on source corners. Nearest
    ' neighbour rounds to source cells (1, 1) and (3, 3); bilinear gives the plane's value at
    ' those points, 10 * 0.5 + 0.5 and 10 * 2.5 + 2.5. Target cell (2, 2) maps to source cell
    ' (5, 5): nearest neighbour takes its 55; it lacks the 3 x 3 neighbourhood bilinear needs
    ' and stays 0 there, as it does for techniques with no branch.
    <Theory>
    <InlineData(gisTypes.ResamplingTechnique.NearestNeighbour, 11, 33, 55)>
    <InlineData(gisTypes.ResamplingTechnique.BilinearInterpolation, 5.5, 27.5, 0)>
    <InlineData(gisTypes.ResamplingTechnique.CubicConvolution, 0, 0, 0)>
    Public Sub ResampleOntoCoarserGrid(method As gisTypes.ResamplingTechnique, first As Single, centre As Single, last As Single)
        Dim out(,) As Single = Nothing
        Dim err As String = Nothing
        Assert.True(Interpolate.Resample(Plane(), Hdr(6, 6), out, Hdr(3, 3, 2), err, method))
        Assert.Equal({first, centre, last}, {out(0, 0), out(1, 1), out(2, 2)})
    End Sub

    ' Target cell (0, 0) interpolates source cells (0..1, 0..1), here in a flat 3 x 3 patch of
    ' 2.5. With a missing range, a missing cell is replaced by the mean of the valid cells of
    ' its own 3 x 3 block (2.5 again); with 5 or more of the 9 cells around source cell (1, 1)
    ' missing, the target cell gets missingval_from.
    <Theory>
    <InlineData(1, 2.5F)>
    <InlineData(5, -1.0F)>
    Public Sub ResampleBilinearWithMissingValues(missingCells As Integer, expected As Single)
        Dim a = Plane()
        For c = 0 To 2 : For r = 0 To 2 : a(c, r) = 2.5F : Next : Next
        Dim cells = {(0, 0), (2, 2), (2, 0), (0, 2), (1, 0)}
        For i = 0 To missingCells - 1 : a(cells(i).Item1, cells(i).Item2) = -1 : Next
        Dim out(,) As Single = Nothing
        Dim err As String = Nothing
        Assert.True(Interpolate.Resample(a, Hdr(6, 6), out, Hdr(3, 3, 2), err, gisTypes.ResamplingTechnique.BilinearInterpolation, missingval_from:=-1))
        Assert.Equal(expected, out(0, 0))
    End Sub

    <Fact>
    Public Sub ResampleWindowPastImageFailsOrFillsGaps()
        Dim out(,) As Int16 = Nothing
        Dim err As String = Nothing
        Dim a(3, 2) As Int16
        For c = 0 To 3 : For r = 0 To 2 : a(c, r) = CShort(10 * r + c) : Next : Next
        Dim newhdr = Hdr(3, 3)
        newhdr.ulxmap = 2 : newhdr.ulymap = 1
        Assert.False(Interpolate.Resample(a, Hdr(4, 3), out, newhdr, err, CorrectSpatialOverflow:=False, minlon:=2, minlat:=-1, maxlon:=4, maxlat:=1))
        Assert.Contains("outside the limits", err)
        ' With CorrectSpatialOverflow, the window is cut at the grid's edges and its part inside is copied.
        Assert.True(Interpolate.Resample(a, Hdr(4, 3), out, newhdr, err, minlon:=2, minlat:=-1, maxlon:=4, maxlat:=1))
        Assert.Equal(New Short() {22, 23}, New Short() {out(0, 0), out(1, 0)})
        Assert.True(Interpolate.Resample(a, Hdr(4, 3), out, newhdr, err, FillSpatialGaps:=True, SpatialGapFillValue:=99, minlon:=2, minlat:=-1, maxlon:=4, maxlat:=1))
        Assert.Equal(New Short() {22, 23, 99, 99}, New Short() {out(0, 0), out(1, 0), out(2, 0), out(0, 1)})
    End Sub

    ' The Byte and Integer overloads on the same plane; bilinear 5.5 and 27.5 round to 6 and 28.
    ' Target cell (2, 2) maps to the edge cell (5, 5): nearest neighbour takes its 55, bilinear
    ' lacks the 3 x 3 neighbourhood and leaves 0.
    <Theory>
    <InlineData(gisTypes.ResamplingTechnique.NearestNeighbour, 11, 33, 55)>
    <InlineData(gisTypes.ResamplingTechnique.BilinearInterpolation, 6, 28, 0)>
    Public Sub ResampleByteAndIntegerOverloads(method As gisTypes.ResamplingTechnique, first As Integer, centre As Integer, last As Integer)
        Dim b(5, 5) As Byte, n(5, 5) As Integer
        For c = 0 To 5 : For r = 0 To 5 : b(c, r) = CByte(10 * c + r) : n(c, r) = 10 * c + r : Next : Next
        Dim ob(,) As Byte = Nothing, onn(,) As Integer = Nothing
        Dim err As String = Nothing
        Assert.True(Interpolate.Resample(b, Hdr(6, 6), ob, Hdr(3, 3, 2), err, method))
        Assert.True(Interpolate.Resample(n, Hdr(6, 6), onn, Hdr(3, 3, 2), err, method))
        Assert.Equal({first, centre, last}, {CInt(ob(0, 0)), CInt(ob(1, 1)), CInt(ob(2, 2))})
        Assert.Equal({first, centre, last}, {onn(0, 0), onn(1, 1), onn(2, 2)})
    End Sub

    ' Flat patch of v with source cell (0, 0) missing: its valid neighbours average v, also
    ' beyond the 16-bit range.
    <Theory>
    <InlineData(20)>
    <InlineData(40000)>
    Public Sub ResampleIntegerBilinearReplacesMissingCellByItsValidNeighbours(v As Integer)
        Dim n(5, 5) As Integer
        For c = 0 To 2 : For r = 0 To 2 : n(c, r) = v : Next : Next
        n(0, 0) = -1
        Dim o(,) As Integer = Nothing
        Dim err As String = Nothing
        Assert.True(Interpolate.Resample(n, Hdr(6, 6), o, Hdr(3, 3, 2), err, gisTypes.ResamplingTechnique.BilinearInterpolation, missingval_from:=-1))
        Assert.Equal(v, o(0, 0))
    End Sub

End Class
