' Performs pixel-by-pixel raster algebra on BIL and float grids: range-based reclassification, and
' addition, subtraction, multiplication or division by a constant or by a second grid. File-based
' overloads read the header and pixels through mapio into flat one-dimensional arrays. In-memory
' overloads take arrays the caller has already loaded. Results come back through the ByRef output
' array and, for file overloads, the ByRef header. Any operand pixel inside the inclusive range
' MissingValueFrom..MissingValueTo, and any division by zero, gives MissingValueFrom. Outputs are
' Single or Short, and Short outputs round each value on assignment.
Imports System.IO
Partial Public Class ImageAlgebraFunctions

#Region "Reclass"

    ''' <summary>
    ''' Reclassifies a whole image and writes it to outputname. The header's nbits picks the integer
    ''' or float path, and the Double table is converted to that type before the matching overload
    ''' runs. If nbits is not 8, 16, 32 or 33, neither Case matches, so no output file is written.
    ''' </summary>
    Public Shared Sub ImageReclass(ByVal imagename As String, ByVal reclassvalues(,) As Double, ByVal outputname As String)
        'reclassvalues should be of the form reclassvalue(4, numOfreclasses) where:
        '       reclassvalue(1,n)=firstvalue, reclassvalue(2,n)=lastvalue, reclassvalue(3,n) = new value assigned to area
        ' of where pixel values fall between first and second (inclusive) 

        Dim imghdr As gisTypes.BilHeader
        Dim i As Integer, j As Integer
        ' The header is read here only to choose the branch and to supply the header for the
        ' output file; the reclass overloads read the pixels themselves.
        imghdr = mapio.ReadBil_HeaderFile(imagename)

        ' Both converted tables keep the exact bounds of the caller's table, so row indices 1, 2
        ' and 3 still mean from, to and new value.
        Dim reclassvaluesAsInteger(reclassvalues.GetUpperBound(0), reclassvalues.GetUpperBound(1)) As Integer
        Dim reclassvaluesAsFloat(reclassvalues.GetUpperBound(0), reclassvalues.GetUpperBound(1)) As Single

        Dim reclassintoutput() As Integer, reclassfltoutput() As Single

        ' nbits values 8, 16 and 32 go through Integer arithmetic, and 33 goes through Single.
        Select Case imghdr.nbits
            Case 8, 16, 32 'integer
                For i = 0 To reclassvalues.GetUpperBound(0)
                    For j = 0 To reclassvalues.GetUpperBound(1)
                        ' CInt rounds to the nearest integer, with halves going to the even
                        ' neighbour, so a range bound of 2.5 becomes 2 and 3.5 becomes 4.
                        reclassvaluesAsInteger(i, j) = CInt(reclassvalues(i, j))
                    Next
                Next
                reclassintoutput = ImageReclass(imagename, reclassvaluesAsInteger)
                mapio.WriteArrayToOptimumIntBilFile(outputname, reclassintoutput, imghdr)
            ' For float images the bounds are narrowed to Single so they compare like-for-like
            ' with the Single pixel values the float overload reads.
            Case 33 'float
                For i = 0 To reclassvalues.GetUpperBound(0)
                    For j = 0 To reclassvalues.GetUpperBound(1)
                        reclassvaluesAsFloat(i, j) = CSng(reclassvalues(i, j))
                    Next
                Next
                ' The float result is written with the float writer, reusing the source header so
                ' the output keeps the same georeferencing and size.
                reclassfltoutput = ImageReclass(imagename, reclassvaluesAsFloat)
                mapio.writeArrayTofltFile(outputname, reclassfltoutput, imghdr)
        End Select

    End Sub


    ''' <summary>
    ''' Returns a new Integer array the same length as the image, with each pixel replaced according
    ''' to the first table column whose range contains it. Pixels that match no range keep their
    ''' original value. Only rows 1 to 3 are read, and column 0 is never visited.
    ''' </summary>
    Public Shared Function ImageReclass(ByVal imagename As String, ByVal reclassvalues(,) As Integer) As Integer()
        'reclassvalues should be of the form reclassvalue(4, numOfreclasses) where:
        '       reclassvalue(1,n)=firstvalue, reclassvalue(2,n)=lastvalue, reclassvalue(3,n) = new value assigned to area
        ' of where pixel values fall between first and second (inclusive) 
        Dim imgdata() As Integer

        Dim reclassifiedData() As Integer
        Dim i As Integer
        ' Reads the pixels into a flat one-dimensional array, filled here through the ByRef
        ' argument.
        mapio.ReadAnyBilImageTo1D_IntegerArray(imagename, imgdata)

        ReDim reclassifiedData(imgdata.GetUpperBound(0))
        Dim withinastraight As Boolean
        For i = 0 To imgdata.GetUpperBound(0)
            withinastraight = False
            ' Columns are scanned in order from 1, so overlapping ranges resolve to the lowest
            ' column. For example, with column 1 = 0..10 mapped to 1 and column 2 = 5..20 mapped
            ' to 2, a pixel of 7 becomes 1 and a pixel of 15 becomes 2.
            For j As Integer = 1 To reclassvalues.GetUpperBound(1)
                ' Both bounds are inclusive, so a pixel equal to the from or to value matches. A
                ' column whose from value is greater than its to value can never match.
                If imgdata(i) >= reclassvalues(1, j) AndAlso imgdata(i) <= reclassvalues(2, j) Then
                    withinastraight = True
                    reclassifiedData(i) = reclassvalues(3, j)
                    ' Stops at the first match so later columns cannot overwrite the value.
                    Exit For
                End If
            Next
            ' The flag tells a pixel that matched no range apart from one that matched. An
            ' unmatched pixel copies its input value, so ranges only need to cover the values that
            ' change.
            If withinastraight = False Then
                reclassifiedData(i) = imgdata(i)
            End If
        Next

        Return reclassifiedData
    End Function

    ''' <summary>
    ''' Single counterpart of the Integer overload, with the same first-match, inclusive-range and
    ''' pass-through rules applied to float pixels.
    ''' </summary>
    Public Shared Function ImageReclass(ByVal imagename As String, ByVal reclassvalues(,) As Single) As Single()
        'reclassvalues should be of the form reclassvalue(4, numOfreclasses) where:
        '       reclassvalue(1,n)=firstvalue, reclassvalue(2,n)=lastvalue, reclassvalue(3,n) = new value assigned to area
        ' of where pixel values fall between first and second (inclusive) 
        Dim imgdata() As Single

        Dim reclassifiedData() As Single
        Dim i As Integer
        ' Reads the pixels as Single, so integer-typed images can also be reclassified here with
        ' fractional bounds.
        mapio.ReadAnyBilImageTo1D_FloatArray(imagename, imgdata)


        ReDim reclassifiedData(imgdata.GetUpperBound(0))
        Dim withinastraight As Boolean
        For i = 0 To imgdata.GetUpperBound(0)
            withinastraight = False
            ' Comparisons are exact Single comparisons, so a bound such as 0.1 matches only pixels
            ' that round to the same Single value.
            For j As Integer = 1 To reclassvalues.GetUpperBound(1)
                If imgdata(i) >= reclassvalues(1, j) AndAlso imgdata(i) <= reclassvalues(2, j) Then
                    withinastraight = True
                    reclassifiedData(i) = reclassvalues(3, j)
                    Exit For
                End If
            Next
            If withinastraight = False Then
                reclassifiedData(i) = imgdata(i)
            End If
        Next

        Return reclassifiedData
    End Function

