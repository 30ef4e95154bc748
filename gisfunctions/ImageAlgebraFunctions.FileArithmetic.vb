' Performs cell-by-cell arithmetic on raster grids stored as BIL or float files, in a Single form
' and an Int16 form. Each routine reads headers with ReadBilOrFloat_Headerfile and cell values
' with ReadAnyBilImageTo1D_FloatArray into flat Single arrays. Routines that combine grids do so
' only when the headers agree exactly on ulxmap, ulymap, xdim, ydim, ncols and nrows. Most
' routines hand the result back through ByRef arrays and headers. ImageListFunctions instead
' reduces a whole list of grids to one, overwrites cells that fall in a missing-value range, and
' writes the file itself through MapIO.
Imports System.Collections.Generic
Partial Public Class ImageAlgebraFunctions

    ''' <summary>
    ''' Combines every existing grid named in imagenamelist into one Single grid and writes it as a
    ''' float file. It returns True only after that write. When no name points to an existing file,
    ''' or any grid's geography differs from the first, nothing is written, outimage is left as the
    ''' caller passed it, and the function returns its default False.
    ''' </summary>
    Public Shared Function ImageListFunctions(ByVal imagenamelist() As String, ByVal listoperation As String, ByRef outimage() As Single, ByVal outfilename As String, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Boolean
        'carries out a specified operatio between all the images in a list and writes the output to a file if it is carries out successfuly
        Dim i As Integer
        Dim j As Integer
        Dim filecount As Integer = 0
        Dim imghdr() As BilHeader
        Dim filename() As String
        Dim imghdr1 As BilHeader
        Dim flags() As Boolean
        ' Blank names and names of files that do not exist are skipped silently, so filecount
        ' counts only readable entries and can be smaller than the list.
        For i = 0 To imagenamelist.GetUpperBound(0)
            If imagenamelist(i) = "" Then Continue For
            If IO.File.Exists(imagenamelist(i)) = False Then Continue For

            ' filecount is raised before the ReDim Preserve, so headers and names are stored from
            ' index 1 upward and index 0 stays empty; every later loop runs 1 To filecount.
            filecount = filecount + 1
            ReDim Preserve imghdr(filecount)
            ReDim Preserve filename(filecount)
            imghdr(filecount) = ReadBilOrFloat_Headerfile(CStr(imagenamelist(i)))
            filename(filecount) = CStr(imagenamelist(i))
            Dim nbits As Integer = imghdr(filecount).nbits
        Next i
        ' With no usable file the function exits before touching outimage and returns False.
        If filecount = 0 Then Exit Function
        ' The first usable grid is the reference that every header is compared against, and its
        ' header later becomes the output header.
        imghdr1 = imghdr(1)
        Dim samegeog As Boolean = True
        Dim samegeogi As Boolean
        ' samegeog stays True only if each grid matches the reference on all six header fields; a
        ' single mismatch skips all processing. Values are compared exactly, so coordinates that
        ' differ only by rounding count as different.
        For i = 1 To filecount
            samegeogi = False
            If filename(i) <> "" And imghdr1.ulxmap = imghdr(i).ulxmap And imghdr1.ulymap = imghdr(i).ulymap And imghdr1.xdim = imghdr(i).xdim And _
            imghdr1.ydim = imghdr(i).ydim And imghdr1.ncols = imghdr(i).ncols And imghdr1.nrows = imghdr(i).nrows Then
                samegeogi = True
            End If
            If samegeogi = False Then samegeog = False

        Next i
        If samegeog = True Then
            'dimension the outimage
            ReDim outimage((imghdr(1).ncols * imghdr(1).nrows) - 1)
            ReDim flags((imghdr(1).ncols * imghdr(1).nrows) - 1)
            ' flags marks cells to be replaced by the missing value after the operation; it starts
            ' all False.
            For i = 0 To flags.GetUpperBound(0)
                flags(i) = False
            Next i
            ' filearrays holds one flat Single array per grid at indices 1 to filecount, matching
            ' the header and name arrays.
            Dim filearrays() As floatarrays
            ReDim filearrays(filecount)
            ReDim filearrays(filecount)

            For i = 1 To filecount
                ' Every grid is read whole into memory before any arithmetic, so memory use grows
                ' with filecount times the cell count.
                ReadAnyBilImageTo1D_FloatArray(filename(i), filearrays(i).arr)
            Next

            ' The operation name is matched case-insensitively, so "Sum" and "SUM" both select the
            ' sum branch.
            Select Case listoperation.ToLower
                Case "sum"
                    ' The outer loop walks cells and the inner loop walks grids, adding each
                    ' grid's value to the running total in outimage. Missing values are added like
                    ' any other value and are replaced afterwards.
                    For j = 0 To outimage.GetUpperBound(0)
                        For i = 1 To filecount
                            outimage(j) = outimage(j) + filearrays(i).arr(j)
                        Next
                    Next
                Case "average"
                    For j = 0 To outimage.GetUpperBound(0)
                        For i = 1 To filecount
                            outimage(j) = outimage(j) + filearrays(i).arr(j)
                        Next
                    Next
                    ' The accumulated Single total is divided by the number of grids actually
                    ' read, not the number of names passed. For example, totals of 6 over 3 grids
                    ' give 2.
                    For j = 0 To outimage.GetUpperBound(0)
                        outimage(j) = (outimage(j)) / (filecount)
                    Next
                Case "range"
                Case "minimum"
                Case "maximum"
                Case "median"
                Case "minority"
                Case "majority"
                Case "variety"
            End Select
            'set the bad cells to missing from geovariables table
            imghdr1 = imghdr(1)
            imghdr1.nbits = 33
            ' A cell is flagged when any input grid holds a value inside the inclusive range
            ' MissingValueFrom to MissingValueTo, whatever the other grids hold. For example, with
            ' the range -9999 to -9999 and values 5, -9999 and 7, the cell is flagged.
            For j = 0 To outimage.GetUpperBound(0)
                For i = 1 To filecount
                    If filearrays(i).arr((j)) >= MissingValueFrom And filearrays(i).arr(j) <= MissingValueTo Then
                        flags(j) = True
                    End If
                Next i
            Next j
            For j = 0 To outimage.GetUpperBound(0)
                ' Flagged cells take MissingValueFrom in place of the computed sum or average, so
                ' a missing cell in one input makes the output missing at that position.
                If flags(j) = True Then
                    outimage(j) = MissingValueFrom
                End If
            Next j
            ' The byte order is set to "I" before writing, whatever the reference grid declared.
            imghdr1.byteorder = "I"
            MapIO.writeArrayTofltFile(outfilename, outimage, imghdr1)
            ImageListFunctions = True
        End If
    End Function
    ' Writes the appropriate scores to a file 

    Public Shared Function ImageListFunctions(ByVal imagenamelist() As String, ByVal listoperation As String, ByRef outimage() As Int16, ByVal outfilename As String, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Boolean
        'carries out a specified operatio between all the images in a list and writes the output to a file if it is carries out successfuly
        Dim i As Integer
        ' Int16 counterpart of the list routine above. It uses the same file filtering, geography
        ' check and missing-value flagging, but rounds results into Int16 and writes them with
        ' MapIO.writeArrayToBilFile.
        Dim j As Integer
        Dim filecount As Integer = 0
        Dim imghdr() As BilHeader
        Dim filename() As String
        Dim imghdr1 As BilHeader
        Dim flags() As Boolean
        For i = 0 To imagenamelist.GetUpperBound(0)
            If imagenamelist(i) = "" Then Continue For
            If IO.File.Exists(imagenamelist(i)) = False Then Continue For

            filecount = filecount + 1
            ReDim Preserve imghdr(filecount)
            ReDim Preserve filename(filecount)
            imghdr(filecount) = ReadBilOrFloat_Headerfile(CStr(imagenamelist(i)))
            filename(filecount) = CStr(imagenamelist(i))
            Dim nbits As Integer = imghdr(filecount).nbits
        Next i
        ' As in the Single form, no usable file means an early exit with False and an untouched
        ' outimage.
        If filecount = 0 Then Exit Function
        imghdr1 = imghdr(1)
        Dim samegeog As Boolean = True
        Dim samegeogi As Boolean
        For i = 1 To filecount
            samegeogi = False
            If filename(i) <> "" And imghdr1.ulxmap = imghdr(i).ulxmap And imghdr1.ulymap = imghdr(i).ulymap And imghdr1.xdim = imghdr(i).xdim And _
            imghdr1.ydim = imghdr(i).ydim And imghdr1.ncols = imghdr(i).ncols And imghdr1.nrows = imghdr(i).nrows Then
                samegeogi = True
            End If
            If samegeogi = False Then samegeog = False

        Next i
        If samegeog = True Then
            'dimension the outimage
            ReDim outimage((imghdr(1).ncols * imghdr(1).nrows) - 1)
            ReDim flags((imghdr(1).ncols * imghdr(1).nrows) - 1)
            For i = 0 To flags.GetUpperBound(0)
                flags(i) = False
            Next i
            Dim filearrays() As floatarrays
            ReDim filearrays(filecount)
            ReDim filearrays(filecount)

            For i = 1 To filecount
                ReadAnyBilImageTo1D_FloatArray(filename(i), filearrays(i).arr)
            Next

            ' cellsums keeps one Double total per cell, starting at 0, so that rounding into Int16
            ' happens once per cell rather than at every addition.
            Dim cellsums(outimage.GetUpperBound(0)) As Double
            Select Case listoperation.ToLower
                Case "sum"
                    For j = 0 To outimage.GetUpperBound(0)
                        For i = 1 To filecount
                            ' The sum is kept in Double and rounded to Int16 once; it must stay
                            ' within -32768 to 32767 or the conversion throws OverflowException.
                            cellsums(j) = cellsums(j) + filearrays(i).arr(j)
                        Next
                        ' CShort rounds to the nearest integer and sends exact halves to the even
                        ' neighbour, so a sum of 2.5 becomes 2 and a sum of 3.5 becomes 4.
                        outimage(j) = CShort(cellsums(j))
                    Next
                Case "average"
                    For j = 0 To outimage.GetUpperBound(0)
                        For i = 1 To filecount
                            cellsums(j) = cellsums(j) + filearrays(i).arr(j)
                        Next
                    Next
                    For j = 0 To outimage.GetUpperBound(0)
                        ' The sums are kept in Double and only the average is rounded to Int16.
                        ' For example, three grids of 1.4 give a sum of 4.2, and then 4.2 / 3 = 1.4
                        ' is stored as 1.
                        outimage(j) = CShort((cellsums(j)) / (filecount))
                    Next
                Case "range"
                Case "minimum"
                Case "maximum"
                Case "median"
                Case "minority"
                Case "majority"
                Case "variety"
            End Select
            'set the bad cells to missing from geovariables table
            imghdr1 = imghdr(1)
            ' The output header is marked as 16-bit to match the Int16 array written below.
            imghdr1.nbits = 16
            For j = 0 To outimage.GetUpperBound(0)
                For i = 1 To filecount
                    ' The range test uses the raw Single inputs, before any rounding. For example,
                    ' -9998.6 lies outside the range -9999 to -9999 even though it would round
                    ' into it.
                    If filearrays(i).arr((j)) >= MissingValueFrom And filearrays(i).arr(j) <= MissingValueTo Then
                        flags(j) = True
                    End If
                Next i
            Next j
            For j = 0 To outimage.GetUpperBound(0)
                If flags(j) = True Then
                    ' CShort throws OverflowException if MissingValueFrom lies outside -32768 to
                    ' 32767.
                    outimage(j) = CShort(MissingValueFrom)
                End If
            Next j
            imghdr1.byteorder = "I"
            MapIO.writeArrayToBilFile(outfilename, outimage, imghdr1)
            ImageListFunctions = True
        End If
    End Function

    ''' <summary>
    ''' Adds a constant to every cell of one grid and returns the result and the unchanged header
    ''' through the ByRef arguments. No file is written and no return value is assigned. Each sum is
    ''' computed in Double and narrowed to Single on assignment.
    ''' </summary>
    Public Shared Function ImageAdd(ByVal bilfilename As String, ByVal anumber As Double, ByRef aDataArray() As Single, ByRef animghdr As BilHeader)
        Dim tmpBilHeader As BilHeader = ReadBilOrFloat_Headerfile(bilfilename)
        Dim tmpBilArray() As Single

        ReadAnyBilImageTo1D_FloatArray(bilfilename, tmpBilArray)
        Dim i As Integer
        ' The output is resized to the input's length, which discards any earlier contents of
        ' aDataArray.
        ReDim aDataArray(tmpBilArray.GetUpperBound(0))

        For i = 0 To tmpBilArray.GetUpperBound(0)
            aDataArray(i) = tmpBilArray(i) + anumber
        Next
        ' The header is passed back unchanged so the caller can write the result with the same
        ' geography.
        animghdr = tmpBilHeader
    End Function

    ''' <summary>
    ''' Adds two grids cell by cell when their headers match. The result array is sized from the
    ''' first grid before the check. On a mismatch a message box is shown, and the caller gets a
    ''' zero-filled array and an animghdr that is left unchanged.
    ''' </summary>
    Public Shared Function ImageAdd(ByVal bil1name As String, ByVal bil2name As String, ByRef aDataArray() As Single, ByRef animghdr As BilHeader)
        Dim tmpBilHeader1 As BilHeader = ReadBilOrFloat_Headerfile(bil1name)
        Dim tmpBilHeader2 As BilHeader = ReadBilOrFloat_Headerfile(bil2name)
        Dim tmpBilArray1() As Single
        Dim tmpBilArray2() As Single

        ' Both grids are read in full even when the check below then rejects them.
        ReadAnyBilImageTo1D_FloatArray(bil1name, tmpBilArray1)
        ReadAnyBilImageTo1D_FloatArray(bil2name, tmpBilArray2)

        ReDim aDataArray(tmpBilArray1.GetUpperBound(0))

        Dim i As Integer
        Dim samegeog As Boolean = False
        If tmpBilHeader1.ulxmap = tmpBilHeader2.ulxmap And tmpBilHeader1.ulymap = tmpBilHeader2.ulymap And tmpBilHeader1.xdim = tmpBilHeader2.xdim And _
        tmpBilHeader1.ydim = tmpBilHeader2.ydim And tmpBilHeader1.ncols = tmpBilHeader2.ncols And tmpBilHeader1.nrows = tmpBilHeader2.nrows Then
            samegeog = True
        End If

        ' Cells are paired by position only, which is why the six header fields must match first.
        If samegeog Then
            For i = 0 To tmpBilArray1.GetUpperBound(0)
                aDataArray(i) = tmpBilArray1(i) + tmpBilArray2(i)
            Next
            animghdr = tmpBilHeader1
        Else
            MsgBox("The two bil files are not geographically collocated. The routine to deal with this scenario has not yet been coded. Please contact Telvilix")
        End If
    End Function

    ''' <summary>
    ''' Subtracts the constant from every cell. For example, cells 10 and 4 minus 2.5 give 7.5 and
    ''' 1.5.
    ''' </summary>
    Public Shared Function ImageSubtract(ByVal bilfilename As String, ByVal anumber As Double, ByRef aDataArray() As Single, ByRef animghdr As BilHeader)
        Dim tmpBilHeader As BilHeader = ReadBilOrFloat_Headerfile(bilfilename)
        Dim tmpBilArray() As Single

        ReadAnyBilImageTo1D_FloatArray(bilfilename, tmpBilArray)
        Dim i As Integer
        ReDim aDataArray(tmpBilArray.GetUpperBound(0))

        For i = 0 To tmpBilArray.GetUpperBound(0)
            aDataArray(i) = tmpBilArray(i) - anumber
        Next
        animghdr = tmpBilHeader
    End Function

    ''' <summary>
    ''' Subtracts the second grid from the first, so the order of the names sets the sign of the
    ''' result. The collocation rule and mismatch handling are the same as in the two-grid ImageAdd.
    ''' </summary>
    Public Shared Function ImageSubtract(ByVal bil1name As String, ByVal bil2name As String, ByRef aDataArray() As Single, ByRef animghdr As BilHeader)
        Dim tmpBilHeader1 As BilHeader = ReadBilOrFloat_Headerfile(bil1name)
        Dim tmpBilHeader2 As BilHeader = ReadBilOrFloat_Headerfile(bil2name)
        Dim tmpBilArray1() As Single
        Dim tmpBilArray2() As Single

        ReadAnyBilImageTo1D_FloatArray(bil1name, tmpBilArray1)
        ReadAnyBilImageTo1D_FloatArray(bil2name, tmpBilArray2)

        ReDim aDataArray(tmpBilArray1.GetUpperBound(0))

        Dim i As Integer
        Dim samegeog As Boolean = False
        If tmpBilHeader1.ulxmap = tmpBilHeader2.ulxmap And tmpBilHeader1.ulymap = tmpBilHeader2.ulymap And tmpBilHeader1.xdim = tmpBilHeader2.xdim And _
        tmpBilHeader1.ydim = tmpBilHeader2.ydim And tmpBilHeader1.ncols = tmpBilHeader2.ncols And tmpBilHeader1.nrows = tmpBilHeader2.nrows Then
            samegeog = True
        End If

        If samegeog Then
            For i = 0 To tmpBilArray1.GetUpperBound(0)
                aDataArray(i) = tmpBilArray1(i) - tmpBilArray2(i)
            Next
            animghdr = tmpBilHeader1
        Else
            MsgBox("The two bil files are not geographically collocated. The routine to deal with this scenario has not yet been coded. Please contact Telvilix")
        End If
    End Function

    ''' <summary>
    ''' Scales every cell by the constant and passes back the input header unchanged.
    ''' </summary>
    Public Shared Function ImageMultiply(ByVal bilfilename As String, ByVal anumber As Double, ByRef aDataArray() As Single, ByRef animghdr As BilHeader)
        Dim tmpBilHeader As BilHeader = ReadBilOrFloat_Headerfile(bilfilename)
        Dim tmpBilArray() As Single

        ReadAnyBilImageTo1D_FloatArray(bilfilename, tmpBilArray)
        Dim i As Integer
        ReDim aDataArray(tmpBilArray.GetUpperBound(0))

        For i = 0 To tmpBilArray.GetUpperBound(0)
            aDataArray(i) = tmpBilArray(i) * anumber
        Next
        animghdr = tmpBilHeader
    End Function

    ''' <summary>
    ''' Multiplies two collocated grids cell by cell. A mismatch leaves a zero-filled result and an
    ''' unchanged header, as in the two-grid ImageAdd.
    ''' </summary>
    Public Shared Function ImageMultiply(ByVal bil1name As String, ByVal bil2name As String, ByRef aDataArray() As Single, ByRef animghdr As BilHeader)
        Dim tmpBilHeader1 As BilHeader = ReadBilOrFloat_Headerfile(bil1name)
        Dim tmpBilHeader2 As BilHeader = ReadBilOrFloat_Headerfile(bil2name)
        Dim tmpBilArray1() As Single
        Dim tmpBilArray2() As Single

        ReadAnyBilImageTo1D_FloatArray(bil1name, tmpBilArray1)
        ReadAnyBilImageTo1D_FloatArray(bil2name, tmpBilArray2)

        ReDim aDataArray(tmpBilArray1.GetUpperBound(0))

        Dim i As Integer
        Dim samegeog As Boolean = False
        If tmpBilHeader1.ulxmap = tmpBilHeader2.ulxmap And tmpBilHeader1.ulymap = tmpBilHeader2.ulymap And tmpBilHeader1.xdim = tmpBilHeader2.xdim And _
        tmpBilHeader1.ydim = tmpBilHeader2.ydim And tmpBilHeader1.ncols = tmpBilHeader2.ncols And tmpBilHeader1.nrows = tmpBilHeader2.nrows Then
            samegeog = True
        End If

        If samegeog Then
            For i = 0 To tmpBilArray1.GetUpperBound(0)
                aDataArray(i) = tmpBilArray1(i) * tmpBilArray2(i)
            Next
            animghdr = tmpBilHeader1
        Else
            MsgBox("The two bil files are not geographically collocated. The routine to deal with this scenario has not yet been coded. Please contact Telvilix")
        End If
    End Function

    ''' <summary>
    ''' When anumber is 0, every cell becomes missingvalue instead of being divided; otherwise each
    ''' cell is divided by the constant. The zero test is exact, so a tiny nonzero divisor is still
    ''' used.
    ''' </summary>
    Public Shared Function ImageDivide(ByVal bilfilename As String, ByVal anumber As Double, ByRef aDataArray() As Single, ByRef animghdr As BilHeader, ByVal missingvalue As Integer)
        Dim tmpBilHeader As BilHeader = ReadBilOrFloat_Headerfile(bilfilename)
        Dim tmpBilArray() As Single

        ReadAnyBilImageTo1D_FloatArray(bilfilename, tmpBilArray)
        Dim i As Integer
        ReDim aDataArray(tmpBilArray.GetUpperBound(0))

        For i = 0 To tmpBilArray.GetUpperBound(0)
            If anumber = 0 Then
                aDataArray(i) = missingvalue
            Else
                aDataArray(i) = tmpBilArray(i) / anumber
            End If
        Next
        animghdr = tmpBilHeader
    End Function

    ''' <summary>
    ''' Divides the numerator grid by the denominator grid cell by cell. A denominator cell of
    ''' exactly 0 yields missingvalue in that cell only. For example, numerators 6 and 5 over
    ''' denominators 3 and 0 give 2 and missingvalue.
    ''' </summary>
    Public Shared Function ImageDivide(ByVal numeratorbil As String, ByVal denominatorbil As String, ByRef aDataArray() As Single, ByRef animghdr As BilHeader, ByVal missingvalue As Integer)
        Dim tmpBilHeader1 As BilHeader = ReadBilOrFloat_Headerfile(numeratorbil)
        Dim tmpBilHeader2 As BilHeader = ReadBilOrFloat_Headerfile(denominatorbil)
        Dim tmpBilArray1() As Single
        Dim tmpBilArray2() As Single

        ReadAnyBilImageTo1D_FloatArray(numeratorbil, tmpBilArray1)
        ReadAnyBilImageTo1D_FloatArray(denominatorbil, tmpBilArray2)

        ReDim aDataArray(tmpBilArray1.GetUpperBound(0))

        Dim i As Integer
        Dim samegeog As Boolean = False
        If tmpBilHeader1.ulxmap = tmpBilHeader2.ulxmap And tmpBilHeader1.ulymap = tmpBilHeader2.ulymap And tmpBilHeader1.xdim = tmpBilHeader2.xdim And _
        tmpBilHeader1.ydim = tmpBilHeader2.ydim And tmpBilHeader1.ncols = tmpBilHeader2.ncols And tmpBilHeader1.nrows = tmpBilHeader2.nrows Then
            samegeog = True
        End If

        If samegeog Then
            For i = 0 To tmpBilArray1.GetUpperBound(0)
                ' The test is per cell, so zero denominators elsewhere do not affect cells with a
                ' valid divisor.
                If tmpBilArray2(i) = 0 Then
                    aDataArray(i) = missingvalue
                Else
                    aDataArray(i) = tmpBilArray1(i) / tmpBilArray2(i)
                End If
            Next
            animghdr = tmpBilHeader1
        Else
            MsgBox("The two bil files are not geographically collocated. The routine to deal with this scenario has not yet been coded. Please contact Telvilix")
        End If
    End Function

    'integer versions of the image arithmetic functions
    Public Shared Function ImageAdd(ByVal bilfilename As String, ByVal anumber As Double, ByRef aDataArray() As Int16, ByRef animghdr As BilHeader)
        ' The Int16 routines read the same Single grids but round each result with CShort, using
        ' round-half-to-even. Any result outside -32768 to 32767 throws OverflowException. For
        ' example, 1.5 + 1 = 2.5 is stored as 2.
        Dim tmpBilHeader As BilHeader = ReadBilOrFloat_Headerfile(bilfilename)
        Dim tmpBilArray() As Single

        ReadAnyBilImageTo1D_FloatArray(bilfilename, tmpBilArray)
        Dim i As Integer
        ReDim aDataArray(tmpBilArray.GetUpperBound(0))

        For i = 0 To tmpBilArray.GetUpperBound(0)
            aDataArray(i) = CShort(tmpBilArray(i) + anumber)
        Next
        animghdr = tmpBilHeader
    End Function

    ''' <summary>
    ''' Each pair is added in Single before a single rounding. For example, 0.6 + 0.6 = 1.2 is
    ''' stored as 1, although each input alone would round to 1.
    ''' </summary>
    Public Shared Function ImageAdd(ByVal bil1name As String, ByVal bil2name As String, ByRef aDataArray() As Int16, ByRef animghdr As BilHeader)
        Dim tmpBilHeader1 As BilHeader = ReadBilOrFloat_Headerfile(bil1name)
        Dim tmpBilHeader2 As BilHeader = ReadBilOrFloat_Headerfile(bil2name)
        Dim tmpBilArray1() As Single
        Dim tmpBilArray2() As Single

        ReadAnyBilImageTo1D_FloatArray(bil1name, tmpBilArray1)
        ReadAnyBilImageTo1D_FloatArray(bil2name, tmpBilArray2)

        ReDim aDataArray(tmpBilArray1.GetUpperBound(0))

        Dim i As Integer
        Dim samegeog As Boolean = False
        If tmpBilHeader1.ulxmap = tmpBilHeader2.ulxmap And tmpBilHeader1.ulymap = tmpBilHeader2.ulymap And tmpBilHeader1.xdim = tmpBilHeader2.xdim And _
        tmpBilHeader1.ydim = tmpBilHeader2.ydim And tmpBilHeader1.ncols = tmpBilHeader2.ncols And tmpBilHeader1.nrows = tmpBilHeader2.nrows Then
            samegeog = True
        End If

        If samegeog Then
            For i = 0 To tmpBilArray1.GetUpperBound(0)
                aDataArray(i) = CShort(tmpBilArray1(i) + tmpBilArray2(i))
            Next
            animghdr = tmpBilHeader1
        Else
            MsgBox("The two bil files are not geographically collocated. The routine to deal with this scenario has not yet been coded. Please contact Telvilix")
        End If
    End Function

    ''' <summary>
    ''' The difference is rounded after subtracting. For example, 7.4 - 2.6 = 4.8 is stored as 5.
    ''' </summary>
    Public Shared Function ImageSubtract(ByVal bilfilename As String, ByVal anumber As Double, ByRef aDataArray() As Int16, ByRef animghdr As BilHeader)
        Dim tmpBilHeader As BilHeader = ReadBilOrFloat_Headerfile(bilfilename)
        Dim tmpBilArray() As Single

        ReadAnyBilImageTo1D_FloatArray(bilfilename, tmpBilArray)
        Dim i As Integer
        ReDim aDataArray(tmpBilArray.GetUpperBound(0))

        For i = 0 To tmpBilArray.GetUpperBound(0)
            aDataArray(i) = CShort(tmpBilArray(i) - anumber)
        Next
        animghdr = tmpBilHeader
    End Function

    ''' <summary>
    ''' First grid minus second, rounded per cell. A mismatch leaves zeros and an unchanged header.
    ''' </summary>
    Public Shared Function ImageSubtract(ByVal bil1name As String, ByVal bil2name As String, ByRef aDataArray() As Int16, ByRef animghdr As BilHeader)
        Dim tmpBilHeader1 As BilHeader = ReadBilOrFloat_Headerfile(bil1name)
        Dim tmpBilHeader2 As BilHeader = ReadBilOrFloat_Headerfile(bil2name)
        Dim tmpBilArray1() As Single
        Dim tmpBilArray2() As Single

        ReadAnyBilImageTo1D_FloatArray(bil1name, tmpBilArray1)
        ReadAnyBilImageTo1D_FloatArray(bil2name, tmpBilArray2)

        ReDim aDataArray(tmpBilArray1.GetUpperBound(0))

        Dim i As Integer
        Dim samegeog As Boolean = False
        If tmpBilHeader1.ulxmap = tmpBilHeader2.ulxmap And tmpBilHeader1.ulymap = tmpBilHeader2.ulymap And tmpBilHeader1.xdim = tmpBilHeader2.xdim And _
        tmpBilHeader1.ydim = tmpBilHeader2.ydim And tmpBilHeader1.ncols = tmpBilHeader2.ncols And tmpBilHeader1.nrows = tmpBilHeader2.nrows Then
            samegeog = True
        End If

        If samegeog Then
            For i = 0 To tmpBilArray1.GetUpperBound(0)
                aDataArray(i) = CShort(tmpBilArray1(i) - tmpBilArray2(i))
            Next
            animghdr = tmpBilHeader1
        Else
            MsgBox("The two bil files are not geographically collocated. The routine to deal with this scenario has not yet been coded. Please contact Telvilix")
        End If
    End Function

    ''' <summary>
    ''' A product such as 100 * 400 = 40000 exceeds the Int16 range and throws rather than wrapping
    ''' around.
    ''' </summary>
    Public Shared Function ImageMultiply(ByVal bilfilename As String, ByVal anumber As Double, ByRef aDataArray() As Int16, ByRef animghdr As BilHeader)
        Dim tmpBilHeader As BilHeader = ReadBilOrFloat_Headerfile(bilfilename)
        Dim tmpBilArray() As Single

        ReadAnyBilImageTo1D_FloatArray(bilfilename, tmpBilArray)
        Dim i As Integer
        ReDim aDataArray(tmpBilArray.GetUpperBound(0))

        For i = 0 To tmpBilArray.GetUpperBound(0)
            aDataArray(i) = CShort(tmpBilArray(i) * anumber)
        Next
        animghdr = tmpBilHeader
    End Function

    ''' <summary>
    ''' Products are formed in Single and rounded once per cell, so large inputs can overflow the
    ''' Int16 conversion.
    ''' </summary>
    Public Shared Function ImageMultiply(ByVal bil1name As String, ByVal bil2name As String, ByRef aDataArray() As Int16, ByRef animghdr As BilHeader)
        Dim tmpBilHeader1 As BilHeader = ReadBilOrFloat_Headerfile(bil1name)
        Dim tmpBilHeader2 As BilHeader = ReadBilOrFloat_Headerfile(bil2name)
        Dim tmpBilArray1() As Single
        Dim tmpBilArray2() As Single

        ReadAnyBilImageTo1D_FloatArray(bil1name, tmpBilArray1)
        ReadAnyBilImageTo1D_FloatArray(bil2name, tmpBilArray2)

        ReDim aDataArray(tmpBilArray1.GetUpperBound(0))

        Dim i As Integer
        Dim samegeog As Boolean = False
        If tmpBilHeader1.ulxmap = tmpBilHeader2.ulxmap And tmpBilHeader1.ulymap = tmpBilHeader2.ulymap And tmpBilHeader1.xdim = tmpBilHeader2.xdim And _
        tmpBilHeader1.ydim = tmpBilHeader2.ydim And tmpBilHeader1.ncols = tmpBilHeader2.ncols And tmpBilHeader1.nrows = tmpBilHeader2.nrows Then
            samegeog = True
        End If

        If samegeog Then
            For i = 0 To tmpBilArray1.GetUpperBound(0)
                aDataArray(i) = CShort(tmpBilArray1(i) * tmpBilArray2(i))
            Next
            animghdr = tmpBilHeader1
        Else
            MsgBox("The two bil files are not geographically collocated. The routine to deal with this scenario has not yet been coded. Please contact Telvilix")
        End If
    End Function

    ''' <summary>
    ''' missingvalue is already Int16 here, so a zero divisor stores it directly with no conversion.
    ''' </summary>
    Public Shared Function ImageDivide(ByVal bilfilename As String, ByVal anumber As Double, ByRef aDataArray() As Int16, ByRef animghdr As BilHeader, ByVal missingvalue As Int16)
        Dim tmpBilHeader As BilHeader = ReadBilOrFloat_Headerfile(bilfilename)
        Dim tmpBilArray() As Single

        ReadAnyBilImageTo1D_FloatArray(bilfilename, tmpBilArray)
        Dim i As Integer
        ReDim aDataArray(tmpBilArray.GetUpperBound(0))

        For i = 0 To tmpBilArray.GetUpperBound(0)
            If anumber = 0 Then
                aDataArray(i) = missingvalue
            Else
                ' For example, 7 / 2 = 3.5 is stored as 4 and 5 / 2 = 2.5 is stored as 2, because
                ' halves go to the even neighbour.
                aDataArray(i) = CShort(tmpBilArray(i) / anumber)
            End If
        Next
        animghdr = tmpBilHeader
    End Function

    ''' <summary>
    ''' Int16 grid division. A zero denominator cell gives missingvalue, and every other cell is
    ''' rounded with CShort.
    ''' </summary>
    Public Shared Function ImageDivide(ByVal numeratorbil As String, ByVal denominatorbil As String, ByRef aDataArray() As Int16, ByRef animghdr As BilHeader, ByVal missingvalue As Int16)
        Dim tmpBilHeader1 As BilHeader = ReadBilOrFloat_Headerfile(numeratorbil)
        Dim tmpBilHeader2 As BilHeader = ReadBilOrFloat_Headerfile(denominatorbil)
        Dim tmpBilArray1() As Single
        Dim tmpBilArray2() As Single

        ReadAnyBilImageTo1D_FloatArray(numeratorbil, tmpBilArray1)
        ReadAnyBilImageTo1D_FloatArray(denominatorbil, tmpBilArray2)

        ReDim aDataArray(tmpBilArray1.GetUpperBound(0))

        Dim i As Integer
        Dim samegeog As Boolean = False
        If tmpBilHeader1.ulxmap = tmpBilHeader2.ulxmap And tmpBilHeader1.ulymap = tmpBilHeader2.ulymap And tmpBilHeader1.xdim = tmpBilHeader2.xdim And _
        tmpBilHeader1.ydim = tmpBilHeader2.ydim And tmpBilHeader1.ncols = tmpBilHeader2.ncols And tmpBilHeader1.nrows = tmpBilHeader2.nrows Then
            samegeog = True
        End If

        If samegeog Then
            For i = 0 To tmpBilArray1.GetUpperBound(0)
                ' The zero check comes before dividing, so those cells never reach CShort.
                If tmpBilArray2(i) = 0 Then
                    aDataArray(i) = missingvalue
                Else
                    aDataArray(i) = CShort(tmpBilArray1(i) / tmpBilArray2(i))
                End If
            Next
            animghdr = tmpBilHeader1
        Else
            MsgBox("The two bil files are not geographically collocated. The routine to deal with this scenario has not yet been coded. Please contact Telvilix")
        End If
    End Function

    ''' <summary>
    ''' Adds a constant to an array already in memory, with no files or headers involved. aDataArray
    ''' is resized to match afloatarray, whose own values are left unchanged.
    ''' </summary>
    Public Shared Function ImageAdd(ByRef afloatarray() As Single, ByVal anumber As Double, ByRef aDataArray() As Single)

        ReDim aDataArray(afloatarray.GetUpperBound(0))
        Dim i As Integer
        For i = 0 To afloatarray.GetUpperBound(0)
            ' CSng explicitly narrows the Double sum back to Single.
            aDataArray(i) = CSng(afloatarray(i) + anumber)
        Next
    End Function 'used in smoothing

End Class
