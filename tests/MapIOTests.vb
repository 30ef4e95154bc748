''' <summary>
''' Grid files (BIL, FLT, ENVI and their headers), vector files (shapefile, BNA), CSV tables and
''' station files, through MapIO's public calls.
''' </summary>
Public Class MapIOTests

    Private Shared Function Hdr(ByVal ncols As Integer, ByVal nrows As Integer) As gisTypes.BilHeader
        Return New gisTypes.BilHeader With {.layout = "BIL", .ncols = ncols, .nrows = nrows, .nbands = 1,
                                            .xdim = 0.5, .ydim = 0.25, .ulxmap = 10.5, .ulymap = 50}
    End Function

    ''' <summary>
    ''' Each width is written as a 3 x 2 grid with the same header, and the file length then shows
    ''' the bytes per cell that the array's type picks. A Single array is stored as 4-byte cells and
    ''' reported as nbits 33, which is how these headers mark float cells apart from 32-bit
    ''' integers.
    ''' </summary>
    <Theory>
    <InlineData(8, 1)>
    <InlineData(16, 2)>
    <InlineData(32, 4)>
    <InlineData(33, 4)>
    Public Sub BilGridOfEachTypeIsWrittenWithItsHeaderAndReadBack(ByVal nbits As Integer, ByVal bytesPerCell As Integer)
        ' The .hdr is written beside the .bil under the same base name; ReadBil_HeaderFile and
        ' every reader below locate it from the image path.
        Dim f As String = Path.Combine(NewTempDir(), "grid.bil")
        Dim expected As Double()
        Select Case nbits
            Case 8
                Dim a As Byte() = {0, 1, 2, 200, 254, 255}
                MapIO.writeArrayToBilFile(f, a, Hdr(3, 2))
                expected = {0, 1, 2, 200, 254, 255}
            Case 16
                Dim a As Short() = {-32768, -1, 0, 1, 300, 32767}
                MapIO.writeArrayToBilFile(f, a, Hdr(3, 2))
                expected = {-32768, -1, 0, 1, 300, 32767}
            Case 32
                Dim a As Integer() = {Integer.MinValue, -70000, 0, 1, 70000, Integer.MaxValue}
                MapIO.writeArrayToBilFile(f, a, Hdr(3, 2))
                expected = {Integer.MinValue, -70000, 0, 1, 70000, Integer.MaxValue}
            Case Else
                Dim a As Single() = {-1.5F, 0, 0.25F, 3, 1000000, 7.75F}
                MapIO.writeArrayToBilFile(f, a, Hdr(3, 2))
                expected = {-1.5, 0, 0.25, 3, 1000000, 7.75}
        End Select
        ' The header is expected back with byteorder "I" (little-endian) and with xdim and ydim as
        ' Single, so 0.5 and 0.25 are compared as 0.5F and 0.25F.
        Dim h = MapIO.ReadBil_HeaderFile(f)
        Assert.Equal(New Object() {"I", nbits, 3, 2, 1, 0.5F, 0.25F, 10.5, 50.0},
                     New Object() {h.byteorder, h.nbits, h.ncols, h.nrows, h.nbands, h.xdim, h.ydim, h.ulxmap, h.ulymap})
        ' Six cells times the cell width: 6, 12, 24 and 24 bytes, so nothing besides the cells
        ' goes into the .bil itself.
        Assert.Equal(6 * bytesPerCell, New FileInfo(f).Length)
        Dim back As Double()
        MapIO.ReadAnyBilImageTo1D_DoubleArray(f, back)
        Assert.Equal(expected, back)
    End Sub

    <Fact>
    Public Sub TwoDimensionalReadIsIndexedColumnThenRow()
        Dim f As String = Path.Combine(NewTempDir(), "grid.bil")
        Dim a As Short() = {1, 2, 3, 4, 5, 6}
        MapIO.writeArrayToBilFile(f, a, Hdr(3, 2))
        Dim g As Single(,)
        ' The 2D float read is indexed (column, row). The upper bounds {2, 1} are ncols - 1 and
        ' nrows - 1.
        MapIO.ReadAnyBilImageTo2D_FloatArray(f, g)
        Assert.Equal(New Integer() {2, 1}, New Integer() {g.GetUpperBound(0), g.GetUpperBound(1)})
        ' Cells are stored row by row, so the third cell of the first row (value 3) is g(2, 0),
        ' and the first cell of the second row (value 4) is g(0, 1).
        Assert.Equal(3.0F, g(2, 0))
        Assert.Equal(4.0F, g(0, 1))
    End Sub

    <Fact>
    Public Sub NarrowerReadsClampAtTheLimitsOfTheirType()
        Dim dir As String = NewTempDir()
        ' 40000 and -50000 lie outside the Short range, so the 16-bit read must saturate at 32767
        ' and -32768 instead of wrapping.
        Dim i32 As Integer() = {40000, -50000, 7}
        MapIO.writeArrayToBilFile(Path.Combine(dir, "i.bil"), i32, Hdr(3, 1))
        Dim s As Short()
        MapIO.ReadAnyBilImageTo1D_ShortArray(Path.Combine(dir, "i.bil"), s)
        Assert.Equal(New Short() {32767, -32768, 7}, s)
        ' For the byte read, -3.7 falls to 0, 300.2 to 255, and 254.5 reads as 254.
        Dim fl As Single() = {-3.7F, 300.2F, 254.5F}
        MapIO.writeArrayToBilFile(Path.Combine(dir, "f.bil"), fl, Hdr(3, 1))
        Dim b As Byte()
        MapIO.ReadAnyBilImageTo1D_ByteArray(Path.Combine(dir, "f.bil"), b)
        Assert.Equal(New Byte() {0, 255, 254}, b)
        ' 1-bit rows of one byte each: 101 and 011.
        File.WriteAllBytes(Path.Combine(dir, "bits.bil"), {&HA0, &H60})
        ' bandrowbytes 1 pads each 3-bit row to a whole byte, so the reader takes the top three
        ' bits of each byte. The result is one byte per cell, with six cells for the 3 x 2 grid.
        File.WriteAllLines(Path.Combine(dir, "bits.hdr"), {"nbits 1", "ncols 3", "nrows 2", "bandrowbytes 1", "xdim 1", "ydim 1"})
        MapIO.ReadAnyBilImageTo1D_ByteArray(Path.Combine(dir, "bits.bil"), b)
        Assert.Equal(New Byte() {1, 0, 1, 0, 1, 1}, b)
    End Sub

    ' Big-endian cells: 01 02 is 258 and FF FE is -2 as 16 bits; 3F C0 00 00 is 1.5 as a float.
    <Theory>
    <InlineData("be.bil", New Byte() {1, 2, 255, 254}, 258, New String() {"byteorder M", "nbits 16", "ncols 2", "nrows 1", "xdim 1", "ydim 1"})>
    <InlineData("be.bil", New Byte() {0, 0, 1, 2, 255, 255, 255, 254}, 258, New String() {"byteorder M", "nbits 32", "ncols 2", "nrows 1", "xdim 1", "ydim 1"})>
    <InlineData("be.bil", New Byte() {63, 192, 0, 0, 192, 0, 0, 0}, 1.5, New String() {"byteorder M", "nbits 33", "ncols 2", "nrows 1", "xdim 1", "ydim 1"})>
    <InlineData("be.flt", New Byte() {63, 192, 0, 0, 192, 0, 0, 0}, 1.5, New String() {"byteorder msbfirst", "cellsize 1", "ncols 2", "nrows 1", "xllcorner 0", "yllcorner 0"})>
    Public Sub BigEndianGridsAreSwappedOnRead(ByVal name As String, ByVal data As Byte(), ByVal first As Double, ByVal hdrLines As String())
        ' WriteGrid puts the raw cells under the given name and the header lines next to it. The
        ' second cell of each case is -2: FF FE in 16 bits, FF FF FF FE in 32 bits, and C0 00 00
        ' 00 as a float.
        Dim f As String = WriteGrid(NewTempDir(), name, data, hdrLines)
        Dim back As Double()
        MapIO.ReadAnyBilImageTo1D_DoubleArray(f, back)
        Assert.Equal(New Double() {first, -2}, back)
        ' The 2D (column, row) float read is checked only on the .bil cases, where g(1, 0) is the
        ' second cell of the single row.
        If name.EndsWith(".bil") Then
            Dim g As Single(,)
            MapIO.ReadAnyBilImageTo2D_FloatArray(f, g)
            Assert.Equal(New Single() {CSng(first), -2}, New Single() {g(0, 0), g(1, 0)})
        End If
    End Sub

    ' A 4 x 2 grid of 1 to 8, in 8 bits, and in 16 and 32 bits little- and big-endian.
    <Theory>
    <InlineData(8, "I")>
    <InlineData(16, "I")>
    <InlineData(16, "M")>
    <InlineData(32, "I")>
    <InlineData(32, "M")>
    Public Sub RowColumnReadIsIndexedRowThenColumn(ByVal nbits As Integer, ByVal order As String)
        ' The cells 1 to 8 are built in host order by BitConverter. They are reversed for "M",
        ' which gives big-endian cells on a little-endian host.
        Dim data As New List(Of Byte)
        For v As Integer = 1 To 8
            Dim b As Byte() = If(nbits = 8, {CByte(v)}, If(nbits = 16, BitConverter.GetBytes(CShort(v)), BitConverter.GetBytes(v)))
            If order = "M" Then Array.Reverse(b)
            data.AddRange(b)
        Next
        Dim f As String = WriteGrid(NewTempDir(), "rc.bil", data.ToArray(), "byteorder " & order, "nbits " & nbits, "ncols 4", "nrows 2", "xdim 1", "ydim 1")
        ' Each width has its own overload of ReadBilImageTo2DArrayRC, chosen by the array type
        ' passed. g holds the result as a plain Array so that one set of checks can serve all
        ' three.
        Dim by As Byte(,), s As Short(,), i As Integer(,), g As Array
        If nbits = 8 Then
            MapIO.ReadBilImageTo2DArrayRC(f, by) : g = by
        ElseIf nbits = 16 Then
            MapIO.ReadBilImageTo2DArrayRC(f, s) : g = s
        Else
            MapIO.ReadBilImageTo2DArrayRC(f, i) : g = i
        End If
        ' The RC read is indexed (row, column), the reverse of ReadAnyBilImageTo2D_FloatArray, so
        ' its upper bounds are nrows - 1 = 1 and ncols - 1 = 3.
        Assert.Equal(New Integer() {1, 3}, New Integer() {g.GetUpperBound(0), g.GetUpperBound(1)})
        ' Reading g(r, c) row by row must give back 1 to 8 in file order, whatever the byte order
        ' of the cells.
        Assert.Equal(New String() {"1,2,3,4", "5,6,7,8"}, {0, 1}.Select(Function(r) String.Join(",", {0, 1, 2, 3}.Select(Function(c) g.GetValue(r, c)))))
    End Sub

    ' 64-bit big-endian cells 258, -2, 3 in one row, read into Long arrays (column, row) and
    ' (row, column).
    <Fact>
    Public Sub BigEndianCellsAreSwappedIntoLongArrays()
        ' Each Long is reversed from host order into big-endian, which gives 24 bytes for three
        ' 64-bit cells.
        Dim data As Byte() = {258L, -2L, 3L}.SelectMany(Function(v) BitConverter.GetBytes(v).Reverse()).ToArray()
        Dim f As String = WriteGrid(NewTempDir(), "be.bil", data, "byteorder M", "nbits 64", "ncols 3", "nrows 1", "xdim 1", "ydim 1")
        Dim g As Long(,), rc As Long(,)
        MapIO.ReadBilImageTo2DArray(f, g)
        MapIO.ReadBilImageTo2DArrayRC(f, rc)
        ' ReadBilImageTo2DArray fills (column, row), so the row runs along the first index, while
        ' the RC read runs it along the second.
        Assert.Equal(New Long() {258, -2, 3}, {g(0, 0), g(1, 0), g(2, 0)})
        Assert.Equal(New Long() {258, -2, 3}, {rc(0, 0), rc(0, 1), rc(0, 2)})
    End Sub

    ''' <summary>
    ''' All three ranges round-trip exactly as doubles. The cases work out as follows: 0 to 200 fits
    ''' an unsigned byte (8 bits), -1 needs a signed type (16), and 40000 is beyond Short (32).
    ''' </summary>
    <Theory>
    <InlineData(0.0F, 200.0F, 8)>
    <InlineData(-1.0F, 100.0F, 16)>
    <InlineData(1.0F, 40000.0F, 32)>
    Public Sub OptimumIntegerWriteTakesTheSmallestTypeThatHoldsTheRange(ByVal lo As Single, ByVal hi As Single, ByVal nbits As Integer)
        Dim f As String = Path.Combine(NewTempDir(), "opt.bil")
        Dim a As Single() = {lo, hi}
        ' The return value of WriteArrayToOptimumIntBilFile is checked as success, and the header
        ' it writes names the width it picked.
        Assert.True(MapIO.WriteArrayToOptimumIntBilFile(f, a, Hdr(2, 1)))
        Assert.Equal(nbits, MapIO.ReadBil_HeaderFile(f).nbits)
        Dim back As Double()
        MapIO.ReadAnyBilImageTo1D_DoubleArray(f, back)
        Assert.Equal(New Double() {lo, hi}, back)
    End Sub

    <Fact>
    Public Sub WorldFileGivesCellSizeAndCornerOfABilHeader()
        Dim dir As String = NewTempDir()
        ' This header has no xdim, ydim, ulxmap or ulymap, and some keys are padded with several
        ' spaces, so the parser has to split on runs of spaces.
        Dim f As String = WriteGrid(dir, "w.bil", New Byte() {1, 2, 3, 4}, "byteorder I", "layout   BIL", "nbits 8", "ncols   2", "nrows 2", "nbands 1")
        ' The world file gives x size, two rotation terms, y size (negative, since rows run
        ' south), and then the upper-left x and y. The header reports ydim as the positive 0.25.
        File.WriteAllLines(Path.Combine(dir, "w.blw"), {"0.5", "0", "0", "-0.25", "100.5", "20.25"})
        Dim h = MapIO.ReadBil_HeaderFile(f)
        Assert.Equal(New Object() {"BIL", 2, 0.5F, 0.25F, 100.5, 20.25},
                     New Object() {h.layout, h.ncols, h.xdim, h.ydim, h.ulxmap, h.ulymap})
    End Sub

    <Fact>
    Public Sub FltGridIsWrittenWithItsHeaderAndReadBack()
        Dim f As String = Path.Combine(NewTempDir(), "g.flt")
        Dim hd = Hdr(3, 2)
        ' ydim is set to differ from the 0.25 in Hdr, so the lower-left corner worked out in the
        ' comment below depends on it.
        hd.ydim = 0.5
        Dim a As Single() = {1.5F, -2, 3.25F, 4, 5, 6}
        MapIO.writeArrayTofltFile(f, a, hd)
        ' yllcorner is 50 - 0.5 * (2 - 1) = 49.5, and the reader moves it back up to 50.
        Dim h = MapIO.ReadFlt_HeaderFile(f)
        ' The FLT header comes back as little-endian float (nbits 33), with -32768 as the missing
        ' value even though Hdr sets none.
        Assert.Equal(New Object() {"I", 33, 3, 2, 0.5F, 0.5F, 10.5, 50.0, -32768},
                     New Object() {h.byteorder, h.nbits, h.ncols, h.nrows, h.xdim, h.ydim, h.ulxmap, h.ulymap, h.missingvalue})
        ' ReadBilOrFloat_Headerfile picks the FLT parser for this path, since it reports the float
        ' width.
        Assert.Equal(33, MapIO.ReadBilOrFloat_Headerfile(f).nbits)
        Dim back As Single()
        MapIO.ReadAnyBilImageTo1D_FloatArray(f, back)
        Assert.Equal(a, back)
    End Sub

    ' ENVI data type 2 is 16-bit and 4 is float; byte order 0 is little-endian and 1 big-endian.
    <Theory>
    <InlineData(2, 0, New Byte() {2, 1, 254, 255}, 258, 16, "I")>
    <InlineData(2, 1, New Byte() {1, 2, 255, 254}, 258, 16, "M")>
    <InlineData(4, 1, New Byte() {63, 192, 0, 0, 192, 0, 0, 0}, 1.5, 33, "M")>
    Public Sub EnviImageIsReadWithItsHeader(ByVal dataType As Integer, ByVal byteOrder As Integer, ByVal data As Byte(), ByVal first As Double, ByVal nbits As Integer, ByVal bilOrder As String)
        ' The ENVI header shares the image's base name, with .hdr in place of .img.
        Dim dir As String = NewTempDir()
        Dim f As String = Path.Combine(dir, "scene.img")
        File.WriteAllBytes(f, data)
        File.WriteAllLines(Path.Combine(dir, "scene.hdr"), {"ENVI", "samples = 2", "lines = 1", "bands = 1", "header offset = 0",
            "data type = " & dataType, "interleave = bsq", "byte order = " & byteOrder,
            "map info = {Geographic Lat/Lon, 1, 1, 10.0, 50.0, 0.5, 0.25, WGS-84, units=Degrees}", "data ignore value = -9999"})
        Dim img As gisTypes.ArraySet
        Dim kind As gisTypes.ImageDataType
        Dim eh As gisTypes.ENVIheader
        ' ReadENVIdata returns the cells in whichever ArraySet field matches the data type, and
        ' reports that type in kind.
        MapIO.ReadENVIdata(f, img, kind, eh)
        If dataType = 2 Then
            Assert.Equal(gisTypes.ImageDataType.ShortType, kind)
            Assert.Equal(New Short() {258, -2}, img.aShort)
        Else
            Assert.Equal(gisTypes.ImageDataType.SingleType, kind)
            Assert.Equal(New Single() {1.5F, -2}, img.aSingle)
        End If
        ' ReadENVI2BILheader works only from the parsed ENVIheader. Interleave is carried over as
        ' the layout ("bsq"), byte order 0 or 1 becomes "I" or "M", and data ignore value becomes
        ' missingvalue.
        Dim h = MapIO.ReadENVI2BILheader(eh)
        Assert.Equal(New Object() {bilOrder, "bsq", nbits, 2, 1, 1, 10.0, 50.0, 0.5F, 0.25F, -9999},
                     New Object() {h.byteorder, h.layout, h.nbits, h.ncols, h.nrows, h.nbands, h.ulxmap, h.ulymap, h.xdim, h.ydim, h.missingvalue})
    End Sub

    ' Big-endian unsigned cells of 2, 4 and 8 bytes (data types 12, 13 and 15) are swapped as such.
    <Theory>
    <InlineData(12, New Byte() {1, 2})>
    <InlineData(13, New Byte() {0, 0, 1, 2})>
    <InlineData(15, New Byte() {0, 0, 0, 0, 0, 0, 1, 2})>
    Public Sub BigEndianUnsignedEnviCellsAreSwapped(ByVal dataType As Integer, ByVal data As Byte())
        Dim dir As String = NewTempDir()
        File.WriteAllBytes(Path.Combine(dir, "u.img"), data)
        File.WriteAllLines(Path.Combine(dir, "u.hdr"), {"ENVI", "samples = 1", "lines = 1", "bands = 1", "header offset = 0",
            "data type = " & dataType, "interleave = bsq", "byte order = 1"})
        Dim img As gisTypes.ArraySet, kind As gisTypes.ImageDataType, eh As gisTypes.ENVIheader
        MapIO.ReadENVIdata(Path.Combine(dir, "u.img"), img, kind, eh)
        ' Each unsigned cell must come back as 258 whatever its width. Comparing as Decimal lets
        ' the UShort, UInteger and ULong fields meet one expected value.
        Assert.Equal(258D, If(dataType = 12, img.aUShort(0), If(dataType = 13, img.aUInt(0), CDec(img.aULong(0)))))
    End Sub

    <Fact>
    Public Sub HeaderThatIsNotEnviIsClosedAndCanBeReadAgain()
        Dim f As String = Path.Combine(NewTempDir(), "scene.img")
        ' The .hdr here is a BIL-style header whose first line is not ENVI, and ReadENVIheader
        ' gives Samples 0 for it.
        File.WriteAllLines(Path.ChangeExtension(f, ".hdr"), {"ncols 2", "nrows 1"})
        Assert.Equal(0, MapIO.ReadENVIheader(f).Samples)
        ' The second call reads the same header again and must get the same result, so the first
        ' call has to leave the file readable.
        Assert.Equal(0, MapIO.ReadENVIheader(f).Samples)
    End Sub

    ''' <summary>Runs work in the de-DE region, whose decimal mark is a comma and whose lists are split at semicolons.</summary>
    Friend Shared Sub InGermanRegion(ByVal work As Action)
        ' The thread's culture is saved so that the Finally block can restore it even when work
        ' throws. The change affects only the current thread.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        Try
            work()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub EnviHeaderIsReadAlikeInAnyRegion()
        Dim f As String = Path.Combine(NewTempDir(), "scene.img")
        ' In de-DE the point is a group separator, so a parse that follows the current culture
        ' would read 10.5 as 105. The expected values hold only if the header is parsed
        ' independently of the culture.
        File.WriteAllLines(Path.ChangeExtension(f, ".hdr"), {"ENVI", "samples = 2", "map info = {Geographic Lat/Lon, 1, 1, 10.5, 50.25, 0.5, 0.25, WGS-84, units=Degrees}",
                                                             "pixel size = {0.5, 0.25, units=Degrees}", "data ignore value = -9999.5"})
        Dim h As gisTypes.ENVIheader
        InGermanRegion(Sub() h = MapIO.ReadENVIheader(f))
        Assert.Equal(New Double() {10.5, 50.25, 0.5, 0.25, 0.5, 0.25, -9999.5},
                     New Double() {h.MapInfo.ulxmap, h.MapInfo.ulymap, h.MapInfo.xdim, h.MapInfo.ydim, h.pixelSize.x_size, h.pixelSize.y_size, h.dataIgnoreValue})
    End Sub

    <Theory>
    <InlineData("a.bil", True)>
    <InlineData("nohdr.bil", False)>
    <InlineData("a.shp", True)>
    <InlineData("nodbf.shp", False)>
    <InlineData("a.iml", True)>
    <InlineData("a.txt", False)>
    Public Sub IsGisFileChecksTheHeaderOrCompanionFiles(ByVal name As String, ByVal expected As Boolean)
        Dim dir As String = NewTempDir()
        Dim f As String = Path.Combine(dir, name)
        ' Every case starts with a one-byte file under the name. The helpers that follow add the
        ' header or companion files, or replace the file.
        File.WriteAllText(f, "x")
        Select Case name
            ' WriteGrid rewrites a.bil and adds a.hdr, while nohdr.bil is left without one and
            ' must give False.
            Case "a.bil" : WriteGrid(dir, name, New Byte() {1}, "nbits 8", "ncols 1", "nrows 1", "xdim 1", "ydim 1")
            ' A .shp is accepted with both .shx and .dbf present. nodbf.shp has only the .shx and
            ' must give False.
            Case "a.shp" : File.WriteAllText(Path.Combine(dir, "a.shx"), "") : File.WriteAllText(Path.Combine(dir, "a.dbf"), "")
            Case "nodbf.shp" : File.WriteAllText(Path.Combine(dir, "nodbf.shx"), "")
            Case "a.iml"
                ' The placeholder is removed so that writeNewWindispFileFromData creates the .iml
                ' from the two cells and their header. a.txt matches no case and gives False.
                File.Delete(f)
                Dim wd As New gisTypes.WindispHeader With {.Projection = 3, .Height = 1, .Width = 2, .DX = 0.1, .DY = 0.1}
                Call New ConvertImgDataTypes().writeNewWindispFileFromData(New Byte() {7, 8}, wd, f)
        End Select
        Assert.Equal(expected, MapIO.IsGisFile(f))
    End Sub

    ' BNA texts exactly as write_bna writes them: points, lines (negative counts) and polygons.
    Private Shared Function BnaText(ByVal kind As String) As String
        ' Vertex lines use a point and comma, names are quoted, and lines end with vbLf. out.bna
        ' is compared with this text character for character, so write_bna must produce exactly
        ' this form.
        Select Case kind
            Case "points" : Return """P1"",""a"",1" & vbLf & "10.5,20" & vbLf & """P2"",""b"",1" & vbLf & "11,21.25" & vbLf
            Case "lines" : Return """L1"",""r"",-3" & vbLf & "0,0" & vbLf & "1,1" & vbLf & "2,0.5" & vbLf & """L2"",""s"",-2" & vbLf & "5,5" & vbLf & "6,4" & vbLf
            Case Else : Return """A"",""x"",4" & vbLf & "0,0" & vbLf & "0,2" & vbLf & "3,2" & vbLf & "0,0" & vbLf & """B"",""y"",3" & vbLf & "5,5" & vbLf & "6,-1" & vbLf & "5,5" & vbLf
        End Select
    End Function

    ''' <summary>
    ''' nverts is the total over both features (2, 3 + 2 and 4 + 3). start2 is the 1-based index of
    ''' feature 2's first vertex, and the last four values are the bounding box over all vertices.
    ''' </summary>
    <Theory>
    <InlineData("points", gisTypes.ShapeType.Point, 2, 2, "P2", 11, 21.25, 10.5, 21.25, 11, 20)>
    <InlineData("lines", gisTypes.ShapeType.PolyLine, 5, 4, "L2", 6, 4, 0, 5, 6, 0)>
    <InlineData("polygons", gisTypes.ShapeType.Polygon, 7, 5, "B", 5, 5, 0, 5, 6, -1)>
    Public Sub BnaFileIsReadAsVectorFileAndWrittenBack(ByVal kind As String, ByVal type As gisTypes.ShapeType, ByVal nverts As Integer, ByVal start2 As Integer,
                                                      ByVal name2 As String, ByVal lastX As Double, ByVal lastY As Double,
                                                      ByVal ulx As Double, ByVal uly As Double, ByVal lrx As Double, ByVal lry As Double)
        Dim dir As String = NewTempDir()
        File.WriteAllText(Path.Combine(dir, "in.bna"), BnaText(kind))
        Dim m As gisTypes.VectorMapSet
        Assert.True(MapIO.ReadVectorFile(m, Path.Combine(dir, "in.bna")))
        ' FeatureVertices is (coordinate, vertex) with x in row 1 and y in row 2, and
        ' Featurenames(1, 2) is the first name field of feature 2. The corner rule is shown by the
        ' polygons: x spans 0 to 6 and y spans -1 to 5, so UL is (0, 5) and LR is (6, -1).
        Assert.Equal(New Object() {type, 2, CLng(nverts), start2, name2, lastX, lastY, ulx, uly, lrx, lry},
                     New Object() {m.MapFeaturesType, m.NumFeatures, m.TotalNumVertices, m.featureIndex(2), m.Featurenames(1, 2),
                                   m.FeatureVertices(1, nverts), m.FeatureVertices(2, nverts), m.MapUL.X, m.MapUL.Y, m.MapLR.X, m.MapLR.Y})
        MapIO.write_bna(m, Path.Combine(dir, "out.bna"))
        Assert.Equal(BnaText(kind), File.ReadAllText(Path.Combine(dir, "out.bna")))
        Dim m2 As gisTypes.VectorMapSet
        ' ReadBNA2 reads the same input and must build the same vertex arrays, indexes and
        ' per-feature corners as ReadVectorFile.
        MapIO.ReadBNA2(m2, Path.Combine(dir, "in.bna"))
        AssertSameFeatures(m, m2)
    End Sub

    ' ReadBNA_old takes the fields at commas, whatever the region's list separator.
    <Fact>
    Public Sub OldBnaReaderReadsACommaBnaInAnyRegion()
        Dim f As String = Path.Combine(NewTempDir(), "in.bna")
        File.WriteAllText(f, BnaText("polygons"))
        Dim m As gisTypes.VectorMapSet
        ' Under de-DE the list separator is a semicolon, and the counts and numbers must still
        ' parse from the comma-separated text.
        InGermanRegion(Sub() MapIO.ReadBNA_old(m, f))
        ' Vertex 6 is the second vertex of polygon B, since A occupies vertices 1 to 4, so it is
        ' (6, -1).
        Assert.Equal(New Object() {2, 7L, "B", 6.0, -1.0}, New Object() {m.NumFeatures, m.TotalNumVertices, m.Featurenames(1, 2), m.FeatureVertices(1, 6), m.FeatureVertices(2, 6)})
    End Sub

    <Fact>
    Public Sub BnaNamesBecomeADataTable()
        Dim f As String = Path.Combine(NewTempDir(), "names.bna")
        ' The Primary column stays String even though the first name ("1") is numeric. The
        ' Secondary column ("10", "20") becomes Integer.
        File.WriteAllText(f, """1"",""10"",1" & vbLf & "0,0" & vbLf & """Lake"",""20"",1" & vbLf & "1,1" & vbLf)
        Dim dt = MapIO.ReadBNAtoDataTable(f)
        Assert.Equal(New Object() {"Primary", GetType(String), "Secondary", GetType(Integer), 2},
                     New Object() {dt.Columns(0).ColumnName, dt.Columns(0).DataType, dt.Columns(1).ColumnName, dt.Columns(1).DataType, dt.Rows.Count})
        Assert.Equal(New Object() {"Lake", 20}, dt.Rows(1).ItemArray)
    End Sub

    ' The .dbf step of both WriteShapefile and ReadShapefile goes through Jet OLE DB, which Mono
    ' lacks. It comes after the geometry in both: with no table the writer stops at adding it to a
    ' DataSet, and with no .dbf (and a base name over 8 characters) the reader stops at copying it.
    <Theory>
    <InlineData("points")>
    <InlineData("lines")>
    <InlineData("polygons")>
    Public Sub ShapefileGeometryIsWrittenAndReadBack(ByVal kind As String)
        Dim dir As String = NewTempDir()
        File.WriteAllText(Path.Combine(dir, "in.bna"), BnaText(kind))
        Dim m As gisTypes.VectorMapSet
        MapIO.ReadVectorFile(m, Path.Combine(dir, "in.bna"))
        ' With no table, WriteShapefile throws ArgumentNullException after the .shp and .shx have
        ' been written. The check below relies on that order.
        m.MapDataTable = Nothing
        Dim shp As String = Path.Combine(dir, "shapes_out.shp")
        Assert.Throws(Of ArgumentNullException)(Sub() MapIO.WriteShapefile(m, shp))
        Dim r As gisTypes.VectorMapSet
        ' ReadShapefile throws when it reaches the .dbf, but r is passed by reference and already
        ' holds the geometry that the checks compare.
        Assert.Throws(Of FileNotFoundException)(Sub() MapIO.ReadShapefile(r, shp))
        Assert.Equal(New Object() {m.MapFeaturesType, m.NumFeatures, m.MapUL, m.MapLR},
                     New Object() {r.MapFeaturesType, r.NumFeatures, r.MapUL, r.MapLR})
        AssertSameFeatures(m, r)
    End Sub

    ' Offset and content length of records 1 and 2 in the .shx, in words. The content leaves out
    ' the 8-byte record header: 20 bytes for a point, 44 + 4 per part + 16 per vertex otherwise.
    <Theory>
    <InlineData("points", New Integer() {50, 10, 64, 10})>
    <InlineData("polygons", New Integer() {50, 56, 110, 48})>
    Public Sub ShapefileRecordsAreNumberedFromOneAndGiveTheLengthOfTheirContent(ByVal kind As String, ByVal index As Integer())
        Dim dir As String = NewTempDir()
        File.WriteAllText(Path.Combine(dir, "in.bna"), BnaText(kind))
        Dim m As gisTypes.VectorMapSet
        MapIO.ReadVectorFile(m, Path.Combine(dir, "in.bna"))
        m.MapDataTable = Nothing
        Assert.Throws(Of ArgumentNullException)(Sub() MapIO.WriteShapefile(m, Path.Combine(dir, "out.shp")))
        Dim shp As Byte() = File.ReadAllBytes(Path.Combine(dir, "out.shp")), shx As Byte() = File.ReadAllBytes(Path.Combine(dir, "out.shx"))
        ' Shapefile offsets and lengths are big-endian Int32s, so each one is read in host order
        ' and then swapped.
        Dim Big = Function(b As Byte(), at As Integer) System.Net.IPAddress.NetworkToHostOrder(BitConverter.ToInt32(b, at))
        ' The .shx begins with a 100-byte header, so its first entry sits at byte 100 and record 1
        ' at word 50. Each entry is an offset and a content length. For polygons, record 1 is 44 +
        ' 4 + 16 x 4 = 112 bytes, which is 56 words, so record 2 starts at 50 + 4 + 56 = 110.
        Assert.Equal(index, {Big(shx, 100), Big(shx, 104), Big(shx, 108), Big(shx, 112)})
        ' Each .shp record header, found at twice its word offset, gives the 1-based record number
        ' followed by the same content length as the index.
        Assert.Equal({1, index(1), 2, index(3)}, {Big(shp, index(0) * 2), Big(shp, index(0) * 2 + 4), Big(shp, index(2) * 2), Big(shp, index(2) * 2 + 4)})
        ' The .shp ends right after the last record: its offset plus the 4-word header plus its
        ' content, times 2 bytes. For points this is 2 x (64 + 4 + 10) = 156.
        Assert.Equal(shp.Length, 2 * (index(2) + 4 + index(3)))
    End Sub

    ' The two lines of 3 and 2 vertices with M, and with Z and M: 60 + 24 per vertex, and
    ' 76 + 32 per vertex, bytes of content after a part index of 4.
    <Theory>
    <InlineData(gisTypes.ShapeType.PolyLineM, New Integer() {50, 68, 122, 56})>
    <InlineData(gisTypes.ShapeType.PolyLineZ, New Integer() {50, 88, 142, 72})>
    Public Sub MeasuredLineRecordsGiveTheLengthOfTheirContent(ByVal type As gisTypes.ShapeType, ByVal index As Integer())
        Dim dir As String = NewTempDir()
        File.WriteAllText(Path.Combine(dir, "in.bna"), BnaText("lines"))
        Dim m As gisTypes.VectorMapSet
        MapIO.ReadVectorFile(m, Path.Combine(dir, "in.bna"))
        m.MapFeaturesType = type
        ' The M and Z bounds are sized for features 1 and 2, and the value arrays for vertices 1
        ' to 5, leaving index 0 unused. All values stay zero because only the lengths are checked.
        m.FeatureMmin = New Double(2) {} : m.FeatureMmax = New Double(2) {} : m.FeatureZmin = New Double(2) {} : m.FeatureZmax = New Double(2) {}
        m.M_values = New Double(5) {} : m.Z_values = New Double(5) {}
        m.MapDataTable = Nothing
        Assert.Throws(Of ArgumentNullException)(Sub() MapIO.WriteShapefile(m, Path.Combine(dir, "out.shp")))
        Dim shx As Byte() = File.ReadAllBytes(Path.Combine(dir, "out.shx"))
        Assert.Equal(index, {100, 104, 108, 112}.Select(Function(at) System.Net.IPAddress.NetworkToHostOrder(BitConverter.ToInt32(shx, at))))
        Assert.Equal(New FileInfo(Path.Combine(dir, "out.shp")).Length, 2 * (index(2) + 4 + index(3)))
    End Sub

    ' MultiPoint records of 3 and 2 points: 40 bytes of type, box and count and 16 per point.
    <Fact>
    Public Sub MultiPointShapefileRecordsFollowOneAnotherAndReadBack()
        Dim dir As String = NewTempDir()
        File.WriteAllText(Path.Combine(dir, "in.bna"), BnaText("lines"))
        Dim m As gisTypes.VectorMapSet
        MapIO.ReadVectorFile(m, Path.Combine(dir, "in.bna"))
        m.MapFeaturesType = gisTypes.ShapeType.MultiPoint
        ' Each feature becomes one MultiPoint record holding its own vertices: 3 for the first
        ' line and 2 for the second. Index 0 is left unused.
        m.featureNumberOfSubFeatures = {0, 3, 2}
        m.MapDataTable = Nothing
        Assert.Throws(Of ArgumentNullException)(Sub() MapIO.WriteShapefile(m, Path.Combine(dir, "mp.shp")))
        Dim shx As Byte() = File.ReadAllBytes(Path.Combine(dir, "mp.shx"))
        ' Record 1 is 40 + 16 x 3 = 88 bytes, or 44 words, so record 2 starts at 50 + 4 + 44 = 98.
        ' It holds 40 + 32 = 72 bytes, or 36 words.
        Assert.Equal({50, 44, 98, 36}, {100, 104, 108, 112}.Select(Function(at) System.Net.IPAddress.NetworkToHostOrder(BitConverter.ToInt32(shx, at))))
        Dim r As gisTypes.VectorMapSet
        MapIO.ReadShapefile3(r, Path.Combine(dir, "mp.shp"))
        AssertSameFeatures(m, r)
    End Sub

    <Theory>
    <InlineData(gisTypes.ShapeType.Point)>
    <InlineData(gisTypes.ShapeType.PointM)>
    Public Sub PointShapefileIsReadIntoTheMapSetByReadShapefile3(ByVal type As gisTypes.ShapeType)
        Dim dir As String = NewTempDir()
        File.WriteAllText(Path.Combine(dir, "in.bna"), BnaText("points"))
        Dim m As gisTypes.VectorMapSet
        MapIO.ReadVectorFile(m, Path.Combine(dir, "in.bna"))
        m.MapFeaturesType = type
        ' One M value per point at indexes 1 and 2. For the plain Point case they are not written.
        m.M_values = {0, 5, 6}
        m.MapDataTable = Nothing
        Assert.Throws(Of ArgumentNullException)(Sub() MapIO.WriteShapefile(m, Path.Combine(dir, "points_out.shp")))
        Dim r As gisTypes.VectorMapSet
        MapIO.ReadShapefile3(r, Path.Combine(dir, "points_out.shp"))
        ' Each point counts as one vertex, so two points give TotalNumVertices 2. The map corners
        ' must survive the write and the read.
        Assert.Equal(New Object() {type, 2, 2L, m.MapUL, m.MapLR}, New Object() {r.MapFeaturesType, r.NumFeatures, r.TotalNumVertices, r.MapUL, r.MapLR})
        AssertSameFeatures(m, r)
        Dim r2 As gisTypes.VectorMapSet
        ' ReadShapefile stops at the missing .dbf but has already filled r2 with the same two
        ' points.
        Assert.Throws(Of FileNotFoundException)(Sub() MapIO.ReadShapefile(r2, Path.Combine(dir, "points_out.shp")))
        Assert.Equal(2L, r2.TotalNumVertices)
        AssertSameFeatures(m, r2)
    End Sub

    ' The features of r (vertices, their index and counts, corners) are those of m.
    Private Shared Sub AssertSameFeatures(ByVal m As gisTypes.VectorMapSet, ByVal r As gisTypes.VectorMapSet)
        ' Only geometry is compared: the vertex arrays, feature start indexes, vertex counts and
        ' per-feature corners. Names, types and the data table are left to the callers.
        Assert.Equal(m.FeatureVertices, r.FeatureVertices)
        Assert.Equal(m.featureIndex, r.featureIndex)
        Assert.Equal(m.featureNumberOfVertices, r.featureNumberOfVertices)
        Assert.Equal(m.FeatureUL, r.FeatureUL)
        Assert.Equal(m.FeatureLR, r.FeatureLR)
    End Sub

    <Fact>
    Public Sub CsvBecomesATypedDataTable()
        Dim f As String = Path.Combine(NewTempDir(), "t.csv")
        ' The padding around " count " and " c " and the blank cells test trimming and empty
        ' values. Each column's type is inferred from its non-empty cells, which gives String,
        ' Integer (1, 3) and Double (1.5, 2).
        File.WriteAllText(f, "name, count ,value" & vbLf & "a,1,1.5" & vbLf & "b, ,2" & vbLf & " c ,3," & vbLf)
        Dim dt = MapIO.ReadDataTables.ReadCSVtoDataTable(f)
        Assert.Equal(New Object() {"name", "count", "value", GetType(String), GetType(Integer), GetType(Double), 3},
                     New Object() {dt.Columns(0).ColumnName, dt.Columns(1).ColumnName, dt.Columns(2).ColumnName,
                                   dt.Columns(0).DataType, dt.Columns(1).DataType, dt.Columns(2).DataType, dt.Rows.Count})
        Assert.Equal(New Object() {"a", 1, 1.5}, dt.Rows(0).ItemArray)
        ' A blank cell, such as the empty last value of row 3 or the blank count in row 2, becomes
        ' DBNull and does not affect the column's type.
        Assert.Equal(New Object() {"c", 3, DBNull.Value}, dt.Rows(2).ItemArray)
        Assert.Equal(DBNull.Value, dt.Rows(1)("count"))
        ' The overload taking a column name and a type overrides the inferred type for that column
        ' only.
        Assert.Equal(GetType(String), MapIO.ReadDataTables.ReadCSVtoDataTable(f, "count", GetType(String)).Columns(1).DataType)
        ' A trailing empty line must not add a row, so the count stays 3.
        File.AppendAllText(f, vbLf)
        Assert.Equal(3, MapIO.ReadDataTables.ReadCSVtoDataTable(f).Rows.Count)
    End Sub

    <Fact>
    Public Sub StationFileGivesCoordinatesValuesAndNames()
        Dim f As String = Path.Combine(NewTempDir(), "stn.csv")
        ' Rows of three fields are x, y, value. A fourth leading field is taken as the station
        ' name. Without a missing value argument, -9999 is kept as a value.
        File.WriteAllText(f, "1.5,2.5,10" & vbLf & "StnB,3,4,20" & vbLf & "5,6,-9999" & vbLf)
        Dim xy As Double(,), v As Double(), names As String()
        Assert.Equal(3, MapIO.read_xyz(xy, v, f, ",", names))
        ' The result arrays are 1-based: xy is (station, coordinate), and v(0) and names(0) stay
        ' unused.
        Assert.Equal(New Double() {1.5, 2.5, 3, 4, 5, 6}, New Double() {xy(1, 1), xy(1, 2), xy(2, 1), xy(2, 2), xy(3, 1), xy(3, 2)})
        Assert.Equal(New Double() {0, 10, 20, -9999}, v)
        ' A row with no name gets "Stn " followed by its row number, so the first and third rows
        ' become Stn 1 and Stn 3.
        Assert.Equal(New String() {Nothing, "Stn 1", "StnB", "Stn 3"}, names)
    End Sub

    <Fact>
    Public Sub StationFileSkipsMissingValuesAndRejectsText()
        Dim dir As String = NewTempDir()
        File.WriteAllText(Path.Combine(dir, "a.csv"), "1.5,2.5,10" & vbLf & "5,6,-9999" & vbLf & "StnB,3,4,20" & vbLf)
        Dim xy As Double(,), v As Double(), names As String()
        ' With -9999 as the missing value, the second row is dropped and the count falls to 2. The
        ' named row moves up to position 2, so xy(2, 1) is its x of 3.
        Assert.Equal(2, MapIO.read_xyz(xy, v, Path.Combine(dir, "a.csv"), ",", -9999, names))
        Assert.Equal(New Double() {0, 10, 20}, v)
        Assert.Equal(3.0, xy(2, 1))
        File.WriteAllText(Path.Combine(dir, "b.csv"), "name,x,y,z" & vbLf & "StnB,3,4,20" & vbLf)
        ' A header row of text makes read_xyz return 0 for the whole file, not just skip the row,
        ' so the following StnB row is not counted either.
        Assert.Equal(0, MapIO.read_xyz(xy, v, Path.Combine(dir, "b.csv"), ",", -9999, names))
    End Sub

    ' A row is left out when all of its values are missing; its coordinates are not values.
    <Fact>
    Public Sub MultiValueStationFileSkipsRowsWhoseValuesAreAllMissing()
        Dim f As String = Path.Combine(NewTempDir(), "multi.csv")
        File.WriteAllText(f, "1,2,-9999,-9999" & vbLf & "3,4,5,-9999" & vbLf)
        Dim xy As Double(,), z As Double(,), nz As Integer
        ' nz comes back as the number of value columns (2 here). Only the first row is dropped,
        ' because both of its values are -9999.
        Assert.Equal(1, MapIO.read_xy_multi_z(xy, z, f, nz, ",", -9999))
        ' A row with at least one real value is kept with its missing values as they are, so z(1,
        ' 2) is still -9999.
        Assert.Equal(New Double() {3, 4, 5, -9999}, New Double() {xy(1, 1), xy(1, 2), z(1, 1), z(1, 2)})
    End Sub

    ' A big-endian TIFF whose BYTE, ASCII, SHORT, LONG and RATIONAL entries are too long for their
    ' field, so each field holds the offset of its values, which follow the directory at 8.
    <Fact>
    Public Sub BigEndianTiffDirectoryIsRead()
        ' The file starts with the header bytes, then the directory offset 8, then a 2-byte count
        ' of six entries.
        Dim b As New List(Of Byte)(New Byte() {77, 77, 0, 42, 0, 0, 0, 8, 0, 6})
        ' be writes the low n bytes of v most significant first, for example be(92, 4) gives 0, 0,
        ' 0, 92.
        Dim be = Function(v As Long, n As Integer) Enumerable.Range(0, n).Select(Function(k) CByte((v >> (8 * (n - 1 - k))) And 255))
        ' Each entry is tag, type, count and a 4-byte field. The first field holds a single SHORT
        ' of 5, shifted into the upper two bytes, where a big-endian reader finds it. The other
        ' offsets follow from the layout: 8 + 2 + 6 x 12 + 4 = 86 for the text, then 86 + 6 = 92,
        ' 92 + 3 x 2 = 98, 98 + 2 x 4 = 106 and 106 + 8 = 114.
        For Each e In {({256, 3, 1, 5 << 16}), ({258, 3, 3, 92}), ({270, 2, 6, 86}), ({273, 4, 2, 98}), ({282, 5, 1, 106}), ({700, 1, 5, 114})}
            b.AddRange(be(e(0), 2)) : b.AddRange(be(e(1), 2)) : b.AddRange(be(e(2), 4)) : b.AddRange(be(e(3), 4))
        Next
        ' A next-directory offset of 0 ends the chain after this single directory.
        b.AddRange(be(0, 4))
        b.AddRange(Text.Encoding.ASCII.GetBytes("hello" & vbNullChar))
        For Each v In {8, 8, 8} : b.AddRange(be(v, 2)) : Next
        ' These are the two LONG values at 98, followed by the RATIONAL at 106 as a numerator and
        ' a denominator.
        For Each v In {200, 300, 72, 1} : b.AddRange(be(v, 4)) : Next
        b.AddRange({1, 2, 3, 4, 5})
        Dim f As String = Path.Combine(NewTempDir(), "be.tif")
        File.WriteAllBytes(f, b.ToArray())
        Dim m As gisTypes.RasterMapSet
        ' ReadTiff takes the map set by reference and parses the directory from this file.
        MapIO.ReadTiff(m, f)
    End Sub

End Class
