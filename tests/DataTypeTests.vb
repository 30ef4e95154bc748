''' <summary>
''' ChangeDataPrecision's conversions between grid array types, and ConvertImgDataTypes' BIL,
''' text and WinDisp conversions.
''' </summary>
Public Class DataTypeTests

    <Fact>
    Public Sub ConvertTo8bitClampsAtZeroAnd255()
        ' For Short, -1 clamps to 0 and 256 to 255. For Double, -0.4 gives 0, 254.5 rounds half to
        ' even to 254, 255.4 gives 255 and NaN gives 0.
        Dim s As Short() = {-1, 0, 255, 256}, d As Double() = {-0.4, 254.5, 255.4, Double.NaN}, b As Byte()
        ' The output array is assigned by the call; it is not allocated here.
        ChangeDataPrecision.ConvertTo8bit(s, b)
        Assert.Equal(New Byte() {0, 0, 255, 255}, b)
        ChangeDataPrecision.ConvertTo8bit(d, b)
        Assert.Equal(New Byte() {0, 254, 255, 0}, b)
    End Sub

    <Fact>
    Public Sub ConvertTo16bitClampsAtTheInt16Limits()
        ' Single values round half to even before clamping, so 2.5 becomes 2 and 3.5 becomes 4.
        ' UShort 40000 is over 32767 and clamps.
        Dim i As Integer() = {-40000, -32768, 32767, 70000}, f As Single() = {2.5F, 3.5F, 40000, -1000000}, u As UShort() = {40000, 5}, o As Short()
        ChangeDataPrecision.ConvertTo16bit(i, o)
        Assert.Equal(New Short() {-32768, -32768, 32767, 32767}, o)
        ChangeDataPrecision.ConvertTo16bit(f, o)
        Assert.Equal(New Short() {2, 4, 32767, -32768}, o)
        ChangeDataPrecision.ConvertTo16bit(u, o)
        Assert.Equal(New Short() {32767, 5}, o)
    End Sub

    ' CSng(Integer.MaxValue) is 2^31, one above the Int32 maximum.
    <Fact>
    Public Sub ConvertTo32bitClampsAtTheInt32Limits()
        ' -3.0E+9 clamps to the minimum and 0.5 rounds to 0. 2147483647.4 rounds to exactly the
        ' maximum, and -1.5 rounds half to even to -2.
        Dim l As Long() = {-3000000000L, 5, 3000000000L}, f As Single() = {CSng(Integer.MaxValue), -3.0E+9F, 0.5F}, d As Double() = {2147483647.4, -1.5}, o As Integer()
        ChangeDataPrecision.ConvertTo32bit(l, o)
        Assert.Equal(New Integer() {Integer.MinValue, 5, Integer.MaxValue}, o)
        ChangeDataPrecision.ConvertTo32bit(f, o)
        Assert.Equal(New Integer() {Integer.MaxValue, Integer.MinValue, 0}, o)
        ChangeDataPrecision.ConvertTo32bit(d, o)
        Assert.Equal(New Integer() {Integer.MaxValue, -2}, o)
    End Sub

    <Fact>
    Public Sub ConvertTo64bitClampsAtTheInt64Limits()
        ' CDbl(Long.MaxValue) and CSng(Long.MaxValue) are 2^63, one above the Int64 maximum, so
        ' they clamp like 1.0E+19. ULong.MaxValue clamps too, and 2.5 rounds to 2.
        Dim d As Double() = {1.0E+19, CDbl(Long.MaxValue), -1.0E+19, 2.5}, f As Single() = {CSng(Long.MaxValue)}, u As ULong() = {ULong.MaxValue}, o As Long()
        ChangeDataPrecision.ConvertTo64bit(d, o)
        Assert.Equal(New Long() {Long.MaxValue, Long.MaxValue, Long.MinValue, 2}, o)
        ChangeDataPrecision.ConvertTo64bit(f, o)
        Assert.Equal(New Long() {Long.MaxValue}, o)
        ChangeDataPrecision.ConvertTo64bit(u, o)
        Assert.Equal(New Long() {Long.MaxValue}, o)
    End Sub

    <Fact>
    Public Sub ConvertToFloatAndDoubleClampAtTheirFiniteLimits()
        ' 1.0E+39 is beyond Single's range and clamps to its finite limits. Single infinity
        ' becomes Double.MaxValue and NaN becomes Double.MinValue.
        Dim d As Double() = {1.0E+39, -1.0E+39, 0.5}, f As Single() = {0.5F, Single.PositiveInfinity, Single.NaN}, fo As Single(), dout As Double()
        ChangeDataPrecision.ConvertToFloat(d, fo)
        Assert.Equal(New Single() {Single.MaxValue, Single.MinValue, 0.5F}, fo)
        ChangeDataPrecision.ConvertToDouble(f, dout)
        Assert.Equal(New Double() {0.5, Double.MaxValue, Double.MinValue}, dout)
    End Sub

    <Fact>
    Public Sub ConvertToUnsignedTypesClampAtZeroAndTheirMaximum()
        Dim i As Integer() = {-10, 70000, 5}, us As UShort()
        ChangeDataPrecision.ConvertToUShort(i, us)
        Assert.Equal(New UShort() {0, 65535, 5}, us)
        ' CSng(UInteger.MaxValue) is 2^32, one above the UInteger maximum, and still clamps to it.
        ' 4294967295.4 rounds to the maximum and 3.5 to 4.
        Dim f As Single() = {-1, CSng(UInteger.MaxValue)}, d As Double() = {4294967295.4, 3.5}, ui As UInteger()
        ChangeDataPrecision.ConvertToUInteger(f, ui)
        Assert.Equal(New UInteger() {0, UInteger.MaxValue}, ui)
        ChangeDataPrecision.ConvertToUInteger(d, ui)
        Assert.Equal(New UInteger() {UInteger.MaxValue, 4}, ui)
        ' Long.MaxValue fits a ULong unchanged. CDbl and CSng of ULong.MaxValue are 2^64 and clamp
        ' to the maximum, and -0.5 rounds to 0.
        Dim l As Long() = {-1, Long.MaxValue}, dd As Double() = {CDbl(ULong.MaxValue), -0.5}, ff As Single() = {CSng(ULong.MaxValue)}, ul As ULong()
        ChangeDataPrecision.ConvertToULong(l, ul)
        Assert.Equal(New ULong() {0, Long.MaxValue}, ul)
        ChangeDataPrecision.ConvertToULong(dd, ul)
        Assert.Equal(New ULong() {ULong.MaxValue, 0}, ul)
        ChangeDataPrecision.ConvertToULong(ff, ul)
        Assert.Equal(New ULong() {ULong.MaxValue}, ul)
    End Sub

    ' The cells looked at for a fraction are last / i for i = 1 to 20, rounded: with 21 cells
    ' 20, 10, 7, 5, 4, 3, 2 and 1. Grids of 6 and 25 cells are sampled the same way.
    <Theory>
    <InlineData(200.0F, 1, 8, 21, 5)>
    <InlineData(-1.0F, 2, 16, 21, 5)>
    <InlineData(40000.0F, 3, 32, 21, 5)>
    <InlineData(0.5F, 0, 33, 21, 5)>
    <InlineData(200.0F, 1, 8, 6, 5)>
    <InlineData(7.25F, 0, 33, 25, 24)>
    Public Sub SmallestDataTypeIsChosenFromTheValues(ByVal special As Single, ByVal datatype As Integer, ByVal nbits As Integer, ByVal ncells As Integer, ByVal cell As Integer)
        Dim dir As String = NewTempDir()
        ' Every cell holds its own index, a whole number of at most 24 that fits a byte, so only
        ' the special value can call for a wider type. -1 needs a signed type, 40000 needs more
        ' than 16 bits and 0.5 needs a float.
        Dim v As New gisTypes.GridVariable With {.VarArray = Enumerable.Range(0, ncells).Select(Function(k) CSng(k)).ToArray()}
        v.VarArray(cell) = special
        Dim inMemory = v
        ChangeDataPrecision.ConvertToSmallestPossibleDataType(inMemory)
        Assert.Equal(datatype, inMemory.Datatype)
        ' This overload also writes the grid, using a one-row header as wide as the grid.
        ChangeDataPrecision.ConvertToSmallestPossibleDataType(v, Path.Combine(dir, "g.bil"), New gisTypes.BilHeader With {.ncols = ncells, .nrows = 1, .xdim = 1, .ydim = 1})
        Assert.Equal(datatype, v.Datatype)
        ' A float result is written as .flt beside the requested .bil name, and its header reports
        ' nbits 33. Integer results keep the .bil name.
        Dim written As String = Path.Combine(dir, If(nbits = 33, "g.flt", "g.bil"))
        Assert.Equal(nbits, MapIO.ReadBilOrFloat_Headerfile(written).nbits)
        Dim back As Single()
        ' Read back as floats, the special cell returns exactly, since -1, 200, 40000 and 0.5 are
        ' all exact in a Single.
        MapIO.ReadAnyBilImageTo1D_FloatArray(written, back)
        Assert.Equal(special, back(cell))
    End Sub

    ' The text has one line per cell. Each x is the cell's own column, and each y is one row
    ' below it: the first row is written at 50 - 0.5 = 49.5.
    <Fact>
    Public Sub Bil2AsciiWritesOneLinePerCell()
        Dim dir As String = NewTempDir()
        Dim a As Byte() = {1, 2, 3, 4}
        MapIO.writeArrayToBilFile(Path.Combine(dir, "g.bil"), a, New gisTypes.BilHeader With {.ncols = 2, .nrows = 2, .nbands = 1, .xdim = 0.5, .ydim = 0.5, .ulxmap = 10, .ulymap = 50})
        ' The header line uses the given separator. Each x is ulxmap plus col * xdim, and the
        ' second row sits at 50 - 2 * 0.5 = 49.
        Call New ConvertImgDataTypes().Bil2Ascii(Path.Combine(dir, "g.bil"), Path.Combine(dir, "g.txt"), ",")
        Assert.Equal(New String() {"Longitude,Latitude,Value", "10,49.5,1", "10.5,49.5,2", "10,49,3", "10.5,49,4"},
                     File.ReadAllLines(Path.Combine(dir, "g.txt")))
    End Sub

    ' Bil2Windisp with no parameters file writes its defaults (Projection 3, Upper and Missing
    ' 255) and puts the upper-left corner in the centre fields.
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub BilToWindispAndBackKeepsPixelsAndGeoreference(ByVal oneArgument As Boolean)
        Dim dir As String = NewTempDir()
        Dim a As Byte() = {1, 2, 3, 4, 5, 250}
        MapIO.writeArrayToBilFile(Path.Combine(dir, "src.bil"), a, New gisTypes.BilHeader With {.ncols = 3, .nrows = 2, .nbands = 1, .xdim = 0.5, .ydim = 0.5, .ulxmap = 10, .ulymap = 50})
        Dim conv As New ConvertImgDataTypes
        Dim iml As String = Path.Combine(dir, "img.iml")
        conv.Bil2Windisp(Path.Combine(dir, "src.bil"), "", iml)
        Dim w = MapIO.ReadWindispheader(iml)
        ' Each expected entry carries the field's type (Short sizes, Byte codes, Double spacings
        ' and centres), since boxed values of different types do not compare equal.
        Assert.Equal(New Object() {3S, 2S, CByte(3), 0.5, 0.5, 10.0, 50.0, 0.0, CByte(255), CByte(255)},
                     New Object() {w.Width, w.Height, w.Projection, w.DX, w.DY, w.LongCenter, w.LatCenter, w.XCenter, w.Upper, w.Missing})
        Assert.StartsWith("Windisp_Image", w.Title)
        Dim outBil As String = Path.Combine(dir, "out.bil")
        If oneArgument Then
            ' With one argument, the BIL is written beside the .iml under the same base name,
            ' img.bil.
            conv.Windisp2Bil(iml)
            outBil = Path.Combine(dir, "img.bil")
        Else
            conv.Windisp2Bil(iml, outBil)
        End If
        Dim h = MapIO.ReadBil_HeaderFile(outBil)
        ' nbits 8 matches the byte pixels. xdim and ydim come back as Single and the corner
        ' coordinates as Double.
        Assert.Equal(New Object() {8, 3, 2, 0.5F, 0.5F, 10.0, 50.0}, New Object() {h.nbits, h.ncols, h.nrows, h.xdim, h.ydim, h.ulxmap, h.ulymap})
        Dim back As Byte()
        MapIO.ReadAnyBilImageTo1D_ByteArray(outBil, back)
        ' Every pixel round-trips unchanged, 250 included.
        Assert.Equal(a, back)
    End Sub

End Class
