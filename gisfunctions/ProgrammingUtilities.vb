Option Explicit On

Imports System.IO
Imports System.Convert

''' <summary>
''' Shared and instance helpers for parsing, number formatting, array reshaping and grid coordinate
''' work. The instance methods report problems through ErrorMessage.
''' </summary>
Public Class ProgrammingUtilities

    ''' <summary>
    ''' Accumulated by the instance parsing methods; FixLineArguments clears it.
    ''' </summary>
    Public ErrorMessage As String

    Shared Function GetRegionListSeparator() As String
        Dim smllchr As Char, aString As String

        ' Convert.ToChar throws a FormatException unless the culture separator is exactly one
        ' character long.
        smllchr = Convert.ToChar(Globalization.CultureInfo.CurrentCulture.TextInfo.ListSeparator)

        aString = smllchr
        Return aString

    End Function

    Shared Function GetRegionDecimalSeparator() As String

        ' Same single-character requirement as the list separator, applied to the decimal
        ' separator.
        Return CChar(Convert.ToChar(Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator))

    End Function

    ''' <summary>
    ''' Both '.' and ',' are treated as decimal marks and replaced with SystemDecimal, never as
    ''' thousands separators. Example: with SystemDecimal "," the text 3.5 becomes 3,5.
    ''' </summary>
    Shared Function CheckAndFixNumericStringSystemDecimal(ByVal NumericString As String, Optional ByVal SystemDecimal As String = "") As String

        If SystemDecimal = "" Then SystemDecimal = GetRegionDecimalSeparator()

        If SystemDecimal <> "." And NumericString.Contains(".") = True Then
            NumericString = NumericString.Replace(".", SystemDecimal)
        End If
        If SystemDecimal <> "," And NumericString.Contains(",") = True Then
            NumericString = NumericString.Replace(",", SystemDecimal)
        End If

        Return NumericString

    End Function

    ''' <summary>
    ''' The sign is carried on Degree; Minute and Second are non-negative, unless Degree is 0, when
    ''' the first non-zero of them carries it. Example: -12.5 gives Degree -12, Minute 30, Second 0,
    ''' and -0.5 gives Degree 0, Minute -30. Second is rounded to 4 decimal places.
    ''' </summary>
    Shared Function DDD2DMS(ByVal addd As Double) As gisTypes.DMS

        Dim atmp As Double, aDMS As gisTypes.DMS, sgn As Integer
        Dim mincml As Double

        If addd < 0 Then
            sgn = -1
            addd = Math.Abs(addd)
        Else
            sgn = 1
        End If

        aDMS.Degree = CInt(Math.Floor(addd))
        mincml = (addd - aDMS.Degree) * 60.0
        aDMS.Minute = CInt(Math.Floor(mincml))
        atmp = (mincml - aDMS.Minute) * 60.0
        aDMS.Second = Math.Round(atmp, 4)

        aDMS.Degree = aDMS.Degree * sgn
        If aDMS.Degree = 0 Then
            If aDMS.Minute <> 0 Then aDMS.Minute = aDMS.Minute * sgn Else aDMS.Second = aDMS.Second * sgn
        End If

        Return aDMS

    End Function

    ''' <summary>
    ''' The sign is taken from Degree, or from Minute or Second when Degree is 0, and minutes and
    ''' seconds add to its magnitude. Example: -12, 30, 0 gives -12.5 and 0, -30, 0 gives -0.5.
    ''' </summary>
    Shared Function DMS2DDD(ByVal adms As gisTypes.DMS) As Double

        Dim sgn As Integer

        If adms.Degree < 0 Or (adms.Degree = 0 And (adms.Minute < 0 Or adms.Second < 0)) Then
            sgn = -1
        Else
            sgn = 1
        End If
        DMS2DDD = Math.Abs(adms.Degree) + Math.Abs(adms.Minute) / 60.0 + Math.Abs(adms.Second) / 3600.0
        If sgn = -1 Then DMS2DDD = DMS2DDD * -1

    End Function


    Shared Function Convert2DArrayTo1DArray(ByVal a2DArray(,) As Byte) As Byte()

        Dim row As Integer, col As Integer
        ' These are upper bounds, not counts, hence the + 1 in the row stride below.
        Dim numcols As Integer = a2DArray.GetUpperBound(1)
        Dim numrows As Integer = a2DArray.GetUpperBound(0)
        Dim result((a2DArray.GetUpperBound(0) + 1) * (a2DArray.GetUpperBound(1) + 1) - 1) As Byte

        For row = 0 To numrows
            For col = 0 To numcols
                ' Row-major layout: element (r, c) goes to r * columns + c. Example: in a 2 by 3
                ' array, (1, 0) goes to index 3.
                result(row * (numcols + 1) + col) = a2DArray(row, col)
            Next
        Next

        Return result

    End Function

    Shared Function Convert2DArrayTo1DArray(ByVal a2DArray(,) As Short) As Short()

        Dim row As Integer, col As Integer
        Dim numcols As Integer = a2DArray.GetUpperBound(1)
        Dim numrows As Integer = a2DArray.GetUpperBound(0)
        Dim result((a2DArray.GetUpperBound(0) + 1) * (a2DArray.GetUpperBound(1) + 1) - 1) As Short

        For row = 0 To numrows
            For col = 0 To numcols
                result(row * (numcols + 1) + col) = a2DArray(row, col)
            Next
        Next

        Return result

    End Function

    Shared Function Convert2DArrayTo1DArray(ByVal a2DArray(,) As Integer) As Integer()

        Dim row As Integer, col As Integer
        Dim numcols As Integer = a2DArray.GetUpperBound(1)
        Dim numrows As Integer = a2DArray.GetUpperBound(0)
        Dim result((a2DArray.GetUpperBound(0) + 1) * (a2DArray.GetUpperBound(1) + 1) - 1) As Integer

        For row = 0 To numrows
            For col = 0 To numcols
                result(row * (numcols + 1) + col) = a2DArray(row, col)
            Next
        Next

        Return result

    End Function

    Shared Function Convert2DArrayTo1DArray(ByVal a2DArray(,) As Long) As Long()

        Dim row As Integer, col As Integer
        Dim numcols As Integer = a2DArray.GetUpperBound(1)
        Dim numrows As Integer = a2DArray.GetUpperBound(0)
        Dim result((a2DArray.GetUpperBound(0) + 1) * (a2DArray.GetUpperBound(1) + 1) - 1) As Long

        For row = 0 To numrows
            For col = 0 To numcols
                result(row * (numcols + 1) + col) = a2DArray(row, col)
            Next
        Next

        Return result

    End Function

    Shared Function Convert2DArrayTo1DArray(ByVal a2DArray(,) As Single) As Single()

        Dim row As Integer, col As Integer
        Dim numcols As Integer = a2DArray.GetUpperBound(1)
        Dim numrows As Integer = a2DArray.GetUpperBound(0)
        Dim result((a2DArray.GetUpperBound(0) + 1) * (a2DArray.GetUpperBound(1) + 1) - 1) As Single

        For row = 0 To numrows
            For col = 0 To numcols
                result(row * (numcols + 1) + col) = a2DArray(row, col)
            Next
        Next

        Return result

    End Function

    Shared Function Convert2DArrayTo1DArray(ByVal a2DArray(,) As Double) As Double()

        Dim row As Integer, col As Integer
        Dim numcols As Integer = a2DArray.GetUpperBound(1)
        Dim numrows As Integer = a2DArray.GetUpperBound(0)
        Dim result((a2DArray.GetUpperBound(0) + 1) * (a2DArray.GetUpperBound(1) + 1) - 1) As Double

        For row = 0 To numrows
            For col = 0 To numcols
                result(row * (numcols + 1) + col) = a2DArray(row, col)
            Next
        Next

        Return result

    End Function

    'Following converts array - Byte row, column to Byte array column row
    Shared Function Convert2DArrayTo1DArray_CR(ByVal a2DArray(,) As Byte) As Byte()

        Dim row As Integer, col As Integer
        Dim numrows As Integer = a2DArray.GetUpperBound(0) + 1
        Dim numcols As Integer = a2DArray.GetUpperBound(1) + 1
        Dim result(numcols * numrows - 1) As Byte

        For col = 0 To numcols - 1
            For row = 0 To numrows - 1
                ' Column-major layout: element (r, c) goes to c * rows + r. Example: in a 2 by 3
                ' array, (1, 0) goes to index 1.
                result(col * numrows + row) = a2DArray(row, col)
            Next
        Next

        Return result

    End Function

    Shared Function Convert2DArrayTo1DArray_CR(ByVal a2DArray(,) As Short) As Short()

        Dim row As Integer, col As Integer
        Dim numrows As Integer = a2DArray.GetUpperBound(0) + 1
        Dim numcols As Integer = a2DArray.GetUpperBound(1) + 1
        Dim result(numcols * numrows - 1) As Short

        For col = 0 To numcols - 1
            For row = 0 To numrows - 1
                result(col * numrows + row) = a2DArray(row, col)
            Next
        Next

        Return result

    End Function

    Shared Function Convert2DArrayTo1DArray_CR(ByVal a2DArray(,) As Integer) As Integer()

        Dim row As Integer, col As Integer
        Dim numrows As Integer = a2DArray.GetUpperBound(0) + 1
        Dim numcols As Integer = a2DArray.GetUpperBound(1) + 1
        Dim result(numcols * numrows - 1) As Integer

        For col = 0 To numcols - 1
            For row = 0 To numrows - 1
                result(col * numrows + row) = a2DArray(row, col)
            Next
        Next

        Return result

    End Function

    Shared Function Convert2DArrayTo1DArray_CR(ByVal a2DArray(,) As Long) As Long()

        Dim row As Integer, col As Integer
        Dim numrows As Integer = a2DArray.GetUpperBound(0) + 1
        Dim numcols As Integer = a2DArray.GetUpperBound(1) + 1
        Dim result(numcols * numrows - 1) As Long

        For col = 0 To numcols - 1
            For row = 0 To numrows - 1
                result(col * numrows + row) = a2DArray(row, col)
            Next
        Next

        Return result

    End Function

    Shared Function Convert2DArrayTo1DArray_CR(ByVal a2DArray(,) As Single) As Single()

        Dim row As Integer, col As Integer
        Dim numrows As Integer = a2DArray.GetUpperBound(0) + 1
        Dim numcols As Integer = a2DArray.GetUpperBound(1) + 1
        Dim result(numcols * numrows - 1) As Single

        For col = 0 To numcols - 1
            For row = 0 To numrows - 1
                result(col * numrows + row) = a2DArray(row, col)
            Next
        Next

        Return result

    End Function

    Shared Function Convert2DArrayTo1DArray_CR(ByVal a2DArray(,) As Double) As Double()

        Dim row As Integer, col As Integer
        Dim numrows As Integer = a2DArray.GetUpperBound(0) + 1
        Dim numcols As Integer = a2DArray.GetUpperBound(1) + 1
        Dim result(numcols * numrows - 1) As Double

        For col = 0 To numcols - 1
            For row = 0 To numrows - 1
                result(col * numrows + row) = a2DArray(row, col)
            Next
        Next

        Return result

    End Function

    Shared Function Convert1DArrayTo2DArray(ByVal a1DArray() As Byte, ByVal ahdr As gisTypes.BilHeader) As Byte(,)

        Dim row As Integer, col As Integer, result As Byte(,)

        ' The input is read row-major,
        ' ncols values per row, so a1DArray needs at least nrows * ncols elements.
        ReDim result(ahdr.ncols - 1, ahdr.nrows - 1)

        For row = 0 To ahdr.nrows - 1
            For col = 0 To ahdr.ncols - 1
                result(row, col) = a1DArray(row * ahdr.ncols + col)
            Next
        Next

        Return result
    End Function

    Shared Function Convert1DArrayTo2DArray(ByVal a1DArray() As Short, ByVal ahdr As gisTypes.BilHeader) As Short(,)

        Dim row As Integer, col As Integer, result As Short(,)

        ReDim result(ahdr.ncols - 1, ahdr.nrows - 1)

        For row = 0 To ahdr.nrows - 1
            For col = 0 To ahdr.ncols - 1
                result(row, col) = a1DArray(row * ahdr.ncols + col)
            Next
        Next

        Return result
    End Function

    Shared Function Convert1DArrayTo2DArray(ByVal a1DArray() As Integer, ByVal ahdr As gisTypes.BilHeader) As Integer(,)

        Dim row As Integer, col As Integer, result As Integer(,)

        ReDim result(ahdr.ncols - 1, ahdr.nrows - 1)

        For row = 0 To ahdr.nrows - 1
            For col = 0 To ahdr.ncols - 1
                result(row, col) = a1DArray(row * ahdr.ncols + col)
            Next
        Next

        Return result
    End Function

    Shared Function Convert1DArrayTo2DArray(ByVal a1DArray() As Single, ByVal ahdr As gisTypes.BilHeader) As Single(,)

        Dim row As Integer, col As Integer, result As Single(,)

        ReDim result(ahdr.ncols - 1, ahdr.nrows - 1)

        For row = 0 To ahdr.nrows - 1
            For col = 0 To ahdr.ncols - 1
                ' This overload stores each value at (col, row), matching the (ncols, nrows) shape
                ' allocated above.
                result(col, row) = a1DArray(row * ahdr.ncols + col)
            Next
        Next

        Return result
    End Function

    Shared Function getnumlines(ByVal afile As String) As Integer

        Dim x As Integer, aline As String, i As Integer

        ' FreeFile returns an unused VB file number. An empty file gives 0.
        x = FreeFile()
        FileOpen(x, afile, OpenMode.Input)
        Do While EOF(x) = False
            aline = LineInput(x)
            i = i + 1
        Loop
        FileClose(x)

        Return i

    End Function

    Shared Sub CopyAllSameRootFiles(ByVal fname As String, ByVal sourceDir As String, ByVal targetDir As String)

        'Finds all files in sourceDir that have same root as fname and copies them to targetDir

        Dim fname_root As String, aryFiles() As String, afile As String, i As Integer

        fname_root = Path.GetFileNameWithoutExtension(fname)

        ' The extension of fname is ignored; every file named root.* in sourceDir is matched.
        aryFiles = Directory.GetFiles(sourceDir, fname_root & ".*")

        For i = 0 To aryFiles.GetUpperBound(0)
            afile = aryFiles(i)
            ' targetDir must end with a path separator, because it is joined by plain
            ' concatenation. File.Copy throws if the target already exists.
            File.Copy(afile, targetDir & Path.GetFileName(afile))
        Next

    End Sub

    Shared Sub CopyAllSameRootFiles(ByVal fname As String, ByVal newFilenameRoot As String, ByVal sourceDir As String, ByVal targetDir As String)

        'Finds all files in sourceDir that have same root as fname and copies them to targetDir under the new root name

        Dim fname_root As String, aryFiles() As String, afile As String, i As Integer, ext As String, tf As String

        fname_root = Path.GetFileNameWithoutExtension(fname)

        aryFiles = Directory.GetFiles(sourceDir, fname_root & ".*")

        For i = 0 To aryFiles.GetUpperBound(0)
            afile = aryFiles(i)
            ext = Path.GetExtension(afile)
            tf = targetDir & newFilenameRoot & ext
            ' Any existing target is removed first, so this overload overwrites while the other
            ' one throws.
            If File.Exists(tf) Then File.Delete(tf)
            File.Copy(afile, tf)
        Next

    End Sub

    Shared Function FindMaxValueIn1dShortArray(ByRef aShortArray() As Short, numelements As Integer) As Short

        Dim foundmax As Short, i As Integer

        foundmax = -32768
        For i = 0 To numelements
            If aShortArray(i) > foundmax Then
                foundmax = aShortArray(i)
            End If
        Next

        Return foundmax

    End Function

    Shared Function RoundToSignificant(ByVal a_number As Double, ByVal NumSigDigits As Integer) As Double
        'Rounds a value based on number of significant digits
        Dim pwr As Integer, anum As Double

        ' Zero is returned unchanged; the scaling loops below would never end for it.
        If a_number <> 0 Then
            anum = Math.Abs(a_number)
            'if number is >= 10 then need to find right-most digit to round
            If Math.Abs(a_number) >= 10 Then
                ' For values of 10 or more, pwr counts the integer digits. Example: 1234.5 is
                ' divided by 10 three times to reach 1.2345, giving pwr 4.
                pwr = 1
                Do
                    anum = anum / 10
                    pwr = pwr + 1
                Loop Until anum < 10
            ElseIf Math.Abs(a_number) < 1 Then
                '  num is < 1 and positive need the pwr of the left-most digit
                pwr = 0
                Do
                    anum = anum * 10
                    pwr = pwr - 1
                Loop Until anum > 1
            ElseIf Math.Abs(a_number) >= 1 And Math.Abs(a_number) < 10 Then
                ' Values from 1 up to 10 have a single integer digit, so the scale is 10^1.
                pwr = 1
            End If
            ' Scales the value so its leading digit sits just right of the decimal point, rounds,
            ' then scales back. Example: 1234.5 with 3 digits gives pwr 4, 0.12345 rounds to
            ' 0.123, and the result is 1230. Math.Round uses round-half-to-even here.
            a_number = (Math.Round(a_number / (10 ^ pwr), NumSigDigits)) * 10 ^ pwr
        End If

        Return a_number

    End Function

    ''' <summary>
    ''' Rebuilds inparray as one delimited string and splits it into outarray. outarray is assigned
    ''' only when an opening symbol and then a closing symbol are both found; otherwise the caller's
    ''' array is left as it was.
    ''' </summary>
    Public Sub ParseArrayToEnsureCorrectEnclosureFormat(ByVal openingsymbol As String, ByVal closingsymbol As String, ByVal delimiter As String, ByRef inparray() As String, ByRef outarray() As String)

        'This subroutine ensures opening and closing symbols are separated from the rest of the array

        Dim hasclosingparenthesis As Boolean, hasopeningparenthesis As Boolean
        Dim irow As Integer, iclosingparenthesisrow As Integer, iopeningparenthesisrow As Integer, i As Integer
        Dim tmparray() As String, newarray As String
        Dim rowelement As String, ibracket As Integer

        hasclosingparenthesis = True : hasopeningparenthesis = True : i = 0

        newarray = ""
        irow = 0
        ' inparray must hold at least one element, because element 0 is read before any bounds
        ' check.
        rowelement = inparray(irow)
        Do While rowelement.IndexOf(openingsymbol) = -1
            newarray = newarray & rowelement & delimiter
            irow = irow + 1
            If irow > UBound(inparray) Then
                hasopeningparenthesis = False
                Exit Do
            End If
            rowelement = inparray(irow)
        Loop

        If hasopeningparenthesis = True Then
            iopeningparenthesisrow = irow
            rowelement = inparray(iopeningparenthesisrow)
            If Len(rowelement) = Len(openingsymbol) Then 'if delimited properly simply add it to the list
                newarray = newarray & rowelement & delimiter
            Else
                'set it up so as appears (,6,xnode,humainreceptor,substance,CO,)
                ibracket = rowelement.IndexOf(openingsymbol)
                tmparray = rowelement.Split()
                If ibracket = 1 Then 'first char of element is char
                    i = i + 2 'we are adding 1 element to the array and removing one
                    newarray = newarray & openingsymbol & delimiter & tmparray(UBound(tmparray)) & delimiter 'add the delimiter elements
                ElseIf ibracket = Len(rowelement) Then
                    i = i + 2
                    newarray = newarray & tmparray(LBound(tmparray)) & delimiter & openingsymbol & delimiter
                Else '((south,end)
                    i = i + 3
                    newarray = newarray & tmparray(LBound(tmparray)) & delimiter & openingsymbol & delimiter & tmparray(UBound(tmparray)) & delimiter
                End If

            End If

            irow = iopeningparenthesisrow + 1

            rowelement = inparray(irow)
            Do While rowelement.IndexOf(closingsymbol) = -1
                newarray = newarray & rowelement & delimiter
                irow = irow + 1
                If irow > UBound(inparray) Then
                    hasclosingparenthesis = False
                    Exit Do
                End If
                rowelement = inparray(irow)
            Loop

            If hasclosingparenthesis = True Then
                iclosingparenthesisrow = irow
                rowelement = inparray(iclosingparenthesisrow)

                If Len(rowelement) = Len(closingsymbol) Then 'if delimited properly simply add it to the list
                    newarray = newarray & rowelement & delimiter
                Else 'closing paraentheis is not delimited correctly
                    ibracket = rowelement.IndexOf(closingsymbol)
                    tmparray = rowelement.Split()
                    If ibracket = 1 Then 'first char of element is char
                        i = i + 2
                        newarray = newarray & closingsymbol & delimiter & tmparray(UBound(tmparray))
                    ElseIf ibracket = Len(rowelement) Then
                        i = i + 2
                        newarray = newarray & tmparray(LBound(tmparray)) & delimiter & closingsymbol
                    Else '((south,end)
                        i = i + 3
                        newarray = newarray & tmparray(LBound(tmparray)) & delimiter & closingsymbol & delimiter & tmparray(UBound(tmparray))
                    End If

                End If
                If iclosingparenthesisrow = UBound(inparray) Then 'if closing parentheis is last el in list the end of array
                    outarray = newarray.Split(delimiter)
                Else
                    newarray = newarray & delimiter
                    'last row had the final closing symbol the current row is the next row in original list
                    'resume filling in newarray
                    irow = iclosingparenthesisrow + 1
                    rowelement = inparray(irow)
                    Do While irow < UBound(inparray)
                        newarray = newarray & rowelement & delimiter
                        irow = irow + 1 : rowelement = inparray(irow)
                    Loop
                    ' The loop above always ends with irow at the last index, so the last element
                    ' is appended with a trailing delimiter and the split result ends in an empty
                    ' element.
                    If irow = UBound(inparray) Then newarray = newarray & rowelement & delimiter
                    outarray = newarray.Split(delimiter)
                End If


            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns True once an element equal to initiator is seen. initiator and openingsymbol are
    ''' compared with lowercased elements, so both must be given in lowercase.
    ''' </summary>
    Public Function GetEnclosedParamsArray(ByVal initiator As String, ByVal openingsymbol As String, ByVal closingsymbol As String, ByRef inparray() As String, ByRef paramnamesarray() As String, ByRef paramstargetindex() As Integer, ByRef outarray() As Double) As Boolean
        'Similar to GetParamsArray except enclosed within pre-specified boundaries separated into a string array
        'Parse commands in form: wind(option1,row1,row2,...,option2,row1,row2,...)
        'This subroutine is fed the name of the paramnamesarray element and returns false if couldn't find the intiator
        'example usage assume itscommand is a single long command line consisting of " " delimited string elements in an array e.g. = .FixLineArguments(line)
        'this will put the command with single spaces between all elements
        'bigmedmaxvelopts() = .GetEnclosedParamsArray("medbigmaxvelocities","(",")",itscommand(),paramnamesarray(),paramstargetindex(),bigmedmaxvelopts())
        'parameter values in between delimiters are same as invocation so elements of itscommand must be the delimiter content and has same case
        'paramname array are the keywords or lookup terms for the command line element the paramstargetindex() holds the index of outarray that parameter should load into
        'outarray() need to be preformateed to proper size so using paramstargetindex  outarray has enough elements to store all param values
        'General Example
        'itscommand()={bigmaxvelocities,(,west,south(1:2),east,north(3:4),north-east(5:33))
        'in code we have
        'paramnamesarray={"south","north","east","north-east"}
        'paramstargetindex(1)={0,1,4,5}
        'outarray(5)
        'outarray(0)=south so paramstargetindex(1)=0
        'outarray(1)=north so paramstargetindex(2)=1
        'outarray(4)=east so paramstargetindex(3)=4
        'outarray(5)=northwest so paramstargetindex(4)=5

        'in array
        'index		value
        '0		bigmedmaxvelocities
        '1		(
        '2		west
        '3		(source=a,isc=1.1)
        '4		(south
        '5		source=b
        '6		isc=2.1)
        '7		east
        '8		(source=c,isc=3.1)
        '9		North-east
        '10	(source=d
        '11	isc=4.1)
        '12	)

        Dim itmp As Integer, tmpstring As String, foundclosingdelimiter As Boolean
        GetEnclosedParamsArray = False
        foundclosingdelimiter = False
        For i = 0 To UBound(inparray)
            If LCase(inparray(i)) = initiator Then
                GetEnclosedParamsArray = True
                'at least one operation was specified
                If LCase(inparray(i + 1)) = openingsymbol Then 'if there is an openingsymbol in the array
                    itmp = i + 2 'start interpreting the 3rd element in array
                End If
                ' Scanning stops at the first element equal to closingsymbol. The final element of
                ' inparray is never scanned.
                For j = itmp To UBound(inparray) - 1 'parse the array max parameter is the number of elements in the array
                    tmpstring = inparray(j)
                    If tmpstring <> closingsymbol Then
                        ' paramnamesarray is searched from index 1, so element 0 is never matched.
                        ' The match is case-sensitive.
                        For k = 1 To UBound(paramnamesarray)
                            If inparray(j) = paramnamesarray(k) Then 'find which parameter we are dealing with
                                outarray(paramstargetindex(k)) = CDbl(tmpstring)
                            End If
                        Next
                    Else
                        foundclosingdelimiter = True : Exit For
                    End If
                Next 'end loop of parsing array
            End If
            If foundclosingdelimiter Then Exit For
        Next

    End Function

    ''' <summary>
    ''' String-result twin of the Double overload above, with the same lowercase and index-1 rules.
    ''' </summary>
    Public Function GetEnclosedParamsArray(ByVal initiator As String, ByVal openingsymbol As String, ByVal closingsymbol As String, ByRef inparray() As String, ByRef paramnamesarray() As String, ByRef paramstargetindex() As Integer, ByRef outarray() As String) As Boolean
        'Similar to GetParamsArray except enclosed within pre-specified boundaries separated into a string array
        'This subroutine is fed the name of the paramnamesarray element and returns false if couldn't find the intiator

        Dim itmp As Integer, tmpstring As String, foundclosingdelimiter As Boolean
        GetEnclosedParamsArray = False
        foundclosingdelimiter = False
        For i = 0 To UBound(inparray)
            If LCase(inparray(i)) = initiator Then
                GetEnclosedParamsArray = True
                'at least one operation was specified
                If LCase(inparray(i + 1)) = openingsymbol Then 'if there is an openingsymbol in the array
                    itmp = i + 2 'start interpreting the 3rd element in array
                End If
                For j = itmp To UBound(inparray) - 1 'parse the array max parameter is the number of elements in the array
                    tmpstring = inparray(j)
                    If tmpstring <> closingsymbol Then
                        For k = 1 To UBound(paramnamesarray)
                            If inparray(j) = paramnamesarray(k) Then 'find which parameter we are dealing with
                                outarray(paramstargetindex(k)) = tmpstring
                            End If
                        Next
                    Else
                        foundclosingdelimiter = True : Exit For
                    End If
                Next 'end loop of parsing array
            End If
            If foundclosingdelimiter Then Exit For
        Next

    End Function

    ''' <summary>
    ''' i is ByRef. When the value spans lines, i is left on the line that holds the closer, so the
    ''' caller resumes after it.
    ''' </summary>
    Shared Function FormatParametersFromPotentialMultipleLines(ByVal hdrlines() As String, ByRef i As Integer, ByVal opener As String, ByVal closer As String, ByVal idstring As String, ByVal PutCarriageReturns As Boolean) As String

        Dim ln As String, holder As String, ary() As String

        ' Only the first line is trimmed and lowercased, so idstring must be lowercase.
        ' Continuation lines keep their case.
        ln = hdrlines(i).Trim.ToLower

        ' If the line does not start with idstring the result is Nothing. If it does but has no
        ' opener, the result is an empty string.
        If ln.StartsWith(idstring) Then

            holder = ""
            ary = ln.Split(opener)
            If Not IsNothing(ary) AndAlso ary.Length > 1 Then
                holder = ary(1)
                If ary(1).Contains(closer) Then
                    ' Only opener characters are removed; the closer stays in the returned text.
                    ' Example: params(a,b) returns a,b).
                    holder = ary(1).Trim.Replace(opener, "")
                Else 'get the next line until we hit the closing symbol
                    Do
                        ' With PutCarriageReturns set, each continuation line starts on a new line
                        ' in the result.
                        If PutCarriageReturns Then holder = holder & vbCrLf
                        i = i + 1
                        If hdrlines(i).Contains(closer) Then
                            holder = holder & hdrlines(i).Trim.Replace(opener, "")
                        Else
                            holder = holder & hdrlines(i).Trim
                        End If
                    Loop Until hdrlines(i).Contains(closer)
                End If
            End If
        End If

        Return holder

    End Function

    ''' <summary>
    ''' Every element except the last is tried as a lowercased name, with the element after it as
    ''' its value. paramnamesarray entries must therefore be lowercase, and index 0 is ignored. A
    ''' later repeat overwrites an earlier one.
    ''' </summary>
    Public Sub GetParamsArray(ByRef inparray() As String, ByRef paramnamesarray() As String, ByRef paramstargetindex() As Integer, ByRef outarray() As String)

        Dim command As String, value As String

        For i = LBound(inparray) To UBound(inparray) - 1
            command = LCase(inparray(i))
            'if not one of the recognized params then do nothing
            value = inparray(i + 1) 'if in the list values follow it

            'now need to determine which parameter we are working on
            For j = 1 To UBound(paramnamesarray)
                If paramnamesarray(j) = command Then
                    outarray(paramstargetindex(j)) = value
                End If
            Next
        Next

    End Sub

    Public Function QuoteSpacedString(ByVal astring As String) As String

        ' Only a space triggers quoting; tabs and other whitespace do not.
        If astring.IndexOf(" ") = -1 Then 'no spaces in the value then can put it in the array as is
            Return astring
        Else
            Return ControlChars.Quote & astring & ControlChars.Quote
        End If

    End Function

    Shared Function LoadListFileToArray(ByVal alistfile As String) As String(,)
        'Load a 2 col listfile to an array

        Dim aString As String, lstfstream As FileStream, lstrstream As StreamReader, lnholds() As String, i As Integer
        Dim rtnholds(,) As String

        aString = GetRegionListSeparator()
        ' FileMode.Open requires the file to exist. Each line must have at least two fields split
        ' by the culture list separator.
        lstfstream = New FileStream(alistfile, FileMode.Open) 'open the linkage file
        lstrstream = New StreamReader(lstfstream) 'init a new stream
        ReDim rtnholds(2, 0)
        i = 0

        Do Until lstrstream.EndOfStream
            i = i + 1
            lnholds = lstrstream.ReadLine.Split(aString)
            ReDim Preserve rtnholds(2, i - 1)
            ' Row 1 holds the first field and row 2 the second; row 0 is never written. The column
            ' index is the line number minus 1.
            rtnholds(1, i - 1) = lnholds(0)
            rtnholds(2, i - 1) = lnholds(1)
        Loop

        lstrstream.Close()
        Return rtnholds

    End Function
    ''' <summary>
    ''' Reads lines of the form name value, with an optional quoted value, and fills
    ''' ParamValuesArray at the position of each matching name in ParamNamesArray.
    ''' </summary>
    Sub GetParamsFromListFile(ByVal filename As String, ByRef ParamNamesArray() As String, ByRef ParamValuesArray() As String)
        'filename is the file that has parameter values for input
        'paramnamarray() is variable where we will load to store all parameter names found in the file
        'ParamValuesArray() is variable where we will load to store all parameter values found in the file
        Dim ListFileNum As Integer, linetext As String, aryholder() As String
        Dim lctr As Integer, curfilename As String, tmpcurindx As Integer
        ListFileNum = FreeFile()

        ' When the file does not exist, both arrays are left exactly as the caller passed them.
        If IO.File.Exists(filename) Then

            FileOpen(ListFileNum, filename, OpenMode.Input)

            Do While EOF(ListFileNum) = False
                linetext = LineInput(ListFileNum)
                tmpcurindx = linetext.IndexOf(ControlChars.Quote)
                aryholder = linetext.Split(" "c)
                'This part of code reads options.list file the parameters are passed in first line in quote
                'tells me a filename has been passed the filename is parameter in last column of the linetext string
                'am assuming filename has no spaces so if string has quoation symbol this means a filename was passed
                'tricky part is tyring to parse the string for the filename
                If Not (tmpcurindx = -1) And Not (tmpcurindx = Len(linetext)) Then 'if there is a quoation in the options list file I expect double quotation symbol
                    curfilename = ""
                    ' IndexOf is 0-based and Mid is 1-based, so tmpcurindx + 2 is the first
                    ' character after the opening quote. Example: for infile "c:\my data\a.txt"
                    ' the quote is at index 7 and reading starts with c at position 9.
                    For lctr = tmpcurindx + 2 To Len(linetext)
                        If Mid(linetext, lctr, 1) = ControlChars.Quote Then
                            Exit For
                        End If
                        curfilename &= Mid(linetext, lctr, 1)
                    Next
                    'now have filename as second arrayholder enclosed in quoation
                    aryholder(1) = curfilename 'just put filename as second element of aryholder
                End If

                ' Names are matched case-sensitively against the first token, starting at index 0.
                ' A name that repeats in the file keeps its last value.
                For i As Integer = 0 To UBound(ParamNamesArray)
                    If (aryholder(0) = ParamNamesArray(i)) Then 'find which element of the paramnames w
                        'should match with it...is a better way to do this as text file doe not have to be in order
                        ParamValuesArray(i) = aryholder(1)
                    End If
                Next

            Loop
        End If
    End Sub
    Public Shared Function GetDataTypeInStringArray_CR(ByVal astringarr(,) As String, ByVal ColIdx As Integer) As Integer

        Dim anoerror As Boolean = False, isinteger As Boolean = True, holdsingle As Boolean = False
        Dim i As Integer, aninteger As Double

        ' In the _CR form ColIdx selects the first dimension and rows run along the second; the
        ' _RC form below is the reverse.
        For i = 0 To astringarr.GetUpperBound(1)
            ' Empty cells are skipped, so a column that is entirely empty reports integer.
            If astringarr(ColIdx, i) <> "" Then
                Try
                    aninteger = CDbl(astringarr(ColIdx, i))
                    If aninteger - Int(aninteger) <> 0 Then isinteger = False
                Catch ex As Exception
                    ' One value that CDbl cannot convert makes the whole column text. CDbl follows
                    ' the current culture.
                    anoerror = True : Exit For
                End Try
            End If
        Next

        If Not anoerror And Not isinteger Then holdsingle = True

        If anoerror Then
            Return SupportedInFieldDataTypes.db_Text
        ElseIf holdsingle Then
            Return SupportedInFieldDataTypes.db_single
        ElseIf isinteger Then
            Return SupportedInFieldDataTypes.db_integer
        End If

    End Function

    Public Shared Function GetDataTypeInStringArray_RC(ByVal astringarr(,) As String, ByVal ColIdx As Integer) As Integer

        Dim anoerror As Boolean = False, isinteger As Boolean = True, holdsingle As Boolean = False
        Dim i As Integer, aninteger As Double

        For i = 0 To astringarr.GetUpperBound(0)
            If astringarr(i, ColIdx) <> "" Then
                Try
                    aninteger = CDbl(astringarr(i, ColIdx))
                    If aninteger - Int(aninteger) <> 0 Then isinteger = False
                Catch ex As Exception
                    anoerror = True : Exit For
                End Try
            End If
        Next

        If Not anoerror And Not isinteger Then holdsingle = True

        If anoerror Then
            Return SupportedInFieldDataTypes.db_Text
        ElseIf holdsingle Then
            Return SupportedInFieldDataTypes.db_single
        ElseIf isinteger Then
            Return SupportedInFieldDataTypes.db_integer
        End If

    End Function

    ''' <summary>
    ''' Same scanning rules as the String overload. CDbl follows the current culture and throws on
    ''' text that is not numeric.
    ''' </summary>
    Public Sub GetParamsArray(ByRef inparray() As String, ByRef paramnamesarray() As String, ByRef paramstargetindex() As Integer, ByRef outarray() As Double)

        'Given an inparray where elements are in form commandname1,value,...commandnameX,value()
        'and paramname() is a string array of parameters of interest
        'and paramstargetindex() is an integer array of where in outarray to locate the parameter values
        'parse the inparray to find the values of interest and put them in the outarray based on paramstargetindex


        'in array
        'index		value
        '0		NominalGasReleaseRate
        '1		13000
        '2		Latitude
        '3		32.42
        '4		Longitude
        '5		111111.4

        'local parameter
        'paramnames={"Latitude","Longitude"}
        'paramstargetindex={0,1}
        'out array
        '0		32.42
        '1		111111.4



        Dim command As String, value As String

        For i = LBound(inparray) To UBound(inparray) - 1
            command = LCase(inparray(i))
            'if not one of the recognized params then do nothing
            value = inparray(i + 1) 'if in the list values follow it

            'now need to determine which parameter we are working on
            For j = 1 To UBound(paramnamesarray)
                If paramnamesarray(j) = command Then
                    outarray(paramstargetindex(j)) = CDbl(value)
                End If
            Next

        Next


    End Sub


    Shared Function CalcNumColsFromMinMaxLongitude(ByVal maxlongitude As Double, ByVal minlongitude As Double, ByVal pixellongitude As Double) As Integer

        Dim decipart As Double, atmp As Double
        'for ll2colrow function calculate the number of columns to make sure grid is never -180 or 180
        atmp = 1.0 + (maxlongitude - minlongitude) / pixellongitude
        decipart = Math.Ceiling(atmp) - atmp
        ' CInt rounds exact halves to the even number, so 2.5 would become 2. An exact half is
        ' therefore forced upward instead. Example: a range of 10 with a pixel of 4 gives 3.5,
        ' returned as 4.
        If decipart <> 0.5 Then
            Return CInt(atmp)
        Else
            Return CInt(Int(atmp) + 1)
        End If

    End Function

    Shared Function CalcNumRowsFromMinMaxLatitude(ByVal maxlatitude As Double, ByVal minlatitude As Double, ByVal pixellatitude As Double) As Integer

        Dim decipart As Double, atmp As Double

        'for ll2colrow function calculate the number of columns to make sure grid is never North or South Pole
        atmp = 1.0 + (maxlatitude - minlatitude) / pixellatitude
        decipart = Math.Ceiling(atmp) - atmp
        If decipart <> 0.5 Then
            Return CInt(atmp)
        Else
            Return CInt(Int(atmp) + 1)
        End If

    End Function

    Public Function ParseArrayForParam(ByVal aParam As String, ByVal inparray() As String) As String

        'Purpose:   Gets the variable value associated with the variable name in this shapefile header
        'Parameters: aParam - variable name you want to find in the header
        'Returns: If found, returns variable value;
        'If not found returns Nothing

        Dim i As Integer, itmp As String
        Dim hasfoundparam As Boolean = False

        ' The loop does not stop at a match, so the value after the last occurrence wins. The
        ' match is case-sensitive, and the last element is never taken as a name.
        For i = LBound(inparray) To UBound(inparray) - 1
            If inparray(i) = aParam Then
                hasfoundparam = True
                itmp = inparray(i + 1)
            End If
        Next

        If hasfoundparam Then
            Return itmp
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' The bytes are reversed unconditionally, whatever the machine order is, so applying this
    ''' twice restores the input. Example: 1 becomes 16777216.
    ''' </summary>
    Public Function Big2LitlEndian(ByVal aBigEndian As Integer) As Integer
        '  Returns: little endian value.

        Dim num As Integer = aBigEndian
        ' Conver to bytes
        Dim numonsreversed As Byte() = BitConverter.GetBytes(num)
        ' reverse the order of the bytes (assuming a little-endian machine), this gives the network order - big endian.
        Array.Reverse(numonsreversed)
        ' Convert to int
        Dim numnets As Integer = BitConverter.ToInt32(numonsreversed, 0)

        Return numnets

    End Function

    Public Function Big2LitlEndian(ByVal aBigEndian As Short) As Short

        Dim num As Short = aBigEndian
        ' Conver to bytes
        Dim numonsreversed As Byte() = BitConverter.GetBytes(num)
        ' reverse the order of the bytes (assuming a little-endian machine), this gives the network order - big endian.
        Array.Reverse(numonsreversed)
        ' Convert to int
        Dim numnets As Short = BitConverter.ToInt16(numonsreversed, 0)

        Return numnets

    End Function

    Public Function Big2LitlEndian(ByVal aBigEndian As UShort) As UShort

        Dim num As UShort = aBigEndian
        ' Conver to bytes
        Dim numonsreversed As Byte() = BitConverter.GetBytes(num)
        ' reverse the order of the bytes (assuming a little-endian machine), this gives the network order - big endian.
        Array.Reverse(numonsreversed)
        ' Convert to unsigned short
        Dim numnets As UShort = BitConverter.ToUInt16(numonsreversed, 0)

        Return numnets

    End Function

    Public Function Big2LitlEndian(ByVal aBigEndian As UInteger) As UInteger

        Dim num As UInteger = aBigEndian
        ' Conver to bytes
        Dim numonsreversed As Byte() = BitConverter.GetBytes(num)
        ' reverse the order of the bytes (assuming a little-endian machine), this gives the network order - big endian.
        Array.Reverse(numonsreversed)
        ' Convert to unsigned int
        Dim numnets As UInteger = BitConverter.ToUInt32(numonsreversed, 0)

        Return numnets

    End Function

    Public Function Big2LitlEndian(ByVal aBigEndian As ULong) As ULong

        Dim num As ULong = aBigEndian
        ' Conver to bytes
        Dim numonsreversed As Byte() = BitConverter.GetBytes(num)
        ' reverse the order of the bytes (assuming a little-endian machine), this gives the network order - big endian.
        Array.Reverse(numonsreversed)
        ' Convert to unsigned long
        Dim numnets As ULong = BitConverter.ToUInt64(numonsreversed, 0)

        Return numnets

    End Function

    Public Function Big2LitlEndian(ByVal aBigEndian As Long) As Long

        Dim num As Long = aBigEndian
        ' Conver to bytes
        Dim numonsreversed As Byte() = BitConverter.GetBytes(num)
        ' reverse the order of the bytes (assuming a little-endian machine), this gives the network order - big endian.
        Array.Reverse(numonsreversed)
        ' Convert to int
        Dim numnets As Long = BitConverter.ToInt64(numonsreversed, 0)

        Return numnets

    End Function

    Public Function Big2LitlEndian(ByVal aBigEndian As Double) As Double

        Dim num As Double = aBigEndian
        ' Convert to bytes
        Dim numonsreversed As Byte() = BitConverter.GetBytes(num)
        ' reverse the order of the bytes (assuming a little-endian machine), this gives the network order - big endian.
        Array.Reverse(numonsreversed)
        ' Convert to double
        Dim numnets As Double = BitConverter.ToDouble(numonsreversed, 0)

        Return numnets

    End Function

    Public Function Big2LitlEndian(ByVal aBigEndian As Single) As Single

        Dim num As Single = aBigEndian
        ' Convert to bytes
        Dim numonsreversed As Byte() = BitConverter.GetBytes(num)
        ' reverse the order of the bytes (assuming a little-endian machine), this gives the network order - big endian.
        Array.Reverse(numonsreversed)
        ' Convert to single
        Dim numnets As Single = BitConverter.ToSingle(numonsreversed, 0)

        Return numnets

    End Function


    ''' <summary>
    ''' Same unconditional reversal as Big2LitlEndian. Example: a Short 1 becomes 256.
    ''' </summary>
    Public Function ReverseEndian(ByVal anEndian As Integer) As Integer

        Dim num As Integer = anEndian
        ' Conver to bytes
        Dim numonsreversed As Byte() = BitConverter.GetBytes(num)
        ' reverse the order of the bytes (assuming a little-endian machine), this gives the network order - big endian.
        Array.Reverse(numonsreversed)
        ' Convert to int
        Dim numnets As Integer = BitConverter.ToInt32(numonsreversed, 0)

        Return numnets

    End Function

    Public Function ReverseEndian(ByVal anEndian As Short) As Short

        Dim num As Short = anEndian
        ' Conver to bytes
        Dim numonsreversed As Byte() = BitConverter.GetBytes(num)
        ' reverse the order of the bytes (assuming a little-endian machine), this gives the network order - big endian.
        Array.Reverse(numonsreversed)
        ' Convert to int
        Dim numnets As Short = BitConverter.ToInt16(numonsreversed, 0)

        Return numnets

    End Function
    Public Function ReverseEndian(ByVal anEndian As Long) As Long

        Dim num As Long = anEndian
        ' Conver to bytes
        Dim numonsreversed As Byte() = BitConverter.GetBytes(num)
        ' reverse the order of the bytes (assuming a little-endian machine), this gives the network order - big endian.
        Array.Reverse(numonsreversed)
        ' Convert to int
        Dim numnets As Long = BitConverter.ToInt64(numonsreversed, 0)

        Return numnets

    End Function

    Public Function ReverseEndian(ByVal anEndian As Double) As Double

        Dim num As Double = anEndian
        ' Conver to bytes
        Dim numonsreversed As Byte() = BitConverter.GetBytes(num)
        ' reverse the order of the bytes (assuming a little-endian machine), this gives the network order - big endian.
        Array.Reverse(numonsreversed)
        ' Convert to double
        Dim numnets As Double = BitConverter.ToDouble(numonsreversed, 0)

        Return numnets

    End Function

    Public Function ReverseEndian(ByVal anEndian As Single) As Single

        Dim num As Single = anEndian
        ' Conver to bytes
        Dim numonsreversed As Byte() = BitConverter.GetBytes(num)
        ' reverse the order of the bytes (assuming a little-endian machine), this gives the network order - big endian.
        Array.Reverse(numonsreversed)
        ' Convert to single
        Dim numnets As Single = BitConverter.ToSingle(numonsreversed, 0)

        Return numnets

    End Function

    Shared Function justify2digitstr(ByVal adigit As Integer) As String


        ' A negative input returns this message text instead of throwing, so callers must not
        ' treat the result as digits blindly.
        If adigit < 0 Then
            Return "negative digit won't work"
        ElseIf adigit < 10 Then
            Return "0" & adigit
        Else
            ' Values with more digits than the width are returned in full, not truncated. Example:
            ' 123 gives "123".
            Return adigit
        End If

    End Function

    Shared Function justify3digitstr(ByVal adigit As Integer) As String

        If adigit < 0 Then
            Return "negative digit won't work"
        ElseIf adigit < 10 Then
            ' Example: 7 gives "007" and 42 gives "042".
            Return "00" & adigit
        ElseIf adigit < 100 Then
            Return "0" & adigit
        Else
            Return adigit
        End If

    End Function

    Public Sub ByteToBits(ByVal abyte As Byte, ByRef bit_arr() As Byte)
        Dim i As Integer, dbl_byte As Double, bin_byte As Byte

        bin_byte = abyte
        ' A fractional half means the lowest bit is set.
        dbl_byte = bin_byte / 2
        If dbl_byte - Int(dbl_byte) <> 0 Then
            dbl_byte = 1 '(just in case sent to here sth >1
        Else
            dbl_byte = 0
        End If
        ' Fills bit_arr least significant bit first, so bit_arr must hold at least 8 elements.
        ' Example: 6 gives 0,1,1,0,0,0,0,0.
        For i = 0 To 7
            bit_arr(i) = dbl_byte
            bin_byte = Int(bin_byte / 2)
            dbl_byte = bin_byte / 2
            If dbl_byte - Int(dbl_byte) <> 0 Then
                dbl_byte = 1 '(just in case sent to here sth >1
            Else
                dbl_byte = 0
            End If
        Next

    End Sub

    Public Function FixLineArguments(ByVal aholder As String) As String()
        'Expects only one quoationstring symbol in each line

        Dim qarryholder(,) As Integer, tmpaholder As String
        Dim quarrys() As String
        Dim itmp2 As Integer, aryholder As String()

        'fix lines that have " " in them around file names with spaces
        'must be a lowercase line already stripped of commenst etc
        'so we can index a single variable and not think of possibility of various "

        'if contains a quote character assume it is a file name with spaces and replace the quoted text with a placeholder
        tmpaholder = aholder
        ' ErrorMessage is reset here, so it only holds errors from this call and from the instance
        ' methods called after it.
        ErrorMessage = ""

        Dim j As Integer
        Dim i As Integer = 0
        ' Each quoted span is cut out and replaced by a numbered placeholder so its spaces survive
        ' the split below; the quotes themselves are dropped. Example: run "my file.txt" x gives
        ' {"run", "my file.txt", "x"}.
        Do While aholder.Contains(ControlChars.Quote) = True
            i = i + 1
            ReDim Preserve qarryholder(2, i)
            ReDim Preserve quarrys(i)
            'find the index location of the first " symbol on the line
            qarryholder(1, i) = aholder.IndexOf(ControlChars.Quote)
            'remove that character from the line since we already have the index 
            aholder = aholder.Remove(qarryholder(1, i), 1)
            'now find the index of the second occurence of this character
            qarryholder(2, i) = aholder.IndexOf(ControlChars.Quote)
            ' A quote with no partner stops the whole line: ErrorMessage is filled in and Nothing
            ' is returned, so callers must test for Nothing before using the result.
            If qarryholder(2, i) = -1 Then
                ErrorMessage = ErrorMessage & "The command " & tmpaholder & "has an error. Cannot complete processing command." & vbNewLine
                Return Nothing
            Else
                aholder = aholder.Remove(qarryholder(2, i), 1)
                quarrys(i) = aholder.Substring(qarryholder(1, i), (qarryholder(2, i) - qarryholder(1, i)))
                aholder = aholder.Remove(qarryholder(1, i), quarrys(i).Length).Insert(qarryholder(1, i), "CodeQuotationStringReplacement15521_" & i & "_")
            End If
        Loop

        'We also know that more than one space between two parameter names and value is not accepted as delimiter
        'make sure only one space inbetween elements
        Do While aholder.Contains("  ")
            aholder = aholder.Replace("  ", " ")
        Loop

        aryholder = aholder.Trim.Split(Chr(32))
        'once the line is parsed we must l=again put the qtxtstr back in the array
        If i > 0 Then
            ' Each placeholder is swapped back for its original text wherever it stands, in the
            ' order the quotes were found.
            For j = 1 To i
                For itmp2 = 0 To aryholder.GetUpperBound(0)
                    aryholder(itmp2) = aryholder(itmp2).Replace("CodeQuotationStringReplacement15521_" & j & "_", quarrys(j))
                Next
            Next
        End If

        Return aryholder

    End Function

    Public Function IsCorrectNumParams(ByVal parentparamname As String, ByVal mainparamname As String, ByVal theArray As String(), ByVal minnumparams As Integer, ByVal maxnumparams As Integer) As Boolean

        Dim mainindx As Integer

        mainindx = Array.IndexOf(theArray, mainparamname)
        ' Not found (-1) and index 0 both fall through and return False without adding a message.
        If mainindx > 0 Then '0 would be bad since the parent function is supposed to be first element (with index 0)
            ' The number of parameters is the count of elements after mainparamname up to the end
            ' of the array. Example: for {cmd, opt, a, b} with opt there are 2.
            If theArray.GetUpperBound(0) > mainindx + maxnumparams Then
                ErrorMessage &= parentparamname & " Error" & vbNewLine
                ErrorMessage &= "Too many parameters after '" & mainparamname & "'" & vbNewLine
                Return False
            ElseIf theArray.GetUpperBound(0) < mainindx + minnumparams Then
                ErrorMessage &= parentparamname & " Error" & vbNewLine
                ErrorMessage &= "Not enough parameters after '" & mainparamname & "'" & vbNewLine
                Return False
            Else
                Return True
            End If
        End If

    End Function

    Public Function GetParamValue(ByVal mainparamname As String, ByVal theArray As String(), ByVal parentparam As String) As String

        Dim mainindx As Integer

        mainindx = Array.IndexOf(theArray, mainparamname)
        ' Absent names return Nothing silently. Only a name that sits in the last position adds an
        ' error message.
        If mainindx >= 0 Then
            If theArray.GetUpperBound(0) >= mainindx + 1 Then
                Return theArray(mainindx + 1)
            Else
                ErrorMessage &= parentparam & " Error" & vbNewLine
                ErrorMessage &= "Too few parameters have been specified for the " & mainparamname & " option." & vbNewLine
                Return Nothing
            End If
        Else
            Return Nothing
        End If

    End Function

    Public Function GetParamValue_CaseInsensitive(ByVal mainparamname As String, ByVal theArray As String(), ByVal parentparam As String) As String

        Dim mainindx As Integer, iloc As Integer
        ' A lowercased copy is searched, but the value is returned from the original array, so its
        ' case is kept.
        Dim holdarray(theArray.GetUpperBound(0)) As String

        For i = 0 To theArray.GetUpperBound(0)
            holdarray(i) = theArray(i).ToLower
        Next

        mainindx = Array.IndexOf(holdarray, mainparamname.ToLower)
        If mainindx >= 0 Then
            iloc = Array.IndexOf(holdarray, mainparamname.ToLower)
            If theArray.GetUpperBound(0) >= iloc + 1 Then
                Return theArray(iloc + 1)
            Else
                ErrorMessage &= parentparam & " Error" & vbNewLine
                ErrorMessage &= "Too few parameters have been specified for the " & mainparamname & " option." & vbNewLine
                Return Nothing
            End If
        Else
            Return Nothing
        End If

    End Function

    Public Function GetParamValueFromFile(ByVal aFile As String, ByVal aParamName As String) As String
        'Reads the file line by line and returns the value that follows aParamName on the first line that has it
        Dim alinestream As FileStream, alinereader As StreamReader, aline As String, aryline() As String
        Dim paramval As String

        ' Returns "" when no line yields a non-empty value. The first matching line wins.
        GetParamValueFromFile = ""

        alinestream = New FileStream(aFile, FileMode.Open, FileAccess.Read, FileShare.Read)
        alinereader = New StreamReader(alinestream)

        Do While alinereader.EndOfStream = False
            aline = alinereader.ReadLine
            aryline = FixLineArguments(aline)
            paramval = GetParamValue_CaseInsensitive(aParamName, aryline, "")

            If paramval <> "" Then
                GetParamValueFromFile = paramval
                Exit Do
            End If

        Loop

        alinereader.Close()

    End Function

    Public Function IsValidDirectory(ByVal testoutputfile As String) As Boolean

        Dim anoutfile As String
        'This function tests if a string passed (e.g. as a command line parameter) as an output folder is valid
        'It returns True or False.

        anoutfile = testoutputfile

        ' In VB an empty string equals vbNullString, so both empty and Nothing fall through and
        ' return False.
        If Not anoutfile = vbNullString Then
            'if a filename is specified check to see if
            If Not anoutfile.EndsWith("\") Then anoutfile = anoutfile & "\"
            'the existence of the folder
            If System.IO.Directory.Exists(anoutfile) Then
                Return True
            Else
                'if output folder does not exist we assume user wants to create the
                'folder to store the output file in
                Try
                    ' Returning True may have created the folder as a side effect.
                    System.IO.Directory.CreateDirectory(anoutfile)
                    Return True
                Catch ex As Exception
                    Return False
                End Try
            End If
        End If

    End Function
    Public Function IsValidOutputFile(ByVal testoutputfile As String) As Boolean

        Dim ansitefile As String

        'This function tests if a string passed (e.g. as a command line parameter is a valid output file

        ansitefile = testoutputfile
        If Not ansitefile = vbNullString Then
            'if a filename is specified check to see if
            If System.IO.File.Exists(ansitefile) Then
                Return True
            ElseIf Not System.IO.File.Exists(ansitefile) Then
                'the file does not exist, check the folder
                Dim holddir As String = System.IO.Path.GetDirectoryName(ansitefile)
                ' True means the file or its folder exists; a missing folder is created as a side
                ' effect.
                If System.IO.Directory.Exists(holddir) Then Return True
                'if the output folder doesn't exist we create it
                Try
                    System.IO.Directory.CreateDirectory(holddir)
                    Return True
                Catch ex As Exception
                    Return False
                End Try
            End If
        End If

    End Function

    Public Function xy2ll(ByVal xy As gisTypes.MapIntPoint, ByVal UL As gisTypes.MapPoint, ByVal pixel_xdim_ydim As gisTypes.MapPoint) As gisTypes.MapPoint
        'Given a (MapIntPoint) grid row and column and a MapPoint grid (UL) upper left coordinates
        'find the Latitude / Longitude (numeric non-discrete location of grid coordinate)
        With xy2ll
            ' Row y grows downward from UL, so latitude decreases as it grows. Example: UL (10,
            ' 50), pixel (0.5, 0.25) and x 4, y 2 give X 12, Y 49.5.
            .Y = UL.Y - (xy.y * pixel_xdim_ydim.Y)
            .X = UL.X + (xy.x * pixel_xdim_ydim.X)
            'really Y is latitude and X is longitude
        End With
    End Function
    Public Function ll2xy(ByVal ll As gisTypes.MapPoint, ByVal UL As gisTypes.MapPoint, ByVal pixel_xdim_ydim As gisTypes.MapPoint) As gisTypes.MapIntPoint
        'Given a (MapPoint) Latitude (ll.Y) and Longitude (ll.x) find the Grid row and column coordinates (IntMapPoint)
        'relative to the user specified upper leftcoordinates of the grid (MapPoint)
        With ll2xy
            ' CInt rounds to the nearest node, not down, so a point is assigned to the closest
            ' grid coordinate. Example: (50 - 49.4) / 0.25 = 2.4 gives 2.
            .y = CInt((UL.Y - ll.Y) / pixel_xdim_ydim.Y)
            .x = CInt((ll.X - UL.X) / pixel_xdim_ydim.X)
        End With
    End Function

    Shared Function IsaNumber(ByVal astring As String) As Boolean
        'Purpose:   Verifies if the string sent is a number
        'Returns True if the string is a number False otherwise
        'look at string character-by-character
        Dim i As Integer, tmpacsii As Integer
        IsaNumber = True
        For i = 1 To Len(astring)
            tmpacsii = Asc(Mid(astring, i))
            ' Only codes 45 to 57 pass, which are '-', '.', '/' and the digits. A '+', an
            ' exponent, a comma decimal or a space all give False, and an empty string gives True.
            If tmpacsii < 45 Or tmpacsii > 57 Then
                IsaNumber = False 'first non-numeric character makes it false
                Exit Function
            End If
        Next
    End Function

    Shared Function IsAnInteger(ByVal aNumber As Decimal) As Boolean

        Dim aninteger As Decimal
        ' Decimal is used so the fractional test is exact.
        aninteger = Math.Truncate(aNumber)
        If (Decimal.Subtract(aNumber, aninteger) = 0) Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Reads the grid into memory and returns the most frequent whole-number value that passes the
    ''' filters below, taken as the no-data value. Returns 0 when no cell qualifies.
    ''' </summary>
    Shared Function EstimateMissingValueFromCSV(ByVal csvfile As String, Optional ByVal MissingValIsNegative As Boolean = True, Optional ByVal FirstDataRow As Integer = 2, Optional ByVal delimiter As String = "", Optional ByVal ExcludeZeroFromSearch As Boolean = True) As Integer
        'csvfile can be a matrix of values of form row,col with col values = rowindexes from firstrow 0 to up
        'looks for all values with same integer value as ncols is assumed to be a straigh line, so integer values are max repeated
        'excludes any negative values how many times that value is repeated
        Dim alinestream As FileStream, alinereader As StreamReader, splitline() As String, j As Integer, numlines As Integer
        Dim adblarray(,) As Double, i As Integer, numcols As Integer
        Dim goodstuff As Boolean, aryofint() As Integer, ctr As Integer, themode As Integer
        Dim regionsep As String = GetRegionListSeparator()
        'if user specifies file but doesn't declare what delimiter used then need to assume one
        If delimiter = "" Then delimiter = regionsep

        alinestream = New FileStream(csvfile, FileMode.Open, FileAccess.Read, FileShare.Read)
        alinereader = New StreamReader(alinestream)

        Do While alinereader.EndOfStream = False
            splitline = alinereader.ReadLine.Split(delimiter)
            If numlines = 0 Then
                'get the elem of the first row as all these numbers shoudl be the same for the No Data Vlaue
                numcols = splitline.GetUpperBound(0)
            End If
            ' The counter is bumped before the row is stored, so data rows land at index 1 and up.
            ' Index 0 of the second dimension stays zero, and so does any cell that is empty or
            ' fails IsaNumber.
            numlines = numlines + 1
            'read from the bottom and forget about rows where data starts in middle
            'normally when sort rows by estimation of Pollutant distance these numbers should be all identical
            'except for a chunk of -2147483648 at the end which is the a cell not covered by the search radii
            ReDim Preserve adblarray(numcols, numlines)
            For i = 0 To numcols
                If splitline(i) <> "" Then
                    If IsaNumber(splitline(i)) Then
                        adblarray(i, numlines) = CDbl(splitline(i))
                    End If
                End If
            Next
        Loop

        alinereader.Close()

        For i = 0 To adblarray.GetUpperBound(0)
            For j = 0 To adblarray.GetUpperBound(1)
                goodstuff = True
                ' Zeros are dropped by default. This also drops the unused row 0 and any
                ' unreadable cells, which are all left at zero.
                If ExcludeZeroFromSearch And adblarray(i, j) = 0 Then goodstuff = False
                If MissingValIsNegative And adblarray(i, j) > 0 Then goodstuff = False 'going down from 0 any skinny straigh line will not appear before the solid square area
                If IsAnInteger(CDec(adblarray(i, j))) = False Then goodstuff = False
                ' Only values whose magnitude is at most Int32.MaxValue are kept, so the Integer
                ' assignment below cannot overflow. -2147483648 has magnitude 2147483648 and is
                ' therefore dropped as well.
                If Math.Abs(adblarray(i, j)) > Int32.MaxValue Then goodstuff = False

                If goodstuff Then
                    ReDim Preserve aryofint(ctr)
                    aryofint(ctr) = adblarray(i, j)
                    ctr = ctr + 1
                End If
            Next
        Next


        ' aryofint stays Nothing when no cell qualified; in that case the mode is skipped and 0 is
        ' returned.
        If Not IsNothing(aryofint) Then
            themode = ImageGlobalStatistics.Mode(aryofint, 31948)
        End If

        Return themode

    End Function


End Class
