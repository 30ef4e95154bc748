Imports System.IO
Imports gisfunctions.gisTypes
Imports VB = Microsoft.VisualBasic

Partial Public Class MapIO

    ''' <summary>
    ''' Reads a raster's keyword/value header file and fills a BilHeader from it. The header path
    ''' comes from replacing the last three characters of the raster path with "hdr", so
    ''' "c:\data\dem.bil" becomes "c:\data\dem.hdr". Each line is reduced to single spaces and
    ''' split, so token 0 is the keyword, matched case-insensitively, and token 1 is its value.
    ''' Lines with unknown keywords are ignored. Returns Nothing when the header is missing or when
    ''' fewer than seven recognized lines were counted.
    ''' </summary>
    Public Shared Function ReadBil_HeaderFile_old(ByVal bilFile As String) As gisTypes.BilHeader
        Dim aheader As gisTypes.BilHeader
        ' nbands starts at 1 so a header with no nbands line still describes a single band.
        aheader.nbands = 1
        Dim headerFile As String = Left(bilFile, Len(bilFile) - 3) & "hdr"
        If File.Exists(headerFile) = False Then
            'write an error message
            Return Nothing
        End If
        Dim lineFromFile As String
        Dim arrayFromLine() As String
        Dim aFile As New FileStream(headerFile, FileMode.Open, FileAccess.Read, FileShare.Read)
        Dim textIn As New StreamReader(aFile)
        Dim linecounter As Integer = 0
        Do Until textIn.EndOfStream
            lineFromFile = textIn.ReadLine
            ' Doubled spaces are collapsed repeatedly until none remain, so that splitting on one
            ' space puts the value at index 1; "ncols    200" becomes "ncols 200".
            Do Until lineFromFile.IndexOf("  ") = -1
                lineFromFile = lineFromFile.Replace("  ", " ")
            Loop
            Do Until lineFromFile.IndexOf(vbTab) = -1
                lineFromFile = lineFromFile.Replace(vbTab, " ")
            Loop
            arrayFromLine = lineFromFile.Split(CChar(" "))
            ' linecounter counts recognized lines, not distinct keywords, so a keyword repeated in
            ' the file is counted each time and the last value read wins.
            Select Case arrayFromLine(0).ToLower
                Case "byteorder" : aheader.byteorder = arrayFromLine(1) : linecounter = linecounter + 1
                Case "layout" : aheader.layout = arrayFromLine(1) : linecounter = linecounter + 1
                Case "nbits" : aheader.nbits = CInt(arrayFromLine(1)) : linecounter = linecounter + 1
                Case "xdim" : aheader.xdim = CSng(arrayFromLine(1)) : linecounter = linecounter + 1
                Case "ydim" : aheader.ydim = CSng(arrayFromLine(1)) : linecounter = linecounter + 1
                Case "ncols" : aheader.ncols = CInt(arrayFromLine(1)) : linecounter = linecounter + 1
                Case "nrows" : aheader.nrows = CInt(arrayFromLine(1)) : linecounter = linecounter + 1
                Case "nbands" : aheader.nbands = CInt(arrayFromLine(1)) : linecounter = linecounter + 1
                ' The no-data value goes through CInt, so a fractional value in the header is
                ' rounded to an integer.
                Case "nodata_value" : aheader.missingvalue = CInt(arrayFromLine(1)) : linecounter = linecounter + 1
                Case "ulxmap" : aheader.ulxmap = CSng(arrayFromLine(1)) : linecounter = linecounter + 1
                Case "ulymap" : aheader.ulymap = CSng(arrayFromLine(1)) : linecounter = linecounter + 1
            End Select
        Loop
        textIn.Close()
        ' There are eleven recognized keywords, and at least seven recognized lines are required
        ' before the header is returned.
        If linecounter < 7 Then Return Nothing
        Return aheader
    End Function
    ''' <summary>
    ''' Reads a float-grid header that uses cellsize and lower-left corner keys and turns it into
    ''' the same BilHeader shape as the BIL reader. The upper-left y is derived from the lower-left
    ''' y, the row count and the cell size. Returns Nothing when the header is missing or when fewer
    ''' than five recognized values were counted.
    ''' </summary>
    Public Shared Function ReadFlt_HeaderFile(ByVal fltFile As String) As gisTypes.BilHeader
        Dim aheader As gisTypes.BilHeader
        aheader.nbands = 1
        Dim headerFile As String = Left(fltFile, Len(fltFile) - 3) & "hdr"
        Dim lineFromFile As String
        Dim arrayFromLine() As String
        Dim linecounter As Integer
        Dim fixedvalue As Double
        Dim RegionalDecimalSep As String
        ' The regional decimal separator is fetched once and then applied to every value string
        ' before IsNumeric and CDbl see it, so headers written with either separator convert the
        ' same way.
        RegionalDecimalSep = gisfunctions.ProgrammingUtilities.GetRegionDecimalSeparator()
        If File.Exists(headerFile) = False Then
            'write an error message
            Return Nothing
        End If

        Dim aFile As New FileStream(headerFile, FileMode.Open, FileAccess.Read, FileShare.Read)
        Dim textIn As New StreamReader(aFile)
        linecounter = 0
        'assume a few things with BIL flt files
        aheader.layout = "BIL"
        aheader.nbits = 33

        'need to calculate the lower left pixel based on the max y, and depending on
        'older or newer versions of ..., y values may be included in the header or not.
        Dim ymaxFound As Boolean = False
        Do Until textIn.EndOfStream
            lineFromFile = textIn.ReadLine
            Do Until lineFromFile.IndexOf("  ") = -1
                lineFromFile = lineFromFile.Replace("  ", " ")
            Loop
            Do Until lineFromFile.IndexOf(vbTab) = -1
                lineFromFile = lineFromFile.Replace(vbTab, " ")
            Loop
            arrayFromLine = lineFromFile.Split(" "c)
            ' make sure the second element has a number in it
            If arrayFromLine.GetUpperBound(0) >= 1 Then

                'fix separator first
                arrayFromLine(1) = gisfunctions.ProgrammingUtilities.CheckAndFixNumericStringSystemDecimal(arrayFromLine(1), RegionalDecimalSep)
                ' Only lines with a numeric value are parsed. The exception is byteorder, whose
                ' value is a word.
                If IsNumeric(arrayFromLine(1)) Or arrayFromLine(0).ToLower = "byteorder" Then
                    Select Case arrayFromLine(0).ToLower
                        ' "lsbfirst" in any letter case maps to "I", and every other byteorder
                        ' value maps to "M". The counter on the next line runs for either outcome.
                        Case "byteorder" : If Microsoft.VisualBasic.LCase(arrayFromLine(1)) = "lsbfirst" Then aheader.byteorder = "I" Else aheader.byteorder = "M"
                            linecounter = linecounter + 1
                        ' A single cellsize sets both xdim and ydim, so cells are always square
                        ' here.
                        Case "cellsize" : aheader.xdim = CSng(arrayFromLine(1)) : aheader.ydim = CSng(arrayFromLine(1)) : linecounter = linecounter + 1
                        Case "ncols" : aheader.ncols = CInt(arrayFromLine(1)) : linecounter = linecounter + 1
                        Case "nrows" : aheader.nrows = CInt(arrayFromLine(1)) : linecounter = linecounter + 1
                        Case "nbands" : aheader.nbands = CInt(arrayFromLine(1)) : linecounter = linecounter + 1
                        Case "nodata_value" : aheader.missingvalue = CInt(arrayFromLine(1)) : linecounter = linecounter + 1
                        ' The lower-left x is stored unchanged as ulxmap, because the left edge is
                        ' the same for the top row and the bottom row.
                        Case "xllcorner" : aheader.ulxmap = CDbl(arrayFromLine(1)) : linecounter = linecounter + 1
                        Case "yllcorner"
                            fixedvalue = CDbl(arrayFromLine(1))
                            ' When nrows and cellsize are already known, ulymap = yllcorner +
                            ' (nrows - 1) * ydim; for yllcorner 100, nrows 10 and cellsize 5 that
                            ' gives 100 + 9 * 5 = 145. The counter rises only on this Else path.
                            ' When either value is still zero, the y is held in fixedvalue and the
                            ' calculation waits until after the loop, so the header lines may come
                            ' in any order.
                            If aheader.nrows = 0 Or aheader.ydim = 0 Then ymaxFound = True Else aheader.ulymap = fixedvalue + (aheader.nrows - 1) * aheader.ydim : linecounter = linecounter + 1
                    End Select
                End If
            End If
        Loop
        ' This finishes the deferred upper-left y for headers where yllcorner came before nrows or
        ' cellsize. It is counted here so that such headers can still reach the minimum of five.
        If ymaxFound And aheader.nrows <> 0 And aheader.ydim <> 0 Then
            aheader.ulymap = fixedvalue + (aheader.nrows - 1) * aheader.ydim : linecounter = linecounter + 1
        End If
        textIn.Close()
        ' Five recognized values are required, from byteorder, cellsize, ncols, nrows, nbands,
        ' nodata_value, xllcorner and the resolved yllcorner.
        If linecounter < 5 Then Return Nothing
        Return aheader
    End Function

    ' NOTE: function should not be used without specifying delimiter!
    Public Shared Function read_xyz(ByRef xyarray As Double(,), ByRef valuesarray As Double(), ByVal afilename As String, ByVal delimiter As String, Optional ByRef StnNames() As String = Nothing) As Integer
        Dim afile As New System.IO.FileStream(afilename, FileMode.Open, FileAccess.Read, FileShare.Read)
        Dim textin As New System.IO.StreamReader(afile)
        Dim linefromfile As String
        Dim arrayfromline() As String
        Dim linescounter As Integer
        Dim workarray(,) As Double
        Dim fileisbad As Boolean
        linescounter = 0
        fileisbad = False

        Do Until textin.EndOfStream
            linefromfile = textin.ReadLine
            ' Only the first character of delimiter is used for splitting.
            arrayfromline = linefromfile.Split(CChar(delimiter))
            Try
                ' Case at least Stn Number (or name), y, x, z
                If arrayfromline.GetUpperBound(0) = 2 Then
                    linescounter = linescounter + 1
                    ' ReDim Preserve can only grow the last dimension. workarray is therefore
                    ' stored as (field, point) while it grows and is transposed to (point,
                    ' coordinate) at the end.
                    ReDim Preserve workarray(3, linescounter)
                    workarray(1, linescounter) = CDbl(arrayfromline(0))
                    workarray(2, linescounter) = CDbl(arrayfromline(1))
                    workarray(3, linescounter) = CDbl(arrayfromline(2))
                    ' StnNames is grown in step with the points, so StnNames(i) always belongs to
                    ' point i, even when the caller passed Nothing.
                    ReDim Preserve StnNames(linescounter)
                    StnNames(linescounter) = "Stn " & linescounter
                    ' Case at least Stn Name, x, y, z
                ElseIf arrayfromline.GetUpperBound(0) = 3 Then
                    linescounter = linescounter + 1
                    ReDim Preserve StnNames(linescounter)
                    StnNames(linescounter) = arrayfromline(0)
                    ReDim Preserve workarray(3, linescounter)
                    workarray(1, linescounter) = CDbl(arrayfromline(1))
                    workarray(2, linescounter) = CDbl(arrayfromline(2))
                    workarray(3, linescounter) = CDbl(arrayfromline(3))
                End If
            Catch ex As Exception
                ' A conversion failure does not stop reading, but it condemns the whole file: the
                ' rest is parsed and then discarded.
                fileisbad = True
            End Try
        Loop
        textin.Close()
        ' On success, the output arrays are replaced outright and sized to the kept count. With no
        ' usable lines, the count stays 0 and the loop below never touches workarray.
        If fileisbad = False Then
            ReDim xyarray(linescounter, 2)
            ReDim valuesarray(linescounter)
            For i = 1 To linescounter
                xyarray(i, 1) = workarray(1, i)
                xyarray(i, 2) = workarray(2, i)
                valuesarray(i) = workarray(3, i)
            Next
            Return linescounter
        Else
            linescounter = 0
            Return linescounter
        End If
    End Function

    ''' <summary>
    ''' Same as the overload above, except that a point whose value field equals missingvalue is
    ''' dropped. The comparison is a Double against an Integer, so with missingvalue -9999 the line
    ''' "A,1,2,-9999" is skipped, but "A,1,2,-9999.5" is kept.
    ''' </summary>
    Public Shared Function read_xyz(ByRef xyarray As Double(,), ByRef valuesarray As Double(), ByVal afilename As String, ByVal delimiter As String, ByVal missingvalue As Integer, Optional ByRef StnNames() As String = Nothing) As Integer
        Dim afile As New System.IO.FileStream(afilename, FileMode.Open, FileAccess.Read, FileShare.Read)
        Dim textin As New System.IO.StreamReader(afile)
        Dim linefromfile As String
        Dim arrayfromline() As String
        Dim linescounter As Integer
        Dim workarray(,) As Double
        Dim fileisbad As Boolean
        linescounter = 0
        fileisbad = False
        ' there may be some nonvalues (missing values) that will need to be skipped, so we have to check each line.
        Do Until textin.EndOfStream
            linefromfile = textin.ReadLine
            Try
                arrayfromline = linefromfile.Split(CChar(delimiter))
                ' Case at least Stn Number (or name), y, x, z
                If arrayfromline.GetUpperBound(0) = 2 Then
                    If CDbl(arrayfromline(2)) <> missingvalue Then
                        linescounter = linescounter + 1
                        ReDim Preserve workarray(3, linescounter)
                        workarray(1, linescounter) = CDbl(arrayfromline(0))
                        workarray(2, linescounter) = CDbl(arrayfromline(1))
                        workarray(3, linescounter) = CDbl(arrayfromline(2))
                        ReDim Preserve StnNames(linescounter)
                        ' Generated names use the kept-point count, so skipped lines leave no
                        ' gaps: the third kept line is "Stn 3" even if lines before it were
                        ' dropped.
                        StnNames(linescounter) = "Stn " & linescounter
                    End If
                    ' Case at least Stn Name, x, y, z
                ElseIf arrayfromline.GetUpperBound(0) = 3 Then
                    If CDbl(arrayfromline(3)) <> missingvalue Then
                        linescounter = linescounter + 1
                        ReDim Preserve StnNames(linescounter)
                        StnNames(linescounter) = arrayfromline(0)
                        ReDim Preserve workarray(3, linescounter)
                        workarray(1, linescounter) = CDbl(arrayfromline(1))
                        workarray(2, linescounter) = CDbl(arrayfromline(2))
                        workarray(3, linescounter) = CDbl(arrayfromline(3))
                    End If
                End If
            Catch ex As Exception
                fileisbad = True
            End Try
        Loop
        textin.Close()
        If fileisbad = False Then
            ReDim xyarray(linescounter, 2)
            ReDim valuesarray(linescounter)
            For i = 1 To linescounter
                xyarray(i, 1) = workarray(1, i)
                xyarray(i, 2) = workarray(2, i)
                valuesarray(i) = workarray(3, i)
            Next
            Return linescounter
        Else
            linescounter = 0
            Return linescounter
        End If
    End Function

    ''' <summary>
    ''' Reads one location per line followed by any number of value columns. The column layout is
    ''' fixed by the first line, and rows are returned in file order, with no missing-value
    ''' filtering.
    ''' </summary>
    Public Shared Function read_xy_multi_z(ByRef xyarray As Double(,), ByRef valuesarray As Double(,), ByVal afilename As String, ByRef num_zcols As Integer, ByVal delimiter As String, Optional ByRef StnNames() As String = Nothing, Optional ByVal HasStnNames As Boolean = True) As Integer
        Dim afile As New System.IO.FileStream(afilename, FileMode.Open, FileAccess.Read, FileShare.Read)
        Dim textin As New System.IO.StreamReader(afile)
        Dim linefromfile As String
        Dim arrayfromline() As String
        Dim lineCounter As Integer
        Dim numLines As Integer
        Dim workarray(,) As Double
        Dim fileisbad As Boolean
        lineCounter = 0
        numLines = 0
        fileisbad = False
        Do Until textin.EndOfStream
            linefromfile = textin.ReadLine
            Try
                lineCounter = lineCounter + 1
                If HasStnNames Then
                    ' Case Stn Name, x, y, z1, z2, ...
                    If lineCounter = 1 Then
                        arrayfromline = linefromfile.Split(CChar(delimiter))
                        numLines = arrayfromline.Length - 1
                        num_zcols = numLines - 2
                    End If
                    ' Every later line must have at least as many fields as the first line. A
                    ' shorter line, including a blank one, fails the index and makes the whole
                    ' read return 0. Extra fields are ignored.
                    ReDim Preserve workarray(numLines, lineCounter)
                    arrayfromline = linefromfile.Split(CChar(delimiter))
                    ReDim Preserve StnNames(lineCounter)
                    StnNames(lineCounter) = arrayfromline(0)
                    For i = 1 To numLines
                        workarray(i, lineCounter) = CDbl(arrayfromline(i))
                    Next
                Else
                    ' Case x, y, z1, z2, ...
                    If lineCounter = 1 Then
                        arrayfromline = linefromfile.Split(CChar(delimiter))
                        ' Without names, every field is numeric, so "10,20,5,6" gives numLines 4
                        ' and num_zcols 2.
                        numLines = arrayfromline.Length
                        num_zcols = numLines - 2
                    End If
                    ReDim Preserve workarray(numLines, lineCounter)
                    arrayfromline = linefromfile.Split(CChar(delimiter))
                    For i = 1 To numLines
                        workarray(i, lineCounter) = CDbl(arrayfromline(i - 1))
                    Next
                End If
            Catch ex As Exception
                fileisbad = True
            End Try
        Loop

        textin.Close()

        If fileisbad = False Then
            ReDim xyarray(lineCounter, 2)
            ' Value columns start at workarray index 3, because indices 1 and 2 hold x and y.
            ReDim valuesarray(lineCounter, numLines - 2)
            For i = 1 To lineCounter
                xyarray(i, 1) = workarray(1, i)
                xyarray(i, 2) = workarray(2, i)
                For t = 1 To numLines - 2
                    valuesarray(i, t) = workarray(t + 2, i)
                Next
            Next
            Return lineCounter
        Else
            lineCounter = 0
            Return lineCounter
        End If
    End Function

    'Reads in a file with one location per line with 2 or more z values.
    ' set ErrorMessage = "" by default
    ' NOTE: function should not be used without specifying missingvalue!
    Public Shared Function read_xy_multi_z(ByRef xyarray As Double(,), ByRef valuesarray As Double(,), ByVal afilename As String, ByVal HasHeaderRow As Boolean, ByRef num_textcols As Integer, ByRef num_zcols As Integer, ByVal delimiter As String, ByVal missingvalue As Integer, Optional ByVal ColRowOutputOrder As Boolean = False, Optional ByRef txtValuesArray(,) As String = Nothing, Optional ByVal StnColNum As Integer = 0, Optional ByRef ErrorMessage As String = "") As Integer
        Try
            Dim afile As New System.IO.FileStream(afilename, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim textin As New System.IO.StreamReader(afile)
            Dim linefromfile As String
            Dim arrayfromline() As String
            Dim lineCounter As Integer
            Dim numLines As Integer
            Dim workarray(,) As Double
            Dim fileisbad As Boolean
            lineCounter = 0
            numLines = 0
            fileisbad = False

            ' if there is a header row, we'll read that in first, in spite of the fact that we don't really
            ' know what information it might contain
            If HasHeaderRow Then linefromfile = textin.ReadLine()

            ' there may be some nonvalues (missing values) that will need to be skipped, so we have to check each line.
            Do Until textin.EndOfStream
                linefromfile = textin.ReadLine
                Try
                    ' lineCounter only rises when a row is kept, so the column count and num_zcols
                    ' are recomputed from every line until the first row is kept. The first kept
                    ' row therefore fixes the layout.
                    If lineCounter = 0 Then
                        arrayfromline = linefromfile.Split(CChar(delimiter))
                        numLines = arrayfromline.Length
                        num_zcols = numLines - 2 - num_textcols
                    End If
                    arrayfromline = linefromfile.Split(CChar(delimiter))
                    ' Case at least Stn Number, y, x, z
                    ' for extraction, we're just going to ignore the location, since we can't really do a location specific data frame with it
                    ' unless there are string columns designated.
                    Dim ShowThisOne As Boolean = True
                    ' z fields start after the text fields and x and y. With num_textcols 1 and
                    ' "A,1,2,-9999,3" with missingvalue -9999, the fields checked are "-9999" and
                    ' "3". The row is kept because 3 differs. Only a row whose z fields all equal
                    ' missingvalue is dropped.
                    For i = num_textcols + 2 + 1 To numLines
                        If CDbl(arrayfromline(i - 1)) <> missingvalue Then
                            ShowThisOne = False
                            'exit this for loop early
                            Exit For
                        End If
                    Next
                    If ShowThisOne = False Then

                        lineCounter = lineCounter + 1
                        ' Text columns are left out of workarray, so its first index is x, its
                        ' second is y and the z values follow.
                        ReDim Preserve workarray(numLines - num_textcols, lineCounter)

                        For l = num_textcols + 1 To numLines
                            workarray(l - num_textcols, lineCounter) = CDbl(arrayfromline(l - 1))
                        Next
                        If num_textcols > 0 Then
                            ' Text values are stored as (text column, kept row), so the row index
                            ' matches xyarray and valuesarray for the same row.
                            ReDim Preserve txtValuesArray(num_textcols, lineCounter)
                            For t = 1 To num_textcols
                                txtValuesArray(t, lineCounter) = arrayfromline(t - 1)
                            Next
                        End If
                    End If
                Catch ex As Exception
                    fileisbad = True
                End Try
            Loop

            textin.Close()

            If fileisbad = False Then
                ' True gives coordinates as (1 to 2, row) and values as (z column, row). False
                ' gives them as (row, 1 to 2) and (row, z column), the layout the other readers
                ' use.
                If ColRowOutputOrder Then
                    ReDim xyarray(2, lineCounter)
                    ReDim valuesarray(numLines - num_textcols - 2, lineCounter)
                    For i = 1 To lineCounter
                        xyarray(1, i) = workarray(1, i)
                        xyarray(2, i) = workarray(2, i)
                        For t = 1 To numLines - num_textcols - 2
                            valuesarray(t, i) = workarray(t + 2, i)
                        Next
                    Next
                Else
                    ReDim xyarray(lineCounter, 2)
                    ReDim valuesarray(lineCounter, numLines - num_textcols - 2)
                    For i = 1 To lineCounter
                        xyarray(i, 1) = workarray(1, i)
                        xyarray(i, 2) = workarray(2, i)
                        For t = 1 To numLines - num_textcols - 2
                            valuesarray(i, t) = workarray(t + 2, i)
                        Next
                    Next
                End If

                Return lineCounter
            Else
                lineCounter = 0
                Return lineCounter
            End If
        Catch ex As Exception
            ' Failures outside the per-line Try, such as a file that cannot be opened, end up
            ' here. ErrorMessage is set and the function falls through, returning the Integer
            ' default of 0.
            ErrorMessage = "The text data file could not be read, and was robeably not in a recognized text format"
        End Try
    End Function
    ' NOTE: function should not be used without specifying missingvalue!
    Public Shared Function read_xy_multi_z(ByRef xyarray As Double(,), ByRef valuesarray As Double(,), ByVal afilename As String, ByRef num_zcols As Integer, ByVal delimiter As String, ByVal missingvalue As Integer, Optional ByRef StnNames() As String = Nothing) As Integer
        Dim afile As New System.IO.FileStream(afilename, FileMode.Open, FileAccess.Read, FileShare.Read)
        Dim textin As New System.IO.StreamReader(afile)
        Dim linefromfile As String
        Dim arrayfromline() As String
        Dim lineCounter As Integer
        Dim numLines As Integer
        Dim workarray(,) As Double
        Dim fileisbad As Boolean
        lineCounter = 0
        numLines = 0
        fileisbad = False
        ' there may be some nonvalues (missing values) that will need to be skipped, so we have to check each line.
        Do Until textin.EndOfStream
            linefromfile = textin.ReadLine
            Try
                If lineCounter = 0 Then
                    arrayfromline = linefromfile.Split(CChar(delimiter))
                    numLines = arrayfromline.Length
                    num_zcols = numLines - 2
                End If
                arrayfromline = linefromfile.Split(CChar(delimiter))
                ' Case at least Stn Number, y, x, z
                Dim ShowThisOne As Boolean = True
                ' Checking starts at field 3, so x and y never decide whether a row is kept, even
                ' if they equal missingvalue.
                For i = 3 To numLines
                    If CDbl(arrayfromline(i - 1)) <> missingvalue Then
                        ShowThisOne = False
                        'exit this for loop early
                        Exit For
                    End If
                Next
                If ShowThisOne = False Then
                    lineCounter = lineCounter + 1
                    ReDim Preserve workarray(numLines, lineCounter)
                    For i = 1 To numLines
                        workarray(i, lineCounter) = CDbl(arrayfromline(i - 1))
                    Next
                End If
            Catch ex As Exception
                fileisbad = True
            End Try
        Loop

        textin.Close()

        If fileisbad = False Then
            ReDim xyarray(lineCounter, 2)
            ReDim valuesarray(lineCounter, numLines - 2)
            For i = 1 To lineCounter
                xyarray(i, 1) = workarray(1, i)
                xyarray(i, 2) = workarray(2, i)
                For t = 1 To numLines - 2
                    valuesarray(i, t) = workarray(t + 2, i)
                Next
            Next
            Return lineCounter
        Else
            lineCounter = 0
            Return lineCounter
        End If
    End Function


    ''' <summary>
    ''' Reads an x, y, value file in two passes using legacy file numbers. The first pass counts
    ''' lines to size the arrays, and the second reads three values per point with Input, which
    ''' takes the next delimited value whether or not it is on the same line. Blank lines still add
    ''' to the count, which sizes the arrays. Returns the line count.
    ''' </summary>
    Private Function read_xyz_OLD(ByRef xyarray As Double(,), ByRef valuesarray As Double(), ByVal afilename As String) As Integer
        Dim afile As Integer
        Dim i As Integer
        Dim numlines As Integer

        ' FreeFile returns a file number that is not in use. The same number is reused when the
        ' file is reopened for the second pass.
        afile = FreeFile() 'gets a free file number to use

        numlines = 0
        FileOpen(afile, afilename, OpenMode.Input)

        Do Until EOF(afile) = True
            LineInput(afile)
            numlines = numlines + 1
        Loop

        ReDim xyarray(numlines, 2)
        ReDim valuesarray(numlines)

        FileClose(afile)
        ' The file is closed and reopened to start reading again from the beginning, because the
        ' counting pass left it at end of file.
        FileOpen(afile, afilename, OpenMode.Input)

        For i = 1 To numlines
            Input(afile, xyarray(i, 1))
            Input(afile, xyarray(i, 2))
            Input(afile, valuesarray(i))
        Next i
        FileClose(afile)
        read_xyz_OLD = numlines
        Exit Function
    End Function
End Class
