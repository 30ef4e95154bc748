''' <summary>
''' Smooths a raster stored as a BIL image by replacing each pixel whose whole square window lies
''' inside the image with a statistic of that window, computed by
''' ImageGlobalStatistics.CalcStatistic. Each routine reads the header with
''' MapIO.ReadBilOrFloat_Headerfile and branches on nbits. It loads the pixels into a 2D array
''' indexed by column and then row, and fills a second array of the same shape with filtered or
''' border values. It then flattens that array row by row into a 1D array, trimming the border when
''' neither padding flag is set. The Sub writes the array and the adjusted header to a file, while
''' each Function overload returns them through ByRef arguments for one pixel type.
''' </summary>
Public Class Filter




    ''' <summary>
    ''' Handles 8, 16, 32 and 33 bit images and keeps the input pixel type in the output. For any
    ''' other nbits no branch runs and no file is written. With an odd windowsize the window is
    ''' windowsize cells wide, so windowsize 3 gives halfsize 1 and 9 values per filtered pixel.
    ''' When both padding flags are True, neither padding branch runs. Border cells then keep the
    ''' zero the output array starts with, and the image keeps its full size.
    ''' </summary>
    Public Shared Sub LowPassFilter(ByVal abilfile As String, ByVal anoutputfile As String, ByVal windowsize As Integer, _
     Optional ByVal statistic As gisTypes.StatisticType = gisTypes.StatisticType.Average, _
      Optional ByVal missingval As Integer = -9999, Optional ByVal padwithorigvals As Boolean = True, _
       Optional ByVal padwithmissval As Boolean = False)


        'if padwithorigvals is true and padwithmissval is false then just pad with original values in output image
        'if padwithorigvals is false and padwithmissval is true then pad with missing values
        'if padwithorigvals is false and padwithmissval is false then don't pad output image at all
        '*********************************************************************************
        'read Bil header
        '*********************************************************************************
        Dim oHdr As New gisTypes.BilHeader
        ' The header supplies nbits, ncols and nrows, which drive the type branch, the loop bounds
        ' and the output size. After its size is adjusted, the same header is written with the
        ' result.
        oHdr = gisfunctions.MapIO.ReadBilOrFloat_Headerfile(abilfile)


        Dim statVals() As Double
        ' Math.Floor returns a Double, which is converted to Integer here. For windowsize 5 this
        ' gives 2, so the window reaches two cells on each side of the centre.
        Dim halfsize As Integer = Math.Floor(windowsize / 2)
        ' The statistic is kept as a Double so it can be range-checked before it is narrowed to
        ' the pixel type of each branch.
        Dim statv As Double


        ' nbits 33 is this code's marker for 32 bit float data, kept distinct from 32 bit
        ' integers.
        Select Case oHdr.nbits
            '********************************************************************
            ' 8 bit data
            '********************************************************************
            Case 8
                Dim arr(,) As Byte
                ' The loops below treat the first index as the column and the second as the row,
                ' so arr(i, j) is column i of row j.
                Call gisfunctions.MapIO.ReadBilImageTo2DArray(abilfile, arr)
                ' arr2 has the same bounds as arr and starts filled with zeros. Results go here
                ' rather than back into arr, so every window reads only unfiltered input values.
                Dim arr2(arr.GetUpperBound(0), arr.GetUpperBound(1)) As Byte

                ' Every cell is visited, with i running over columns and j over rows to match the
                ' indexing of arr.
                For i = 0 To oHdr.ncols - 1
                    For j = 0 To oHdr.nrows - 1
                        ' A cell is filtered only when its whole window lies inside the image.
                        ' With halfsize 2 in a 10 column image, columns 2 through 7 qualify, and
                        ' columns 0, 1, 8 and 9 count as border.
                        If (i - halfsize >= 0 And i + halfsize <= oHdr.ncols - 1 And j - halfsize >= 0 And j + halfsize <= oHdr.nrows - 1) Then
                            ' A fresh buffer is allocated for each filtered cell. For an odd
                            ' windowsize the nested loops fill exactly windowsize squared entries,
                            ' so no value carries over from the previous window.
                            ReDim statVals((windowsize * windowsize) - 1)
                            Dim n As Integer = 0
                            ' Values are gathered column by column, with the rows inside each
                            ' column, and n counts up to windowsize squared.
                            For ni = i - halfsize To i + halfsize
                                For nj = j - halfsize To j + halfsize
                                    ' Each Byte is widened to Double before the statistic is
                                    ' taken.
                                    statVals(n) = arr(ni, nj)
                                    n = n + 1
                                Next
                            Next
                            ' The same missingval is passed to the statistic and, limited to 0 to 255,
                            ' written for out-of-range results and used for border padding.
                            statv = ImageGlobalStatistics.CalcStatistic(statVals, statistic, missingval, 50)
                            ' Only results inside the Byte range are stored. The assignment
                            ' converts the Double using VB rounding, which goes to the nearest
                            ' value with ties to even, so 255.4 is stored as 255 and 2.5 as 2.
                            ' Results such as 255.6 or -0.3 fail this test, and a NaN result fails
                            ' both comparisons and takes the else branch.
                            If statv >= 0 And statv <= 255 Then
                                arr2(i, j) = statv
                            Else
                                ' With the default missingval of -9999, Math.Min(255, -9999) is
                                ' -9999 and Math.Max(0, -9999) is 0, so an out-of-range result
                                ' becomes 0.
                                arr2(i, j) = Math.Max(0, Math.Min(255, missingval))
                            End If
                        ElseIf padwithorigvals And Not padwithmissval Then
                            ' The border cell is copied unchanged from the input, so the edge
                            ' pixels of the output equal those of the input.
                            arr2(i, j) = arr(i, j)
                        ElseIf padwithmissval And Not padwithorigvals Then
                            ' The border cell takes the limited missingval, which is 0 with the
                            ' default -9999.
                            arr2(i, j) = Math.Max(0, Math.Min(255, missingval))
                        End If
                    Next
                Next
                '****************************************************************
                'Unless padding with missing vals or original vals, must adjust
                'size of output array to remove extra border pixels
                '****************************************************************
                Dim outarr() As Byte
                ' For the cropped size, a 100 column by 80 row image with windowsize 5 (halfsize
                ' 2) gives 96 times 76, or 7296 pixels. Otherwise the array holds every cell. The
                ' same condition decides the header change below, so the array length and the
                ' header dimensions agree.
                If padwithorigvals = False And padwithmissval = False Then
                    ReDim outarr(((oHdr.ncols - (2 * halfsize)) * (oHdr.nrows - (2 * halfsize))) - 1)
                Else
                    ReDim outarr((oHdr.ncols * oHdr.nrows) - 1)
                End If
                ' noutpix is the next free slot in outarr and advances only when a value is
                ' written, so the kept pixels are packed with no gaps.
                Dim noutpix As Integer = 0
                ' Flattening runs row by row, with the columns inside each row, and reads arr2(j,
                ' i) with j as the column. The result is row-major, as the header's ncols and
                ' nrows describe it.
                For i = 0 To oHdr.nrows - 1
                    For j = 0 To oHdr.ncols - 1
                        If padwithorigvals = False And padwithmissval = False Then
                            ' This is the same interior test as in the filtering loop with i and j
                            ' swapped, so exactly the filtered cells are kept.
                            If j - halfsize >= 0 And j + halfsize <= oHdr.ncols - 1 And i - halfsize >= 0 And i + halfsize <= oHdr.nrows - 1 Then
                                outarr(noutpix) = arr2(j, i)
                                noutpix = noutpix + 1
                            End If
                        Else
                            ' Padded output keeps every cell, so noutpix ends at ncols times
                            ' nrows.
                            outarr(noutpix) = arr2(j, i)
                            noutpix = noutpix + 1
                        End If
                    Next
                Next
                ' The header shrinks only after flattening, because the loop above uses the
                ' original ncols and nrows for its bounds and its interior test, and changing them
                ' first would change which cells are read. Only ncols and nrows are altered, and
                ' the other header fields pass through as read.
                If padwithorigvals = False And padwithmissval = False Then
                    oHdr.ncols = oHdr.ncols - (2 * halfsize)
                    oHdr.nrows = oHdr.nrows - (2 * halfsize)
                End If
                ' The packed array is written with the adjusted header, so the file's stated
                ' dimensions match the array length.
                Call gisfunctions.MapIO.writeArrayToBilFile(anoutputfile, outarr, oHdr)

                '********************************************************************
                ' 16 bit data
                '********************************************************************
            Case 16
                ' This branch takes the same steps as the 8 bit branch on signed 16 bit pixels.
                ' Only the accepted range and the handling of the missing value differ.
                Dim arr(,) As Short
                Call gisfunctions.MapIO.ReadBilImageTo2DArray(abilfile, arr)
                Dim arr2(arr.GetUpperBound(0), arr.GetUpperBound(1)) As Short

                For i = 0 To oHdr.ncols - 1
                    For j = 0 To oHdr.nrows - 1
                        If (i - halfsize >= 0 And i + halfsize <= oHdr.ncols - 1 And j - halfsize >= 0 And j + halfsize <= oHdr.nrows - 1) Then
                            ReDim statVals((windowsize * windowsize) - 1)
                            Dim n As Integer = 0
                            For ni = i - halfsize To i + halfsize
                                For nj = j - halfsize To j + halfsize
                                    statVals(n) = arr(ni, nj)
                                    n = n + 1
                                Next
                            Next
                            statv = ImageGlobalStatistics.CalcStatistic(statVals, statistic, missingval, 50)
                            ' The accepted range is the full Short range. Unlike the 8 bit branch,
                            ' missingval is stored without limiting, and the default -9999 fits in
                            ' a Short.
                            If statv >= -32768 And statv <= 32767 Then
                                arr2(i, j) = statv
                            Else
                                ' An out-of-range or NaN result becomes missingval, which is -9999
                                ' by default.
                                arr2(i, j) = missingval
                            End If
                        ElseIf padwithorigvals And Not padwithmissval Then
                            arr2(i, j) = arr(i, j)
                        ElseIf padwithmissval And Not padwithorigvals Then
                            ' Border cells are padded with missingval exactly as given.
                            arr2(i, j) = missingval
                        End If
                    Next
                Next
                '****************************************************************
                'Unless padding with missing vals or original vals, must adjust
                'size of output array to remove extra border pixels
                '****************************************************************
                Dim outarr() As Short
                If padwithorigvals = False And padwithmissval = False Then
                    ' The trimmed length is (ncols - 2*halfsize) times (nrows - 2*halfsize). With
                    ' windowsize 3 on a 50 by 40 image that is 48 times 38, or 1824 pixels.
                    ReDim outarr(((oHdr.ncols - (2 * halfsize)) * (oHdr.nrows - (2 * halfsize))) - 1)
                Else
                    ReDim outarr((oHdr.ncols * oHdr.nrows) - 1)
                End If
                Dim noutpix As Integer = 0
                For i = 0 To oHdr.nrows - 1
                    For j = 0 To oHdr.ncols - 1
                        If padwithorigvals = False And padwithmissval = False Then
                            If j - halfsize >= 0 And j + halfsize <= oHdr.ncols - 1 And i - halfsize >= 0 And i + halfsize <= oHdr.nrows - 1 Then
                                outarr(noutpix) = arr2(j, i)
                                noutpix = noutpix + 1
                            End If
                        Else
                            outarr(noutpix) = arr2(j, i)
                            noutpix = noutpix + 1
                        End If
                    Next
                Next
                ' This change runs after flattening for the same reason as in the 8 bit branch,
                ' since the loop above still needs the original dimensions.
                If padwithorigvals = False And padwithmissval = False Then
                    oHdr.ncols = oHdr.ncols - (2 * halfsize)
                    oHdr.nrows = oHdr.nrows - (2 * halfsize)
                End If
                ' nbits is not changed, so the file keeps 16 bits per pixel.
                Call gisfunctions.MapIO.writeArrayToBilFile(anoutputfile, outarr, oHdr)

                '********************************************************************
                ' 32 bit data
                '********************************************************************
            Case 32
                ' These are signed 32 bit integer pixels. Integer converts to Double exactly, so
                ' the window statistic sees the original values.
                Dim arr(,) As Integer
                Call gisfunctions.MapIO.ReadBilImageTo2DArray(abilfile, arr)
                Dim arr2(arr.GetUpperBound(0), arr.GetUpperBound(1)) As Integer

                For i = 0 To oHdr.ncols - 1
                    For j = 0 To oHdr.nrows - 1
                        If (i - halfsize >= 0 And i + halfsize <= oHdr.ncols - 1 And j - halfsize >= 0 And j + halfsize <= oHdr.nrows - 1) Then
                            ReDim statVals((windowsize * windowsize) - 1)
                            Dim n As Integer = 0
                            For ni = i - halfsize To i + halfsize
                                For nj = j - halfsize To j + halfsize
                                    statVals(n) = arr(ni, nj)
                                    n = n + 1
                                Next
                            Next
                            statv = ImageGlobalStatistics.CalcStatistic(statVals, statistic, missingval, 50)

                            ' This rejects NaN and results outside the Integer range. For example,
                            ' 3000000000 fails here and 2147483647.4 passes, rounding to
                            ' 2147483647.
                            If statv >= Integer.MinValue And statv <= Integer.MaxValue Then
                                arr2(i, j) = statv
                            Else
                                ' Any Integer missingval fits this pixel type, so it is stored
                                ' directly.
                                arr2(i, j) = missingval
                            End If
                        ElseIf padwithorigvals And Not padwithmissval Then
                            arr2(i, j) = arr(i, j)
                        ElseIf padwithmissval And Not padwithorigvals Then
                            arr2(i, j) = missingval
                        End If
                    Next
                Next
                '****************************************************************
                'Unless padding with missing vals or original vals, must adjust
                'size of output array to remove extra border pixels
                '****************************************************************
                Dim outarr() As Integer
                If padwithorigvals = False And padwithmissval = False Then
                    ' The trimmed or full length is chosen by the same padding condition as in the
                    ' other branches.
                    ReDim outarr(((oHdr.ncols - (2 * halfsize)) * (oHdr.nrows - (2 * halfsize))) - 1)
                Else
                    ReDim outarr((oHdr.ncols * oHdr.nrows) - 1)
                End If
                Dim noutpix As Integer = 0
                For i = 0 To oHdr.nrows - 1
                    For j = 0 To oHdr.ncols - 1
                        If padwithorigvals = False And padwithmissval = False Then
                            If j - halfsize >= 0 And j + halfsize <= oHdr.ncols - 1 And i - halfsize >= 0 And i + halfsize <= oHdr.nrows - 1 Then
                                outarr(noutpix) = arr2(j, i)
                                noutpix = noutpix + 1
                            End If
                        Else
                            outarr(noutpix) = arr2(j, i)
                            noutpix = noutpix + 1
                        End If
                    Next
                Next
                ' The header is adjusted only after the flattening loop has used the original
                ' dimensions.
                If padwithorigvals = False And padwithmissval = False Then
                    oHdr.ncols = oHdr.ncols - (2 * halfsize)
                    oHdr.nrows = oHdr.nrows - (2 * halfsize)
                End If
                ' The output stays a 32 bit integer image with the header's dimensions matching
                ' outarr.
                Call gisfunctions.MapIO.writeArrayToBilFile(anoutputfile, outarr, oHdr)
                '********************************************************************
                ' 32 bit data float format
                '********************************************************************
            Case 33
                ' These are float pixels. Single widens to Double exactly before the statistic is
                ' taken.
                Dim arr(,) As Single
                Call gisfunctions.MapIO.ReadBilImageTo2DArray(abilfile, arr)
                Dim arr2(arr.GetUpperBound(0), arr.GetUpperBound(1)) As Single

                For i = 0 To oHdr.ncols - 1
                    For j = 0 To oHdr.nrows - 1
                        If (i - halfsize >= 0 And i + halfsize <= oHdr.ncols - 1 And j - halfsize >= 0 And j + halfsize <= oHdr.nrows - 1) Then
                            ReDim statVals((windowsize * windowsize) - 1)
                            Dim n As Integer = 0
                            For ni = i - halfsize To i + halfsize
                                For nj = j - halfsize To j + halfsize
                                    statVals(n) = arr(ni, nj)
                                    n = n + 1
                                Next
                            Next
                            statv = ImageGlobalStatistics.CalcStatistic(statVals, statistic, missingval, 50)

                            ' Single.MinValue is the most negative finite Single, so this test
                            ' accepts any result within the float range. It rejects NaN and values
                            ' too large in magnitude to narrow to Single.
                            If statv >= Single.MinValue And statv <= Single.MaxValue Then
                                arr2(i, j) = statv
                            Else
                                ' missingval, an Integer, is widened to Single here, and -9999 is
                                ' stored exactly.
                                arr2(i, j) = missingval
                            End If
                        ElseIf padwithorigvals And Not padwithmissval Then
                            arr2(i, j) = arr(i, j)
                        ElseIf padwithmissval And Not padwithorigvals Then
                            arr2(i, j) = missingval
                        End If
                    Next
                Next
                '****************************************************************
                'Unless padding with missing vals or original vals, must adjust
                'size of output array to remove extra border pixels
                '****************************************************************
                Dim outarr() As Single
                ' The trimmed size follows the same arithmetic as in the integer branches, for
                ' example 96 by 76 for a 100 by 80 image with windowsize 5.
                If padwithorigvals = False And padwithmissval = False Then
                    ReDim outarr(((oHdr.ncols - (2 * halfsize)) * (oHdr.nrows - (2 * halfsize))) - 1)
                Else
                    ReDim outarr((oHdr.ncols * oHdr.nrows) - 1)
                End If

                ' The packing works as in the other branches, with row-major order and no gaps
                ' when trimming.
                Dim noutpix As Integer = 0
                For i = 0 To oHdr.nrows - 1
                    For j = 0 To oHdr.ncols - 1
                        If padwithorigvals = False And padwithmissval = False Then
                            If j - halfsize >= 0 And j + halfsize <= oHdr.ncols - 1 And i - halfsize >= 0 And i + halfsize <= oHdr.nrows - 1 Then
                                outarr(noutpix) = arr2(j, i)
                                noutpix = noutpix + 1
                            End If
                        Else
                            outarr(noutpix) = arr2(j, i)
                            noutpix = noutpix + 1
                        End If
                    Next
                Next
                ' The header is shrunk last so that the loop above keeps the original bounds.
                If padwithorigvals = False And padwithmissval = False Then
                    oHdr.ncols = oHdr.ncols - (2 * halfsize)
                    oHdr.nrows = oHdr.nrows - (2 * halfsize)
                End If
                ' nbits stays 33, so the written file is still marked as float data.
                Call gisfunctions.MapIO.writeArrayToBilFile(anoutputfile, outarr, oHdr)

        End Select


    End Sub
    '*************************************************************************************
    ' Return array for linking up with other gis functions
    '*************************************************************************************
    'single format
    Public Shared Function LowPassFilter(ByVal abilfile As String, ByRef anoutputarray() As Single, ByRef anoutputhdr As gisTypes.BilHeader, ByVal windowsize As Integer, _
         Optional ByVal statistic As gisTypes.StatisticType = gisTypes.StatisticType.Average, _
          Optional ByVal missingval As Integer = -9999, Optional ByVal padwithorigvals As Boolean = True, _
           Optional ByVal padwithmissval As Boolean = False)


        'if padwithorigvals is true and padwithmissval is false then just pad with original values in output image
        'if padwithorigvals is false and padwithmissval is true then pad with missing values
        'if padwithorigvals is false and padwithmissval is false then don't pad output image at all
        '*********************************************************************************
        'read Bil header
        '*********************************************************************************
        Dim oHdr As New gisTypes.BilHeader
        ' This overload serves only float images with nbits 33. For any other nbits no branch
        ' runs, and anoutputarray and anoutputhdr stay as the caller passed them. Results come
        ' back only through those ByRef arguments.
        oHdr = gisfunctions.MapIO.ReadBilOrFloat_Headerfile(abilfile)


        Dim statVals() As Double
        ' halfsize is derived as in the file-writing routine, for example 1 for windowsize 3.
        Dim halfsize As Integer = Math.Floor(windowsize / 2)
        Dim statv As Double


        Select Case oHdr.nbits
            '********************************************************************
            ' 32 bit data
            '********************************************************************
            Case 33
                Dim arr(,) As Single
                Call gisfunctions.MapIO.ReadBilImageTo2DArray(abilfile, arr)
                Dim arr2(arr.GetUpperBound(0), arr.GetUpperBound(1)) As Single

                For i = 0 To oHdr.ncols - 1
                    For j = 0 To oHdr.nrows - 1
                        ' Only cells whose full window fits inside the image are filtered, and the
                        ' rest follow the padding flags.
                        If (i - halfsize >= 0 And i + halfsize <= oHdr.ncols - 1 And j - halfsize >= 0 And j + halfsize <= oHdr.nrows - 1) Then
                            ReDim statVals((windowsize * windowsize) - 1)
                            Dim n As Integer = 0
                            For ni = i - halfsize To i + halfsize
                                For nj = j - halfsize To j + halfsize
                                    statVals(n) = arr(ni, nj)
                                    n = n + 1
                                Next
                            Next
                            ' This is the same window statistic as in the file-writing routine, so
                            ' the returned array holds the values that routine would write for the
                            ' same arguments on a float image.
                            statv = ImageGlobalStatistics.CalcStatistic(statVals, statistic, missingval, 50)

                            ' Results outside the finite Single range, or NaN, fall back to
                            ' missingval.
                            If statv >= Single.MinValue And statv <= Single.MaxValue Then
                                arr2(i, j) = statv
                            Else
                                arr2(i, j) = missingval
                            End If
                        ElseIf padwithorigvals And Not padwithmissval Then
                            arr2(i, j) = arr(i, j)
                        ElseIf padwithmissval And Not padwithorigvals Then
                            arr2(i, j) = missingval
                        End If
                    Next
                Next
                '****************************************************************
                'Unless padding with missing vals or original vals, must adjust
                'size of output array to remove extra border pixels
                '****************************************************************
                Dim outarr() As Single
                If padwithorigvals = False And padwithmissval = False Then
                    ' Without padding, the returned array loses halfsize cells on every edge, and
                    ' its length equals the reduced ncols times nrows.
                    ReDim outarr(((oHdr.ncols - (2 * halfsize)) * (oHdr.nrows - (2 * halfsize))) - 1)
                Else
                    ReDim outarr((oHdr.ncols * oHdr.nrows) - 1)
                End If

                Dim noutpix As Integer = 0
                For i = 0 To oHdr.nrows - 1
                    For j = 0 To oHdr.ncols - 1
                        ' Trimming keeps only cells that passed the interior test, in row-major
                        ' order.
                        If padwithorigvals = False And padwithmissval = False Then
                            If j - halfsize >= 0 And j + halfsize <= oHdr.ncols - 1 And i - halfsize >= 0 And i + halfsize <= oHdr.nrows - 1 Then
                                outarr(noutpix) = arr2(j, i)
                                noutpix = noutpix + 1
                            End If
                        Else
                            outarr(noutpix) = arr2(j, i)
                            noutpix = noutpix + 1
                        End If
                    Next
                Next
                ' The header is updated after flattening, so the loop still ran over the original
                ' dimensions.
                If padwithorigvals = False And padwithmissval = False Then
                    oHdr.ncols = oHdr.ncols - (2 * halfsize)
                    oHdr.nrows = oHdr.nrows - (2 * halfsize)
                End If
                ' Arrays are reference types, so the caller receives outarr itself, packed in
                ' row-major order.
                anoutputarray = outarr
                ' anoutputhdr describes the returned array, so its ncols times nrows equals the
                ' array length in both the trimmed and padded cases.
                anoutputhdr = oHdr

        End Select


    End Function

    'short format
    Public Shared Function LowPassFilter(ByVal abilfile As String, ByRef anoutputarray() As Int16, ByRef anoutputhdr As gisTypes.BilHeader, ByVal windowsize As Integer, _
         Optional ByVal statistic As gisTypes.StatisticType = gisTypes.StatisticType.Average, _
          Optional ByVal missingval As Integer = -9999, Optional ByVal padwithorigvals As Boolean = True, _
           Optional ByVal padwithmissval As Boolean = False)


        'if padwithorigvals is true and padwithmissval is false then just pad with original values in output image
        'if padwithorigvals is false and padwithmissval is true then pad with missing values
        'if padwithorigvals is false and padwithmissval is false then don't pad output image at all
        '*********************************************************************************
        'read Bil header
        '*********************************************************************************
        Dim oHdr As New gisTypes.BilHeader
        ' This overload handles only 16 bit images. Other nbits values leave both ByRef outputs
        ' unchanged.
        oHdr = gisfunctions.MapIO.ReadBilOrFloat_Headerfile(abilfile)


        Dim statVals() As Double
        Dim halfsize As Integer = Math.Floor(windowsize / 2)
        Dim statv As Double


        Select Case oHdr.nbits
            '********************************************************************
            ' 16 bit data
            '********************************************************************
            Case 16
                Dim arr(,) As Int16
                Call gisfunctions.MapIO.ReadBilImageTo2DArray(abilfile, arr)
                Dim arr2(arr.GetUpperBound(0), arr.GetUpperBound(1)) As Int16

                For i = 0 To oHdr.ncols - 1
                    For j = 0 To oHdr.nrows - 1
                        ' This is the same interior test as in the other routines, with i as the
                        ' column and j as the row.
                        If (i - halfsize >= 0 And i + halfsize <= oHdr.ncols - 1 And j - halfsize >= 0 And j + halfsize <= oHdr.nrows - 1) Then
                            ReDim statVals((windowsize * windowsize) - 1)
                            Dim n As Integer = 0
                            For ni = i - halfsize To i + halfsize
                                For nj = j - halfsize To j + halfsize
                                    statVals(n) = arr(ni, nj)
                                    n = n + 1
                                Next
                            Next
                            ' Window values are widened from Int16 to Double before the statistic
                            ' is taken.
                            statv = ImageGlobalStatistics.CalcStatistic(statVals, statistic, missingval, 50)
                            ' Int16 is the same type as Short, so the accepted range and the
                            ' missing value handling match the 16 bit file branch.
                            If statv >= -32768 And statv <= 32767 Then
                                arr2(i, j) = statv
                            Else
                                ' missingval is stored without limiting, which with the default
                                ' gives -9999.
                                arr2(i, j) = missingval
                            End If
                        ElseIf padwithorigvals And Not padwithmissval Then
                            arr2(i, j) = arr(i, j)
                        ElseIf padwithmissval And Not padwithorigvals Then
                            ' Border cells become missingval when only padwithmissval is set.
                            arr2(i, j) = missingval
                        End If
                    Next
                Next
                '****************************************************************
                'Unless padding with missing vals or original vals, must adjust
                'size of output array to remove extra border pixels
                '****************************************************************
                Dim outarr() As Int16
                If padwithorigvals = False And padwithmissval = False Then
                    ' The cropped length comes from the original dimensions, for example 1824 for
                    ' a 50 by 40 image with windowsize 3.
                    ReDim outarr(((oHdr.ncols - (2 * halfsize)) * (oHdr.nrows - (2 * halfsize))) - 1)
                Else
                    ReDim outarr((oHdr.ncols * oHdr.nrows) - 1)
                End If
                Dim noutpix As Integer = 0
                For i = 0 To oHdr.nrows - 1
                    For j = 0 To oHdr.ncols - 1
                        If padwithorigvals = False And padwithmissval = False Then
                            If j - halfsize >= 0 And j + halfsize <= oHdr.ncols - 1 And i - halfsize >= 0 And i + halfsize <= oHdr.nrows - 1 Then
                                outarr(noutpix) = arr2(j, i)
                                noutpix = noutpix + 1
                            End If
                        Else
                            outarr(noutpix) = arr2(j, i)
                            noutpix = noutpix + 1
                        End If
                    Next
                Next
                ' The dimensions are reduced only after the packing loop, which depends on the
                ' original ones.
                If padwithorigvals = False And padwithmissval = False Then
                    oHdr.ncols = oHdr.ncols - (2 * halfsize)
                    oHdr.nrows = oHdr.nrows - (2 * halfsize)
                End If
                ' The caller gets the packed Int16 array and, on the next line, the header that
                ' matches it.
                anoutputarray = outarr
                anoutputhdr = oHdr

        End Select


    End Function

    'byte function
    Public Shared Function LowPassFilter(ByVal abilfile As String, ByRef anoutputarray() As Byte, ByRef anoutputhdr As gisTypes.BilHeader, ByVal windowsize As Integer, _
         Optional ByVal statistic As gisTypes.StatisticType = gisTypes.StatisticType.Average, _
          Optional ByVal missingval As Integer = -9999, Optional ByVal padwithorigvals As Boolean = True, _
           Optional ByVal padwithmissval As Boolean = False)


        'if padwithorigvals is true and padwithmissval is false then just pad with original values in output image
        'if padwithorigvals is false and padwithmissval is true then pad with missing values
        'if padwithorigvals is false and padwithmissval is false then don't pad output image at all
        '*********************************************************************************
        'read Bil header
        '*********************************************************************************
        Dim oHdr As New gisTypes.BilHeader
        ' This overload handles only 8 bit images. For any other nbits the ByRef outputs are left
        ' untouched.
        oHdr = gisfunctions.MapIO.ReadBilOrFloat_Headerfile(abilfile)


        Dim statVals() As Double
        Dim halfsize As Integer = Math.Floor(windowsize / 2)
        Dim statv As Double


        Select Case oHdr.nbits

            '********************************************************************
            ' 8 bit data
            '********************************************************************
            Case 8
                Dim arr(,) As Byte
                Call gisfunctions.MapIO.ReadBilImageTo2DArray(abilfile, arr)
                Dim arr2(arr.GetUpperBound(0), arr.GetUpperBound(1)) As Byte

                For i = 0 To oHdr.ncols - 1
                    For j = 0 To oHdr.nrows - 1
                        ' A filtered cell needs halfsize cells of room on all four sides, and
                        ' every other cell is border.
                        If (i - halfsize >= 0 And i + halfsize <= oHdr.ncols - 1 And j - halfsize >= 0 And j + halfsize <= oHdr.nrows - 1) Then
                            ReDim statVals((windowsize * windowsize) - 1)
                            Dim n As Integer = 0
                            For ni = i - halfsize To i + halfsize
                                For nj = j - halfsize To j + halfsize
                                    statVals(n) = arr(ni, nj)
                                    n = n + 1
                                Next
                            Next
                            ' Byte values are widened to Double, so the statistic sees them as 0
                            ' to 255.
                            statv = ImageGlobalStatistics.CalcStatistic(statVals, statistic, missingval, 50)
                            ' As in the file routine, rounding to the nearest value with ties to
                            ' even applies when storing, and anything outside 0 to 255 is
                            ' rejected.
                            If statv >= 0 And statv <= 255 Then
                                arr2(i, j) = statv
                            Else
                                ' The limiting maps any missingval into the Byte range, so a
                                ' missingval of 300 is stored as 255 and -1 as 0.
                                arr2(i, j) = Math.Max(0, Math.Min(255, missingval))
                            End If
                        ElseIf padwithorigvals And Not padwithmissval Then
                            arr2(i, j) = arr(i, j)
                        ElseIf padwithmissval And Not padwithorigvals Then
                            ' Border padding uses the same limited value, which is 0 with the
                            ' default -9999.
                            arr2(i, j) = Math.Max(0, Math.Min(255, missingval))
                        End If
                    Next
                Next
                '****************************************************************
                'Unless padding with missing vals or original vals, must adjust
                'size of output array to remove extra border pixels
                '****************************************************************
                Dim outarr() As Byte
                If padwithorigvals = False And padwithmissval = False Then
                    ' The trimmed length matches the reduced header set below, keeping the
                    ' returned array and its header consistent.
                    ReDim outarr(((oHdr.ncols - (2 * halfsize)) * (oHdr.nrows - (2 * halfsize))) - 1)
                Else
                    ReDim outarr((oHdr.ncols * oHdr.nrows) - 1)
                End If
                Dim noutpix As Integer = 0
                For i = 0 To oHdr.nrows - 1
                    For j = 0 To oHdr.ncols - 1
                        If padwithorigvals = False And padwithmissval = False Then
                            If j - halfsize >= 0 And j + halfsize <= oHdr.ncols - 1 And i - halfsize >= 0 And i + halfsize <= oHdr.nrows - 1 Then
                                outarr(noutpix) = arr2(j, i)
                                noutpix = noutpix + 1
                            End If
                        Else
                            outarr(noutpix) = arr2(j, i)
                            noutpix = noutpix + 1
                        End If
                    Next
                Next
                ' The header shrinks only after packing, because the loop above needs the
                ' full-size bounds.
                If padwithorigvals = False And padwithmissval = False Then
                    oHdr.ncols = oHdr.ncols - (2 * halfsize)
                    oHdr.nrows = oHdr.nrows - (2 * halfsize)
                End If
                ' The packed Byte array is handed back together with the header that describes its
                ' dimensions.
                anoutputarray = outarr
                anoutputhdr = oHdr


        End Select


    End Function

End Class
