''' <summary>
''' Compares the grids that two BIL headers describe.
''' </summary>
Public Class ImageCompare

    ''' <summary>
    ''' True when both headers describe the same grid: the same ncols and nrows, cell sizes (xdim,
    ''' ydim) that agree to within one part in 100,000, and upper-left positions (ulxmap, ulymap)
    ''' that agree to within a thousandth of a cell. The other fields, such as nbits or byteorder,
    ''' are not compared, so grids of different data types can still be collocated.
    ''' </summary>
    Public Shared Function Image1IsCollocatedWithImage2(ByVal hdr1 As gisTypes.BilHeader, ByVal hdr2 As gisTypes.BilHeader) As Boolean
        If hdr1.ncols <> hdr2.ncols OrElse hdr1.nrows <> hdr2.nrows Then Return False
        If Not IsClose(hdr1.xdim, hdr2.xdim, 0.00001 * Math.Abs(hdr1.xdim)) Then Return False
        If Not IsClose(hdr1.ydim, hdr2.ydim, 0.00001 * Math.Abs(hdr1.ydim)) Then Return False
        If Not IsClose(hdr1.ulxmap, hdr2.ulxmap, 0.001 * Math.Abs(hdr1.xdim)) Then Return False
        Return IsClose(hdr1.ulymap, hdr2.ulymap, 0.001 * Math.Abs(hdr1.ydim))
    End Function

    Private Shared Function IsClose(ByVal a As Double, ByVal b As Double, ByVal tolerance As Double) As Boolean
        Return Math.Abs(a - b) <= tolerance
    End Function

End Class
