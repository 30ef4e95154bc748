Partial Public Class ImageAlgebraFunctions

  ''' <summary>
  ''' ReDim replaces aDataArray with a new array the length of afloatarray, so the parameter must
  ''' stay ByRef for the caller to get the result. A cell in MissingValueFrom..MissingValueTo,
  ''' inclusive, is written as MissingValueFrom, the lower bound, so a later call with the same
  ''' range still sees it as missing.
  ''' </summary>
  Public Shared Function ImageSubtract(ByRef afloatarray() As Single, ByVal anumber As Double, ByRef aDataArray() As Int16, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)

    'This function will take a 1 D array as input and store the result of subtraction of the 
    ' given number in aDataArray.  (MissingValue * DATA) = MissingValue


    ReDim aDataArray(Microsoft.VisualBasic.UBound(afloatarray))
    Dim l As Integer
    For l = 0 To Microsoft.VisualBasic.UBound(afloatarray)
      If (afloatarray(l) >= MissingValueFrom And afloatarray(l) <= MissingValueTo) Then
        aDataArray(l) = MissingValueFrom
      Else
        ' Math.Round rounds halves to even before the value is stored as Int16: 7.5 - 2 = 5.5
        ' gives 6, and 6.5 - 2 = 4.5 gives 4.
        aDataArray(l) = Math.Round(afloatarray(l) - anumber)
      End If
    Next
  End Function

  ''' <summary>
  ''' The output length follows afloatarray1, so afloatarray2 must be at least as long. A cell
  ''' missing in either input is missing in the output.
  ''' </summary>
  Public Shared Function ImageSubtract(ByRef afloatarray1() As Single, ByRef afloatarray2() As Single, ByRef aDataArray() As Int16, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)

    'This function will take two 1D arrays as input and store the result in aDataArray as image1 - image2.
    ' (MissingValue * DATA) = MissingValue
    ReDim aDataArray(Microsoft.VisualBasic.UBound(afloatarray1))
    Dim l As Integer
    For l = 0 To Microsoft.VisualBasic.UBound(afloatarray1)
      If (afloatarray1(l) >= MissingValueFrom And afloatarray1(l) <= MissingValueTo) Or (afloatarray2(l) >= MissingValueFrom And afloatarray2(l) <= MissingValueTo) Then
        aDataArray(l) = MissingValueFrom
      Else
        aDataArray(l) = Math.Round(afloatarray1(l) - afloatarray2(l))
      End If
    Next
  End Function

  Public Shared Function ImageMultiply(ByRef afloatarray() As Single, ByVal anumber As Double, ByRef aDataArray() As Int16, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)

    'This function will take a 1 D array as input and store the result of multiplication of the 
    ' given number in aDataArray.  (MissingValue * DATA) = MissingValue


    ReDim aDataArray(Microsoft.VisualBasic.UBound(afloatarray))
    Dim l As Integer
    For l = 0 To Microsoft.VisualBasic.UBound(afloatarray)
      If (afloatarray(l) >= MissingValueFrom And afloatarray(l) <= MissingValueTo) Then
        aDataArray(l) = MissingValueFrom
      Else
        aDataArray(l) = Math.Round(afloatarray(l) * anumber)
      End If
    Next
  End Function

  ''' <summary>
  ''' This takes two Single images and stores the rounded product as Int16. A cell missing in
  ''' either input gets MissingValueFrom.
  ''' </summary>
  Public Shared Function ImageMultiply(ByRef afloatarray1() As Single, ByRef afloatarray2() As Single, ByRef aDataArray() As Int16, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)

    'This function will take two 1D arrays as input and store the result in aDataArray as image1 * image2.
    ' (MissingValue * DATA) = MissingValue


    ReDim aDataArray(Microsoft.VisualBasic.UBound(afloatarray1))
    Dim l As Integer
    For l = 0 To Microsoft.VisualBasic.UBound(afloatarray1)
      If (afloatarray1(l) >= MissingValueFrom And afloatarray1(l) <= MissingValueTo) Or (afloatarray2(l) >= MissingValueFrom And afloatarray2(l) <= MissingValueTo) Then
        aDataArray(l) = MissingValueFrom
      Else
        aDataArray(l) = Math.Round(afloatarray1(l) * afloatarray2(l))
      End If
    Next
  End Function

  Public Shared Function ImageDivide(ByRef afloatarray() As Single, ByVal anumber As Double, ByRef aDataArray() As Int16, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)

    'This function will take a 1 D array as input and store the result of division of the 
    ' given number into aDataArray.  (MissingValue / DATA) = MissingValue


    ReDim aDataArray(Microsoft.VisualBasic.UBound(afloatarray))
    Dim l As Integer
    For l = 0 To Microsoft.VisualBasic.UBound(afloatarray)
      If (afloatarray(l) >= MissingValueFrom And afloatarray(l) <= MissingValueTo) Or (anumber = 0) Then
        aDataArray(l) = MissingValueFrom
      Else
        aDataArray(l) = Math.Round(afloatarray(l) / anumber)
      End If
    Next
  End Function

  Public Shared Function ImageDivide(ByRef afloatarray1() As Single, ByRef afloatarray2() As Single, ByRef aDataArray() As Int16, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)

    'This function will take two 1D arrays as input and store the result in aDataArray as image1 / image2.
    ' (MissingValue * DATA) = MissingValue
    ReDim aDataArray(Microsoft.VisualBasic.UBound(afloatarray1))
    Dim l As Integer
    For l = 0 To Microsoft.VisualBasic.UBound(afloatarray1)
      If (afloatarray1(l) >= MissingValueFrom And afloatarray1(l) <= MissingValueTo) Or (afloatarray2(l) >= MissingValueFrom And afloatarray2(l) <= MissingValueTo) Or (afloatarray2(l) = 0) Then
        aDataArray(l) = MissingValueFrom
      Else
        aDataArray(l) = Math.Round(afloatarray1(l) / afloatarray2(l))
      End If
    Next
  End Function

  Public Shared Function ImageAdd(ByRef afloatarray() As Int16, ByVal anumber As Double, ByRef aDataArray() As Int16, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)

    'This function will take a 1 D array as input and store the result of addition of the 
    ' given number in aDataArray.  (MissingValue + DATA) = MissingValue


    ReDim aDataArray(Microsoft.VisualBasic.UBound(afloatarray))
    Dim l As Integer
    For l = 0 To Microsoft.VisualBasic.UBound(afloatarray)
      If (afloatarray(l) >= MissingValueFrom And afloatarray(l) <= MissingValueTo) Then
        aDataArray(l) = MissingValueFrom
      Else
        aDataArray(l) = Math.Round(afloatarray(l) + anumber)
      End If
    Next
  End Function

  Public Shared Function ImageAdd(ByRef afloatarray1() As Int16, ByRef afloatarray2() As Int16, ByRef aDataArray() As Int16, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)

    'This function will take two 1D arrays as input and store that result in aDataArray as image1 + image2.
    '(MissingValue + DATA) = MissingValue

    ReDim aDataArray(Microsoft.VisualBasic.UBound(afloatarray1))
    Dim l As Integer
    For l = 0 To Microsoft.VisualBasic.UBound(afloatarray1)
      If (afloatarray1(l) >= MissingValueFrom And afloatarray1(l) <= MissingValueTo) Or (afloatarray2(l) >= MissingValueFrom And afloatarray2(l) <= MissingValueTo) Then
        aDataArray(l) = MissingValueFrom
      Else
        ' The sum of two Int16 values is already a whole number, so no rounding is needed here.
        aDataArray(l) = afloatarray1(l) + afloatarray2(l)
      End If
    Next
  End Function

  Public Shared Function ImageSubtract(ByRef afloatarray() As Int16, ByVal anumber As Double, ByRef aDataArray() As Int16, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)

    'This function will take a 1 D array as input and store the result of Subtraction of the 
    ' given number in aDataArray.  (MissingValue - DATA) = MissingValue


    ReDim aDataArray(Microsoft.VisualBasic.UBound(afloatarray))
    Dim l As Integer
    For l = 0 To Microsoft.VisualBasic.UBound(afloatarray)
      ' Int16 cells are widened to Integer for the range test, so bounds outside the Int16 range
      ' still compare correctly.
      If (afloatarray(l) >= MissingValueFrom And afloatarray(l) <= MissingValueTo) Then
        aDataArray(l) = MissingValueFrom
      Else
        aDataArray(l) = Math.Round(afloatarray(l) - anumber)
      End If
    Next
  End Function

  Public Shared Function ImageSubtract(ByRef afloatarray1() As Int16, ByRef afloatarray2() As Int16, ByRef aDataArray() As Int16, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)

    'This function will take two 1D arrays as input and store that result in aDataArray as image1 - image2.
    '(MissingValue - DATA) = MissingValue

    ReDim aDataArray(Microsoft.VisualBasic.UBound(afloatarray1))
    Dim l As Integer
    For l = 0 To Microsoft.VisualBasic.UBound(afloatarray1)
      If (afloatarray1(l) >= MissingValueFrom And afloatarray1(l) <= MissingValueTo) Or (afloatarray2(l) >= MissingValueFrom And afloatarray2(l) <= MissingValueTo) Then
        aDataArray(l) = MissingValueFrom
      Else
        ' Both operands are whole numbers, so the difference is stored without rounding.
        aDataArray(l) = afloatarray1(l) - afloatarray2(l)
      End If
    Next
  End Function

  Public Shared Function ImageMultiply(ByRef afloatarray() As Int16, ByVal anumber As Double, ByRef aDataArray() As Int16, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)

    'This function will take a 1 D array as input and store the result of multiplication of the 
    ' given number in aDataArray.  (MissingValue * DATA) = MissingValue


    ReDim aDataArray(Microsoft.VisualBasic.UBound(afloatarray))
    Dim l As Integer
    For l = 0 To Microsoft.VisualBasic.UBound(afloatarray)
      If (afloatarray(l) >= MissingValueFrom And afloatarray(l) <= MissingValueTo) Then
        aDataArray(l) = MissingValueFrom
      Else
        aDataArray(l) = Math.Round(afloatarray(l) * anumber)
      End If
    Next
  End Function

  Public Shared Function ImageMultiply(ByRef afloatarray1() As Int16, ByRef afloatarray2() As Int16, ByRef aDataArray() As Int16, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)

    'This function will take two 1D arrays as input and store the result in aDataArray as image1 * image2.
    ' (MissingValue * DATA) = MissingValue


    ReDim aDataArray(Microsoft.VisualBasic.UBound(afloatarray1))
    Dim l As Integer
    For l = 0 To Microsoft.VisualBasic.UBound(afloatarray1)
      If (afloatarray1(l) >= MissingValueFrom And afloatarray1(l) <= MissingValueTo) Or (afloatarray2(l) >= MissingValueFrom And afloatarray2(l) <= MissingValueTo) Then
        aDataArray(l) = MissingValueFrom
      Else
        ' Int16 times Int16 is computed as Int16, with no rounding step.
        aDataArray(l) = afloatarray1(l) * afloatarray2(l)
      End If
    Next
  End Function

  Public Shared Function ImageDivide(ByRef afloatarray() As Int16, ByVal anumber As Double, ByRef aDataArray() As Int16, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)

    'This function will take a 1 D array as input and store the result of Division of the 
    ' given number in aDataArray.  (MissingValue / DATA) = MissingValue

    ReDim aDataArray(Microsoft.VisualBasic.UBound(afloatarray))
    Dim l As Integer
    For l = 0 To Microsoft.VisualBasic.UBound(afloatarray)
      ' When the divisor is zero, every cell becomes MissingValueFrom, whether or not the input
      ' cell was missing.
      If (afloatarray(l) >= MissingValueFrom And afloatarray(l) <= MissingValueTo) Or (anumber = 0) Then
        aDataArray(l) = MissingValueFrom
      Else
        aDataArray(l) = Math.Round(afloatarray(l) / anumber)
      End If
    Next
  End Function

  Public Shared Function ImageDivide(ByRef afloatarray1() As Int16, ByRef afloatarray2() As Int16, ByRef aDataArray() As Int16, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)

    'This function will take two 1D arrays as input and store the result in aDataArray as image1 / image2.
    ' (MissingValue / DATA) = MissingValue


    ReDim aDataArray(Microsoft.VisualBasic.UBound(afloatarray1))
    Dim l As Integer
    For l = 0 To Microsoft.VisualBasic.UBound(afloatarray1)
      ' A zero divisor is treated like a missing cell, so that cell gets MissingValueFrom
      ' instead of a quotient.
      If (afloatarray1(l) >= MissingValueFrom And afloatarray1(l) <= MissingValueTo) Or (afloatarray2(l) >= MissingValueFrom And afloatarray2(l) <= MissingValueTo) Or (afloatarray2(l) = 0) Then
        aDataArray(l) = MissingValueFrom
      Else
        ' VB's "/" on two Int16 values yields a Double, so the quotient keeps its fraction until
        ' Math.Round, which rounds halves to even: 7 / 2 = 3.5 gives 4, and 5 / 2 = 2.5 gives 2.
        aDataArray(l) = Math.Round(afloatarray1(l) / afloatarray2(l))
      End If
    Next
  End Function

  ''' <summary>
  ''' This variant reads Int16 cells and writes Single results, so nothing is rounded. Missing
  ''' cells are still written as MissingValueFrom.
  ''' </summary>
  Public Shared Function ImageAdd(ByRef afloatarray() As Int16, ByVal anumber As Double, ByRef aDataArray() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)

    'This function will take a 1 D array as input and store the result of addition of the 
    ' given number in aDataArray.  (MissingValue + DATA) = MissingValue


    ReDim aDataArray(Microsoft.VisualBasic.UBound(afloatarray))
    Dim l As Integer
    For l = 0 To Microsoft.VisualBasic.UBound(afloatarray)
      If (afloatarray(l) >= MissingValueFrom And afloatarray(l) <= MissingValueTo) Then
        aDataArray(l) = MissingValueFrom
      Else
        ' The output is Single, so the sum keeps its fraction without rounding: 12 + 0.25 gives
        ' 12.25.
        aDataArray(l) = afloatarray(l) + anumber
      End If
    Next
  End Function

  Public Shared Function ImageAdd(ByRef afloatarray1() As Int16, ByRef afloatarray2() As Int16, ByRef aDataArray() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)

    'This function will take two 1D arrays as input and store that result in aDataArray as image1 + image2.
    '(MissingValue + DATA) = MissingValue

    ReDim aDataArray(Microsoft.VisualBasic.UBound(afloatarray1))
    Dim l As Integer
    For l = 0 To Microsoft.VisualBasic.UBound(afloatarray1)
      If (afloatarray1(l) >= MissingValueFrom And afloatarray1(l) <= MissingValueTo) Or (afloatarray2(l) >= MissingValueFrom And afloatarray2(l) <= MissingValueTo) Then
        aDataArray(l) = MissingValueFrom
      Else
        aDataArray(l) = afloatarray1(l) + afloatarray2(l)
      End If
    Next
  End Function

  Public Shared Function ImageSubtract(ByRef afloatarray() As Int16, ByVal anumber As Double, ByRef aDataArray() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)

    'This function will take a 1 D array as input and store the result of Subtraction of the 
    ' given number in aDataArray.  (MissingValue - DATA) = MissingValue


    ReDim aDataArray(Microsoft.VisualBasic.UBound(afloatarray))
    Dim l As Integer
    For l = 0 To Microsoft.VisualBasic.UBound(afloatarray)
      If (afloatarray(l) >= MissingValueFrom And afloatarray(l) <= MissingValueTo) Then
        aDataArray(l) = MissingValueFrom
      Else
        aDataArray(l) = afloatarray(l) - anumber
      End If
    Next
  End Function

  Public Shared Function ImageSubtract(ByRef afloatarray1() As Int16, ByRef afloatarray2() As Int16, ByRef aDataArray() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)

    'This function will take two 1D arrays as input and store that result in aDataArray as image1 - image2.
    '(MissingValue - DATA) = MissingValue

    ReDim aDataArray(Microsoft.VisualBasic.UBound(afloatarray1))
    Dim l As Integer
    For l = 0 To Microsoft.VisualBasic.UBound(afloatarray1)
      If (afloatarray1(l) >= MissingValueFrom And afloatarray1(l) <= MissingValueTo) Or (afloatarray2(l) >= MissingValueFrom And afloatarray2(l) <= MissingValueTo) Then
        aDataArray(l) = MissingValueFrom
      Else
        aDataArray(l) = afloatarray1(l) - afloatarray2(l)
      End If
    Next
  End Function

  Public Shared Function ImageMultiply(ByRef afloatarray() As Int16, ByVal anumber As Double, ByRef aDataArray() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)

    'This function will take a 1 D array as input and store the result of multiplication of the 
    ' given number in aDataArray.  (MissingValue * DATA) = MissingValue


    ReDim aDataArray(Microsoft.VisualBasic.UBound(afloatarray))
    Dim l As Integer
    For l = 0 To Microsoft.VisualBasic.UBound(afloatarray)
      If (afloatarray(l) >= MissingValueFrom And afloatarray(l) <= MissingValueTo) Then
        aDataArray(l) = MissingValueFrom
      Else
        ' The output is Single, so the product keeps its fraction: 5 * 0.5 gives 2.5.
        aDataArray(l) = afloatarray(l) * anumber
      End If
    Next
  End Function

  Public Shared Function ImageMultiply(ByRef afloatarray1() As Int16, ByRef afloatarray2() As Int16, ByRef aDataArray() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)

    'This function will take two 1D arrays as input and store the result in aDataArray as image1 * image2.
    ' (MissingValue * DATA) = MissingValue


    ReDim aDataArray(Microsoft.VisualBasic.UBound(afloatarray1))
    Dim l As Integer
    For l = 0 To Microsoft.VisualBasic.UBound(afloatarray1)
      If (afloatarray1(l) >= MissingValueFrom And afloatarray1(l) <= MissingValueTo) Or (afloatarray2(l) >= MissingValueFrom And afloatarray2(l) <= MissingValueTo) Then
        aDataArray(l) = MissingValueFrom
      Else
        aDataArray(l) = afloatarray1(l) * afloatarray2(l)
      End If
    Next
  End Function

  Public Shared Function ImageDivide(ByRef afloatarray() As Int16, ByVal anumber As Double, ByRef aDataArray() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)

    'This function will take a 1 D array as input and store the result of Division of the 
    ' given number in aDataArray.  (MissingValue / DATA) = MissingValue

    ReDim aDataArray(Microsoft.VisualBasic.UBound(afloatarray))
    Dim l As Integer
    For l = 0 To Microsoft.VisualBasic.UBound(afloatarray)
      ' As in the Int16-output version, a zero divisor turns every cell into MissingValueFrom.
      If (afloatarray(l) >= MissingValueFrom And afloatarray(l) <= MissingValueTo) Or (anumber = 0) Then
        aDataArray(l) = MissingValueFrom
      Else
        ' "/" yields a Double and the output is Single, so the fraction is kept: 7 / 2 gives
        ' 3.5.
        aDataArray(l) = afloatarray(l) / anumber
      End If
    Next
  End Function

  Public Shared Function ImageDivide(ByRef afloatarray1() As Int16, ByRef afloatarray2() As Int16, ByRef aDataArray() As Single, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer)

    'This function will take two 1D arrays as input and store the result in aDataArray as image1 / image2.
    ' (MissingValue / DATA) = MissingValue


    ReDim aDataArray(Microsoft.VisualBasic.UBound(afloatarray1))
    Dim l As Integer
    For l = 0 To Microsoft.VisualBasic.UBound(afloatarray1)
      If (afloatarray1(l) >= MissingValueFrom And afloatarray1(l) <= MissingValueTo) Or (afloatarray2(l) >= MissingValueFrom And afloatarray2(l) <= MissingValueTo) Or (afloatarray2(l) = 0) Then
        aDataArray(l) = MissingValueFrom
      Else
        ' Both operands are Int16, but "/" yields a Double, so 7 / 2 gives 3.5 rather than 3.
        aDataArray(l) = afloatarray1(l) / afloatarray2(l)
      End If
    Next
  End Function

  ''' <summary>
  ''' This combines the listed images cell by cell into a Single array and copies the first
  ''' image's header into abilhdr. Any cell that is missing in any input is set to
  ''' MissingValueFrom.
  ''' </summary>
  Shared Function ImageListFunctions(ByVal imagenamelist() As String, ByVal listoperation As String, ByRef outimage() As Single, ByRef abilhdr As gisTypes.BilHeader, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Boolean
    Dim l As Integer = 0, i As Integer
    Dim abilhdrs() As gisTypes.BilHeader
    Dim imagearr() As String

    'let's find the # of images to be processed.
    For i = 0 To UBound(imagenamelist)
      ' Blank names and paths that do not exist are skipped without error, so l can be smaller
      ' than the list.
      If imagenamelist(i) <> "" AndAlso IO.File.Exists(imagenamelist(i)) Then
        l = l + 1
        ' Index 0 of abilhdrs and imagearr is never filled. Images are stored at indices 1 to l,
        ' and the later loops run 1 To l.
        ReDim Preserve abilhdrs(l)
        ReDim Preserve imagearr(l)
        abilhdrs(l) = MapIO.ReadBilOrFloat_Headerfile(imagenamelist(i))
        imagearr(l) = imagenamelist(i)
        Dim nbits As Integer = abilhdrs(l).nbits
      End If
    Next

    If l > 0 Then
      Dim blnaligned As Boolean
      'l is now the number of images to be processed.
      'However, the images are not necessarily aligned.

      Dim bilh = abilhdrs(1)

      blnaligned = True
      For i = 1 To l
        If imagearr(i) <> "" AndAlso bilh.ulxmap = abilhdrs(i).ulxmap AndAlso bilh.ulymap = abilhdrs(i).ulymap _
              AndAlso bilh.xdim = abilhdrs(i).xdim AndAlso bilh.ydim = abilhdrs(i).ydim AndAlso bilh.ncols = abilhdrs(i).ncols _
              AndAlso bilh.nrows = abilhdrs(i).nrows Then
          Dim nrows = bilh.nrows
          Dim nrows1 = abilhdrs(i).nrows
        Else
          blnaligned = False
        End If
      Next

      'Now if all the images are aligned and of the same extent and resolution, we can process the images for the 
      'given operation

      If blnaligned = True Then
        ' The output size comes from the first image's header: 100 columns by 50 rows gives 5000
        ' cells, indexed 0 to 4999. ReDim also sets every cell to zero, and the sum and average
        ' start from that value.
        ReDim outimage((abilhdrs(1).ncols * abilhdrs(1).nrows) - 1)
        Dim blnmarknull((abilhdrs(1).ncols * abilhdrs(1).nrows) - 1) As Boolean


        For i = 0 To UBound(blnmarknull)
          blnmarknull(i) = False
        Next

        Dim ImageData(l) As floatarrays
        ReDim ImageData(l)
        'for each of images in the list, get the entire data into an array.

        For i = 1 To l
          ' Each image is read whole and indexed by output cell, so every array must hold at
          ' least ncols * nrows values of the first image.
          MapIO.ReadAnyBilImageTo1D_FloatArray(imagearr(i), ImageData(i).arr)
        Next

        'process the images as per the list.

        Select Case listoperation.ToLower
          ' ToLower makes the operation name match regardless of case, so "Sum" and "SUM" both
          ' land here.
          Case "sum"
            For i = 0 To UBound(outimage)
              For j As Integer = 1 To l
                outimage(i) += ImageData(j).arr(i)
              Next
            Next
          Case "average"
            For i = 0 To UBound(outimage)
              For j As Integer = 1 To l
                outimage(i) += ImageData(j).arr(i)
              Next
            Next
            For i = 0 To UBound(outimage)
              ' This divides by l, the count of existing files found, not by the length of
              ' imagenamelist, so blank or absent names do not count. Values 2, 4 and 9 from
              ' three images average to 5.
              outimage(i) = outimage(i) / l
            Next

          Case "range"

          Case "minimum"

          Case "maximum"

          Case "median"

          Case "minority"

          Case "majority"

          Case "variety"

        End Select

        'prepare the blank header
        abilhdr = abilhdrs(1)
        ' The header is copied from the first image so its origin, cell size and extent carry
        ' over. Only nbits is replaced.
        abilhdr.nbits = 33

        'mark the missing values in the output.

        For i = 0 To UBound(outimage)
          For j As Integer = 1 To l
            ' A cell is missing in the output if it is missing in any one input image. The range
            ' test includes both ends.
            If ImageData(j).arr(i) >= MissingValueFrom AndAlso ImageData(j).arr(i) <= MissingValueTo Then
              blnmarknull(i) = True
            End If
          Next
        Next

        'mark the missing data values in the outpt image
        For i = 0 To UBound(outimage)
          ' This overwrite must run after the Select Case, because the arithmetic above adds
          ' missing cells in as if they were ordinary values.
          If blnmarknull(i) = True Then
            outimage(i) = MissingValueFrom
          End If
        Next
        ImageListFunctions = True
      End If
    End If

  End Function

  ''' <summary>
  ''' This works the same way as the Single version but stores Int16 results, so sums and averages
  ''' are rounded to whole numbers.
  ''' </summary>
  Shared Function ImageListFunctions(ByVal imagenamelist() As String, ByVal listoperation As String, ByRef outimage() As Int16, ByRef abilhdr As gisTypes.BilHeader, ByVal MissingValueFrom As Integer, ByVal MissingValueTo As Integer) As Boolean
    Dim l As Integer = 0, i As Integer
    Dim abilhdrs() As gisTypes.BilHeader
    Dim imagearr() As String

    'let's find the # of images to be processed.
    For i = 0 To UBound(imagenamelist)
      If imagenamelist(i) <> "" AndAlso IO.File.Exists(imagenamelist(i)) Then
        l = l + 1
        ReDim Preserve abilhdrs(l)
        ReDim Preserve imagearr(l)
        abilhdrs(l) = MapIO.ReadBilOrFloat_Headerfile(imagenamelist(i))
        imagearr(l) = imagenamelist(i)
        Dim nbits As Integer = abilhdrs(l).nbits
      End If
    Next

    If l > 0 Then
      'let's find out if all the images are aligned and of the same extent and resolution
      Dim blnaligned As Boolean
      'l is now the number of images to be processed.
      'However, the images are not necessarily aligned.

      Dim bilh = abilhdrs(1)

      blnaligned = True
      For i = 1 To l
        Dim sameresolution As Boolean = False
        ' An image qualifies only if its origin, cell size, column count and row count equal
        ' those of the first image. One mismatch sets blnaligned to False, and then nothing is
        ' computed and outimage is left as it was.
        If imagearr(i) <> "" AndAlso bilh.ulxmap = abilhdrs(i).ulxmap AndAlso bilh.ulymap = abilhdrs(i).ulymap _
              AndAlso bilh.xdim = abilhdrs(i).xdim AndAlso bilh.ydim = abilhdrs(i).ydim AndAlso bilh.ncols = abilhdrs(i).ncols _
              AndAlso bilh.nrows = abilhdrs(i).nrows Then
          sameresolution = True
        End If

        'if we find an image which does not conform to a sameresolution, then all images cannot be processed
        If sameresolution = False Then
          blnaligned = False
        End If
      Next

      'Now if all the images are aligned and of the same extent and resolution, we can process the images for the 
      'given operation

      If blnaligned = True Then
        ' The output size comes from the first header, which every image has matched above.
        ' ReDim sets every cell to zero, and the sum starts from that value.
        ReDim outimage((abilhdrs(1).ncols * abilhdrs(1).nrows) - 1)
        Dim blnmarknull((abilhdrs(1).ncols * abilhdrs(1).nrows) - 1) As Boolean


        For i = 0 To UBound(blnmarknull)
          blnmarknull(i) = False
        Next

        ' ImageData is used from index 1, in step with abilhdrs and imagearr.
        Dim ImageData(l) As floatarrays
        ReDim ImageData(l)
        'for each of images in the list, get the entire data into an array.

        For i = 1 To l
          MapIO.ReadAnyBilImageTo1D_FloatArray(imagearr(i), ImageData(i).arr)
        Next

        'process the images as per the list.

        Dim cellsums(UBound(outimage)) As Double
        Select Case listoperation.ToLower
          Case "sum"
            For i = 0 To UBound(outimage)
              For j As Integer = 1 To l
                ' Each cell is summed as Double and narrowed to Int16 once, so adding 0.4 and
                ' then 0.4 to 0 gives 1.
                cellsums(i) += ImageData(j).arr(i)
              Next
              outimage(i) = cellsums(i)
            Next
          Case "average"
            For i = 0 To UBound(outimage)
              For j As Integer = 1 To l
                cellsums(i) += ImageData(j).arr(i)
              Next
            Next
            For i = 0 To UBound(outimage)
              ' The quotient is narrowed to Int16 with halves rounded to even: a sum of 7 over 2
              ' images is 3.5 and is stored as 4.
              outimage(i) = cellsums(i) / l
            Next

          Case "range"

          Case "minimum"

          Case "maximum"

          Case "median"

          Case "minority"

          Case "majority"

          Case "variety"

        End Select

        'prepare the blank header
        abilhdr = abilhdrs(1)
        ' The header is copied from the first image so its origin, cell size and extent carry
        ' over. Only nbits changes, to 16, which matches the Int16 output.
        abilhdr.nbits = 16

        'mark the missing values in the output.

        For i = 0 To UBound(outimage)
          For j As Integer = 1 To l
            If ImageData(j).arr(i) >= MissingValueFrom AndAlso ImageData(j).arr(i) <= MissingValueTo Then
              blnmarknull(i) = True
            End If
          Next
        Next

        'mark the missing data values in the outpt image
        For i = 0 To UBound(outimage)
          If blnmarknull(i) = True Then
            outimage(i) = MissingValueFrom
          End If
        Next
        ImageListFunctions = True
      End If
    End If
  End Function

End Class