#End Region

    ''' <summary>
    ''' Adds a constant to every pixel of a file and returns the result in aDataArray and the file's
    ''' header in animghdr. The function's own return value is never assigned, so callers read the
    ''' ByRef parameters. Example: with a missing range of -9999..-9999 and anumber 2.5, a pixel of
    ''' -9999 stays -9999 and a pixel of 4 becomes 6.5.
    ''' </summary>
    Public Shared Function ImageAdd(ByVal bilfilename As String, ByVal anumber As Double, ByRef aDataArray() As Single, ByRef animghdr As gisTypes.BilHeader, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)
        Dim imghdr As gisTypes.BilHeader = mapio.ReadBilOrFloat_Headerfile(bilfilename)
        Dim imgdata() As Single
        mapio.ReadAnyBilImageTo1D_FloatArray(bilfilename, imgdata)
        ' The output is resized to the input length on every call, so any array the caller passes
        ' in is replaced.
        ReDim aDataArray(imgdata.GetUpperBound(0))
        Dim i As Integer
        For i = 0 To imgdata.GetUpperBound(0)
            ' The missing check runs before the arithmetic, so flagged pixels are written as
            ' MissingValueFrom and never shifted by anumber. Any value anywhere in the range
            ' collapses to the lower bound.
            If imgdata(i) >= MissingValueFrom And imgdata(i) <= MissingValueTo Then
                aDataArray(i) = MissingValueFrom
            Else
                aDataArray(i) = imgdata(i) + anumber
            End If
        Next
        ' The header is handed back unchanged, so the result shares the input's size and position.
        animghdr = imghdr

    End Function

    ''' <summary>
    ''' Adds two grids cell by cell. The grids must have identical origin, cell size and row and
    ''' column counts, because cells are matched by flat index only.
    ''' </summary>
    Public Shared Function ImageAdd(ByVal bil1name As String, ByVal bil2name As String, ByRef aDataArray() As Single, ByRef animghdr As gisTypes.BilHeader, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)
        Dim bil1hdr As gisTypes.BilHeader = mapio.ReadBilOrFloat_Headerfile(bil1name)
        Dim bil2hdr As gisTypes.BilHeader = mapio.ReadBilOrFloat_Headerfile(bil2name)
        Dim bil1data() As Single
        mapio.ReadAnyBilImageTo1D_FloatArray(bil1name, bil1data)
        Dim bil2data() As Single
        mapio.ReadAnyBilImageTo1D_FloatArray(bil2name, bil2data)
        ReDim aDataArray(bil1data.GetUpperBound(0))
        Dim i As Integer
        Dim geocollocated As Boolean
        geocollocated = False
        ' Equality is exact on origin and cell size, so coordinates that differ only by rounding
        ' count as not collocated.
        If bil1hdr.ulxmap = bil2hdr.ulxmap And bil1hdr.ulymap = bil2hdr.ulymap Then
            If bil1hdr.xdim = bil2hdr.xdim And bil1hdr.ydim = bil2hdr.ydim Then
                If bil1hdr.ncols = bil2hdr.ncols And bil1hdr.nrows = bil2hdr.nrows Then
                    geocollocated = True
                End If
            End If
        End If
        If geocollocated = True Then
            For i = 0 To bil1data.GetUpperBound(0)
                ' VB evaluates And before Or, so a cell is treated as missing when either grid's
                ' value lies in the missing range. And and Or do not short-circuit, so both arrays
                ' are read at every index.
                If bil1data(i) >= MissingValueFrom And bil1data(i) <= MissingValueTo Or bil2data(i) >= MissingValueFrom And bil2data(i) <= MissingValueTo Then
                    aDataArray(i) = MissingValueFrom
                Else
                    aDataArray(i) = bil1data(i) + bil2data(i)
                End If
            Next
            ' The result takes the first grid's header; after the checks above it describes the
            ' second grid's layout too.
            animghdr = bil1hdr
        Else
            ' When the grids differ, only a message box is shown. aDataArray has already been
            ' resized to the first grid's length and is left full of zeros, and animghdr keeps
            ' whatever the caller passed in.
            MsgBox("The two bil files are not geographically collocated. The routine to deal with this scenario has not yet been coded. Please contact Telvilix")
        End If
    End Function

    ''' <summary>
    ''' Subtracts a constant from each non-missing pixel, following the same read, mask and
    ''' return-header steps as the constant ImageAdd above.
    ''' </summary>
    Public Shared Function ImageSubtract(ByVal bilfilename As String, ByVal anumber As Double, ByRef aDataArray() As Single, ByRef animghdr As gisTypes.BilHeader, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)
        Dim imghdr As gisTypes.BilHeader = mapio.ReadBilOrFloat_Headerfile(bilfilename)
        Dim imgdata() As Single
        mapio.ReadAnyBilImageTo1D_FloatArray(bilfilename, imgdata)
        ReDim aDataArray(imgdata.GetUpperBound(0))
        Dim i As Integer
        For i = 0 To imgdata.GetUpperBound(0)
            If imgdata(i) >= MissingValueFrom And imgdata(i) <= MissingValueTo Then
                aDataArray(i) = MissingValueFrom
            Else
                aDataArray(i) = imgdata(i) - anumber
            End If
        Next
        animghdr = imghdr

    End Function

    ''' <summary>
    ''' Subtracts the second grid from the first cell by cell, so operand order matters: the result
    ''' is bil1 minus bil2. The collocation rules and the behaviour when the grids differ match the
    ''' two-grid ImageAdd.
    ''' </summary>
    Public Shared Function ImageSubtract(ByVal bil1name As String, ByVal bil2name As String, ByRef aDataArray() As Single, ByRef animghdr As gisTypes.BilHeader, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)
        Dim bil1hdr As gisTypes.BilHeader = mapio.ReadBilOrFloat_Headerfile(bil1name)
        Dim bil2hdr As gisTypes.BilHeader = mapio.ReadBilOrFloat_Headerfile(bil2name)
        Dim bil1data() As Single
        mapio.ReadAnyBilImageTo1D_FloatArray(bil1name, bil1data)
        Dim bil2data() As Single
        mapio.ReadAnyBilImageTo1D_FloatArray(bil2name, bil2data)
        ReDim aDataArray(bil1data.GetUpperBound(0))
        Dim i As Integer
        Dim geocollocated As Boolean
        geocollocated = False
        If bil1hdr.ulxmap = bil2hdr.ulxmap And bil1hdr.ulymap = bil2hdr.ulymap Then
            If bil1hdr.xdim = bil2hdr.xdim And bil1hdr.ydim = bil2hdr.ydim Then
                If bil1hdr.ncols = bil2hdr.ncols And bil1hdr.nrows = bil2hdr.nrows Then
                    geocollocated = True
                End If
            End If
        End If
        If geocollocated = True Then
            For i = 0 To bil1data.GetUpperBound(0)
                ' A missing cell in either grid masks the difference, so a real value is never
                ' subtracted from a missing marker.
                If bil1data(i) >= MissingValueFrom And bil1data(i) <= MissingValueTo Or bil2data(i) >= MissingValueFrom And bil2data(i) <= MissingValueTo Then
                    aDataArray(i) = MissingValueFrom
                Else
                    aDataArray(i) = bil1data(i) - bil2data(i)
                End If
            Next
            animghdr = bil1hdr
        Else
            MsgBox("The two bil files are not geographically collocated. The routine to deal with this scenario has not yet been coded. Please contact Telvilix")
        End If
    End Function


    ''' <summary>
    ''' Scales each non-missing pixel by anumber. Masked pixels stay at MissingValueFrom even when
    ''' anumber is 0 or negative.
    ''' </summary>
    Public Shared Function ImageMultiply(ByVal bilfilename As String, ByVal anumber As Double, ByRef aDataArray() As Single, ByRef animghdr As gisTypes.BilHeader, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)
        Dim imghdr As gisTypes.BilHeader = mapio.ReadBilOrFloat_Headerfile(bilfilename)
        Dim imgdata() As Single
        mapio.ReadAnyBilImageTo1D_FloatArray(bilfilename, imgdata)
        ReDim aDataArray(imgdata.GetUpperBound(0))
        Dim i As Integer
        For i = 0 To imgdata.GetUpperBound(0)
            If imgdata(i) >= MissingValueFrom And imgdata(i) <= MissingValueTo Then
                aDataArray(i) = MissingValueFrom
            Else
                aDataArray(i) = imgdata(i) * anumber
            End If
        Next
        animghdr = imghdr

    End Function

    ''' <summary>
    ''' Multiplies two collocated grids cell by cell, masking any cell that is missing in either
    ''' grid.
    ''' </summary>
    Public Shared Function ImageMultiply(ByVal bil1name As String, ByVal bil2name As String, ByRef aDataArray() As Single, ByRef animghdr As gisTypes.BilHeader, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)
        Dim bil1hdr As gisTypes.BilHeader = mapio.ReadBilOrFloat_Headerfile(bil1name)
        Dim bil2hdr As gisTypes.BilHeader = mapio.ReadBilOrFloat_Headerfile(bil2name)
        Dim bil1data() As Single
        mapio.ReadAnyBilImageTo1D_FloatArray(bil1name, bil1data)
        Dim bil2data() As Single
        mapio.ReadAnyBilImageTo1D_FloatArray(bil2name, bil2data)
        ReDim aDataArray(bil1data.GetUpperBound(0))
        Dim i As Integer
        Dim geocollocated As Boolean
        geocollocated = False
        If bil1hdr.ulxmap = bil2hdr.ulxmap And bil1hdr.ulymap = bil2hdr.ulymap Then
            If bil1hdr.xdim = bil2hdr.xdim And bil1hdr.ydim = bil2hdr.ydim Then
                If bil1hdr.ncols = bil2hdr.ncols And bil1hdr.nrows = bil2hdr.nrows Then
                    geocollocated = True
                End If
            End If
        End If
        If geocollocated = True Then
            For i = 0 To bil1data.GetUpperBound(0)
                If bil1data(i) >= MissingValueFrom And bil1data(i) <= MissingValueTo Or bil2data(i) >= MissingValueFrom And bil2data(i) <= MissingValueTo Then
                    aDataArray(i) = MissingValueFrom
                Else
                    aDataArray(i) = bil1data(i) * bil2data(i)
                End If
            Next
            animghdr = bil1hdr
        Else
            MsgBox("The two bil files are not geographically collocated. The routine to deal with this scenario has not yet been coded. Please contact Telvilix")
        End If

    End Function

    ''' <summary>
    ''' Divides each non-missing pixel by anumber. A zero divisor is treated as missing rather than
    ''' producing infinities.
    ''' </summary>
    Public Shared Function ImageDivide(ByVal bilfilename As String, ByVal anumber As Double, ByRef aDataArray() As Single, ByRef animghdr As gisTypes.BilHeader, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)
        Dim imghdr As gisTypes.BilHeader = mapio.ReadBilOrFloat_Headerfile(bilfilename)
        Dim imgdata() As Single
        mapio.ReadAnyBilImageTo1D_FloatArray(bilfilename, imgdata)
        ReDim aDataArray(imgdata.GetUpperBound(0))
        Dim i As Integer
        For i = 0 To imgdata.GetUpperBound(0)
            ' The anumber = 0 test sits inside the per-pixel condition, so a zero divisor turns
            ' every pixel into MissingValueFrom, including pixels that were valid.
            If imgdata(i) >= MissingValueFrom And imgdata(i) <= MissingValueTo Or anumber = 0 Then
                aDataArray(i) = MissingValueFrom
            Else
                aDataArray(i) = imgdata(i) / anumber
            End If
        Next
        animghdr = imghdr

    End Function

    ''' <summary>
    ''' Divides the numerator grid by the denominator grid cell by cell. The collocation test and
    ''' the behaviour when the grids differ match the other two-grid overloads.
    ''' </summary>
    Public Shared Function ImageDivide(ByVal numeratorbil As String, ByVal denominatorbil As String, ByRef aDataArray() As Single, ByRef animghdr As gisTypes.BilHeader, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)
        Dim bil1hdr As gisTypes.BilHeader = mapio.ReadBilOrFloat_Headerfile(numeratorbil)
        Dim bil2hdr As gisTypes.BilHeader = mapio.ReadBilOrFloat_Headerfile(denominatorbil)
        Dim bil1data() As Single
        mapio.ReadAnyBilImageTo1D_FloatArray(numeratorbil, bil1data)
        Dim bil2data() As Single
        mapio.ReadAnyBilImageTo1D_FloatArray(denominatorbil, bil2data)
        ReDim aDataArray(bil1data.GetUpperBound(0))
        Dim i As Integer
        Dim geocollocated As Boolean
        geocollocated = False
        If bil1hdr.ulxmap = bil2hdr.ulxmap And bil1hdr.ulymap = bil2hdr.ulymap Then
            If bil1hdr.xdim = bil2hdr.xdim And bil1hdr.ydim = bil2hdr.ydim Then
                If bil1hdr.ncols = bil2hdr.ncols And bil1hdr.nrows = bil2hdr.nrows Then
                    geocollocated = True
                End If
            End If
        End If
        If geocollocated = True Then
            For i = 0 To bil1data.GetUpperBound(0)
                ' Three conditions are ORed here: numerator missing, denominator missing, or
                ' denominator exactly 0. Any one of them sends the cell to MissingValueFrom. For
                ' example, 6 / 0 gives MissingValueFrom, and 6 / 3 gives 2.
                If bil1data(i) >= MissingValueFrom And bil1data(i) <= MissingValueTo Or bil2data(i) >= MissingValueFrom And bil2data(i) <= MissingValueTo Or bil2data(i) = 0 Then
                    aDataArray(i) = MissingValueFrom
                Else
                    aDataArray(i) = bil1data(i) / bil2data(i)
                End If
            Next
            animghdr = bil1hdr
        Else
            MsgBox("The two bil files are not geographically collocated. The routine to deal with this scenario has not yet been coded. Please contact Telvilix")
        End If

    End Function

    ''' <summary>
    ''' Short-output version of the constant ImageAdd. The arithmetic is done in Double and narrowed
    ''' to Short on assignment, and MissingValueFrom must itself fit in Short.
    ''' </summary>
    Public Shared Function ImageAdd(ByVal bilfilename As String, ByVal anumber As Double, ByRef aDataArray() As Short, ByRef animghdr As gisTypes.BilHeader, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)
        Dim imghdr As gisTypes.BilHeader = mapio.ReadBilOrFloat_Headerfile(bilfilename)
        Dim imgdata() As Single
        mapio.ReadAnyBilImageTo1D_FloatArray(bilfilename, imgdata)
        ReDim aDataArray(imgdata.GetUpperBound(0))
        Dim i As Integer
        For i = 0 To imgdata.GetUpperBound(0)
            If imgdata(i) >= MissingValueFrom And imgdata(i) <= MissingValueTo Then
                aDataArray(i) = MissingValueFrom
            Else
                ' Narrowing to Short rounds halves to the even neighbour, so 1 + 1.5 becomes 2 and
                ' 2 + 1.5 becomes 4. A sum outside -32768..32767 raises an overflow exception
                ' instead of wrapping.
                aDataArray(i) = imgdata(i) + anumber
            End If
        Next
        animghdr = imghdr

    End Function

    ''' <summary>
    ''' Short-output version of the two-grid ImageAdd. The inputs are still read as Single, so
    ''' fractional inputs lose their fraction only at the final assignment.
    ''' </summary>
    Public Shared Function ImageAdd(ByVal bil1name As String, ByVal bil2name As String, ByRef aDataArray() As Short, ByRef animghdr As gisTypes.BilHeader, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)
        Dim bil1hdr As gisTypes.BilHeader = mapio.ReadBilOrFloat_Headerfile(bil1name)
        Dim bil2hdr As gisTypes.BilHeader = mapio.ReadBilOrFloat_Headerfile(bil2name)
        Dim bil1data() As Single
        mapio.ReadAnyBilImageTo1D_FloatArray(bil1name, bil1data)
        Dim bil2data() As Single
        mapio.ReadAnyBilImageTo1D_FloatArray(bil2name, bil2data)
        ReDim aDataArray(bil1data.GetUpperBound(0))
        Dim i As Integer
        Dim geocollocated As Boolean
        geocollocated = False
        If bil1hdr.ulxmap = bil2hdr.ulxmap And bil1hdr.ulymap = bil2hdr.ulymap Then
            If bil1hdr.xdim = bil2hdr.xdim And bil1hdr.ydim = bil2hdr.ydim Then
                If bil1hdr.ncols = bil2hdr.ncols And bil1hdr.nrows = bil2hdr.nrows Then
                    geocollocated = True
                End If
            End If
        End If
        If geocollocated = True Then
            For i = 0 To bil1data.GetUpperBound(0)
                If bil1data(i) >= MissingValueFrom And bil1data(i) <= MissingValueTo Or bil2data(i) >= MissingValueFrom And bil2data(i) <= MissingValueTo Then
                    aDataArray(i) = MissingValueFrom
                Else
                    ' The Single sum is rounded to Short here. For example, 1.4 + 1.4 = 2.8 stores
                    ' 3.
                    aDataArray(i) = bil1data(i) + bil2data(i)
                End If
            Next
            animghdr = bil1hdr
        Else
            MsgBox("The two bil files are not geographically collocated. The routine to deal with this scenario has not yet been coded. Please contact Telvilix")
        End If
    End Function

    ''' <summary>
    ''' Short-output constant subtraction. Values are rounded to the nearest integer as in the Short
    ''' ImageAdd, and differences outside the Short range overflow.
    ''' </summary>
    Public Shared Function ImageSubtract(ByVal bilfilename As String, ByVal anumber As Double, ByRef aDataArray() As Short, ByRef animghdr As gisTypes.BilHeader, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)
        Dim imghdr As gisTypes.BilHeader = mapio.ReadBilOrFloat_Headerfile(bilfilename)
        Dim imgdata() As Single
        mapio.ReadAnyBilImageTo1D_FloatArray(bilfilename, imgdata)
        ReDim aDataArray(imgdata.GetUpperBound(0))
        Dim i As Integer
        For i = 0 To imgdata.GetUpperBound(0)
            If imgdata(i) >= MissingValueFrom And imgdata(i) <= MissingValueTo Then
                aDataArray(i) = MissingValueFrom
            Else
                aDataArray(i) = imgdata(i) - anumber
            End If
        Next
        animghdr = imghdr

    End Function

    ''' <summary>
    ''' Short-output two-grid subtraction, computing the first grid minus the second under the same
    ''' collocation and masking rules.
    ''' </summary>
    Public Shared Function ImageSubtract(ByVal bil1name As String, ByVal bil2name As String, ByRef aDataArray() As Short, ByRef animghdr As gisTypes.BilHeader, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)
        Dim bil1hdr As gisTypes.BilHeader = mapio.ReadBilOrFloat_Headerfile(bil1name)
        Dim bil2hdr As gisTypes.BilHeader = mapio.ReadBilOrFloat_Headerfile(bil2name)
        Dim bil1data() As Single
        mapio.ReadAnyBilImageTo1D_FloatArray(bil1name, bil1data)
        Dim bil2data() As Single
        mapio.ReadAnyBilImageTo1D_FloatArray(bil2name, bil2data)
        ReDim aDataArray(bil1data.GetUpperBound(0))
        Dim i As Integer
        Dim geocollocated As Boolean
        geocollocated = False
        If bil1hdr.ulxmap = bil2hdr.ulxmap And bil1hdr.ulymap = bil2hdr.ulymap Then
            If bil1hdr.xdim = bil2hdr.xdim And bil1hdr.ydim = bil2hdr.ydim Then
                If bil1hdr.ncols = bil2hdr.ncols And bil1hdr.nrows = bil2hdr.nrows Then
                    geocollocated = True
                End If
            End If
        End If
        If geocollocated = True Then
            For i = 0 To bil1data.GetUpperBound(0)
                If bil1data(i) >= MissingValueFrom And bil1data(i) <= MissingValueTo Or bil2data(i) >= MissingValueFrom And bil2data(i) <= MissingValueTo Then
                    aDataArray(i) = MissingValueFrom
                Else
                    aDataArray(i) = bil1data(i) - bil2data(i)
                End If
            Next
            animghdr = bil1hdr
        Else
            MsgBox("The two bil files are not geographically collocated. The routine to deal with this scenario has not yet been coded. Please contact Telvilix")
        End If
    End Function


    ''' <summary>
    ''' Short-output constant multiplication. Scaling can easily leave the Short range, for example
    ''' 20000 * 2, which raises an overflow exception at assignment.
    ''' </summary>
    Public Shared Function ImageMultiply(ByVal bilfilename As String, ByVal anumber As Double, ByRef aDataArray() As Short, ByRef animghdr As gisTypes.BilHeader, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)
        Dim imghdr As gisTypes.BilHeader = mapio.ReadBilOrFloat_Headerfile(bilfilename)
        Dim imgdata() As Single
        mapio.ReadAnyBilImageTo1D_FloatArray(bilfilename, imgdata)
        ReDim aDataArray(imgdata.GetUpperBound(0))
        Dim i As Integer
        For i = 0 To imgdata.GetUpperBound(0)
            If imgdata(i) >= MissingValueFrom And imgdata(i) <= MissingValueTo Then
                aDataArray(i) = MissingValueFrom
            Else
                ' The product is computed in Double and rounded when stored, so 3 * 0.5 = 1.5
                ' stores 2.
                aDataArray(i) = imgdata(i) * anumber
            End If
        Next
        animghdr = imghdr

    End Function

    ''' <summary>
    ''' Short-output two-grid multiplication, masking any cell that is missing in either grid before
    ''' the product is rounded into Short.
    ''' </summary>
    Public Shared Function ImageMultiply(ByVal bil1name As String, ByVal bil2name As String, ByRef aDataArray() As Short, ByRef animghdr As gisTypes.BilHeader, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)
        Dim bil1hdr As gisTypes.BilHeader = mapio.ReadBilOrFloat_Headerfile(bil1name)
        Dim bil2hdr As gisTypes.BilHeader = mapio.ReadBilOrFloat_Headerfile(bil2name)
        Dim bil1data() As Single
        mapio.ReadAnyBilImageTo1D_FloatArray(bil1name, bil1data)
        Dim bil2data() As Single
        mapio.ReadAnyBilImageTo1D_FloatArray(bil2name, bil2data)
        ReDim aDataArray(bil1data.GetUpperBound(0))
        Dim i As Integer
        Dim geocollocated As Boolean
        geocollocated = False
        If bil1hdr.ulxmap = bil2hdr.ulxmap And bil1hdr.ulymap = bil2hdr.ulymap Then
            If bil1hdr.xdim = bil2hdr.xdim And bil1hdr.ydim = bil2hdr.ydim Then
                If bil1hdr.ncols = bil2hdr.ncols And bil1hdr.nrows = bil2hdr.nrows Then
                    geocollocated = True
                End If
            End If
        End If
        If geocollocated = True Then
            For i = 0 To bil1data.GetUpperBound(0)
                If bil1data(i) >= MissingValueFrom And bil1data(i) <= MissingValueTo Or bil2data(i) >= MissingValueFrom And bil2data(i) <= MissingValueTo Then
                    aDataArray(i) = MissingValueFrom
                Else
                    aDataArray(i) = bil1data(i) * bil2data(i)
                End If
            Next
            animghdr = bil1hdr
        Else
            MsgBox("The two bil files are not geographically collocated. The routine to deal with this scenario has not yet been coded. Please contact Telvilix")
        End If
    End Function

    ''' <summary>
    ''' Short-output constant division. A zero divisor turns every pixel into MissingValueFrom, as
    ''' in the Single version.
    ''' </summary>
    Public Shared Function ImageDivide(ByVal bilfilename As String, ByVal anumber As Double, ByRef aDataArray() As Short, ByRef animghdr As gisTypes.BilHeader, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)
        Dim imghdr As gisTypes.BilHeader = mapio.ReadBilOrFloat_Headerfile(bilfilename)
        Dim imgdata() As Single
        mapio.ReadAnyBilImageTo1D_FloatArray(bilfilename, imgdata)
        ReDim aDataArray(imgdata.GetUpperBound(0))
        Dim i As Integer
        For i = 0 To imgdata.GetUpperBound(0)
            ' Because anumber = 0 is part of each pixel's test, the whole output becomes
            ' MissingValueFrom when dividing by zero.
            If imgdata(i) >= MissingValueFrom And imgdata(i) <= MissingValueTo Or anumber = 0 Then
                aDataArray(i) = MissingValueFrom
            Else
                ' Quotients are rounded to whole numbers, so 7 / 2 = 3.5 stores 4 and 5 / 2 = 2.5
                ' stores 2.
                aDataArray(i) = imgdata(i) / anumber
            End If
        Next
        animghdr = imghdr

    End Function

    ''' <summary>
    ''' Short-output two-grid division. A cell is missing when either grid's value is in the missing
    ''' range or the denominator is 0, and other quotients are rounded into Short.
    ''' </summary>
    Public Shared Function ImageDivide(ByVal numeratorbil As String, ByVal denominatorbil As String, ByRef aDataArray() As Short, ByRef animghdr As gisTypes.BilHeader, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)
        Dim bil1hdr As gisTypes.BilHeader = mapio.ReadBilOrFloat_Headerfile(numeratorbil)
        Dim bil2hdr As gisTypes.BilHeader = mapio.ReadBilOrFloat_Headerfile(denominatorbil)
        Dim bil1data() As Single
        mapio.ReadAnyBilImageTo1D_FloatArray(numeratorbil, bil1data)
        Dim bil2data() As Single
        mapio.ReadAnyBilImageTo1D_FloatArray(denominatorbil, bil2data)
        ReDim aDataArray(bil1data.GetUpperBound(0))
        Dim i As Integer
        Dim geocollocated As Boolean
        geocollocated = False
        If bil1hdr.ulxmap = bil2hdr.ulxmap And bil1hdr.ulymap = bil2hdr.ulymap Then
            If bil1hdr.xdim = bil2hdr.xdim And bil1hdr.ydim = bil2hdr.ydim Then
                If bil1hdr.ncols = bil2hdr.ncols And bil1hdr.nrows = bil2hdr.nrows Then
                    geocollocated = True
                End If
            End If
        End If
        If geocollocated = True Then
            For i = 0 To bil1data.GetUpperBound(0)
                ' Testing for a zero denominator here keeps the division below from being reached
                ' with a 0 divisor.
                If bil1data(i) >= MissingValueFrom And bil1data(i) <= MissingValueTo Or bil2data(i) >= MissingValueFrom And bil2data(i) <= MissingValueTo Or bil2data(i) = 0 Then
                    aDataArray(i) = MissingValueFrom
                Else
                    aDataArray(i) = bil1data(i) / bil2data(i)
                End If
            Next
            animghdr = bil1hdr
        Else
            MsgBox("The two bil files are not geographically collocated. The routine to deal with this scenario has not yet been coded. Please contact Telvilix")
        End If
    End Function


    ''' <summary>
    ''' In-memory constant addition. It needs no header and performs no file I/O, but otherwise
    ''' applies the same mask-then-add rule to an array the caller already holds.
    ''' </summary>
    Public Shared Function ImageAdd(ByRef afloatarray() As Single, ByVal anumber As Double, ByRef aDataArray() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)
        ReDim aDataArray(afloatarray.GetUpperBound(0))
        Dim i As Integer
        For i = 0 To afloatarray.GetUpperBound(0)
            If afloatarray(i) >= MissingValueFrom And afloatarray(i) <= MissingValueTo Then
                aDataArray(i) = MissingValueFrom
            Else
                aDataArray(i) = afloatarray(i) + anumber
            End If
        Next
    End Function

    ''' <summary>
    ''' In-memory two-array addition. No header or layout is checked, so alignment is the caller's
    ''' job, and afloatarray2 must be at least as long as afloatarray1 or indexing fails. Extra
    ''' trailing elements in afloatarray2 are ignored.
    ''' </summary>
    Public Shared Function ImageAdd(ByRef afloatarray1() As Single, ByRef afloatarray2() As Single, ByRef aDataArray() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)
        'the files are in the same coordiate system. Add the first row of the first file to the first row of the second file
        ReDim aDataArray(afloatarray1.GetUpperBound(0))
        Dim i As Integer
        For i = 0 To afloatarray1.GetUpperBound(0)
            ' Either array holding a value in the missing range masks the cell, with And evaluated
            ' before Or as in the file overloads.
            If afloatarray1(i) >= MissingValueFrom And afloatarray1(i) <= MissingValueTo Or afloatarray2(i) >= MissingValueFrom And afloatarray2(i) <= MissingValueTo Then
                aDataArray(i) = MissingValueFrom
            Else
                aDataArray(i) = afloatarray1(i) + afloatarray2(i)
            End If
        Next
    End Function

    ''' <summary>
    ''' In-memory constant subtraction. The output has the same length as afloatarray, and masked
    ''' pixels are not shifted.
    ''' </summary>
    Public Shared Function ImageSubtract(ByRef afloatarray() As Single, ByVal anumber As Double, ByRef aDataArray() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)
        ReDim aDataArray(afloatarray.GetUpperBound(0))
        Dim i As Integer
        For i = 0 To afloatarray.GetUpperBound(0)
            If afloatarray(i) >= MissingValueFrom And afloatarray(i) <= MissingValueTo Then
                aDataArray(i) = MissingValueFrom
            Else
                aDataArray(i) = afloatarray(i) - anumber
            End If
        Next
    End Function

    ''' <summary>
    ''' In-memory subtraction of the second array from the first. The output length follows
    ''' afloatarray1, and afloatarray2 must be at least that long.
    ''' </summary>
    Public Shared Function ImageSubtract(ByRef afloatarray1() As Single, ByRef afloatarray2() As Single, ByRef aDataArray() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)

        ReDim aDataArray(afloatarray1.GetUpperBound(0))
        Dim i As Integer
        For i = 0 To afloatarray1.GetUpperBound(0)
            If afloatarray1(i) >= MissingValueFrom And afloatarray1(i) <= MissingValueTo Or afloatarray2(i) >= MissingValueFrom And afloatarray2(i) <= MissingValueTo Then
                aDataArray(i) = MissingValueFrom
            Else
                aDataArray(i) = afloatarray1(i) - afloatarray2(i)
            End If
        Next
    End Function

    ''' <summary>
    ''' In-memory constant multiplication, masking pixels in the missing range before scaling.
    ''' </summary>
    Public Shared Function ImageMultiply(ByRef afloatarray() As Single, ByVal anumber As Double, ByRef aDataArray() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)
        ReDim aDataArray(afloatarray.GetUpperBound(0))
        Dim i As Integer
        For i = 0 To afloatarray.GetUpperBound(0)
            If afloatarray(i) >= MissingValueFrom And afloatarray(i) <= MissingValueTo Then
                aDataArray(i) = MissingValueFrom
            Else
                aDataArray(i) = afloatarray(i) * anumber
            End If
        Next

    End Function

    ''' <summary>
    ''' In-memory cell-by-cell product of two arrays. The length comes from afloatarray1, and a
    ''' missing value in either array masks the cell.
    ''' </summary>
    Public Shared Function ImageMultiply(ByRef afloatarray1() As Single, ByRef afloatarray2() As Single, ByRef aDataArray() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)
        ReDim aDataArray(afloatarray1.GetUpperBound(0))
        Dim i As Integer
        For i = 0 To afloatarray1.GetUpperBound(0)
            If afloatarray1(i) >= MissingValueFrom And afloatarray1(i) <= MissingValueTo Or afloatarray2(i) >= MissingValueFrom And afloatarray2(i) <= MissingValueTo Then
                aDataArray(i) = MissingValueFrom
            Else
                aDataArray(i) = afloatarray1(i) * afloatarray2(i)
            End If
        Next
    End Function

    ''' <summary>
    ''' In-memory constant division. When anumber is 0, every element of the output becomes
    ''' MissingValueFrom.
    ''' </summary>
    Public Shared Function ImageDivide(ByRef afloatarray() As Single, ByVal anumber As Double, ByRef aDataArray() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)
        ReDim aDataArray(afloatarray.GetUpperBound(0))
        Dim i As Integer
        For i = 0 To afloatarray.GetUpperBound(0)
            ' The zero-divisor test is repeated for each element, so no division is attempted with
            ' a 0 divisor.
            If afloatarray(i) >= MissingValueFrom And afloatarray(i) <= MissingValueTo Or anumber = 0 Then
                aDataArray(i) = MissingValueFrom
            Else
                aDataArray(i) = (afloatarray(i) / anumber)
            End If
        Next
    End Function

    ''' <summary>
    ''' In-memory cell-by-cell division. A cell is missing when either array is in the missing range
    ''' or the divisor is exactly 0.
    ''' </summary>
    Public Shared Function ImageDivide(ByRef afloatarray1() As Single, ByRef afloatarray2() As Single, ByRef aDataArray() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)
        ReDim aDataArray(afloatarray1.GetUpperBound(0))
        Dim i As Integer
        For i = 0 To afloatarray1.GetUpperBound(0)
            ' For example, with a missing range of -1..-1, dividing 8 by 2 gives 4, dividing 8 by
            ' 0 gives -1, and dividing -1 by 2 gives -1.
            If afloatarray1(i) >= MissingValueFrom And afloatarray1(i) <= MissingValueTo Or afloatarray2(i) >= MissingValueFrom And afloatarray2(i) <= MissingValueTo Or afloatarray2(i) = 0 Then
                aDataArray(i) = MissingValueFrom
            Else
                aDataArray(i) = afloatarray1(i) / afloatarray2(i)
            End If
        Next
    End Function

    ''' <summary>
    ''' In-memory constant addition that stores Short results, with the same rounding and overflow
    ''' behaviour as the file-based Short overloads.
    ''' </summary>
    Public Shared Function ImageAdd(ByRef afloatarray() As Single, ByVal anumber As Double, ByRef aDataArray() As Short, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)
        ReDim aDataArray(afloatarray.GetUpperBound(0))
        Dim i As Integer
        For i = 0 To afloatarray.GetUpperBound(0)
            If afloatarray(i) >= MissingValueFrom And afloatarray(i) <= MissingValueTo Then
                aDataArray(i) = MissingValueFrom
            Else
                ' The Double sum is rounded into Short here, so 0.5 + 0 stores 0 and 1.5 + 0
                ' stores 2.
                aDataArray(i) = afloatarray(i) + anumber
            End If
        Next
    End Function


    ''' <summary>
    ''' In-memory two-array addition into Short, with the same length requirement on afloatarray2 as
    ''' the Single version.
    ''' </summary>
    Public Shared Function ImageAdd(ByRef afloatarray1() As Single, ByRef afloatarray2() As Single, ByRef aDataArray() As Short, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)
        'the files are in the same coordiate system. Add the first row of the first file to the first row of the second file
        ReDim aDataArray(afloatarray1.GetUpperBound(0))
        Dim i As Integer
        For i = 0 To afloatarray1.GetUpperBound(0)
            If afloatarray1(i) >= MissingValueFrom And afloatarray1(i) <= MissingValueTo Or afloatarray2(i) >= MissingValueFrom And afloatarray2(i) <= MissingValueTo Then
                aDataArray(i) = MissingValueFrom
            Else
                ' The Single sum is rounded to the nearest Short, and sums beyond the Short range
                ' raise an overflow exception.
                aDataArray(i) = afloatarray1(i) + afloatarray2(i)
            End If
        Next
    End Function

End Class
