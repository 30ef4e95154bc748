' Compares BIL headers, and cuts a byte or short BIL image down to the grid of another image. Each
' subset function reads the sample image's header to get the target origin, pixel size and grid
' size. It reads the whole input image through MapIO.ReadBilImageTo2DArray into a column-by-row
' array. When both pixel sizes match, each target cell copies the input cell at a fixed integer
' offset. Otherwise each cell goes through xy2ll to map coordinates and then through ll2xy back to
' an input cell. Cells that land outside the input grid receive defaultvalue.
Option Strict On
Public Class ImageCalcFunctions


    ''' <summary>
    ''' Only the two header files are read, never pixel data. BilHeader is a structure, so Equals
    ''' compares every field: the strings by value and the Single and Double fields exactly. Two
    ''' origins that differ by 0.0001 already give False.
    ''' </summary>
    Public Shared Function CompareBils(ByVal bil1 As String, ByVal bil2 As String) As Boolean
        Dim Hdr1 As gisTypes.BilHeader = gisfunctions.MapIO.ReadBil_HeaderFile(bil1)
        Dim Hdr2 As gisTypes.BilHeader = gisfunctions.MapIO.ReadBil_HeaderFile(bil2)

        If Hdr1.Equals(Hdr2) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Only the sample image's header is used; its pixels are never read. The result is indexed
    ''' (col, row), the same way the input array is indexed below. Column 0 is the western edge and
    ''' row 0 is the northern edge, because y falls as row rises.
    ''' </summary>
    Public Shared Function SubsetByteImageFromHDR(ByVal inputimagename As String, ByVal sampleimagename As String, Optional ByVal defaultvalue As Byte = 0) As Byte(,)
        Dim samplehdr As gisTypes.BilHeader = gisfunctions.MapIO.ReadBil_HeaderFile(sampleimagename)
        Dim inputImageHdr As gisTypes.BilHeader = gisfunctions.MapIO.ReadBil_HeaderFile(inputimagename)

        Dim subsetImage(,) As Byte
        Dim tmpimage(,) As Byte
        gisfunctions.MapIO.ReadBilImageTo2DArray(inputimagename, tmpimage)
        ReDim subsetImage(samplehdr.ncols, samplehdr.nrows)


        Dim tmpHdr As gisTypes.BilHeader
        Dim col As Integer
        Dim row As Integer
        Dim tmppoint As gisTypes.MapIntPoint
        Dim tmploc As gisTypes.MapSngPoint
        ' These are the map coordinates of the last column and last row of each grid, counted from
        ' the origin by whole pixel steps. For example, ulxmap 100, xdim 10 and ncols 5 give 140.
        Dim x2TL As Single = CSng(samplehdr.ulxmap + samplehdr.xdim * (samplehdr.ncols - 1))
        Dim y2TL As Single = CSng(samplehdr.ulymap - samplehdr.ydim * (samplehdr.nrows - 1))

        Dim xIMGTL As Single = CSng(inputImageHdr.ulxmap + inputImageHdr.xdim * (inputImageHdr.ncols - 1))
        Dim yIMGTL As Single = CSng(inputImageHdr.ulymap - inputImageHdr.ydim * (inputImageHdr.nrows - 1))


        ' Compares the four edges of the sample grid with the four edges of the input grid. When
        ' any one comparison holds, every cell is first set to defaultvalue.
        If samplehdr.ulxmap > inputImageHdr.ulxmap Or samplehdr.ulymap < inputImageHdr.ulymap Or x2TL < xIMGTL Or y2TL > yIMGTL Then
            For col = 0 To samplehdr.ncols - 1
                For row = 0 To samplehdr.nrows - 1

                    subsetImage(col, row) = defaultvalue


                Next
            Next

        End If

        ' Only xdim and ydim are read back from tmpHdr, as the divisors for the offsets below.
        tmpHdr.ulxmap = samplehdr.ulxmap
        tmpHdr.ulymap = samplehdr.ulymap
        tmpHdr.xdim = samplehdr.xdim
        tmpHdr.ydim = samplehdr.ydim
        ' With equal pixel sizes, the origin difference converts to a whole number of pixels. CInt
        ' rounds to the nearest integer, which absorbs small floating-point error. For example,
        ' sample ulxmap 1000, input ulxmap 900 and xdim 10 give Xoffset 10. Sample ulymap 500,
        ' input ulymap 600 and ydim 10 give Yoffset 10. Target cell (0,0) then reads input cell
        ' (10,10).
        If inputImageHdr.xdim = samplehdr.xdim And inputImageHdr.ydim = samplehdr.ydim Then
            Dim Xoffset As Integer = CInt((samplehdr.ulxmap - inputImageHdr.ulxmap) / tmpHdr.xdim)
            Dim Yoffset As Integer = CInt((inputImageHdr.ulymap - samplehdr.ulymap) / tmpHdr.ydim)
            For col = 0 To samplehdr.ncols - 1
                For row = 0 To samplehdr.nrows - 1
                    'row goes down, col goes right
                    'ul pt of tmpHdr geo is ul pt of file geo
                    'xcorrd + Xoffset, y coord + yoffset
                    If col + Xoffset < 0 Or row + Yoffset < 0 Or col + Xoffset >= inputImageHdr.ncols Or row + Yoffset >= inputImageHdr.nrows Then
                        subsetImage(col, row) = defaultvalue
                    Else
                        subsetImage(col, row) = tmpimage(col + Xoffset, row + Yoffset)
                    End If
                Next
            Next

        Else
            ' With different pixel sizes, each cell is looked up through its map coordinate. For
            ' example, take a sample xdim of 5, an input xdim of 10, and both origins at 0. Column
            ' 3 maps to x 15, and CInt(1.5) gives input column 2. Column 5 maps to x 25, and
            ' CInt(2.5) also gives 2, because CInt rounds halves to the even integer.
            For col = 0 To samplehdr.ncols - 1
                For row = 0 To samplehdr.nrows - 1
                    tmploc = gisfunctions.ImageCalcFunctions.xy2ll(col, row, CSng(samplehdr.ulxmap), CSng(samplehdr.ulymap), samplehdr.xdim, samplehdr.ydim)

                    tmppoint = gisfunctions.ImageCalcFunctions.ll2xy(tmploc.x, tmploc.y, CSng(inputImageHdr.ulxmap), CSng(inputImageHdr.ulymap), inputImageHdr.xdim, inputImageHdr.ydim)

                    ' Testing against ncols - 1 and nrows - 1 with > is the same test as >= ncols
                    ' and >= nrows.
                    If tmppoint.x < 0 Or tmppoint.y < 0 Or tmppoint.x > inputImageHdr.ncols - 1 Or tmppoint.y > inputImageHdr.nrows - 1 Then
                        subsetImage(col, row) = defaultvalue
                    Else
                        subsetImage(col, row) = tmpimage(tmppoint.x, tmppoint.y)
                    End If
                Next
            Next
        End If

        Return subsetImage
    End Function

    ''' <summary>
    ''' Follows the same steps as SubsetByteImageFromHDR, applied to Short pixels. When the caller
    ''' gives no defaultvalue, uncovered cells receive -9999.
    ''' </summary>
    Public Shared Function SubsetShortImageFromHDR(ByVal inputimagename As String, ByVal sampleimagename As String, Optional ByVal defaultvalue As Short = -9999) As Short(,)
        Dim samplehdr As gisTypes.BilHeader = gisfunctions.MapIO.ReadBil_HeaderFile(sampleimagename)
        Dim inputImageHdr As gisTypes.BilHeader = gisfunctions.MapIO.ReadBil_HeaderFile(inputimagename)

        Dim subsetImage(,) As Short
        Dim tmpimage(,) As Short
        gisfunctions.MapIO.ReadBilImageTo2DArray(inputimagename, tmpimage)
        ReDim subsetImage(samplehdr.ncols, samplehdr.nrows)


        Dim tmpHdr As gisTypes.BilHeader
        Dim col As Integer
        Dim row As Integer
        Dim tmppoint As gisTypes.MapIntPoint
        Dim tmploc As gisTypes.MapSngPoint
        Dim x2TL As Single = CSng(samplehdr.ulxmap + samplehdr.xdim * (samplehdr.ncols - 1))
        Dim y2TL As Single = CSng(samplehdr.ulymap - samplehdr.ydim * (samplehdr.nrows - 1))

        Dim xIMGTL As Single = CSng(inputImageHdr.ulxmap + inputImageHdr.xdim * (inputImageHdr.ncols - 1))
        Dim yIMGTL As Single = CSng(inputImageHdr.ulymap - inputImageHdr.ydim * (inputImageHdr.nrows - 1))


        If samplehdr.ulxmap > inputImageHdr.ulxmap Or samplehdr.ulymap < inputImageHdr.ulymap Or x2TL < xIMGTL Or y2TL > yIMGTL Then
            For col = 0 To samplehdr.ncols - 1
                For row = 0 To samplehdr.nrows - 1

                    subsetImage(col, row) = defaultvalue


                Next
            Next

        End If

        tmpHdr.ulxmap = samplehdr.ulxmap
        tmpHdr.ulymap = samplehdr.ulymap
        tmpHdr.xdim = samplehdr.xdim
        tmpHdr.ydim = samplehdr.ydim
        If inputImageHdr.xdim = samplehdr.xdim And inputImageHdr.ydim = samplehdr.ydim Then
            Dim Xoffset As Integer = CInt((samplehdr.ulxmap - inputImageHdr.ulxmap) / tmpHdr.xdim)
            Dim Yoffset As Integer = CInt((inputImageHdr.ulymap - samplehdr.ulymap) / tmpHdr.ydim)
            For col = 0 To samplehdr.ncols - 1
                For row = 0 To samplehdr.nrows - 1
                    'row goes down, col goes right
                    'ul pt of tmpHdr geo is ul pt of file geo
                    'xcorrd + Xoffset, y coord + yoffset
                    If col + Xoffset < 0 Or row + Yoffset < 0 Or col + Xoffset >= inputImageHdr.ncols Or row + Yoffset >= inputImageHdr.nrows Then
                        subsetImage(col, row) = defaultvalue
                    Else
                        subsetImage(col, row) = tmpimage(col + Xoffset, row + Yoffset)
                    End If
                Next
            Next

        Else
            For col = 0 To samplehdr.ncols - 1
                For row = 0 To samplehdr.nrows - 1
                    tmploc = gisfunctions.ImageCalcFunctions.xy2ll(col, row, CSng(samplehdr.ulxmap), CSng(samplehdr.ulymap), samplehdr.xdim, samplehdr.ydim)

                    tmppoint = gisfunctions.ImageCalcFunctions.ll2xy(tmploc.x, tmploc.y, CSng(inputImageHdr.ulxmap), CSng(inputImageHdr.ulymap), inputImageHdr.xdim, inputImageHdr.ydim)

                    If tmppoint.x < 0 Or tmppoint.y < 0 Or tmppoint.x > inputImageHdr.ncols - 1 Or tmppoint.y > inputImageHdr.nrows - 1 Then
                        subsetImage(col, row) = defaultvalue
                    Else
                        subsetImage(col, row) = tmpimage(tmppoint.x, tmppoint.y)
                    End If
                Next
            Next
        End If

        Return subsetImage
    End Function

    ''' <summary>
    ''' Converts a pixel column and row to map coordinates, where (ULx, ULy) is the coordinate of
    ''' column 0, row 0. x rises by x_pixsize per column and y falls by y_pixsize per row. For
    ''' example, column 2, row 3 with ULx 100, ULy 500 and pixel size 10 gives (120, 470).
    ''' </summary>
    Public Shared Function xy2ll(ByVal x_coord As Single, ByVal y_coord As Single, ByVal ULx As Single, ByVal ULy As Single, ByVal x_pixsize As Single, ByVal y_pixsize As Single) As gisTypes.MapSngPoint
        Dim tmppoint As gisTypes.MapSngPoint

        tmppoint.y = ULy - y_coord * y_pixsize

        tmppoint.x = ULx + x_coord * x_pixsize

        Return tmppoint
    End Function

    ''' <summary>
    ''' Inverts xy2ll and rounds to the nearest pixel with CInt, which rounds halves to even. With
    ''' ULx 0 and pixel size 10, a longitude of 15 gives column 2 and 25 also gives 2. A zero pixel
    ''' size, or a quotient beyond the Integer range, makes CInt throw an OverflowException. The
    ''' result can be negative or past the grid, so callers must test it against the grid bounds.
    ''' </summary>
    Public Shared Function ll2xy(ByVal longitude As Single, ByVal latitude As Single, ByVal ULx As Single, ByVal ULy As Single, ByVal x_pixsize As Single, ByVal y_pixsize As Single) As gisTypes.MapIntPoint
        Dim tmppoint As gisTypes.MapIntPoint

        tmppoint.y = CInt((ULy - latitude) / y_pixsize)

        tmppoint.x = CInt((longitude - ULx) / x_pixsize)

        Return tmppoint
    End Function
End Class
