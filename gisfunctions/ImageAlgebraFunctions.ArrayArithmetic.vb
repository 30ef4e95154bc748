' Does cell-by-cell arithmetic on raster images held as flat one-dimensional arrays, for Single
' and Short inputs with Single or Short output cells, against either a scalar or a second array
' laid out the same way. Each overload reallocates its ByRef output array to the bounds of the
' first input and fills it in one pass, so callers read results from that array. Division writes a
' caller-supplied missing value wherever the divisor is zero. ImageListFunctions reads a list of
' image files through MapIO and sums or averages them cell by cell, returning the first image's
' header. Paths that store into Short round to the nearest value, with ties to even, and raise
' OverflowException outside -32768..32767.
Option Explicit On 

Imports System.IO
Imports System.Math

Partial Public Class ImageAlgebraFunctions
    ''' <summary>
    ''' Adds two Single arrays cell by cell. The output takes its length from the first array, so
    ''' the second must have at least as many elements or indexing it throws.
    ''' </summary>
    Public Shared Function ImageAdd(ByRef afloatarray1() As Single, ByRef afloatarray2() As Single, ByRef aDataArray() As Single)
        ' ReDim gives the caller's variable a new zero-filled array with the input's upper bound,
        ' so whatever buffer was passed in is replaced, not reused.
        ReDim aDataArray(afloatarray1.GetUpperBound(0))
        Dim ncnt As Integer
        For ncnt = 0 To afloatarray1.GetUpperBound(0)
            aDataArray(ncnt) = afloatarray1(ncnt) + afloatarray2(ncnt)
        Next
    End Function
    ''' <summary>
    ''' The difference is computed in Double, because anumber is Double, and narrowed to Single when
    ''' stored.
    ''' </summary>
    Public Shared Function ImageSubtract(ByRef afloatarray() As Single, ByVal anumber As Double, ByRef aDataArray() As Single)
        ReDim aDataArray(afloatarray.GetUpperBound(0))
        Dim ncnt As Integer
        For ncnt = 0 To afloatarray.GetUpperBound(0)
            aDataArray(ncnt) = afloatarray(ncnt) - anumber
        Next
    End Function
    ''' <summary>
    ''' Subtracts the second array from the first, cell by cell, with the same length rule as the
    ''' other two-array overloads.
    ''' </summary>
    Public Shared Function ImageSubtract(ByRef afloatarray1() As Single, ByRef afloatarray2() As Single, ByRef aDataArray() As Single)
        ReDim aDataArray(afloatarray1.GetUpperBound(0))
        Dim ncnt As Integer
        For ncnt = 0 To afloatarray1.GetUpperBound(0)
            aDataArray(ncnt) = afloatarray1(ncnt) - afloatarray2(ncnt)
        Next
    End Function
    ''' <summary>
    ''' The scalar product is formed in Double and narrowed to Single on store.
    ''' </summary>
    Public Shared Function ImageMultiply(ByRef afloatarray() As Single, ByVal anumber As Double, ByRef aDataArray() As Single)
        ReDim aDataArray(afloatarray.GetUpperBound(0))
        Dim ncnt As Integer
        For ncnt = 0 To afloatarray.GetUpperBound(0)
            aDataArray(ncnt) = afloatarray(ncnt) * anumber
        Next
    End Function
    Public Shared Function ImageMultiply(ByRef afloatarray1() As Single, ByRef afloatarray2() As Single, ByRef aDataArray() As Single)
        ReDim aDataArray(afloatarray1.GetUpperBound(0))
        Dim ncnt As Integer
        For ncnt = 0 To afloatarray1.GetUpperBound(0)
            aDataArray(ncnt) = afloatarray1(ncnt) * afloatarray2(ncnt)
        Next
    End Function
    ''' <summary>
    ''' The zero test sits inside the loop but depends only on anumber, so a zero divisor fills
    ''' every output cell with missingvalue; for example, anumber = 0 and missingvalue = -9999 give
    ''' an output of all -9999.
    ''' </summary>
    Public Shared Function ImageDivide(ByRef afloatarray() As Single, ByVal anumber As Double, ByRef aDataArray() As Single, ByVal missingvalue As Single)
        ReDim aDataArray(afloatarray.GetUpperBound(0))
        Dim ncnt As Integer
        For ncnt = 0 To afloatarray.GetUpperBound(0)
            If anumber = 0 Then
                aDataArray(ncnt) = missingvalue
            Else
                aDataArray(ncnt) = afloatarray(ncnt) / anumber
            End If
        Next
    End Function
    ''' <summary>
    ''' Only cells whose divisor is exactly 0 get missingvalue, which is widened from Integer to
    ''' Single; for example, 6 over 0 gives missingvalue and 6 over 4 gives 1.5.
    ''' </summary>
    Public Shared Function ImageDivide(ByRef afloatarray1() As Single, ByRef afloatarray2() As Single, ByRef aDataArray() As Single, ByVal missingvalue As Integer)
        ReDim aDataArray(afloatarray1.GetUpperBound(0))
        Dim ncnt As Integer
        For ncnt = 0 To afloatarray1.GetUpperBound(0)
            If afloatarray2(ncnt) = 0 Then
                aDataArray(ncnt) = missingvalue
            Else
                aDataArray(ncnt) = afloatarray1(ncnt) / afloatarray2(ncnt)
            End If
        Next
    End Function
    ''' <summary>
    ''' Single input to Short output: CShort rounds the Double sum half-to-even, so 2.5 becomes 2
    ''' and 3.5 becomes 4, and a result outside the Short range raises OverflowException.
    ''' </summary>
    Public Shared Function ImageAdd(ByRef afloatarray() As Single, ByVal anumber As Double, ByRef aDataArray() As Short)
        ReDim aDataArray(afloatarray.GetUpperBound(0))
        Dim ncnt As Integer
        For ncnt = 0 To afloatarray.GetUpperBound(0)
            aDataArray(ncnt) = CShort(afloatarray(ncnt) + anumber)
        Next
    End Function
    ''' <summary>
    ''' The sum of two Singles is rounded to Short by CShort, with the same rounding and range rule
    ''' as the scalar overload.
    ''' </summary>
    Public Shared Function ImageAdd(ByRef afloatarray1() As Single, ByRef afloatarray2() As Single, ByRef aDataArray() As Short)
        ReDim aDataArray(afloatarray1.GetUpperBound(0))
        Dim ncnt As Integer
        For ncnt = 0 To afloatarray1.GetUpperBound(0)
            aDataArray(ncnt) = CShort(afloatarray1(ncnt) + afloatarray2(ncnt))
        Next
    End Function
    ''' <summary>
    ''' Subtracts a Double scalar and rounds the result to Short; for example, 10.5 - 0 gives 10.
    ''' </summary>
    Public Shared Function ImageSubtract(ByRef afloatarray() As Single, ByVal anumber As Double, ByRef aDataArray() As Short)
        ReDim aDataArray(afloatarray.GetUpperBound(0))
        Dim ncnt As Integer
        For ncnt = 0 To afloatarray.GetUpperBound(0)
            aDataArray(ncnt) = CShort(afloatarray(ncnt) - anumber)
        Next
    End Function
    Public Shared Function ImageSubtract(ByRef afloatarray1() As Single, ByRef afloatarray2() As Single, ByRef aDataArray() As Short)
        ReDim aDataArray(afloatarray1.GetUpperBound(0))
        Dim ncnt As Integer
        For ncnt = 0 To afloatarray1.GetUpperBound(0)
            aDataArray(ncnt) = CShort(afloatarray1(ncnt) - afloatarray2(ncnt))
        Next
    End Function
    ''' <summary>
    ''' The product is rounded to Short, so 1.5 * 3 = 4.5 is stored as 4.
    ''' </summary>
    Public Shared Function ImageMultiply(ByRef afloatarray() As Single, ByVal anumber As Double, ByRef aDataArray() As Short)
        ReDim aDataArray(afloatarray.GetUpperBound(0))
        Dim ncnt As Integer
        For ncnt = 0 To afloatarray.GetUpperBound(0)
            aDataArray(ncnt) = CShort(afloatarray(ncnt) * anumber)
        Next
    End Function
    Public Shared Function ImageMultiply(ByRef afloatarray1() As Single, ByRef afloatarray2() As Single, ByRef aDataArray() As Short)
        ReDim aDataArray(afloatarray1.GetUpperBound(0))
        Dim ncnt As Integer
        For ncnt = 0 To afloatarray1.GetUpperBound(0)
            aDataArray(ncnt) = CShort(afloatarray1(ncnt) * afloatarray2(ncnt))
        Next
    End Function
    ''' <summary>
    ''' A zero divisor fills every cell with missingvalue. Otherwise each quotient is rounded, so 7
    ''' / 2 = 3.5 is stored as 4.
    ''' </summary>
    Public Shared Function ImageDivide(ByRef afloatarray() As Single, ByVal anumber As Double, ByRef aDataArray() As Short, ByVal missingvalue As Short)
        ReDim aDataArray(afloatarray.GetUpperBound(0))
        Dim ncnt As Integer
        For ncnt = 0 To afloatarray.GetUpperBound(0)
            If anumber = 0 Then
                aDataArray(ncnt) = missingvalue
            Else
                aDataArray(ncnt) = CShort(afloatarray(ncnt) / anumber)
            End If
        Next
    End Function
    ''' <summary>
    ''' Cells whose divisor is zero take missingvalue; the other quotients are rounded to Short as
    ''' in the scalar case.
    ''' </summary>
    Public Shared Function ImageDivide(ByRef afloatarray1() As Single, ByRef afloatarray2() As Single, ByRef aDataArray() As Short, ByVal missingvalue As Short)
        ReDim aDataArray(afloatarray1.GetUpperBound(0))
        Dim ncnt As Integer
        For ncnt = 0 To afloatarray1.GetUpperBound(0)
            If afloatarray2(ncnt) = 0 Then
                aDataArray(ncnt) = missingvalue
            Else
                aDataArray(ncnt) = CShort(afloatarray1(ncnt) / afloatarray2(ncnt))
            End If
        Next
    End Function
    ''' <summary>
    ''' Short plus Double is evaluated in Double, so only the final CShort can overflow; for
    ''' example, 100 + 0.5 = 100.5 is stored as 100.
    ''' </summary>
    Public Shared Function ImageAdd(ByRef afloatarray() As Short, ByVal anumber As Double, ByRef aDataArray() As Short)
        ReDim aDataArray(afloatarray.GetUpperBound(0))
        Dim ncnt As Integer
        For ncnt = 0 To afloatarray.GetUpperBound(0)
            aDataArray(ncnt) = CShort(afloatarray(ncnt) + anumber)
        Next
    End Function
    ''' <summary>
    ''' Two Shorts are added in Short arithmetic, so a sum such as 30000 + 30000 raises
    ''' OverflowException before CShort is reached.
    ''' </summary>
    Public Shared Function ImageAdd(ByRef afloatarray1() As Short, ByRef afloatarray2() As Short, ByRef aDataArray() As Short)
        ReDim aDataArray(afloatarray1.GetUpperBound(0))
        Dim ncnt As Integer
        For ncnt = 0 To afloatarray1.GetUpperBound(0)
            aDataArray(ncnt) = CShort(afloatarray1(ncnt) + afloatarray2(ncnt))
        Next
    End Function
    ''' <summary>
    ''' The difference is formed in Double and then rounded to Short.
    ''' </summary>
    Public Shared Function ImageSubtract(ByRef afloatarray() As Short, ByVal anumber As Double, ByRef aDataArray() As Short)
        ReDim aDataArray(afloatarray.GetUpperBound(0))
        Dim ncnt As Integer
        For ncnt = 0 To afloatarray.GetUpperBound(0)
            aDataArray(ncnt) = CShort(afloatarray(ncnt) - anumber)
        Next
    End Function
    ''' <summary>
    ''' The subtraction runs in Short arithmetic, so -30000 - 30000 overflows during the operation
    ''' itself.
    ''' </summary>
    Public Shared Function ImageSubtract(ByRef afloatarray1() As Short, ByRef afloatarray2() As Short, ByRef aDataArray() As Short)
        ReDim aDataArray(afloatarray1.GetUpperBound(0))
        Dim ncnt As Integer
        For ncnt = 0 To afloatarray1.GetUpperBound(0)
            aDataArray(ncnt) = CShort(afloatarray1(ncnt) - afloatarray2(ncnt))
        Next
    End Function
    ''' <summary>
    ''' Short times Double is evaluated in Double and then rounded to Short; for example, 3 * 0.5 =
    ''' 1.5 is stored as 2.
    ''' </summary>
    Public Shared Function ImageMultiply(ByRef afloatarray() As Short, ByVal anumber As Double, ByRef aDataArray() As Short)
        ReDim aDataArray(afloatarray.GetUpperBound(0))
        Dim ncnt As Integer
        For ncnt = 0 To afloatarray.GetUpperBound(0)
            aDataArray(ncnt) = CShort(afloatarray(ncnt) * anumber)
        Next
    End Function
    ''' <summary>
    ''' The product of two Shorts is also computed in Short, so 200 * 200 = 40000 overflows.
    ''' </summary>
    Public Shared Function ImageMultiply(ByRef afloatarray1() As Short, ByRef afloatarray2() As Short, ByRef aDataArray() As Short)
        ReDim aDataArray(afloatarray1.GetUpperBound(0))
        Dim ncnt As Integer
        For ncnt = 0 To afloatarray1.GetUpperBound(0)
            aDataArray(ncnt) = CShort(afloatarray1(ncnt) * afloatarray2(ncnt))
        Next
    End Function
    ''' <summary>
    ''' missingvalue arrives as Integer and goes through CShort, so it must lie in the Short range
    ''' when anumber is 0.
    ''' </summary>
    Public Shared Function ImageDivide(ByRef afloatarray() As Short, ByVal anumber As Double, ByRef aDataArray() As Short, ByVal missingvalue As Integer)
        ReDim aDataArray(afloatarray.GetUpperBound(0))
        Dim ncnt As Integer
        For ncnt = 0 To afloatarray.GetUpperBound(0)
            If anumber = 0 Then
                aDataArray(ncnt) = CShort(missingvalue)
            Else
                aDataArray(ncnt) = CShort(afloatarray(ncnt) / anumber)
            End If
        Next
    End Function
    ''' <summary>
    ''' The / operator on two Shorts yields a Double, which CShort rounds: 7 / 2 = 3.5 becomes 4,
    ''' and 5 / 2 = 2.5 becomes 2. A zero divisor cell takes missingvalue, converted by CShort.
    ''' </summary>
    Public Shared Function ImageDivide(ByRef afloatarray1() As Short, ByRef afloatarray2() As Short, ByRef aDataArray() As Short, ByVal missingvalue As Integer)
        ReDim aDataArray(afloatarray1.GetUpperBound(0))
        Dim ncnt As Integer
        For ncnt = 0 To afloatarray1.GetUpperBound(0)
            If afloatarray2(ncnt) = 0 Then
                aDataArray(ncnt) = CShort(missingvalue)
            Else
                aDataArray(ncnt) = CShort(afloatarray1(ncnt) / afloatarray2(ncnt))
            End If
        Next
    End Function
    ''' <summary>
    ''' Short input to Single output: the sum is computed in Double and narrowed to Single, so no
    ''' Short overflow can occur.
    ''' </summary>
    Public Shared Function ImageAdd(ByRef afloatarray() As Short, ByVal anumber As Double, ByRef aDataArray() As Single)
        ReDim aDataArray(afloatarray.GetUpperBound(0))
        Dim ncnt As Integer
        For ncnt = 0 To afloatarray.GetUpperBound(0)
            aDataArray(ncnt) = afloatarray(ncnt) + anumber
        Next
    End Function
    ''' <summary>
    ''' CSng on the first operand makes the addition run in Single rather than Short, so 30000 +
    ''' 30000 is stored as 60000 instead of overflowing.
    ''' </summary>
    Public Shared Function ImageAdd(ByRef afloatarray1() As Short, ByRef afloatarray2() As Short, ByRef aDataArray() As Single)
        ReDim aDataArray(afloatarray1.GetUpperBound(0))
        Dim ncnt As Integer
        For ncnt = 0 To afloatarray1.GetUpperBound(0)
            aDataArray(ncnt) = CSng(afloatarray1(ncnt)) + afloatarray2(ncnt)
        Next
    End Function
    ''' <summary>
    ''' The scalar difference is computed in Double and narrowed to Single.
    ''' </summary>
    Public Shared Function ImageSubtract(ByRef afloatarray() As Short, ByVal anumber As Double, ByRef aDataArray() As Single)
        ReDim aDataArray(afloatarray.GetUpperBound(0))
        Dim ncnt As Integer
        For ncnt = 0 To afloatarray.GetUpperBound(0)
            aDataArray(ncnt) = afloatarray(ncnt) - anumber
        Next
    End Function
    ''' <summary>
    ''' CSng moves the subtraction out of Short arithmetic, so -30000 - 30000 gives -60000.
    ''' </summary>
    Public Shared Function ImageSubtract(ByRef afloatarray1() As Short, ByRef afloatarray2() As Short, ByRef aDataArray() As Single)
        ReDim aDataArray(afloatarray1.GetUpperBound(0))
        Dim ncnt As Integer
        For ncnt = 0 To afloatarray1.GetUpperBound(0)
            aDataArray(ncnt) = CSng(afloatarray1(ncnt)) - afloatarray2(ncnt)
        Next
    End Function
    ''' <summary>
    ''' The scalar product is computed in Double and stored as Single.
    ''' </summary>
    Public Shared Function ImageMultiply(ByRef afloatarray() As Short, ByVal anumber As Double, ByRef aDataArray() As Single)
        ReDim aDataArray(afloatarray.GetUpperBound(0))
        Dim ncnt As Integer
        For ncnt = 0 To afloatarray.GetUpperBound(0)
            aDataArray(ncnt) = afloatarray(ncnt) * anumber
        Next
    End Function
    ''' <summary>
    ''' CDbl makes the product run in Double, so 300 * 300 = 90000 fits, then it is narrowed to
    ''' Single.
    ''' </summary>
    Public Shared Function ImageMultiply(ByRef afloatarray1() As Short, ByRef afloatarray2() As Short, ByRef aDataArray() As Single)
        ReDim aDataArray(afloatarray1.GetUpperBound(0))
        Dim ncnt As Integer
        For ncnt = 0 To afloatarray1.GetUpperBound(0)
            aDataArray(ncnt) = CDbl(afloatarray1(ncnt)) * afloatarray2(ncnt)
        Next
    End Function
    ''' <summary>
    ''' A zero divisor fills every cell with missingvalue narrowed by CSng; otherwise each Double
    ''' quotient is narrowed the same way.
    ''' </summary>
    Public Shared Function ImageDivide(ByRef afloatarray() As Short, ByVal anumber As Double, ByRef aDataArray() As Single, ByVal missingvalue As Double)
        ReDim aDataArray(afloatarray.GetUpperBound(0))
        Dim ncnt As Integer
        For ncnt = 0 To afloatarray.GetUpperBound(0)
            If anumber = 0 Then
                aDataArray(ncnt) = CSng(missingvalue)
            Else
                aDataArray(ncnt) = CSng(afloatarray(ncnt) / anumber)
            End If
        Next
    End Function
    ''' <summary>
    ''' Zero-divisor cells take missingvalue widened from Short to Single; other cells keep the
    ''' fractional quotient, so 7 / 2 gives 3.5.
    ''' </summary>
    Public Shared Function ImageDivide(ByRef afloatarray1() As Short, ByRef afloatarray2() As Short, ByRef aDataArray() As Single, ByVal missingvalue As Short)
        ReDim aDataArray(afloatarray1.GetUpperBound(0))
        Dim ncnt As Integer
        For ncnt = 0 To afloatarray1.GetUpperBound(0)
            If afloatarray2(ncnt) = 0 Then
                aDataArray(ncnt) = missingvalue
            Else
                aDataArray(ncnt) = CSng(afloatarray1(ncnt) / afloatarray2(ncnt))
            End If
        Next
    End Function
    ''' <summary>
    ''' Combines the listed image files cell by cell into a Single grid. It returns True once at
    ''' least one listed file exists, with outimage and abilhdr filled. If none exist, it returns
    ''' False and leaves both untouched.
    ''' </summary>
    Public Shared Function ImageListFunctions(ByVal imagenamelist() As String, ByVal listoperation As String, ByRef outimage() As Single, ByRef abilhdr As gisTypes.BilHeader) As Boolean
        Dim acvs() As String
        Dim abilhdrs() As gisTypes.BilHeader
        Dim newbilhdr As gisTypes.BilHeader
        Dim cnt As Integer
        Dim ncnt As Integer
        ' c counts the files found. abilhdrs and acvs use indices 1 to c, and slot 0 is never
        ' filled.
        Dim c As Integer = 0
        For cnt = 0 To imagenamelist.GetUpperBound(0)
            If imagenamelist(cnt) <> "" Then
                ' Empty names and paths that do not exist are skipped without error. For example,
                ' a list of three names whose second file is absent gives c = 2, with the first
                ' and third names at indices 1 and 2.
                If File.Exists(imagenamelist(cnt)) Then
                    c = c + 1
                    ' ReDim Preserve grows both arrays by one slot per file found, keeping the
                    ' headers and paths already stored.
                    ReDim Preserve abilhdrs(0 To c)
                    ReDim Preserve acvs(0 To c)
                    abilhdrs(c) = MapIO.ReadBilOrFloat_Headerfile(imagenamelist(cnt))
                    acvs(c) = imagenamelist(cnt)
                End If
            End If
        Next
        If c > 0 Then
            newbilhdr = abilhdrs(1)
            ' The output grid size comes only from the first file found. No other header is
            ' compared here, so every other image must hold at least ncols * nrows cells.
            ReDim outimage(abilhdrs(1).ncols * abilhdrs(1).nrows - 1)
            Dim afla(0 To c) As floatarrays
            ReDim afla(0 To c)
            ' Each image is read into its own Single array, so all inputs are held in memory at
            ' once.
            For cnt = 1 To c
                MapIO.ReadAnyBilImageTo1D_FloatArray(acvs(cnt), afla(cnt).arr)
            Next
            ' The operation name is matched case-insensitively, so "Sum" and "SUM" both select the
            ' sum branch.
            Select Case listoperation.ToLower
                Case "sum"
                    For ncnt = 0 To outimage.GetUpperBound(0)
                        For cnt = 1 To c
                            If ncnt = 30000 Then
                                ncnt = ncnt
                            End If
                            ' outimage starts zero-filled from its ReDim, so adding every image's
                            ' cell produces the plain total.
                            outimage(ncnt) += afla(cnt).arr(ncnt)
                        Next
                    Next
                Case "average"
                    For ncnt = 0 To outimage.GetUpperBound(0)
                        For cnt = 1 To c
                            outimage(ncnt) += afla(cnt).arr(ncnt)
                        Next
                    Next
                    For ncnt = 0 To outimage.GetUpperBound(0)
                        ' The divisor is c, the number of files found, not the length of the list;
                        ' three names with one missing file divide by 2.
                        outimage(ncnt) = outimage(ncnt) / c
                    Next
                Case "range"
                Case "minimum"
                Case "maximum"
                Case "median"
                Case "minority"
                Case "majority"
                Case "variety"
            End Select
            ' The returned header is a copy of the first image's header, with only nbits
            ' overwritten.
            abilhdr = abilhdrs(1)
            abilhdr.nbits = 33
            ImageListFunctions = True
        End If
    End Function
    ''' <summary>
    ''' Short-output variant. It also requires every file found to match the first one's origin,
    ''' cell size, column count and row count. If any differs, it returns False and neither outimage
    ''' nor abilhdr is changed.
    ''' </summary>
    Public Shared Function ImageListFunctions(ByVal imagenamelist() As String, ByVal listoperation As String, ByRef outimage() As Short, ByRef abilhdr As gisTypes.BilHeader) As Boolean
        Dim acvs() As String
        Dim abilhdrs() As gisTypes.BilHeader
        Dim newbilhdr As gisTypes.BilHeader
        Dim cnt As Integer
        Dim ncnt As Integer
        Dim c As Integer = 0
        For cnt = 0 To imagenamelist.GetUpperBound(0)
            If imagenamelist(cnt) <> "" Then
                If File.Exists(imagenamelist(cnt)) Then
                    c = c + 1
                    ReDim Preserve abilhdrs(0 To c)
                    ReDim Preserve acvs(0 To c)
                    abilhdrs(c) = MapIO.ReadBilOrFloat_Headerfile(imagenamelist(cnt))
                    acvs(c) = imagenamelist(cnt)
                End If
            End If
        Next
        If c > 0 Then
            newbilhdr = abilhdrs(1)
            Dim allequal As Boolean = True
            Dim equal As Boolean
            ' The loop starts at 1, so the first header is compared with itself and always
            ' matches.
            For cnt = 1 To c
                equal = False
                If acvs(cnt) <> "" Then
                    ' The values are compared for exact equality, so an origin that differs only
                    ' by rounding still counts as a different grid.
                    If newbilhdr.ulxmap = abilhdrs(cnt).ulxmap _
                        AndAlso newbilhdr.ulymap = abilhdrs(cnt).ulymap _
                        AndAlso newbilhdr.xdim = abilhdrs(cnt).xdim _
                        AndAlso newbilhdr.ydim = abilhdrs(cnt).ydim _
                        AndAlso newbilhdr.ncols = abilhdrs(cnt).ncols _
                        AndAlso newbilhdr.nrows = abilhdrs(cnt).nrows Then
                        equal = True
                    End If
                End If
                ' One mismatch clears allequal for good; for example, a single image with one
                ' extra column stops the whole operation.
                If Not equal Then allequal = False
            Next
            ' Output allocation and file reading happen only on this path, so a mismatch costs
            ' only the header reads.
            If allequal Then
                'all same size
                ReDim outimage(abilhdrs(1).ncols * abilhdrs(1).nrows - 1)
                ' Per-cell Double accumulators keep the running totals unrounded and free of the
                ' Short range until the final store.
                Dim cellsums(outimage.GetUpperBound(0)) As Double
                Dim afla(0 To c) As floatarrays
                ReDim afla(0 To c)
                For cnt = 1 To c
                    MapIO.ReadAnyBilImageTo1D_FloatArray(acvs(cnt), afla(cnt).arr)
                Next
                Select Case listoperation.ToLower
                    Case "sum"
                        For ncnt = 0 To outimage.GetUpperBound(0)
                            For cnt = 1 To c
                                If ncnt = 30000 Then
                                    ncnt = ncnt
                                End If
                                ' The sum is kept in Double and rounded to Short once, so
                                ' 0.5 + 0.5 gives 1. The total must stay within -32768..32767.
                                cellsums(ncnt) += afla(cnt).arr(ncnt)
                            Next
                            outimage(ncnt) = cellsums(ncnt)
                        Next
                    Case "average"
                        For ncnt = 0 To outimage.GetUpperBound(0)
                            For cnt = 1 To c
                                cellsums(ncnt) += afla(cnt).arr(ncnt)
                            Next
                        Next
                        For ncnt = 0 To outimage.GetUpperBound(0)
                            ' The division is done in Double and rounded half-to-even on
                            ' store. For example, a sum of 5 over c = 2 gives 2.5, which is
                            ' stored as 2.
                            outimage(ncnt) = cellsums(ncnt) / c
                        Next
                    Case "range"
                    Case "minimum"
                    Case "maximum"
                    Case "median"
                    Case "minority"
                    Case "majority"
                    Case "variety"
                End Select
                ' The returned header is a copy of the first image's header, with only nbits
                ' changed.
                abilhdr = abilhdrs(1)
                ' nbits is set to 16, the width of the Short cells written to outimage.
                abilhdr.nbits = 16
                ' True is set only when the grids match; on every other path the function returns
                ' False.
                ImageListFunctions = True
            End If
        End If
    End Function
End Class
