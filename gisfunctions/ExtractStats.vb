Imports System.IO
Imports System.Math
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.VisualBasic.ErrObject
Imports gisfunctions.MapIO
Imports gisfunctions.ProgrammingUtilities
Imports gisfunctions.MultiLayerMathFunctions
Imports gisfunctions.gisTypes

''' <summary>
''' Extracts raster values at points, inside vector polygons or inside raster zones, and reduces
''' them with the statistic chosen by ExtractionType.
''' </summary>
Public Class ExtractStats
    Public userMaps() As VectorMapSet
    ''' <summary>
    ''' PCDone is Shared, so every running extraction reports into the same value.
    ''' </summary>
    Private Shared PCDone As Integer
    ''' <summary>
    ''' Written by the point and polygon loops after each point, feature or layer, on a 0 to 100
    ''' scale. ExtractValueAtEachPixelAndWriteOutputs, ExtractRasterZonalStats and
    ''' calcvariedglobalstats never assign it, so after one of them it still shows the figure left
    ''' by the previous run that did.
    ''' </summary>
    Public Shared Property PercentDone() As Integer
        Get
            ' VB identifiers are not case-sensitive, so pcdone and PCDone name the same Shared
            ' field, and the getter and setter read and write that one value.
            Return pcdone
        End Get
        Set(ByVal value As Integer)
            pcdone = value
        End Set
    End Property

    ''' <summary>
    ''' Writes one line per cell, in row-major order, holding x, y and value, each rounded to 4
    ''' decimals. If the image file is missing, nothing is written and outfile is left untouched.
    ''' </summary>
    Public Shared Sub ExtractValueAtEachPixelAndWriteOutputs(ByVal imagename As String, _
                                                           ByVal outfile As String, _
                                                           Optional ByVal delimiter As String = "")

        ' Fetched before the delimiter check so that the fallback has the separator ready when the
        ' caller passes no delimiter or the default.
        Dim RegionListSeparator As String = GetRegionListSeparator()
        ' An empty delimiter falls back to the region list separator.
        If delimiter = "" Then delimiter = RegionListSeparator
        Dim xyarray(,) As Double
        Dim zarray() As Double
        ' File.Exists returns False for an empty, malformed or inaccessible path as well as a
        ' missing one, so all of those end the call in the empty Then branch without a message or
        ' exception.
        If File.Exists(imagename) = False Then
        Else
            ' Both arrays come back 1-based with one entry per cell, so zarray's upper bound,
            ' nrows*ncols, also bounds the rows of xyarray read in the loop below.
            ExtractValueAtEachPixelToGetXYandZarrays(imagename, xyarray, zarray)
            ' FileMode.Create truncates an existing file, and FileShare.Read lets others read it
            ' while it is being written.
            Dim fs As New FileStream(outfile, FileMode.Create, FileAccess.Write, FileShare.Read)
            ' The StreamWriter wraps fs with its default UTF-8 encoding and no byte-order mark.
            ' Closing the writer later also closes the FileStream beneath it, so only the writer
            ' is closed.
            Dim sw As New StreamWriter(fs)
            ' Both arrays are 1-based, and element 0 is unused.
            For r As Integer = 1 To zarray.GetUpperBound(0)
                sw.WriteLine(Round(xyarray(r, 1), 4) & delimiter & Round(xyarray(r, 2), 4) & delimiter & Round(zarray(r), 4))
            Next
            ' Close flushes the writer's buffer to disk and releases both the writer and the
            ' FileStream it wraps.
            sw.Close()
        End If
    End Sub
    ''' <summary>
    ''' Fills both arrays from index 1. Element r holds cell r-1 of the BIL in row-major order, and
    ''' XYarray(r, 1) and XYarray(r, 2) hold its centre. If the file does not exist, both arrays are
    ''' left as passed.
    ''' </summary>
    Public Shared Sub ExtractValueAtEachPixelToGetXYandZarrays(ByVal imagename As String, _
                                                           ByRef XYarray(,) As Double, _
                                                           ByRef ValuesArray() As Double)

        If File.Exists(imagename) = False Then
        Else
            ' The header supplies ncols and nrows, which size ValuesArray, and the corner and cell
            ' size that GetCoordinatesForAllPixels turns into cell centres.
            Dim imghdr As BilHeader = ReadBil_HeaderFile(imagename)

            Dim bindataarr() As Double
            ' bindataarr is read from index 0 in the copy loop below, so this call must leave it
            ' holding at least ncols*nrows values, or that loop raises IndexOutOfRangeException.
            ReadAnyBilImageTo1D_DoubleArray(imagename, bindataarr)
            ' XYarray is filled from the header alone. Its rows line up with ValuesArray because
            ' both use the same row-major order starting at index 1.
            GetCoordinatesForAllPixels(imghdr, XYarray)

            ' ReDim to ncols*nrows yields one extra element so that cells can sit at 1 to n.
            ' Example: a 3x2 image gives indices 0 to 6, with cells at 1 to 6.
            ReDim ValuesArray(imghdr.ncols * imghdr.nrows)

            ' With nrows or ncols equal to 0, the ReDim gives a single element, the upper bound is
            ' 0, and the loop copies nothing.
            For r As Integer = 1 To ValuesArray.GetUpperBound(0)
                ' bindataarr is 0-based, hence the shift by one.
                ValuesArray(r) = bindataarr(r - 1)
            Next r

        End If

    End Sub

    ''' <summary>
    ''' Fills XYarray(1 to nrows*ncols, 1 to 2) with cell-centre coordinates in row-major order,
    ''' treating ulxmap and ulymap as the outer corner of the first cell.
    ''' </summary>
    Public Shared Sub GetCoordinatesForAllPixels(ByVal ahdr As BilHeader, ByRef XYarray(,) As Double)
        ' colcount is the 0-based column of the current cell and rowcount the number of rows
        ' finished. Together they walk the grid in one loop over the cell number instead of nested
        ' row and column loops.
        Dim colcount As Integer
        Dim rowcount As Integer
        ' x and y are Single, so each coordinate keeps about seven significant digits before it is
        ' stored in the Double array.
        Dim x As Single
        Dim y As Single

        ' xorig and yorig are Single as well, so the half-cell shift is rounded to Single
        ' precision before column and row multiples are added to it.
        Dim xorig As Single
        Dim yorig As Single

        ' The product uses Integer arithmetic, so with VB's default overflow checking a header
        ' whose nrows*ncols exceeds Integer.MaxValue raises OverflowException here, before
        ' anything is allocated.
        Dim tempnumpix As Integer = (ahdr.nrows * ahdr.ncols)
        ' ReDim gives bounds 0 to tempnumpix and 0 to 2. Row 0 and column 0 therefore stay 0, and
        ' each cell's x and y sit in columns 1 and 2 of its row.
        ReDim XYarray(tempnumpix, 2)
        colcount = 0
        rowcount = 0
        ' Moving half a cell in from the corner gives the first centre. Example: ulxmap 100 with
        ' xdim 10 gives 105, and ulymap 500 with ydim 10 gives 495.
        xorig = ahdr.ulxmap + (ahdr.xdim / 2)
        yorig = ahdr.ulymap - (ahdr.ydim / 2)
        For thepix As Integer = 1 To tempnumpix
            ' x is recomputed from colcount on every cell rather than accumulated, so rounding
            ' does not build up along a row. Example: xorig 105, xdim 10 and colcount 2 give 125.
            x = xorig + (colcount * ahdr.xdim)
            ' y is set for the first cell and then only when a row completes, so it stays constant
            ' across each row.
            If thepix = 1 Then
                y = yorig
            End If
            ' Widening Single to Double is exact, so the stored coordinate keeps the Single's
            ' rounding and gains no precision.
            XYarray(thepix, 1) = x
            XYarray(thepix, 2) = y

            colcount += 1
            ' Example: with ncols 3, cells 1 to 3 form row 0. Cell 4 starts row 1 at yorig - ydim,
            ' with x back at xorig.
            If colcount = ahdr.ncols Then
                colcount = 0
                rowcount += 1
                ' y is also computed from rowcount rather than stepped, so the last row is as
                ' accurate as the first. After the final cell it is set once more, but no later
                ' cell uses it.
                y = yorig - (rowcount * ahdr.ydim)
            End If
        Next thepix
    End Sub
    ''' <summary>
    ''' Samples one cell of an in-memory Int16 raster for each point. PointsArray rows run from 1,
    ''' with x in column 1 and y in column 2. OutputArray must already hold one more element than
    ''' the number of points, since it is not resized here. With no points the loop does not run.
    ''' </summary>
    Public Shared Sub ExtractPointStats(ByRef PointsArray(,) As Double, _
                                        ByRef OutputArray() As Double, _
                                        ByRef bkgimgArray() As Int16, _
                                        ByVal ahdr As BilHeader, _
                                        ByVal missingvalue_from As Integer, _
                                        ByVal missingvalue_to As Integer)

        Dim PU As New ProgrammingUtilities
        ' GetUpperBound(0) is the highest point row. Row 0 is never read, so points must be stored
        ' from row 1, and an array dimensioned (0, 2) processes none.
        Dim tottargetpoints As Integer = PointsArray.GetUpperBound(0)
        Dim targetpointno As Integer
        ' Column and row are held as Double so that Floor's result, negatives included, reaches
        ' the range test unchanged. They become an Integer only when VB converts the subscript
        ' expression.
        Dim tempcolno As Double
        Dim temprowno As Double

        For targetpointno = 1 To tottargetpoints

            ' Floor keeps points just left of or above the image negative, so they fail the range
            ' test. Example: with ulxmap 100 and xdim 10, x 125 gives column 2 and x 95 gives -1.
            tempcolno = Math.Floor((PointsArray(targetpointno, 1) - ahdr.ulxmap) / ahdr.xdim)
            ' Rows count downward from ulymap.
            temprowno = Math.Floor((ahdr.ulymap - PointsArray(targetpointno, 2)) / ahdr.ydim)
            ' A point exactly on the right or bottom edge maps to column ncols or row nrows and
            ' fails the test. Example: ulxmap 100, xdim 10, ncols 3 and x 130 give column 3, which
            ' is outside.
            If tempcolno < ahdr.ncols And tempcolno >= 0 And temprowno < ahdr.nrows And temprowno >= 0 Then
                ' The raster is indexed row-major from 0.
                OutputArray(targetpointno) = bkgimgArray(temprowno * ahdr.ncols + tempcolno)

                ' Any value in the missing range is replaced by missingvalue_from, so callers need
                ' to test for only one value.
                If OutputArray(targetpointno) >= missingvalue_from And OutputArray(targetpointno) <= missingvalue_to Then
                    OutputArray(targetpointno) = missingvalue_from
                End If
            Else
                ' Points outside the image also get missingvalue_from, so callers cannot tell them
                ' apart from missing cells.
                OutputArray(targetpointno) = missingvalue_from
            End If

            ' PercentDone is an Integer, so the Double ratio is rounded on assignment. Example:
            ' point 1 of 3 gives 33.
            PercentDone = (CDbl((targetpointno * 100)) / CDbl(tottargetpoints))
        Next targetpointno

    End Sub
    ''' <summary>
    ''' Reads one value per point straight from the file without loading the image. The file is
    ''' opened and closed within this call.
    ''' </summary>
    Public Shared Sub ExtractPointStats(ByRef PointsArray(,) As Double, _
                                        ByRef OutputArray() As Double, _
                                        ByVal imgfilename As String, _
                                        ByVal missingvalue_from As Integer, _
                                        ByVal missingvalue_to As Integer)

        ' The instance supplies Big2LitlEndian, which is applied to every 16-bit, 32-bit and float
        ' value read from a file whose header byteorder is m.
        Dim PU As New ProgrammingUtilities
        Dim tottargetpoints As Integer = PointsArray.GetUpperBound(0)
        Dim targetpointno As Integer
        Dim tempcolno As Double
        Dim temprowno As Double

        ' The header's geometry places each point on the grid. Its nbits and byteorder decide how
        ' many bytes to read at each point and whether to swap them.
        Dim imgfilehdr As BilHeader = ReadBil_HeaderFile(imgfilename)
        Dim imgfilenumber As Integer = FreeFile()
        ' Binary mode with the default record length makes FileGet's last argument a 1-based byte
        ' position. OpenShare.Shared lets other opens of the same file coexist with this one,
        ' including the file-based polygon overload that calls this method while it holds the
        ' file.
        FileOpen(imgfilenumber, imgfilename, OpenMode.Binary, OpenAccess.Default, OpenShare.Shared)

        For targetpointno = 1 To tottargetpoints

            ' Same Floor-based column and row arithmetic as the in-memory overloads, using the
            ' geometry from the file's own header.
            tempcolno = Math.Floor((PointsArray(targetpointno, 1) - imgfilehdr.ulxmap) / imgfilehdr.xdim)
            temprowno = Math.Floor((imgfilehdr.ulymap - PointsArray(targetpointno, 2)) / imgfilehdr.ydim)
            If tempcolno < imgfilehdr.ncols And tempcolno >= 0 And temprowno < imgfilehdr.nrows And temprowno >= 0 Then

                ' Exactly one of these typed buffers is filled for each point, chosen by nbits,
                ' because FileGet reads as many bytes as its target variable's type holds.
                Dim bytedataval As Byte
                Dim intdataval As Int16
                Dim longdataval As Integer
                Dim singledataval As Single
                Dim dataval As Double

                Dim recordtoget As Integer
                ' nbits 1 is read at one byte per cell, the same as 8.
                If imgfilehdr.nbits = 1 Or imgfilehdr.nbits = 8 Then
                    ' FileGet in Binary mode takes a 1-based byte position. Example: ncols 10, row
                    ' 2, column 3 gives index 23 and byte 24. The same cell is at 47 for 16-bit
                    ' and at 93 for 32 or 33.
                    recordtoget = (temprowno * imgfilehdr.ncols) + tempcolno + 1
                End If
                ' Two bytes per cell, so the 0-based cell index is doubled before the 1 is added
                ' to make it a 1-based byte position.
                If imgfilehdr.nbits = 16 Then
                    recordtoget = ((temprowno * imgfilehdr.ncols) + tempcolno) * 2 + 1
                End If
                ' 32 and 33 both take 4 bytes per cell. Below, 32 is read as an Integer and 33 as
                ' a Single.
                If imgfilehdr.nbits = 32 Or imgfilehdr.nbits = 33 Then
                    recordtoget = ((temprowno * imgfilehdr.ncols) + tempcolno) * 4 + 1
                End If
                If imgfilehdr.nbits = 8 Or imgfilehdr.nbits = 1 Then
                    ' A Byte target makes FileGet read a single byte, giving a value from 0 to 255
                    ' with no byte order to correct.
                    FileGet(imgfilenumber, bytedataval, recordtoget)
                    dataval = bytedataval
                ElseIf imgfilehdr.nbits = 16 Then
                    ' An Int16 target makes FileGet read two bytes as a signed little-endian
                    ' value, which is why big-endian files need the swap that follows.
                    FileGet(imgfilenumber, intdataval, recordtoget)
                    ' When byteorder is "m" in either case, the value read is passed through
                    ' Big2LitlEndian before use.
                    If imgfilehdr.byteorder.ToLower = "m" Then
                        intdataval = PU.Big2LitlEndian(intdataval)
                    End If
                    ' Int16 widens to Double exactly, so negative cell values stay negative when
                    ' they reach the missing-range test.
                    dataval = intdataval
                ElseIf imgfilehdr.nbits = 32 Then
                    ' An Integer target makes FileGet read four bytes as a signed 32-bit value at
                    ' the position computed for 32-bit cells.
                    FileGet(imgfilenumber, longdataval, recordtoget)
                    If imgfilehdr.byteorder.ToLower = "m" Then
                        longdataval = PU.Big2LitlEndian(longdataval)
                    End If
                    dataval = longdataval
                ElseIf imgfilehdr.nbits = 33 Then
                    ' A Single target makes FileGet read four bytes as an IEEE single-precision
                    ' float. For big-endian files the bytes are swapped after the read, on the
                    ' float value.
                    FileGet(imgfilenumber, singledataval, recordtoget)
                    If imgfilehdr.byteorder.ToLower = "m" Then
                        singledataval = PU.Big2LitlEndian(singledataval)
                    End If
                    dataval = singledataval
                End If
                ' The value is stored first so that the missing-range test can compare it as a
                ' Double and, if needed, overwrite it in place.
                OutputArray(targetpointno) = dataval

                ' Both bounds are inclusive. Example: with a range of -9999 to -9000, a read of
                ' -9500 becomes -9999, while -8999 passes through unchanged.
                If OutputArray(targetpointno) >= missingvalue_from And OutputArray(targetpointno) <= missingvalue_to Then
                    OutputArray(targetpointno) = missingvalue_from
                End If
            Else
                OutputArray(targetpointno) = missingvalue_from
            End If

            PercentDone = (CDbl((targetpointno * 100)) / CDbl(tottargetpoints))
        Next targetpointno
        ' FileClose frees the file number, so a later FreeFile call can hand the same number out
        ' again.
        FileClose(imgfilenumber)
    End Sub
    ''' <summary>
    ''' Same as the file-name overload, except that the caller opens filenumber in Binary mode,
    ''' supplies its header and closes it afterward.
    ''' </summary>
    Public Shared Sub ExtractPointStats(ByRef PointsArray(,) As Double, _
                                        ByRef OutputArray() As Double, _
                                        ByVal filenumber As Integer, _
                                        ByVal bilhdr As BilHeader, _
                                        ByVal missingvalue_from As Integer, _
                                        ByVal missingvalue_to As Integer)

        ' Nothing is opened or closed here. filenumber stays open for the caller, so many calls
        ' can share one open file and one header read.
        Dim PU As New ProgrammingUtilities
        Dim tottargetpoints As Integer = PointsArray.GetUpperBound(0)
        Dim targetpointno As Integer
        Dim tempcolno As Double
        Dim temprowno As Double

        ' No header is read in this overload, so bilhdr must describe the file behind filenumber.
        ' A mismatched header makes every position computed below address the wrong bytes.
        For targetpointno = 1 To tottargetpoints

            tempcolno = Math.Floor((PointsArray(targetpointno, 1) - bilhdr.ulxmap) / bilhdr.xdim)
            temprowno = Math.Floor((bilhdr.ulymap - PointsArray(targetpointno, 2)) / bilhdr.ydim)
            If tempcolno < bilhdr.ncols And tempcolno >= 0 And temprowno < bilhdr.nrows And temprowno >= 0 Then

                Dim bytedataval As Byte
                Dim intdataval As Int16
                Dim longdataval As Integer
                Dim singledataval As Single
                Dim dataval As Double

                Dim recordtoget As Integer
                If bilhdr.nbits = 1 Or bilhdr.nbits = 8 Then
                    recordtoget = (temprowno * bilhdr.ncols) + tempcolno + 1
                End If
                If bilhdr.nbits = 16 Then
                    recordtoget = ((temprowno * bilhdr.ncols) + tempcolno) * 2 + 1
                End If
                If bilhdr.nbits = 32 Or bilhdr.nbits = 33 Then
                    recordtoget = ((temprowno * bilhdr.ncols) + tempcolno) * 4 + 1
                End If

                ' The read branch is chosen by the same nbits values as the position formulas, so
                ' each read uses the position computed for its own cell width.
                If bilhdr.nbits = 8 Or bilhdr.nbits = 1 Then
                    FileGet(filenumber, bytedataval, recordtoget)
                    dataval = bytedataval
                ElseIf bilhdr.nbits = 16 Then
                    FileGet(filenumber, intdataval, recordtoget)
                    If bilhdr.byteorder.ToLower = "m" Then
                        intdataval = PU.Big2LitlEndian(intdataval)
                    End If
                    dataval = intdataval
                ElseIf bilhdr.nbits = 32 Then
                    FileGet(filenumber, longdataval, recordtoget)
                    If bilhdr.byteorder.ToLower = "m" Then
                        longdataval = PU.Big2LitlEndian(longdataval)
                    End If
                    dataval = longdataval
                ElseIf bilhdr.nbits = 33 Then
                    FileGet(filenumber, singledataval, recordtoget)
                    If bilhdr.byteorder.ToLower = "m" Then
                        singledataval = PU.Big2LitlEndian(singledataval)
                    End If
                    dataval = singledataval
                End If
                ' Whatever was read, widened to Double, is stored before the missing-range test so
                ' that the test can replace it.
                OutputArray(targetpointno) = dataval

                If OutputArray(targetpointno) >= missingvalue_from And OutputArray(targetpointno) <= missingvalue_to Then
                    OutputArray(targetpointno) = missingvalue_from
                End If
            Else
                OutputArray(targetpointno) = missingvalue_from
            End If

            ' Progress reaches exactly 100 on the last point. Example: 4 points give 25, 50, 75
            ' and 100.
            PercentDone = (CDbl((targetpointno * 100)) / CDbl(tottargetpoints))
        Next targetpointno

    End Sub

    ''' <summary>
    ''' Byte-array form of the point sampler, with the same index and missing-value rules as the
    ''' Int16 form.
    ''' </summary>
    Public Shared Sub ExtractPointStats(ByRef PointsArray(,) As Double, _
                                        ByRef OutputArray() As Double, _
                                        ByRef bkgimgArray() As Byte, _
                                        ByVal ahdr As BilHeader, _
                                        ByVal missingvalue_from As Integer, _
                                        ByVal missingvalue_to As Integer)
        ' Byte cells widen to values from 0 to 255, so a missing range lying wholly below 0 never
        ' matches a cell in this overload.
        Dim tottargetpoints As Integer = PointsArray.GetUpperBound(0)
        Dim targetpointno As Integer
        Dim tempcolno As Double
        Dim temprowno As Double

        For targetpointno = 1 To tottargetpoints
            tempcolno = Math.Floor((PointsArray(targetpointno, 1) - ahdr.ulxmap) / ahdr.xdim)
            temprowno = Math.Floor((ahdr.ulymap - PointsArray(targetpointno, 2)) / ahdr.ydim)
            If tempcolno < ahdr.ncols And tempcolno >= 0 And temprowno < ahdr.nrows And temprowno >= 0 Then
                ' The subscript temprowno * ncols + tempcolno is a Double with a whole-number
                ' value, which VB converts to the Integer index without change.
                OutputArray(targetpointno) = bkgimgArray(temprowno * ahdr.ncols + tempcolno)

                If OutputArray(targetpointno) >= missingvalue_from And OutputArray(targetpointno) <= missingvalue_to Then
                    OutputArray(targetpointno) = missingvalue_from
                End If
            Else
                OutputArray(targetpointno) = missingvalue_from
            End If
            PercentDone = (CDbl((targetpointno * 100)) / CDbl(tottargetpoints))
        Next targetpointno
    End Sub
    ''' <summary>
    ''' Single-array form. The missing-range test compares the Single value against the Integer
    ''' bounds.
    ''' </summary>
    Public Shared Sub ExtractPointStats(ByRef PointsArray(,) As Double, _
                                        ByRef OutputArray() As Double, _
                                        ByRef bkgimgArray() As Single, _
                                        ByVal ahdr As BilHeader, _
                                        ByVal missingvalue_from As Integer, _
                                        ByVal missingvalue_to As Integer)
        Dim PU As New ProgrammingUtilities
        Dim tottargetpoints As Integer = PointsArray.GetUpperBound(0)
        Dim targetpointno As Integer
        Dim tempcolno As Double
        Dim temprowno As Double

        For targetpointno = 1 To tottargetpoints
            tempcolno = Math.Floor((PointsArray(targetpointno, 1) - ahdr.ulxmap) / ahdr.xdim)
            temprowno = Math.Floor((ahdr.ulymap - PointsArray(targetpointno, 2)) / ahdr.ydim)
            If tempcolno < ahdr.ncols And tempcolno >= 0 And temprowno < ahdr.nrows And temprowno >= 0 Then
                ' Single widens to Double exactly, so OutputArray holds the stored float
                ' unchanged.
                OutputArray(targetpointno) = bkgimgArray(temprowno * ahdr.ncols + tempcolno)

                If OutputArray(targetpointno) >= missingvalue_from And OutputArray(targetpointno) <= missingvalue_to Then
                    OutputArray(targetpointno) = missingvalue_from
                End If
            Else
                OutputArray(targetpointno) = missingvalue_from
            End If
            PercentDone = (CDbl((targetpointno * 100)) / CDbl(tottargetpoints))
        Next targetpointno
    End Sub
    ''' <summary>
    ''' Integer-array form. Unlike the other array forms, a cell inside the image is returned as
    ''' read even when it falls in the missing range. Only points outside the image get
    ''' missingvalue_from.
    ''' </summary>
    Public Shared Sub ExtractPointStats(ByRef PointsArray(,) As Double, _
                                        ByRef OutputArray() As Double, _
                                        ByRef bkgimgArray() As Integer, _
                                        ByVal ahdr As BilHeader, _
                                        ByVal missingvalue_from As Integer, _
                                        ByVal missingvalue_to As Integer)
        Dim tottargetpoints As Integer = PointsArray.GetUpperBound(0)
        Dim targetpointno As Integer
        Dim tempcolno As Double
        Dim temprowno As Double

        For targetpointno = 1 To tottargetpoints
            tempcolno = Math.Floor((PointsArray(targetpointno, 1) - ahdr.ulxmap) / ahdr.xdim)
            temprowno = Math.Floor((ahdr.ulymap - PointsArray(targetpointno, 2)) / ahdr.ydim)
            If tempcolno < ahdr.ncols And tempcolno >= 0 And temprowno < ahdr.nrows And temprowno >= 0 Then
                ' Integer cells widen to Double without loss and are returned exactly as read.
                OutputArray(targetpointno) = bkgimgArray(temprowno * ahdr.ncols + tempcolno)
            Else
                OutputArray(targetpointno) = missingvalue_from
            End If
            ' Each point overload reaches 100 on its last point, whatever the number of points.
            PercentDone = (CDbl((targetpointno * 100)) / CDbl(tottargetpoints))
        Next targetpointno
    End Sub

    ''' <summary>
    ''' Two-pass polygon statistic on a Byte raster held in memory. On the first call
    ''' (First_ExtractPolygonStats_Run True), every cell in each polygon's bounding box is tested
    ''' with IsPointinMapPolygon. The indices of the cells found inside go into
    ''' feature_pixref_ordered, each feature's first slot goes into feature_pixref_start, and its
    ''' cell count goes into totnumpix_infeature. Later calls skip the polygon tests and read only
    ''' the stored indices. The caller must therefore pass the same arrays, the same map and an
    ''' image of the same size and grid on every call.
    ''' </summary>
    Public Sub ExtractPolygonStats(ByRef aByteArray() As Byte, _
                                   ByVal imghdr1 As BilHeader, _
                                   ByVal the_map As VectorMapSet, _
                                   ByRef outValues(,) As Double, _
                                   ByVal missingvalue_from As Integer, _
                                   ByVal missingvalue_to As Integer, _
                                   ByRef feature_pixref_ordered() As Integer, _
                                   ByRef feature_pixref_start() As Integer, _
                                   ByRef totnumpix_infeature() As Integer, _
                                   ByRef totnumpixrefd As Integer, _
                                   ByRef First_ExtractPolygonStats_Run As Boolean, _
                                   Optional ByVal ExtractionType As Integer = 1)

        ' pixval gathers the non-missing values of one feature at a time and is handed to the
        ' statistic. ReDim Preserve grows it by one element for each accepted value.
        Dim pixval() As Double
        Dim PU As New ProgrammingUtilities
        Dim rowcount As Integer
        Dim colcount As Integer
        Dim targetfeatureno As Integer
        Dim actualfeatureno As Integer
        Dim vertexno As Integer
        ' GetMapPolygonExtent fills these four ByRef values with the column and row span of a
        ' feature's bounding box on the image grid.
        Dim lcolno As Integer
        Dim toprowno As Integer
        Dim rcolno As Integer
        Dim bottomrowno As Integer

        ' Each call appends one column to outValues. Example: outValues dimensioned (NumFeatures,
        ' 2) gives firststack 3 and is grown to (NumFeatures, 3). ReDim Preserve can change only
        ' the last dimension, so the first bound must already equal the_map.NumFeatures. outValues
        ' must also be allocated before this overload is called.
        Dim firststack As Double = outValues.GetUpperBound(1) + 1
        ReDim Preserve outValues(the_map.NumFeatures, firststack)


        Dim totnumpix As Long = imghdr1.ncols * imghdr1.nrows
        ' Only the first call sizes the lookup arrays. On later calls they keep the entries built
        ' earlier, and the cached branch below depends on them.
        If First_ExtractPolygonStats_Run = True Then
            ' The starting size is one slot per cell. A cell inside overlapping polygons is stored
            ' once per polygon, so the list can outgrow this size, and the doubling during the
            ' scan handles that.
            ReDim Preserve feature_pixref_ordered(0 To imghdr1.ncols * imghdr1.nrows - 1)
            ' Both per-feature arrays are indexed by feature number from 1, and slot 0 is never
            ' used.
            ReDim Preserve totnumpix_infeature(0 To the_map.NumFeatures)
            ReDim Preserve feature_pixref_start(0 To the_map.NumFeatures)
        End If

        ' These arrays are local, so they start at 0 on every call. Only the ByRef lookup arrays
        ' and the outValues column carry state from one call to the next.
        Dim outPolyValues(0 To the_map.NumFeatures) As Double
        Dim outPolynumpix(0 To the_map.NumFeatures) As Integer
        ' tempulxmap and tempulymap2 follow the upper-left corner of the cell being tested, and
        ' tempulymap holds the top edge of a feature's first row.
        Dim tempulxmap As Double = imghdr1.ulxmap
        Dim tempulymap As Double
        Dim tempulymap2 As Double = imghdr1.ulymap
        ' aPixValue is a Byte, so the missing-range test compares values from 0 to 255.
        Dim aPixValue As Byte
        Dim rowno As Integer
        Dim colno As Integer
        If First_ExtractPolygonStats_Run = True Then
            ' The running total restarts only on the first call. Later calls reuse the count that
            ' the first call left.
            totnumpixrefd = 0
            For actualfeatureno = 1 To the_map.NumFeatures
                ' A vertex count of 0 sends the feature straight to the Else branch at the bottom,
                ' with no scan, no centroid lookup and no stored entries.
                If the_map.featureNumberOfVertices(actualfeatureno) <> 0 Then
                    outPolynumpix(actualfeatureno) = 0
                    ' Zeroing the count here keeps values left in a reused array from an earlier
                    ' run from adding to this run's list.
                    totnumpix_infeature(actualfeatureno) = 0
                    ' The feature's upper-left and lower-right corners are turned into image
                    ' columns and rows and returned through the four ByRef extents.
                    GetMapPolygonExtent(the_map.FeatureUL(actualfeatureno), _
                                        the_map.FeatureLR(actualfeatureno), _
                                        imghdr1, lcolno, toprowno, rcolno, bottomrowno)
                    ' Top edge of the first row to scan. Example: ulymap 500, ydim 10 and toprowno
                    ' 3 give 470.
                    tempulymap = (imghdr1.ulymap) - ((toprowno) * imghdr1.ydim)
                    ' Left edge of the first column to scan. Example: ulxmap 100, xdim 10 and
                    ' lcolno 2 give 120. The row loop resets it for every row.
                    tempulxmap = imghdr1.ulxmap + lcolno * imghdr1.xdim
                    ' tempulymap2 is the row cursor that steps down by ydim, while tempulymap
                    ' keeps the starting edge.
                    tempulymap2 = tempulymap

                    ' A polygon whose bounding box reaches past any image edge is not scanned at
                    ' all. It gets no stored cells and takes the centroid path below.
                    If toprowno >= 0 And lcolno >= 0 And bottomrowno < imghdr1.nrows And rcolno < imghdr1.ncols Then
                        For rowno = toprowno To bottomrowno
                            ' Reset for each row because the column loop moves it right by xdim
                            ' after every cell.
                            tempulxmap = imghdr1.ulxmap + lcolno * imghdr1.xdim
                            For colno = lcolno To rcolno
                                ' The tested point is ulxmap + col*xdim, ulymap - row*ydim, which
                                ' is the upper-left corner of the cell, not its centre. A cell
                                ' counts as inside when that corner is inside.
                                If IsPointinMapPolygon(the_map, actualfeatureno, tempulxmap, tempulymap2) Then
                                    ' Row-major 0-based index into the image. Example: row 2,
                                    ' column 3 with ncols 10 gives 23.
                                    aPixValue = aByteArray(rowno * imghdr1.ncols + colno)
                                    totnumpixrefd += 1
                                    ' Doubling keeps the number of resizes small. Example: an
                                    ' upper bound of 99 reached by count 100 grows the list to 0
                                    ' to 200, and entries up to 99 are kept.
                                    If totnumpixrefd > feature_pixref_ordered.GetUpperBound(0) Then ReDim Preserve feature_pixref_ordered(0 To 2 * totnumpixrefd)
                                    ' totnumpix_infeature counts every stored cell of the feature,
                                    ' whether or not its value is missing.
                                    totnumpix_infeature(actualfeatureno) += 1
                                    ' The stored value is the 0-based index into aByteArray. The
                                    ' counter is incremented first, so slot 0 is never written and
                                    ' entries run from 1 to totnumpixrefd.
                                    feature_pixref_ordered(totnumpixrefd) = (rowno * imghdr1.ncols + colno)
                                    ' Cells of one feature are appended consecutively, so its
                                    ' entries run from feature_pixref_start to
                                    ' feature_pixref_start + totnumpix_infeature - 1. Example:
                                    ' feature 1 with 4 cells fills slots 1 to 4, and feature 2
                                    ' then starts at slot 5.
                                    If totnumpix_infeature(actualfeatureno) = 1 Then
                                        feature_pixref_start(actualfeatureno) = totnumpixrefd
                                    End If

                                    ' Cells in the missing range still count toward
                                    ' totnumpix_infeature and stay in the stored list. Only their
                                    ' values are left out of pixval, and later calls test them
                                    ' again.
                                    If aPixValue >= missingvalue_from = True And aPixValue <= missingvalue_to = True Then
                                        'do nothing -makes cpu faster
                                    Else
                                        ' outPolynumpix counts only the values that reach the
                                        ' statistic, so it can be smaller than totnumpix_infeature
                                        ' for the same feature.
                                        outPolynumpix(actualfeatureno) += 1
                                        ' pixval is shared by all features. The first ReDim
                                        ' Preserve for a new feature shrinks it to one element, so
                                        ' values from the previous feature never reach the
                                        ' statistic. A feature that adds no value keeps the old
                                        ' contents, but then outPolynumpix is 0 and pixval is not
                                        ' read.
                                        ReDim Preserve pixval(0 To outPolynumpix(actualfeatureno) - 1)
                                        pixval(outPolynumpix(actualfeatureno) - 1) = aPixValue
                                    End If
                                End If
                                ' Moves to the next column's left edge whether or not this cell
                                ' was inside.
                                tempulxmap += imghdr1.xdim
                            Next colno
                            ' Moves to the next row's top edge. Map y decreases as row numbers
                            ' increase.
                            tempulymap2 = tempulymap2 - imghdr1.ydim
                        Next rowno
                    End If

                    ' At this point pixval holds exactly outPolynumpix values, since each accepted
                    ' value resized it to that count.
                    If outPolynumpix(actualfeatureno) <> 0 Then
                        ' ExtractionType codes are 1 average, 2 count, 3 maximum, 4 minimum, 5
                        ' median, 6 range, 7 standard deviation and 8 sum. Any other code leaves
                        ' the feature at 0, the initial value of outPolyValues.
                        Select Case ExtractionType
                            Case 1
                                outPolyValues(actualfeatureno) = _
                                ImageGlobalStatistics.Average(pixval, missingvalue_from)
                            Case 2
                                outPolyValues(actualfeatureno) = Count(pixval, _
                                                                       missingvalue_from)
                            Case 3
                                outPolyValues(actualfeatureno) = Maximum(pixval, _
                                                                        missingvalue_from)
                            Case 5
                                outPolyValues(actualfeatureno) = Median(pixval, _
                                                           missingvalue_from)
                            Case 4
                                outPolyValues(actualfeatureno) = Minimum(pixval, _
                                                                         missingvalue_from, _
                                                                         True)
                            Case 6
                                outPolyValues(actualfeatureno) = Range(pixval, _
                                                                       missingvalue_from, _
                                                                       True)
                            Case 7
                                outPolyValues(actualfeatureno) = StdDev(pixval, _
                                                                        missingvalue_from)
                            Case 8
                                outPolyValues(actualfeatureno) = Sum(pixval, _
                                                                    missingvalue_from)
                        End Select

                    Else
                        ' When no usable cell lies inside the polygon, the value is taken from the
                        ' single cell under the polygon centroid.
                        Dim thecentroid As MapPoint
                        ' The centroid is not stored between calls. The cached pass calls
                        ' PolygonCentroid again for any feature that falls back.
                        thecentroid = PolygonCentroid(the_map, actualfeatureno)
                        ' Dimensions (1, 2) give rows 0 to 1 and columns 0 to 2, so row 1 holds
                        ' the single point in the layout ExtractPointStats reads: x in column 1
                        ' and y in column 2.
                        Dim taBNAPoint(1, 2) As Double
                        ' ExtractPointStats writes the result at the point's number, 1, so the
                        ' array needs bounds 0 to 1.
                        Dim outvalue(1) As Double
                        taBNAPoint(1, 1) = thecentroid.x
                        taBNAPoint(1, 2) = thecentroid.y
                        ' Resolves to the Byte-array overload because aByteArray is Byte(), so the
                        ' centroid cell goes through the same in-range and missing-value rules as
                        ' any point.
                        ExtractPointStats(taBNAPoint, outvalue, aByteArray, _
                                          imghdr1, missingvalue_from, missingvalue_to)
                        ' ExtractPointStats returns missingvalue_from both for a centroid outside
                        ' the image and for a missing value. A single sample gives count 1 and
                        ' range 0, and its standard deviation is reported as missingvalue_from.
                        ' The other statistics equal the sample itself.
                        If outvalue(1) <> missingvalue_from Then
                            Select Case ExtractionType
                                Case 1, 3, 4, 5, 8
                                    outPolyValues(actualfeatureno) = outvalue(1)
                                Case 2
                                    outPolyValues(actualfeatureno) = 1
                                Case 6
                                    outPolyValues(actualfeatureno) = 0
                                Case 7
                                    outPolyValues(actualfeatureno) = missingvalue_from
                            End Select
                        Else
                            ' Reached for a centroid outside the image, a centroid cell in the
                            ' missing range, and a cell whose value equals missingvalue_from
                            ' exactly.
                            outPolyValues(actualfeatureno) = missingvalue_from
                        End If
                    End If
                    ' Only column firststack, added at the top of this call, is written. Earlier
                    ' columns keep their values.
                    outValues(actualfeatureno, firststack) = outPolyValues(actualfeatureno)
                    ' Progress per feature. Example: feature 5 of 20 gives 25.
                    PercentDone = (CDbl((actualfeatureno * 100)) / CDbl(the_map.NumFeatures))
                Else
                    ' A feature with no vertices is written as missingvalue_from and gets no
                    ' stored cells.
                    outValues(actualfeatureno, firststack) = missingvalue_from
                    PercentDone = (CDbl((actualfeatureno * 100)) / CDbl(the_map.NumFeatures))
                End If
            Next actualfeatureno
            ' Trims the index list to the cells actually found. Slot 0 is unused, so the upper
            ' bound equals the count.
            ReDim Preserve feature_pixref_ordered(0 To totnumpixrefd)

            ' Clearing the flag is what sends the next call to the cached branch, so the caller
            ' must pass the same variable back.
            First_ExtractPolygonStats_Run = False
            ' The first call returns here with its column already filled. The loop below runs only
            ' on later calls.
            Exit Sub
        End If

        ' The cached pass walks the features in the same order as the first call and reads each
        ' feature's run of stored indices, with no polygon tests.
        For targetfeatureno = 1 To the_map.NumFeatures
            If the_map.featureNumberOfVertices(targetfeatureno) <> 0 Then
                ' outPolynumpix is local and reset for each feature, so counts never carry over
                ' from one feature to the next.
                outPolynumpix(targetfeatureno) = 0
                ' For a feature with no stored cells this loop does not run, and the centroid path
                ' is used instead.
                For actualfeatureno = feature_pixref_start(targetfeatureno) To feature_pixref_start(targetfeatureno) + totnumpix_infeature(targetfeatureno) - 1
                    ' The stored index is applied directly to aByteArray, so the array passed on
                    ' this call must have the same dimensions as the one used on the first call.
                    aPixValue = aByteArray(feature_pixref_ordered(actualfeatureno))
                    ' The same inclusive missing-range test as the first pass, applied to this
                    ' call's cell values.
                    If aPixValue >= missingvalue_from And aPixValue <= missingvalue_to Then
                        'do nothing - repeated here for speed
                    Else
                        outPolynumpix(targetfeatureno) += 1
                        ' As in the first pass, the first accepted value of each feature shrinks
                        ' pixval to one element, which drops the previous feature's values.
                        ReDim Preserve pixval(0 To outPolynumpix(targetfeatureno) - 1)
                        pixval(outPolynumpix(targetfeatureno) - 1) = aPixValue
                    End If
                Next actualfeatureno

                If outPolynumpix(targetfeatureno) <> 0 Then
                    Select Case ExtractionType
                        Case 1
                            outPolyValues(targetfeatureno) = _
                            ImageGlobalStatistics.Average(pixval, missingvalue_from)
                        Case 2
                            outPolyValues(targetfeatureno) = Count(pixval, _
                                                                   missingvalue_from)

                        Case 3
                            outPolyValues(targetfeatureno) = Maximum(pixval, _
                                                                    missingvalue_from)
                        Case 5
                            outPolyValues(targetfeatureno) = Median(pixval, _
                                                       missingvalue_from)
                        Case 4
                            outPolyValues(targetfeatureno) = Minimum(pixval, _
                                                                     missingvalue_from, _
                                                                     True)
                        Case 6
                            outPolyValues(targetfeatureno) = Range(pixval, _
                                                                   missingvalue_from, _
                                                                   True)
                        Case 7
                            outPolyValues(targetfeatureno) = StdDev(pixval, _
                                                                    missingvalue_from)
                        Case 8
                            outPolyValues(targetfeatureno) = Sum(pixval, _
                                                                missingvalue_from)
                    End Select

                Else
                    Dim thecentroid As MapPoint
                    ' Each call recomputes the centroid, so a feature that falls back does so on
                    ' every call.
                    thecentroid = PolygonCentroid(the_map, targetfeatureno)
                    Dim taBNAPoint(1, 2) As Double
                    Dim outvalue(1) As Double
                    taBNAPoint(1, 1) = thecentroid.x
                    taBNAPoint(1, 2) = thecentroid.y
                    ExtractPointStats(taBNAPoint, outvalue, aByteArray, _
                                      imghdr1, missingvalue_from, missingvalue_to)
                    ' As in the first pass, a centroid result equal to missingvalue_from gives
                    ' missingvalue_from whatever the statistic.
                    If outvalue(1) <> missingvalue_from Then
                        Select Case ExtractionType
                            Case 1, 3, 4, 5, 8
                                outPolyValues(targetfeatureno) = outvalue(1)
                            Case 2
                                outPolyValues(targetfeatureno) = 1
                            Case 6
                                outPolyValues(targetfeatureno) = 0
                            Case 7
                                outPolyValues(targetfeatureno) = missingvalue_from
                        End Select
                    Else
                        outPolyValues(targetfeatureno) = missingvalue_from
                    End If
                End If
                ' Each call fills only its own new column of outValues.
                outValues(targetfeatureno, firststack) = _
                outPolyValues(targetfeatureno)
                PercentDone = (CDbl((targetfeatureno * 100)) / CDbl(the_map.NumFeatures))
            Else
                outValues(targetfeatureno, firststack) = missingvalue_from
                PercentDone = (CDbl((targetfeatureno * 100)) / CDbl(the_map.NumFeatures))
            End If
        Next targetfeatureno

    End Sub
    ''' <summary>
    ''' File-based form of the two-pass polygon statistic. The stored list holds 1-based byte
    ''' positions for FileGet rather than array indices. First_nBits records the bit depth those
    ''' positions were computed for, so that a later image of another depth can still be read.
    ''' </summary>
    Public Sub ExtractPolygonStats(ByVal imgfilename As String, _
                                   ByVal the_map As VectorMapSet, _
                                   ByRef outValues(,) As Double, _
                                   ByVal missingvalue_from As Integer, _
                                   ByVal missingvalue_to As Integer, _
                                   ByRef feature_pixref_ordered() As Integer, _
                                   ByRef feature_pixref_start() As Integer, _
                                   ByRef totnumpix_infeature() As Integer, _
                                   ByRef totnumpixrefd As Integer, _
                                   ByRef First_ExtractPolygonStats_Run As Boolean, _
                                   ByRef First_nBits As Integer, _
                                   Optional ByVal ExtractionType As Integer = 1)
        ' pixval holds one feature's accepted values at a time, as in the in-memory overloads.
        Dim pixval() As Double
        ' recordtoget carries the position, converted for this call's bit depth, into FileGet
        ' during the cached pass.
        Dim recordtoget As Integer
        Dim PU As New ProgrammingUtilities
        Dim rowcount As Integer

        ' aPixValue is a Double here because a cell may arrive as a Byte, Int16, Integer or
        ' Single, depending on nbits.
        Dim aPixValue As Double
        Dim colcount As Integer
        Dim targetfeatureno As Integer
        Dim actualfeatureno As Integer
        Dim vertexno As Integer
        Dim lcolno As Integer
        Dim toprowno As Integer
        Dim rcolno As Integer
        Dim bottomrowno As Integer
        ' A Nothing outValues is created with columns 0 and 1. The first result then goes into
        ' column 2, and columns 0 and 1 stay 0.
        If IsNothing(outValues) Then ReDim outValues(the_map.NumFeatures, 1)

        ' firststack is a Double used as an array bound, which VB converts to Integer. Example:
        ' outValues dimensioned (NumFeatures, 1) gives 2.
        Dim firststack As Double = outValues.GetUpperBound(1) + 1
        ReDim Preserve outValues(the_map.NumFeatures, firststack)

        ' The header of the file named on this call sets the depth, byte order and geometry used
        ' in both passes.
        Dim imgfilehdr As BilHeader = ReadBil_HeaderFile(imgfilename)
        ' FreeFile returns a file number that is not currently open, and FileOpen then binds that
        ' number to the image.
        Dim imgfilenumber As Integer = FreeFile()
        ' The file stays open through both branches and is closed at the end, since no branch
        ' exits early. The centroid fallback opens the same file again by name, which works
        ' because both opens use OpenShare.Shared.
        FileOpen(imgfilenumber, imgfilename, OpenMode.Binary, OpenAccess.Default, OpenShare.Shared)


        Dim totnumpix As Long = imgfilehdr.ncols * imgfilehdr.nrows
        If First_ExtractPolygonStats_Run = True Then
            ' Sized to one slot per cell. The doubling during the scan handles lists that grow
            ' beyond that.
            ReDim Preserve feature_pixref_ordered(0 To imgfilehdr.ncols * imgfilehdr.nrows - 1)
            ReDim Preserve totnumpix_infeature(0 To the_map.NumFeatures)
            ReDim Preserve feature_pixref_start(0 To the_map.NumFeatures)
        End If

        Dim outPolyValues(0 To the_map.NumFeatures) As Double
        Dim outPolynumpix(0 To the_map.NumFeatures) As Integer
        Dim tempulxmap As Double = imgfilehdr.ulxmap
        Dim tempulymap As Double
        Dim tempulymap2 As Double = imgfilehdr.ulymap
        Dim rowno As Integer
        Dim colno As Integer

        ' A first call scans the polygons and records byte positions. Otherwise the Else branch
        ' reads only the recorded positions.
        If First_ExtractPolygonStats_Run = True Then
            totnumpixrefd = 0

            ' A 1-bit header is recorded as 8 because such images are read here at one byte per
            ' cell.
            If imgfilehdr.nbits = 8 Or imgfilehdr.nbits = 1 Then
                First_nBits = 8
            ElseIf imgfilehdr.nbits = 16 Then
                ' First_nBits is set only on the first call. A depth other than 1, 8, 16, 32 or 33
                ' leaves it as the caller passed it.
                First_nBits = 16
            ElseIf imgfilehdr.nbits = 32 Then
                First_nBits = 32
            ElseIf imgfilehdr.nbits = 33 Then
                First_nBits = 33
            End If

            ' Features are numbered from 1, matching the per-feature arrays sized 0 to
            ' NumFeatures.
            For actualfeatureno = 1 To the_map.NumFeatures
                If the_map.featureNumberOfVertices(actualfeatureno) <> 0 Then
                    outPolynumpix(actualfeatureno) = 0
                    totnumpix_infeature(actualfeatureno) = 0
                    GetMapPolygonExtent(the_map.FeatureUL(actualfeatureno), _
                                        the_map.FeatureLR(actualfeatureno), _
                                        imgfilehdr, lcolno, toprowno, rcolno, bottomrowno)
                    tempulymap = (imgfilehdr.ulymap) - ((toprowno) * imgfilehdr.ydim)
                    tempulxmap = imgfilehdr.ulxmap + lcolno * imgfilehdr.xdim
                    tempulymap2 = tempulymap

                    ' As in the in-memory forms, a bounding box that reaches past any edge is not
                    ' scanned, and the feature goes to the centroid path.
                    If toprowno >= 0 And lcolno >= 0 And bottomrowno < imgfilehdr.nrows And rcolno < imgfilehdr.ncols Then
                        For rowno = toprowno To bottomrowno
                            tempulxmap = imgfilehdr.ulxmap + lcolno * imgfilehdr.xdim
                            For colno = lcolno To rcolno
                                ' The tested point is the cell's upper-left corner, so a cell
                                ' counts as inside when that corner lies inside the polygon.
                                If IsPointinMapPolygon(the_map, actualfeatureno, tempulxmap, tempulymap2) Then
                                    ' Exactly one of these buffers is filled for each cell, chosen
                                    ' by nbits, because FileGet reads as many bytes as its
                                    ' target's type holds.
                                    Dim bytedataval As Byte
                                    Dim intdataval As Int16
                                    Dim longdataval As Integer
                                    Dim singledataval As Single

                                    totnumpixrefd += 1
                                    ' Doubling the list when it fills, as in the in-memory
                                    ' overloads, keeps the entries already stored.
                                    If totnumpixrefd > feature_pixref_ordered.GetUpperBound(0) Then ReDim Preserve feature_pixref_ordered(0 To 2 * totnumpixrefd)

                                    ' Counted before the read branch, so the start test further on
                                    ' sees 1 on the feature's first cell.
                                    totnumpix_infeature(actualfeatureno) += 1
                                    If imgfilehdr.nbits = 8 Or imgfilehdr.nbits = 1 Then
                                        FileGet(imgfilenumber, bytedataval, rowno * imgfilehdr.ncols + colno + 1)
                                        ' Positions are 1-based, as FileGet in Binary mode
                                        ' requires. Example: ncols 10, row 2, column 3 gives index
                                        ' 23, stored as position 24 for 8-bit, 47 for 16-bit and
                                        ' 93 for 32 or 33.
                                        feature_pixref_ordered(totnumpixrefd) = rowno * imgfilehdr.ncols + colno + 1
                                        aPixValue = bytedataval
                                    ElseIf imgfilehdr.nbits = 16 Then
                                        ' Two bytes per cell at (index * 2) + 1, read as a signed
                                        ' 16-bit value.
                                        FileGet(imgfilenumber, intdataval, ((rowno * imgfilehdr.ncols + colno) * 2 + 1))
                                        If imgfilehdr.byteorder.ToLower = "m" Then
                                            intdataval = PU.Big2LitlEndian(intdataval)
                                        End If
                                        feature_pixref_ordered(totnumpixrefd) = (rowno * imgfilehdr.ncols + colno) * 2 + 1
                                        aPixValue = intdataval
                                    ElseIf imgfilehdr.nbits = 32 Then
                                        ' Four bytes per cell at (index * 4) + 1, read as a signed
                                        ' 32-bit Integer.
                                        FileGet(imgfilenumber, longdataval, ((rowno * imgfilehdr.ncols + colno) * 4 + 1))
                                        If imgfilehdr.byteorder.ToLower = "m" Then
                                            longdataval = PU.Big2LitlEndian(longdataval)
                                        End If
                                        feature_pixref_ordered(totnumpixrefd) = (rowno * imgfilehdr.ncols + colno) * 4 + 1
                                        aPixValue = longdataval
                                    ElseIf imgfilehdr.nbits = 33 Then
                                        ' nbits 33 is read as a Single and nbits 32 as an Integer.
                                        ' Both take 4 bytes, so they share one position formula.
                                        FileGet(imgfilenumber, singledataval, ((rowno * imgfilehdr.ncols + colno) * 4 + 1))
                                        If imgfilehdr.byteorder.ToLower = "m" Then
                                            singledataval = PU.Big2LitlEndian(singledataval)
                                        End If
                                        feature_pixref_ordered(totnumpixrefd) = (rowno * imgfilehdr.ncols + colno) * 4 + 1
                                        aPixValue = singledataval
                                    End If
                                    ' A feature's first stored cell records where its run begins
                                    ' in feature_pixref_ordered.
                                    If totnumpix_infeature(actualfeatureno) = 1 Then
                                        feature_pixref_start(actualfeatureno) = totnumpixrefd
                                    End If

                                    ' Inclusive missing-range test on the Double value, whatever
                                    ' type it was read as.
                                    If aPixValue >= missingvalue_from And aPixValue <= missingvalue_to Then
                                        'do nothing -makes cpu faster
                                    Else
                                        outPolynumpix(actualfeatureno) += 1
                                        ' The first accepted value of each feature shrinks the
                                        ' shared pixval to one element, so earlier features'
                                        ' values do not reach the statistic.
                                        ReDim Preserve pixval(0 To outPolynumpix(actualfeatureno) - 1)
                                        pixval(outPolynumpix(actualfeatureno) - 1) = aPixValue
                                    End If
                                End If
                                tempulxmap += imgfilehdr.xdim
                            Next colno
                            tempulymap2 = tempulymap2 - imgfilehdr.ydim
                        Next rowno
                    End If

                    ' pixval holds exactly outPolynumpix values here, one for each accepted cell.
                    If outPolynumpix(actualfeatureno) <> 0 Then
                        Select Case ExtractionType
                            Case 1
                                outPolyValues(actualfeatureno) = _
                                ImageGlobalStatistics.Average(pixval, missingvalue_from)
                            Case 2
                                outPolyValues(actualfeatureno) = Count(pixval, _
                                                                       missingvalue_from)
                            Case 3
                                outPolyValues(actualfeatureno) = Maximum(pixval, _
                                                                        missingvalue_from)
                            Case 5
                                outPolyValues(actualfeatureno) = Median(pixval, _
                                                           missingvalue_from)
                            Case 4
                                outPolyValues(actualfeatureno) = Minimum(pixval, _
                                                                         missingvalue_from, _
                                                                         True)
                            Case 6
                                outPolyValues(actualfeatureno) = Range(pixval, _
                                                                       missingvalue_from, _
                                                                       True)
                            Case 7
                                outPolyValues(actualfeatureno) = StdDev(pixval, _
                                                                        missingvalue_from)
                            Case 8
                                outPolyValues(actualfeatureno) = Sum(pixval, _
                                                                    missingvalue_from)
                        End Select

                    Else
                        Dim thecentroid As MapPoint
                        thecentroid = PolygonCentroid(the_map, actualfeatureno)
                        Dim taBNAPoint(1, 2) As Double
                        Dim outvalue(1) As Double
                        taBNAPoint(1, 1) = thecentroid.x
                        taBNAPoint(1, 2) = thecentroid.y
                        ' Resolves to the file-name overload of ExtractPointStats, which reads the
                        ' header and opens the file again for this single point.
                        ExtractPointStats(taBNAPoint, outvalue, imgfilename, _
                                          missingvalue_from, missingvalue_to)
                        ' A centroid value equal to missingvalue_from is treated as missing, as in
                        ' the in-memory forms.
                        If outvalue(1) <> missingvalue_from Then
                            Select Case ExtractionType
                                Case 1, 3, 4, 5, 8
                                    outPolyValues(actualfeatureno) = outvalue(1)
                                Case 2
                                    outPolyValues(actualfeatureno) = 1
                                Case 6
                                    outPolyValues(actualfeatureno) = 0
                                Case 7
                                    outPolyValues(actualfeatureno) = missingvalue_from
                            End Select
                        Else
                            outPolyValues(actualfeatureno) = missingvalue_from
                        End If
                    End If
                    ' Writes into the column added at the start of this call and leaves earlier
                    ' columns untouched.
                    outValues(actualfeatureno, firststack) = outPolyValues(actualfeatureno)
                    PercentDone = (CDbl((actualfeatureno * 100)) / CDbl(the_map.NumFeatures))
                Else
                    outValues(actualfeatureno, firststack) = missingvalue_from
                    PercentDone = (CDbl((actualfeatureno * 100)) / CDbl(the_map.NumFeatures))
                End If
            Next actualfeatureno
            ReDim Preserve feature_pixref_ordered(0 To totnumpixrefd)

            First_ExtractPolygonStats_Run = False
        Else

            ' Cached pass: only the stored positions are read, after conversion to this call's bit
            ' depth.
            For targetfeatureno = 1 To the_map.NumFeatures
                If the_map.featureNumberOfVertices(targetfeatureno) <> 0 Then

                    outPolynumpix(targetfeatureno) = 0
                    ' Walks each feature's run of stored positions, starting at its start slot and
                    ' covering totnumpix_infeature entries. A feature with no entries gives an
                    ' empty loop and falls back to the centroid.
                    For actualfeatureno = feature_pixref_start(targetfeatureno) To feature_pixref_start(targetfeatureno) + totnumpix_infeature(targetfeatureno) - 1
                        Dim bytedataval As Byte
                        Dim intdataval As Int16
                        Dim longdataval As Integer
                        Dim singledataval As Single

                        ' Only the byte width matters when converting positions, so 33 is folded
                        ' into 32 and a 1-bit image into 8. First_nBits is never 1, since the
                        ' first run stores 8 for it.
                        Dim readfrom As Integer = First_nBits
                        If readfrom = 33 Then
                            readfrom = 32
                        End If
                        ' readto comes from the header read on this call, so this file may differ
                        ' in depth from the one scanned on the first call.
                        Dim readto As Integer = imgfilehdr.nbits
                        If readto = 33 Then
                            readto = 32
                        End If
                        If readto = 1 Then readto = 8
                        ' preptofindpixel is a stored 1-based byte position for the first call's
                        ' depth.
                        Dim preptofindpixel As Integer = feature_pixref_ordered(actualfeatureno)
                        ' When the widths match, the stored position is used unchanged.
                        If readfrom / readto = 1 Then
                            recordtoget = preptofindpixel
                        End If
                        ' Doubling the cell width maps a position p = i*w + 1 to 2*i*w + 1, which
                        ' is p*2 - 1. Example: 8-bit position 24 (index 23) becomes 16-bit
                        ' position 47, and 16-bit position 47 becomes 32-bit position 93.
                        If readfrom / readto = 0.5 Then
                            recordtoget = preptofindpixel * 2 - 1
                        End If
                        ' Halving the width maps p = 2iw + 1 to iw + 1, which is (p + 1) \ 2 with
                        ' integer division. Example: 16-bit position 47 becomes 8-bit position 24.
                        If readfrom / readto = 2 Then
                            recordtoget = (preptofindpixel + 1) \ 2
                        End If
                        ' From 8-bit to 32-bit the width grows fourfold, giving p * 4 - 3.
                        ' Example: 8-bit position 24 becomes 93.
                        If readfrom / readto = 0.25 Then
                            recordtoget = preptofindpixel * 4 - 3
                        End If
                        ' From 32-bit to 8-bit the position becomes (p + 3) \ 4. Example: 32-bit
                        ' position 93 becomes 24.
                        If readfrom / readto = 4 Then
                            recordtoget = (preptofindpixel + 3) \ 4
                        End If


                        ' The read is chosen by this call's nbits, which matches the width the
                        ' position was just converted to.
                        If imgfilehdr.nbits = 8 Or imgfilehdr.nbits = 1 Then
                            FileGet(imgfilenumber, bytedataval, recordtoget)
                            aPixValue = bytedataval
                        ElseIf imgfilehdr.nbits = 16 Then
                            ' Two bytes are read as Int16 and then swapped when byteorder is m.
                            FileGet(imgfilenumber, intdataval, recordtoget)
                            If imgfilehdr.byteorder.ToLower = "m" Then
                                intdataval = PU.Big2LitlEndian(intdataval)
                            End If
                            aPixValue = intdataval
                        ElseIf imgfilehdr.nbits = 32 Then
                            FileGet(imgfilenumber, longdataval, recordtoget)
                            If imgfilehdr.byteorder.ToLower = "m" Then
                                longdataval = PU.Big2LitlEndian(longdataval)
                            End If
                            aPixValue = longdataval
                        ElseIf imgfilehdr.nbits = 33 Then
                            FileGet(imgfilenumber, singledataval, recordtoget)
                            If imgfilehdr.byteorder.ToLower = "m" Then
                                singledataval = PU.Big2LitlEndian(singledataval)
                            End If
                            aPixValue = singledataval
                        End If
                        ' Same inclusive missing-range test as the first pass.
                        If aPixValue >= missingvalue_from And aPixValue <= missingvalue_to Then
                            'do nothing - repeated here for speed
                        Else
                            outPolynumpix(targetfeatureno) += 1
                            ReDim Preserve pixval(0 To outPolynumpix(targetfeatureno) - 1)
                            pixval(outPolynumpix(targetfeatureno) - 1) = aPixValue
                        End If
                    Next actualfeatureno

                    If outPolynumpix(targetfeatureno) <> 0 Then
                        Select Case ExtractionType
                            Case 1
                                outPolyValues(targetfeatureno) = _
                                ImageGlobalStatistics.Average(pixval, missingvalue_from)
                            Case 2
                                outPolyValues(targetfeatureno) = Count(pixval, _
                                                                       missingvalue_from)

                            Case 3
                                outPolyValues(targetfeatureno) = Maximum(pixval, _
                                                                        missingvalue_from)
                            Case 5
                                outPolyValues(targetfeatureno) = Median(pixval, _
                                                           missingvalue_from)
                            Case 4
                                outPolyValues(targetfeatureno) = Minimum(pixval, _
                                                                         missingvalue_from, _
                                                                         True)
                            Case 6
                                outPolyValues(targetfeatureno) = Range(pixval, _
                                                                       missingvalue_from, _
                                                                       True)
                            Case 7
                                outPolyValues(targetfeatureno) = StdDev(pixval, _
                                                                        missingvalue_from)
                            Case 8
                                outPolyValues(targetfeatureno) = Sum(pixval, _
                                                                    missingvalue_from)
                        End Select

                    Else
                        Dim thecentroid As MapPoint
                        thecentroid = PolygonCentroid(the_map, targetfeatureno)
                        Dim taBNAPoint(1, 2) As Double
                        Dim outvalue(1) As Double
                        taBNAPoint(1, 1) = thecentroid.x
                        taBNAPoint(1, 2) = thecentroid.y
                        ' The centroid fallback opens the same file a second time by name, through
                        ' the file-name overload, while this method still holds it open.
                        ExtractPointStats(taBNAPoint, outvalue, imgfilename, _
                                          missingvalue_from, missingvalue_to)
                        If outvalue(1) <> missingvalue_from Then
                            Select Case ExtractionType
                                Case 1, 3, 4, 5, 8
                                    outPolyValues(targetfeatureno) = outvalue(1)
                                Case 2
                                    outPolyValues(targetfeatureno) = 1
                                Case 6
                                    outPolyValues(targetfeatureno) = 0
                                Case 7
                                    outPolyValues(targetfeatureno) = missingvalue_from
                            End Select
                        Else
                            outPolyValues(targetfeatureno) = missingvalue_from
                        End If
                    End If
                    outValues(targetfeatureno, firststack) = _
                    outPolyValues(targetfeatureno)
                    PercentDone = (CDbl((targetfeatureno * 100)) / CDbl(the_map.NumFeatures))
                Else
                    outValues(targetfeatureno, firststack) = missingvalue_from
                    PercentDone = (CDbl((targetfeatureno * 100)) / CDbl(the_map.NumFeatures))
                End If
            Next targetfeatureno
        End If

        ' Releases the file number so that FreeFile can hand it out again.
        FileClose(imgfilenumber)

    End Sub


    ''' <summary>
    ''' Int16 in-memory form of the two-pass polygon statistic. The stored entries are indices into
    ''' aShortArray, so later calls must pass an array of the same size.
    ''' </summary>
    Public Sub ExtractPolygonStats(ByRef aShortArray() As Int16, _
                                   ByVal imghdr1 As BilHeader, _
                                   ByVal the_map As VectorMapSet, _
                                   ByRef outValues(,) As Double, _
                                   ByVal missingvalue_from As Integer, _
                                   ByVal missingvalue_to As Integer, _
                                   ByRef feature_pixref_ordered() As Integer, _
                                   ByRef feature_pixref_start() As Integer, _
                                   ByRef totnumpix_infeature() As Integer, _
                                   ByRef totnumpixrefd As Integer, _
                                   ByRef First_ExtractPolygonStats_Run As Boolean, _
                                   Optional ByVal ExtractionType As Integer = 1)

        Dim pixval() As Double
        Dim PU As New ProgrammingUtilities
        Dim rowcount As Integer
        Dim colcount As Integer
        Dim targetfeatureno As Integer
        Dim actualfeatureno As Integer
        Dim vertexno As Integer
        Dim lcolno As Integer
        Dim toprowno As Integer
        Dim rcolno As Integer
        Dim bottomrowno As Integer

        Dim totnumpix As Long = imghdr1.ncols * imghdr1.nrows
        ' As in the Byte form, only the first call sizes the lookup arrays.
        If First_ExtractPolygonStats_Run = True Then
            ReDim Preserve feature_pixref_ordered(0 To imghdr1.ncols * imghdr1.nrows - 1)
            ReDim Preserve totnumpix_infeature(0 To the_map.NumFeatures)
            ReDim Preserve feature_pixref_start(0 To the_map.NumFeatures)
        End If


        ' aPixValue is Int16, so negative cell values reach the missing-range test with their
        ' sign.
        Dim aPixValue As Int16
        Dim outPolyValues(0 To the_map.NumFeatures) As Double
        Dim outPolynumpix(0 To the_map.NumFeatures) As Integer
        ' outValues must already be allocated, with its first bound equal to NumFeatures. This
        ' grows it by one column. Example: an upper bound of 4 in dimension 1 gives firststack 5.
        Dim firststack As Double = outValues.GetUpperBound(1) + 1
        ReDim Preserve outValues(the_map.NumFeatures, firststack)

        Dim tempulxmap As Double = imghdr1.ulxmap
        Dim tempulymap As Double
        Dim tempulymap2 As Double = imghdr1.ulymap
        Dim rowno As Integer
        Dim colno As Integer

        If First_ExtractPolygonStats_Run = True Then
            totnumpixrefd = 0
            For actualfeatureno = 1 To the_map.NumFeatures
                If the_map.featureNumberOfVertices(actualfeatureno) <> 0 Then
                    outPolynumpix(actualfeatureno) = 0
                    totnumpix_infeature(actualfeatureno) = 0
                    GetMapPolygonExtent(the_map.FeatureUL(actualfeatureno), _
                                        the_map.FeatureLR(actualfeatureno), _
                                        imghdr1, lcolno, toprowno, rcolno, bottomrowno)
                    tempulymap = (imghdr1.ulymap) - ((toprowno) * imghdr1.ydim)
                    tempulxmap = imghdr1.ulxmap + lcolno * imghdr1.xdim
                    tempulymap2 = tempulymap

                    If toprowno >= 0 And lcolno >= 0 And bottomrowno < imghdr1.nrows And rcolno < imghdr1.ncols Then
                        For rowno = toprowno To bottomrowno
                            tempulxmap = imghdr1.ulxmap + lcolno * imghdr1.xdim
                            For colno = lcolno To rcolno
                                If IsPointinMapPolygon(the_map, actualfeatureno, tempulxmap, tempulymap2) Then
                                    ' Row-major 0-based index into aShortArray. Example: row 1,
                                    ' column 4 with ncols 6 gives 10.
                                    aPixValue = aShortArray(rowno * imghdr1.ncols + colno)
                                    totnumpixrefd += 1
                                    ' Doubling when the list fills keeps the entries already
                                    ' stored.
                                    If totnumpixrefd > feature_pixref_ordered.GetUpperBound(0) Then ReDim Preserve feature_pixref_ordered(0 To 2 * totnumpixrefd)
                                    totnumpix_infeature(actualfeatureno) += 1
                                    ' The stored value is the 0-based index into aShortArray,
                                    ' written from slot 1 on.
                                    feature_pixref_ordered(totnumpixrefd) = (rowno * imghdr1.ncols + colno)
                                    If totnumpix_infeature(actualfeatureno) = 1 Then
                                        feature_pixref_start(actualfeatureno) = totnumpixrefd
                                    End If

                                    ' The "= True" compares the Boolean result of each comparison,
                                    ' so this is the same inclusive test as the cached pass.
                                    If aPixValue >= missingvalue_from = True And aPixValue <= missingvalue_to = True Then
                                        'do nothing -makes cpu faster
                                    Else
                                        outPolynumpix(actualfeatureno) += 1
                                        ReDim Preserve pixval(0 To outPolynumpix(actualfeatureno) - 1)
                                        pixval(outPolynumpix(actualfeatureno) - 1) = aPixValue
                                    End If
                                End If
                                tempulxmap += imghdr1.xdim
                            Next colno
                            tempulymap2 = tempulymap2 - imghdr1.ydim
                        Next rowno
                    End If

                    ' pixval holds exactly outPolynumpix values for this feature.
                    If outPolynumpix(actualfeatureno) <> 0 Then
                        Select Case ExtractionType
                            Case 1
                                outPolyValues(actualfeatureno) = _
                                ImageGlobalStatistics.Average(pixval, missingvalue_from)
                            Case 2
                                outPolyValues(actualfeatureno) = Count(pixval, _
                                                                       missingvalue_from)
                            Case 3
                                outPolyValues(actualfeatureno) = Maximum(pixval, _
                                                                        missingvalue_from)
                            Case 5
                                outPolyValues(actualfeatureno) = Median(pixval, _
                                                           missingvalue_from)
                            Case 4
                                outPolyValues(actualfeatureno) = Minimum(pixval, _
                                                                         missingvalue_from, _
                                                                         True)
                            Case 6
                                outPolyValues(actualfeatureno) = Range(pixval, _
                                                                       missingvalue_from, _
                                                                       True)
                            Case 7
                                outPolyValues(actualfeatureno) = StdDev(pixval, _
                                                                        missingvalue_from)
                            Case 8
                                outPolyValues(actualfeatureno) = Sum(pixval, _
                                                                    missingvalue_from)
                        End Select

                    Else
                        Dim thecentroid As MapPoint
                        thecentroid = PolygonCentroid(the_map, actualfeatureno)
                        Dim taBNAPoint(1, 2) As Double
                        Dim outvalue(1) As Double
                        taBNAPoint(1, 1) = thecentroid.x
                        taBNAPoint(1, 2) = thecentroid.y
                        ' Resolves to the Int16-array overload of ExtractPointStats, whose
                        ' missing-range mapping then applies to the centroid cell.
                        ExtractPointStats(taBNAPoint, outvalue, aShortArray, _
                                          imghdr1, missingvalue_from, missingvalue_to)
                        If outvalue(1) <> missingvalue_from Then
                            Select Case ExtractionType
                                Case 1, 3, 4, 5, 8
                                    outPolyValues(actualfeatureno) = outvalue(1)
                                Case 2
                                    outPolyValues(actualfeatureno) = 1
                                Case 6
                                    outPolyValues(actualfeatureno) = 0
                                Case 7
                                    outPolyValues(actualfeatureno) = missingvalue_from
                            End Select
                        Else
                            outPolyValues(actualfeatureno) = missingvalue_from
                        End If
                    End If
                    ' Only this call's new column is written.
                    outValues(actualfeatureno, firststack) = outPolyValues(actualfeatureno)
                    PercentDone = (CDbl((actualfeatureno * 100)) / CDbl(the_map.NumFeatures))
                Else
                    outValues(actualfeatureno, firststack) = missingvalue_from
                    PercentDone = (CDbl((actualfeatureno * 100)) / CDbl(the_map.NumFeatures))
                End If
            Next actualfeatureno
            ReDim Preserve feature_pixref_ordered(0 To totnumpixrefd)

            First_ExtractPolygonStats_Run = False
            Exit Sub
        End If

        ' Cached pass over the stored indices, with no polygon tests.
        For targetfeatureno = 1 To the_map.NumFeatures
            If the_map.featureNumberOfVertices(targetfeatureno) <> 0 Then
                outPolynumpix(targetfeatureno) = 0
                For actualfeatureno = feature_pixref_start(targetfeatureno) To feature_pixref_start(targetfeatureno) + totnumpix_infeature(targetfeatureno) - 1
                    ' Each stored entry is a 0-based index applied straight to aShortArray, so
                    ' this call's array must have the same layout as the first call's.
                    aPixValue = aShortArray(feature_pixref_ordered(actualfeatureno))
                    If aPixValue >= missingvalue_from And aPixValue <= missingvalue_to Then
                        'do nothing - repeated here for speed
                    Else
                        outPolynumpix(targetfeatureno) += 1
                        ReDim Preserve pixval(0 To outPolynumpix(targetfeatureno) - 1)
                        pixval(outPolynumpix(targetfeatureno) - 1) = aPixValue
                    End If
                Next actualfeatureno

                If outPolynumpix(targetfeatureno) <> 0 Then
                    Select Case ExtractionType
                        Case 1
                            outPolyValues(targetfeatureno) = _
                            ImageGlobalStatistics.Average(pixval, missingvalue_from)
                        Case 2
                            outPolyValues(targetfeatureno) = Count(pixval, _
                                                                   missingvalue_from)

                        Case 3
                            outPolyValues(targetfeatureno) = Maximum(pixval, _
                                                                    missingvalue_from)
                        Case 5
                            outPolyValues(targetfeatureno) = Median(pixval, _
                                                       missingvalue_from)
                        Case 4
                            outPolyValues(targetfeatureno) = Minimum(pixval, _
                                                                     missingvalue_from, _
                                                                     True)
                        Case 6
                            outPolyValues(targetfeatureno) = Range(pixval, _
                                                                   missingvalue_from, _
                                                                   True)
                        Case 7
                            outPolyValues(targetfeatureno) = StdDev(pixval, _
                                                                    missingvalue_from)
                        Case 8
                            outPolyValues(targetfeatureno) = Sum(pixval, _
                                                                missingvalue_from)
                    End Select

                Else
                    Dim thecentroid As MapPoint
                    thecentroid = PolygonCentroid(the_map, targetfeatureno)
                    Dim taBNAPoint(1, 2) As Double
                    Dim outvalue(1) As Double
                    taBNAPoint(1, 1) = thecentroid.x
                    taBNAPoint(1, 2) = thecentroid.y
                    ' The centroid fallback samples this call's aShortArray.
                    ExtractPointStats(taBNAPoint, outvalue, aShortArray, _
                                      imghdr1, missingvalue_from, missingvalue_to)
                    If outvalue(1) <> missingvalue_from Then
                        Select Case ExtractionType
                            Case 1, 3, 4, 5, 8
                                outPolyValues(targetfeatureno) = outvalue(1)
                            Case 2
                                outPolyValues(targetfeatureno) = 1
                            Case 6
                                outPolyValues(targetfeatureno) = 0
                            Case 7
                                outPolyValues(targetfeatureno) = missingvalue_from
                        End Select
                    Else
                        outPolyValues(targetfeatureno) = missingvalue_from
                    End If
                End If
                outValues(targetfeatureno, firststack) = _
                outPolyValues(targetfeatureno)
                PercentDone = (CDbl((targetfeatureno * 100)) / CDbl(the_map.NumFeatures))
            Else
                outValues(targetfeatureno, firststack) = missingvalue_from
                PercentDone = (CDbl((targetfeatureno * 100)) / CDbl(the_map.NumFeatures))
            End If
        Next targetfeatureno

    End Sub
    ''' <summary>
    ''' Zonal statistics. Every distinct value of the zone raster outside the missing range forms
    ''' one zone. For each listed layer, the chosen statistic is taken over the layer cells that
    ''' fall in that zone. ListArray holds the file paths in row 2.
    ''' </summary>
    Public Sub ExtractRasterZonalStats(ByVal ListArray(,) As String, _
                                       ByVal zonesmapfile As String, _
                                       ByRef outValues(,) As Double, _
                                       ByRef CorrespondingoutValueZones() As Integer, _
                                       ByVal missingvalue_from As Integer, _
                                       ByVal missingvalue_to As Integer, _
                                       ByRef feature_pixref_ordered() As Integer, _
                                       ByRef feature_pixref_start() As Integer, _
                                       ByRef totnumpix_infeature() As Integer, _
                                       ByRef totnumpixrefd As Integer, _
                                       ByRef First_ExtractPolygonStats_Run As Boolean, _
                                       Optional ByVal ExtractionType As Integer = 1)

        Dim uvalues_array() As Integer 'these values will be placed into one column
        ' The zone map's header is the grid that every layer must match.
        Dim zmaphdr As BilHeader = ReadBil_HeaderFile(zonesmapfile)
        Dim uvi As Integer
        Dim countarray(,) As Integer 'count the values in each layer for each zone
        Dim tempzonesvaluearray() As Short
        Dim ifound As Boolean
        Dim dumpdata As Integer
        Dim i, j, k As Integer
        ' Number of distinct zones found so far. It sizes uvalues_array and countarray and ends up
        ' as the row count of outValues.
        Dim uvalues_array_track As Integer
        Dim imghdr As BilHeader

        ' Every layer must be collocated with the zone map. If any is not, a message is shown,
        ' outValues is set to Nothing and nothing is computed.
        For i = 1 To ListArray.GetUpperBound(1)
            ' Paths are taken from row 2 of ListArray, in columns 1 to its upper bound.
            Dim imghdr2 As BilHeader = ReadBil_HeaderFile(ListArray(2, i))
            If ImageCompare.Image1IsCollocatedWithImage2(zmaphdr, imghdr2) = False Then
                MsgBox("Some of the images in the list file are not exactly " & _
                       "collocated with the master file). This procedure " & _
                       "cannot continue")
                outValues = Nothing
                Exit Sub
            End If
        Next i

        Dim tot_grids As Integer
        ' One output column per listed layer.
        tot_grids = ListArray.GetUpperBound(1)

        ' The list starts with one element. The first zone found is placed at index 0 because the
        ' search loop runs from 0 to -1 and the ifound branch then rewrites element 0.
        ReDim uvalues_array(0 To 0)
        ' The zone map is read as Int16, so zone codes are 16-bit values.
        ReadAnyBilImageTo1D_ShortArray(zonesmapfile, tempzonesvaluearray)
        ifound = False

        ' Each zone cell is visited once, in row-major order.
        For pixelno As Integer = 0 To tempzonesvaluearray.GetUpperBound(0)
            ifound = False
            ' Zone cells in the missing range belong to no zone.
            If tempzonesvaluearray(pixelno) >= missingvalue_from And _
                tempzonesvaluearray(pixelno) <= missingvalue_to Then
                'do nothing - this may speed up the processing
            Else
                If IsNothing(uvalues_array) Then
                    uvalues_array_track += 1
                    ReDim uvalues_array(0 To uvalues_array_track - 1)
                    ReDim countarray(0 To tot_grids - 1, 0 To uvalues_array_track - 1)
                    uvalues_array(uvalues_array_track - 1) = tempzonesvaluearray(pixelno)
                    countarray(0, uvalues_array_track - 1) = 1
                End If
                If IsNothing(uvalues_array) = False Then
                    ' A linear search of the zones found so far. Zones are therefore listed in the
                    ' order they first appear in a row-major scan of the zone map.
                    For uvi = 0 To uvalues_array_track - 1
                        ' Zone values are compared exactly, as Int16 values.
                        If uvalues_array(uvi) = tempzonesvaluearray(pixelno) Then
                            ifound = True
                            countarray(0, uvi) += 1
                            Exit For
                        End If
                    Next
                    If ifound = False Then 'see if it already exists
                        'Only if it does not exist, 
                        '    then add the value to the list
                        uvalues_array_track += 1
                        ' Example: zone cells 5, 5, 7 in scan order give uvalues_array (5, 7). A
                        ' later 5 is found at index 0 and does not grow the list.
                        ReDim Preserve uvalues_array(0 To uvalues_array_track - 1)
                        uvalues_array(uvalues_array_track - 1) = tempzonesvaluearray(pixelno)
                        ' ReDim Preserve can change only the last dimension, which here is the
                        ' zone index, so the layer dimension stays 0 to tot_grids - 1.
                        ReDim Preserve countarray(0 To tot_grids - 1, 0 To uvalues_array_track - 1)
                        countarray(0, uvalues_array_track - 1) = 1
                    End If
                End If
            End If
        Next pixelno

        ' CorrespondingoutValueZones(k) is the zone value for row k of outValues. When no zone
        ' cell lies outside the missing range, outValues gets zero rows while this array still
        ' holds the single element allocated above.
        CorrespondingoutValueZones = uvalues_array

        ' zonehdr is read again from the same file and is the grid that each layer is resampled
        ' to.
        Dim zonehdr As BilHeader = ReadBil_HeaderFile(zonesmapfile)
        ' Rows are zones and columns are layers, both counted from 0.
        ReDim outValues(0 To uvalues_array_track - 1, 0 To tot_grids - 1)
        ' The outer loop runs over layers and the inner loop over zones, so outValues(uvi,
        ' layerno) is filled one column at a time.
        For layerno As Integer = 0 To tot_grids - 1
            For uvi = 0 To uvalues_array_track - 1

                Dim tempoutpixels() As Int16
                Dim zonepixels() As Int16

                ' The loop below pairs element n of tempoutpixels with element n of
                ' tempzonesvaluearray, so the layer is read against zonehdr. This call sits inside
                ' the zone loop, so each layer is read once per zone.
                ReadClipResampleAnyBilImageTo1DArray(ListArray(2, layerno + 1), _
                                                     zonehdr, _
                                                     tempoutpixels, _
                                                     -9999999, -9999999, -9999)
                ' A Nothing result ends the whole run. Cells already written keep their values,
                ' and the rest of outValues stays 0.
                If IsNothing(tempoutpixels) Then
                    MsgBox("The file of predictants does not completely cover " & _
                           "the area of the zone file, and the prediction " & _
                           "cannot continue. Please rectify this.", _
                           MsgBoxStyle.Exclamation)
                    Exit Sub
                End If

                'Now, collect all the values of the zone represented in 
                '   uvalues_array(uvi)
                Dim countkeeper As Integer = 0
                Dim tempresultvalue As Double
                ' Every zone cell is scanned again for each zone and layer, so the work grows with
                ' cells times zones times layers.
                For pixelno As Integer = 0 To tempzonesvaluearray.GetUpperBound(0)
                    ' Only cells whose zone code equals this zone exactly are gathered.
                    If tempzonesvaluearray(pixelno) = uvalues_array(uvi) Then
                        ' Grows by one element for each matching cell. Example: the third match
                        ' has countkeeper 2 and resizes the array to 0 to 2.
                        ReDim Preserve zonepixels(0 To (countkeeper))
                        zonepixels(countkeeper) = tempoutpixels(pixelno)
                        countkeeper += 1

                    End If
                Next pixelno
                ' The statistic sees only this zone's cells in this layer.
                tempresultvalue = calcvariedglobalstats(zonepixels, _
                                                        missingvalue_from, _
                                                        missingvalue_to, _
                                                        ExtractionType)

                ' Row uvi matches CorrespondingoutValueZones(uvi), and column layerno matches list
                ' entry layerno + 1.
                outValues(uvi, layerno) = tempresultvalue
            Next uvi
        Next layerno

    End Sub

    ''' <summary>
    ''' Applies the statistic chosen by ExtractionType, with the same codes as ExtractPolygonStats,
    ''' to an Int16 array. A Nothing or empty array returns missingvalue_from, and an unknown code
    ''' returns 0. Only missingvalue_from is passed on to the statistic functions.
    ''' </summary>
    Public Function calcvariedglobalstats(ByVal values_array() As Int16, _
                                          ByVal missingvalue_from As Integer, _
                                          ByVal missingvalue_to As Integer, _
                                          Optional ByVal ExtractionType As Integer = 1) As Double

        ' AndAlso stops at the first False, so Length is not read when the array is Nothing.
        If IsNothing(values_array) = False AndAlso values_array.Length <> 0 Then
            Select Case ExtractionType
                Case 1
                    calcvariedglobalstats = _
                                      ImageGlobalStatistics.Average(values_array, _
                                                                      missingvalue_from)
                Case 2
                    calcvariedglobalstats = _
                                      ImageGlobalStatistics.Count(values_array, _
                                                                      missingvalue_from)

                Case 3
                    calcvariedglobalstats = _
                                      ImageGlobalStatistics.Maximum(values_array, _
                                                              missingvalue_from, True)
                Case 5
                    calcvariedglobalstats = _
                                      ImageGlobalStatistics.Median(values_array, _
                                                                     missingvalue_from)
                Case 4
                    calcvariedglobalstats = _
                                      ImageGlobalStatistics.Minimum(values_array, _
                                                               missingvalue_from, True)
                Case 6
                    calcvariedglobalstats = _
                                      ImageGlobalStatistics.Range(values_array, _
                                                           missingvalue_from, True)
                Case 7
                    calcvariedglobalstats = ImageGlobalStatistics.StdDev(values_array, _
                                                                      missingvalue_from)
                Case 8
                    calcvariedglobalstats = ImageGlobalStatistics.Sum(values_array, _
                                                                     missingvalue_from)
            End Select
        Else
            ' The function's name serves as its return variable. With no values it returns
            ' missingvalue_from, so an empty input looks the same as a missing cell.
            calcvariedglobalstats = missingvalue_from
        End If

    End Function

    ''' <summary>
    ''' Writes a table with a header of "Name, " followed by one column per layer, each named after
    ''' its file without extension. Then comes one line per feature with its name and the values
    ''' rounded to 2 decimals.
    ''' </summary>
    Public Sub ExtractPolygonStats(ByVal listFile As String, _
                                   ByVal the_map As VectorMapSet, _
                                   ByVal outfile As String, _
                                   ByVal missingvalue_from As Integer, _
                                   ByVal missingvalue_to As Integer, _
                                   Optional ByVal ExtractionType As Integer = 1)
        Dim PU As New ProgrammingUtilities
        Dim outfilenumber = FreeFile()
        ' Every separator in the file is followed by a space.
        Dim RegionListSeparator As String = GetRegionListSeparator() & " "

        ' Row 2 of the list array holds the layer paths, in columns 1 to NumLayers.
        Dim LayerListArray(,) As String = ReadListFileToArray(listFile)
        Dim outvalues(LayerListArray.GetUpperBound(1), _
                      the_map.NumFeatures) As Double
        Dim countera As Integer
        Dim counterb As Integer
        Dim NumLayers As Integer = LayerListArray.GetUpperBound(1)
        ' The title arrays are indexed 1 to NumLayers, and slot 0 stays empty.
        Dim TitleDataArray(NumLayers) As String
        Dim TitleLayerArray(NumLayers) As String
        Dim afilename As String
        For counterb = 1 To NumLayers
            TitleDataArray(counterb) = LayerListArray(2, counterb)
            ' GetFileNameWithoutExtension drops the folder and the extension. Example:
            ' data/rain.bil gives rain.
            TitleLayerArray(counterb) = System.IO.Path.GetFileNameWithoutExtension(LayerListArray(2, counterb))
        Next counterb

        ' Resolves to the list-array overload that takes a VectorMapSet. That overload replaces
        ' outvalues with its own array, indexed (layer, feature) from 1.
        ExtractPolygonStats(LayerListArray, _
                            the_map, _
                            outvalues, _
                            missingvalue_from, _
                            missingvalue_to, _
                            ExtractionType)

        ' A fresh file number is taken after the extraction, because the extraction opens and
        ' closes files of its own.
        outfilenumber = FreeFile()
        ' OpenMode.Output replaces any existing file.
        FileOpen(outfilenumber, outfile, OpenMode.Output)

        ' Print writes without a line ending, so the header builds up on one line.
        Print(outfilenumber, "Name, ")
        ' The last layer is printed outside the loop so that the line ends with vbCrLf instead of
        ' a separator.
        For counterb = 1 To NumLayers - 1
            Print(outfilenumber, TitleLayerArray(counterb) & RegionListSeparator)
        Next counterb
        ' With NumLayers 1 the loop does nothing, and this prints the only title.
        Print(outfilenumber, TitleLayerArray(NumLayers) & vbCrLf)

        ' One line per feature, in feature order from 1 to NumFeatures.
        For countera = 1 To the_map.NumFeatures
            ' Feature names are taken from row 1 of Featurenames.
            Print(outfilenumber, the_map.Featurenames(1, countera) & _
                  RegionListSeparator)
            For counterb = 1 To NumLayers - 1
                ' Each value is read from outvalues(layer, feature), as the extraction returned
                ' it, and rounded with Math.Round to 2 decimals.
                Print(outfilenumber, Round(outvalues(counterb, countera), 2) & _
                      RegionListSeparator)
            Next counterb
            Print(outfilenumber, Round(outvalues(NumLayers, countera), 2) & _
                  vbCrLf)
        Next countera
        ' Closing flushes the text to outfile.
        FileClose(outfilenumber)
    End Sub
    ''' <summary>
    ''' Reads the vector file and passes the parsed map to the list-array overload.
    ''' </summary>
    Public Sub ExtractPolygonStats(ByVal aListArray(,) As String, _
                                   ByVal mapfile As String, _
                                   ByRef outArray(,) As Double, _
                                   ByVal missingvalue_from As Integer, _
                                   ByVal missingvalue_to As Integer, _
                                   Optional ByVal ExtractionType As Integer = 1)
        Dim the_map As VectorMapSet
        ' ReadVectorFile fills the_map through its ByRef argument before the hand-off.
        ReadVectorFile(the_map, mapfile)
        ExtractPolygonStats(aListArray, the_map, outArray, _
                            missingvalue_from, missingvalue_to, ExtractionType)
    End Sub
    ''' <summary>
    ''' Multi-layer polygon statistic that reads every layer from disk. The first layer decides
    ''' which cells lie in each polygon, and later layers reuse those byte positions without any
    ''' polygon tests. outArray comes back indexed (layer, feature), with row 0 and column 0 unused.
    ''' </summary>
    Public Sub ExtractPolygonStats(ByVal aListArray(,) As String, _
                                   ByVal the_map As VectorMapSet, _
                                   ByRef outArray(,) As Double, _
                                   ByVal missingvalue_from As Integer, _
                                   ByVal missingvalue_to As Integer, _
                                   Optional ByVal ExtractionType As Integer = 1)

        Dim PU As New ProgrammingUtilities

        ' This first FreeFile value is replaced inside the layer loop, where each layer takes its
        ' own number.
        Dim filenumber As Integer = FreeFile()

        ' Layers are columns 1 to totnumvariables of aListArray.
        Dim totnumvariables As Integer = aListArray.GetUpperBound(1)
        Dim TitleDataArray(totnumvariables) As String
        Dim TitleLayerArray(totnumvariables) As String
        Dim afilename As String
        Dim varindex As Integer
        For varindex = 1 To totnumvariables
            TitleDataArray(varindex) = aListArray(2, varindex)
            TitleLayerArray(varindex) = System.IO.Path.GetFileNameWithoutExtension(aListArray(2, varindex))
        Next varindex


        ' All geometry, and the byte order used for 16-bit reads, come from the first listed
        ' image. Every other layer must share its grid, bit depth and byte order, or the stored
        ' positions will not address the same cells.
        Dim imghdr1 As BilHeader = ReadBil_HeaderFile(TitleDataArray(1))
        ' Both arrays are indexed (layer, feature) from 1, and row 0 and column 0 stay unused.
        Dim outPolyValues(totnumvariables, the_map.NumFeatures) As Double
        ' outPolynumpix is kept per layer and per feature, while pixval is shared and reshaped for
        ' each feature.
        Dim outPolynumpix(totnumvariables, the_map.NumFeatures) As Integer
        Dim listlayerno As Integer

        Dim totnumpix As Long = imghdr1.ncols * imghdr1.nrows
        ' The lookup arrays are local, so nothing is cached across calls. The first layer builds
        ' them, and later layers of the same call reuse them.
        Dim feature_pixref_start(0 To the_map.NumFeatures) As Integer
        ' totnumpix_infeature is Long here, unlike the Integer arrays passed ByRef to the other
        ' overloads.
        Dim totnumpix_infeature(0 To the_map.NumFeatures) As Long
        ' Starts with one slot per cell of the first image and grows by doubling when polygons
        ' overlap.
        Dim feature_pixref_ordered(0 To (imghdr1.ncols * imghdr1.nrows - 1)) As Integer
        Dim vertexcount As Integer
        Dim colcount As Integer
        Dim targetfeatureno As Integer
        Dim actualfeatureno As Integer
        Dim vertexno As Integer
        Dim v As Double
        Dim lcolno As Integer
        Dim toprowno As Integer
        Dim rcolno As Integer
        Dim bottomrowno As Integer
        Dim rowno As Integer
        Dim colno As Integer

        Dim tempulxmap As Double = imghdr1.ulxmap
        Dim tempulymap As Double
        Dim tempulymap2 As Double = imghdr1.ulymap
        Dim pixval() As Double
        Dim aPixValue As Double
        ' Running count of stored positions. Entries go into slots 1 to totnumpixrefd.
        Dim totnumpixrefd As Integer
        Dim ishort As Int16
        Dim ibyte As Byte
        For listlayerno = 1 To totnumvariables
            ' imghdr2 is consulted only for this layer's nbits. Geometry and byte order come from
            ' imghdr1.
            Dim imghdr2 As BilHeader = ReadBil_HeaderFile(aListArray(2, listlayerno))
            ' Each layer gets its own file number, which FileClose releases at the end of its
            ' iteration.
            filenumber = FreeFile()
            ' Binary mode with record length -1, so the third argument of FileGet is a 1-based
            ' byte position.
            FileOpen(filenumber, _
                     aListArray(2, listlayerno), _
                     OpenMode.Binary, _
                     OpenAccess.Default, _
                     OpenShare.Shared, _
                     -1)
            ' The first layer scans the polygons and records positions, and later layers take the
            ' Else branch.
            If listlayerno = 1 Then
                totnumpixrefd = 0
                For targetfeatureno = 1 To the_map.NumFeatures
                    If the_map.featureNumberOfVertices(targetfeatureno) <> 0 Then
                        totnumpix_infeature(targetfeatureno) = 0
                        outPolynumpix(listlayerno, targetfeatureno) = 0
                        GetMapPolygonExtent(the_map.FeatureUL(targetfeatureno), _
                                            the_map.FeatureLR(targetfeatureno), _
                                            imghdr1, lcolno, toprowno, rcolno, bottomrowno)
                        tempulymap = (imghdr1.ulymap) - ((toprowno) * imghdr1.ydim)
                        tempulxmap = imghdr1.ulxmap + lcolno * imghdr1.xdim
                        tempulymap2 = tempulymap
                        ' A bounding box that reaches past any image edge is not scanned, and the
                        ' feature goes to the centroid path.
                        If toprowno >= 0 And lcolno >= 0 And bottomrowno < imghdr1.nrows And rcolno < imghdr1.ncols Then
                            ' On the first layer only 8-bit images are read as bytes. Every other
                            ' depth takes the 16-bit branch.
                            If imghdr2.nbits = 8 Then
                                For rowno = toprowno To bottomrowno
                                    tempulxmap = imghdr1.ulxmap + lcolno * imghdr1.xdim
                                    For colno = lcolno To rcolno
                                        If IsPointinMapPolygon(the_map, targetfeatureno, tempulxmap, tempulymap2) = True Then
                                            ' Reads one byte at the 1-based position that is also
                                            ' stored in the list. Example: row 2, column 3 with
                                            ' ncols 10 gives 24.
                                            FileGet(filenumber, ibyte, (rowno * imghdr1.ncols + colno + 1))
                                            totnumpixrefd = totnumpixrefd + 1
                                            ' Doubling when the list fills keeps the entries
                                            ' already stored.
                                            If totnumpixrefd > feature_pixref_ordered.GetUpperBound(0) Then ReDim Preserve feature_pixref_ordered(0 To 2 * totnumpixrefd)
                                            totnumpix_infeature(targetfeatureno) += 1
                                            ' The stored value is a 1-based byte position for the
                                            ' first layer's depth: one byte per cell here, two
                                            ' bytes per cell in the other branch.
                                            feature_pixref_ordered(totnumpixrefd) = rowno * imghdr1.ncols + colno + 1
                                            If totnumpix_infeature(targetfeatureno) = 1 Then
                                                feature_pixref_start(targetfeatureno) = totnumpixrefd
                                            End If
                                            aPixValue = ibyte

                                            ' Inclusive missing-range test on the widened byte.
                                            If aPixValue >= missingvalue_from And aPixValue <= missingvalue_to Then
                                                'do nothing -makes cpu faster
                                            Else
                                                outPolynumpix(listlayerno, targetfeatureno) += 1
                                                ReDim Preserve pixval(0 To outPolynumpix(listlayerno, targetfeatureno) - 1)
                                                pixval(outPolynumpix(listlayerno, targetfeatureno) - 1) = aPixValue
                                            End If
                                        End If
                                        tempulxmap = tempulxmap + imghdr1.xdim
                                    Next colno
                                    tempulymap2 -= imghdr1.ydim
                                Next rowno
                            Else
                                ' Any first-layer depth other than 8, including 32 and 33, is read
                                ' here at two bytes per cell.
                                For rowno = toprowno To bottomrowno
                                    tempulxmap = imghdr1.ulxmap + lcolno * imghdr1.xdim
                                    For colno = lcolno To rcolno
                                        If IsPointinMapPolygon(the_map, targetfeatureno, tempulxmap, tempulymap2) = True Then
                                            ' Example: row 2, column 3 with ncols 10 gives (23 *
                                            ' 2) + 1 = 47.
                                            FileGet(filenumber, ishort, ((rowno * imghdr1.ncols + colno) * 2 + 1))
                                            ' imghdr1 supplies the byte order for every layer, not
                                            ' the header of the layer being read.
                                            If imghdr1.byteorder.ToLower = "m" Then
                                                ishort = PU.Big2LitlEndian(ishort)
                                            End If
                                            totnumpixrefd = totnumpixrefd + 1
                                            If totnumpixrefd > feature_pixref_ordered.GetUpperBound(0) Then ReDim Preserve feature_pixref_ordered(0 To 2 * totnumpixrefd)
                                            totnumpix_infeature(targetfeatureno) += 1
                                            feature_pixref_ordered(totnumpixrefd) = (rowno * imghdr1.ncols + colno) * 2 + 1
                                            If totnumpix_infeature(targetfeatureno) = 1 Then
                                                feature_pixref_start(targetfeatureno) = totnumpixrefd
                                            End If
                                            aPixValue = ishort

                                            If aPixValue >= missingvalue_from And aPixValue <= missingvalue_to Then
                                                'do nothing -makes cpu faster
                                            Else
                                                outPolynumpix(listlayerno, targetfeatureno) += 1
                                                ReDim Preserve pixval(0 To outPolynumpix(listlayerno, targetfeatureno) - 1)
                                                pixval(outPolynumpix(listlayerno, targetfeatureno) - 1) = aPixValue
                                            End If
                                        End If
                                        tempulxmap = tempulxmap + imghdr1.xdim
                                    Next colno
                                    tempulymap2 -= imghdr1.ydim
                                Next rowno

                            End If

                        End If
                        ' pixval holds exactly outPolynumpix(listlayerno, targetfeatureno) values
                        ' here.
                        If outPolynumpix(listlayerno, targetfeatureno) <> 0 Then
                            Select Case ExtractionType
                                Case 1
                                    outPolyValues(listlayerno, targetfeatureno) = _
                                    ImageGlobalStatistics.Average(pixval, missingvalue_from)
                                Case 2
                                    outPolyValues(listlayerno, targetfeatureno) = Count(pixval, _
                                                                                        missingvalue_from)

                                Case 3
                                    outPolyValues(listlayerno, targetfeatureno) = Maximum(pixval, _
                                                                                          missingvalue_from)
                                Case 5
                                    outPolyValues(listlayerno, targetfeatureno) = Median(pixval, _
                                                                               missingvalue_from)
                                Case 4
                                    outPolyValues(listlayerno, targetfeatureno) = Minimum(pixval, _
                                                                                          missingvalue_from, _
                                                                                          True)
                                Case 6
                                    outPolyValues(listlayerno, targetfeatureno) = Range(pixval, _
                                                                                        missingvalue_from, _
                                                                                        True)
                                Case 7
                                    outPolyValues(listlayerno, targetfeatureno) = StdDev(pixval, _
                                                                                         missingvalue_from)
                                Case 8
                                    outPolyValues(listlayerno, targetfeatureno) = Sum(pixval, _
                                                                                      missingvalue_from)
                            End Select

                        Else
                            Dim thecentroid As MapPoint
                            thecentroid = PolygonCentroid(the_map, targetfeatureno)
                            Dim taBNAPoint(1, 2) As Double
                            Dim outvalue(1) As Double
                            ' The fallback reads the whole layer into an Int16 array for each
                            ' feature that needs it. It then samples the centroid cell using
                            ' imghdr1's geometry.
                            Dim aShortArray As Int16()
                            taBNAPoint(1, 1) = thecentroid.x
                            taBNAPoint(1, 2) = thecentroid.y
                            ' The whole layer is read into memory for this one centroid, and each
                            ' further feature that falls back reads it again.
                            ReadAnyBilImageTo1D_ShortArray(aListArray(2, listlayerno), aShortArray)
                            ' Resolves to the Int16-array overload, which places the centroid
                            ' using the first image's geometry.
                            ExtractPointStats(taBNAPoint, outvalue, aShortArray, _
                                              imghdr1, missingvalue_from, missingvalue_to)
                            If outvalue(1) <> missingvalue_from Then
                                Select Case ExtractionType
                                    Case 1, 3, 4, 5, 8
                                        outPolyValues(listlayerno, targetfeatureno) = outvalue(1)
                                    Case 2
                                        outPolyValues(listlayerno, targetfeatureno) = 1
                                    Case 6
                                        outPolyValues(listlayerno, targetfeatureno) = 0
                                    Case 7
                                        outPolyValues(listlayerno, targetfeatureno) = missingvalue_from
                                End Select
                            Else
                                outPolyValues(listlayerno, targetfeatureno) = missingvalue_from
                            End If
                        End If
                        ' Progress spans all layers. Example: with 3 layers of 10 features, layer
                        ' 2 feature 5 gives (1*10 + 5)*100/30 = 50.
                        PercentDone = (CDbl(((listlayerno - 1) * the_map.NumFeatures + targetfeatureno) * 100) / _
                                   (CDbl(totnumvariables * the_map.NumFeatures)))
                    Else
                        ' Features with no vertices are written as missingvalue_from on every
                        ' layer.
                        outPolyValues(listlayerno, targetfeatureno) = missingvalue_from
                    End If
                Next targetfeatureno '1st feature set completed
            Else
                ' A later layer whose depth is neither 8 nor 16 enters neither branch, so its
                ' features keep the initial value 0.
                If imghdr2.nbits = 8 Then
                    ' A later 8-bit layer reads each feature's stored positions at one byte each.
                    For targetfeatureno = 1 To the_map.NumFeatures
                        If the_map.featureNumberOfVertices(targetfeatureno) <> 0 Then
                            outPolynumpix(listlayerno, targetfeatureno) = 0
                            ' Positions recorded on the first layer are used as they are, so this
                            ' layer must have the same bit depth as the first one.
                            For actualfeatureno = feature_pixref_start(targetfeatureno) To feature_pixref_start(targetfeatureno) + totnumpix_infeature(targetfeatureno) - 1
                                ' The stored position is used unchanged as a 1-based byte offset
                                ' into this layer.
                                FileGet(filenumber, ibyte, feature_pixref_ordered(actualfeatureno))
                                aPixValue = ibyte
                                If aPixValue >= missingvalue_from And aPixValue <= missingvalue_to Then
                                    'do nothing - repeated here for speed
                                Else
                                    outPolynumpix(listlayerno, targetfeatureno) += 1
                                    ReDim Preserve pixval(0 To outPolynumpix(listlayerno, targetfeatureno) - 1)
                                    pixval(outPolynumpix(listlayerno, targetfeatureno) - 1) = aPixValue
                                End If
                            Next actualfeatureno

                            ' pixval holds exactly this feature's accepted values for this layer.
                            If outPolynumpix(listlayerno, targetfeatureno) <> 0 Then
                                Select Case ExtractionType
                                    Case 1
                                        outPolyValues(listlayerno, targetfeatureno) = _
                                        ImageGlobalStatistics.Average(pixval, missingvalue_from)
                                    Case 2
                                        outPolyValues(listlayerno, targetfeatureno) = Count(pixval, _
                                                                                            missingvalue_from)

                                    Case 3
                                        outPolyValues(listlayerno, targetfeatureno) = Maximum(pixval, _
                                                                                              missingvalue_from)
                                    Case 5
                                        outPolyValues(listlayerno, targetfeatureno) = Median(pixval, _
                                                                                   missingvalue_from)
                                    Case 4
                                        outPolyValues(listlayerno, targetfeatureno) = Minimum(pixval, _
                                                                                              missingvalue_from, _
                                                                                              True)
                                    Case 6
                                        outPolyValues(listlayerno, targetfeatureno) = Range(pixval, _
                                                                                            missingvalue_from, _
                                                                                            True)
                                    Case 7
                                        outPolyValues(listlayerno, targetfeatureno) = StdDev(pixval, _
                                                                                             missingvalue_from)
                                    Case 8
                                        outPolyValues(listlayerno, targetfeatureno) = Sum(pixval, _
                                                                                          missingvalue_from)
                                End Select

                            Else
                                Dim thecentroid As MapPoint
                                thecentroid = PolygonCentroid(the_map, targetfeatureno)
                                Dim taBNAPoint(1, 2) As Double
                                Dim outvalue(1) As Double
                                Dim aShortArray As Int16()
                                taBNAPoint(1, 1) = thecentroid.x
                                taBNAPoint(1, 2) = thecentroid.y
                                ' As on the first layer, the fallback reads the whole layer into
                                ' an Int16 array.
                                ReadAnyBilImageTo1D_ShortArray(aListArray(2, listlayerno), aShortArray)

                                ExtractPointStats(taBNAPoint, outvalue, _
                                                  aShortArray, imghdr1, _
                                                  missingvalue_from, missingvalue_to)
                                If outvalue(1) <> missingvalue_from Then
                                    Select Case ExtractionType
                                        Case 1, 3, 4, 5, 8
                                            outPolyValues(listlayerno, targetfeatureno) = outvalue(1)
                                        Case 2
                                            outPolyValues(listlayerno, targetfeatureno) = 1
                                        Case 6
                                            outPolyValues(listlayerno, targetfeatureno) = 0
                                        Case 7
                                            outPolyValues(listlayerno, targetfeatureno) = missingvalue_from
                                    End Select
                                Else
                                    outPolyValues(listlayerno, targetfeatureno) = missingvalue_from
                                End If
                            End If
                            PercentDone = (CDbl(((listlayerno - 1) * the_map.NumFeatures + targetfeatureno) * 100) / _
                                       (CDbl(totnumvariables * the_map.NumFeatures)))
                        Else
                            outPolyValues(listlayerno, targetfeatureno) = missingvalue_from
                        End If
                    Next targetfeatureno
                ElseIf imghdr2.nbits = 16 Then
                    ' A later 16-bit layer uses the positions as stored and reads two bytes at
                    ' each.
                    For targetfeatureno = 1 To the_map.NumFeatures
                        If the_map.featureNumberOfVertices(targetfeatureno) <> 0 Then
                            outPolynumpix(listlayerno, targetfeatureno) = 0
                            For actualfeatureno = feature_pixref_start(targetfeatureno) To feature_pixref_start(targetfeatureno) + totnumpix_infeature(targetfeatureno) - 1
                                ' A 16-bit read at a stored position lands on a cell start only
                                ' when the first layer also took the 16-bit branch, which stored
                                ' 2-byte offsets.
                                FileGet(filenumber, ishort, feature_pixref_ordered(actualfeatureno))
                                ' For later layers too, the swap follows imghdr1's byte order
                                ' rather than this layer's header.
                                If imghdr1.byteorder.ToLower = "m" Then
                                    ishort = PU.Big2LitlEndian(ishort)
                                End If
                                aPixValue = ishort
                                If aPixValue >= missingvalue_from And aPixValue <= missingvalue_to Then
                                    'do nothing - repeated here for speed
                                Else
                                    outPolynumpix(listlayerno, targetfeatureno) += 1
                                    ReDim Preserve pixval(0 To outPolynumpix(listlayerno, targetfeatureno) - 1)
                                    pixval(outPolynumpix(listlayerno, targetfeatureno) - 1) = aPixValue
                                End If
                            Next actualfeatureno

                            If outPolynumpix(listlayerno, targetfeatureno) <> 0 Then
                                Select Case ExtractionType
                                    Case 1
                                        outPolyValues(listlayerno, targetfeatureno) = _
                                        ImageGlobalStatistics.Average(pixval, missingvalue_from)
                                    Case 2
                                        outPolyValues(listlayerno, targetfeatureno) = Count(pixval, _
                                                                                            missingvalue_from)

                                    Case 3
                                        outPolyValues(listlayerno, targetfeatureno) = Maximum(pixval, _
                                                                                              missingvalue_from)
                                    Case 5
                                        outPolyValues(listlayerno, targetfeatureno) = Median(pixval, _
                                                                                   missingvalue_from)
                                    Case 4
                                        outPolyValues(listlayerno, targetfeatureno) = Minimum(pixval, _
                                                                                              missingvalue_from, _
                                                                                              True)
                                    Case 6
                                        outPolyValues(listlayerno, targetfeatureno) = Range(pixval, _
                                                                                            missingvalue_from, _
                                                                                            True)
                                    Case 7
                                        outPolyValues(listlayerno, targetfeatureno) = StdDev(pixval, _
                                                                                             missingvalue_from)
                                    Case 8
                                        outPolyValues(listlayerno, targetfeatureno) = Sum(pixval, _
                                                                                          missingvalue_from)
                                End Select

                            Else
                                Dim thecentroid As MapPoint
                                thecentroid = PolygonCentroid(the_map, targetfeatureno)
                                Dim taBNAPoint(1, 2) As Double
                                Dim outvalue(1) As Double
                                Dim aShortArray As Int16()
                                taBNAPoint(1, 1) = thecentroid.x
                                taBNAPoint(1, 2) = thecentroid.y
                                ReadAnyBilImageTo1D_ShortArray(aListArray(2, listlayerno), aShortArray)

                                ExtractPointStats(taBNAPoint, outvalue, _
                                                  aShortArray, imghdr1, _
                                                  missingvalue_from, missingvalue_to)
                                If outvalue(1) <> missingvalue_from Then
                                    Select Case ExtractionType
                                        Case 1, 3, 4, 5, 8
                                            outPolyValues(listlayerno, targetfeatureno) = outvalue(1)
                                        Case 2
                                            outPolyValues(listlayerno, targetfeatureno) = 1
                                        Case 6
                                            outPolyValues(listlayerno, targetfeatureno) = 0
                                        Case 7
                                            outPolyValues(listlayerno, targetfeatureno) = missingvalue_from
                                    End Select
                                Else
                                    outPolyValues(listlayerno, targetfeatureno) = missingvalue_from
                                End If
                            End If
                            PercentDone = (CDbl(((listlayerno - 1) * the_map.NumFeatures + targetfeatureno) * 100) / _
                                       (CDbl(totnumvariables * the_map.NumFeatures)))
                        Else
                            outPolyValues(listlayerno, targetfeatureno) = missingvalue_from
                        End If
                    Next targetfeatureno
                End If
            End If

            ' Each layer's file is closed before the next one is opened.
            FileClose(filenumber)
            ' After each layer, progress is set to the share of layers done, replacing the
            ' per-feature value.
            PercentDone = (CDbl(listlayerno * 100)) / (CDbl(totnumvariables))
        Next listlayerno 'process each layer

        ' The caller receives this local array, and any array it passed in is discarded.
        outArray = outPolyValues
    End Sub

    ''' <summary>
    ''' The same two-pass procedure as the Byte overload that takes a VectorMapSet, except that the
    ''' map is read from bnafile on every call. The stored cell list stays valid only while the file
    ''' describes the same features.
    ''' </summary>
    Public Sub ExtractPolygonStats(ByRef aByteArray() As Byte, _
                                   ByVal imghdr1 As BilHeader, _
                                   ByVal bnafile As String, _
                                   ByRef outValues(,) As Double, _
                                   ByVal missingvalue_from As Integer, _
                                   ByVal missingvalue_to As Integer, _
                                   ByRef feature_pixref_ordered() As Integer, _
                                   ByRef feature_pixref_start() As Integer, _
                                   ByRef totnumpix_infeature() As Integer, _
                                   ByRef totnumpixrefd As Integer, _
                                   ByRef First_ExtractPolygonStats_Run As Boolean, _
                                   Optional ByVal ExtractionType As Integer = 1)

        Dim pixval() As Double
        Dim PU As New ProgrammingUtilities
        Dim rowcount As Integer
        Dim colcount As Integer

        Dim aPixValue As Byte

        Dim targetfeatureno As Integer
        Dim actualfeatureno As Integer
        Dim vertexno As Integer
        Dim lcolno As Integer
        Dim toprowno As Integer
        Dim rcolno As Integer
        Dim bottomrowno As Integer

        Dim the_map As VectorMapSet
        ' ReadBNA fills the_map through its ByRef argument on every call.
        ReadBNA(the_map, bnafile)
        ' outValues must already be allocated, and its first bound must equal the number of
        ' features read from bnafile.
        Dim firststack As Double = outValues.GetUpperBound(1) + 1
        ' outValues grows by one column on each call. Example: an upper bound of 3 in dimension 1
        ' makes firststack 4.
        ReDim Preserve outValues(the_map.NumFeatures, firststack)


        Dim totnumpix As Long = imghdr1.ncols * imghdr1.nrows
        If First_ExtractPolygonStats_Run = True Then
            ReDim Preserve feature_pixref_ordered(0 To imghdr1.ncols * imghdr1.nrows - 1)
            ReDim Preserve totnumpix_infeature(0 To the_map.NumFeatures)
            ReDim Preserve feature_pixref_start(0 To the_map.NumFeatures)
        End If

        Dim outPolyValues(0 To the_map.NumFeatures) As Double
        Dim outPolynumpix(0 To the_map.NumFeatures) As Integer
        Dim tempulxmap As Double = imghdr1.ulxmap
        Dim tempulymap As Double
        Dim tempulymap2 As Double = imghdr1.ulymap

        Dim rowno As Integer
        Dim colno As Integer

        If First_ExtractPolygonStats_Run = True Then
            totnumpixrefd = 0
            For actualfeatureno = 1 To the_map.NumFeatures
                If the_map.featureNumberOfVertices(actualfeatureno) <> 0 Then
                    outPolynumpix(actualfeatureno) = 0
                    totnumpix_infeature(actualfeatureno) = 0
                    GetMapPolygonExtent(the_map.FeatureUL(actualfeatureno), _
                                        the_map.FeatureLR(actualfeatureno), _
                                        imghdr1, lcolno, toprowno, rcolno, bottomrowno)
                    tempulymap = (imghdr1.ulymap) - ((toprowno) * imghdr1.ydim)
                    tempulxmap = imghdr1.ulxmap + lcolno * imghdr1.xdim
                    tempulymap2 = tempulymap

                    ' Same edge rule as the other overloads: a box that reaches past any edge is
                    ' not scanned.
                    If toprowno >= 0 And lcolno >= 0 And bottomrowno < imghdr1.nrows And rcolno < imghdr1.ncols Then
                        For rowno = toprowno To bottomrowno
                            tempulxmap = imghdr1.ulxmap + lcolno * imghdr1.xdim
                            For colno = lcolno To rcolno
                                If IsPointinMapPolygon(the_map, actualfeatureno, tempulxmap, tempulymap2) Then
                                    ' Row-major 0-based index into aByteArray.
                                    aPixValue = aByteArray(rowno * imghdr1.ncols + colno)
                                    totnumpixrefd += 1
                                    If totnumpixrefd > feature_pixref_ordered.GetUpperBound(0) Then ReDim Preserve feature_pixref_ordered(0 To 2 * totnumpixrefd)
                                    totnumpix_infeature(actualfeatureno) += 1
                                    ' Stores the 0-based index, so the cached pass reads
                                    ' aByteArray directly.
                                    feature_pixref_ordered(totnumpixrefd) = (rowno * imghdr1.ncols + colno)
                                    If totnumpix_infeature(actualfeatureno) = 1 Then
                                        feature_pixref_start(actualfeatureno) = totnumpixrefd
                                    End If

                                    ' The "= True" compares each comparison's Boolean result, so
                                    ' this is the same inclusive test as the cached pass.
                                    If aPixValue >= missingvalue_from = True And aPixValue <= missingvalue_to = True Then
                                        'do nothing -makes cpu faster
                                    Else
                                        outPolynumpix(actualfeatureno) += 1
                                        ReDim Preserve pixval(0 To outPolynumpix(actualfeatureno) - 1)
                                        pixval(outPolynumpix(actualfeatureno) - 1) = aPixValue
                                    End If
                                End If
                                tempulxmap += imghdr1.xdim
                            Next colno
                            tempulymap2 = tempulymap2 - imghdr1.ydim
                        Next rowno
                    End If

                    If outPolynumpix(actualfeatureno) <> 0 Then
                        Select Case ExtractionType
                            Case 1
                                outPolyValues(actualfeatureno) = _
                                ImageGlobalStatistics.Average(pixval, missingvalue_from)
                            Case 2
                                outPolyValues(actualfeatureno) = Count(pixval, _
                                                                       missingvalue_from)
                            Case 3
                                outPolyValues(actualfeatureno) = Maximum(pixval, _
                                                                        missingvalue_from)
                            Case 5
                                outPolyValues(actualfeatureno) = Median(pixval, _
                                                           missingvalue_from)
                            Case 4
                                outPolyValues(actualfeatureno) = Minimum(pixval, _
                                                                         missingvalue_from, _
                                                                         True)
                            Case 6
                                outPolyValues(actualfeatureno) = Range(pixval, _
                                                                       missingvalue_from, _
                                                                       True)
                            Case 7
                                outPolyValues(actualfeatureno) = StdDev(pixval, _
                                                                        missingvalue_from)
                            Case 8
                                outPolyValues(actualfeatureno) = Sum(pixval, _
                                                                    missingvalue_from)
                        End Select

                    Else
                        Dim thecentroid As MapPoint
                        thecentroid = PolygonCentroid(the_map, actualfeatureno)
                        Dim taBNAPoint(1, 2) As Double
                        Dim outvalue(1) As Double
                        taBNAPoint(1, 1) = thecentroid.x
                        taBNAPoint(1, 2) = thecentroid.y
                        ' Resolves to the Byte-array overload of ExtractPointStats.
                        ExtractPointStats(taBNAPoint, outvalue, aByteArray, _
                                          imghdr1, missingvalue_from, missingvalue_to)
                        If outvalue(1) <> missingvalue_from Then
                            Select Case ExtractionType
                                Case 1, 3, 4, 5, 8
                                    outPolyValues(actualfeatureno) = outvalue(1)
                                Case 2
                                    outPolyValues(actualfeatureno) = 1
                                Case 6
                                    outPolyValues(actualfeatureno) = 0
                                Case 7
                                    outPolyValues(actualfeatureno) = missingvalue_from
                            End Select
                        Else
                            outPolyValues(actualfeatureno) = missingvalue_from
                        End If
                    End If
                    outValues(actualfeatureno, firststack) = outPolyValues(actualfeatureno)
                    PercentDone = (CDbl((actualfeatureno * 100)) / CDbl(the_map.NumFeatures))
                Else
                    outValues(actualfeatureno, firststack) = missingvalue_from
                    PercentDone = (CDbl((actualfeatureno * 100)) / CDbl(the_map.NumFeatures))
                End If
            Next actualfeatureno
            ' Trims the list to slots 0 to totnumpixrefd, with slot 0 unused.
            ReDim Preserve feature_pixref_ordered(0 To totnumpixrefd)
            ' Clearing the flag sends the next call to the cached pass.
            First_ExtractPolygonStats_Run = False
            ' The first call ends here with its column already filled.
            Exit Sub
        End If

        ' Cached pass over the stored indices, with no polygon tests.
        For targetfeatureno = 1 To the_map.NumFeatures
            If the_map.featureNumberOfVertices(targetfeatureno) <> 0 Then
                outPolynumpix(targetfeatureno) = 0
                For actualfeatureno = feature_pixref_start(targetfeatureno) To feature_pixref_start(targetfeatureno) + totnumpix_infeature(targetfeatureno) - 1
                    ' The stored 0-based index is read straight from aByteArray.
                    aPixValue = aByteArray(feature_pixref_ordered(actualfeatureno))
                    If aPixValue >= missingvalue_from And aPixValue <= missingvalue_to Then
                        'do nothing - repeated here for speed
                    Else
                        outPolynumpix(targetfeatureno) += 1
                        ReDim Preserve pixval(0 To outPolynumpix(targetfeatureno) - 1)
                        pixval(outPolynumpix(targetfeatureno) - 1) = aPixValue
                    End If
                Next actualfeatureno

                If outPolynumpix(targetfeatureno) <> 0 Then
                    Select Case ExtractionType
                        Case 1
                            outPolyValues(targetfeatureno) = _
                            ImageGlobalStatistics.Average(pixval, missingvalue_from)
                        Case 2
                            outPolyValues(targetfeatureno) = Count(pixval, _
                                                                   missingvalue_from)

                        Case 3
                            outPolyValues(targetfeatureno) = Maximum(pixval, _
                                                                    missingvalue_from)
                        Case 5
                            outPolyValues(targetfeatureno) = Median(pixval, _
                                                       missingvalue_from)
                        Case 4
                            outPolyValues(targetfeatureno) = Minimum(pixval, _
                                                                     missingvalue_from, _
                                                                     True)
                        Case 6
                            outPolyValues(targetfeatureno) = Range(pixval, _
                                                                   missingvalue_from, _
                                                                   True)
                        Case 7
                            outPolyValues(targetfeatureno) = StdDev(pixval, _
                                                                    missingvalue_from)
                        Case 8
                            outPolyValues(targetfeatureno) = Sum(pixval, _
                                                                missingvalue_from)
                    End Select

                Else
                    Dim thecentroid As MapPoint
                    thecentroid = PolygonCentroid(the_map, targetfeatureno)
                    Dim taBNAPoint(1, 2) As Double
                    Dim outvalue(1) As Double
                    taBNAPoint(1, 1) = thecentroid.x
                    taBNAPoint(1, 2) = thecentroid.y
                    ' The centroid fallback samples this call's aByteArray.
                    ExtractPointStats(taBNAPoint, outvalue, aByteArray, _
                                      imghdr1, missingvalue_from, missingvalue_to)
                    If outvalue(1) <> missingvalue_from Then
                        Select Case ExtractionType
                            Case 1, 3, 4, 5, 8
                                outPolyValues(targetfeatureno) = outvalue(1)
                            Case 2
                                outPolyValues(targetfeatureno) = 1
                            Case 6
                                outPolyValues(targetfeatureno) = 0
                            Case 7
                                outPolyValues(targetfeatureno) = missingvalue_from
                        End Select
                    Else
                        outPolyValues(targetfeatureno) = missingvalue_from
                    End If
                End If
                outValues(targetfeatureno, firststack) = _
                outPolyValues(targetfeatureno)
                PercentDone = (CDbl((targetfeatureno * 100)) / CDbl(the_map.NumFeatures))
            Else
                outValues(targetfeatureno, firststack) = missingvalue_from
                PercentDone = (CDbl((targetfeatureno * 100)) / CDbl(the_map.NumFeatures))
            End If
        Next targetfeatureno

    End Sub
    ''' <summary>
    ''' Reads the vector file on every call and hands off to the file-based polygon statistic. The
    ''' two-pass arrays and First_nBits must be kept by the caller between calls.
    ''' </summary>
    Public Sub ExtractPolygonStats(ByVal imgfilename As String, _
                                   ByVal VectorFile As String, _
                                   ByRef outValues(,) As Double, _
                                   ByVal missingvalue_from As Integer, _
                                   ByVal missingvalue_to As Integer, _
                                   ByRef feature_pixref_ordered() As Integer, _
                                   ByRef feature_pixref_start() As Integer, _
                                   ByRef totnumpix_infeature() As Integer, _
                                   ByRef totnumpixrefd As Integer, _
                                   ByRef First_ExtractPolygonStats_Run As Boolean, _
                                   ByRef First_nBits As Integer, _
                                   Optional ByVal ExtractionType As Integer = 1)
        Dim the_map As VectorMapSet
        ' ReadVectorFile parses VectorFile into the_map on every call, before the hand-off.
        ReadVectorFile(the_map, VectorFile)
        ' Resolves to the overload that takes a file name and a VectorMapSet. The two-pass state
        ' stays in the ByRef arguments passed through here.
        ExtractPolygonStats(imgfilename, the_map, outValues, _
                            missingvalue_from, missingvalue_to, _
                            feature_pixref_ordered, feature_pixref_start, _
                            totnumpix_infeature, totnumpixrefd, _
                            First_ExtractPolygonStats_Run, First_nBits, _
                            ExtractionType)
    End Sub


    ''' <summary>
    ''' Int16 form of the BNA-file overload. The two-pass rules are the same as in the Byte version.
    ''' </summary>
    Public Sub ExtractPolygonStats(ByRef aShortArray() As Int16, _
                                   ByVal imghdr1 As BilHeader, _
                                   ByVal bnafile As String, _
                                   ByRef outValues(,) As Double, _
                                   ByVal missingvalue_from As Integer, _
                                   ByVal missingvalue_to As Integer, _
                                   ByRef feature_pixref_ordered() As Integer, _
                                   ByRef feature_pixref_start() As Integer, _
                                   ByRef totnumpix_infeature() As Integer, _
                                   ByRef totnumpixrefd As Integer, _
                                   ByRef First_ExtractPolygonStats_Run As Boolean, _
                                   Optional ByVal ExtractionType As Integer = 1)

        Dim pixval() As Double
        Dim PU As New ProgrammingUtilities
        Dim rowcount As Integer
        Dim colcount As Integer
        Dim targetfeatureno As Integer
        Dim actualfeatureno As Integer
        Dim vertexno As Integer
        Dim lcolno As Integer
        Dim toprowno As Integer
        Dim rcolno As Integer
        Dim bottomrowno As Integer

        Dim the_map As VectorMapSet
        ' The map is read again on each call, so the stored cells only match while bnafile is
        ' unchanged.
        ReadBNA(the_map, bnafile)
        Dim totnumpix As Long = imghdr1.ncols * imghdr1.nrows
        ' Only the first call sizes the lookup arrays.
        If First_ExtractPolygonStats_Run = True Then
            ReDim Preserve feature_pixref_ordered(0 To imghdr1.ncols * imghdr1.nrows - 1)
            ReDim Preserve totnumpix_infeature(0 To the_map.NumFeatures)
            ReDim Preserve feature_pixref_start(0 To the_map.NumFeatures)
        End If


        Dim aPixValue As Int16
        Dim outPolyValues(0 To the_map.NumFeatures) As Double
        Dim outPolynumpix(0 To the_map.NumFeatures) As Integer
        ' outValues must already be allocated, with its first bound equal to the number of
        ' features read from bnafile.
        Dim firststack As Double = outValues.GetUpperBound(1) + 1
        ReDim Preserve outValues(the_map.NumFeatures, firststack)

        Dim tempulxmap As Double = imghdr1.ulxmap
        Dim tempulymap As Double
        Dim tempulymap2 As Double = imghdr1.ulymap
        Dim rowno As Integer
        Dim colno As Integer

        If First_ExtractPolygonStats_Run = True Then
            totnumpixrefd = 0
            For actualfeatureno = 1 To the_map.NumFeatures
                If the_map.featureNumberOfVertices(actualfeatureno) <> 0 Then
                    outPolynumpix(actualfeatureno) = 0
                    totnumpix_infeature(actualfeatureno) = 0
                    GetMapPolygonExtent(the_map.FeatureUL(actualfeatureno), _
                                        the_map.FeatureLR(actualfeatureno), _
                                        imghdr1, lcolno, toprowno, rcolno, bottomrowno)
                    tempulymap = (imghdr1.ulymap) - ((toprowno) * imghdr1.ydim)
                    tempulxmap = imghdr1.ulxmap + lcolno * imghdr1.xdim
                    tempulymap2 = tempulymap

                    If toprowno >= 0 And lcolno >= 0 And bottomrowno < imghdr1.nrows And rcolno < imghdr1.ncols Then
                        For rowno = toprowno To bottomrowno
                            tempulxmap = imghdr1.ulxmap + lcolno * imghdr1.xdim
                            For colno = lcolno To rcolno
                                If IsPointinMapPolygon(the_map, actualfeatureno, tempulxmap, tempulymap2) Then
                                    ' Row-major 0-based index into aShortArray.
                                    aPixValue = aShortArray(rowno * imghdr1.ncols + colno)
                                    totnumpixrefd += 1
                                    If totnumpixrefd > feature_pixref_ordered.GetUpperBound(0) Then ReDim Preserve feature_pixref_ordered(0 To 2 * totnumpixrefd)
                                    totnumpix_infeature(actualfeatureno) += 1
                                    ' Stores the 0-based index, so the cached pass reads
                                    ' aShortArray directly.
                                    feature_pixref_ordered(totnumpixrefd) = (rowno * imghdr1.ncols + colno)
                                    If totnumpix_infeature(actualfeatureno) = 1 Then
                                        feature_pixref_start(actualfeatureno) = totnumpixrefd
                                    End If

                                    ' The "= True" compares each comparison's Boolean result, so
                                    ' the test matches the cached pass.
                                    If aPixValue >= missingvalue_from = True And aPixValue <= missingvalue_to = True Then
                                        'do nothing -makes cpu faster
                                    Else
                                        outPolynumpix(actualfeatureno) += 1
                                        ReDim Preserve pixval(0 To outPolynumpix(actualfeatureno) - 1)
                                        pixval(outPolynumpix(actualfeatureno) - 1) = aPixValue
                                    End If
                                End If
                                tempulxmap += imghdr1.xdim
                            Next colno
                            tempulymap2 = tempulymap2 - imghdr1.ydim
                        Next rowno
                    End If

                    If outPolynumpix(actualfeatureno) <> 0 Then
                        Select Case ExtractionType
                            Case 1
                                outPolyValues(actualfeatureno) = _
                                ImageGlobalStatistics.Average(pixval, missingvalue_from)
                            Case 2
                                outPolyValues(actualfeatureno) = Count(pixval, _
                                                                       missingvalue_from)
                            Case 3
                                outPolyValues(actualfeatureno) = Maximum(pixval, _
                                                                        missingvalue_from)
                            Case 5
                                outPolyValues(actualfeatureno) = Median(pixval, _
                                                           missingvalue_from)
                            Case 4
                                outPolyValues(actualfeatureno) = Minimum(pixval, _
                                                                         missingvalue_from, _
                                                                         True)
                            Case 6
                                outPolyValues(actualfeatureno) = Range(pixval, _
                                                                       missingvalue_from, _
                                                                       True)
                            Case 7
                                outPolyValues(actualfeatureno) = StdDev(pixval, _
                                                                        missingvalue_from)
                            Case 8
                                outPolyValues(actualfeatureno) = Sum(pixval, _
                                                                    missingvalue_from)
                        End Select

                    Else
                        Dim thecentroid As MapPoint
                        thecentroid = PolygonCentroid(the_map, actualfeatureno)
                        Dim taBNAPoint(1, 2) As Double
                        Dim outvalue(1) As Double
                        taBNAPoint(1, 1) = thecentroid.x
                        taBNAPoint(1, 2) = thecentroid.y
                        ' Resolves to the Int16-array overload of ExtractPointStats.
                        ExtractPointStats(taBNAPoint, outvalue, aShortArray, _
                                          imghdr1, missingvalue_from, missingvalue_to)
                        If outvalue(1) <> missingvalue_from Then
                            Select Case ExtractionType
                                Case 1, 3, 4, 5, 8
                                    outPolyValues(actualfeatureno) = outvalue(1)
                                Case 2
                                    outPolyValues(actualfeatureno) = 1
                                Case 6
                                    outPolyValues(actualfeatureno) = 0
                                Case 7
                                    outPolyValues(actualfeatureno) = missingvalue_from
                            End Select
                        Else
                            outPolyValues(actualfeatureno) = missingvalue_from
                        End If
                    End If
                    outValues(actualfeatureno, firststack) = outPolyValues(actualfeatureno)
                    PercentDone = (CDbl((actualfeatureno * 100)) / CDbl(the_map.NumFeatures))
                Else
                    outValues(actualfeatureno, firststack) = missingvalue_from
                    PercentDone = (CDbl((actualfeatureno * 100)) / CDbl(the_map.NumFeatures))
                End If
            Next actualfeatureno
            ' Trims the list to slots 0 to totnumpixrefd.
            ReDim Preserve feature_pixref_ordered(0 To totnumpixrefd)

            ' Clearing the flag sends the next call to the cached pass.
            First_ExtractPolygonStats_Run = False
            ' The first call ends here with its column already filled.
            Exit Sub
        End If

        For targetfeatureno = 1 To the_map.NumFeatures
            If the_map.featureNumberOfVertices(targetfeatureno) <> 0 Then
                outPolynumpix(targetfeatureno) = 0
                For actualfeatureno = feature_pixref_start(targetfeatureno) To feature_pixref_start(targetfeatureno) + totnumpix_infeature(targetfeatureno) - 1
                    ' The stored 0-based index is read straight from aShortArray.
                    aPixValue = aShortArray(feature_pixref_ordered(actualfeatureno))
                    If aPixValue >= missingvalue_from And aPixValue <= missingvalue_to Then
                        'do nothing - repeated here for speed
                    Else
                        outPolynumpix(targetfeatureno) += 1
                        ReDim Preserve pixval(0 To outPolynumpix(targetfeatureno) - 1)
                        pixval(outPolynumpix(targetfeatureno) - 1) = aPixValue
                    End If
                Next actualfeatureno

                If outPolynumpix(targetfeatureno) <> 0 Then
                    Select Case ExtractionType
                        Case 1
                            outPolyValues(targetfeatureno) = _
                            ImageGlobalStatistics.Average(pixval, missingvalue_from)
                        Case 2
                            outPolyValues(targetfeatureno) = Count(pixval, _
                                                                   missingvalue_from)

                        Case 3
                            outPolyValues(targetfeatureno) = Maximum(pixval, _
                                                                    missingvalue_from)
                        Case 5
                            outPolyValues(targetfeatureno) = Median(pixval, _
                                                       missingvalue_from)
                        Case 4
                            outPolyValues(targetfeatureno) = Minimum(pixval, _
                                                                     missingvalue_from, _
                                                                     True)
                        Case 6
                            outPolyValues(targetfeatureno) = Range(pixval, _
                                                                   missingvalue_from, _
                                                                   True)
                        Case 7
                            outPolyValues(targetfeatureno) = StdDev(pixval, _
                                                                    missingvalue_from)
                        Case 8
                            outPolyValues(targetfeatureno) = Sum(pixval, _
                                                                missingvalue_from)
                    End Select

                Else
                    Dim thecentroid As MapPoint
                    thecentroid = PolygonCentroid(the_map, targetfeatureno)
                    Dim taBNAPoint(1, 2) As Double
                    Dim outvalue(1) As Double
                    taBNAPoint(1, 1) = thecentroid.x
                    taBNAPoint(1, 2) = thecentroid.y
                    ' The centroid fallback samples this call's aShortArray.
                    ExtractPointStats(taBNAPoint, outvalue, aShortArray, _
                                      imghdr1, missingvalue_from, missingvalue_to)
                    If outvalue(1) <> missingvalue_from Then
                        Select Case ExtractionType
                            Case 1, 3, 4, 5, 8
                                outPolyValues(targetfeatureno) = outvalue(1)
                            Case 2
                                outPolyValues(targetfeatureno) = 1
                            Case 6
                                outPolyValues(targetfeatureno) = 0
                            Case 7
                                outPolyValues(targetfeatureno) = missingvalue_from
                        End Select
                    Else
                        outPolyValues(targetfeatureno) = missingvalue_from
                    End If
                End If
                outValues(targetfeatureno, firststack) = _
                outPolyValues(targetfeatureno)
                PercentDone = (CDbl((targetfeatureno * 100)) / CDbl(the_map.NumFeatures))
            Else
                outValues(targetfeatureno, firststack) = missingvalue_from
                PercentDone = (CDbl((targetfeatureno * 100)) / CDbl(the_map.NumFeatures))
            End If
        Next targetfeatureno

    End Sub
    ''' <summary>
    ''' Reads the vector file and writes the per-feature table for every layer in listFile.
    ''' </summary>
    Public Sub ExtractPolygonStats(ByVal listFile As String, _
                                       ByVal VectorFile As String, _
                                       ByVal outfile As String, _
                                       ByVal missingvalue_from As Integer, _
                                       ByVal missingvalue_to As Integer, _
                                       Optional ByVal ExtractionType As Integer = 1)
        Dim the_map As VectorMapSet
        ' ReadVectorFile fills the_map before the table-writing overload runs.
        ReadVectorFile(the_map, VectorFile)
        ' Resolves to the overload that takes a list file, a VectorMapSet and an output path.
        ExtractPolygonStats(listFile, the_map, outfile, _
                            missingvalue_from, missingvalue_to, ExtractionType)
    End Sub

    ''' <summary>
    ''' Reads the header of afilename and loads its cells into a byte buffer sized from that header.
    ''' </summary>
    Public Sub specifyImage(ByVal afilename As String, _
                                ByVal imgnumrows As Integer, _
                                ByVal imgnumcols As Integer)
        Dim ahdr As BilHeader
        ahdr = ReadBil_HeaderFile(afilename)

        Dim bindataarr1() As Byte
        ' One byte per cell, with indices 0 to nrows*ncols - 1. Example: 4 rows by 5 columns give
        ' 0 to 19.
        ReDim bindataarr1(0 To ahdr.nrows * ahdr.ncols - 1)
        ' Read_Byte_Data_File_To_Array receives the preallocated buffer to fill.
        Read_Byte_Data_File_To_Array(afilename, bindataarr1)
    End Sub
End Class
