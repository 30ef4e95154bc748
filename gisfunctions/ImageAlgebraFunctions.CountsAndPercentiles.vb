' Builds per-cell summary rasters from a stack of images: a count of values inside a range, a
' percentile or quantile at a fixed or per-cell level, and a simple linear regression against
' observed values. Each function follows the same path. It keeps the listed names that are
' non-empty and exist on disk in 1-based arrays, then resamples each onto the ReferenceHeader grid
' with MapIO.ReadClipResampleAnyBilImageTo1DArray. It gathers each cell's valid values across the
' stack, computes the cell's result when enough values are valid, and writes the grid through
' MapIO. Values from MissingValueFrom to MissingValueTo inclusive count as missing, and cells with
' too few valid values receive MissingValueOut.
Option Explicit On
Option Strict Off
Imports System.IO
Imports gisfunctions.gisTypes
Imports System.Math
Imports System.Xml.Serialization

Partial Public Class ImageAlgebraFunctions

''' <summary>
''' For each cell, counts how many valid values across the image stack lie from RangeLowerLimit to
''' RangeUpperLimit inclusive, and fills outimage with those counts on the ReferenceHeader grid.
''' Returns True; when no listed file exists it returns the default False and leaves outimage
''' untouched.
''' </summary>
Public Shared Function ImageListCountInRange(ByVal imagenamelist() As String, ByVal RangeLowerLimit As Double, ByVal RangeUpperLimit As Double, _
                                    ByRef outimage() As Single, ByVal outfilename As String, ByVal ReferenceHeader As BilHeader, _
                                    Optional ByVal MissingValueFrom As Integer = -9999, Optional ByVal MissingValueTo As Integer = -9999, Optional ByVal MissingValueOut As Integer = -9999, _
                                    Optional ByVal MaxAllowedMissingPercentage As Integer = 50, Optional ByVal writeoutputs As Boolean = True, Optional ByVal WriteOutputsAsFloat As Boolean = False) As Boolean

    'This function returns the number of images from a list of images that fall into a certain range 
    Dim ImageCount As Integer = 0
    Dim readheaderresult As Boolean
    Dim BilHeaders() As BilHeader
    Dim imageFileNames() As String

    ' Index 0 of BilHeaders and imageFileNames is left empty; kept names land at 1..ImageCount,
    ' which is why later loops run 1 To ImageCount. Empty names and files that do not exist are
    ' skipped without any error.
    For i As Integer = 0 To imagenamelist.GetUpperBound(0)
        If imagenamelist(i) = "" Then Continue For
        If Not File.Exists(imagenamelist(i)) Then Continue For
        ImageCount += 1
        ReDim Preserve BilHeaders(ImageCount)
        ReDim Preserve imageFileNames(ImageCount)
        BilHeaders(ImageCount) = MapIO.ReadBilOrFloat_Headerfile(imagenamelist(i))
        imageFileNames(ImageCount) = imagenamelist(i)
        Dim nbits As Integer = BilHeaders(ImageCount).nbits
    Next

    If ImageCount > 0 Then
        ' The output always takes the reference grid's size, whatever the sizes of the input
        ' images.
        ReDim outimage(ReferenceHeader.ncols * ReferenceHeader.nrows - 1)
        Dim outimageNvld(ReferenceHeader.ncols * ReferenceHeader.nrows - 1) As Short

        Dim ImageArray(ImageCount) As floatarrays
        ReDim ImageArray(ImageCount)

        Dim Maxmissingallowed As Integer

        For filecount As Integer = 1 To ImageCount
            ' Each image is clipped and resampled to ReferenceHeader, so every ImageArray(n).arr
            ' shares the cell indexing of outimage.
            Call MapIO.ReadClipResampleAnyBilImageTo1DArray(imageFileNames(filecount), ReferenceHeader, ImageArray(filecount).arr, MissingValueFrom, MissingValueTo, MissingValueOut)
        Next

        ' Despite its name, this is the minimum number of valid values a cell needs. For 5 images
        ' at 50 percent, 50 * 5 / 100 = 2.5 rounds away from zero to 3, so a cell with only 2
        ' valid values gets MissingValueOut. At 100 percent the threshold is 0 and every cell gets
        ' a count.
        Maxmissingallowed = CInt(Round(((100 - MaxAllowedMissingPercentage) * ImageCount / 100), 0, MidpointRounding.AwayFromZero))

        For cellcount As Integer = 0 To outimage.GetUpperBound(0)
            Dim RangeTrueCount As Integer = 0
            Dim VldCount As Integer = 0
            Dim CellArray() As Single = Nothing
            For filecount As Integer = 1 To ImageCount
                ' A value is valid only outside the closed missing range; with the defaults, only
                ' exactly -9999 is rejected.
                If (ImageArray(filecount).arr(cellcount) < MissingValueFrom OrElse ImageArray(filecount).arr(cellcount) > MissingValueTo) Then

                    ' CellArray is rebuilt for each cell and grows one slot per valid value, so it
                    ' holds exactly VldCount entries.
                    ReDim Preserve CellArray(VldCount)
                    CellArray(VldCount) = ImageArray(filecount).arr(cellcount)
                    VldCount += 1
                End If
            Next

            If VldCount >= Maxmissingallowed Then
                'finished adding values to cell array
                For ccc As Integer = 0 To VldCount - 1
                    ' Both limits are inclusive: with lower 10 and upper 20, values 10, 15 and 20
                    ' all count, while 20.5 does not.
                    If CellArray(ccc) >= RangeLowerLimit And CellArray(ccc) <= RangeUpperLimit Then RangeTrueCount += 1
                Next
                outimage(cellcount) = RangeTrueCount
            Else
                outimage(cellcount) = MissingValueOut
            End If
        Next

        If writeoutputs Then
            ' The written header copies the reference grid's geometry, with nbits and byteorder
            ' overridden before either writer runs.
            Dim outheader As BilHeader = ReferenceHeader
            outheader.nbits = 16
            outheader.byteorder = "I"

            If WriteOutputsAsFloat Then
                ' WriteOutputsAsFloat picks the float writer; otherwise MapIO picks an integer
                ' format. The stored values are whole-number counts or MissingValueOut.
                Call MapIO.writeArrayTofltFile(outfilename, outimage, outheader)
            Else
                Call MapIO.WriteArrayToOptimumIntBilFile(outfilename, outimage, outheader)
            End If

        End If
        ImageListCountInRange = True
    End If
