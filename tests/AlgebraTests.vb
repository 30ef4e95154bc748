''' <summary>
''' Grid algebra, scalar algebra and image-stack algebra, on small grids written to a temp folder.
''' Every grid has its upper-left cell at (100, 50) and 1 x 1 cells, so all of them are collocated.
''' </summary>
Public Class AlgebraTests
    Inherits TempDirTest

    ''' <summary>
    ''' Cell value the tests use to mark a missing grid cell. It equals the -9999 missing range
    ''' given to the algebra and pair functions, and the -9999 the stack functions are expected to
    ''' write.
    ''' </summary>
    Private Const M As Short = -9999

    ''' <summary>Writes a 16-bit BIL grid of ncols columns and its .hdr; returns the .bil path.</summary>
    Private Function WriteGrid(ByVal name As String, ByVal ncols As Integer, ByVal ParamArray values() As Short) As String
        Dim bil As String = Path.Combine(dir, name & ".bil")
        ' The header rows count is values.Length \ ncols, so a value count that is not a multiple
        ' of ncols would leave extra data cells out of the header. The fixed ulxmap, ulymap, xdim
        ' and ydim put every test grid on the same footprint, which the misalignment and
        ' CompareBils tests then change on purpose.
        File.WriteAllLines(Path.ChangeExtension(bil, ".hdr"), {"byteorder I", "layout bil", "nbits 16", "ncols " & ncols,
            "nrows " & values.Length \ ncols, "nbands 1", "xdim 1", "ydim 1", "ulxmap 100", "ulymap 50"})
        ' BinaryWriter writes each Short as two little-endian bytes, matching "byteorder I". The
        ' values go out in the order given, row after row.
        Using w As New BinaryWriter(File.Create(bil))
            For Each v As Short In values
                w.Write(v)
            Next
        End Using
        Return bil
    End Function

    ''' <summary>Reads an output grid: a .flt of Singles when its header has no nbits, else the .bil by nbits.</summary>
    Private Shared Function ReadGrid(ByVal anyname As String) As Double()
        ' Zero stays as the marker for a header with no nbits line, and it selects the .flt file
        ' of Singles.
        Dim nbits As Integer = 0
        For Each line As String In File.ReadAllLines(Path.ChangeExtension(anyname, ".hdr"))
            ' If the header holds more than one nbits line, the last one read wins.
            If line.StartsWith("nbits ") Then nbits = CInt(line.Substring(6))
        Next
        Dim bytes() As Byte = File.ReadAllBytes(Path.ChangeExtension(anyname, If(nbits = 0, ".flt", ".bil")))
        ' Bytes per cell. nbits 33 and a missing nbits are both read as 4-byte Singles; otherwise
        ' the size is nbits \ 8, so nbits 16 gives 2 bytes.
        Dim size As Integer = If(nbits = 0 OrElse nbits = 33, 4, nbits \ 8)
        ' Cell count is the byte length \ size, so any trailing partial cell is dropped.
        Dim result(bytes.Length \ size - 1) As Double
        For i As Integer = 0 To result.Length - 1
            Select Case nbits
                Case 8 : result(i) = bytes(i)
                Case 16 : result(i) = BitConverter.ToInt16(bytes, i * 2)
                Case 32 : result(i) = BitConverter.ToInt32(bytes, i * 4)
                ' This branch covers nbits 0 and 33, and any other width, by decoding IEEE
                ' Singles.
                Case Else : result(i) = BitConverter.ToSingle(bytes, i * 4)
            End Select
        Next
        Return result
    End Function

    Private Shared Function Nums(ByVal text As String) As Double()
        ' Invariant culture keeps "16.1421" parsing with a dot decimal whatever the machine locale
        ' is.
        Return text.Split(","c).Select(Function(s) Double.Parse(s, CultureInfo.InvariantCulture)).ToArray()
    End Function

    Private Shared Sub AssertCells(ByVal expected As String, ByVal actual As IEnumerable(Of Double))
        Dim e() As Double = Nums(expected), a() As Double = actual.ToArray()
        Assert.Equal(e.Length, a.Length)
        For i As Integer = 0 To e.Length - 1
            ' Cells match within an absolute 0.0001. Expected values such as 3.559026 therefore
            ' need only about four correct decimals.
            Assert.True(Math.Abs(e(i) - a(i)) < 0.0001, "cell " & i & ": expected " & e(i) & ", got " & a(i))
        Next
    End Sub

    Private Function Header(ByVal ncols As Integer) As gisTypes.BilHeader
        ' A one-row, 16-bit header on the same origin and cell size as WriteGrid. The stack
        ' functions take it as the shape of their output grid.
        Return New gisTypes.BilHeader With {.ncols = ncols, .nrows = 1, .nbands = 1, .xdim = 1, .ydim = 1, .ulxmap = 100, .ulymap = 50, .layout = "bil", .byteorder = "I", .nbits = 16}
    End Function

    ' ----- Grid algebra -----

    Private Function NewGridAlgebra() As GridAlgebra
        Dim ga As New GridAlgebra With {.OutputFolder = dir}
        ' Each "name = path" line binds a variable to a grid: a holds 1,2,3,4 and b holds
        ' 10,20,30,40, both in 2 x 2.
        ga.ReadAlgebraInfo("a = " & WriteGrid("a", 2, 1, 2, 3, 4))
        ga.ReadAlgebraInfo("b = " & WriteGrid("b", 2, 10, 20, 30, 40))
        Return ga
    End Function

    <Fact>
    Public Sub GridAlgebraEvaluatesAnExpressionOverGridsAndSavesItAsFloat()
        Dim ga As GridAlgebra = NewGridAlgebra()
        ' Cell 0 works out as (1+10)*2 - 1/2 = 21.5. The other cells scale the same way, giving
        ' 43, 64.5 and 86.
        ga.ReadAlgebraInfo("c = (a+b)*2-a/2")
        Assert.True(ga.Save("c"))
        AssertCells("21.5,43,64.5,86", ReadGrid(Path.Combine(dir, "c.flt")))
        ' The analysis header takes its two columns from the input grids, not from the expression.
        Assert.Equal(2, ga.AnalysisGridHdr.ncols)
    End Sub

    <Theory>
    <InlineData("a+b*2", "21,42,63,84")>
    <InlineData("8-a-1", "6,5,4,3")>
    <InlineData("b/a*2", "20,20,20,20")>
    <InlineData("sqrt(b*10)+a", "11,16.1421,20.3205,24")>
    <InlineData("max(a,3)", "3,3,3,4")>
    <InlineData("a>=2", "0,1,1,1")>
    <InlineData("a<>b/10", "0,0,0,0")>
    Public Sub GridAlgebraAppliesPrecedenceFunctionsAndComparisons(ByVal expr As String, ByVal expected As String)
        Dim ga As GridAlgebra = NewGridAlgebra()
        ga.ReadAlgebraInfo("c = " & expr)
        ' The last used variable is c, the one just assigned. For "b/a*2" the left-to-right order
        ' gives 10/1*2 = 20, and for "sqrt(b*10)+a" cell 1 is sqrt(200)+2 = 16.1421. Comparisons
        ' yield 1 or 0; "a<>b/10" is 0 everywhere because b/10 equals a.
        AssertCells(expected, ga.UsedVariables.Last().VarArray.Select(Function(v) CDbl(v)))
    End Sub

    <Fact>
    Public Sub GridAlgebraWithMissingRangeKeepsMissingCells()
        ' With the missing range set to -9999..-9999, cell 1 stays -9999 instead of becoming
        ' -9999*2+1.
        Dim ga As New GridAlgebra With {.MissingValueFrom = -9999, .MissingValueTo = -9999}
        ga.ReadAlgebraInfo("a=" & WriteGrid("a", 2, 1, M, 3, 4))
        ga.ReadAlgebraInfo("c = a*2+1")
        AssertCells("3,-9999,7,9", ga.UsedVariables.Last().VarArray.Select(Function(v) CDbl(v)))
    End Sub

    <Theory>
    <InlineData("SaveAs8Bit", "a*100", 8, "100,200,255,255")>
    <InlineData("SaveAs16Bit", "a*100-250", 16, "-150,-50,50,150")>
    <InlineData("SaveAsOptimum", "a*100", 16, "100,200,300,400")>
    <InlineData("SaveAsOptimum", "a+b", 8, "11,22,33,44")>
    <InlineData("SaveAsOptimum", "a/2", 0, "0.5,1,1.5,2")>
    <InlineData("SaveAsOptimumInt", "a*100000", 32, "100000,200000,300000,400000")>
    Public Sub GridAlgebraSavesInTheChosenDataType(ByVal method As String, ByVal expr As String, ByVal nbits As Integer, ByVal expected As String)
        Dim ga As GridAlgebra = NewGridAlgebra()
        ga.ReadAlgebraInfo("c = " & expr)
        ' CallByName runs the save method named in the InlineData with "c" as its argument. The
        ' test expects it to return True.
        Dim saved As Boolean = CallByName(ga, method, CallType.Method, "c")
        Assert.True(saved)
        Dim hdr As String = File.ReadAllText(Path.Combine(dir, "c.hdr"))
        ' Integer saves must write "nbits <n>" into the header. For the float case (nbits 0) the
        ' header must not contain "nbits 0". The data show SaveAs8Bit capping 300 and 400 at 255,
        ' SaveAsOptimum picking 16, 8 or float bits from the value range, and SaveAsOptimumInt
        ' needing 32 bits for 400000.
        Assert.Equal(nbits <> 0, hdr.Contains("nbits " & nbits))
        ' ReadGrid swaps the extension itself, so passing the .hdr path still reads the .bil or
        ' .flt.
        AssertCells(expected, ReadGrid(Path.Combine(dir, "c.hdr")))
    End Sub

    ' ----- Scalar algebra -----

    <Fact>
    Public Sub ScalarAlgebraEvaluatesAssignmentsAndShowsAValue()
        Dim sa As New ScalarAlgebra
        ' Lines are split on vbLf and evaluated in order, so b sees a = 2: (2+3)*4 - 2/2 = 19.
        ' Only the "show" line adds text to the returned string.
        Dim shown As String = sa.ReadAlgebraInfo("a = 2" & vbLf & "b = (a+3)*4-a/2" & vbLf & "show b")
        Assert.Equal("b = 19" & vbNewLine, shown)
    End Sub

    <Theory>
    <InlineData("8-2-1", 5)>
    <InlineData("2+3*4", 14)>
    <InlineData("1+2*(3+4)", 15)>
    <InlineData("-3+1", -2)>
    <InlineData("2*sqrt(16)+1", 9)>
    <InlineData("max(2,7)", 7)>
    <InlineData("x+1", 2)>
    Public Sub ScalarAlgebraAppliesPrecedenceAndFunctions(ByVal expr As String, ByVal expected As Double)
        Dim sa As New ScalarAlgebra
        sa.ReadAlgebraInfo("x = 1" & vbLf & "y = " & expr)
        ' The test reads y at index 2 of UsedVariables, checked to 6 decimals. "8-2-1" = 5 proves
        ' left association, "-3+1" unary minus, and "x+1" = 2 the use of the earlier assignment.
        Assert.Equal(expected, sa.UsedVariables(2).VarValue, 6)
    End Sub

    ' ----- Image-stack algebra -----
    ' Four grids of four cells. Cell 0 holds 1, 2, 4, 9 (even count); cell 1 only missing values;
    ' cell 2 the single value 5; cell 3 holds 3, 3, 6.

    Private Function Stack() As String()
        Return {WriteGrid("g1", 4, 1, M, 5, 3), WriteGrid("g2", 4, 2, M, M, 3), WriteGrid("g3", 4, 4, M, M, 6), WriteGrid("g4", 4, 9, M, M, M)}
    End Function

    <Theory>
    <InlineData("sum", 50, "16,-9999,-9999,12")>
    <InlineData("count", 50, "4,-9999,-9999,3")>
    <InlineData("Average", 50, "4,-9999,-9999,4")>
    <InlineData("minimum", 50, "1,-9999,-9999,3")>
    <InlineData("maximum", 50, "9,-9999,-9999,6")>
    <InlineData("range", 100, "8,-9999,0,3")>
    <InlineData("stddev", 100, "3.559026,-9999,-9999,1.732051")>
    <InlineData("median", 100, "3,-9999,5,3")>
    <InlineData("percentile", 100, "3,-9999,5,3")>
    <InlineData("mode", 100, "1,-9999,5,3")>
    Public Sub ImageListFunctionsNewWritesPerCellStatistic(ByVal op As String, ByVal maxMissingPct As Integer, ByVal expected As String)
        Dim outimage() As Single = Nothing
        Dim outfile As String = Path.Combine(dir, "out.bil")
        ' maxMissingPct decides cell 2: its single value is 75 % missing, so it becomes -9999 at
        ' 50 and is kept at 100. Cell 0 yields a sample standard deviation of sqrt(38/3) =
        ' 3.559026 about mean 4, median 3 as the mean of 2 and 4, and mode 1 with no value
        ' repeated. Cell 3 yields sqrt(6/2) = 1.732051. Stddev leaves cell 2 missing even at 100,
        ' while range gives it 0.
        ImageAlgebraFunctions.ImageListFunctionsNew(Stack(), op, outimage, outfile, Header(4), MaxAllowedMissingPercentage:=maxMissingPct, WriteOutputsAsFloat:=True)
        AssertCells(expected, ReadGrid(outfile))
    End Sub

    <Theory>
    <InlineData("anomalies", "_anom", "-3,-9999,-9999,-1")>
    <InlineData("z-scores", "_z", "-84,-9999,-9999,-58")>
    <InlineData("pct anoms", "_pctanom", "-75,-9999,-9999,-25")>
    Public Sub ImageListFunctionsNewWritesOneGridPerImageAgainstTheCellMean(ByVal op As String, ByVal suffix As String, ByVal expectedForFirst As String)
        Dim outimage() As Single = Nothing
        ' Each input gets its own grid, named after it with the suffix. For g1, cell 0 is 1 - 4 =
        ' -3, z is -3/3.559*100 ≈ -84, and pct is -3/4*100 = -75. Cell 3 gives -1, -0.577*100 ≈
        ' -58 and -25. Under the default settings cell 2 comes out missing.
        ImageAlgebraFunctions.ImageListFunctionsNew(Stack(), op, outimage, Path.Combine(dir, "list.bil"), Header(4))
        AssertCells(expectedForFirst, ReadGrid(Path.Combine(dir, "g1" & suffix & ".bil")))
    End Sub

    <Fact>
    Public Sub ImageRankRanksEachCellAmongTheStack()
        Dim outimage() As Short = Nothing
        Dim outfile As String = Path.Combine(dir, "rank.bil")
        ' The reference grid holds 3,1,7,6. The expected ranks equal one plus the number of
        ' smaller stack values: 3 above 1 and 2 gives 3, 7 above 5 gives 2, and 6 above 3 and 3
        ' gives 3. Cell 1 has no valid values and stays missing.
        ImageAlgebraFunctions.ImageRank(WriteGrid("r", 4, 3, 1, 7, 6), Stack(), outimage, outfile, Header(4), MaxAllowedMissingPercentage:=100)
        AssertCells("3,-9999,2,3", ReadGrid(outfile))
    End Sub

    <Fact>
    Public Sub ImageListCountInRangeCountsValidValuesInRange()
        Dim outimage() As Single = Nothing
        Dim outfile As String = Path.Combine(dir, "count.bil")
        ' Both bounds are inclusive: cell 0 counts 2 and 4, and cell 3 counts 3 and 3, leaving 6
        ' out. Cell 2 comes out missing under the default missing limit.
        ImageAlgebraFunctions.ImageListCountInRange(Stack(), 2, 5, outimage, outfile, Header(4), WriteOutputsAsFloat:=True)
        AssertCells("2,-9999,-9999,2", ReadGrid(outfile))
    End Sub

    <Fact>
    Public Sub ImageListCountInRangePerDecadeGivesRatePerTenYears()
        Dim outimage() As Single = Nothing
        Dim outfile As String = Path.Combine(dir, "decade.bil")
        ' The per-decade rate is the count scaled by 10/20 over the 20-year span given, so the
        ' counts of 2 become 1.
        ImageAlgebraFunctions.ImageListCountInRangePerDecade(Stack(), 2, 5, 20, outimage, outfile, Header(4), WriteOutputsAsFloat:=True)
        AssertCells("1,-9999,-9999,1", ReadGrid(outfile))
    End Sub

    <Fact>
    Public Sub ImagePercentileToQuantityInterpolatesEachCell()
        Dim outimage() As Single = Nothing
        Dim outfile As String = Path.Combine(dir, "p25.bil")
        ' The values match linear interpolation at position p*(n-1). For cell 0 that is 0.25*3 =
        ' 0.75, between 1 and 2, giving 1.75. For cell 3 it is 0.5, between 3 and 3.
        ImageAlgebraFunctions.ImagePercentileToQuantity(Stack(), 25, outimage, outfile, Header(4), MaxAllowedMissingPercentage:=100, WriteOutputsAsFloat:=True)
        AssertCells("1.75,-9999,5,3", ReadGrid(outfile))
    End Sub

    <Fact>
    Public Sub ImagePercentileToQuantityTakesEachCellsPercentileFromAGrid()
        Dim outimage() As Single = Nothing
        Dim outfile As String = Path.Combine(dir, "pgrid.bil")
        Dim files() As String = Stack()
        ' The percentile grid 50,50,0,100 gives the cell 0 median 3, the cell 2 minimum 5 and the
        ' cell 3 maximum 6.
        ImageAlgebraFunctions.ImagePercentileToQuantity(files, WriteGrid("pct", 4, 50, 50, 0, 100), outimage, outfile, Header(4), MaxAllowedMissingPercentage:=100, WriteOutputsAsFloat:=True)
        AssertCells("3,-9999,5,6", ReadGrid(outfile))
    End Sub

    <Fact>
    Public Sub ImageQuantityToPercentileGivesThePercentileOfAQuantity()
        Dim outimage() As Single = Nothing
        Dim outfile As String = Path.Combine(dir, "q3.bil")
        ImageAlgebraFunctions.ImageQuantityToPercentile(Stack(), 3, outimage, outfile, Header(4), MaxAllowedMissingPercentage:=100, WriteOutputsAsFloat:=True)
        ' Quantity 3 in cell 0 lies halfway between 2 and 4, at sorted positions 1 and 2 of 0..3,
        ' so 1.5/3 = 50 %. In cell 3 it ties at positions 0 and 1 of 0..2, giving 25 %. The lone 5
        ' in cell 2 yields 0.
        AssertCells("50,-9999,0,25", ReadGrid(outfile))
    End Sub

    ' Regression stack, three cells. Cell 0: X = 1, 2, 3, 4 and Y = 2, 4, 5, 8, so Sxx = 5,
    ' Sxy = 9.5, Syy = 18.75: slope 1.9, intercept 4.75 - 1.9 * 2.5 = 0, R² = 9.5² / (5 * 18.75).
    ' Cell 1 has one valid X; cell 2 has a constant X, so no line can be fitted.
    Private Function Xs() As String()
        Return {WriteGrid("x1", 3, 1, 1, 3), WriteGrid("x2", 3, 2, M, 3), WriteGrid("x3", 3, 3, M, 3), WriteGrid("x4", 3, 4, M, 3)}
    End Function

    Private Function Ys() As String()
        ' In cell 2 Y runs 1,2,3,4 and is used only when X comes from observed values, where it
        ' fits slope 1 and intercept 0.
        Return {WriteGrid("y1", 3, 2, 2, 1), WriteGrid("y2", 3, 4, 4, 2), WriteGrid("y3", 3, 5, 5, 3), WriteGrid("y4", 3, 8, 8, 4)}
    End Function

    Private Const R2 As String = "0.9626667"

    <Fact>
    Public Sub ImageRegressionOfImagesOnImagesWritesTheChosenStatistics()
        Dim chosen(15) As Boolean
        ' The 16 flags pick statistics by index. Here 6, 7, 8 and 12 write Slope, Intercept,
        ' R_squared and n, and MeanX, left unset, must not appear.
        chosen(6) = True : chosen(7) = True : chosen(8) = True : chosen(12) = True
        ImageAlgebraFunctions.ImageRegression(Ys(), Xs(), dir, "reg", Header(3), False, chosen)
        AssertCells("1.9,-9999,-9999", ReadGrid(Path.Combine(dir, "reg_Slope.flt")))
        AssertCells("0,-9999,-9999", ReadGrid(Path.Combine(dir, "reg_Intercept.flt")))
        AssertCells(R2 & ",-9999,-9999", ReadGrid(Path.Combine(dir, "reg_R_squared.flt")))
        AssertCells("4,-9999,-9999", ReadGrid(Path.Combine(dir, "reg_n.flt")))
        Assert.False(File.Exists(Path.Combine(dir, "reg_MeanX.flt")))
    End Sub

    ' F = 18.05 / (0.7 / 2) = 51.57 on 1 and 2 degrees of freedom, P(F > 51.57) = 0.019: the fit
    ' passes at 95 % and is masked to 0 at 99 %. The cells that can't be fitted keep the missing
    ' value -1.
    <Theory>
    <InlineData(95, 190)>
    <InlineData(99, 0)>
    Public Sub ImageRegressionMasksInsignificantFitsInPercentOutput(ByVal significance As Double, ByVal expectedSlope As Double)
        Dim chosen(15) As Boolean
        chosen(6) = True
        ' With percent output True the grids are .bil and the slope 1.9 is stored as 190. The F
        ' test from the comment passes at 95 and masks to 0 at 99.
        ImageAlgebraFunctions.ImageRegression(Ys(), Xs(), dir, "reg", Header(3), True, chosen, MissingValueOut:=-1, MaskOutStatInsignif:=True, StatSignificance:=significance)
        AssertCells(expectedSlope & ",-1,-1", ReadGrid(Path.Combine(dir, "reg_Slope.bil")))
        ' The observed array has one more entry than the file list. The same four points are
        ' fitted, so the masking result is identical.
        ImageAlgebraFunctions.ImageRegression(New Double() {0, 2, 4, 5, 8}, Xs(), dir, "obs", Header(3), True, chosen, MissingValueOut:=-1, MaskOutStatInsignif:=True, StatSignificance:=significance)
        AssertCells(expectedSlope & ",-1,-1", ReadGrid(Path.Combine(dir, "obs_Slope.bil")))
    End Sub

    <Fact>
    Public Sub ImageRegressionAgainstObservedValuesFitsTheSameLine()
        Dim obs() As Double = {0, 2, 4, 5, 8}
        Dim chosen(15) As Boolean
        chosen(8) = True
        ' Without a choice array the outputs take the short suffixes _slp, _r2 and _int.
        ImageAlgebraFunctions.ImageRegression(obs, Xs(), dir, "obs", Header(3), False)
        AssertCells("1.9,-9999,-9999", ReadGrid(Path.Combine(dir, "obs_slp.flt")))
        AssertCells(R2 & ",-9999,-9999", ReadGrid(Path.Combine(dir, "obs_r2.flt")))
        ImageAlgebraFunctions.ImageRegression(obs, Xs(), dir, "obs", Header(3), False, chosen)
        AssertCells(R2 & ",-9999,-9999", ReadGrid(Path.Combine(dir, "obs_R_squared.flt")))
        ' Using observed X 1..4 against the Y stack fits every cell. Cells 0 and 1 (Y 2,4,5,8)
        ' give slope 1.9 and intercept 4.75 - 1.9*2.5 = 0.
        ImageAlgebraFunctions.ImageRegression(Ys(), New Double() {0, 1, 2, 3, 4}, dir, "yobs", Header(3), False)
        AssertCells("1.9,1.9,1", ReadGrid(Path.Combine(dir, "yobs_slp.flt")))
        AssertCells("0,0,0", ReadGrid(Path.Combine(dir, "yobs_int.flt")))
        Dim x() As String = Xs()
        ' The empty file name sits against the -9999 observation, so the fit still pairs X 1..4
        ' with Y 2,4,5,8.
        ImageAlgebraFunctions.ImageRegression(New Double() {0, 2, M, 4, 5, 8}, {x(0), "", x(1), x(2), x(3)}, dir, "gap", Header(3), False)
        AssertCells("1.9,-9999,-9999", ReadGrid(Path.Combine(dir, "gap_slp.flt")))
    End Sub

    ' ----- List and pair arithmetic -----

    <Fact>
    Public Sub ImageListFunctionsSumsAndAveragesSameGridImages()
        ' Two real grids plus an empty name and a path with no file. Only l1 and l2 add to the
        ' result, so the average divides by 2.
        Dim files() As String = {WriteGrid("l1", 2, 1, M), WriteGrid("l2", 2, 3, 4), "", Path.Combine(dir, "none.bil")}
        Dim outimage() As Single = Nothing
        ImageAlgebraFunctions.ImageListFunctions(files, "average", outimage, Path.Combine(dir, "avg.bil"))
        ' With no missing range -9999 counts as data: (-9999+4)/2 = -4997.5. The output lands in a
        ' .flt next to the .bil name.
        AssertCells("2,-4997.5", ReadGrid(Path.Combine(dir, "avg.flt")))
        ' With the missing range, one missing input makes the cell missing, so cell 1 is -9999 and
        ' not 4.
        ImageAlgebraFunctions.ImageListFunctions(files, "sum", outimage, Path.Combine(dir, "sum.bil"), -9999, -9999)
        AssertCells("4,-9999", ReadGrid(Path.Combine(dir, "sum.flt")))
        Dim hdr As gisTypes.BilHeader
        ImageAlgebraFunctions.ImageListFunctions(files, "sum", outimage, hdr)
        ' The overload without a path returns the cells and header. Here -9999+4 = -9995 because
        ' no range is given, and nbits 33 marks Single output.
        AssertCells("4,-9995", outimage.Select(Function(v) CDbl(v)))
        Assert.Equal(33, hdr.nbits)
        Assert.True(ImageAlgebraFunctions.ImageListFunctions(files.Take(2).ToArray(), "sum", outimage, hdr, -9999, -9999))
        AssertCells("4,-9999", outimage.Select(Function(v) CDbl(v)))
    End Sub

    <Theory>
    <InlineData("add", "6,-9999,-9999")>
    <InlineData("subtract", "2,-9999,-9999")>
    <InlineData("multiply", "8,-9999,-9999")>
    <InlineData("divide", "2,-9999,-9999")>
    Public Sub PairArithmeticOnFilesMarksMissingCells(ByVal op As String, ByVal expected As String)
        Dim a As String = WriteGrid("p1", 3, 4, M, 1), b As String = WriteGrid("p2", 3, 2, 5, M)
        Dim result() As Single = Nothing, hdr As gisTypes.BilHeader
        Select Case op
            Case "add" : ImageAlgebraFunctions.ImageAdd(a, b, result, hdr, -9999, -9999)
            Case "subtract" : ImageAlgebraFunctions.ImageSubtract(a, b, result, hdr, -9999, -9999)
            Case "multiply" : ImageAlgebraFunctions.ImageMultiply(a, b, result, hdr, -9999, -9999)
            Case "divide" : ImageAlgebraFunctions.ImageDivide(a, b, result, hdr, -9999, -9999)
        End Select
        ' Cell 0 is 4 op 2. Cell 1 has a missing a and cell 2 a missing b, so both are marked
        ' -9999.
        AssertCells(expected, result.Select(Function(v) CDbl(v)))
        Assert.Equal(3, hdr.ncols)
    End Sub

    <Fact>
    Public Sub PairDivideIntoShortsMarksZeroDenominatorsMissing()
        Dim result() As Short = Nothing, hdr As gisTypes.BilHeader
        ImageAlgebraFunctions.ImageDivide(WriteGrid("p1", 3, 4, M, 1), WriteGrid("p0", 3, 0, 5, 1), result, hdr, -9999, -9999)
        ' 4/0 is marked missing like M/5, while 1/1 gives 1.
        Assert.Equal(New Short() {M, M, 1}, result)
    End Sub

    <Fact>
    Public Sub PairArithmeticOnMisalignedFilesShowsAMessageAndComputesNothing()
        Dim a As String = WriteGrid("p1", 3, 4, 4, 4), b As String = WriteGrid("p2", 2, 2, 2)
        Dim result() As Single = Nothing, hdr As gisTypes.BilHeader
        Dim forms = RunClosingForms(Sub() ImageAlgebraFunctions.ImageAdd(a, b, result, hdr, -9999, -9999))
        Assert.Single(forms)
        ' The column counts 3 and 2 differ, so one form is shown. The result is left as three
        ' zeros and the header keeps its default ncols of 0.
        Assert.Equal(New Single() {0, 0, 0}, result)
        Assert.Equal(0, hdr.ncols)
    End Sub

    ' Ranges 1..2 -> 10 and 2.5..4 -> 20 on a 16-bit grid: bounds are rounded to integers (2.5 to
    ' 2), the first matching range wins, and values outside every range are kept.
    <Fact>
    Public Sub ImageReclassReplacesValuesInRanges()
        Dim ranges(3, 2) As Double
        ' Rows 1, 2 and 3 of the second index hold from, to and the new value, and the column
        ' picks the range. Index 0 on both axes is left unused.
        ranges(1, 1) = 1 : ranges(2, 1) = 2 : ranges(3, 1) = 10
        ranges(1, 2) = 2.5 : ranges(2, 2) = 4 : ranges(3, 2) = 20
        Dim outfile As String = Path.Combine(dir, "reclass.bil")
        ImageAlgebraFunctions.ImageReclass(WriteGrid("rc", 4, 1, 3, 9, 2), ranges, outfile)
        AssertCells("10,20,9,10", ReadGrid(outfile))
    End Sub

    ' ----- Header comparison, subsets and coordinates -----

    <Fact>
    Public Sub CompareBilsIsTrueOnlyForIdenticalHeaders()
        Dim a As String = WriteGrid("c1", 2, 1, 2), b As String = WriteGrid("c2", 2, 3, 4)
        Assert.True(ImageCalcFunctions.CompareBils(a, b))
        ' Moving ulxmap by one unit is enough to make the headers compare unequal.
        File.WriteAllText(Path.ChangeExtension(b, ".hdr"), File.ReadAllText(Path.ChangeExtension(b, ".hdr")).Replace("ulxmap 100", "ulxmap 101"))
        Assert.False(ImageCalcFunctions.CompareBils(a, b))
    End Sub

    ' Input: 3 x 2 grid at (100, 50) holding 1..6. The sample grid starts one column right, so its
    ' first two columns take input columns 1 and 2 and its third lies past the edge.
    <Fact>
    Public Sub SubsetImageFromHDRTakesTheSampleWindowAndDefaultsOutside()
        Dim input As String = WriteGrid("in", 3, 1, 2, 3, 4, 5, 6)
        Dim sample As String = WriteGrid("sample", 3, 0, 0, 0, 0, 0, 0)
        File.WriteAllText(Path.ChangeExtension(sample, ".hdr"), File.ReadAllText(Path.ChangeExtension(sample, ".hdr")).Replace("ulxmap 100", "ulxmap 101"))
        Dim s(,) As Short = ImageCalcFunctions.SubsetShortImageFromHDR(input, sample)
        ' The subset is indexed (column, row). Cells past the input edge get -9999 in the Short
        ' version.
        Assert.Equal(New Short() {2, 3, -9999, 5, 6, -9999}, {s(0, 0), s(1, 0), s(2, 0), s(0, 1), s(1, 1), s(2, 1)})
        ' The same window is then read as 8-bit data, where the outside default is 0 instead of
        ' -9999.
        File.WriteAllBytes(input, {1, 2, 3, 4, 5, 6})
        File.WriteAllText(Path.ChangeExtension(input, ".hdr"), File.ReadAllText(Path.ChangeExtension(input, ".hdr")).Replace("nbits 16", "nbits 8"))
        Dim b(,) As Byte = ImageCalcFunctions.SubsetByteImageFromHDR(input, sample)
        Assert.Equal(New Byte() {2, 3, 0, 5, 6, 0}, {b(0, 0), b(1, 0), b(2, 0), b(0, 1), b(1, 1), b(2, 1)})
    End Sub

    <Theory>
    <InlineData(2.5F, 1.0F, 105.0F, 48.0F)>
    <InlineData(-1.5F, 3.0F, 97.0F, 44.0F)>
    Public Sub Xy2llAndLl2xyConvertBetweenPixelsAndMap(ByVal col As Single, ByVal row As Single, ByVal x As Single, ByVal y As Single)
        ' Column 2.5 maps to x = 100 + 2.5*2 = 105 and row 1 to y = 50 - 1*2 = 48, since y falls
        ' as rows grow.
        Dim p As gisTypes.MapSngPoint = ImageCalcFunctions.xy2ll(col, row, 100, 50, 2, 2)
        Assert.Equal(x, p.x)
        Assert.Equal(y, p.y)
        Dim back As gisTypes.MapIntPoint = ImageCalcFunctions.ll2xy(x, y, 100, 50, 2, 2)
        ' ll2xy rounds the column to even: 2.5 comes back as 2 and -1.5 as -2. The whole-number
        ' rows return unchanged.
        Assert.Equal(CInt(Math.Round(col, MidpointRounding.ToEven)), back.x)
        Assert.Equal(CInt(row), back.y)
    End Sub

End Class
