' Fits a simple linear regression separately in every cell of a reference grid, using a stack of
' raster images, and writes the chosen statistics as BIL rasters. Each overload first keeps only
' the listed file names that exist, storing them 1-based. It then reads every kept image clipped
' and resampled to ReferenceHeader, as a flat array of ncols*nrows cells. For each cell it gathers
' the pairs where neither value lies in the inclusive MissingValueFrom..MissingValueTo range, fits
' when enough pairs remain, and fills output arrays that are written only after the whole grid is
' processed. The first overload pairs predictor images with predictand images, the second pairs
' predictor images with one fixed vector of observations, and the third regresses predictand
' images on observed predictor values and writes only slope, intercept and R², either as floats or
' scaled by 100 as integers.
Option Strict Off
Imports System.math
Imports System.IO
Partial Public Class ImageAlgebraFunctions
    ''' <summary>
    ''' Pairs the k-th existing predictor file with the k-th existing predictand file.
    ''' statsarray(1..15) selects which statistics are stored and written, in the order of OutFiles,
    ''' so it needs entries up to index 15.
    ''' </summary>
    Public Shared Function ImageRegression(ByVal PredictandImageFiles As String(), ByVal PredictorImageFiles As String(), ByVal OutputFolder As String, ByVal OutputPrefix As String, ByVal ReferenceHeader As gisTypes.BilHeader, ByVal OutputAsPctInt As Boolean, ByVal statsarray() As Boolean, Optional ByVal MissingValueFrom As Integer = -9999, Optional ByVal MissingValueTo As Integer = -9999, Optional ByVal MissingValueOut As Integer = -9999, Optional ByVal MaxAllowedMissingPercentage As Integer = 50, Optional ByVal MaskOutStatInsignif As Boolean = False, Optional ByVal StatSignificance As Double = 95.0) As Boolean
        Dim x As Integer
        Dim PredictorHeader() As gisTypes.BilHeader
        Dim PredictorFiles() As String
        ' XsFound counts the existing predictor files and is also the highest used index of
        ' PredictorHeader and PredictorFiles; slot 0 of each is never filled.
        Dim XsFound As Integer = 0

        For x = 0 To PredictorImageFiles.GetUpperBound(0)
            ' Empty names and paths that do not exist are skipped without notice, so pairing below
            ' depends only on the order among the kept files, not on the positions in the input
            ' list.
            If Not PredictorImageFiles(x) = "" AndAlso System.IO.File.Exists(PredictorImageFiles(x)) Then
                XsFound += 1
                ReDim Preserve PredictorHeader(XsFound), PredictorFiles(XsFound)
                PredictorHeader(XsFound) = MapIO.ReadBilOrFloat_Headerfile(PredictorImageFiles(x))
                PredictorFiles(XsFound) = PredictorImageFiles(x)
                Dim bits As Integer = PredictorHeader(XsFound).nbits
            End If
        Next

        Dim PredictandHeader() As gisTypes.BilHeader
        Dim PredictandFiles() As String
        Dim YsFound As Integer = 0

        ' Applies the same filtering to the predictand list; YsFound becomes its 1-based count.
        For x = 0 To PredictandImageFiles.GetUpperBound(0)
            If Not PredictandImageFiles(x) = "" AndAlso System.IO.File.Exists(PredictandImageFiles(x)) Then
                YsFound += 1
                ReDim Preserve PredictandHeader(YsFound), PredictandFiles(YsFound)
                PredictandHeader(YsFound) = MapIO.ReadBilOrFloat_Headerfile(PredictandImageFiles(x))
                PredictandFiles(YsFound) = PredictandImageFiles(x)
                Dim bits As Integer = PredictandHeader(YsFound).nbits
            End If
        Next

        ' Both counts must be positive and equal, because the cell loop reads allYArrays(x) with
        ' the same x as allXArrays(x). When this fails, nothing is written and the function
        ' reaches End Function, returning the Boolean default False.
        If XsFound > 0 And YsFound > 0 And XsFound = YsFound Then
            ' OutImages and OutFiles are used at indices 1 to 15, matching stats(1..15) and
            ' statsarray(1..15); index 0 is unused.
            Dim OutImages(15) As gisTypes.GridVariable
            ' imax is the last flat cell index of the reference grid, and every per-cell array has
            ' imax+1 entries; for example, 100 columns by 50 rows gives imax 4999.
            Dim imax As Integer = ReferenceHeader.ncols * ReferenceHeader.nrows - 1
            ' n holds the number of usable pairs for each cell; it starts at zero and is only
            ' incremented inside the cell loop.
            Dim n(imax) As Short
            Dim allXArrays(XsFound) As floatarrays
            ReDim allXArrays(XsFound)
            Dim allYArrays(YsFound) As floatarrays
            ReDim allYArrays(YsFound)
            ' Output paths are built by plain concatenation, so a trailing backslash is added when
            ' the folder lacks one.
            If Not OutputFolder.EndsWith("\") Then OutputFolder = OutputFolder & "\"
            Dim OutFiles(15) As String
            OutFiles(1) = OutputFolder & OutputPrefix & "_MeanX.bil"            'Mean X
            OutFiles(2) = OutputFolder & OutputPrefix & "_MeanY.bil"            'Mean Y
            OutFiles(3) = OutputFolder & OutputPrefix & "_Variance_x.bil"       'Variance of X data
            OutFiles(4) = OutputFolder & OutputPrefix & "_Variance_y.bil"       'Variance of Y data
            OutFiles(5) = OutputFolder & OutputPrefix & "_Covariance_xy.bil"    'Covariance of X and Y data
            OutFiles(6) = OutputFolder & OutputPrefix & "_Slope.bil"            'Slope
            OutFiles(7) = OutputFolder & OutputPrefix & "_Intercept.bil"        'Intercept
            OutFiles(8) = OutputFolder & OutputPrefix & "_R_squared.bil"        'Coefficient of determination
            OutFiles(9) = OutputFolder & OutputPrefix & "_SE_estimate.bil"      'Standard error of regression
            OutFiles(10) = OutputFolder & OutputPrefix & "_SE_intercept.bil"    'Standard error of intercept
            OutFiles(11) = OutputFolder & OutputPrefix & "_SE_slope.bil"        'Standard error of slope
            OutFiles(12) = OutputFolder & OutputPrefix & "_n.bil"            'number of samples
            OutFiles(13) = OutputFolder & OutputPrefix & "_MeanBias.bil"  'Mean estimation bias
            OutFiles(14) = OutputFolder & OutputPrefix & "_MAE.bil"       'Mean absolute error
            OutFiles(15) = OutputFolder & OutputPrefix & "_R.bil"            'Correlation coefficient


            Dim i As Integer
            For i = 1 To XsFound
                ' Each image is clipped and resampled to the reference grid, so the same OutPtr
                ' addresses the same cell in every array; the missing-value range and output code
                ' are passed to the reader.
                MapIO.ReadClipResampleAnyBilImageTo1DArray(PredictorFiles(i), ReferenceHeader, allXArrays(i).arr, MissingValueFrom, MissingValueTo, MissingValueOut)
            Next
            For i = 1 To YsFound
                MapIO.ReadClipResampleAnyBilImageTo1DArray(PredictandFiles(i), ReferenceHeader, allYArrays(i).arr, MissingValueFrom, MissingValueTo, MissingValueOut)
            Next
            ' NMin is the minimum number of valid pairs a cell needs, rounded half away from zero.
            ' With 5 image pairs and MaxAllowedMissingPercentage 50, (100-50)*5/100 = 2.5 rounds
            ' to 3, so a cell with only 2 valid pairs stays missing.
            Dim NMin As Integer = CType(Math.Round((100 - MaxAllowedMissingPercentage) * XsFound / 100, 0, MidpointRounding.AwayFromZero), Integer)

            Dim OutPtr As Integer
            Dim OutR2 As Single()
            Dim OutValid As Boolean()
            ' OutR2 keeps R² separately so that the percent-integer pass can tell per cell whether
            ' a fit exists. OutValid records the F-test result used by the masking option.
            ReDim OutR2(imax), OutValid(imax)

            'Create output arrays
            For i = 1 To 15
                ' All 15 arrays are allocated even when statsarray leaves them unselected, so
                ' later loops can index any of them.
                ReDim OutImages(i).VarArray(ReferenceHeader.ncols * ReferenceHeader.nrows - 1)
            Next

            Dim stats() As Double

            ' Each cell is fitted on its own, from the values at index OutPtr in all images.
            For OutPtr = 0 To imax
                'Perform regression for this cell:

                Dim FirstArray() As Double, SecondArray(,) As Double, allstats() As Double

                ' A pair counts only when both the X value and the Y value fall outside the
                ' inclusive missing range; with the defaults -9999..-9999, only an exact -9999 is
                ' rejected. The arrays are grown with ReDim Preserve to n, so after the loop
                ' positions 1..n hold this cell's pairs and position 0 stays unused.
                For x = 1 To XsFound
                    If Not (allXArrays(x).arr(OutPtr) >= MissingValueFrom And allXArrays(x).arr(OutPtr) <= MissingValueTo) Then
                        If Not (allYArrays(x).arr(OutPtr) >= MissingValueFrom And allYArrays(x).arr(OutPtr) <= MissingValueTo) Then
                            n(OutPtr) += 1
                            ReDim Preserve FirstArray(n(OutPtr)), SecondArray(1, n(OutPtr)), allstats(n(OutPtr))
                            FirstArray(n(OutPtr)) = allXArrays(x).arr(OutPtr)
                            ' SecondArray carries the same X values, laid out along its last
                            ' dimension, because that is the only dimension ReDim Preserve can
                            ' grow.
                            SecondArray(1, n(OutPtr)) = allXArrays(x).arr(OutPtr)
                            allstats(n(OutPtr)) = allYArrays(x).arr(OutPtr)
                        End If
                    End If
                Next

                ' A fit runs only when the pair count meets NMin and is at least two; the second
                ' test matters when NMin rounds to 0 or 1. LeastSquaresSimpleLinear fills stats,
                ' whose entries 1 to 15 are copied by position into the output arrays.
                If n(OutPtr) >= NMin And n(OutPtr) > 1 Then
                    'Perform regression
                    Statistics.LeastSquaresSimpleLinear(n(OutPtr), FirstArray, allstats, stats, MissingValueFrom, MissingValueTo)

                    Dim anova_stat As gisTypes.ANOVAstats
                    ' MultipleRegression runs on the same pairs here only to supply the F-test
                    ' probability used for OutValid.
                    Statistics.MultipleRegression(SecondArray, allstats, anova_stat)

                    ' StatSignificance is a percent confidence: 95 gives signif_lvl 0.05, and a
                    ' cell is marked valid when Prob_GT_F is at most 0.05.
                    Dim signif_lvl As Double = (100 - StatSignificance) / 100

                    OutValid(OutPtr) = (anova_stat.Prob_GT_F <= signif_lvl)

                    ' stats(8) is the value written to the _R_squared file. When it equals
                    ' MissingValueFrom, the fit is treated as failed and every selected output for
                    ' the cell gets MissingValueOut.
                    If stats(8) <> MissingValueFrom Then
                        OutR2(OutPtr) = CType(stats(8), Single)

                        For i = 1 To 15
                            If statsarray(i) Then OutImages(i).VarArray(OutPtr) = CType(stats(i), Single)
                        Next


                    Else
                        OutR2(OutPtr) = MissingValueOut

                        For i = 1 To 15
                            If statsarray(i) Then OutImages(i).VarArray(OutPtr) = MissingValueOut
                        Next
                    End If
                Else
                    ' Cells with too few pairs get MissingValueOut in R² and in each selected
                    ' statistic; unselected arrays keep their initial zeros.
                    OutR2(OutPtr) = MissingValueOut

                    For i = 1 To 15
                        If statsarray(i) Then OutImages(i).VarArray(OutPtr) = MissingValueOut
                    Next
                End If
            Next

            Dim OutHeader As gisTypes.BilHeader
            OutHeader = ReferenceHeader
            OutHeader.nbits = 33 'output as floating point so we can preserve -9999 as missing values
            ' "I" is the BIL header byte-order code for Intel (little-endian) order.
            OutHeader.byteorder = "I"

            ' Masking by the F test happens only in this branch; float output ignores OutValid.
            If OutputAsPctInt Then
                OutHeader.nbits = 16 'output as integer
                Dim r2idx As Integer
                For r2idx = 0 To OutR2.GetUpperBound(0)

                    If MaskOutStatInsignif Then
                        If OutValid(r2idx) Then
                            If OutR2(r2idx) <> MissingValueOut Then
                                ' Scaling multiplies every selected statistic by 100, not just R².
                                ' An R² of 0.734 becomes 73.4, and an n of 7 becomes 700, before
                                ' the integer writer stores them.
                                OutR2(r2idx) *= 100
                                For i = 1 To 15
                                    If statsarray(i) Then OutImages(i).VarArray(r2idx) *= 100
                                Next
                            End If

                            ' NaN passes the <> MissingValueOut test and survives the scaling, so
                            ' it is caught here and replaced by MissingValueOut; only OutR2 is
                            ' checked for NaN.
                            If Single.IsNaN(OutR2(r2idx)) Then
                                OutR2(r2idx) = MissingValueOut
                                For i = 1 To 15
                                    If statsarray(i) Then OutImages(i).VarArray(r2idx) = MissingValueOut
                                Next
                            End If
                        ElseIf OutR2(r2idx) <> MissingValueOut Then
                            ' With masking on, fitted cells that fail the F test are written as 0
                            ' rather than MissingValueOut. Cells that were never fitted keep
                            ' MissingValueOut.
                            For i = 1 To 15
                                If statsarray(i) Then OutImages(i).VarArray(r2idx) = 0.0F
                            Next
                        End If
                    Else
                        If OutR2(r2idx) <> MissingValueOut Then
                            OutR2(r2idx) *= 100
                            For i = 1 To 15
                                If statsarray(i) Then OutImages(i).VarArray(r2idx) *= 100
                            Next
                        End If

                        If Single.IsNaN(OutR2(r2idx)) Then
                            OutR2(r2idx) = MissingValueOut
                            For i = 1 To 15
                                If statsarray(i) Then OutImages(i).VarArray(r2idx) = MissingValueOut
                            Next
                        End If
                    End If
                Next


                For i = 1 To 15
                    ' The integer writer receives OutHeader with nbits set to 16.
                    If statsarray(i) Then MapIO.WriteArrayToOptimumIntBilFile(OutFiles(i), OutImages(i).VarArray, OutHeader)
                Next

            Else


                For i = 1 To 15
                    ' Float output stores the values unscaled, with unfitted cells holding
                    ' MissingValueOut.
                    If statsarray(i) Then MapIO.writeArrayTofltFile(OutFiles(i), OutImages(i).VarArray, OutHeader)
                Next

            End If
            ' Reached only after every selected file has been written.
            Return True
        Else

        End If

    End Function

    ''' <summary>
    ''' Y here is a single vector of observations shared by all cells, one value for each entry of
    ''' PredictorImageFiles. Only the predictor list must yield at least one existing file, and
    ''' there is no equal-count check.
    ''' </summary>
    Public Shared Function ImageRegression(ByVal PredictandObs As Double(), ByVal PredictorImageFiles As String(), ByVal OutputFolder As String, ByVal OutputPrefix As String, ByVal ReferenceHeader As gisTypes.BilHeader, ByVal OutputAsPctInt As Boolean, ByVal statsarray() As Boolean, Optional ByVal MissingValueFrom As Integer = -9999, Optional ByVal MissingValueTo As Integer = -9999, Optional ByVal MissingValueOut As Integer = -9999, Optional ByVal MaxAllowedMissingPercentage As Integer = 50, Optional ByVal MaskOutStatInsignif As Boolean = False, Optional ByVal StatSignificance As Double = 95.0) As Boolean
        Dim x As Integer
        ' PredictorObsIdx maps each kept file back to its 1-based position in the input list; that
        ' position is the index used into PredictandObs.
        Dim PredictorObsIdx() As Integer
        Dim PredictorHeader() As gisTypes.BilHeader
        Dim PredictorFiles() As String
        Dim XsFound As Integer = 0

        For x = 0 To PredictorImageFiles.GetUpperBound(0)
            If Not PredictorImageFiles(x) = "" AndAlso System.IO.File.Exists(PredictorImageFiles(x)) Then
                XsFound += 1
                ReDim Preserve PredictorHeader(XsFound), PredictorFiles(XsFound), PredictorObsIdx(XsFound)
                ' For example, if the names at positions 0 and 2 exist and position 1 is empty,
                ' the kept files get indices 1 and 3 and read PredictandObs(1) and
                ' PredictandObs(3).
                PredictorObsIdx(XsFound) = x + 1
                PredictorHeader(XsFound) = MapIO.ReadBilOrFloat_Headerfile(PredictorImageFiles(x))
                PredictorFiles(XsFound) = PredictorImageFiles(x)
                Dim bits As Integer = PredictorHeader(XsFound).nbits
            End If
        Next

        If XsFound > 0 Then
            Dim OutImages(15) As gisTypes.GridVariable
            Dim imax As Integer = ReferenceHeader.ncols * ReferenceHeader.nrows - 1
            Dim n(imax) As Short
            Dim allXArrays(XsFound) As floatarrays
            ReDim allXArrays(XsFound)
            If Not OutputFolder.EndsWith("\") Then OutputFolder = OutputFolder & "\"
            Dim OutFiles(15) As String
            OutFiles(1) = OutputFolder & OutputPrefix & "_MeanX.bil"            'Mean X
            OutFiles(2) = OutputFolder & OutputPrefix & "_MeanY.bil"            'Mean Y
            OutFiles(3) = OutputFolder & OutputPrefix & "_Variance_x.bil"       'Variance of X data
            OutFiles(4) = OutputFolder & OutputPrefix & "_Variance_y.bil"       'Variance of Y data
            OutFiles(5) = OutputFolder & OutputPrefix & "_Covariance_xy.bil"    'Covariance of X and Y data
            OutFiles(6) = OutputFolder & OutputPrefix & "_Slope.bil"            'Slope
            OutFiles(7) = OutputFolder & OutputPrefix & "_Intercept.bil"        'Intercept
            OutFiles(8) = OutputFolder & OutputPrefix & "_R_squared.bil"        'Coefficient of determination
            OutFiles(9) = OutputFolder & OutputPrefix & "_SE_estimate.bil"      'Standard error of regression
            OutFiles(10) = OutputFolder & OutputPrefix & "_SE_intercept.bil"    'Standard error of intercept
            OutFiles(11) = OutputFolder & OutputPrefix & "_SE_slope.bil"        'Standard error of slope
            OutFiles(12) = OutputFolder & OutputPrefix & "_n.bil"            'number of samples
            OutFiles(13) = OutputFolder & OutputPrefix & "_MeanBias.bil"  'Mean estimation bias
            OutFiles(14) = OutputFolder & OutputPrefix & "_MAE.bil"       'Mean absolute error
            OutFiles(15) = OutputFolder & OutputPrefix & "_R.bil"            'Correlation coefficient

            Dim i As Integer
            For i = 1 To XsFound
                MapIO.ReadClipResampleAnyBilImageTo1DArray(PredictorFiles(i), ReferenceHeader, allXArrays(i).arr, MissingValueFrom, MissingValueTo, MissingValueOut)
            Next

            ' NMin is based on the number of existing predictor files; for example, 4 files with
            ' 25 percent allowed missing give 3.
            Dim NMin As Integer = CType(Math.Round((100 - MaxAllowedMissingPercentage) * XsFound / 100, 0, MidpointRounding.AwayFromZero), Integer)

            Dim OutPtr As Integer
            Dim OutR2 As Single()
            Dim OutValid As Boolean()
            ReDim OutR2(imax), OutValid(imax)

            'Create output arrays
            For i = 1 To 15
                ReDim OutImages(i).VarArray(ReferenceHeader.ncols * ReferenceHeader.nrows - 1)
            Next

            Dim stats() As Double

            For OutPtr = 0 To imax
                'Perform regression for this cell:

                Dim FirstArray() As Double, SecondArray(,) As Double, allstats() As Double

                For x = 1 To XsFound
                    ' A missing observation drops its image from every cell, because the
                    ' observation does not vary by cell, while a missing pixel affects only its
                    ' own cell.
                    If Not (allXArrays(x).arr(OutPtr) >= MissingValueFrom And allXArrays(x).arr(OutPtr) <= MissingValueTo) Then
                        ' PredictandObs is 1-based: PredictorImageFiles(i) pairs with
                        ' PredictandObs(i + 1), so skipped names do not shift the pairing.
                        If Not (PredictandObs(PredictorObsIdx(x)) >= MissingValueFrom And PredictandObs(PredictorObsIdx(x)) <= MissingValueTo) Then
                            n(OutPtr) += 1
                            ReDim Preserve FirstArray(n(OutPtr)), SecondArray(1, n(OutPtr)), allstats(n(OutPtr))
                            FirstArray(n(OutPtr)) = allXArrays(x).arr(OutPtr)
                            SecondArray(1, n(OutPtr)) = allXArrays(x).arr(OutPtr)
                            allstats(n(OutPtr)) = PredictandObs(PredictorObsIdx(x))
                        End If
                    End If
                Next

                ' The thresholds, F test, missing handling and scaling below follow the image-pair
                ' overload step for step.
                If n(OutPtr) >= NMin And n(OutPtr) > 1 Then
                    'Perform regression
                    Statistics.LeastSquaresSimpleLinear(n(OutPtr), FirstArray, allstats, stats, MissingValueFrom, MissingValueTo)

                    Dim anova_stat As gisTypes.ANOVAstats
                    Statistics.MultipleRegression(SecondArray, allstats, anova_stat)

                    Dim signif_lvl As Double = (100 - StatSignificance) / 100

                    OutValid(OutPtr) = (anova_stat.Prob_GT_F <= signif_lvl)

                    If stats(8) <> MissingValueFrom Then
                        OutR2(OutPtr) = CType(stats(8), Single)

                        For i = 1 To 15
                            If statsarray(i) Then OutImages(i).VarArray(OutPtr) = CType(stats(i), Single)
                        Next


                    Else
                        OutR2(OutPtr) = MissingValueOut

                        For i = 1 To 15
                            If statsarray(i) Then OutImages(i).VarArray(OutPtr) = MissingValueOut
                        Next
                    End If
                Else
                    OutR2(OutPtr) = MissingValueOut

                    For i = 1 To 15
                        If statsarray(i) Then OutImages(i).VarArray(OutPtr) = MissingValueOut
                    Next
                End If
            Next

            Dim OutHeader As gisTypes.BilHeader
            OutHeader = ReferenceHeader
            OutHeader.nbits = 33 'output as floating point so we can preserve -9999 as missing values
            OutHeader.byteorder = "I"

            If OutputAsPctInt Then
                OutHeader.nbits = 16 'output as integer
                Dim r2idx As Integer
                For r2idx = 0 To OutR2.GetUpperBound(0)

                    If MaskOutStatInsignif Then
                        If OutValid(r2idx) Then
                            If OutR2(r2idx) <> MissingValueOut Then
                                OutR2(r2idx) *= 100
                                For i = 1 To 15
                                    If statsarray(i) Then OutImages(i).VarArray(r2idx) *= 100
                                Next
                            End If

                            If Single.IsNaN(OutR2(r2idx)) Then
                                OutR2(r2idx) = MissingValueOut
                                For i = 1 To 15
                                    If statsarray(i) Then OutImages(i).VarArray(r2idx) = MissingValueOut
                                Next
                            End If
                        ElseIf OutR2(r2idx) <> MissingValueOut Then
                            For i = 1 To 15
                                If statsarray(i) Then OutImages(i).VarArray(r2idx) = 0.0F
                            Next
                        End If
                    Else
                        If OutR2(r2idx) <> MissingValueOut Then
                            OutR2(r2idx) *= 100
                            For i = 1 To 15
                                If statsarray(i) Then OutImages(i).VarArray(r2idx) *= 100
                            Next
                        End If

                        If Single.IsNaN(OutR2(r2idx)) Then
                            OutR2(r2idx) = MissingValueOut
                            For i = 1 To 15
                                If statsarray(i) Then OutImages(i).VarArray(r2idx) = MissingValueOut
                            Next
                        End If
                    End If
                Next


                For i = 1 To 15
                    If statsarray(i) Then MapIO.WriteArrayToOptimumIntBilFile(OutFiles(i), OutImages(i).VarArray, OutHeader)
                Next

            Else


                For i = 1 To 15
                    If statsarray(i) Then MapIO.writeArrayTofltFile(OutFiles(i), OutImages(i).VarArray, OutHeader)
                Next

            End If
            ' With no existing predictor file the If block is skipped and the function returns
            ' False.
            Return True
        End If

    End Function


    ''' <summary>
    ''' Here PredictorObs supplies X and the predictand images supply Y for each cell. There is no
    ''' statsarray, significance test or masking; only slope, intercept and R² are written, to the
    ''' _slp, _int and _r2 files.
    ''' </summary>
    Public Shared Function ImageRegression(ByVal PredictandImageFiles As String(), ByVal PredictorObs As Double(), ByVal OutputFolder As String, ByVal OutputPrefix As String, ByVal ReferenceHeader As gisTypes.BilHeader, ByVal OutputAsPctInt As Boolean, Optional ByVal MissingValueFrom As Integer = -9999, Optional ByVal MissingValueTo As Integer = -9999, Optional ByVal MissingValueOut As Integer = -9999, Optional ByVal MaxAllowedMissingPercentage As Integer = 50) As Boolean
        Dim x As Integer
        Dim PredictandObsIdx() As Integer
        Dim PredictandHeader() As gisTypes.BilHeader
        Dim PredictandFiles() As String
        Dim YsFound As Integer = 0

        For x = 0 To PredictandImageFiles.GetUpperBound(0)
            If Not PredictandImageFiles(x) = "" AndAlso System.IO.File.Exists(PredictandImageFiles(x)) Then
                YsFound += 1
                ReDim Preserve PredictandHeader(YsFound), PredictandFiles(YsFound), PredictandObsIdx(YsFound)
                ' PredictandObsIdx stores the input position plus one, so PredictorObs is read
                ' 1-based and skipped names do not shift the pairing.
                PredictandObsIdx(YsFound) = x + 1
                PredictandHeader(YsFound) = MapIO.ReadBilOrFloat_Headerfile(PredictandImageFiles(x))
                PredictandFiles(YsFound) = PredictandImageFiles(x)
                Dim bits As Integer = PredictandHeader(YsFound).nbits
            End If
        Next

        If YsFound > 0 Then

            Dim r2Out() As Single, slopeOut() As Single, interceptOut() As Single
            ' Three output arrays, each sized to the reference grid, take the place of the 15-slot
            ' OutImages of the other overloads.
            ReDim slopeOut(ReferenceHeader.ncols * ReferenceHeader.nrows - 1), interceptOut(ReferenceHeader.ncols * ReferenceHeader.nrows - 1), r2Out(ReferenceHeader.ncols * ReferenceHeader.nrows - 1)
            Dim n(ReferenceHeader.ncols * ReferenceHeader.nrows - 1) As Short
            Dim allYArrays(YsFound) As floatarrays
            ReDim allYArrays(YsFound)


            Dim i As Integer
            For i = 1 To YsFound
                MapIO.ReadClipResampleAnyBilImageTo1DArray(PredictandFiles(i), ReferenceHeader, allYArrays(i).arr, MissingValueFrom, MissingValueTo, MissingValueOut)
            Next

            ' NMin is computed from YsFound with the same rounding as in the other overloads.
            Dim NMin As Integer = CType(Math.Round((100 - MaxAllowedMissingPercentage) * YsFound / 100, 0, MidpointRounding.AwayFromZero), Integer)

            Dim OutPtr As Integer

            Dim stats() As Double

            For OutPtr = 0 To r2Out.GetUpperBound(0)
                'Perform regression for this cell:

                Dim FirstArray() As Double, allstats() As Double

                For x = 1 To YsFound
                    If Not (allYArrays(x).arr(OutPtr) >= MissingValueFrom And allYArrays(x).arr(OutPtr) <= MissingValueTo) Then
                        ' PredictorObs is 1-based: PredictandImageFiles(i) pairs with
                        ' PredictorObs(i + 1), so skipped names do not shift the pairing.
                        If Not (PredictorObs(PredictandObsIdx(x)) >= MissingValueFrom And PredictorObs(PredictandObsIdx(x)) <= MissingValueTo) Then
                            n(OutPtr) += 1
                            ReDim Preserve FirstArray(n(OutPtr)), allstats(n(OutPtr))
                            FirstArray(n(OutPtr)) = allYArrays(x).arr(OutPtr)
                            allstats(n(OutPtr)) = PredictorObs(PredictandObsIdx(x))
                        End If
                    End If
                Next

                ' In the call below, allstats (the observations) goes in the X position and
                ' FirstArray (the image values) in the Y position, so the slope is the change in
                ' image value per unit of observation.
                If n(OutPtr) >= NMin And n(OutPtr) > 1 Then
                    'Perform regression
                    Statistics.LeastSquaresSimpleLinear(n(OutPtr), allstats, FirstArray, stats, MissingValueFrom, MissingValueTo)
                    If stats(8) <> MissingValueFrom Then
                        ' stats(6), stats(7) and stats(8) are the slots that the other overloads
                        ' write to the _Slope, _Intercept and _R_squared files.
                        slopeOut(OutPtr) = CType(stats(6), Single)
                        interceptOut(OutPtr) = CType(stats(7), Single)
                        r2Out(OutPtr) = CType(stats(8), Single)
                    Else
                        slopeOut(OutPtr) = MissingValueOut
                        interceptOut(OutPtr) = MissingValueOut
                        r2Out(OutPtr) = MissingValueOut
                    End If
                Else
                    slopeOut(OutPtr) = MissingValueOut
                    interceptOut(OutPtr) = MissingValueOut
                    r2Out(OutPtr) = MissingValueOut
                End If
            Next

            Dim OutHeader As gisTypes.BilHeader
            OutHeader = ReferenceHeader
            OutHeader.nbits = 33 'output as floating point so we can preserve -9999 as missing values
            OutHeader.byteorder = "I"
            ' The trailing backslash is added here, just before the three output paths are built.
            If Not OutputFolder.EndsWith("\") Then OutputFolder = OutputFolder & "\"

            Dim SlopeFile As String = OutputFolder & OutputPrefix & "_slp.bil"
            Dim InterceptFile As String = OutputFolder & OutputPrefix & "_int.bil"
            Dim R2File As String = OutputFolder & OutputPrefix & "_r2.bil"

            If OutputAsPctInt Then
                OutHeader.nbits = 16 'output as integer
                Dim r2idx As Integer
                For r2idx = 0 To slopeOut.GetUpperBound(0)

                    ' A missing slope marks an unfitted cell, because all three outputs are set
                    ' together. Fitted cells get all three values multiplied by 100; for example,
                    ' a slope of 0.25 becomes 25.
                    If slopeOut(r2idx) <> MissingValueOut Then
                        slopeOut(r2idx) *= 100
                        interceptOut(r2idx) *= 100
                        r2Out(r2idx) *= 100
                    End If

                Next

                MapIO.WriteArrayToOptimumIntBilFile(SlopeFile, slopeOut, OutHeader)
                MapIO.WriteArrayToOptimumIntBilFile(InterceptFile, interceptOut, OutHeader)
                MapIO.WriteArrayToOptimumIntBilFile(R2File, r2Out, OutHeader)

            Else

                ' Float output keeps the values unscaled.
                MapIO.writeArrayTofltFile(SlopeFile, slopeOut, OutHeader)
                MapIO.writeArrayTofltFile(InterceptFile, interceptOut, OutHeader)
                MapIO.writeArrayTofltFile(R2File, r2Out, OutHeader)
            End If
            ' Reached only after all three files are written; with no existing predictand file,
            ' the function returns False.
            Return True
        End If

    End Function


    ''' <summary>
    ''' Wraps a Single array, so an array of these can hold one separately sized grid per image,
    ''' read as allXArrays(i).arr(cell).
    ''' </summary>
    Public Structure floatarrays
        Dim arr() As Single
    End Structure
    ''' <summary>
    ''' The same wrapper for Short arrays.
    ''' </summary>
    Public Structure shortarrays
        Dim arr() As Short
    End Structure
End Class
