Option Strict Off
Option Explicit On

Partial Public Class ImageAlgebraFunctions
    '*************************************************************************************************************
    '   purpose        : handles multiple images and one operation
    '*************************************************************************************************************

    Public Shared Function ImageListFunctionsNew(ByVal imagenamelist() As String, ByVal listoperation As String, ByRef outimage() As Single, ByVal outfilename As String, ByVal ReferenceHeader As gisTypes.BilHeader, Optional ByVal MissingValueFrom As Integer = -9999, Optional ByVal MissingValueTo As Integer = -9999, Optional ByVal MissingValueOut As Integer = -9999, Optional ByVal MaxAllowedMissingPercentage As Integer = 50, Optional ByVal writeoutputs As Boolean = True, Optional ByVal WriteOutputsAsFloat As Boolean = False) As Boolean

        'need this to read each file
        Dim i As Integer
        ' Applies the statistic named by listoperation, compared in lower case, to every pixel of
        ' the stack. It returns True only when at least one listed file exists; otherwise it
        ' returns False and outimage is not resized. A name that matches no branch still returns
        ' True, leaving outimage all zeros, which is written to outfilename when writeoutputs is
        ' set.
        Dim j As Integer

        '----------------------------------------------------------------------
        'need to get the infos fil1_maxand other images we do not read in the bands
        Dim fillinfo() As gisTypes.BilHeader
        ' fillinfo and filelist are filled from index 1: slot 0 stays empty and entries
        ' 1..filleditemcount follow the kept files in list order, which every later loop over j =
        ' 1 To filleditemcount depends on.
        Dim filelist() As String
        Dim filleditemcount As Integer = 0
        For i = 0 To imagenamelist.GetUpperBound(0)
            ' Empty names and missing paths are dropped without notice, so all later counts and
            ' percentages are taken over the files found, not over the length of imagenamelist.
            If Not imagenamelist(i) = "" Then
                If System.IO.File.Exists(imagenamelist(i)) Then
                    filleditemcount = filleditemcount + 1
                    ReDim Preserve fillinfo(filleditemcount)
                    ReDim Preserve filelist(filleditemcount)

                    fillinfo(filleditemcount) = MapIO.ReadBilOrFloat_Headerfile(imagenamelist(i))
                    filelist(filleditemcount) = imagenamelist(i)

                    Dim nbits As Integer = fillinfo(filleditemcount).nbits
                End If
            End If
        Next
        '----------------------------------------------------------------------

        If filleditemcount > 0 Then

            ' Resizing also zeroes outimage, which is why sum, count and average can accumulate
            ' into it directly.
            ReDim outimage((ReferenceHeader.ncols * ReferenceHeader.nrows) - 1)
            ' imagecounts holds the number of valid images per pixel and is what every branch
            ' compares with minimumnumber.
            Dim imagecounts(((ReferenceHeader.ncols * ReferenceHeader.nrows)) - 1) As Short

            ' fillimages is also used from index 1, one float array per kept file.
            Dim fillimages(filleditemcount) As floatarrays
            ReDim fillimages(filleditemcount)

            Dim minimumnumber As Integer

            ' tempcount is the last pixel index and bounds the second pass of the per-image
            ' operations.
            Dim tempcount As Integer = (ReferenceHeader.ncols * ReferenceHeader.nrows) - 1
            For j = 1 To filleditemcount
                ' Every image is clipped and resampled to ReferenceHeader, so each array lines up
                ' pixel for pixel with outimage; the missing-value settings are handed to the
                ' reader too.
                MapIO.ReadClipResampleAnyBilImageTo1DArray(filelist(j), ReferenceHeader, fillimages(j).arr, MissingValueFrom, MissingValueTo, MissingValueOut)
            Next

            ' Minimum number of valid images a pixel needs; for example 7 files at 50 percent
            ' gives (50*7)/100 = 3.5, rounded away from zero to 4, while 100 percent gives 0, so
            ' pixels with no valid image still pass.
            minimumnumber = Math.Round((100 - MaxAllowedMissingPercentage) * filleditemcount / 100, 0, MidpointRounding.AwayFromZero)

            Select Case listoperation.ToLower
                Case "sum"
                    For i = 0 To outimage.GetUpperBound(0)
                        For j = 1 To filleditemcount
                            ' A value counts as valid only outside the inclusive missing range;
                            ' with the default -9999 for both limits only exactly -9999 is
                            ' skipped.
                            If Not (fillimages(j).arr(i) >= MissingValueFrom AndAlso fillimages(j).arr(i) <= MissingValueTo) Then
                                outimage(i) += fillimages(j).arr(i)
                                imagecounts(i) += 1
                            End If

                        Next
                        ' The partial sum is thrown away when too few images contributed, so the
                        ' output never mixes sums over very different image counts.
                        If imagecounts(i) < minimumnumber Then outimage(i) = MissingValueOut
                    Next


                Case "count"
                    For i = 0 To outimage.GetUpperBound(0)
                        For j = 1 To filleditemcount
                            If Not (fillimages(j).arr(i) >= MissingValueFrom AndAlso fillimages(j).arr(i) <= MissingValueTo) Then
                                ' outimage ends equal to imagecounts here, e.g. 5 valid images out
                                ' of 7 gives 5 unless 5 is below minimumnumber.
                                outimage(i) += 1
                                imagecounts(i) += 1
                            End If

                        Next
                        If imagecounts(i) < minimumnumber Then outimage(i) = MissingValueOut
                    Next
                Case "average"
                    For i = 0 To outimage.GetUpperBound(0)
                        For j = 1 To filleditemcount
                            If Not (fillimages(j).arr(i) >= MissingValueFrom AndAlso fillimages(j).arr(i) <= MissingValueTo) Then
                                outimage(i) += fillimages(j).arr(i)
                                imagecounts(i) += 1
                            End If

                        Next
                        ' The imagecounts > 0 test matters when minimumnumber is 0, where it stops
                        ' a 0/0 division for pixels with no valid image.
                        If imagecounts(i) > 0 AndAlso imagecounts(i) >= minimumnumber Then
                            outimage(i) = outimage(i) / imagecounts(i)
                        Else
                            outimage(i) = MissingValueOut
                        End If
                    Next
                Case "range"
                    Dim buildInputarray() As Single
                    For i = 0 To outimage.GetUpperBound(0)
                        ' The buffer is cleared for each pixel and rebuilt from index 0, with
                        ' imagecounts(i) as the next free slot, growing by one element per valid
                        ' value.
                        buildInputarray = Nothing
                        For j = 1 To filleditemcount
                            If Not (fillimages(j).arr(i) >= MissingValueFrom AndAlso fillimages(j).arr(i) <= MissingValueTo) Then
                                ReDim Preserve buildInputarray(imagecounts(i))
                                buildInputarray(imagecounts(i)) = fillimages(j).arr(i)
                                imagecounts(i) += 1
                            End If
                        Next
                        If imagecounts(i) >= minimumnumber Then
                            ' The valid values of this pixel are handed to
                            ' ImageGlobalStatistics.Range with -9999 and True as further
                            ' arguments.
                            Dim myvalue As Single = ImageGlobalStatistics.Range(buildInputarray, -9999, True)

                            outimage(i) = myvalue
                        Else
                            outimage(i) = MissingValueOut
                        End If
                    Next
                Case "minimum"
                    For i = 0 To outimage.GetUpperBound(0)
                        ' Seeding with Single.MaxValue lets the first valid value replace it; when
                        ' minimumnumber is 0 and no image is valid the pixel keeps
                        ' Single.MaxValue.
                        outimage(i) = Single.MaxValue
                    Next
                    For i = 0 To outimage.GetUpperBound(0)
                        For j = 1 To filleditemcount
                            If Not (fillimages(j).arr(i) >= MissingValueFrom AndAlso fillimages(j).arr(i) <= MissingValueTo) Then
                                imagecounts(i) += 1
                                If fillimages(j).arr(i) < outimage(i) Then outimage(i) = fillimages(j).arr(i)
                            End If
                        Next
                        If imagecounts(i) < minimumnumber Then outimage(i) = MissingValueOut
                    Next
                Case "maximum"
                    For i = 0 To outimage.GetUpperBound(0)
                        ' Same pattern with Single.MinValue as the seed, so the first valid value
                        ' always wins the first comparison.
                        outimage(i) = Single.MinValue
                    Next
                    For i = 0 To outimage.GetUpperBound(0)
                        For j = 1 To filleditemcount
                            If Not (fillimages(j).arr(i) >= MissingValueFrom AndAlso fillimages(j).arr(i) <= MissingValueTo) Then
                                imagecounts(i) += 1
                                If fillimages(j).arr(i) > outimage(i) Then outimage(i) = fillimages(j).arr(i)
                            End If
                        Next
                        If imagecounts(i) < minimumnumber Then outimage(i) = MissingValueOut
                    Next
                Case "stddev"
                    Dim buildInputarray() As Single
                    For i = 0 To outimage.GetUpperBound(0)
                        buildInputarray = Nothing
                        For j = 1 To filleditemcount
                            If Not (fillimages(j).arr(i) >= MissingValueFrom AndAlso fillimages(j).arr(i) <= MissingValueTo) Then
                                ReDim Preserve buildInputarray(imagecounts(i))
                                buildInputarray(imagecounts(i)) = fillimages(j).arr(i)
                                imagecounts(i) += 1
                            End If
                        Next
                        If imagecounts(i) >= minimumnumber Then
                            ' Standard deviation of the pixel's valid values, computed by
                            ' ImageGlobalStatistics.StdDev.
                            Dim myvalue As Single = ImageGlobalStatistics.StdDev(buildInputarray, -9999)

                            outimage(i) = myvalue
                        Else
                            outimage(i) = MissingValueOut
                        End If
                    Next
                Case "median"
                    Dim buildInputarray() As Single
                    For i = 0 To outimage.GetUpperBound(0)
                        buildInputarray = Nothing
                        For j = 1 To filleditemcount
                            If Not (fillimages(j).arr(i) >= MissingValueFrom AndAlso fillimages(j).arr(i) <= MissingValueTo) Then
                                ReDim Preserve buildInputarray(imagecounts(i))
                                buildInputarray(imagecounts(i)) = fillimages(j).arr(i)
                                imagecounts(i) += 1
                            End If
                        Next
                        If imagecounts(i) >= minimumnumber Then
                            ' The median is taken as the 50th percentile of the pixel's valid
                            ' values.
                            Dim myvalue As Single = ImageGlobalStatistics.Percentile(buildInputarray, 50, -9999)
                            outimage(i) = myvalue
                        Else
                            outimage(i) = MissingValueOut
                        End If
                    Next
                Case "percentile"
                    Dim buildInputarray() As Single
                    For i = 0 To outimage.GetUpperBound(0)
                        buildInputarray = Nothing
                        For j = 1 To filleditemcount
                            If Not (fillimages(j).arr(i) >= MissingValueFrom AndAlso fillimages(j).arr(i) <= MissingValueTo) Then
                                ReDim Preserve buildInputarray(imagecounts(i))
                                buildInputarray(imagecounts(i)) = fillimages(j).arr(i)
                                imagecounts(i) += 1
                            End If
                        Next
                        If imagecounts(i) >= minimumnumber Then
                            Dim myvalue As Single = ImageGlobalStatistics.Median(buildInputarray, -9999)
                            outimage(i) = myvalue
                        Else
                            outimage(i) = MissingValueOut
                        End If
                    Next
                Case "mode"
                    ' The mode buffer is Short, so each Single is converted to a whole number on
                    ' assignment under Option Strict Off before ImageGlobalStatistics.Mode sees
                    ' it.
                    Dim buildinputarray() As Short
                    For i = 0 To outimage.GetUpperBound(0)
                        buildinputarray = Nothing
                        For j = 1 To filleditemcount
                            If Not (fillimages(j).arr(i) >= MissingValueFrom AndAlso fillimages(j).arr(i) <= MissingValueTo) Then
                                ReDim Preserve buildinputarray(imagecounts(i))
                                buildinputarray(imagecounts(i)) = fillimages(j).arr(i)
                                imagecounts(i) += 1
                            End If
                        Next
                        If imagecounts(i) >= minimumnumber Then
                            Dim myvalue As Single = ImageGlobalStatistics.Mode(buildinputarray, -9999)
                            outimage(i) = myvalue
                        Else
                            outimage(i) = MissingValueOut
                        End If
                    Next
                Case "minority"
                Case "majority"
                Case "variety"
                ' These operations give one output image per input image; outimage stays all zeros
                ' and outfilename only decides the output folder.
                Case "z-scores", "pct avg", "anomalies", "pct anoms"

                    ' outfillarray holds the output path for each input, filled from index 1 like
                    ' filelist.
                    Dim outfillarray(filleditemcount) As String
                    Dim outdir As String
                    If System.IO.File.Exists(outfilename) = True Then
                        outdir = System.IO.Path.GetDirectoryName(outfilename)
                    ElseIf System.IO.Directory.Exists(outfilename) = True Then
                        outdir = outfilename
                    Else
                        If System.IO.Path.GetExtension(outfilename) <> "" Then
                            outdir = System.IO.Path.GetDirectoryName(outfilename)
                        Else
                            outdir = outfilename
                            System.IO.Directory.CreateDirectory(outdir)
                        End If
                    End If
                    ' outdir is the folder of an existing file or of a path with an extension.
                    ' Any other outfilename is taken as the folder itself, created if missing.
                    If outdir.EndsWith("\") = False Then outdir = outdir & "\"
                    ' Output names come from each input name plus a suffix, e.g. input jan.bil
                    ' with "z-scores" becomes jan_z.bil inside outdir.
                    For i = 1 To filleditemcount

                        Select Case listoperation.ToLower
                            Case "z-scores"
                                outfillarray(i) = outdir & System.IO.Path.GetFileNameWithoutExtension(filelist(i)) & "_z.bil"
                            Case "pct avg"
                                outfillarray(i) = outdir & System.IO.Path.GetFileNameWithoutExtension(filelist(i)) & "_pctavg.bil"
                            Case "anomalies"
                                outfillarray(i) = outdir & System.IO.Path.GetFileNameWithoutExtension(filelist(i)) & "_anom.bil"
                            Case "pct anoms"
                                outfillarray(i) = outdir & System.IO.Path.GetFileNameWithoutExtension(filelist(i)) & "_pctanom.bil"

                        End Select

                    Next

                    Dim avg() As Single
                    Dim stddev() As Single
                    Dim outfillimages() As floatarrays
                    Dim filltestarray() As Single
                    Dim ocount As Integer
                    Dim innercount As Integer

                    'calculate avg and std for original image list first
                    ReDim avg(ReferenceHeader.ncols * ReferenceHeader.nrows - 1)
                    ReDim stddev(ReferenceHeader.ncols * ReferenceHeader.nrows - 1)
                    ReDim outfillimages(filleditemcount)
                    ' First pass builds the per-pixel average and standard deviation across all
                    ' images; imagecounts is still all zero here because only this branch of the
                    ' Select ran.
                    For ocount = 0 To outimage.GetUpperBound(0)
                        For innercount = 1 To filleditemcount
                            If Not (fillimages(innercount).arr(ocount) >= MissingValueFrom AndAlso fillimages(innercount).arr(ocount) <= MissingValueTo) Then
                                avg(ocount) += fillimages(innercount).arr(ocount)
                                ' filltestarray is not cleared per pixel, but the first valid
                                ' value of a pixel resizes it to a single element at index 0, so
                                ' old values from the previous pixel are dropped.
                                ReDim Preserve filltestarray(imagecounts(ocount))
                                filltestarray(imagecounts(ocount)) = fillimages(innercount).arr(ocount)
                                imagecounts(ocount) += 1
                            End If


                        Next
                        ' Pixels with too few valid images get MissingValueOut in both avg and
                        ' stddev, which the second pass reads as its marker for skipping the
                        ' pixel.
                        If imagecounts(ocount) >= minimumnumber Then
                            avg(ocount) = avg(ocount) / imagecounts(ocount)
                            stddev(ocount) = ImageGlobalStatistics.StdDev(filltestarray, -9999)
                        Else
                            avg(ocount) = MissingValueOut
                            stddev(ocount) = MissingValueOut
                        End If

                    Next

                    ' Second pass: each input image gets its own output array, computed against
                    ' the shared avg and stddev, and is written before moving to the next image.
                    For innercount = 1 To filleditemcount
                        ReDim outfillimages(innercount).arr(ReferenceHeader.ncols * ReferenceHeader.nrows - 1)

                        For ocount = 0 To tempcount
                            ' A result is computed only when the pixel has a usable average and
                            ' deviation and this image's own value lies outside the missing range;
                            ' everything else becomes MissingValueOut.
                            If avg(ocount) <> MissingValueOut AndAlso stddev(ocount) <> MissingValueOut AndAlso Not (fillimages(innercount).arr(ocount) >= MissingValueFrom AndAlso fillimages(innercount).arr(ocount) <= MissingValueTo) Then
                                Select Case listoperation.ToLower
                                    Case "z-scores"
                                        If stddev(ocount) = 0 Then
                                            outfillimages(innercount).arr(ocount) = 0
                                        Else
                                            ' Z-score scaled by 100, e.g. value 12, average 10,
                                            ' deviation 4 gives 100*(2/4) = 50; zero deviation
                                            ' yields 0.
                                            outfillimages(innercount).arr(ocount) = 100 * ((fillimages(innercount).arr(ocount) - avg(ocount)) / stddev(ocount))
                                        End If
                                    Case "pct avg"
                                        If avg(ocount) = 0 Then
                                            outfillimages(innercount).arr(ocount) = 0
                                        Else
                                            ' Percent of average, e.g. value 15 with average 10
                                            ' gives 150; a zero average yields 0.
                                            outfillimages(innercount).arr(ocount) = 100 * fillimages(innercount).arr(ocount) / avg(ocount)
                                        End If
                                    Case "anomalies"
                                        ' Plain difference from the average, e.g. 15 - 10 = 5.
                                        outfillimages(innercount).arr(ocount) = fillimages(innercount).arr(ocount) - avg(ocount)
                                    Case "pct anoms"
                                        If avg(ocount) = 0 Then
                                            outfillimages(innercount).arr(ocount) = 0
                                        Else
                                            ' Percent anomaly, e.g. value 15 with average 10 gives
                                            ' 100*(5/10) = 50; a zero average yields 0.
                                            outfillimages(innercount).arr(ocount) = 100 * ((fillimages(innercount).arr(ocount) - avg(ocount)) / avg(ocount))
                                        End If
                                End Select
                            Else
                                outfillimages(innercount).arr(ocount) = MissingValueOut
                            End If
                            ' A result exactly at the 16-bit integer limits 32767 or -32768 is
                            ' replaced by MissingValueOut.
                            If outfillimages(innercount).arr(ocount) = 32767 Or outfillimages(innercount).arr(ocount) = -32768 Then
                                outfillimages(innercount).arr(ocount) = MissingValueOut
                            End If
                        Next

                        ' Each per-image file is written with ReferenceHeader's grid and byteorder
                        ' set to "I".
                        Dim outheader As gisTypes.BilHeader = ReferenceHeader
                        outheader.byteorder = "I"
                        MapIO.WriteArrayToOptimumIntBilFile(outfillarray(innercount), outfillimages(innercount).arr, outheader)
                    Next

            End Select

            ' The per-image operations (z-scores, pct avg, anomalies, pct anoms) skip writing
            ' outfilename. For every other operation, outimage is written when writeoutputs is set.
            If listoperation.ToLower <> "z-scores" AndAlso listoperation.ToLower <> "pct avg" AndAlso listoperation.ToLower <> "anomalies" AndAlso listoperation.ToLower <> "pct anoms" Then
                ' The written header takes ReferenceHeader with nbits set to 33 and byteorder "I";
                ' WriteOutputsAsFloat chooses writeArrayTofltFile, otherwise
                ' WriteArrayToOptimumIntBilFile is used.
                If writeoutputs Then
                    Dim refheader As gisTypes.BilHeader = ReferenceHeader
                    refheader.nbits = 33
                    refheader.byteorder = "I"
                    If WriteOutputsAsFloat Then
                        MapIO.writeArrayTofltFile(outfilename, outimage, refheader)
                    Else
                        MapIO.WriteArrayToOptimumIntBilFile(outfilename, outimage, refheader)
                    End If
                End If      'write outputs
            End If

            ' True is reached only inside the filleditemcount > 0 block, even when the operation
            ' name matched no branch.
            ImageListFunctionsNew = True
        End If 'filenames > 0
    End Function
    '*************************************************************************************************************
    Public Shared Function HasDifferentValues(ByRef animage() As Byte, ByVal avalue As Byte) As Boolean
        ' Returns True at the first byte that differs from avalue; an array with no elements has
        ' upper bound -1, skips the loop and returns False.
        Dim i As Integer
        Dim Mysize As Integer = animage.GetUpperBound(0)

        HasDifferentValues = False
        For i = 0 To Mysize
            If animage(i) <> avalue Then
                HasDifferentValues = True
                Exit Function
            End If
        Next
    End Function
    '*************************************************************************************************************
    Public Shared Function ImageRank(ByVal ImageNameToBeRanked As String, ByVal imagenamelist() As String, ByRef outimage() As Short, ByVal outfilename As String, ByVal ReferenceHeader As gisTypes.BilHeader, Optional ByVal MissingValueFrom As Integer = -9999, Optional ByVal MissingValueTo As Integer = -9999, Optional ByVal MissingValueOut As Integer = -9999, Optional ByVal MaxAllowedMissingPercentage As Integer = 50, Optional ByVal writeoutputs As Boolean = True) As Boolean

        'need this to read each file
        Dim i As Integer
        ' Ranks, per pixel, the value of ImageNameToBeRanked among the valid values of the image
        ' stack via ImageGlobalStatistics.Rank, storing the result in the Short outimage and
        ' writing it as a 16-bit file. It returns True only when at least one listed file exists.
        Dim j As Integer

        '----------------------------------------------------------------------
        'need to get the infos fil1_maxand other images we do not read in the bands
        Dim fillinfo() As gisTypes.BilHeader
        ' Same filtering as in ImageListFunctionsNew: only non-empty names of existing files are
        ' kept, stored from index 1.
        Dim filelist() As String
        Dim filledcount As Integer = 0
        For i = 0 To imagenamelist.GetUpperBound(0)
            If Not imagenamelist(i) = "" Then
                If System.IO.File.Exists(imagenamelist(i)) Then
                    filledcount = filledcount + 1
                    ReDim Preserve fillinfo(filledcount)
                    ReDim Preserve filelist(filledcount)

                    fillinfo(filledcount) = MapIO.ReadBilOrFloat_Headerfile(imagenamelist(i))
                    filelist(filledcount) = imagenamelist(i)

                    Dim nbits As Integer = fillinfo(filledcount).nbits
                End If
            End If
        Next
        '----------------------------------------------------------------------

        If filledcount > 0 Then

            ' Pixels that do not reach minimumnumber are set to MissingValueOut below.
            ReDim outimage((ReferenceHeader.ncols * ReferenceHeader.nrows) - 1)
            Dim imagecounts(((ReferenceHeader.ncols * ReferenceHeader.nrows)) - 1) As Short
            Dim fillimages(filledcount) As floatarrays
            ReDim fillimages(filledcount)

            Dim rankimage() As Single
            Dim fillimage() As Single
            Dim minimumnumber As Integer

            ' The image to be ranked is read onto the same grid, and its value at each pixel is
            ' passed to Rank as-is, without the missing-range test applied to the stack.
            MapIO.ReadClipResampleAnyBilImageTo1DArray(ImageNameToBeRanked, ReferenceHeader, rankimage, MissingValueFrom, MissingValueTo, MissingValueOut)

            For j = 1 To filledcount
                MapIO.ReadClipResampleAnyBilImageTo1DArray(filelist(j), ReferenceHeader, fillimages(j).arr, MissingValueFrom, MissingValueTo, MissingValueOut)

            Next

            ' Same threshold as in ImageListFunctionsNew, e.g. 7 files at 50 percent require 4
            ' valid images.
            minimumnumber = Math.Round((100 - MaxAllowedMissingPercentage) * filledcount / 100, 0, MidpointRounding.AwayFromZero)

            For i = 0 To outimage.GetUpperBound(0)
                ' The per-pixel buffer is cleared and rebuilt from index 0 with imagecounts(i) as
                ' the next slot.
                fillimage = Nothing
                Dim r As Single
                For j = 1 To filledcount
                    If Not (fillimages(j).arr(i) >= MissingValueFrom AndAlso fillimages(j).arr(i) <= MissingValueTo) Then
                        ReDim Preserve fillimage(imagecounts(i))
                        fillimage(imagecounts(i)) = fillimages(j).arr(i)
                        imagecounts(i) += 1
                    End If
                Next
                If imagecounts(i) >= minimumnumber Then
                    r = ImageGlobalStatistics.Rank(fillimage, rankimage(i), -9999)

                    ' The Single rank is narrowed to Short on assignment, so any fractional part
                    ' is rounded away.
                    outimage(i) = r
                Else
                    outimage(i) = MissingValueOut
                End If
            Next
            If writeoutputs Then
                Dim refheader16 As gisTypes.BilHeader = ReferenceHeader
                ' The header is set to 16 bits and byteorder "I" to match the Short array passed
                ' to writeArrayToBilFile.
                refheader16.nbits = 16
                refheader16.byteorder = "I"

                MapIO.writeArrayToBilFile(outfilename, outimage, refheader16)
            End If      'write outputs
            ImageRank = True
        End If          'filenames > 0
    End Function
    '*************************************************************************************************************

    Public Shared Function ImageListCountInRangePerDecade(ByVal imagenamelist() As String, _
                                                    ByVal RangeLowerLimit As Double, _
                                                    ByVal RangeUpperLimit As Double, _
                                                    ByVal numyears As Integer, _
                                                      ByRef outimage() As Single, _
                                                        ByVal outfilename As String, _
                     ByVal ReferenceHeader As gisTypes.BilHeader, _
                           Optional ByVal MissingValueFrom As Integer = -9999, _
                           Optional ByVal MissingValueTo As Integer = -9999, _
                           Optional ByVal MissingValueOut As Integer = -9999, _
                           Optional ByVal MaxAllowedMissingPercentage As Integer = 50, _
                           Optional ByVal writeoutputs As Boolean = True, _
                           Optional ByVal WriteOutputsAsFloat As Boolean = False) _
                        As Boolean

        'need this to read each file
        Dim i As Integer
        ' Counts, per pixel, the valid values that fall inside RangeLowerLimit..RangeUpperLimit
        ' and expresses the count per ten years given numyears. It returns True only when at least
        ' one listed file exists.
        Dim j As Integer

        '----------------------------------------------------------------------
        'need to get the infos fil1_maxand other images we do not read in the bands
        Dim fillinfo() As gisTypes.BilHeader
        Dim filelist() As String
        Dim filledcount As Integer = 0
        For i = 0 To imagenamelist.GetUpperBound(0)
            If Not imagenamelist(i) = "" Then
                If System.IO.File.Exists(imagenamelist(i)) Then
                    filledcount = filledcount + 1
                    ReDim Preserve fillinfo(filledcount)
                    ReDim Preserve filelist(filledcount)

                    fillinfo(filledcount) = MapIO.ReadBilOrFloat_Headerfile(imagenamelist(i))
                    filelist(filledcount) = imagenamelist(i)

                    Dim nbits As Integer = fillinfo(filledcount).nbits
                End If
            End If
        Next

        '----------------------------------------------------------------------

        If filledcount > 0 Then

            ReDim outimage((ReferenceHeader.ncols * ReferenceHeader.nrows) - 1)
            Dim imagecounts(((ReferenceHeader.ncols * ReferenceHeader.nrows)) - 1) As Short
            Dim fillimages(filledcount) As floatarrays
            ReDim fillimages(filledcount)

            Dim minimumnumber As Integer

            For j = 1 To filledcount
                MapIO.ReadClipResampleAnyBilImageTo1DArray(filelist(j), ReferenceHeader, fillimages(j).arr, MissingValueFrom, MissingValueTo, MissingValueOut)
            Next

            minimumnumber = Math.Round((100 - MaxAllowedMissingPercentage) * filledcount / 100, 0, MidpointRounding.AwayFromZero)

            For i = 0 To outimage.GetUpperBound(0)
                ' Counters and the value buffer are declared inside the pixel loop, so each pixel
                ' starts from zero and an empty buffer.
                Dim totalcount As Integer = 0
                Dim validcount As Integer = 0
                Dim valuearray() As Single = Nothing
                For j = 1 To filledcount
                    If Not (fillimages(j).arr(i) >= MissingValueFrom AndAlso fillimages(j).arr(i) <= MissingValueTo) Then
                        ReDim Preserve valuearray(validcount)
                        valuearray(validcount) = fillimages(j).arr(i)
                        validcount += 1
                    End If
                Next
                ' The threshold checks the number of valid values, not how many of them lie inside
                ' the range.
                If validcount >= minimumnumber Then
                    For k As Integer = 0 To validcount - 1
                        ' Both limits are inclusive, e.g. with limits 30 and 35 the values 30 and
                        ' 35 both count.
                        If valuearray(k) >= RangeLowerLimit And valuearray(k) <= RangeUpperLimit Then
                            totalcount = totalcount + 1
                        End If
                    Next

                    ' Scales the count to ten years, e.g. 4 values in range over 20 years gives
                    ' (4/20)*10 = 2.
                    outimage(i) = (totalcount / numyears) * 10
                Else
                    outimage(i) = MissingValueOut
                End If
            Next


            If writeoutputs Then
                Dim refheader16 As gisTypes.BilHeader = ReferenceHeader
                ' Both writers receive a header with nbits 16 and byteorder "I", whichever of them
                ' WriteOutputsAsFloat chooses.
                refheader16.nbits = 16
                refheader16.byteorder = "I"
                If WriteOutputsAsFloat Then
                    MapIO.writeArrayTofltFile(outfilename, outimage, refheader16)
                Else
                    MapIO.WriteArrayToOptimumIntBilFile(outfilename, outimage, refheader16)
                End If

            End If      'write outputs
            ' Reached only when at least one file was found; with no files the function returns
            ' False and outimage stays as it was passed in.
            ImageListCountInRangePerDecade = True
        End If          'filenames > 0
    End Function

End Class
