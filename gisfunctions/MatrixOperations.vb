Public Class MatrixOperations
    ''' <summary>
    '''  Inverse Matrix using Gauss Jordan reduction
    ''' Square matrices only
    ''' </summary>
    ''' <param name="A"></param>
    ''' <returns></returns>
    Public Shared Function Inverse_GaussJordan(ByVal A(,) As Double) As Double(,)
        ' Reference: Press, Vetterling, Teukolsky, & Flannery,
        ' "Numerical Recipes in C" 2nd edn

        ' A is a square matrix: A(indices, indices), used from index 1 to imax.
        ' Row elements are interchanged in place while reducing.

        '  Initialize variables and allocate necessary memory:
        Dim imax As Integer = A.GetUpperBound(0)
        Dim Inv_Tmp(imax, imax) As Double
        Dim A_dble As Double
        Dim rs(imax) As Double
        Dim i As Integer, j As Integer, ii As Integer, jj As Integer, r As Integer
        Dim dummy As Double, Big As Double
        Dim MinTol As Double = 5.9E-39
        ' machine precision estimate
        Dim tol As Double = 4.0
        tol /= 3.0
        tol -= 1.0
        ' Rounding of 4/3 leaves a small residue, so this gives an estimate of the Double unit
        ' roundoff, near 2.2E-16, rather than zero.
        Dim eps As Double = System.Math.Abs(tol + tol - 1.0 + tol)

        '  Initialization of Inv_Tmp and rs array:
        tol = 1.0
        ' rs(i) becomes the largest absolute value in column i, the scale for that column's pivot.
        ' A itself is never written.
        For i = 1 To imax
            rs(i) = 0.0
            For j = 1 To imax
                A_dble = A(j, i)
                Inv_Tmp(j, i) = A_dble
                A_dble = System.Math.Abs(A_dble)
                If A_dble > rs(i) Then rs(i) = A_dble
            Next
        Next

        '  Main loop over the columns:
        For jj = 1 To imax
            ' Find the biggest element of the column at or below the diagonal:
            Big = 0.0
            i = jj
            For ii = jj To imax
                dummy = System.Math.Abs(Inv_Tmp(ii, jj))
                If dummy > Big Then
                    Big = dummy
                    i = ii
                End If
            Next

            '  A zero pivot is replaced with eps * rs(jj) + MinTol
            If Big = 0.0 Then
                ' A column with no nonzero entry gets a tiny pivot, giving very large but finite
                ' entries instead of a division by zero.
                Big = eps * rs(jj) + MinTol
                Inv_Tmp(jj, jj) = Big
            End If

            dummy = rs(jj)
            If dummy > 0.0 Then
                Big = Big / dummy
                If Big > tol Then tol = Big
            End If
            If Not (tol <= 8 * jj) Then Stop
            ' The column scale is no longer needed, so rs(jj) is reused to hold the pivot row for
            ' the final column swaps.
            rs(jj) = i  ' record of pivot order

            If i <> jj Then
                ' Interchange row elements.
                For r = 1 To imax
                    dummy = Inv_Tmp(i, r)
                    Inv_Tmp(i, r) = Inv_Tmp(jj, r)
                    Inv_Tmp(jj, r) = dummy
                Next
            End If

            dummy = Inv_Tmp(jj, jj)
            ' Setting the pivot to 1 before the division leaves 1/pivot in its place, so the
            ' inverse builds inside Inv_Tmp. A pivot of 4 leaves 0.25.
            Inv_Tmp(jj, jj) = 1.0
            ' divide the pivot row by the pivot element
            For i = 1 To imax
                Inv_Tmp(jj, i) = Inv_Tmp(jj, i) / dummy
            Next

            '  Reduce rows:
            For ii = 1 To imax
                If ii <> jj Then
                    dummy = Inv_Tmp(ii, jj)
                    ' Zeroing before the subtraction leaves -dummy/pivot here, which is the
                    ' inverse entry for this column.
                    Inv_Tmp(ii, jj) = 0.0
                    For i = 1 To imax
                        Inv_Tmp(ii, i) = Inv_Tmp(ii, i) _
                            - Inv_Tmp(jj, i) * dummy
                    Next
                End If
            Next
        Next

        'Finally, sort result into Inverse matrix:
        For jj = imax - 1 To 1 Step -1
            ' Row swaps are undone as column swaps in reverse pivot order. The last column is
            ' skipped because its pivot row is always imax.
            i = CInt(rs(jj))
            If i <> jj Then
                ' Interchange column elements.
                For r = 1 To imax
                    dummy = Inv_Tmp(r, jj)
                    Inv_Tmp(r, jj) = Inv_Tmp(r, i)
                    Inv_Tmp(r, i) = dummy
                Next
            End If
        Next
        Return Inv_Tmp
    End Function

    ''' <summary>
    ''' Transpose: Arr[Rows, Columns] => Arr[Columns, Rows]
    ''' Uses a generic array; row and column counts 
    ''' may vary.
    ''' </summary>
    ''' <param name="Arr"></param>
    ''' <returns></returns>
    Public Shared Function MatrixTranspose(ByVal Arr(,) As String) As String(,)
        Dim imax As Integer = Arr.GetUpperBound(0)
        Dim jmax As Integer = Arr.GetUpperBound(1)
        Dim Trans(jmax, imax) As String
        ' Unlike the inverse and product routines, index 0 is copied.
        For i As Integer = 0 To imax
            For j As Integer = 0 To jmax
                Trans(j, i) = Arr(i, j)
            Next
        Next
        Return Trans
    End Function
    ''' <summary>
    ''' Transpose: Arr[Rows, Columns] => Arr[Columns, Rows]
    ''' Uses a generic array; row and column counts 
    ''' may vary.
    ''' </summary>
    ''' <param name="Arr"></param>
    ''' <returns></returns>
    Public Shared Function MatrixTranspose(ByVal Arr(,) As Double) As Double(,)
        Dim imax As Integer = Arr.GetUpperBound(0)
        Dim jmax As Integer = Arr.GetUpperBound(1)
        Dim Trans(jmax, imax) As Double
        For i As Integer = 0 To imax
            For j As Integer = 0 To jmax
                Trans(j, i) = Arr(i, j)
            Next
        Next
        Return Trans
    End Function
    ''' <summary>
    ''' Matrix multiplication
    ''' </summary>
    ''' <param name="Arr1"></param>
    ''' <param name="Arr2"></param>
    ''' <returns></returns>
    ''' <remarks>Note that the first dimension of Arr1 must equal the second dimension of Arr2</remarks>
    Public Shared Function MatrixMultiply(ByVal Arr1(,) As Double, ByVal Arr2(,) As Double) As Double(,)
        Dim j, k, r As Integer
        Dim rows1 As Integer = Arr1.GetUpperBound(0)
        Dim cols1 As Integer = Arr1.GetUpperBound(1)
        Dim rows2 As Integer = Arr2.GetUpperBound(0)
        Dim cols2 As Integer = Arr2.GetUpperBound(1)
        ' On a size mismatch the result is Nothing.
        If rows1 <> cols2 Then
            Exit Function
        Else
            ' Arr3(k, r) sums Arr1(j, r) * Arr2(k, j). Index 0 stays zero. Upper bounds (3, 2) and
            ' (4, 3) give a result with bounds (4, 2).
            Dim Arr3(rows2, cols1) As Double
            For r = 1 To cols1
                For k = 1 To rows2
                    For j = 1 To rows1
                        Arr3(k, r) += Arr1(j, r) * Arr2(k, j)
                    Next
                Next
            Next
            Return Arr3
        End If
    End Function
End Class