End Function

''' <summary>
''' Takes one fixed percentile of each cell's valid values across the stack through
''' ImageGlobalStatistics.Percentile and stores it in outimage on the reference grid. Returns True
''' when at least one listed file exists, otherwise False.
''' </summary>
Public Shared Function ImagePercentileToQuantity(ByVal imagenamelist() As String, ByVal percentile As Double, _
                               ByRef outimage() As Single, ByVal outfilename As String, ByVal ReferenceHeader As BilHeader, _
                               Optional ByVal MissingValueFrom As Integer = -9999, Optional ByVal MissingValueTo As Integer = -9999, Optional ByVal MissingValueOut As Integer = -9999, _
                               Optional ByVal MaxAllowedMissingPercentage As Integer = 50, Optional ByVal writeoutputs As Boolean = True, Optional ByVal WriteOutputsAsFloat As Boolean = False) As Boolean

    'This function returns the value at a certain percentile from a list of images 
    Dim ImageCount As Integer = 0
    Dim readheaderresult As Boolean
    Dim BilHeaders() As BilHeader
    Dim imageFileNames() As String

    For i As Integer = 0 To imagenamelist.GetUpperBound(0)
        If imagenamelist(i) = "" Then Continue For
        If Not File.Exists(imagenamelist(i)) Then Continue For
        ImageCount += 1
        ReDim Preserve BilHeaders(ImageCount)
        ReDim Preserve imageFileNames(ImageCount)
        BilHeaders(ImageCount) = MapIO.ReadBilOrFloat_Headerfile(imagenamelist(i))
        imageFileNames(ImageCount) = imagenamelist(i)
        Dim nbits As Integer = BilHeaders(ImageCount).nbits
    Next

    If ImageCount > 0 Then
        ReDim outimage(ReferenceHeader.ncols * ReferenceHeader.nrows - 1)
        ' Holds each cell's valid count; while a cell is being gathered, the Short value also
        ' serves as the next free index of CellArray.
        Dim outimageNvld(ReferenceHeader.ncols * ReferenceHeader.nrows - 1) As Short

        Dim ImageArray(ImageCount) As floatarrays
        ReDim ImageArray(ImageCount)

        For filecount As Integer = 1 To ImageCount
            Call MapIO.ReadClipResampleAnyBilImageTo1DArray(imageFileNames(filecount), ReferenceHeader, ImageArray(filecount).arr, MissingValueFrom, MissingValueTo, MissingValueOut)
        Next

        ' Same threshold as in the count function: the fewest valid values a cell needs, e.g. 3
        ' for 5 images at 50 percent.
        Dim Maxmissingallowed As Integer = CInt(Round(((100 - MaxAllowedMissingPercentage) * ImageCount / 100), 0, MidpointRounding.AwayFromZero))
        Dim CellArray() As Single = Nothing

        For cellcount As Integer = 0 To outimage.GetUpperBound(0)
            CellArray = Nothing
            For filecount As Integer = 1 To ImageCount
                If (ImageArray(filecount).arr(cellcount) < MissingValueFrom OrElse ImageArray(filecount).arr(cellcount) > MissingValueTo) Then

                    ' CellArray is emptied for each cell and grows to the running count, so it
                    ' holds exactly this cell's valid values. outimageNvld is Short, so a cell's
                    ' count cannot exceed 32767.
                    ReDim Preserve CellArray(outimageNvld(cellcount))
                    CellArray(outimageNvld(cellcount)) = ImageArray(filecount).arr(cellcount)
                    outimageNvld(cellcount) += 1
                End If
            Next

            ' Below the threshold no percentile is attempted and MissingValueOut is stored.
            If outimageNvld(cellcount) >= Maxmissingallowed Then
                Dim percentilevalue As Single
                'do percentile of the cell array and return outimage
                percentilevalue = CSng(ImageGlobalStatistics.Percentile(CellArray, percentile, -9999))
                outimage(cellcount) = percentilevalue
            Else
                outimage(cellcount) = MissingValueOut
            End If

        Next

        ' When writeoutputs is False nothing is written, but outimage is still filled for the
        ' caller.
        If writeoutputs Then
            Dim outheader As BilHeader = ReferenceHeader
            outheader.nbits = 33
            outheader.byteorder = "I"

            If WriteOutputsAsFloat Then
                Call MapIO.writeArrayTofltFile(outfilename, outimage, outheader)
            Else
                Call MapIO.WriteArrayToOptimumIntBilFile(outfilename, outimage, outheader)
            End If

        End If

        ImagePercentileToQuantity = True
    End If

End Function

''' <summary>
''' Overload that reads the percentile level for each cell from percentileGridFile instead of taking
''' one fixed value. It runs only when that grid's rows, columns and xdim match the first existing
''' image; otherwise it returns False without filling outimage.
''' </summary>
Public Shared Function ImagePercentileToQuantity(ByVal imagenamelist() As String, ByVal percentileGridFile As String, _
                               ByRef outimage() As Single, ByVal outfilename As String, ByVal ReferenceHeader As BilHeader, _
                               Optional ByVal MissingValueFrom As Integer = -9999, Optional ByVal MissingValueTo As Integer = -9999, Optional ByVal MissingValueOut As Integer = -9999, _
                               Optional ByVal MaxAllowedMissingPercentage As Integer = 50, Optional ByVal writeoutputs As Boolean = True, Optional ByVal WriteOutputsAsFloat As Boolean = False) As Boolean

    'This function returns the value at a certain percentile from a list of images 
    Dim ImageCount As Integer = 0
    Dim readheaderresult As Boolean
    Dim BilHeaders() As BilHeader
    Dim imageFileNames() As String

    For i As Integer = 0 To imagenamelist.GetUpperBound(0)
        If imagenamelist(i) = "" Then Continue For
        If Not File.Exists(imagenamelist(i)) Then Continue For
        ImageCount += 1
        ReDim Preserve BilHeaders(ImageCount)
        ReDim Preserve imageFileNames(ImageCount)
        BilHeaders(ImageCount) = MapIO.ReadBilOrFloat_Headerfile(imagenamelist(i))
        imageFileNames(ImageCount) = imagenamelist(i)
        Dim nbits As Integer = BilHeaders(ImageCount).nbits
    Next

    ' The percentile grid's header is read before ImageCount is checked, so the file is opened
    ' even when no image survives.
    Dim PctileHeader As BilHeader = MapIO.ReadBilOrFloat_Headerfile(percentileGridFile)
    Dim percentilegrid() As Single

    ' AndAlso stops BilHeaders(1) from being indexed when ImageCount is 0, since BilHeaders is
    ' then never allocated. The shape check is made against the first image, not ReferenceHeader;
    ' the grid is resampled to the reference below in any case.
    If ImageCount > 0 AndAlso (PctileHeader.nrows = BilHeaders(1).nrows And PctileHeader.ncols = BilHeaders(1).ncols And PctileHeader.xdim = BilHeaders(1).xdim) Then
        ReDim percentilegrid(ReferenceHeader.ncols * ReferenceHeader.nrows - 1)
        If ImageCount > 0 Then
            ReDim outimage(ReferenceHeader.ncols * ReferenceHeader.nrows - 1)
            Dim outimageNvld(ReferenceHeader.ncols * ReferenceHeader.nrows - 1) As Short

            Dim ImageArray(ImageCount) As floatarrays
            ReDim ImageArray(ImageCount)

            For filecount As Integer = 1 To ImageCount
                Call MapIO.ReadClipResampleAnyBilImageTo1DArray(imageFileNames(filecount), ReferenceHeader, ImageArray(filecount).arr, MissingValueFrom, MissingValueTo, MissingValueOut)
            Next
            ' The percentile grid goes through the same clip and resample as the images, so
            ' percentilegrid(cellcount) lines up with each output cell.
            Call MapIO.ReadClipResampleAnyBilImageTo1DArray(percentileGridFile, ReferenceHeader, percentilegrid, MissingValueFrom, MissingValueTo, MissingValueOut)

            Dim Maxmissingallowed As Integer = CInt(Round(((100 - MaxAllowedMissingPercentage) * ImageCount / 100), 0, MidpointRounding.AwayFromZero))
            Dim CellArray() As Single = Nothing

            For cellcount As Integer = 0 To outimage.GetUpperBound(0)
                CellArray = Nothing
                For filecount As Integer = 1 To ImageCount
                    If (ImageArray(filecount).arr(cellcount) < MissingValueFrom OrElse ImageArray(filecount).arr(cellcount) > MissingValueTo) Then

                        ReDim Preserve CellArray(outimageNvld(cellcount))
                        CellArray(outimageNvld(cellcount)) = ImageArray(filecount).arr(cellcount)
                        outimageNvld(cellcount) += 1
                    End If
                Next

                ' Each cell passes its own level from percentilegrid, with no check on that level,
                ' so a missing-value code in the grid reaches Percentile unchanged.
                If outimageNvld(cellcount) >= Maxmissingallowed Then
                    Dim percentilevalue As Single
                    'do percentile of the cell array and return outimage
                    percentilevalue = CSng(ImageGlobalStatistics.Percentile(CellArray, percentilegrid(cellcount), -9999))
                    outimage(cellcount) = percentilevalue
                Else
                    outimage(cellcount) = MissingValueOut
                End If
            Next

            If writeoutputs Then
                Dim outheader As BilHeader = ReferenceHeader
                outheader.nbits = 33
                outheader.byteorder = "I"

                If WriteOutputsAsFloat Then
                    Call MapIO.writeArrayTofltFile(outfilename, outimage, outheader)
                Else
                    Call MapIO.WriteArrayToOptimumIntBilFile(outfilename, outimage, outheader)
                End If
            End If
        End If
        ' True is set only inside the shape check, so a mismatched percentile grid makes the call
        ' return False.
        ImagePercentileToQuantity = True
    End If

