' Combines a list of raster images cell by cell into one output raster and writes it to disk, with
' one overload filling a Single array and one filling a Short array. Both first gather the named
' files that exist and read their headers into 1-based arrays, then require every image to share
' the first image's origin, cell size and row and column counts. They then read each image as
' floats, apply "sum" or "average", and write the result using the first image's header. When no
' file is found or a header differs, they return False without writing.
Imports System
Imports System.IO
Imports System.Math
Imports gisfunctions.gisTypes
Partial Public Class ImageAlgebraFunctions






    ''' <summary>
    ''' Single overload; ImageHdr, ImageName and ia are 1-based, so element 0 is left unused, and
    ''' outimage is resized here and seen by the caller through ByRef.
    ''' </summary>
    Public Shared Function ImageListFunctions(ByVal imagenamelist() As String, ByVal listoperation As String, ByRef outimage() As Single, ByVal outfilename As String) As Boolean
        Dim i As Integer
        Dim j As Integer
        Dim pNumImages As Integer
        Dim ImageHdr() As BilHeader
        Dim ImageName() As String
        Dim Header0 As BilHeader

        pNumImages = 0

        ' Blank names and missing files are skipped silently, so pNumImages counts found files
        ' only; for {"a.bil", "", "gone.bil"} with only a.bil present it ends at 1.
        For i = 0 To imagenamelist.GetUpperBound(0)
            If imagenamelist(i) <> "" Then
                If File.Exists(imagenamelist(i)) Then
                    pNumImages += 1
                    ReDim Preserve ImageHdr(pNumImages)
                    ReDim Preserve ImageName(pNumImages)
                    ImageHdr(pNumImages) = MapIO.ReadBilOrFloat_Headerfile(imagenamelist(i))
                    ImageName(pNumImages) = imagenamelist(i)
                    If ImageHdr(pNumImages).nbits = 32 Then
                    Else
                    End If
                End If
            End If
        Next i

        ' Exit Function leaves the Boolean result at its default False.
        If pNumImages <= 0 Then Exit Function
        Header0 = ImageHdr(1)
        Dim AllGood As Boolean = True
        Dim ImagesAreSame As Boolean
        ' The first image is compared with itself and always passes; any exact inequality in
        ' origin, cell size, columns or rows in a later image rejects the whole list.
        For i = 1 To pNumImages ' check for same map coordinates
            ImagesAreSame = False
            If ImageName(i) <> "" Then

                If Header0.ulxmap = ImageHdr(i).ulxmap Then
                    If Header0.ulymap = ImageHdr(i).ulymap Then
                        If Header0.xdim = ImageHdr(i).xdim Then
                            If Header0.ydim = ImageHdr(i).ydim Then
                                If Header0.ncols = ImageHdr(i).ncols Then
                                    If Header0.nrows = ImageHdr(i).nrows Then ImagesAreSame = True
                                End If

                            End If
                        End If
                    End If
                End If

            End If
            If ImagesAreSame = False Then AllGood = False
        Next i

        If AllGood = False Then
            Exit Function
        End If

        ' ReDim without Preserve gives a fresh zero-filled array, which the += accumulation below
        ' depends on; 100 columns by 50 rows gives indices 0 to 4999.
        ReDim outimage(ImageHdr(1).ncols * ImageHdr(1).nrows - 1)
        Dim ia(pNumImages) As floatarrays
        ReDim ia(pNumImages)
        For i = 1 To pNumImages
            ' Every image is read into floats whatever its bit depth, and the loops below index
            ' each arr by the output cell index j.
            MapIO.ReadAnyBilImageTo1D_FloatArray(ImageName(i), ia(i).arr)
        Next i

        Select Case listoperation.ToLower
            Case "sum"
                For j = 0 To outimage.GetUpperBound(0)
                    For i = 1 To pNumImages

                        If j = 30000 Then j = j
                        ' Totals accumulate directly in Single.
                        outimage(j) += ia(i).arr(j)
                    Next i
                Next j
            Case "average"

                For j = 0 To outimage.GetUpperBound(0)
                    For i = 1 To pNumImages

                        outimage(j) += ia(i).arr(j)
                    Next i
                Next j
                For j = 0 To outimage.GetUpperBound(0)
                    ' Division happens after all images are summed; cells of 2, 4 and 9 give 15 /
                    ' 3 = 5.
                    outimage(j) = outimage(j) / pNumImages
                Next j
            ' These operation names, like any unlisted name, leave outimage all zeros, yet the
            ' file is still written and True is returned.
            Case "range"
            Case "minimum"
            Case "maximum"
            Case "median"
            Case "minority"
            Case "majority"
            Case "variety"

        End Select

        Dim OutHdr As BilHeader
        ' Copying the first header carries its georeferencing and dimensions to the output; only
        ' nbits and byteorder are overwritten.
        OutHdr = ImageHdr(1)
        OutHdr.nbits = 33
        OutHdr.byteorder = "I"
        MapIO.writeArrayTofltFile(outfilename, outimage, OutHdr)
        Return True
    End Function
    ''' <summary>
    ''' Short overload with the same file gathering and header matching, but totals are kept in
    ''' Double and converted to Short only when stored.
    ''' </summary>
    Public Shared Function ImageListFunctions(ByVal imagenamelist() As String, ByVal listoperation As String, ByRef outimage() As Short, ByVal outfilename As String) As Boolean
        Dim i As Integer
        Dim j As Integer
        Dim pNumImages As Integer
        Dim ImageHdr() As BilHeader
        Dim ImageName() As String
        Dim Header0 As BilHeader

        pNumImages = 0

        For i = 0 To imagenamelist.GetUpperBound(0)
            If imagenamelist(i) <> "" Then
                If File.Exists(imagenamelist(i)) Then
                    pNumImages += 1
                    ReDim Preserve ImageHdr(pNumImages)
                    ReDim Preserve ImageName(pNumImages)
                    ImageHdr(pNumImages) = MapIO.ReadBilOrFloat_Headerfile(imagenamelist(i))
                    ImageName(pNumImages) = imagenamelist(i)
                    If ImageHdr(pNumImages).nbits = 32 Then
                    Else
                    End If
                End If
            End If
        Next i

        If pNumImages <= 0 Then Exit Function
        Header0 = ImageHdr(1)
        Dim AllGood As Boolean = True
        Dim ImagesAreSame As Boolean
        For i = 1 To pNumImages ' check for same map coordinates
            ImagesAreSame = False

            If ImageName(i) <> "" Then
                If Header0.ulxmap = ImageHdr(i).ulxmap Then
                    If Header0.ulymap = ImageHdr(i).ulymap Then
                        If Header0.xdim = ImageHdr(i).xdim Then
                            If Header0.ydim = ImageHdr(i).ydim Then
                                If Header0.ncols = ImageHdr(i).ncols Then
                                    If Header0.nrows = ImageHdr(i).nrows Then ImagesAreSame = True
                                End If

                            End If
                        End If
                    End If
                End If

            End If
            If ImagesAreSame = False Then AllGood = False
        Next i

        If AllGood = False Then
            Exit Function
        End If

        ReDim outimage(ImageHdr(1).ncols * ImageHdr(1).nrows - 1)
        Dim ia(pNumImages) As floatarrays
        ReDim ia(pNumImages)
        ' One zero-initialised Double per output cell, so partial totals never pass through Short.
        Dim cellsums(outimage.GetUpperBound(0)) As Double
        For i = 1 To pNumImages
            MapIO.ReadAnyBilImageTo1D_FloatArray(ImageName(i), ia(i).arr)
        Next i

        Select Case listoperation.ToLower
            Case "sum"
                For j = 0 To outimage.GetUpperBound(0)
                    For i = 1 To pNumImages
                        If j = 30000 Then j = j
                        ' Each cell is summed as Double and rounded to Short once; a total outside
                        ' -32768 to 32767 throws OverflowException.
                        cellsums(j) += ia(i).arr(j)
                    Next i
                    outimage(j) = cellsums(j)
                Next j
            Case "average"
                For j = 0 To outimage.GetUpperBound(0)
                    For i = 1 To pNumImages
                        cellsums(j) += ia(i).arr(j)
                    Next i
                Next j
                For j = 0 To outimage.GetUpperBound(0)
                    ' The Double quotient is rounded to Short with round-half-to-even; cells of 2
                    ' and 3 give 2.5, stored as 2, while 3 and 4 give 3.5, stored as 4.
                    outimage(j) = cellsums(j) / pNumImages
                Next j
            ' As in the Single overload, these names write a zero-filled file and return True.
            Case "range"
            Case "minimum"
            Case "maximum"
            Case "median"
            Case "minority"
            Case "majority"
            Case "variety"

        End Select

        Dim OutHdr As BilHeader
        OutHdr = ImageHdr(1)
        ' The header is marked 16-bit to match the Short array passed to the BIL writer.
        OutHdr.nbits = 16
        OutHdr.byteorder = "I"
        MapIO.writeArrayToBilFile(outfilename, outimage, OutHdr)
        Return True
    End Function

End Class
