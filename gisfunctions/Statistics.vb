''' <summary>
''' Regression statistics for station validation and per-cell image regression, and the text
''' tables that report them. Like the callers, every array is 1-based: values 1 to n, index 0
''' unused. Station coordinates are (station, 1) = longitude and (station, 2) = latitude.
''' </summary>
Public Class Statistics

    ''' <summary>
    ''' Names of the regression results, in the order of gisTypes.RegressionStats. An array of
    ''' results holds them at indexes 1 to 15: 6 is the slope, 7 the intercept and 8 R².
    ''' </summary>
    Private Shared ReadOnly StatNames() As String = {"", "MeanX", "MeanY", "Variance_x", "Variance_y", "Covariance_xy", "Slope", "Intercept", "R_squared", "SE_estimate", "SE_intercept", "SE_slope", "n", "MeanBias", "MAE", "R"}

#Region " Regression "

    ''' <summary>
    ''' Least-squares line Y = Slope * X + Intercept through the pairs 1 to n. A pair is left out
    ''' when X or Y lies in missingvalue_from..missingvalue_to. stats becomes a new array with the
    ''' results at indexes 1 to 15, in the order of gisTypes.RegressionStats.
    ''' </summary>
    Public Shared Sub LeastSquaresSimpleLinear(ByVal n As Integer, ByVal X() As Double, ByVal Y() As Double, ByRef stats() As Double, ByVal missingvalue_from As Double, ByVal missingvalue_to As Double)
        stats = Fit(n, X, Y, Nothing, missingvalue_from, missingvalue_to)
    End Sub

    ''' <summary>
    ''' As the one-dimensional form, with result i in stats(i, 1).
    ''' </summary>
    Public Shared Sub LeastSquaresSimpleLinear(ByVal n As Integer, ByVal X() As Double, ByVal Y() As Double, ByRef stats(,) As Double, ByVal missingvalue_from As Double, ByVal missingvalue_to As Double)
        Dim s() As Double = Fit(n, X, Y, Nothing, missingvalue_from, missingvalue_to)
        ReDim stats(15, 1)
        For i As Integer = 1 To 15
            stats(i, 1) = s(i)
        Next
    End Sub

    ''' <summary>
    ''' Weighted least-squares line through the pairs 1 to n, pair i weighted by weights(i). Only
    ''' the relative weights matter. Pairs with X or Y in the missing range are left out. When no
    ''' line can be fitted (fewer than two pairs, or all X equal) Slope and Intercept are NaN.
    ''' </summary>
    Public Shared Sub WeightedLeastSquaresSimpleLinear(ByVal n As Integer, ByVal X() As Double, ByVal Y() As Double, ByVal weights() As Double, ByRef stats As gisTypes.RegressionStats, ByVal missingvalue_from As Double, ByVal missingvalue_to As Double)
        Dim s() As Double = Fit(n, X, Y, weights, missingvalue_from, missingvalue_to)
        stats = New gisTypes.RegressionStats With {.MeanX = s(1), .MeanY = s(2), .Variance_x = s(3), .Variance_y = s(4), .Covariance_xy = s(5), _
            .Slope = s(6), .Intercept = s(7), .R_squared = s(8), .SE_estimate = s(9), .SE_intercept = s(10), .SE_slope = s(11), _
            .n = CInt(s(12)), .MeanBias = s(13), .MAE = s(14), .R = s(15)}
    End Sub

    ''' <summary>
    ''' Fits the line and returns the 15 results at indexes 1 to 15. weights Nothing means equal
    ''' weights. The weights are rescaled to sum to the number of pairs used, so that equal weights
    ''' give ordinary least squares. Variances and covariance divide by (pairs - 1). MeanBias and
    ''' MAE are the weighted means of Y - X and |Y - X|. R_squared is missingvalue_from when no
    ''' line can be fitted or Y does not vary; R and the standard errors are then NaN.
    ''' </summary>
    Private Shared Function Fit(ByVal n As Integer, ByVal X() As Double, ByVal Y() As Double, ByVal weights() As Double, ByVal missingvalue_from As Double, ByVal missingvalue_to As Double) As Double()
        Dim use(n) As Boolean, w(n) As Double
        Dim m As Integer, sumw, sumx, sumy As Double
        Dim minx As Double = Double.MaxValue, maxx As Double = Double.MinValue
        For i As Integer = 1 To n
            use(i) = Not ((X(i) >= missingvalue_from And X(i) <= missingvalue_to) Or (Y(i) >= missingvalue_from And Y(i) <= missingvalue_to))
            If use(i) Then
                m += 1
                w(i) = If(weights Is Nothing, 1.0, weights(i))
                sumw += w(i) : sumx += w(i) * X(i) : sumy += w(i) * Y(i)
                minx = Math.Min(minx, X(i)) : maxx = Math.Max(maxx, X(i))
            End If
        Next
        Dim meanx As Double = sumx / sumw, meany As Double = sumy / sumw
        Dim sxx, syy, sxy, bias, mae As Double
        For i As Integer = 1 To n
            If use(i) Then
                Dim wi As Double = w(i) * m / sumw
                sxx += wi * (X(i) - meanx) ^ 2
                syy += wi * (Y(i) - meany) ^ 2
                sxy += wi * (X(i) - meanx) * (Y(i) - meany)
                bias += wi * (Y(i) - X(i))
                mae += wi * Math.Abs(Y(i) - X(i))
            End If
        Next

        Dim s(15) As Double
        Dim canfit As Boolean = m >= 2 And maxx > minx
        Dim slope As Double = If(canfit, sxy / sxx, Double.NaN)
        Dim se As Double = If(canfit And m > 2, Math.Sqrt(Math.Max(0, syy - slope * sxy) / (m - 2)), Double.NaN)
        s(1) = meanx : s(2) = meany
        s(3) = sxx / (m - 1) : s(4) = syy / (m - 1) : s(5) = sxy / (m - 1)
        s(6) = slope
        s(7) = meany - slope * meanx
        s(8) = If(canfit And syy > 0, sxy * sxy / (sxx * syy), missingvalue_from)
        s(9) = se
        s(10) = se * Math.Sqrt(1.0 / m + meanx * meanx / sxx)
        s(11) = se / Math.Sqrt(sxx)
        s(12) = m
        s(13) = bias / m : s(14) = mae / m
        s(15) = If(canfit And syy > 0, sxy / Math.Sqrt(sxx * syy), Double.NaN)
        Return s
    End Function

    ''' <summary>
    ''' Ordinary least-squares regression of Y(1..n) on the k predictors X(1..k, 1..n) plus an
    ''' intercept, with its analysis of variance. ESS is the explained and RSS the residual sum of
    ''' squares; S2 and S are the variance and standard deviation of Y; SEE = Sqrt(Res_MS);
    ''' CI95pct and CI99pct are the half-widths t * SEE of the 95% and 99% intervals. The Xv
    ''' fields repeat the analysis with leave-one-out (PRESS) residuals, so XvR2 is the predicted
    ''' R². When no fit is possible (n &lt;= k + 1, a constant or collinear predictor) the results
    ''' after TSS, S2 and S are NaN.
    ''' </summary>
    Public Shared Sub MultipleRegression(ByVal X(,) As Double, ByVal Y() As Double, ByRef anova_stat As gisTypes.ANOVAstats)
        Dim k As Integer = X.GetUpperBound(0), n As Integer = X.GetUpperBound(1)
        Dim i, j, l As Integer
        anova_stat = New gisTypes.ANOVAstats With {.Reg_df = k, .Tot_df = n - 1, .Res_df = n - k - 1}
        Dim meany As Double
        For i = 1 To n
            meany += Y(i) / n
        Next
        For i = 1 To n
            anova_stat.TSS += (Y(i) - meany) ^ 2
        Next
        anova_stat.S2 = anova_stat.TSS / anova_stat.Tot_df
        anova_stat.S = Math.Sqrt(anova_stat.S2)

        ' The predictors are centred and scaled to unit sum of squares, so the matrix to invert is
        ' their correlation matrix, which Inverse_GaussJordan handles without loss of scale.
        Dim Z(k, n) As Double, C(k, k) As Double, zy(k) As Double
        Dim ok As Boolean = anova_stat.Res_df >= 1
        For j = 1 To k
            Dim meanx As Double = 0, ss As Double = 0
            For i = 1 To n
                meanx += X(j, i) / n
            Next
            For i = 1 To n
                ss += (X(j, i) - meanx) ^ 2
            Next
            If ss = 0 Then ok = False
            For i = 1 To n
                Z(j, i) = (X(j, i) - meanx) / Math.Sqrt(ss)
            Next
        Next
        Dim rss As Double = Double.NaN, press As Double = Double.NaN
        If ok Then
            For j = 1 To k
                For i = 1 To n
                    zy(j) += Z(j, i) * (Y(i) - meany)
                    For l = 1 To k
                        C(j, l) += Z(j, i) * Z(l, i)
                    Next
                Next
            Next
            Dim Cinv(,) As Double = MatrixOperations.Inverse_GaussJordan(C)
            ' A diagonal entry of the inverse is a variance inflation factor; a huge one means the
            ' predictors are collinear.
            For j = 1 To k
                If Not (Cinv(j, j) < 10000000000.0) Then ok = False
            Next
            If ok Then
                Dim b(k) As Double
                For j = 1 To k
                    For l = 1 To k
                        b(j) += Cinv(j, l) * zy(l)
                    Next
                Next
                rss = 0 : press = 0
                For i = 1 To n
                    Dim yhat As Double = meany, h As Double = 1.0 / n
                    For j = 1 To k
                        yhat += b(j) * Z(j, i)
                        For l = 1 To k
                            h += Z(j, i) * Cinv(j, l) * Z(l, i)
                        Next
                    Next
                    rss += (Y(i) - yhat) ^ 2
                    press += ((Y(i) - yhat) / (1 - h)) ^ 2
                Next
            End If
        End If

        Dim t95 As Double = TwoTailedT(0.05, anova_stat.Res_df), t99 As Double = TwoTailedT(0.01, anova_stat.Res_df)
        With anova_stat
            .RSS = rss
            .ESS = .TSS - rss
            .Reg_MS = .ESS / k
            .Res_MS = rss / .Res_df
            .SEE = Math.Sqrt(.Res_MS)
            .F_Value = .Reg_MS / .Res_MS
            .Prob_GT_F = ProbGreaterThanF(.F_Value, k, .Res_df)
            .R2 = .ESS / .TSS
            .CI95pct = t95 * .SEE
            .CI99pct = t99 * .SEE
            .XvRSS = press
            .XvESS = .TSS - press
            .XvReg_MS = .XvESS / k
            .XvRes_MS = press / .Res_df
            .XvSEE = Math.Sqrt(.XvRes_MS)
            .XvF_Value = .XvReg_MS / .XvRes_MS
            .XvProb_GT_F = ProbGreaterThanF(.XvF_Value, k, .Res_df)
            .XvR2 = 1 - press / .TSS
            .XvCI95pct = t95 * .XvSEE
            .XvCI99pct = t99 * .XvSEE
        End With
    End Sub

    ''' <summary>
    ''' Probability that an F(df1, df2) variable exceeds F. NaN when F is NaN.
    ''' </summary>
    Private Shared Function ProbGreaterThanF(ByVal F As Double, ByVal df1 As Integer, ByVal df2 As Integer) As Double
        If Double.IsNaN(F) Or df1 < 1 Or df2 < 1 Then Return Double.NaN
        If F <= 0 Then Return 1.0
        Return IncompleteBeta(df2 / 2.0, df1 / 2.0, df2 / (df2 + df1 * F))
    End Function

    ''' <summary>
    ''' The t with P(|T| &gt; t) = p for Student's t with df degrees of freedom, found by bisection.
    ''' </summary>
    Private Shared Function TwoTailedT(ByVal p As Double, ByVal df As Integer) As Double
        If df < 1 Then Return Double.NaN
        Dim lo As Double = 0, hi As Double = 1
        While IncompleteBeta(df / 2.0, 0.5, df / (df + hi * hi)) > p
            lo = hi : hi *= 2
        End While
        For iter As Integer = 1 To 60
            Dim mid As Double = (lo + hi) / 2
            If IncompleteBeta(df / 2.0, 0.5, df / (df + mid * mid)) > p Then lo = mid Else hi = mid
        Next
        Return (lo + hi) / 2
    End Function

    ''' <summary>
    ''' Regularized incomplete beta function I_x(a, b), by continued fraction (Numerical Recipes,
    ''' betai and betacf).
    ''' </summary>
    Private Shared Function IncompleteBeta(ByVal a As Double, ByVal b As Double, ByVal x As Double) As Double
        If x <= 0 Then Return 0
        If x >= 1 Then Return 1
        ' The fraction converges fast only for x below (a + 1) / (a + b + 2); above it the
        ' symmetry I_x(a, b) = 1 - I_(1-x)(b, a) is used.
        If x > (a + 1) / (a + b + 2) Then Return 1 - IncompleteBeta(b, a, 1 - x)
        Dim front As Double = Math.Exp(LnGamma(a + b) - LnGamma(a) - LnGamma(b) + a * Math.Log(x) + b * Math.Log(1 - x))
        Const tiny As Double = 1.0E-300
        Dim c As Double = 1, d As Double = 1 - (a + b) * x / (a + 1)
        If Math.Abs(d) < tiny Then d = tiny
        d = 1 / d
        Dim result As Double = d
        For m As Integer = 1 To 300
            For pass As Integer = 0 To 1
                Dim num As Double
                If pass = 0 Then
                    num = m * (b - m) * x / ((a + 2 * m - 1) * (a + 2 * m))
                Else
                    num = -(a + m) * (a + b + m) * x / ((a + 2 * m) * (a + 2 * m + 1))
                End If
                d = 1 + num * d
                If Math.Abs(d) < tiny Then d = tiny
                c = 1 + num / c
                If Math.Abs(c) < tiny Then c = tiny
                d = 1 / d
                result *= d * c
            Next
            If Math.Abs(d * c - 1) < 0.000000000000001 Then Exit For
        Next
        Return front * result / a
    End Function

    ''' <summary>
    ''' Natural logarithm of the gamma function for x &gt; 0 (Lanczos, as Numerical Recipes gammln).
    ''' </summary>
    Private Shared Function LnGamma(ByVal x As Double) As Double
        Dim cof() As Double = {76.18009172947146, -86.50532032941677, 24.01409824083091, -1.231739572450155, 0.001208650973866179, -0.000005395239384953}
        Dim tmp As Double = x + 5.5
        tmp -= (x + 0.5) * Math.Log(tmp)
        Dim ser As Double = 1.000000000190015, yy As Double = x
        For j As Integer = 0 To 5
            yy += 1
            ser += cof(j) / yy
        Next
        Return -tmp + Math.Log(2.5066282746310002 * ser / x)
    End Function

#End Region

#Region " Printing "

    ''' <summary>
    ''' Writes the title, then one "name, value" line for each of the 15 results in stats (indexes
    ''' 1 to 15, as LeastSquaresSimpleLinear fills them), then a blank line. The file is appended
    ''' to when appendtofile is True and replaced otherwise; writetoconsole also echoes the lines.
    ''' </summary>
    Public Shared Sub PrintOutLSqValidationStats(ByVal stats() As Double, ByVal outputfile As String, ByVal title As String, ByVal appendtofile As Boolean, ByVal writetoconsole As Boolean)
        Dim lines As New System.Collections.Generic.List(Of String)
        lines.Add(title)
        For i As Integer = 1 To 15
            lines.Add(StatNames(i) & ", " & Num(stats(i)))
        Next
        lines.Add("")
        WriteLines(outputfile, appendtofile, writetoconsole, lines)
    End Sub

    ''' <summary>
    ''' As the one-dimensional form, reading result i from stats(i, 1).
    ''' </summary>
    Public Shared Sub PrintOutLSqValidationStats(ByVal stats(,) As Double, ByVal outputfile As String, ByVal title As String, ByVal appendtofile As Boolean, ByVal writetoconsole As Boolean)
        Dim s(15) As Double
        For i As Integer = 1 To 15
            s(i) = stats(i, 1)
        Next
        PrintOutLSqValidationStats(s, outputfile, title, appendtofile, writetoconsole)
    End Sub

    ''' <summary>
    ''' Appends the table "Long, Lat, X, Y" with one line for each station 1 to n.
    ''' </summary>
    Public Shared Sub PrintOutGeographicXandYvariables(ByVal stnxy(,) As Double, ByVal X() As Double, ByVal Y() As Double, ByVal n As Integer, ByVal outputfile As String)
        WriteLines(outputfile, True, False, Table("Long, Lat, X, Y", Nothing, "", stnxy, n, X, Y))
    End Sub

    ''' <summary>
    ''' Appends the header line, then "name, long, lat, value1, value2, value3" for each station 1
    ''' to n; writetoconsole also echoes the lines.
    ''' </summary>
    Public Shared Sub PrintOutGeographicXandYvariables(ByVal stnnames() As String, ByVal stnxy(,) As Double, ByVal values1() As Double, ByVal values2() As Double, ByVal values3() As Double, ByVal n As Integer, ByVal outputfile As String, ByVal header As String, ByVal writetoconsole As Boolean)
        WriteLines(outputfile, True, writetoconsole, Table(header, stnnames, "", stnxy, n, values1, values2, values3))
    End Sub

    ''' <summary>
    ''' Writes "name, [filename, ]long, lat, value1 .. value5" for each station 1 to n, under the
    ''' header line "Name, [Filename, ]Long, Lat, Value1 .. Value5". The Filename column holds
    ''' filename and appears only when filename is not empty. The header is left out when
    ''' appending to a file that already has content.
    ''' </summary>
    Public Shared Sub PrintOutAllGeographicXandY_multiplevariables(ByVal stnnames() As String, ByVal stnxy(,) As Double, ByVal values1() As Double, ByVal values2() As Double, ByVal values3() As Double, ByVal values4() As Double, ByVal values5() As Double, ByVal n As Integer, ByVal outputfile As String, ByVal appendtofile As Boolean, ByVal filename As String)
        WriteAll(stnnames, stnxy, Nothing, n, outputfile, appendtofile, filename, values1, values2, values3, values4, values5)
    End Sub

    ''' <summary>
    ''' As the five-column form, with six value columns.
    ''' </summary>
    Public Shared Sub PrintOutAllGeographicXandY_multiplevariables(ByVal stnnames() As String, ByVal stnxy(,) As Double, ByVal values1() As Double, ByVal values2() As Double, ByVal values3() As Double, ByVal values4() As Double, ByVal values5() As Double, ByVal values6() As Double, ByVal n As Integer, ByVal outputfile As String, ByVal appendtofile As Boolean, ByVal filename As String)
        WriteAll(stnnames, stnxy, Nothing, n, outputfile, appendtofile, filename, values1, values2, values3, values4, values5, values6)
    End Sub

    ''' <summary>
    ''' As the five-column form, with seven value columns.
    ''' </summary>
    Public Shared Sub PrintOutAllGeographicXandY_multiplevariables(ByVal stnnames() As String, ByVal stnxy(,) As Double, ByVal values1() As Double, ByVal values2() As Double, ByVal values3() As Double, ByVal values4() As Double, ByVal values5() As Double, ByVal values6() As Double, ByVal values7() As Double, ByVal n As Integer, ByVal outputfile As String, ByVal appendtofile As Boolean, ByVal filename As String)
        WriteAll(stnnames, stnxy, Nothing, n, outputfile, appendtofile, filename, values1, values2, values3, values4, values5, values6, values7)
    End Sub

    ''' <summary>
    ''' As the five-column form, with three value columns under the caller's header line, which
    ''' should name the Filename column when filename is not empty.
    ''' </summary>
    Public Shared Sub PrintOutAllGeographicXandY_multiplevariables(ByVal stnnames() As String, ByVal stnxy(,) As Double, ByVal values1() As Double, ByVal values2() As Double, ByVal values3() As Double, ByVal header As String, ByVal n As Integer, ByVal outputfile As String, ByVal appendtofile As Boolean, ByVal filename As String)
        WriteAll(stnnames, stnxy, header, n, outputfile, appendtofile, filename, values1, values2, values3)
    End Sub

    ''' <summary>
    ''' Writes a station table for PrintOutAllGeographicXandY_multiplevariables. A header of
    ''' Nothing is built from the column count.
    ''' </summary>
    Private Shared Sub WriteAll(ByVal stnnames() As String, ByVal stnxy(,) As Double, ByVal header As String, ByVal n As Integer, ByVal outputfile As String, ByVal appendtofile As Boolean, ByVal filename As String, ByVal ParamArray columns()() As Double)
        If header Is Nothing Then
            header = "Name, " & If(filename <> "", "Filename, ", "") & "Long, Lat"
            For c As Integer = 1 To columns.Length
                header &= ", Value" & c
            Next
        End If
        Dim lines As System.Collections.Generic.List(Of String) = Table(header, stnnames, filename, stnxy, n, columns)
        If appendtofile AndAlso System.IO.File.Exists(outputfile) AndAlso New System.IO.FileInfo(outputfile).Length > 0 Then lines.RemoveAt(0)
        WriteLines(outputfile, appendtofile, False, lines)
    End Sub

    ''' <summary>
    ''' The header, then one line for each station 1 to n: the name (when stnnames is not
    ''' Nothing), the filename (when not empty), longitude, latitude and the columns, joined by
    ''' ", ".
    ''' </summary>
    Private Shared Function Table(ByVal header As String, ByVal stnnames() As String, ByVal filename As String, ByVal stnxy(,) As Double, ByVal n As Integer, ByVal ParamArray columns()() As Double) As System.Collections.Generic.List(Of String)
        Dim lines As New System.Collections.Generic.List(Of String)
        lines.Add(header)
        For i As Integer = 1 To n
            Dim fields As New System.Collections.Generic.List(Of String)
            If stnnames IsNot Nothing Then fields.Add(stnnames(i))
            If filename <> "" Then fields.Add(filename)
            fields.Add(Num(stnxy(i, 1)))
            fields.Add(Num(stnxy(i, 2)))
            For Each column As Double() In columns
                fields.Add(Num(column(i)))
            Next
            lines.Add(String.Join(", ", fields))
        Next
        Return lines
    End Function

    ''' <summary>
    ''' Writes the lines to outputfile, appending or replacing it, and echoes them to the console
    ''' when asked.
    ''' </summary>
    Private Shared Sub WriteLines(ByVal outputfile As String, ByVal appendtofile As Boolean, ByVal writetoconsole As Boolean, ByVal lines As System.Collections.Generic.List(Of String))
        Using writer As New System.IO.StreamWriter(outputfile, appendtofile)
            For Each line As String In lines
                writer.WriteLine(line)
                If writetoconsole Then Console.WriteLine(line)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' A number as text with a point for the decimal mark, whatever the regional settings, so
    ''' that the comma stays a column separator.
    ''' </summary>
    Private Shared Function Num(ByVal value As Double) As String
        Return value.ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

#End Region

End Class
