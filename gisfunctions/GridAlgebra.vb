' Evaluates map-algebra expressions over raster grids held as flat Single arrays, one cell per
' element, and writes named results to raster files. ReadAlgebraInfo takes a "name = expression"
' line and hands the expression to ProcessAlgebraExpr. ProcessAlgebraExpr resolves innermost
' parentheses and function calls into numbered sub-result grids, then ProcessSimpleAlgebraExpr
' reduces the remaining flat text one binary operator at a time through Process2AlgebraVars.
' Shared state links the calls: the variable table UsedVariables, the reference header
' AnalysisGridHdr (adopted from the first raster read), the operator priority table that
' ProcessAlgebraExpr fills before evaluating, and the missing-value range, which selects masking
' or plain versions of every cell operation.
Imports gisfunctions.BrushExtender
Imports gisfunctions.ImageAlgebraFunctions
Imports System.IntPtr
Imports System.Drawing.Point
Imports System.Drawing.Bitmap
Imports System.IO.Directory
Imports System.Drawing.Imaging
Imports System.Drawing.Graphics
Imports System.Drawing.ImageConverter
Imports System
Imports System.Drawing.drawing2d
Imports System.Drawing.Drawing2D.FillMode

''' <summary>
''' One instance keeps its variable table and reference header between calls, so a later expression
''' can name grids assigned by earlier ReadAlgebraInfo calls.
''' </summary>
Public Class GridAlgebra
    Public ErrorMessage As String
    ''' <summary>
    ''' Table of named grids. ReadAlgebraInfo creates it with slot 0 left empty, and the expression
    ''' lookups start at index 1, while SetVarFileName, GetVarNameIndex and the Save methods also
    ''' search slot 0. Apart from ReadAlgebraInfo, the methods that scan it call GetUpperBound
    ''' without a Nothing check, so a variable must be assigned first.
    ''' </summary>
    Public UsedVariables() As gisTypes.GridVariable


    ''' <summary>
    ''' Ten single-character operators in evaluation priority order: ProcessSimpleAlgebraExpr
    ''' applies the first occurrence of entry 0 before anything with entry 1, and so on. Only
    ''' ProcessAlgebraExpr fills it; until then all entries are the null character, so
    ''' ProcessSimpleAlgebraExpr called first finds no ordinary operator characters.
    ''' </summary>
    Public algebraoperatorslist(9) As Char
    Public AnalysisGridFile As String
    ''' <summary>
    ''' Reference grid geometry. While its ncols is 0, the first raster read as a lone operand is
    ''' loaded whole and its header is stored here; later rasters are cut to this extent.
    ''' ScalarToGrid sizes constant grids from it, and the Save methods write it as the output
    ''' header, so with ncols and nrows still 0 a constant comes out as an empty grid.
    ''' </summary>
    Public AnalysisGridHdr As gisTypes.BilHeader
    ''' <summary>
    ''' Folder from which the one-argument Save methods build "name.bil" when a variable has no file
    ''' name yet.
    ''' </summary>
    Public OutputFolder As String
    ''' <summary>
    ''' MissingValueFrom and MissingValueTo bound an inclusive range of cell values treated as
    ''' missing. -9999999 in either field means no range is set, and the evaluators then call the
    ''' plain overloads; otherwise a cell inside the range makes the result cell missing, written as
    ''' MissingValueFrom for numeric results and as -1 for comparisons.
    ''' </summary>
    Public MissingValueFrom As Integer = -9999999
    Public MissingValueTo As Integer = -9999999

    ''' <summary>
    ''' Leaves every field at its declared default; the operator table is filled later by
    ''' ProcessAlgebraExpr.
    ''' </summary>
    Public Sub New()

    End Sub


    ''' <summary>
    ''' Replaces anArray with a new grid of nrows * ncols cells, sizes taken from AnalysisGridHdr,
    ''' each cell holding aScalar narrowed to Single; the caller receives the grid through the ByRef
    ''' argument. A header of 3 rows and 4 columns gives indices 0 to 11.
    ''' </summary>
    Function ScalarToGrid(ByRef anArray() As Single, ByVal aScalar As Double, ByVal aHdr As gisTypes.BilHeader) As Object
        ' With ncols or nrows still 0 the upper bound is -1, which gives a zero-length array.
        ReDim anArray(AnalysisGridHdr.nrows * AnalysisGridHdr.ncols - 1)
        Dim i As Integer
        For i = 0 To anArray.GetUpperBound(0)
            anArray(i) = CSng(aScalar)
        Next
    End Function


    ''' <summary>
    ''' Stores filename on the first variable whose name, lower-cased, equals varname lower-cased,
    ''' so "DEM" and "dem" match; entries without a name are skipped and an unknown name changes
    ''' nothing. The grid itself is not reloaded from the new file.
    ''' </summary>
    Function SetVarFileName(ByVal varname As String, ByVal filename As String) As Object
        Dim i As Integer
        For i = 0 To UsedVariables.GetUpperBound(0)
            If UsedVariables(i).VarName IsNot Nothing AndAlso UsedVariables(i).VarName.ToLower = varname.ToLower Then
                UsedVariables(i).VarFileName = filename
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Evaluates a parenthesis-free expression and returns the resulting grid. A lone operand
    ''' becomes a tagged variable, a raster file or a constant grid; otherwise the first occurrence
    ''' of the highest-priority operator is applied to its neighbouring operands, that span of text
    ''' is replaced by a numbered temporary name, and operator positions are rescanned, until none
    ''' remain. The grid returned is the result of the last operation.
    ''' </summary>
    Function ProcessSimpleAlgebraExpr(ByVal algexpr As String, ByRef TaggedVars() As gisTypes.GridVariable) As Single()
        Dim isFile As Boolean
        Dim leftfound As Boolean
        Dim tempcount As Integer
        Dim result() As Single
        Dim leftarray() As Single
        Dim rightarray() As Single
        Dim tempvars() As gisTypes.GridVariable
        Dim origexpr As String = algexpr
        Dim opers() As String
        Dim operpos() As Integer
        Dim workexpr As String
        Dim savedexpr As String
        Dim i, j, k As Integer
        Dim leftoperand As String
        Dim rightoperand As String
        Dim rightfound As Boolean
        Dim pos As Integer
        Dim startpos As Integer
        Dim endpos As Integer
        Dim numopers As Integer
        Dim done As Boolean

        ' A whole expression naming an existing file must not be split, since a path can contain
        ' "-" or "/"; the flag later forces the operator count to zero. Any exception from the
        ' check is ignored and the flag stays False.
        Try
            If System.IO.File.Exists(origexpr) Then
                isFile = True
            End If
        Catch ex As Exception
        End Try
        ' Spaces are removed so operands compare equal to variable names; the file test above used
        ' the original text.
        algexpr = algexpr.Replace(" ", "")
        workexpr = algexpr
        ' Operator scan: each operator found is recorded and removed so the next IndexOfAny finds
        ' the following one; removal shifts later characters left, so adding numopers - 1 restores
        ' the position in the unmodified text. For "a+b*c", "+" is found at 1 and recorded as 1,
        ' then "*" is found at 2 in "ab*c" and recorded as 2 + 1 = 3. Element 0 of opers and
        ' operpos stays unused.
        pos = workexpr.IndexOfAny(algebraoperatorslist)
        numopers = 0
        ReDim operpos(numopers)
        ReDim opers(numopers)
        Do While pos <> -1
            numopers = numopers + 1
            ReDim Preserve operpos(numopers)
            ReDim Preserve opers(numopers)
            opers(numopers) = workexpr.Substring(pos, 1)
            workexpr = workexpr.Remove(pos, 1)
            operpos(numopers) = pos + numopers - 1
            pos = workexpr.IndexOfAny(algebraoperatorslist)
        Loop
        ' The scan removed the operators from workexpr, so it is reset to the full text before
        ' operands are cut out of it.
        workexpr = algexpr
        savedexpr = workexpr
        If isFile Then
            numopers = 0
        End If

        If numopers = 0 Then
            leftoperand = algexpr
            ' Index 0 is skipped and the loop has no exit, so with a duplicated name the last
            ' matching entry supplies the grid; the same array object is returned, not a copy.
            For k = 1 To TaggedVars.GetUpperBound(0)
                If leftoperand = TaggedVars(k).VarName Then
                    result = TaggedVars(k).VarArray
                    leftfound = True
                End If
            Next
            If Not leftfound Then
                Try
                    ' A raster operand is accepted only if its header reports a non-zero column
                    ' count; any other existing file is read as a number.
                    If System.IO.File.Exists(origexpr) Then
                        Dim filehdr As gisTypes.BilHeader = MapIO.ReadBilOrFloat_Headerfile(origexpr)
                        If filehdr.ncols <> 0 Then
                            ' First raster seen: it is read in full and its header becomes the
                            ' reference for all later grids and constants.
                            If AnalysisGridHdr.ncols = 0 Then
                                MapIO.ReadAnyBilImageTo1D_FloatArray(origexpr, result)
                                AnalysisGridHdr = filehdr
                            Else
                                ' Reference extent from cell positions: maxx is the x of the last
                                ' column, ulxmap + (ncols - 1) * xdim, and miny is ulymap - (nrows
                                ' - 1) * ydim. With ulxmap 500000, xdim 30 and 100 columns, maxx =
                                ' 500000 + 99 * 30 = 502970. Rounding to six decimals drops
                                ' floating-point residue such as 502970.0000000001 before the
                                ' bounds are passed on.
                                Dim miny, maxy, minx, maxx As Double
                                With AnalysisGridHdr
                                    minx = Math.Round(.ulxmap, 6)
                                    maxx = Math.Round(.ulxmap + (.ncols - 1) * .xdim, 6)
                                    maxy = Math.Round(.ulymap, 6)
                                    miny = Math.Round(.ulymap - (.nrows - 1) * .ydim, 6)
                                End With
                                ' Without a configured missing range, -9999 is passed for all
                                ' three missing-value arguments; otherwise the range is passed as
                                ' From, To, To.
                                If MissingValueFrom = -9999999 Or MissingValueTo = -9999999 Then
                                    WindowGrid.ReadSubWindowGeoCoords(origexpr, result, True, AnalysisGridHdr, True, minx, miny, maxx, maxy, -9999, -9999, -9999)
                                Else
                                    WindowGrid.ReadSubWindowGeoCoords(origexpr, result, True, AnalysisGridHdr, True, minx, miny, maxx, maxy, MissingValueFrom, MissingValueTo, MissingValueTo)
                                End If
                            End If
                        Else
                            ' A header with zero columns falls back to reading the text as a
                            ' number.
                            ScalarToGrid(result, CDbl(leftoperand), AnalysisGridHdr)
                        End If
                    Else
                        ' Not a file: CDbl turns a numeric literal into a constant grid. An
                        ' unknown name or other non-numeric text makes CDbl throw, and the handler
                        ' below then yields an all-zero grid, so a misspelt variable evaluates as
                        ' 0 rather than stopping the evaluation.
                        ScalarToGrid(result, CDbl(leftoperand), AnalysisGridHdr)
                    End If
                Catch ex As Exception
                    ScalarToGrid(result, 0, AnalysisGridHdr)
                End Try
            End If
        Else
            ' Each pass performs exactly one operation and rebuilds opers and operpos, so the loop
            ' runs once per operator in the text.
            Do While numopers > 0
                done = False
                ' The outer loop walks operators in priority order and the inner loop walks
                ' occurrences left to right, so the leftmost occurrence of the highest-priority
                ' operator present is taken. Because "/" precedes "*" and "-" precedes "+",
                ' "a-b*c" computes b*c first, "a-b+c" computes a-b first, and "a+b-c" becomes
                ' a+(b-c).
                For i = 0 To algebraoperatorslist.GetUpperBound(0)
                    For j = 1 To opers.GetUpperBound(0)
                        If opers(j) = CStr(algebraoperatorslist(i)) Then
                            ' With one operator the operands are everything before and after it,
                            ' and the whole text is replaced by the result.
                            If numopers = 1 Then
                                leftoperand = workexpr.Substring(0, operpos(j))
                                rightoperand = workexpr.Substring(operpos(j) + 1, Len(workexpr) - 1 - operpos(j))
                                startpos = 0
                                endpos = Len(workexpr) - 1
                            Else
                                ' Otherwise the operands stop at the neighbouring operators, and
                                ' startpos and endpos mark the span "left op right" that the
                                ' result replaces. In "a+b*c" with "*" chosen (j = 2), left is "b"
                                ' starting at 2 and right is "c" ending at 4.
                                If j = 1 Then
                                    leftoperand = workexpr.Substring(0, operpos(j))
                                    startpos = 0
                                Else
                                    leftoperand = workexpr.Substring(operpos(j - 1) + 1, operpos(j) - operpos(j - 1) - 1)
                                    startpos = operpos(j - 1) + 1
                                End If
                                If j = numopers Then
                                    rightoperand = workexpr.Substring(operpos(j) + 1, Len(workexpr) - operpos(j) - 1)
                                    endpos = Len(workexpr) - 1
                                Else
                                    rightoperand = workexpr.Substring(operpos(j) + 1, operpos(j + 1) - operpos(j) - 1)
                                    endpos = operpos(j + 1) - 1
                                End If
                            End If
                            ' Operands are looked up in TaggedVars and then among the temporaries;
                            ' a later match overwrites an earlier one, so a temporary wins over a
                            ' tagged variable of the same name. File paths are not resolved here:
                            ' only a lone operand can be read as a raster.
                            leftfound = False
                            rightfound = False
                            For k = 1 To TaggedVars.GetUpperBound(0)
                                If leftoperand = TaggedVars(k).VarName Then
                                    leftarray = TaggedVars(k).VarArray
                                    leftfound = True
                                End If
                                If rightoperand = TaggedVars(k).VarName Then
                                    rightarray = TaggedVars(k).VarArray
                                    rightfound = True
                                End If
                            Next
                            If tempvars IsNot Nothing Then
                                For k = 1 To tempvars.GetUpperBound(0)
                                    If leftoperand = tempvars(k).VarName Then
                                        leftarray = tempvars(k).VarArray
                                        leftfound = True
                                    End If
                                    If rightoperand = tempvars(k).VarName Then
                                        rightarray = tempvars(k).VarArray
                                        rightfound = True
                                    End If
                                Next
                            End If
                            ' An operand found in neither list is read as a number. An empty
                            ' operand, as left of a leading minus, makes CDbl throw and becomes a
                            ' zero grid, so "-5" is evaluated as 0 - 5.
                            If Not leftfound Then
                                Try
                                    ScalarToGrid(leftarray, CDbl(leftoperand), AnalysisGridHdr)
                                Catch ex As Exception
                                    ScalarToGrid(leftarray, 0, AnalysisGridHdr)
                                End Try
                            End If
                            If Not rightfound Then
                                Try
                                    ScalarToGrid(rightarray, CDbl(rightoperand), AnalysisGridHdr)
                                Catch ex As Exception
                                    ScalarToGrid(rightarray, 0, AnalysisGridHdr)
                                End Try
                            End If
                            ' The missing range, when set, selects the masking overload of the
                            ' cell operation.
                            If MissingValueFrom = -9999999 Or MissingValueTo = -9999999 Then
                                result = Process2AlgebraVars(leftarray, rightarray, opers(j))
                            Else
                                result = Process2AlgebraVars(leftarray, rightarray, opers(j), MissingValueFrom, MissingValueTo)
                            End If
                            ' The result is stored as a numbered temporary whose name holds no
                            ' operator character, and the consumed span is replaced by that name:
                            ' "a+b*c" becomes "a+" followed by the first temporary name, leaving
                            ' one operator for the next pass.
                            If numopers > 0 Then
                                tempcount = tempcount + 1
                                ReDim Preserve tempvars(tempcount)
                                tempvars(tempcount).VarName = "tempvar9528470188837_" & tempcount
                                tempvars(tempcount).VarArray = result
                                ' startpos and endpos refer to the text before this splice, so
                                ' every operator position has to be recomputed by the rescan that
                                ' follows.
                                workexpr = workexpr.Substring(0, startpos) & tempvars(tempcount).VarName & workexpr.Substring(endpos + 1, Len(workexpr) - endpos - 1)
                                savedexpr = workexpr
                                ' Rescan, the same as the initial scan; when it finds no operator,
                                ' numopers becomes 0 and the outer loop ends with result holding
                                ' the final grid.
                                pos = workexpr.IndexOfAny(algebraoperatorslist)
                                numopers = 0
                                ReDim operpos(numopers)
                                ReDim opers(numopers)
                                Do While pos <> -1
                                    numopers = numopers + 1
                                    ReDim Preserve operpos(numopers)
                                    ReDim Preserve opers(numopers)
                                    opers(numopers) = workexpr.Substring(pos, 1)
                                    workexpr = workexpr.Remove(pos, 1)
                                    operpos(numopers) = pos + numopers - 1
                                    pos = workexpr.IndexOfAny(algebraoperatorslist)
                                Loop
                                workexpr = savedexpr
                            End If
                            ' done leaves both For loops, so the next pass starts again from the
                            ' highest priority with fresh positions.
                            done = True
                            Exit For
                        End If
                    Next
                    If done Then
                        Exit For
                    End If
                Next
            Loop
        End If
        Return result
    End Function

    ''' <summary>
    ''' Same reduction as the overload above, but each operand name is looked up first in TaggedVars
    ''' and, only if absent there, in TaggedVars2, taking the first match in each list;
    ''' ProcessAlgebraExpr passes its parenthesis sub-results as TaggedVars and UsedVariables as
    ''' TaggedVars2. No whole-expression file test precedes the split here, so a path reaches the
    ''' file branch only when it contains no operator character.
    ''' </summary>
    Function ProcessSimpleAlgebraExpr(ByVal algexpr As String, ByRef TaggedVars() As gisTypes.GridVariable, ByRef TaggedVars2() As gisTypes.GridVariable) As Single()
        Dim leftfound As Boolean
        Dim tempcount As Integer
        Dim result() As Single
        Dim leftarray() As Single
        Dim rightarray() As Single
        Dim tempvars() As gisTypes.GridVariable
        Dim origexpr As String = algexpr
        algexpr = algexpr.Replace(" ", "")
        Dim opers() As String
        Dim operpos() As Integer
        Dim workexpr As String = algexpr
        Dim savedexpr As String
        Dim i, j, k As Integer
        Dim leftoperand As String
        Dim rightoperand As String
        Dim rightfound As Boolean
        ' Operator scan as in the other overload: positions are corrected by numopers - 1 for the
        ' characters already removed.
        Dim pos As Integer = workexpr.IndexOfAny(algebraoperatorslist)
        Dim startpos As Integer
        Dim endpos As Integer
        Dim numopers As Integer = 0
        Dim done As Boolean
        ReDim operpos(numopers)
        ReDim opers(numopers)
        Do While pos <> -1
            numopers = numopers + 1
            ReDim Preserve operpos(numopers)
            ReDim Preserve opers(numopers)
            opers(numopers) = workexpr.Substring(pos, 1)
            workexpr = workexpr.Remove(pos, 1)
            operpos(numopers) = pos + numopers - 1
            pos = workexpr.IndexOfAny(algebraoperatorslist)
        Loop
        workexpr = algexpr
        savedexpr = workexpr

        If numopers = 0 Then
            leftoperand = algexpr
            ' Exit For keeps the first match; TaggedVars2 is consulted only when TaggedVars has no
            ' entry of that name.
            For k = 1 To TaggedVars.GetUpperBound(0)
                If leftoperand = TaggedVars(k).VarName Then
                    result = TaggedVars(k).VarArray
                    leftfound = True
                    Exit For
                End If
            Next
            If Not leftfound Then
                For k = 1 To TaggedVars2.GetUpperBound(0)
                    If leftoperand = TaggedVars2(k).VarName Then
                        result = TaggedVars2(k).VarArray
                        leftfound = True
                        Exit For
                    End If
                Next
            End If
            If Not leftfound Then
                Try
                    ' Raster handling mirrors the other overload, except that the window bounds
                    ' are not rounded, False is passed as the third argument, and the configured
                    ' missing range is passed even while it still holds -9999999.
                    If System.IO.File.Exists(origexpr) Then
                        Dim filehdr As gisTypes.BilHeader = MapIO.ReadBilOrFloat_Headerfile(origexpr)
                        If filehdr.ncols <> 0 Then
                            If AnalysisGridHdr.ncols = 0 Then
                                MapIO.ReadAnyBilImageTo1D_FloatArray(origexpr, result)
                                AnalysisGridHdr = filehdr
                            Else
                                ' rightx is the x of the last column, ulxmap + (ncols - 1) * xdim;
                                ' with 200 rows and ydim 25, lowery = ulymap - 199 * 25 = ulymap -
                                ' 4975.
                                Dim lowery, uppery, ulx, rightx As Double
                                With AnalysisGridHdr
                                    ulx = .ulxmap
                                    rightx = .ulxmap + (.ncols - 1) * .xdim
                                    uppery = .ulymap
                                    lowery = .ulymap - (.nrows - 1) * .ydim
                                End With
                                WindowGrid.ReadSubWindowGeoCoords(origexpr, result, False, AnalysisGridHdr, True, ulx, lowery, rightx, uppery, MissingValueFrom, MissingValueTo, MissingValueTo)
                            End If
                        Else
                            ' Non-raster text becomes a constant grid; parse failures and read
                            ' errors fall through to the zero grid below.
                            ScalarToGrid(result, CDbl(leftoperand), AnalysisGridHdr)
                        End If
                    Else
                        ScalarToGrid(result, CDbl(leftoperand), AnalysisGridHdr)
                    End If
                Catch ex As Exception
                    ScalarToGrid(result, 0, AnalysisGridHdr)
                End Try
            End If
        Else
            ' One operation per pass, chosen by operator priority and then by position, as in the
            ' first overload.
            Do While numopers > 0
                done = False
                For i = 0 To algebraoperatorslist.GetUpperBound(0)
                    For j = 1 To opers.GetUpperBound(0)
                        If opers(j) = CStr(algebraoperatorslist(i)) Then
                            ' Operand boundaries are the neighbouring operators, or the ends of
                            ' the text where there is none.
                            If numopers = 1 Then
                                leftoperand = workexpr.Substring(0, operpos(j))
                                rightoperand = workexpr.Substring(operpos(j) + 1, Len(workexpr) - 1 - operpos(j))
                                startpos = 0
                                endpos = Len(workexpr) - 1
                            Else
                                If j = 1 Then
                                    leftoperand = workexpr.Substring(0, operpos(j))
                                    startpos = 0
                                Else
                                    leftoperand = workexpr.Substring(operpos(j - 1) + 1, operpos(j) - operpos(j - 1) - 1)
                                    startpos = operpos(j - 1) + 1
                                End If
                                If j = numopers Then
                                    rightoperand = workexpr.Substring(operpos(j) + 1, Len(workexpr) - operpos(j) - 1)
                                    endpos = Len(workexpr) - 1
                                Else
                                    rightoperand = workexpr.Substring(operpos(j) + 1, operpos(j + 1) - operpos(j) - 1)
                                    endpos = operpos(j + 1) - 1
                                End If
                            End If
                            leftfound = False
                            rightfound = False
                            ' Each operand is searched separately in TaggedVars, stopping at its
                            ' first match.
                            For k = 1 To TaggedVars.GetUpperBound(0)
                                If leftoperand = TaggedVars(k).VarName Then
                                    leftarray = TaggedVars(k).VarArray
                                    leftfound = True
                                    Exit For
                                End If
                            Next
                            For k = 1 To TaggedVars.GetUpperBound(0)
                                If rightoperand = TaggedVars(k).VarName Then
                                    rightarray = TaggedVars(k).VarArray
                                    rightfound = True
                                    Exit For
                                End If
                            Next
                            ' TaggedVars2 is searched only for the operands TaggedVars did not
                            ' supply.
                            If Not leftfound Then
                                For k = 1 To TaggedVars2.GetUpperBound(0)
                                    If leftoperand = TaggedVars2(k).VarName Then
                                        leftarray = TaggedVars2(k).VarArray
                                        leftfound = True
                                        Exit For
                                    End If
                                Next
                            End If
                            If Not rightfound Then
                                For k = 1 To TaggedVars2.GetUpperBound(0)
                                    If rightoperand = TaggedVars2(k).VarName Then
                                        rightarray = TaggedVars2(k).VarArray
                                        rightfound = True
                                        Exit For
                                    End If
                                Next
                            End If
                            ' Temporaries are searched last and override earlier matches of the
                            ' same name.
                            If tempvars IsNot Nothing Then
                                For k = 1 To tempvars.GetUpperBound(0)
                                    If leftoperand = tempvars(k).VarName Then
                                        leftarray = tempvars(k).VarArray
                                        leftfound = True
                                        Exit For
                                    End If
                                Next
                                For k = 1 To tempvars.GetUpperBound(0)
                                    If rightoperand = tempvars(k).VarName Then
                                        rightarray = tempvars(k).VarArray
                                        rightfound = True
                                        Exit For
                                    End If
                                Next
                            End If
                            ' Unresolved operands become constant grids, or zero grids when the
                            ' text is not numeric.
                            If Not leftfound Then
                                Try
                                    ScalarToGrid(leftarray, CDbl(leftoperand), AnalysisGridHdr)
                                Catch ex As Exception
                                    ScalarToGrid(leftarray, 0, AnalysisGridHdr)
                                End Try
                            End If
                            If Not rightfound Then
                                Try
                                    ScalarToGrid(rightarray, CDbl(rightoperand), AnalysisGridHdr)
                                Catch ex As Exception
                                    ScalarToGrid(rightarray, 0, AnalysisGridHdr)
                                End Try
                            End If
                            If MissingValueFrom = -9999999 Or MissingValueTo = -9999999 Then
                                result = Process2AlgebraVars(leftarray, rightarray, opers(j))
                            Else
                                result = Process2AlgebraVars(leftarray, rightarray, opers(j), MissingValueFrom, MissingValueTo)
                            End If
                            ' Temporary names are numbered from 1 in each call; their prefix
                            ' differs from that of the sub-result names created by
                            ' ProcessAlgebraExpr, so both kinds can appear in one text.
                            If numopers > 0 Then
                                tempcount = tempcount + 1
                                ReDim Preserve tempvars(tempcount)
                                tempvars(tempcount).VarName = "tempvar9528470188837_" & tempcount
                                tempvars(tempcount).VarArray = result
                                ' Replace the consumed span and rescan, as in the first overload.
                                workexpr = workexpr.Substring(0, startpos) & tempvars(tempcount).VarName & workexpr.Substring(endpos + 1, Len(workexpr) - endpos - 1)
                                savedexpr = workexpr
                                pos = workexpr.IndexOfAny(algebraoperatorslist)
                                numopers = 0
                                ReDim operpos(numopers)
                                ReDim opers(numopers)
                                Do While pos <> -1
                                    numopers = numopers + 1
                                    ReDim Preserve operpos(numopers)
                                    ReDim Preserve opers(numopers)
                                    opers(numopers) = workexpr.Substring(pos, 1)
                                    workexpr = workexpr.Remove(pos, 1)
                                    operpos(numopers) = pos + numopers - 1
                                    pos = workexpr.IndexOfAny(algebraoperatorslist)
                                Loop
                                workexpr = savedexpr
                            End If
                            done = True
                            Exit For
                        End If
                    Next
                    If done Then
                        Exit For
                    End If
                Next
            Loop
        End If
        Return result
    End Function

    ''' <summary>
    ''' Applies one operator character cell by cell with missing-value handling. Arithmetic goes to
    ''' a new ImageAlgebraFunctions instance; "&lt;", "&gt;" and the codes written by
    ''' ProcessAlgebraExpr ("~" equal, "{" less-or-equal, "}" greater-or-equal, "!" not equal) go to
    ''' this class's comparison subs, which write 1, 0, or -1 for missing. An operator not listed
    ''' leaves the result Nothing.
    ''' </summary>
    Function Process2AlgebraVars(ByRef var1() As Single, ByRef var2() As Single, ByVal var_operator As String, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim output() As Single
        Dim algfunctions As New ImageAlgebraFunctions
        Select Case var_operator
            Case "/"
                algfunctions.ImageDivide(var1, var2, output, MissingValueFrom, MissingValueTo)
            Case "*"
                algfunctions.ImageMultiply(var1, var2, output, MissingValueFrom, MissingValueTo)
            Case "+"
                algfunctions.ImageAdd(var1, var2, output, MissingValueFrom, MissingValueTo)
            Case "-"
                algfunctions.ImageSubtract(var1, var2, output, MissingValueFrom, MissingValueTo)
            Case "<"
                ' With five arguments the Sub overload is chosen, filling output as Single; the
                ' Int16-returning functions of the same name take four arguments.
                ImageLT(var1, var2, output, MissingValueFrom, MissingValueTo)
            Case ">"
                ImageGT(var1, var2, output, MissingValueFrom, MissingValueTo)
            Case "~"
                ImageEQ(var1, var2, output, MissingValueFrom, MissingValueTo)
            Case "{"
                ImageLTEQ(var1, var2, output, MissingValueFrom, MissingValueTo)
            Case "}"
                ImageGTEQ(var1, var2, output, MissingValueFrom, MissingValueTo)
            Case "!"
                ImageNOT_EQ(var1, var2, output, MissingValueFrom, MissingValueTo)
        End Select
        Return output
    End Function

    ''' <summary>
    ''' Same dispatch without missing-value handling, so comparisons write only 1 or 0. Only the
    ''' division call receives an extra argument, -9999.
    ''' </summary>
    Function Process2AlgebraVars(ByRef var1() As Single, ByRef var2() As Single, ByVal var_operator As String) As Single()
        Dim output() As Single
        Dim algfunctions As New ImageAlgebraFunctions
        Select Case var_operator
            Case "/"
                algfunctions.ImageDivide(var1, var2, output, -9999)
            Case "*"
                algfunctions.ImageMultiply(var1, var2, output)
            Case "+"
                algfunctions.ImageAdd(var1, var2, output)
            Case "-"
                algfunctions.ImageSubtract(var1, var2, output)
            Case "<"
                ImageLT(var1, var2, output)
            Case ">"
                ImageGT(var1, var2, output)
            Case "~"
                ImageEQ(var1, var2, output)
            Case "{"
                ImageLTEQ(var1, var2, output)
            Case "}"
                ImageGTEQ(var1, var2, output)
            Case "!"
                ImageNOT_EQ(var1, var2, output)
        End Select
        Return output
    End Function

    ''' <summary>
    ''' Returns the positions of every occurrence of a one-character string: hits are stored from
    ''' element 1 with element 0 left at 0, so GetUpperBound(0) equals the count; with no hit the
    ''' result is the single-element array {-1}. Each hit is removed before the next search and
    ''' count - 1 is added back, so positions refer to the original string: "(a+(b))" with "(" gives
    ''' {0, 0, 3}. Only one character is removed per hit, so a longer achr gives shifted positions.
    ''' </summary>
    Function AllIndicesOf(ByVal astring As String, ByVal achr As String) As Integer()
        Dim indices() As Integer
        Dim count As Integer = 0
        Dim pos As Integer = astring.IndexOf(achr)
        Do While pos <> -1
            count = count + 1
            ReDim Preserve indices(count)
            indices(count) = pos + count - 1
            astring = astring.Remove(pos, 1)
            pos = astring.IndexOf(achr)
        Loop
        If count = 0 Then
            ReDim indices(0)
            indices(0) = -1
        End If
        Return indices
    End Function

    ''' <summary>
    ''' Same result layout as AllIndicesOf for any character of aChrArray; "a*(b+c)" with the
    ''' operator set gives {0, 1, 4}.
    ''' </summary>
    Function AllIndicesOfAny(ByVal astring As String, ByVal aChrArray() As Char) As Integer()
        Dim indices() As Integer
        Dim count As Integer = 0
        Dim pos As Integer = astring.IndexOfAny(aChrArray)
        Do While pos <> -1
            count = count + 1
            ReDim Preserve indices(count)
            indices(count) = pos + count - 1
            astring = astring.Remove(pos, 1)
            pos = astring.IndexOfAny(aChrArray)
        Loop
        If count = 0 Then
            ReDim indices(0)
            indices(0) = -1
        End If
        Return indices
    End Function

    ''' <summary>
    ''' Dispatches a function of several grid arguments by lower-cased name. funcValues is 0-based
    ''' in argument order; "if" reads three grids (condition, value if true, value if false) and
    ''' every other name reads two, so fewer grids raise IndexOutOfRangeException. An unrecognised
    ''' name returns Nothing.
    ''' </summary>
    Function ProcessFunction(ByVal afunc As String, ByRef funcValues() As gisTypes.GridVariable) As Single()
        Dim result() As Single
        Select Case afunc.ToLower
            Case "atan2"
                result = ImageAtan2(funcValues(0).VarArray, funcValues(1).VarArray)
            Case "bigmul"
                result = ImageBigMul(funcValues(0).VarArray, funcValues(1).VarArray)
            Case "ieeeremainder"
                result = ImageIEEERemainder(funcValues(0).VarArray, funcValues(1).VarArray)
            Case "log"
                result = ImageLog(funcValues(0).VarArray, funcValues(1).VarArray)
            Case "max"
                result = ImageMax(funcValues(0).VarArray, funcValues(1).VarArray)
            Case "min"
                result = ImageMin(funcValues(0).VarArray, funcValues(1).VarArray)
            Case "pow"
                result = ImagePow(funcValues(0).VarArray, funcValues(1).VarArray)
            Case "round"
                result = ImageRound(funcValues(0).VarArray, funcValues(1).VarArray)
            Case "divrem"
                result = ImageDivRem(funcValues(0).VarArray, funcValues(1).VarArray)
            Case "if"
                result = ImageIF(funcValues(0).VarArray, funcValues(1).VarArray, funcValues(2).VarArray)
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Same dispatch calling the masking versions, which write MissingValueFrom wherever an input
    ''' cell lies in the missing range.
    ''' </summary>
    Function ProcessFunction(ByVal afunc As String, ByRef funcValues() As gisTypes.GridVariable, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim result() As Single
        Select Case afunc.ToLower
            Case "atan2"
                result = ImageAtan2(funcValues(0).VarArray, funcValues(1).VarArray, MissingValueFrom, MissingValueTo)
            Case "bigmul"
                result = ImageBigMul(funcValues(0).VarArray, funcValues(1).VarArray, MissingValueFrom, MissingValueTo)
            Case "ieeeremainder"
                result = ImageIEEERemainder(funcValues(0).VarArray, funcValues(1).VarArray, MissingValueFrom, MissingValueTo)
            Case "log"
                result = ImageLog(funcValues(0).VarArray, funcValues(1).VarArray, MissingValueFrom, MissingValueTo)
            Case "max"
                result = ImageMax(funcValues(0).VarArray, funcValues(1).VarArray, MissingValueFrom, MissingValueTo)
            Case "min"
                result = ImageMin(funcValues(0).VarArray, funcValues(1).VarArray, MissingValueFrom, MissingValueTo)
            Case "pow"
                result = ImagePow(funcValues(0).VarArray, funcValues(1).VarArray, MissingValueFrom, MissingValueTo)
            Case "round"
                result = ImageRound(funcValues(0).VarArray, funcValues(1).VarArray, MissingValueFrom, MissingValueTo)
            Case "divrem"
                result = ImageDivRem(funcValues(0).VarArray, funcValues(1).VarArray, MissingValueFrom, MissingValueTo)
            Case "if"
                result = ImageIF(funcValues(0).VarArray, funcValues(1).VarArray, funcValues(2).VarArray, MissingValueFrom, MissingValueTo)
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Cell-wise Math.Atan2(arg1, arg2), the angle in radians of the point with y = arg1 and x =
    ''' arg2, so 1 and -1 give about 2.356. The output length follows arg1, so arg2 needs at least
    ''' as many cells.
    ''' </summary>
    Function ImageAtan2(ByRef arg1() As Single, ByRef arg2() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim upper As Integer = arg1.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            ' And binds tighter than Or in VB, so the test reads: arg1 inside the range, or arg2
            ' inside it; both bounds are inclusive.
            If arg1(i) >= MissingValueFrom And arg1(i) <= MissingValueTo Or arg2(i) >= MissingValueFrom And arg2(i) <= MissingValueTo Then
                output(i) = MissingValueFrom
            Else
                output(i) = CSng(Math.Atan2(arg1(i), arg2(i)))
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' CInt rounds each value to the nearest integer, ties to even, before Math.BigMul forms the
    ''' 64-bit product, which is stored as Single: 2.5 and 3.5 become 2 * 4 = 8. Values outside the
    ''' Int32 range make CInt throw OverflowException, and products above 16777216 can lose low
    ''' digits as Single.
    ''' </summary>
    Function ImageBigMul(ByRef arg1() As Single, ByRef arg2() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim upper As Integer = arg1.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            If arg1(i) >= MissingValueFrom And arg1(i) <= MissingValueTo Or arg2(i) >= MissingValueFrom And arg2(i) <= MissingValueTo Then
                output(i) = MissingValueFrom
            Else
                output(i) = Math.BigMul(CInt(arg1(i)), CInt(arg2(i)))
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Math.IEEERemainder returns x - y * q with q the quotient rounded to the nearest integer,
    ''' ties to even, so 10 and 3 give 1 while 11 and 3 give -1; a zero divisor gives NaN.
    ''' </summary>
    Function ImageIEEERemainder(ByRef arg1() As Single, ByRef arg2() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim upper As Integer = arg1.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            If arg1(i) >= MissingValueFrom And arg1(i) <= MissingValueTo Or arg2(i) >= MissingValueFrom And arg2(i) <= MissingValueTo Then
                output(i) = MissingValueFrom
            Else
                output(i) = CSng(Math.IEEERemainder(arg1(i), arg2(i)))
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Logarithm of arg1 in the base arg2, cell by cell: 8 and 2 give 3. Unlike the one-argument
    ''' log there is no domain test, so non-positive values or a base of 1 give NaN or an infinity
    ''' instead of a missing flag.
    ''' </summary>
    Function ImageLog(ByRef arg1() As Single, ByRef arg2() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim upper As Integer = arg1.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            If arg1(i) >= MissingValueFrom And arg1(i) <= MissingValueTo Or arg2(i) >= MissingValueFrom And arg2(i) <= MissingValueTo Then
                output(i) = MissingValueFrom
            Else
                output(i) = CSng(Math.Log(arg1(i), arg2(i)))
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Larger of the two cell values; since missing cells are caught first, a missing code cannot
    ''' be returned as the maximum.
    ''' </summary>
    Function ImageMax(ByRef arg1() As Single, ByRef arg2() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim upper As Integer = arg1.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            If arg1(i) >= MissingValueFrom And arg1(i) <= MissingValueTo Or arg2(i) >= MissingValueFrom And arg2(i) <= MissingValueTo Then
                output(i) = MissingValueFrom
            Else
                output(i) = Math.Max(arg1(i), arg2(i))
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Smaller of the two cell values; a missing cell in either input gives MissingValueFrom rather
    ''' than taking part in the comparison.
    ''' </summary>
    Function ImageMin(ByRef arg1() As Single, ByRef arg2() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim upper As Integer = arg1.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            If arg1(i) >= MissingValueFrom And arg1(i) <= MissingValueTo Or arg2(i) >= MissingValueFrom And arg2(i) <= MissingValueTo Then
                output(i) = MissingValueFrom
            Else
                output(i) = Math.Min(arg1(i), arg2(i))
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' arg1 raised to arg2, computed in Double and narrowed to Single: 2 and 10 give 1024, a
    ''' negative base with a fractional exponent gives NaN, and results beyond the Single range
    ''' become infinity.
    ''' </summary>
    Function ImagePow(ByRef arg1() As Single, ByRef arg2() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim upper As Integer = arg1.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            If arg1(i) >= MissingValueFrom And arg1(i) <= MissingValueTo Or arg2(i) >= MissingValueFrom And arg2(i) <= MissingValueTo Then
                output(i) = MissingValueFrom
            Else
                output(i) = CSng(Math.Pow(arg1(i), arg2(i)))
            End If
        Next
        Return output
    End Function


    ''' <summary>
    ''' Writes 1 where arg1 &lt; arg2, 0 where not, and -1 where either input is missing; output is
    ''' replaced by a new array sized like arg1. The masking ImageIF reads a condition of exactly -1
    ''' as missing.
    ''' </summary>
    Sub ImageLT(ByRef arg1() As Single, ByRef arg2() As Single, ByRef output() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)
        Dim i As Integer
        Dim upper As Integer = arg1.GetUpperBound(0)
        ReDim output(upper)
        For i = 0 To upper
            If arg1(i) >= MissingValueFrom And arg1(i) <= MissingValueTo Or arg2(i) >= MissingValueFrom And arg2(i) <= MissingValueTo Then
                output(i) = -1
            ElseIf arg1(i) < arg2(i) Then
                output(i) = 1
            Else
                output(i) = 0
            End If
        Next
    End Sub

    ''' <summary>
    ''' Less-or-equal test behind the "{" code: 3 and 3 give 1, 4 and 3 give 0.
    ''' </summary>
    Sub ImageLTEQ(ByRef arg1() As Single, ByRef arg2() As Single, ByRef output() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)
        Dim i As Integer
        Dim upper As Integer = arg1.GetUpperBound(0)
        ReDim output(upper)
        For i = 0 To upper
            If arg1(i) >= MissingValueFrom And arg1(i) <= MissingValueTo Or arg2(i) >= MissingValueFrom And arg2(i) <= MissingValueTo Then
                output(i) = -1
            ElseIf arg1(i) <= arg2(i) Then
                output(i) = 1
            Else
                output(i) = 0
            End If
        Next
    End Sub

    ''' <summary>
    ''' Strict greater-than behind "&gt;": equal values give 0. The missing test comes before the
    ''' comparison, so -1 stays distinct from a false result.
    ''' </summary>
    Sub ImageGT(ByRef arg1() As Single, ByRef arg2() As Single, ByRef output() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)
        Dim i As Integer
        Dim upper As Integer = arg1.GetUpperBound(0)
        ReDim output(upper)
        For i = 0 To upper
            If arg1(i) >= MissingValueFrom And arg1(i) <= MissingValueTo Or arg2(i) >= MissingValueFrom And arg2(i) <= MissingValueTo Then
                output(i) = -1
            ElseIf arg1(i) > arg2(i) Then
                output(i) = 1
            Else
                output(i) = 0
            End If
        Next
    End Sub

    ''' <summary>
    ''' Greater-or-equal behind the "}" code. A NaN cell outside the missing range compares false
    ''' and gives 0.
    ''' </summary>
    Sub ImageGTEQ(ByRef arg1() As Single, ByRef arg2() As Single, ByRef output() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)
        Dim i As Integer
        Dim upper As Integer = arg1.GetUpperBound(0)
        ReDim output(upper)
        For i = 0 To upper
            If arg1(i) >= MissingValueFrom And arg1(i) <= MissingValueTo Or arg2(i) >= MissingValueFrom And arg2(i) <= MissingValueTo Then
                output(i) = -1
            ElseIf arg1(i) >= arg2(i) Then
                output(i) = 1
            Else
                output(i) = 0
            End If
        Next
    End Sub

    ''' <summary>
    ''' Not-equal behind the "!" code written for "&lt;&gt;". A NaN cell outside the missing range
    ''' differs from every value, itself included, and gives 1.
    ''' </summary>
    Sub ImageNOT_EQ(ByRef arg1() As Single, ByRef arg2() As Single, ByRef output() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)
        Dim i As Integer
        Dim upper As Integer = arg1.GetUpperBound(0)
        ReDim output(upper)
        For i = 0 To upper
            If arg1(i) >= MissingValueFrom And arg1(i) <= MissingValueTo Or arg2(i) >= MissingValueFrom And arg2(i) <= MissingValueTo Then
                output(i) = -1
            ElseIf arg1(i) <> arg2(i) Then
                output(i) = 1
            Else
                output(i) = 0
            End If
        Next
    End Sub

    ''' <summary>
    ''' Equality behind the "~" code written for "==". The comparison is exact on Single values, so
    ''' results that differ only by rounding in earlier operations give 0.
    ''' </summary>
    Sub ImageEQ(ByRef arg1() As Single, ByRef arg2() As Single, ByRef output() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)
        Dim i As Integer
        Dim upper As Integer = arg1.GetUpperBound(0)
        ReDim output(upper)
        For i = 0 To upper
            If arg1(i) >= MissingValueFrom And arg1(i) <= MissingValueTo Or arg2(i) >= MissingValueFrom And arg2(i) <= MissingValueTo Then
                output(i) = -1
            ElseIf arg1(i) = arg2(i) Then
                output(i) = 1
            Else
                output(i) = 0
            End If
        Next
    End Sub


    ''' <summary>
    ''' Plain less-than used when no missing range is set: only 1 or 0 is written, and missing codes
    ''' are compared as ordinary numbers.
    ''' </summary>
    Sub ImageLT(ByRef arg1() As Single, ByRef arg2() As Single, ByRef output() As Single)
        Dim i As Integer
        Dim upper As Integer = arg1.GetUpperBound(0)
        ReDim output(upper)
        For i = 0 To upper
            If arg1(i) < arg2(i) Then
                output(i) = 1
            Else
                output(i) = 0
            End If
        Next
    End Sub


    ''' <summary>
    ''' Plain less-or-equal; a missing code such as -9999 compared with 5 gives 1, because it is
    ''' treated as a number.
    ''' </summary>
    Sub ImageLTEQ(ByRef arg1() As Single, ByRef arg2() As Single, ByRef output() As Single)
        Dim i As Integer
        Dim upper As Integer = arg1.GetUpperBound(0)
        ReDim output(upper)
        For i = 0 To upper
            If arg1(i) <= arg2(i) Then
                output(i) = 1
            Else
                output(i) = 0
            End If
        Next
    End Sub


    ''' <summary>
    ''' Plain greater-than writing 1 or 0 into a new array sized like arg1.
    ''' </summary>
    Sub ImageGT(ByRef arg1() As Single, ByRef arg2() As Single, ByRef output() As Single)
        Dim i As Integer
        Dim upper As Integer = arg1.GetUpperBound(0)
        ReDim output(upper)
        For i = 0 To upper
            If arg1(i) > arg2(i) Then
                output(i) = 1
            Else
                output(i) = 0
            End If
        Next
    End Sub


    ''' <summary>
    ''' Plain greater-or-equal; equal cells give 1.
    ''' </summary>
    Sub ImageGTEQ(ByRef arg1() As Single, ByRef arg2() As Single, ByRef output() As Single)
        Dim i As Integer
        Dim upper As Integer = arg1.GetUpperBound(0)
        ReDim output(upper)
        For i = 0 To upper
            If arg1(i) >= arg2(i) Then
                output(i) = 1
            Else
                output(i) = 0
            End If
        Next
    End Sub


    ''' <summary>
    ''' Plain not-equal; NaN cells give 1.
    ''' </summary>
    Sub ImageNOT_EQ(ByRef arg1() As Single, ByRef arg2() As Single, ByRef output() As Single)
        Dim i As Integer
        Dim upper As Integer = arg1.GetUpperBound(0)
        ReDim output(upper)
        For i = 0 To upper
            If arg1(i) <> arg2(i) Then
                output(i) = 1
            Else
                output(i) = 0
            End If
        Next
    End Sub


    ''' <summary>
    ''' Plain exact equality; NaN cells give 0.
    ''' </summary>
    Sub ImageEQ(ByRef arg1() As Single, ByRef arg2() As Single, ByRef output() As Single)
        Dim i As Integer
        Dim upper As Integer = arg1.GetUpperBound(0)
        ReDim output(upper)
        For i = 0 To upper
            If arg1(i) = arg2(i) Then
                output(i) = 1
            Else
                output(i) = 0
            End If
        Next
    End Sub


    ''' <summary>
    ''' Function form returning a new Int16 grid with the same 1, 0 and -1 coding as the Sub of the
    ''' same name.
    ''' </summary>
    Function ImageLT(ByRef arg1() As Single, ByRef arg2() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Int16()
        Dim upper As Integer = arg1.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Int16
        For i = 0 To upper
            If arg1(i) >= MissingValueFrom And arg1(i) <= MissingValueTo Or arg2(i) >= MissingValueFrom And arg2(i) <= MissingValueTo Then
                output(i) = -1
            ElseIf arg1(i) < arg2(i) Then
                output(i) = 1
            Else
                output(i) = 0
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Int16 less-or-equal with -1 marking missing cells.
    ''' </summary>
    Function ImageLTEQ(ByRef arg1() As Single, ByRef arg2() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Int16()
        Dim upper As Integer = arg1.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Int16
        For i = 0 To upper
            If arg1(i) >= MissingValueFrom And arg1(i) <= MissingValueTo Or arg2(i) >= MissingValueFrom And arg2(i) <= MissingValueTo Then
                output(i) = -1
            ElseIf arg1(i) <= arg2(i) Then
                output(i) = 1
            Else
                output(i) = 0
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Int16 greater-than with -1 marking missing cells.
    ''' </summary>
    Function ImageGT(ByRef arg1() As Single, ByRef arg2() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Int16()
        Dim upper As Integer = arg1.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Int16
        For i = 0 To upper
            If arg1(i) >= MissingValueFrom And arg1(i) <= MissingValueTo Or arg2(i) >= MissingValueFrom And arg2(i) <= MissingValueTo Then
                output(i) = -1
            ElseIf arg1(i) > arg2(i) Then
                output(i) = 1
            Else
                output(i) = 0
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Int16 greater-or-equal with -1 marking missing cells.
    ''' </summary>
    Function ImageGTEQ(ByRef arg1() As Single, ByRef arg2() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Int16()
        Dim upper As Integer = arg1.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Int16
        For i = 0 To upper
            If arg1(i) >= MissingValueFrom And arg1(i) <= MissingValueTo Or arg2(i) >= MissingValueFrom And arg2(i) <= MissingValueTo Then
                output(i) = -1
            ElseIf arg1(i) >= arg2(i) Then
                output(i) = 1
            Else
                output(i) = 0
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Int16 not-equal with -1 marking missing cells.
    ''' </summary>
    Function ImageNOT_EQ(ByRef arg1() As Single, ByRef arg2() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Int16()
        Dim upper As Integer = arg1.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Int16
        For i = 0 To upper
            If arg1(i) >= MissingValueFrom And arg1(i) <= MissingValueTo Or arg2(i) >= MissingValueFrom And arg2(i) <= MissingValueTo Then
                output(i) = -1
            ElseIf arg1(i) <> arg2(i) Then
                output(i) = 1
            Else
                output(i) = 0
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Int16 equality with -1 marking missing cells.
    ''' </summary>
    Function ImageEQ(ByRef arg1() As Single, ByRef arg2() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Int16()
        Dim upper As Integer = arg1.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Int16
        For i = 0 To upper
            If arg1(i) >= MissingValueFrom And arg1(i) <= MissingValueTo Or arg2(i) >= MissingValueFrom And arg2(i) <= MissingValueTo Then
                output(i) = -1
            ElseIf arg1(i) = arg2(i) Then
                output(i) = 1
            Else
                output(i) = 0
            End If
        Next
        Return output
    End Function


    ''' <summary>
    ''' Chooses argtrue where the condition rounds to 1 and argfalse elsewhere. The cell becomes
    ''' MissingValueFrom when the condition is -1, a missing comparison, or when either branch value
    ''' is missing, including the branch that would not be chosen.
    ''' </summary>
    Function ImageIF(ByRef condition() As Single, ByRef argtrue() As Single, ByRef argfalse() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim upper As Integer = condition.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            If argtrue(i) >= MissingValueFrom And argtrue(i) <= MissingValueTo Or argfalse(i) >= MissingValueFrom And argfalse(i) <= MissingValueTo Or condition(i) = -1 Then
                output(i) = MissingValueFrom
            ElseIf CInt(condition(i)) = 1 Then
                output(i) = argtrue(i)
            Else
                output(i) = argfalse(i)
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Plain form: a condition of -1 is just another value other than 1 and selects argfalse.
    ''' </summary>
    Function ImageIF(ByRef condition() As Single, ByRef argtrue() As Single, ByRef argfalse() As Single) As Single()
        Dim upper As Integer = condition.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            If CInt(condition(i)) = 1 Then
                output(i) = argtrue(i)
            Else
                output(i) = argfalse(i)
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Rounds arg1 to the number of decimals given by arg2 after CInt: 1.25 with 1 digit gives 1.2,
    ''' since Math.Round breaks ties to even. A digit count outside 0 to 15 makes Math.Round throw
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Function ImageRound(ByRef arg1() As Single, ByRef arg2() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim upper As Integer = arg1.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            If arg1(i) >= MissingValueFrom And arg1(i) <= MissingValueTo Or arg2(i) >= MissingValueFrom And arg2(i) <= MissingValueTo Then
                output(i) = MissingValueFrom
            Else
                output(i) = CSng(Math.Round(arg1(i), CInt(arg2(i))))
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Keeps only the remainder of integer division after CInt rounds both values; it carries the
    ''' dividend's sign, so 7 and 3 give 1 and -7 and 3 give -1. A divisor that rounds to 0 raises
    ''' DivideByZeroException.
    ''' </summary>
    Function ImageDivRem(ByRef arg1() As Single, ByRef arg2() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim upper As Integer = arg1.GetUpperBound(0)
        Dim remainder, i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            If arg1(i) >= MissingValueFrom And arg1(i) <= MissingValueTo Or arg2(i) >= MissingValueFrom And arg2(i) <= MissingValueTo Then
                output(i) = MissingValueFrom
            Else
                Math.DivRem(CInt(arg1(i)), CInt(arg2(i)), remainder)
                output(i) = remainder
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Values outside [-1, 1] have no arccosine and are written as missing instead of NaN; inside,
    ''' the result is radians from 0 to pi, 0 giving about 1.5708.
    ''' </summary>
    Function ImageAcos(ByRef arg As Single(), ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            If arg(i) >= MissingValueFrom And arg(i) <= MissingValueTo Or arg(i) > 1 Or arg(i) < -1 Then
                output(i) = MissingValueFrom
            Else
                output(i) = CSng(Math.Acos(arg(i)))
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Same domain test as ImageAcos; results lie from -pi/2 to pi/2, 1 giving about 1.5708.
    ''' </summary>
    Function ImageAsin(ByRef arg As Single(), ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            If arg(i) >= MissingValueFrom And arg(i) <= MissingValueTo Or arg(i) > 1 Or arg(i) < -1 Then
                output(i) = MissingValueFrom
            Else
                output(i) = CSng(Math.Asin(arg(i)))
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' No domain limit applies; results stay between -pi/2 and pi/2, 1 giving about 0.7854.
    ''' </summary>
    Function ImageAtan(ByRef arg As Single(), ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            If arg(i) >= MissingValueFrom And arg(i) <= MissingValueTo Then
                output(i) = MissingValueFrom
            Else
                output(i) = CSng(Math.Atan(arg(i)))
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Smallest whole number not below the value: 2.1 gives 3 and -2.1 gives -2.
    ''' </summary>
    Function ImageCeiling(ByRef arg As Single(), ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            If arg(i) >= MissingValueFrom And arg(i) <= MissingValueTo Then
                output(i) = MissingValueFrom
            Else
                output(i) = CSng(Math.Ceiling(arg(i)))
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Input is taken as radians, so degree grids need ImageDeg2Rad first; 0 gives 1.
    ''' </summary>
    Function ImageCos(ByRef arg As Single(), ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            If arg(i) >= MissingValueFrom And arg(i) <= MissingValueTo Then
                output(i) = MissingValueFrom
            Else
                output(i) = CSng(Math.Cos(arg(i)))
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Hyperbolic cosine; beyond an absolute input of about 89.4 the result exceeds the Single
    ''' range and becomes infinity after narrowing.
    ''' </summary>
    Function ImageCosh(ByRef arg As Single(), ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            If arg(i) >= MissingValueFrom And arg(i) <= MissingValueTo Then
                output(i) = MissingValueFrom
            Else
                output(i) = CSng(Math.Cosh(arg(i)))
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' e raised to the value; inputs above about 88.7 exceed the Single range and become infinity.
    ''' </summary>
    Function ImageExp(ByRef arg As Single(), ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            If arg(i) >= MissingValueFrom And arg(i) <= MissingValueTo Then
                output(i) = MissingValueFrom
            Else
                output(i) = CSng(Math.Exp(arg(i)))
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Largest whole number not above the value: -2.1 gives -3.
    ''' </summary>
    Function ImageFloor(ByRef arg As Single(), ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            If arg(i) >= MissingValueFrom And arg(i) <= MissingValueTo Then
                output(i) = MissingValueFrom
            Else
                output(i) = CSng(Math.Floor(arg(i)))
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Natural logarithm with zero and negative cells written as missing instead of negative
    ''' infinity or NaN.
    ''' </summary>
    Function ImageLog(ByRef arg As Single(), ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            If arg(i) >= MissingValueFrom And arg(i) <= MissingValueTo Or arg(i) <= 0 Then
                output(i) = MissingValueFrom
            Else
                output(i) = CSng(Math.Log(arg(i)))
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Base-10 logarithm with the same test: 1000 gives 3, and 0 gives MissingValueFrom.
    ''' </summary>
    Function ImageLog10(ByRef arg As Single(), ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            If arg(i) >= MissingValueFrom And arg(i) <= MissingValueTo Or arg(i) <= 0 Then
                output(i) = MissingValueFrom
            Else
                output(i) = CSng(Math.Log10(arg(i)))
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Rounds to a whole number with ties to even: 2.5 gives 2 and 3.5 gives 4.
    ''' </summary>
    Function ImageRound(ByRef arg As Single(), ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            If arg(i) >= MissingValueFrom And arg(i) <= MissingValueTo Then
                output(i) = MissingValueFrom
            Else
                output(i) = CSng(Math.Round(arg(i)))
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' -1, 0 or 1 by the sign of the value; Math.Sign throws ArithmeticException on a NaN cell.
    ''' </summary>
    Function ImageSign(ByRef arg As Single(), ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            If arg(i) >= MissingValueFrom And arg(i) <= MissingValueTo Then
                output(i) = MissingValueFrom
            Else
                output(i) = Math.Sign(arg(i))
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Sine of a radian value: pi/2 gives 1.
    ''' </summary>
    Function ImageSin(ByRef arg As Single(), ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            If arg(i) >= MissingValueFrom And arg(i) <= MissingValueTo Then
                output(i) = MissingValueFrom
            Else
                output(i) = CSng(Math.Sin(arg(i)))
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Absolute value; only missing cells are replaced.
    ''' </summary>
    Function ImageAbs(ByRef arg As Single(), ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            If arg(i) >= MissingValueFrom And arg(i) <= MissingValueTo Then
                output(i) = MissingValueFrom
            Else
                output(i) = Math.Abs(arg(i))
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Hyperbolic sine; like ImageCosh it leaves the Single range beyond about 89.4 in absolute
    ''' value.
    ''' </summary>
    Function ImageSinh(ByRef arg As Single(), ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            If arg(i) >= MissingValueFrom And arg(i) <= MissingValueTo Then
                output(i) = MissingValueFrom
            Else
                output(i) = CSng(Math.Sinh(arg(i)))
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Negative cells are written as missing; zero is allowed and gives 0.
    ''' </summary>
    Function ImageSqrt(ByRef arg As Single(), ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            If arg(i) >= MissingValueFrom And arg(i) <= MissingValueTo Or arg(i) < 0 Then
                output(i) = MissingValueFrom
            Else
                output(i) = CSng(Math.Sqrt(arg(i)))
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Near odd multiples of pi/2 the result becomes very large in magnitude rather than missing.
    ''' </summary>
    Function ImageTan(ByRef arg As Single(), ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            If arg(i) >= MissingValueFrom And arg(i) <= MissingValueTo Then
                output(i) = MissingValueFrom
            Else
                output(i) = CSng(Math.Tan(arg(i)))
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Output lies between -1 and 1; large inputs give values at or next to the limits.
    ''' </summary>
    Function ImageTanh(ByRef arg As Single(), ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            If arg(i) >= MissingValueFrom And arg(i) <= MissingValueTo Then
                output(i) = MissingValueFrom
            Else
                output(i) = CSng(Math.Tanh(arg(i)))
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Drops the fraction toward zero: -2.7 gives -2, where ImageFloor gives -3.
    ''' </summary>
    Function ImageTruncate(ByRef arg As Single(), ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            If arg(i) >= MissingValueFrom And arg(i) <= MissingValueTo Then
                output(i) = MissingValueFrom
            Else
                output(i) = CSng(Math.Truncate(arg(i)))
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' pi * x / 180 in Double, then narrowed: 180 gives about 3.14159 and 90 about 1.5708.
    ''' </summary>
    Function ImageDeg2Rad(ByRef arg As Single(), ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            If arg(i) >= MissingValueFrom And arg(i) <= MissingValueTo Then
                output(i) = MissingValueFrom
            Else
                output(i) = CSng(Math.PI * arg(i) / 180)
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' 180 * x / pi: 3.14159 gives about 180.
    ''' </summary>
    Function ImageRad2Deg(ByRef arg As Single(), ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            If arg(i) >= MissingValueFrom And arg(i) <= MissingValueTo Then
                output(i) = MissingValueFrom
            Else
                output(i) = CSng(180 * arg(i) / Math.PI)
            End If
        Next
        Return output
    End Function

    ''' <summary>
    ''' Unmasked Atan2: missing codes enter the angle calculation as ordinary numbers.
    ''' </summary>
    Function ImageAtan2(ByRef arg1() As Single, ByRef arg2() As Single) As Single()
        Dim upper As Integer = arg1.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            output(i) = CSng(Math.Atan2(arg1(i), arg2(i)))
        Next
        Return output
    End Function


    ''' <summary>
    ''' Unmasked BigMul; the same CInt rounding and Int32 overflow rule as the masking version
    ''' applies.
    ''' </summary>
    Function ImageBigMul(ByRef arg1() As Single, ByRef arg2() As Single) As Single()
        Dim upper As Integer = arg1.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            output(i) = Math.BigMul(CInt(arg1(i)), CInt(arg2(i)))
        Next
        Return output
    End Function

    ''' <summary>
    ''' Unmasked IEEE remainder; a zero divisor leaves NaN in the grid.
    ''' </summary>
    Function ImageIEEERemainder(ByRef arg1() As Single, ByRef arg2() As Single) As Single()
        Dim upper As Integer = arg1.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            output(i) = CSng(Math.IEEERemainder(arg1(i), arg2(i)))
        Next
        Return output
    End Function


    ''' <summary>
    ''' Unmasked logarithm of arg1 in base arg2.
    ''' </summary>
    Function ImageLog(ByRef arg1() As Single, ByRef arg2() As Single) As Single()
        Dim upper As Integer = arg1.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            output(i) = CSng(Math.Log(arg1(i), arg2(i)))
        Next
        Return output
    End Function

    ''' <summary>
    ''' Unmasked maximum: a large negative missing code loses to any valid value, so it disappears
    ''' from the result where the other cell is valid.
    ''' </summary>
    Function ImageMax(ByRef arg1() As Single, ByRef arg2() As Single) As Single()
        Dim upper As Integer = arg1.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            output(i) = Math.Max(arg1(i), arg2(i))
        Next
        Return output
    End Function


    ''' <summary>
    ''' Unmasked minimum: a large negative missing code wins against any valid value and is carried
    ''' into the result.
    ''' </summary>
    Function ImageMin(ByRef arg1() As Single, ByRef arg2() As Single) As Single()
        Dim upper As Integer = arg1.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            output(i) = Math.Min(arg1(i), arg2(i))
        Next
        Return output
    End Function

    ''' <summary>
    ''' Unmasked power.
    ''' </summary>
    Function ImagePow(ByRef arg1() As Single, ByRef arg2() As Single) As Single()
        Dim upper As Integer = arg1.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            output(i) = CSng(Math.Pow(arg1(i), arg2(i)))
        Next
        Return output
    End Function

    ''' <summary>
    ''' Unmasked rounding to arg2 decimals, with the same 0 to 15 digit limit.
    ''' </summary>
    Function ImageRound(ByRef arg1() As Single, ByRef arg2() As Single) As Single()
        Dim upper As Integer = arg1.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            output(i) = CSng(Math.Round(arg1(i), CInt(arg2(i))))
        Next
        Return output
    End Function


    ''' <summary>
    ''' Remainders are collected in a separate Integer array and then copied into the Single output.
    ''' </summary>
    Function ImageDivRem(ByRef arg1() As Single, ByRef arg2() As Single) As Single()
        Dim upper As Integer = arg1.GetUpperBound(0)
        Dim remainders(upper) As Integer
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            Math.DivRem(CInt(arg1(i)), CInt(arg2(i)), remainders(i))
            output(i) = remainders(i)
        Next
        Return output
    End Function


    ''' <summary>
    ''' Without the domain test, values outside [-1, 1] give NaN.
    ''' </summary>
    Function ImageAcos(ByRef arg As Single()) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            output(i) = CSng(Math.Acos(arg(i)))
        Next
        Return output
    End Function

    ''' <summary>
    ''' Values outside [-1, 1] give NaN.
    ''' </summary>
    Function ImageAsin(ByRef arg As Single()) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            output(i) = CSng(Math.Asin(arg(i)))
        Next
        Return output
    End Function


    ''' <summary>
    ''' Unmasked arctangent.
    ''' </summary>
    Function ImageAtan(ByRef arg As Single()) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            output(i) = CSng(Math.Atan(arg(i)))
        Next
        Return output
    End Function


    ''' <summary>
    ''' Unmasked ceiling.
    ''' </summary>
    Function ImageCeiling(ByRef arg As Single()) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            output(i) = CSng(Math.Ceiling(arg(i)))
        Next
        Return output
    End Function

    ''' <summary>
    ''' Unmasked cosine of radian values.
    ''' </summary>
    Function ImageCos(ByRef arg As Single()) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            output(i) = CSng(Math.Cos(arg(i)))
        Next
        Return output
    End Function

    ''' <summary>
    ''' Unmasked hyperbolic cosine.
    ''' </summary>
    Function ImageCosh(ByRef arg As Single()) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            output(i) = CSng(Math.Cosh(arg(i)))
        Next
        Return output
    End Function

    ''' <summary>
    ''' Unmasked exponential; large inputs become infinity.
    ''' </summary>
    Function ImageExp(ByRef arg As Single()) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            output(i) = CSng(Math.Exp(arg(i)))
        Next
        Return output
    End Function

    ''' <summary>
    ''' Unmasked floor.
    ''' </summary>
    Function ImageFloor(ByRef arg As Single()) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            output(i) = CSng(Math.Floor(arg(i)))
        Next
        Return output
    End Function

    ''' <summary>
    ''' Zero gives negative infinity and negative values NaN.
    ''' </summary>
    Function ImageLog(ByRef arg As Single()) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            output(i) = CSng(Math.Log(arg(i)))
        Next
        Return output
    End Function

    ''' <summary>
    ''' Zero gives negative infinity and negative values NaN.
    ''' </summary>
    Function ImageLog10(ByRef arg As Single()) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            output(i) = CSng(Math.Log10(arg(i)))
        Next
        Return output
    End Function

    ''' <summary>
    ''' Unmasked rounding to whole numbers, ties to even.
    ''' </summary>
    Function ImageRound(ByRef arg As Single()) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            output(i) = CSng(Math.Round(arg(i)))
        Next
        Return output
    End Function

    ''' <summary>
    ''' A NaN cell makes Math.Sign throw ArithmeticException, which is not caught on its way out of
    ''' ProcessAlgebraExpr.
    ''' </summary>
    Function ImageSign(ByRef arg As Single()) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            output(i) = Math.Sign(arg(i))
        Next
        Return output
    End Function

    ''' <summary>
    ''' Unmasked sine.
    ''' </summary>
    Function ImageSin(ByRef arg As Single()) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            output(i) = CSng(Math.Sin(arg(i)))
        Next
        Return output
    End Function

    ''' <summary>
    ''' Unmasked absolute value; negative missing codes become positive.
    ''' </summary>
    Function ImageAbs(ByRef arg As Single()) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            output(i) = Math.Abs(arg(i))
        Next
        Return output
    End Function

    ''' <summary>
    ''' Unmasked hyperbolic sine.
    ''' </summary>
    Function ImageSinh(ByRef arg As Single()) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            output(i) = CSng(Math.Sinh(arg(i)))
        Next
        Return output
    End Function

    ''' <summary>
    ''' Negative values give NaN.
    ''' </summary>
    Function ImageSqrt(ByRef arg As Single()) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            output(i) = CSng(Math.Sqrt(arg(i)))
        Next
        Return output
    End Function

    ''' <summary>
    ''' Unmasked tangent.
    ''' </summary>
    Function ImageTan(ByRef arg As Single()) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            output(i) = CSng(Math.Tan(arg(i)))
        Next
        Return output
    End Function

    ''' <summary>
    ''' Unmasked hyperbolic tangent.
    ''' </summary>
    Function ImageTanh(ByRef arg As Single()) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            output(i) = CSng(Math.Tanh(arg(i)))
        Next
        Return output
    End Function

    ''' <summary>
    ''' Unmasked truncation toward zero.
    ''' </summary>
    Function ImageTruncate(ByRef arg As Single()) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            output(i) = CSng(Math.Truncate(arg(i)))
        Next
        Return output
    End Function


    ''' <summary>
    ''' Unmasked degree-to-radian conversion.
    ''' </summary>
    Function ImageDeg2Rad(ByRef arg As Single()) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            output(i) = CSng(Math.PI * arg(i) / 180)
        Next
        Return output
    End Function

    ''' <summary>
    ''' Unmasked radian-to-degree conversion.
    ''' </summary>
    Function ImageRad2Deg(ByRef arg As Single()) As Single()
        Dim upper As Integer = arg.GetUpperBound(0)
        Dim i As Integer
        Dim output(upper) As Single
        For i = 0 To upper
            output(i) = CSng(180 * arg(i) / Math.PI)
        Next
        Return output
    End Function


    ''' <summary>
    ''' Dispatches a one-argument function by lower-cased name to the unmasked cell function. Here
    ''' "log" is the natural logarithm and "round" rounds to whole numbers; their two-argument forms
    ''' are reached only when the argument text holds a list separator. An unknown name returns
    ''' Nothing.
    ''' </summary>
    Function ProcessFunction(ByVal afunc As String, ByVal arg As Single()) As Single()
        Dim result() As Single
        Select Case afunc.ToLower
            Case "abs"
                result = ImageAbs(arg)
            Case "acos"
                result = ImageAcos(arg)
            Case "asin"
                result = ImageAsin(arg)
            Case "atan"
                result = ImageAtan(arg)
            Case "ceiling"
                result = ImageCeiling(arg)
            Case "cos"
                result = ImageCos(arg)
            Case "cosh"
                result = ImageCosh(arg)
            Case "exp"
                result = ImageExp(arg)
            Case "floor"
                result = ImageFloor(arg)
            Case "log"
                result = ImageLog(arg)
            Case "log10"
                result = ImageLog10(arg)
            Case "round"
                result = ImageRound(arg)
            Case "sign"
                result = ImageSign(arg)
            Case "sin"
                result = ImageSin(arg)
            Case "sinh"
                result = ImageSinh(arg)
            Case "sqrt"
                result = ImageSqrt(arg)
            Case "tan"
                result = ImageTan(arg)
            Case "tanh"
                result = ImageTanh(arg)
            Case "truncate"
                result = ImageTruncate(arg)
            Case "deg2rad"
                result = ImageDeg2Rad(arg)
            Case "rad2deg"
                result = ImageRad2Deg(arg)
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Same dispatch to the masking versions, which also apply the domain tests for acos, asin,
    ''' log, log10 and sqrt.
    ''' </summary>
    Function ProcessFunction(ByVal afunc As String, ByVal arg As Single(), ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Single()
        Dim result() As Single
        Select Case afunc.ToLower
            Case "abs"
                result = ImageAbs(arg, MissingValueFrom, MissingValueTo)
            Case "acos"
                result = ImageAcos(arg, MissingValueFrom, MissingValueTo)
            Case "asin"
                result = ImageAsin(arg, MissingValueFrom, MissingValueTo)
            Case "atan"
                result = ImageAtan(arg, MissingValueFrom, MissingValueTo)
            Case "ceiling"
                result = ImageCeiling(arg, MissingValueFrom, MissingValueTo)
            Case "cos"
                result = ImageCos(arg, MissingValueFrom, MissingValueTo)
            Case "cosh"
                result = ImageCosh(arg, MissingValueFrom, MissingValueTo)
            Case "exp"
                result = ImageExp(arg, MissingValueFrom, MissingValueTo)
            Case "floor"
                result = ImageFloor(arg, MissingValueFrom, MissingValueTo)
            Case "log"
                result = ImageLog(arg, MissingValueFrom, MissingValueTo)
            Case "log10"
                result = ImageLog10(arg, MissingValueFrom, MissingValueTo)
            Case "round"
                result = ImageRound(arg, MissingValueFrom, MissingValueTo)
            Case "sign"
                result = ImageSign(arg, MissingValueFrom, MissingValueTo)
            Case "sin"
                result = ImageSin(arg, MissingValueFrom, MissingValueTo)
            Case "sinh"
                result = ImageSinh(arg, MissingValueFrom, MissingValueTo)
            Case "sqrt"
                result = ImageSqrt(arg, MissingValueFrom, MissingValueTo)
            Case "tan"
                result = ImageTan(arg, MissingValueFrom, MissingValueTo)
            Case "tanh"
                result = ImageTanh(arg, MissingValueFrom, MissingValueTo)
            Case "truncate"
                result = ImageTruncate(arg, MissingValueFrom, MissingValueTo)
            Case "deg2rad"
                result = ImageDeg2Rad(arg, MissingValueFrom, MissingValueTo)
            Case "rad2deg"
                result = ImageRad2Deg(arg, MissingValueFrom, MissingValueTo)
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Evaluates one expression that may contain parentheses and function calls and returns its
    ''' grid, or Nothing when the counts of "(" and ")" differ. Each pass takes the innermost
    ''' leftmost parenthesis pair, evaluates its content, applies a function when a name stands
    ''' before the "(", stores the grid as a numbered sub-result and splices that name into the
    ''' text. When no parentheses remain, the flat rest is reduced by ProcessSimpleAlgebraExpr.
    ''' </summary>
    Function ProcessAlgebraExpr(ByVal algexpr As String) As Single()
        Dim FinalResult() As Single
        ' Function arguments are split on this separator; the Split below uses only its first
        ' character.
        Dim listseparator As String = ProgrammingUtilities.GetRegionListSeparator()
        ' Two-character comparisons become single codes first because the operator scanner reads
        ' one character at a time; "<=" must not be seen as "<" followed by "=".
        algexpr = algexpr.Replace("==", "~")
        algexpr = algexpr.Replace(">=", "}")
        algexpr = algexpr.Replace("<=", "{")
        algexpr = algexpr.Replace("<>", "!")
        ' Entry order is the priority used by ProcessSimpleAlgebraExpr: division, multiplication,
        ' subtraction, addition, then the comparisons, so "a+b>c" compares a+b with c.
        algebraoperatorslist(0) = "/"c
        algebraoperatorslist(1) = "*"c
        algebraoperatorslist(2) = "-"c
        algebraoperatorslist(3) = "+"c
        algebraoperatorslist(4) = "<"c
        algebraoperatorslist(5) = ">"c
        algebraoperatorslist(6) = "!"c
        algebraoperatorslist(7) = "{"c
        algebraoperatorslist(8) = "}"c
        algebraoperatorslist(9) = "~"c
        Dim operindices() As Integer
        Dim isfunction As Boolean
        Dim funcstart As Integer
        Dim funcname As String
        Dim exprresult() As Single
        Dim workexpr As String = algexpr
        Dim openpars() As Integer
        Dim closepars() As Integer
        Dim m, n As Integer
        Dim numsubs As Integer = 0
        Dim numvars As Integer
        ' With at least one "(" element 0 holds 0; with none it holds -1, which the test below
        ' checks.
        openpars = AllIndicesOf(algexpr, "(")
        closepars = AllIndicesOf(algexpr, ")")
        Dim numopen As Integer = openpars.GetUpperBound(0)
        Dim numclose As Integer = closepars.GetUpperBound(0)
        Dim subexpr As String
        Dim subvars() As gisTypes.GridVariable
        ' Unbalanced parentheses skip evaluation entirely, and Nothing is returned.
        If numopen = numclose Then
            ' A whole expression naming an existing file has its parentheses ignored, so a path
            ' containing "(1)" is read as a file.
            If System.IO.File.Exists(algexpr) Then
                openpars(0) = -1
            End If
            If openpars(0) <> -1 Then
                ' One sub-result slot per "(" in the text; each pass consumes exactly one pair, so
                ' subcount never exceeds numsubs.
                numsubs = numopen
                numvars = UsedVariables.GetUpperBound(0)
                ReDim Preserve subvars(numsubs)
                Dim subopen() As Integer
                Dim subclose() As Integer
                Dim subcount As Integer
                Dim paircount As Integer
                Dim operchars() As Char
                Dim pairfound As Boolean
                ' Sub-result names are a fixed prefix plus 1 to numsubs; slot 0 gets no name.
                For m = 1 To numsubs
                    subvars(m).VarName = "temp1385940682__sub" & m
                Next
                subcount = 0
                paircount = 0
                ' operchars copies the priority table with one extra element left as the null
                ' character.
                ReDim operchars(algebraoperatorslist.GetUpperBound(0) + 1)
                For m = 0 To algebraoperatorslist.GetUpperBound(0)
                    operchars(m) = algebraoperatorslist(m)
                Next
                ' One pair per pass; numsubs is recounted from the rewritten text at the end of
                ' each pass.
                Do While numsubs > 0
                    ReDim subopen(numsubs)
                    ReDim subclose(numsubs)
                    paircount = 0
                    pairfound = False
                    ' The first ")" from the left is paired with the nearest "(" before it,
                    ' searched from the right, which is the innermost pair. In "(a+(b*c))" the ")"
                    ' at 7 pairs with the "(" at 3, so "b*c" is evaluated first.
                    For m = 1 To numsubs
                        If closepars(m) <> -1 Then
                            paircount = paircount + 1
                            subclose(paircount) = closepars(m)
                            For n = numsubs To 1 Step -1
                                If openpars(n) <> -1 AndAlso openpars(n) < closepars(m) Then
                                    subopen(paircount) = openpars(n)
                                    openpars(n) = -1
                                    closepars(m) = -1
                                    pairfound = True
                                    Exit For
                                End If
                            Next
                            If pairfound Then
                                Exit For
                            End If
                        End If
                    Next
                    subcount = subcount + 1
                    operindices = AllIndicesOfAny(workexpr, operchars)
                    isfunction = False
                    ' A function name is recognised when the pair does not open the text and the
                    ' first operator, if any, lies at or after the "(": then either this "(" is
                    ' the first in the text, as in "sqrt(a)" with the name from 0, or it is the
                    ' second and the first opens the text, as in "(sqrt(a))" with the name from 1.
                    If operindices(0) = -1 OrElse operindices(1) >= subopen(1) Then
                        If subopen(1) <> 0 Then
                            Dim openindices() As Integer = AllIndicesOf(workexpr, "(")
                            If openindices(1) = subopen(1) Then
                                isfunction = True
                                funcstart = 0
                            End If
                            If openindices.GetUpperBound(0) > 1 AndAlso (openindices(2) = subopen(1) And workexpr.Substring(openindices(1), 1) = "(") Then
                                isfunction = True
                                funcstart = openindices(1) + 1
                            End If
                        End If
                    End If
                    ' Otherwise the nearest operator before the "(" decides: directly adjacent
                    ' means a plain group, as in "a*(b+c)"; otherwise the characters between form
                    ' the name, as in "a*sqrt(b)" with the name starting after "*".
                    If Not isfunction Then
                        For m = operindices.GetUpperBound(0) To 1 Step -1
                            If operindices(m) < subopen(1) Then
                                If subopen(1) - operindices(m) = 1 Then
                                    isfunction = False
                                    Exit For
                                End If
                                isfunction = True
                                funcstart = operindices(m) + 1
                                Exit For
                            End If
                        Next
                    End If
                    ' Text strictly between the pair; it holds no parentheses because the pair is
                    ' innermost.
                    subexpr = workexpr.Substring(subopen(1) + 1, subclose(1) - subopen(1) - 1)
                    If isfunction Then
                        funcname = workexpr.Substring(funcstart, subopen(1) - funcstart)
                        ' No list separator: a one-argument function, its argument evaluated with
                        ' earlier sub-results and user variables visible.
                        If subexpr.IndexOf(listseparator) = -1 Then
                            Dim funcarg() As Single = ProcessSimpleAlgebraExpr(subexpr, subvars, UsedVariables)
                            ' The missing range selects the masking function set, as it does for
                            ' operators.
                            If MissingValueFrom = -9999999 Or MissingValueTo = -9999999 Then
                                subvars(subcount).VarArray = ProcessFunction(funcname, funcarg)
                            Else
                                subvars(subcount).VarArray = ProcessFunction(funcname, funcarg, MissingValueFrom, MissingValueTo)
                            End If
                        Else
                            ' Several arguments: each piece is evaluated on its own and passed
                            ' 0-based in order, as the condition, true value and false value of
                            ' "if".
                            Dim funcargs() As String = subexpr.Split(CChar(listseparator))
                            Dim funcbands(funcargs.GetUpperBound(0)) As gisTypes.GridVariable
                            For m = 0 To funcargs.GetUpperBound(0)
                                funcbands(m).VarArray = ProcessSimpleAlgebraExpr(funcargs(m), subvars, UsedVariables)
                            Next
                            If MissingValueFrom = -9999999 Or MissingValueTo = -9999999 Then
                                subvars(subcount).VarArray = ProcessFunction(funcname, funcbands)
                            Else
                                subvars(subcount).VarArray = ProcessFunction(funcname, funcbands, MissingValueFrom, MissingValueTo)
                            End If
                        End If
                        ' The name and both parentheses are replaced together, from funcstart
                        ' through ")": "a*sqrt(b)" becomes "a*" followed by the sub-result name.
                        workexpr = workexpr.Substring(0, funcstart) & subvars(subcount).VarName & workexpr.Substring(subclose(1) + 1, Len(workexpr) - subclose(1) - 1)
                    Else
                        subvars(subcount).VarArray = ProcessSimpleAlgebraExpr(subexpr, subvars, UsedVariables)
                        ' A plain group is replaced from "(" through ")": "(a+b)*c" becomes the
                        ' sub-result name followed by "*c".
                        workexpr = workexpr.Substring(0, subopen(1)) & subvars(subcount).VarName & workexpr.Substring(subclose(1) + 1, Len(workexpr) - subclose(1) - 1)
                    End If
                    ' Positions are recomputed because the splice changed the text; with no "("
                    ' left the upper bound is 0 and the loop ends.
                    openpars = AllIndicesOf(workexpr, "(")
                    closepars = AllIndicesOf(workexpr, ")")
                    numsubs = openpars.GetUpperBound(0)
                Loop
                ' The remaining flat text can refer to both sub-results and user variables.
                exprresult = ProcessSimpleAlgebraExpr(workexpr, subvars, UsedVariables)
            Else
                ' No parentheses: only user variables are visible.
                exprresult = ProcessSimpleAlgebraExpr(algexpr, UsedVariables)
            End If
            FinalResult = exprresult
        End If

        Return FinalResult


    End Function


    ''' <summary>
    ''' Position of the first UsedVariables entry whose name equals VarName, searching from slot 0,
    ''' or -1 when absent.
    ''' </summary>
    Function GetVarNameIndex(ByVal VarName As String) As Integer
        Dim Index As Integer = -1
        Dim i As Integer
        For i = 0 To UsedVariables.GetUpperBound(0)
            If VarName = UsedVariables(i).VarName Then
                Index = i
                Exit For
            End If
        Next
        Return Index

    End Function


    ''' <summary>
    ''' Handles one assignment line "name = expression": the expression is evaluated by
    ''' ProcessAlgebraExpr and its grid stored under the name in UsedVariables, the entry being
    ''' created when needed. The line comes back through the ByRef argument with comparisons
    ''' rewritten to single-character codes. A line without "=" changes nothing, and the empty
    ''' string is returned in every case.
    ''' </summary>
    Function ReadAlgebraInfo(ByRef Algebra_line As String) As String
        Dim i As Integer
        Dim varname As String
        Dim varfound As Boolean
        Dim varindex As Integer
        Dim parts() As String
        Dim lastindex As Integer
        Dim infoline As String = ""
        ' Comparisons are rewritten before the "=" test so that "==", ">=" and "<=" are not taken
        ' for the assignment; "x = a==b" then splits into "x " and " a~b".
        Algebra_line = Algebra_line.Replace("==", "~")
        Algebra_line = Algebra_line.Replace(">=", "}")
        Algebra_line = Algebra_line.Replace("<=", "{")
        Algebra_line = Algebra_line.Replace("<>", "!")
        If Algebra_line.Contains("=") Then
            parts = Algebra_line.Split("="c)
            varname = parts(0).Trim
            ' Double quotes are removed so a quoted file path can serve as the expression.
            If parts(1).Contains("""") Then
                parts(1) = parts(1).Replace("""", "")
            End If
            If UsedVariables IsNot Nothing Then
                varfound = False
                ' Search starts at slot 1 and has no exit, so with duplicate names the last match
                ' is reused.
                For i = 1 To UsedVariables.GetUpperBound(0)
                    If varname = UsedVariables(i).VarName Then
                        varfound = True
                        varindex = i
                    End If
                Next
                If Not varfound Then
                    ' Unknown name: the table grows by one and the new entry receives the name.
                    lastindex = UsedVariables.GetUpperBound(0)
                    ReDim Preserve UsedVariables(lastindex + 1)
                    UsedVariables(lastindex + 1).VarName = varname
                    varindex = lastindex + 1
                End If
            Else
                ' First assignment: slot 0 stays empty and the variable goes into slot 1, matching
                ' the lookups that start at 1.
                ReDim UsedVariables(1)
                UsedVariables(1).VarName = varname
                varindex = 1
                varfound = True
            End If
            parts(1) = parts(1).Trim
            ' An expression that is a readable raster file is also recorded as the variable's file
            ' name, so a one-argument Save of this variable writes to that same path.
            If System.IO.File.Exists(parts(1)) Then
                If MapIO.ReadBilOrFloat_Headerfile(parts(1)).ncols <> 0 Then
                    UsedVariables(varindex).VarFileName = parts(1)
                End If
            End If
            ' Evaluation runs for file paths as well; ProcessAlgebraExpr then loads the raster or
            ' cuts it to the reference extent.
            UsedVariables(varindex).VarArray = ProcessAlgebraExpr(parts(1))
        End If
        Return infoline
    End Function

    ''' <summary>
    ''' Processes several assignment lines split on line feeds, each as "name = expression". Unlike
    ''' ReadAlgebraInfo it does not rewrite comparisons before splitting on "=", strip quotes, trim
    ''' the expression or record file names, and any carriage return before a line feed stays at the
    ''' end of the expression text.
    ''' </summary>
    Function ReadAlgebraInfo_OLD(ByRef Algebra_SR As String) As String
        Dim lines() As String = Algebra_SR.Split(ControlChars.Lf)
        Dim i, j As Integer
        Dim varname As String
        Dim varfound As Boolean
        Dim varindex As Integer
        Dim parts() As String
        Dim lastindex As Integer
        Dim infoline As String = ""
        For i = 0 To lines.GetUpperBound(0)
            If lines(i).Contains("=") Then
                parts = lines(i).Split("="c)
                varname = parts(0).Trim
                If UsedVariables IsNot Nothing Then
                    varfound = False
                    For j = 1 To UsedVariables.GetUpperBound(0)
                        If varname = UsedVariables(j).VarName Then
                            varfound = True
                            varindex = j
                        End If
                    Next
                    If Not varfound Then
                        lastindex = UsedVariables.GetUpperBound(0)
                        ReDim Preserve UsedVariables(lastindex + 1)
                        UsedVariables(lastindex + 1).VarName = varname
                        varindex = lastindex + 1
                    End If
                Else
                    ReDim UsedVariables(1)
                    UsedVariables(1).VarName = varname
                    varindex = 1
                    varfound = True
                End If
                ' Each expression is evaluated and stored as in ReadAlgebraInfo.
                UsedVariables(varindex).VarArray = ProcessAlgebraExpr(parts(1))
            End If
        Next
        Return infoline
    End Function


    ''' <summary>
    ''' Writes the first variable named avarname as floating-point data with AnalysisGridHdr.
    ''' Without a stored file name the path becomes OutputFolder plus the name plus ".bil", and that
    ''' path is kept on the variable. A Nothing OutputFolder compares equal to "" in VB and so also
    ''' prevents a path. Returns False when the name is absent or no path could be formed.
    ''' </summary>
    Public Function Save(ByVal avarname As String) As Boolean
        Dim saved As Boolean = False
        Dim i As Integer
        For i = 0 To UsedVariables.GetUpperBound(0)
            If avarname = UsedVariables(i).VarName Then
                If IsNothing(UsedVariables(i).VarFileName) AndAlso OutputFolder <> "" Then
                    ' The backslash is appended to the field itself, so later saves reuse the
                    ' completed folder.
                    If Right(OutputFolder, 1) <> "\" Then
                        OutputFolder = OutputFolder & "\"
                    End If
                    UsedVariables(i).VarFileName = OutputFolder & avarname & ".bil"
                End If
                If Not IsNothing(UsedVariables(i).VarFileName) Then
                    MapIO.writeArrayTofltFile(UsedVariables(i).VarFileName, UsedVariables(i).VarArray, AnalysisGridHdr)
                    saved = True
                End If
                Exit For
            End If
        Next
        Return saved
    End Function

    ''' <summary>
    ''' Writes to afilename whatever name is stored, then records afilename on the variable; returns
    ''' False only when the name is not found.
    ''' </summary>
    Public Function Save(ByVal avarname As String, ByVal afilename As String) As Boolean
        Dim saved As Boolean = False
        Dim i As Integer
        For i = 0 To UsedVariables.GetUpperBound(0)
            If avarname = UsedVariables(i).VarName Then
                MapIO.writeArrayTofltFile(afilename, UsedVariables(i).VarArray, AnalysisGridHdr)
                UsedVariables(i).VarFileName = afilename
                saved = True
                Exit For
            End If
        Next
        Return saved
    End Function

    ''' <summary>
    ''' Converts the grid with ChangeDataPrecision.ConvertTo16bit and writes it with
    ''' writeArrayToBilFile, following Save's path rules. The conversion runs before the path check,
    ''' so it happens even when nothing is written.
    ''' </summary>
    Public Function SaveAs16Bit(ByVal avarname As String) As Boolean
        Dim saved As Boolean = False
        Dim i As Integer
        Dim shortarray() As Short
        Dim precision As New ChangeDataPrecision
        For i = 0 To UsedVariables.GetUpperBound(0)
            If avarname = UsedVariables(i).VarName Then
                precision.ConvertTo16bit(UsedVariables(i).VarArray, shortarray)
                If IsNothing(UsedVariables(i).VarFileName) AndAlso OutputFolder <> "" Then
                    If Right(OutputFolder, 1) <> "\" Then
                        OutputFolder = OutputFolder & "\"
                    End If
                    UsedVariables(i).VarFileName = OutputFolder & avarname & ".bil"
                End If
                If Not IsNothing(UsedVariables(i).VarFileName) Then
                    MapIO.writeArrayToBilFile(UsedVariables(i).VarFileName, shortarray, AnalysisGridHdr)
                    saved = True
                End If
                Exit For
            End If
        Next
        Return saved
    End Function

    ''' <summary>
    ''' Writes the 16-bit conversion to afilename and records the path and Datatype code 2.
    ''' </summary>
    Public Function SaveAs16Bit(ByVal avarname As String, ByVal afilename As String) As Boolean
        Dim saved As Boolean = False
        Dim i As Integer
        Dim shortarray() As Short
        Dim precision As New ChangeDataPrecision
        For i = 0 To UsedVariables.GetUpperBound(0)
            If avarname = UsedVariables(i).VarName Then
                precision.ConvertTo16bit(UsedVariables(i).VarArray, shortarray)
                MapIO.writeArrayToBilFile(afilename, shortarray, AnalysisGridHdr)
                UsedVariables(i).VarFileName = afilename
                UsedVariables(i).Datatype = 2
                saved = True
                Exit For
            End If
        Next
        Return saved
    End Function


    ''' <summary>
    ''' 8-bit counterpart of SaveAs16Bit using ConvertTo8bit, with the same path rules.
    ''' </summary>
    Public Function SaveAs8Bit(ByVal avarname As String) As Boolean
        Dim saved As Boolean = False
        Dim i As Integer
        Dim bytearray() As Byte
        Dim precision As New ChangeDataPrecision
        For i = 0 To UsedVariables.GetUpperBound(0)
            If avarname = UsedVariables(i).VarName Then
                precision.ConvertTo8bit(UsedVariables(i).VarArray, bytearray)
                If IsNothing(UsedVariables(i).VarFileName) AndAlso OutputFolder <> "" Then
                    If Right(OutputFolder, 1) <> "\" Then
                        OutputFolder = OutputFolder & "\"
                    End If
                    UsedVariables(i).VarFileName = OutputFolder & avarname & ".bil"
                End If
                If Not IsNothing(UsedVariables(i).VarFileName) Then
                    MapIO.writeArrayToBilFile(UsedVariables(i).VarFileName, bytearray, AnalysisGridHdr)
                    saved = True
                End If
                Exit For
            End If
        Next
        Return saved
    End Function

    ''' <summary>
    ''' Writes the 8-bit conversion to afilename and records the path and Datatype code 1.
    ''' </summary>
    Public Function SaveAs8Bit(ByVal avarname As String, ByVal afilename As String) As Boolean
        Dim saved As Boolean = False
        Dim i As Integer
        Dim bytearray() As Byte
        Dim precision As New ChangeDataPrecision
        For i = 0 To UsedVariables.GetUpperBound(0)
            If avarname = UsedVariables(i).VarName Then
                precision.ConvertTo8bit(UsedVariables(i).VarArray, bytearray)
                MapIO.writeArrayToBilFile(afilename, bytearray, AnalysisGridHdr)
                UsedVariables(i).VarFileName = afilename
                UsedVariables(i).Datatype = 1
                saved = True
                Exit For
            End If
        Next
        Return saved
    End Function


    ''' <summary>
    ''' Stores a variable in the narrowest type that holds it: a sample of cells decides whether it
    ''' is fractional and goes to a float file; otherwise the minimum and maximum choose 8-bit
    ''' (Datatype 1), 16-bit (2), 32-bit integer (3) or, beyond that, float. The converted array is
    ''' also kept on the variable. The path follows Save's rules, and nothing is written without a
    ''' path and a grid.
    ''' </summary>
    Public Function SaveAsOptimum(ByVal avarname As String) As Boolean
        Dim saved As Boolean = False
        Dim stats As New ImageGlobalStatistics
        Dim precision As New ChangeDataPrecision
        Dim b, i As Integer
        Dim minval, maxval As Double
        Dim sampleidx As Integer
        For i = 0 To UsedVariables.GetUpperBound(0)
            If avarname = UsedVariables(i).VarName Then
                If IsNothing(UsedVariables(i).VarFileName) AndAlso OutputFolder <> "" Then
                    If Right(OutputFolder, 1) <> "\" Then
                        OutputFolder = OutputFolder & "\"
                    End If
                    UsedVariables(i).VarFileName = OutputFolder & avarname & ".bil"
                End If
                If Not IsNothing(UsedVariables(i).VarFileName) AndAlso Not IsNothing(UsedVariables(i).VarArray) Then
                    Dim nvals As Integer = UsedVariables(i).VarArray.GetUpperBound(0)
                    Dim hasfraction As Boolean = False
                    ' Twenty cells are sampled at index nvals / b, rounded by CInt, for b = 1 to
                    ' 20; with an upper bound of 999 they are 999, 500, 333, 250 and so on. A
                    ' value that differs from its CInt rounding has a fraction. Cells outside the
                    ' sample are not tested, and a sampled value outside the Int32 range makes
                    ' CInt throw OverflowException.
                    For b = 1 To 20
                        sampleidx = CInt(nvals / b)
                        If UsedVariables(i).VarArray(sampleidx) - CInt(UsedVariables(i).VarArray(sampleidx)) <> 0 Then
                            hasfraction = True
                            ' The float file replaces the last three characters of the path with
                            ' "flt", so "out.bil" becomes "out.flt"; VarFileName keeps the old
                            ' name on this path.
                            MapIO.writeArrayTofltFile(Left(UsedVariables(i).VarFileName, Len(UsedVariables(i).VarFileName) - 3) & "flt", UsedVariables(i).VarArray, AnalysisGridHdr)
                            saved = True
                            Exit For
                        End If
                    Next
                    ' A fraction found ends the whole search, and the integer tests below are
                    ' skipped.
                    If hasfraction Then
                        Exit For
                    End If
                    ' Minimum and maximum come from ImageGlobalStatistics with -9999 and two
                    ' flags; the ranges are then tested from narrowest to widest, so a minimum of
                    ' -5 and a maximum of 200 fails the 0 to 255 test and is written as 16-bit.
                    stats.CalcImgMinMax(UsedVariables(i).VarArray, minval, maxval, -9999, True, False)
                    If minval >= 0 And maxval <= 255 Then
                        precision.ConvertTo8bit(UsedVariables(i).VarArray, UsedVariables(i).VarByteArray)
                        MapIO.writeArrayToBilFile(UsedVariables(i).VarFileName, UsedVariables(i).VarByteArray, AnalysisGridHdr)
                        UsedVariables(i).Datatype = 1
                        saved = True
                        Exit For
                    End If
                    If minval >= -32768 And maxval <= 32767 Then
                        precision.ConvertTo16bit(UsedVariables(i).VarArray, UsedVariables(i).VarShortArray)
                        MapIO.writeArrayToBilFile(UsedVariables(i).VarFileName, UsedVariables(i).VarShortArray, AnalysisGridHdr)
                        UsedVariables(i).Datatype = 2
                        saved = True
                        Exit For
                    End If
                    If minval >= -2147483648.0 And maxval <= 2147483647.0 Then
                        precision.ConvertTo32bit(UsedVariables(i).VarArray, UsedVariables(i).VarIntArray)
                        MapIO.writeArrayToBilFile(UsedVariables(i).VarFileName, UsedVariables(i).VarIntArray, AnalysisGridHdr)
                        UsedVariables(i).Datatype = 3
                        saved = True
                        Exit For
                    End If
                    ' Values beyond the Int32 range fall back to a float file, and here the new
                    ' name is stored on the variable.
                    Dim fltname As String = Left(UsedVariables(i).VarFileName, Len(UsedVariables(i).VarFileName) - 3) & "flt"
                    UsedVariables(i).VarFileName = fltname
                    MapIO.writeArrayTofltFile(fltname, UsedVariables(i).VarArray, AnalysisGridHdr)
                    saved = True
                    Exit For
                End If
            End If
        Next
        Return saved
    End Function


    ''' <summary>
    ''' Same choice as the one-argument SaveAsOptimum, always writing to afilename, or to afilename
    ''' with "flt" replacing its last three characters for float output; an entry without a grid is
    ''' skipped.
    ''' </summary>
    Public Function SaveAsOptimum(ByVal avarname As String, ByVal afilename As String) As Boolean
        Dim saved As Boolean = False
        Dim stats As New ImageGlobalStatistics
        Dim precision As New ChangeDataPrecision
        Dim b, i As Integer
        Dim minval, maxval As Double
        Dim sampleidx As Integer
        For i = 0 To UsedVariables.GetUpperBound(0)
            If avarname = UsedVariables(i).VarName AndAlso Not IsNothing(UsedVariables(i).VarArray) Then
                Dim nvals As Integer = UsedVariables(i).VarArray.GetUpperBound(0)
                Dim hasfraction As Boolean = False
                For b = 1 To 20
                    sampleidx = CInt(nvals / b)
                    ' Same twenty-cell fraction sample; the float path is written but not stored
                    ' on the variable.
                    If UsedVariables(i).VarArray(sampleidx) - CInt(UsedVariables(i).VarArray(sampleidx)) <> 0 Then
                        hasfraction = True
                        MapIO.writeArrayTofltFile(Left(afilename, Len(afilename) - 3) & "flt", UsedVariables(i).VarArray, AnalysisGridHdr)
                        saved = True
                        Exit For
                    End If
                Next
                If hasfraction Then
                    Exit For
                End If
                ' Same narrowest-range choice, recording afilename and the Datatype code on
                ' success.
                stats.CalcImgMinMax(UsedVariables(i).VarArray, minval, maxval, -9999, True, False)
                If minval >= 0 And maxval <= 255 Then
                    precision.ConvertTo8bit(UsedVariables(i).VarArray, UsedVariables(i).VarByteArray)
                    MapIO.writeArrayToBilFile(afilename, UsedVariables(i).VarByteArray, AnalysisGridHdr)
                    UsedVariables(i).VarFileName = afilename
                    UsedVariables(i).Datatype = 1
                    saved = True
                    Exit For
                End If
                If minval >= -32768 And maxval <= 32767 Then
                    precision.ConvertTo16bit(UsedVariables(i).VarArray, UsedVariables(i).VarShortArray)
                    MapIO.writeArrayToBilFile(afilename, UsedVariables(i).VarShortArray, AnalysisGridHdr)
                    UsedVariables(i).VarFileName = afilename
                    UsedVariables(i).Datatype = 2
                    saved = True
                    Exit For
                End If
                If minval >= -2147483648.0 And maxval <= 2147483647.0 Then
                    precision.ConvertTo32bit(UsedVariables(i).VarArray, UsedVariables(i).VarIntArray)
                    MapIO.writeArrayToBilFile(afilename, UsedVariables(i).VarIntArray, AnalysisGridHdr)
                    UsedVariables(i).VarFileName = afilename
                    UsedVariables(i).Datatype = 3
                    saved = True
                    Exit For
                End If
                Dim fltname As String = Left(afilename, Len(afilename) - 3) & "flt"
                UsedVariables(i).VarFileName = fltname
                MapIO.writeArrayTofltFile(fltname, UsedVariables(i).VarArray, AnalysisGridHdr)
                saved = True
                Exit For
            End If
        Next
        Return saved
    End Function

    ''' <summary>
    ''' Like SaveAsOptimum but without the fraction test: the minimum and maximum always pick an
    ''' integer type, 32-bit being the fallback for anything wider than 16 bits, so fractional grids
    ''' also pass through an integer conversion.
    ''' </summary>
    Public Function SaveAsOptimumInt(ByVal avarname As String) As Boolean
        Dim saved As Boolean = False
        Dim i As Integer
        Dim found As Boolean = False
        Dim stats As New ImageGlobalStatistics
        Dim precision As New ChangeDataPrecision
        Dim minval, maxval As Double
        For i = 0 To UsedVariables.GetUpperBound(0)
            If avarname = UsedVariables(i).VarName Then
                If IsNothing(UsedVariables(i).VarFileName) AndAlso OutputFolder <> "" Then
                    If Right(OutputFolder, 1) <> "\" Then
                        OutputFolder = OutputFolder & "\"
                    End If
                    UsedVariables(i).VarFileName = OutputFolder & avarname & ".bil"
                End If
                If Not IsNothing(UsedVariables(i).VarFileName) AndAlso Not IsNothing(UsedVariables(i).VarArray) Then
                    found = True
                    stats.CalcImgMinMax(UsedVariables(i).VarArray, minval, maxval, -9999, True, False)
                    If minval >= 0 And maxval <= 255 Then
                        precision.ConvertTo8bit(UsedVariables(i).VarArray, UsedVariables(i).VarByteArray)
                        MapIO.writeArrayToBilFile(UsedVariables(i).VarFileName, UsedVariables(i).VarByteArray, AnalysisGridHdr)
                        UsedVariables(i).Datatype = 1
                        saved = True
                    ElseIf minval >= -32768 And maxval <= 32767 Then
                        precision.ConvertTo16bit(UsedVariables(i).VarArray, UsedVariables(i).VarShortArray)
                        MapIO.writeArrayToBilFile(UsedVariables(i).VarFileName, UsedVariables(i).VarShortArray, AnalysisGridHdr)
                        UsedVariables(i).Datatype = 2
                        saved = True
                    Else
                        precision.ConvertTo32bit(UsedVariables(i).VarArray, UsedVariables(i).VarIntArray)
                        MapIO.writeArrayToBilFile(UsedVariables(i).VarFileName, UsedVariables(i).VarIntArray, AnalysisGridHdr)
                        UsedVariables(i).Datatype = 3
                        saved = True
                    End If
                End If
                ' The search stops at the first matching variable that had both a path and a grid;
                ' a match lacking either lets the loop go on to later entries with the same name.
                If found Then
                    Exit For
                End If
            End If
        Next
        Return saved
    End Function



    ''' <summary>
    ''' Writes to afilename; found is tested after every entry, so the loop ends at the first match
    ''' that has a grid.
    ''' </summary>
    Public Function SaveAsOptimumInt(ByVal avarname As String, ByVal afilename As String) As Boolean
        Dim saved As Boolean = False
        Dim i As Integer
        Dim found As Boolean = False
        Dim stats As New ImageGlobalStatistics
        Dim precision As New ChangeDataPrecision
        Dim minval, maxval As Double
        For i = 0 To UsedVariables.GetUpperBound(0)
            If avarname = UsedVariables(i).VarName AndAlso Not IsNothing(UsedVariables(i).VarArray) Then
                found = True
                stats.CalcImgMinMax(UsedVariables(i).VarArray, minval, maxval, -9999, True, False)
                If minval >= 0 And maxval <= 255 Then
                    precision.ConvertTo8bit(UsedVariables(i).VarArray, UsedVariables(i).VarByteArray)
                    MapIO.writeArrayToBilFile(afilename, UsedVariables(i).VarByteArray, AnalysisGridHdr)
                    UsedVariables(i).VarFileName = afilename
                    UsedVariables(i).Datatype = 1
                    saved = True
                ElseIf minval >= -32768 And maxval <= 32767 Then
                    precision.ConvertTo16bit(UsedVariables(i).VarArray, UsedVariables(i).VarShortArray)
                    MapIO.writeArrayToBilFile(afilename, UsedVariables(i).VarShortArray, AnalysisGridHdr)
                    UsedVariables(i).VarFileName = afilename
                    UsedVariables(i).Datatype = 2
                    saved = True
                Else
                    precision.ConvertTo32bit(UsedVariables(i).VarArray, UsedVariables(i).VarIntArray)
                    MapIO.writeArrayToBilFile(afilename, UsedVariables(i).VarIntArray, AnalysisGridHdr)
                    UsedVariables(i).VarFileName = afilename
                    UsedVariables(i).Datatype = 3
                    saved = True
                End If
            End If
            If found Then
                Exit For
            End If
        Next
        Return saved
    End Function


End Class