End Function

''' <summary>
''' Computes one fixed quantile of each cell's valid values through ImageGlobalStatistics.Quantile.
''' Apart from that it follows the same gather, threshold and write steps as the fixed-percentile
''' version.
''' </summary>
Public Shared Function ImageQuantityToPercentile(ByVal imagenamelist() As String, ByVal quantile As Double, _
                           ByRef outimage() As Single, ByVal outfilename As String, ByVal ReferenceHeader As BilHeader, _
                           Optional ByVal MissingValueFrom As Integer = -9999, Optional ByVal MissingValueTo As Integer = -9999, Optional ByVal MissingValueOut As Integer = -9999, _
                           Optional ByVal MaxAllowedMissingPercentage As Integer = 50, Optional ByVal writeoutputs As Boolean = True, Optional ByVal WriteOutputsAsFloat As Boolean = False) As Boolean

    'This function returns the value at a certain quantile from a list of images 
    Dim ImageCount As Integer = 0
    Dim readheaderresult As Boolean
    Dim BilHeaders() As BilHeader
    Dim imageFileNames() As String

    For i As Integer = 0 To imagenamelist.GetUpperBound(0)
        If imagenamelist(i) = "" Then Continue For
        If Not File.Exists(imagenamelist(i)) Then Continue For
        ImageCount += 1
        ReDim Preserve BilHeaders(ImageCount)
        ReDim Preserve imageFileNames(ImageCount)
        BilHeaders(ImageCount) = MapIO.ReadBilOrFloat_Headerfile(imagenamelist(i))
        imageFileNames(ImageCount) = imagenamelist(i)
        Dim nbits As Integer = BilHeaders(ImageCount).nbits
    Next

    If ImageCount > 0 Then
        ReDim outimage(ReferenceHeader.ncols * ReferenceHeader.nrows - 1)
        Dim outimageNvld(ReferenceHeader.ncols * ReferenceHeader.nrows - 1) As Short

        Dim ImageArray(ImageCount) As floatarrays
        ReDim ImageArray(ImageCount)


        For filecount As Integer = 1 To ImageCount
            Call MapIO.ReadClipResampleAnyBilImageTo1DArray(imageFileNames(filecount), ReferenceHeader, ImageArray(filecount).arr, MissingValueFrom, MissingValueTo, MissingValueOut)
        Next

        Dim Maxmissingallowed As Integer = CInt(Round(((100 - MaxAllowedMissingPercentage) * ImageCount / 100), 0, MidpointRounding.AwayFromZero))
        Dim CellArray() As Single = Nothing

        For cellcount As Integer = 0 To outimage.GetUpperBound(0)
            CellArray = Nothing
            For filecount As Integer = 1 To ImageCount
                ' Valid values are gathered in file order, unsorted, before they reach Quantile.
                If (ImageArray(filecount).arr(cellcount) < MissingValueFrom OrElse ImageArray(filecount).arr(cellcount) > MissingValueTo) Then

                    ReDim Preserve CellArray(outimageNvld(cellcount))
                    CellArray(outimageNvld(cellcount)) = ImageArray(filecount).arr(cellcount)
                    outimageNvld(cellcount) += 1
                End If
            Next

            If outimageNvld(cellcount) >= Maxmissingallowed Then
                Dim percentilevalue As Single
                ' The -9999 passed here is a literal rather than MissingValueFrom, so it stays the
                ' same when the caller changes the missing range.
                percentilevalue = CSng(ImageGlobalStatistics.Quantile(CellArray, quantile, -9999))
                outimage(cellcount) = percentilevalue
            Else
                outimage(cellcount) = MissingValueOut
            End If

        Next

        If writeoutputs Then
            Dim outheader As BilHeader = ReferenceHeader
            outheader.nbits = 33
            outheader.byteorder = "I"

            If WriteOutputsAsFloat Then
                Call MapIO.writeArrayTofltFile(outfilename, outimage, outheader)
            Else
                Call MapIO.WriteArrayToOptimumIntBilFile(outfilename, outimage, outheader)
            End If

        End If

        ImageQuantityToPercentile = True
    End If

End Function

''' <summary>
''' Overload that takes each cell's quantile level from quantileGridFile. Before gathering, it
''' estimates the memory the stack needs. When that exceeds two thirds of physical memory, it may
''' switch to the first image's grid and works out how the cells would split into fragments. The
''' per-cell gather then runs on whichever grid ReferenceHeader holds.
''' </summary>
Public Shared Function ImageQuantityToPercentile(ByVal imagenamelist() As String, ByVal quantileGridFile As String, _
                               ByRef outimage() As Single, ByVal outfilename As String, ByVal ReferenceHeader As BilHeader, _
                               Optional ByVal MissingValueFrom As Integer = -9999, Optional ByVal MissingValueTo As Integer = -9999, Optional ByVal MissingValueOut As Integer = -9999, _
                               Optional ByVal MaxAllowedMissingPercentage As Integer = 50, Optional ByVal writeoutputs As Boolean = True, Optional ByVal WriteOutputsAsFloat As Boolean = False) As Boolean

    'This function returns the value at a certain quantile from a list of images 
    Dim ImageCount As Integer = 0
    Dim readheaderresult As Boolean
    Dim BilHeaders() As BilHeader
    Dim imageFileNames() As String

    For i As Integer = 0 To imagenamelist.GetUpperBound(0)
        If imagenamelist(i) = "" Then Continue For
        If Not File.Exists(imagenamelist(i)) Then Continue For
        ImageCount += 1
        ReDim Preserve BilHeaders(ImageCount)
        ReDim Preserve imageFileNames(ImageCount)
        BilHeaders(ImageCount) = MapIO.ReadBilOrFloat_Headerfile(imagenamelist(i))
        imageFileNames(ImageCount) = imagenamelist(i)
        Dim nbits As Integer = BilHeaders(ImageCount).nbits
    Next

    Dim PctileHeader As BilHeader = MapIO.ReadBilOrFloat_Headerfile(quantileGridFile)
    Dim percentilegrid() As Single

    ' As in the percentile-grid overload, the quantile grid must match the first image in rows,
    ' columns and xdim, and AndAlso guards the BilHeaders(1) access when no image exists.
    If ImageCount > 0 AndAlso (PctileHeader.nrows = BilHeaders(1).nrows And PctileHeader.ncols = BilHeaders(1).ncols And PctileHeader.xdim = BilHeaders(1).xdim) Then
        ReDim percentilegrid(ReferenceHeader.ncols * ReferenceHeader.nrows - 1)
        'check reference header versus available free memory
        'NOTE THINKING ON THIS FN SUGGESTS THAT LOADING THAT ARRAY INTO MEMORY IN FRAGMENTS WON'T DO ANYTHING

        Dim theUnInt64 As UInt64
        ' Physical and virtual memory totals come from My.Computer.Info; only the physical total
        ' feeds the estimate below.
        Dim theTotalPhysMem As UInt64 = My.Computer.Info.TotalPhysicalMemory
        theUnInt64 = My.Computer.Info.TotalVirtualMemory
        Dim FreeDiskSpace As UInt64
        Dim sDriveLetter As String = "C"

        Dim QuantileImageSize As Double

        ' Free space on drive C is read through WMI's Win32_LogicalDisk class; oDisk.Get loads the
        ' instance before its FreeSpace property is read.
        Dim oDisk As System.Management.ManagementObject = New System.Management.ManagementObject("Win32_LogicalDisk.DeviceID=""" + sDriveLetter + ":""")
        oDisk.Get()
        FreeDiskSpace = CType(oDisk.Item("FreeSpace"), UInt64)
        ' Estimated bytes: 4 per Single cell, for the ImageCount images plus the quantile grid,
        ' doubled. A 1000 by 1000 grid with 9 images gives 1,000,000 * 4 * 10 * 2 = 80,000,000.
        QuantileImageSize = ReferenceHeader.ncols * ReferenceHeader.nrows * 4 * (ImageCount + 1) * 2
        Dim AvailableMemory As Double
        ' The budget is two thirds of physical memory; for example, 6 GB gives a budget of 4 GB.
        AvailableMemory = theTotalPhysMem / 1.5
        ' and the flagged file's header image is not aligned to the extent of the reference, also
        ' have to make sure the flagged file's extent is enclosed entirely in the extent of the reference
        If QuantileImageSize > AvailableMemory Then
            Dim FlaggedImageIsFullCover As Boolean
            FlaggedImageIsFullCover = True
            Dim FirstImageHeader As BilHeader
            FirstImageHeader = MapIO.ReadBil_HeaderFile(imageFileNames(1))
            ' Every kept image is compared with the first; one mismatch clears the full-cover flag
            ' and ends the scan.
            For i As Integer = 1 To imageFileNames.GetUpperBound(0)
                If ImageCompare.Image1IsCollocatedWithImage2(FirstImageHeader, MapIO.ReadBil_HeaderFile(imageFileNames(i))) = False Then
                    FlaggedImageIsFullCover = False
                    Exit For
                End If
            Next
            If FlaggedImageIsFullCover = True Then
                ' ReferenceHeader is ByVal, so switching it to the first image's header changes
                ' only the rest of this call: outimage size, resampling target and written header.
                ReferenceHeader = FirstImageHeader
            End If
            Dim numberOfImageFragments As Integer
            ' Fragments = estimate / budget + 1, converted by CInt, which rounds. With 80,000,000
            ' bytes and a 30,000,000 budget: 2.67 + 1 = 3.67, giving 4.
            numberOfImageFragments = CInt(((FirstImageHeader.ncols * FirstImageHeader.nrows * 4 * (ImageCount + 1) * 2) / AvailableMemory) + 1)

            ' compute the maximum number of cells that can be loaded into memory, given that two rows of data (1 archive grid and 1 flagged grid)
            ' will be indexed over by the same number of cells at a time
            Dim maxNumCellsAtOnce As UInt64
            ' Cells per fragment is the ceiling of (cell count - 1) / fragments. For 1,000,000
            ' cells and 4 fragments, ceiling(999999 / 4) = 250000.
            maxNumCellsAtOnce = CULng(Math.Ceiling(CDbl(CULng(ReferenceHeader.nrows * ReferenceHeader.ncols - 1)) / numberOfImageFragments))

            ' holds the starting cell index for each archive grid and flagged grid fragment
            Dim toPointNumberArray(numberOfImageFragments) As UInt64
            ' Fragment start indices sit at array positions 1..fragments: 0, 250000, 500000 and
            ' 750000 for the example above, with position 0 left empty.
            toPointNumberArray(1) = 0
            For i As Integer = 2 To numberOfImageFragments
                toPointNumberArray(i) = toPointNumberArray(i - 1) + maxNumCellsAtOnce
            Next

            ImageCompare.Image1IsCollocatedWithImage2(FirstImageHeader, MapIO.ReadBil_HeaderFile(quantileGridFile))
        End If
        If ImageCount > 0 Then
            ReDim outimage(ReferenceHeader.ncols * ReferenceHeader.nrows - 1)
            Dim outimageNvld(ReferenceHeader.ncols * ReferenceHeader.nrows - 1) As Short

            Dim ImageArray(ImageCount) As floatarrays
            ReDim ImageArray(ImageCount)


            For filecount As Integer = 1 To ImageCount
                Call MapIO.ReadClipResampleAnyBilImageTo1DArray(imageFileNames(filecount), ReferenceHeader, ImageArray(filecount).arr, MissingValueFrom, MissingValueTo, MissingValueOut)
            Next
            ' The quantile grid is resampled onto the same ReferenceHeader as the images, so its
            ' cells line up with outimage even after the header switch above.
            Call MapIO.ReadClipResampleAnyBilImageTo1DArray(quantileGridFile, ReferenceHeader, percentilegrid, MissingValueFrom, MissingValueTo, MissingValueOut)

            Dim Maxmissingallowed As Integer = CInt(Round(((100 - MaxAllowedMissingPercentage) * ImageCount / 100), 0, MidpointRounding.AwayFromZero))
            Dim CellArray() As Single = Nothing

            For cellcount As Integer = 0 To outimage.GetUpperBound(0)
                CellArray = Nothing
                For filecount As Integer = 1 To ImageCount
                    If (ImageArray(filecount).arr(cellcount) < MissingValueFrom OrElse ImageArray(filecount).arr(cellcount) > MissingValueTo) Then

                        ReDim Preserve CellArray(outimageNvld(cellcount))
                        CellArray(outimageNvld(cellcount)) = ImageArray(filecount).arr(cellcount)
                        outimageNvld(cellcount) += 1
                    End If
                Next

                ' Each cell's level comes from percentilegrid and is widened to Double for
                ' Quantile.
                If outimageNvld(cellcount) >= Maxmissingallowed Then
                    Dim percentilevalue As Single
                    'do quantile of the cell array and return outimage
                    percentilevalue = CSng(ImageGlobalStatistics.Quantile(CellArray, CDbl(percentilegrid(cellcount)), -9999))
                    outimage(cellcount) = percentilevalue
                Else
                    outimage(cellcount) = MissingValueOut
                End If
            Next

            If writeoutputs Then
                Dim outheader As BilHeader = ReferenceHeader
                outheader.nbits = 33
                outheader.byteorder = "I"

                If WriteOutputsAsFloat Then
                    Call MapIO.writeArrayTofltFile(outfilename, outimage, outheader)
                Else
                    Call MapIO.WriteArrayToOptimumIntBilFile(outfilename, outimage, outheader)
                End If
            End If

        End If

        ' Set whenever the shape check passes, whether or not the memory branch ran.
        ImageQuantityToPercentile = True
    End If

End Function

''' <summary>
''' For each cell, fits a least-squares line with the cell's image values as X and the paired
''' PredictandObs values as Y. It then writes slope, intercept and r2 grids named OutputPrefix_slp,
''' _int and _r2 in OutputFolder. Returns True when at least one predictor file exists; otherwise it
''' returns False and writes nothing.
''' </summary>
Public Shared Function ImageRegression(PredictandObs() As Double, PredictorImageFiles() As String, ByVal OutputFolder As String, ByVal OutputPrefix As String, ByVal ReferenceHeader As BilHeader, ByVal OutputAsPctInt As Boolean, _
                                     Optional ByVal MissingValueFrom As Integer = -9999, Optional ByVal MissingValueTo As Integer = -9999, Optional ByVal MissingValueOut As Integer = -9999, _
                                     Optional ByVal MaxAllowedMissingPercentage As Integer = 50) As Boolean

    'This function does a regression of an observed set of values at images against a series of predictor images.
    Dim ImageCount As Integer = 0
    Dim readheaderresult As Boolean
    Dim BilHeaders() As BilHeader
    Dim imageFileNames() As String

    Dim obsIndex() As Integer
    ' obsIndex records, for each kept file, which PredictandObs element it pairs with.
    For i As Integer = 0 To PredictorImageFiles.GetUpperBound(0)
        If PredictorImageFiles(i) = "" Then Continue For
        If Not File.Exists(PredictorImageFiles(i)) Then Continue For
        ImageCount += 1
        ReDim Preserve BilHeaders(ImageCount)
        ReDim Preserve imageFileNames(ImageCount)
        BilHeaders(ImageCount) = MapIO.ReadBilOrFloat_Headerfile(PredictorImageFiles(i))
        imageFileNames(ImageCount) = PredictorImageFiles(i)
        ReDim Preserve obsIndex(ImageCount)
        obsIndex(ImageCount) = i + 1
        Dim nbits As Integer = BilHeaders(ImageCount).nbits
    Next

    If ImageCount > 0 Then
        Dim slpimage() As Single
        Dim intimage() As Single
        Dim r2image() As Single
        ReDim slpimage(ReferenceHeader.ncols * ReferenceHeader.nrows - 1)
        ReDim intimage(ReferenceHeader.ncols * ReferenceHeader.nrows - 1)
        ReDim r2image(ReferenceHeader.ncols * ReferenceHeader.nrows - 1)

        Dim indimagesnvld(ReferenceHeader.ncols * ReferenceHeader.nrows - 1) As Short

        Dim ImageArray(ImageCount) As floatarrays
        ReDim ImageArray(ImageCount)

        For filecount As Integer = 1 To ImageCount
            Call MapIO.ReadClipResampleAnyBilImageTo1DArray(imageFileNames(filecount), ReferenceHeader, ImageArray(filecount).arr, MissingValueFrom, MissingValueTo, MissingValueOut)
        Next

        ' The threshold is checked against pairs in which both the image value and the observation
        ' are valid.
        Dim Maxmissingallowed As Integer = CInt(Round(((100 - MaxAllowedMissingPercentage) * ImageCount / 100), 0, MidpointRounding.AwayFromZero))
        ' CellXArray and CellYArray are not cleared between cells. The count restarts at 0 and
        ' each ReDim Preserve trims to the current count, so slots 1..n hold only this cell's
        ' pairs whenever a fit runs.
        Dim CellXArray() As Double = Nothing
        Dim CellYArray() As Double = Nothing
        Dim RegResultArray() As Double = Nothing

        For cellcount As Integer = 0 To r2image.GetUpperBound(0)
            For filecount As Integer = 1 To ImageCount
                If (ImageArray(filecount).arr(cellcount) < MissingValueFrom OrElse ImageArray(filecount).arr(cellcount) > MissingValueTo) Then
                    ' PredictandObs is 1-based: PredictorImageFiles(i) pairs with PredictandObs(i + 1),
                    ' so skipped names do not shift the pairing.
                    If (PredictandObs(obsIndex(filecount)) < MissingValueFrom OrElse PredictandObs(obsIndex(filecount)) > MissingValueTo) Then

                        ' The count is raised before storing, so pairs sit at indices 1..n and
                        ' index 0 holds no pair; LeastSquaresSimpleLinear receives n with the
                        ' arrays.
                        indimagesnvld(cellcount) += 1
                        ReDim Preserve CellXArray(indimagesnvld(cellcount))
                        ReDim Preserve CellYArray(indimagesnvld(cellcount))
                        CellXArray(indimagesnvld(cellcount)) = ImageArray(filecount).arr(cellcount)
                        CellYArray(indimagesnvld(cellcount)) = PredictandObs(obsIndex(filecount))
                    End If
                End If
            Next

            ' On top of the threshold, at least two pairs are required, since one point fixes no
            ' line. With 3 images at 50 percent the threshold is 2, because 1.5 rounds up.
            If indimagesnvld(cellcount) >= Maxmissingallowed And indimagesnvld(cellcount) > 1 Then
                Call Statistics.LeastSquaresSimpleLinear(indimagesnvld(cellcount), CellXArray, CellYArray, RegResultArray, MissingValueFrom, MissingValueTo)
                ' A result element 8 equal to MissingValueFrom is read as a failed fit, and the
                ' cell becomes MissingValueOut in all three grids. Otherwise elements 6, 7 and 8
                ' go to the slope, intercept and r2 grids.
                If Not RegResultArray(8) = MissingValueFrom Then
                    slpimage(cellcount) = CSng(RegResultArray(6))
                    intimage(cellcount) = CSng(RegResultArray(7))
                    r2image(cellcount) = CSng(RegResultArray(8))
                Else
                    slpimage(cellcount) = MissingValueOut
                    intimage(cellcount) = MissingValueOut
                    r2image(cellcount) = MissingValueOut
                End If
            Else
                slpimage(cellcount) = MissingValueOut
                intimage(cellcount) = MissingValueOut
                r2image(cellcount) = MissingValueOut
            End If
        Next

        Dim outheader As BilHeader = ReferenceHeader
        outheader.nbits = 33
        outheader.byteorder = "I"

        ' A trailing backslash is added when absent so the folder and file names join correctly.
        If Not OutputFolder.EndsWith("\") Then OutputFolder += "\"
        Dim slpgrid As String = OutputFolder + OutputPrefix + "_slp.bil"
        Dim intgrid As String = OutputFolder + OutputPrefix + "_int.bil"
        Dim r2grid As String = OutputFolder + OutputPrefix + "_r2.bil"

        ' Percent-integer output scales valid cells by 100 before the integer writer, e.g. a slope
        ' of 0.4567 becomes 45.67, and nbits drops to 16.
        If OutputAsPctInt Then
            outheader.nbits = 16
            For cellcount As Integer = 0 To slpimage.GetUpperBound(0)
                ' Only the slope decides whether a cell is scaled, so all three grids are scaled
                ' together for that cell.
                If slpimage(cellcount) <> MissingValueOut Then
                    slpimage(cellcount) *= 100
                    intimage(cellcount) *= 100
                    r2image(cellcount) *= 100
                End If
                ' NaN in any of the three grids marks the cell missing in all three, so the
                ' integer grids share the same missing cells.
                If Single.IsNaN(slpimage(cellcount)) Or Single.IsNaN(r2image(cellcount)) Or Single.IsNaN(intimage(cellcount)) Then
                    slpimage(cellcount) = MissingValueOut
                    intimage(cellcount) = MissingValueOut
                    r2image(cellcount) = MissingValueOut
                End If
            Next
            Call MapIO.WriteArrayToOptimumIntBilFile(slpgrid, slpimage, outheader)
            Call MapIO.WriteArrayToOptimumIntBilFile(intgrid, intimage, outheader)
            Call MapIO.WriteArrayToOptimumIntBilFile(r2grid, r2image, outheader)
        Else

            ' Float output keeps the raw values, and this path makes no NaN check.
            Call MapIO.writeArrayTofltFile(slpgrid, slpimage, outheader)
            Call MapIO.writeArrayTofltFile(intgrid, intimage, outheader)
            Call MapIO.writeArrayTofltFile(r2grid, r2image, outheader)
        End If
        ImageRegression = True
    End If

End Function

End Class
