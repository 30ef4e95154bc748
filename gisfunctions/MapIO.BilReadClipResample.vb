' Reads raster data from ENVI and BIL-style binary files into typed arrays: as a whole image, one
' scan line at a time, or clipped to the extent of a reference grid. Each reader first gets a
' header (ReadENVIheader, ReadBil_HeaderFile or ReadBilOrFloat_Headerfile) and sizes its output
' from the row, column and band counts. It then reads the pixel stream with a BinaryReader, which
' decodes little-endian values, and swaps bytes afterwards when the header declares another order.
' The "Any" readers check nbits, call the typed whole-image readers, and then widen or clamp the
' values into the requested element type. The clip-and-resample routines only compute and test
' extents; WindowGrid.ReadSubWindowGeoCoords does the windowed read. Results come back through
' ByRef arguments, and the Function members set no return value.
Imports System.IO
Partial Public Class MapIO
#Region "Read image functions"


    ''' <summary>
    ''' Reads the header that belongs to envifile, then reads every pixel value into the one array
    ''' field of theImage that matches the header's DataType code, and reports that type in
    ''' imagetype. The DataType codes handled are 1, 2, 3, 4, 5, 12, 13, 14 and 15; any other code
    ''' leaves theImage and imagetype as they were. Values are stored in file order, so the array
    ''' layout follows the file's interleave; nothing here reorders bands.
    ''' </summary>
    Public Shared Sub ReadENVIdata(ByVal envifile As String, ByRef theImage As gisTypes.ArraySet, ByRef imagetype As gisTypes.ImageDataType, ByRef envihdr As gisTypes.ENVIheader)
        ' --------------------------------------------------------
        ' Read ENVI file ...
        ' --- Assume valid header already exists (otherwise create one with other program ...
        envihdr = ReadENVIheader(envifile)
        ' The stream is opened before the Try, so only failures after this point reach the Finally
        ' that closes the reader.
        Dim aFileInfo As New IO.FileStream(envifile, IO.FileMode.Open, IO.FileAccess.Read)
        Dim brReader As BinaryReader = New BinaryReader(aFileInfo)
        Try
        ' Despite its name this is an element count, not a byte count: each case allocates this
        ' many elements and reads one value per element. For example, 100 lines × 200 samples × 3
        ' bands gives 60000 values, which is 120000 bytes for 16-bit data.
        Dim NumBytesToRead As Long = envihdr.Lines * envihdr.Samples * envihdr.Bands
        ' With a zero offset the stream stays at position 0, so the pixel data must then start at
        ' the first byte of the file.
        If envihdr.HeaderOffset <> 0 Then
            aFileInfo.Position = envihdr.HeaderOffset
            ' If header offset is specified into file, jump ahead to there !!!!
        End If

        ' This one helper instance handles every byte-order conversion in the Select below.
        Dim pdu As New ProgrammingUtilities

        ' In every case except byte and single, ByteOrder 0 reads values directly, since
        ' BinaryReader decodes little-endian. Any nonzero ByteOrder passes each value through
        ' pdu.Big2LitlEndian.
        Select Case envihdr.DataType
            Case 1
                ' ReadBytes returns a shorter array instead of throwing when the file ends early,
                ' so aByte may hold fewer than NumBytesToRead elements.
                theImage.aByte = brReader.ReadBytes(NumBytesToRead)
                imagetype = gisTypes.ImageDataType.ByteType
            ' Each ReadInt16 consumes 2 bytes, so this case reads 2 × NumBytesToRead bytes after
            ' the offset; a file that is too short throws EndOfStreamException inside the Try.
            Case 2
                imagetype = gisTypes.ImageDataType.ShortType
                ReDim theImage.aShort(NumBytesToRead - 1)
                If envihdr.ByteOrder = 0 Then
                    ' Little Endian
                    For i As Integer = 0 To NumBytesToRead - 1
                        theImage.aShort(i) = brReader.ReadInt16()
                    Next
                Else
                    ' Big Endian ....
                    For i As Integer = 0 To NumBytesToRead - 1
                        theImage.aShort(i) = pdu.Big2LitlEndian(brReader.ReadInt16())
                    Next
                End If

            Case 3
                imagetype = gisTypes.ImageDataType.IntType
                ReDim theImage.aInteger(NumBytesToRead - 1)
                If envihdr.ByteOrder = 0 Then
                    ' Little Endian
                    For i As Integer = 0 To NumBytesToRead - 1
                        theImage.aInteger(i) = brReader.ReadInt32() ' is 4 bytes
                    Next
                Else
                    For i As Integer = 0 To NumBytesToRead - 1
                        theImage.aInteger(i) = pdu.Big2LitlEndian(brReader.ReadInt32())
                    Next
                End If
            ' Single-precision data is read in chunks of 800000 bytes (200000 floats) rather than
            ' value by value. Each chunk is decoded with BitConverter.ToSingle at 4-byte offsets.
            Case 4
                Dim beginPtr As Int32
                imagetype = gisTypes.ImageDataType.SingleType
                ReDim theImage.aSingle(NumBytesToRead - 1)
                Dim numbytes As Int32 = 4
                ' Chunk size in bytes; it must stay a multiple of numbytes so that no float is
                ' split across two chunks.
                Dim nBytestoread As Integer = 800000
                Dim abyte(nBytestoread) As Byte
                ' total number of bytes we need to deal with
                Dim remainingBytes As Integer = NumBytesToRead * 4
                Dim sum As Int32 = 0
                Dim idelta As Integer
                Dim nfloatnumbers, i As Int32
                ' Worked example: 250000 floats is 1000000 bytes. One full chunk fills indices 0
                ' to 199999 and leaves 200000 bytes for the tail block below.
                Do While remainingBytes >= nBytestoread
                    ReDim abyte(nBytestoread - 1)
                    abyte = brReader.ReadBytes(nBytestoread)
                    beginPtr = beginPtr + nBytestoread
                    remainingBytes = remainingBytes - nBytestoread
                    'determine number of float numbers to be converted
                    nfloatnumbers = nBytestoread / numbytes
                    ' sum is the index of the first element this chunk writes; i advances with
                    ' each value and becomes the next chunk's starting index.
                    i = sum
                    If envihdr.ByteOrder = 0 Then
                        For idelta = 0 To nfloatnumbers - 1
                            theImage.aSingle(idelta + sum) = BitConverter.ToSingle(abyte, idelta * numbytes)
                            i = i + 1
                        Next
                    Else
                        For idelta = 0 To nfloatnumbers - 1
                            ' In big-endian mode the raw bytes are first decoded as little-endian,
                            ' and the resulting Single is then passed to Big2LitlEndian.
                            theImage.aSingle(idelta + sum) = pdu.Big2LitlEndian(BitConverter.ToSingle(abyte, idelta * numbytes))
                            i = i + 1
                        Next
                    End If
                    sum = i
                Loop
                ' The tail holds whatever the full chunks left over. In the example above that is
                ' 200000 bytes, i.e. 50000 floats written at indices 200000 to 249999.
                If remainingBytes > 0 Then
                    ReDim abyte(remainingBytes - 1)
                    abyte = brReader.ReadBytes(remainingBytes)
                    'determine number of float numbers to be converted
                    nfloatnumbers = remainingBytes / numbytes
                    i = sum
                    If envihdr.ByteOrder = 0 Then
                        For idelta = 0 To nfloatnumbers - 1
                            theImage.aSingle(idelta + sum) = BitConverter.ToSingle(abyte, idelta * numbytes)
                            i = i + 1
                        Next
                    Else
                        For idelta = 0 To nfloatnumbers - 1
                            theImage.aSingle(idelta + sum) = pdu.Big2LitlEndian(BitConverter.ToSingle(abyte, idelta * numbytes))
                            i = i + 1
                        Next
                    End If
                    sum = i
                End If
            Case 5
                imagetype = gisTypes.ImageDataType.DoubleType
                ReDim theImage.aDouble(NumBytesToRead - 1)
                If envihdr.ByteOrder = 0 Then
                    ' Little Endian
                    For i As Integer = 0 To NumBytesToRead - 1
                        theImage.aDouble(i) = brReader.ReadDouble()
                    Next
                Else
                    ' big endian ...
                    For i As Integer = 0 To NumBytesToRead - 1
                        theImage.aDouble(i) = pdu.Big2LitlEndian(brReader.ReadDouble())
                    Next
                End If
            ' Codes 12 to 15 are the unsigned and 64-bit variants and follow the same
            ' direct-or-converted pattern as the signed cases.
            Case 12
                imagetype = gisTypes.ImageDataType.UnsignedShortType
                ReDim theImage.aUShort(NumBytesToRead - 1)
                If envihdr.ByteOrder = 0 Then
                    ' Little Endian
                    For i As Integer = 0 To NumBytesToRead - 1
                        theImage.aUShort(i) = brReader.ReadUInt16()
                    Next
                Else
                    For i As Integer = 0 To NumBytesToRead - 1
                        theImage.aUShort(i) = pdu.Big2LitlEndian(brReader.ReadUInt16())
                    Next
                End If

            Case 13
                imagetype = gisTypes.ImageDataType.UnsignedIntType
                ReDim theImage.aUInt(NumBytesToRead - 1)
                If envihdr.ByteOrder = 0 Then
                    ' Little Endian
                    For i As Integer = 0 To NumBytesToRead - 1
                        theImage.aUInt(i) = brReader.ReadUInt32() ' is 4 bytes
                    Next
                Else
                    For i As Integer = 0 To NumBytesToRead - 1
                        theImage.aUInt(i) = pdu.Big2LitlEndian(brReader.ReadUInt32())
                    Next
                End If
            Case 14
                imagetype = gisTypes.ImageDataType.LongType
                ReDim theImage.aLong(NumBytesToRead - 1)
                If envihdr.ByteOrder = 0 Then
                    ' Little Endian
                    For i As Integer = 0 To NumBytesToRead - 1
                        theImage.aLong(i) = brReader.ReadInt64() ' is 8 bytes
                    Next
                Else
                    For i As Integer = 0 To NumBytesToRead - 1
                        theImage.aLong(i) = pdu.Big2LitlEndian(brReader.ReadInt64())
                    Next
                End If
            Case 15
                imagetype = gisTypes.ImageDataType.UnsignedLongType
                ReDim theImage.aULong(NumBytesToRead - 1)
                If envihdr.ByteOrder = 0 Then
                    ' Little Endian
                    For i As Integer = 0 To NumBytesToRead - 1
                        theImage.aULong(i) = brReader.ReadUInt64() ' is 8 bytes
                    Next
                Else
                    For i As Integer = 0 To NumBytesToRead - 1
                        theImage.aULong(i) = pdu.Big2LitlEndian(brReader.ReadUInt64())
                    Next
                End If
        End Select
        Finally
        ' Closing the BinaryReader also closes the FileStream it wraps, so the file is released
        ' even when a read throws.
        brReader.Close()
        End Try
    End Sub

    Public Shared Function ReadBilImageScanLine(ByVal afilename As String, ByRef aDataArray() As Byte, ByVal scanLineNumber As Integer)
        ' ok
        Dim abilhdr As gisTypes.BilHeader = ReadBil_HeaderFile(afilename)
        ReDim aDataArray(abilhdr.ncols - 1)
        Dim aFileInfo As New IO.FileStream(afilename, IO.FileMode.Open, IO.FileAccess.Read)
        Dim brReader As BinaryReader = New BinaryReader(aFileInfo)
        ' jump to row in file ....
        brReader.BaseStream.Position = (abilhdr.ncols * (scanLineNumber - 1))
        ' ReadBytes replaces the array allocated above, and returns fewer than ncols bytes if the
        ' line runs past the end of the file.
        aDataArray = brReader.ReadBytes(abilhdr.ncols)
        brReader.Close()
    End Function
    Public Shared Function ReadBilImageScanLine(ByVal afilename As String, ByRef aDataArray() As Short, ByVal scanLineNumber As Integer)
        ' ok
        Dim abilhdr As gisTypes.BilHeader = ReadBil_HeaderFile(afilename)
        'data is in the form of shorts
        ReDim aDataArray(abilhdr.ncols - 1)
        Dim aFileInfo As New IO.FileStream(afilename, IO.FileMode.Open, IO.FileAccess.Read)
        Dim brReader As BinaryReader = New BinaryReader(aFileInfo)
        ' jump to row in file ....
        brReader.BaseStream.Position = (abilhdr.ncols * 2 * (scanLineNumber - 1))
        Dim dataval As Short
        ' Reading past the end of the file throws EndOfStreamException.
        For i As Integer = 0 To (abilhdr.ncols - 1)
            dataval = brReader.ReadInt16()
            aDataArray(i) = dataval
        Next
        brReader.Close()
    End Function
    ''' <summary>
    ''' 32-bit integer version: rows are ncols × 4 bytes apart, values are little-endian, and
    ''' scanLineNumber is 1-based.
    ''' </summary>
    Public Shared Function ReadBilImageScanLine(ByVal afilename As String, ByRef aDataArray() As Integer, ByVal scanLineNumber As Integer)
        ' ok
        Dim abilhdr As gisTypes.BilHeader = ReadBil_HeaderFile(afilename)
        ReDim aDataArray(abilhdr.ncols - 1)
        Dim aFileInfo As New IO.FileStream(afilename, IO.FileMode.Open, IO.FileAccess.Read)
        Dim brReader As BinaryReader = New BinaryReader(aFileInfo)
        ' jump to row in file ....
        brReader.BaseStream.Position = (abilhdr.ncols * 4 * (scanLineNumber - 1))
        Dim dataval As Integer
        For i As Integer = 0 To (abilhdr.ncols - 1)
            dataval = brReader.ReadInt32()
            aDataArray(i) = dataval
        Next
        brReader.Close()
    End Function
    ''' <summary>
    ''' Same as the 32-bit integer reader, but each 4-byte value is decoded as a Single. The header
    ''' is still read with ReadBil_HeaderFile, and only its ncols is used.
    ''' </summary>
    Public Shared Function ReadFloatImageScanLine(ByVal afilename As String, ByRef aDataArray() As Single, ByVal scanLineNumber As Integer)
        ' ok
        Dim abilhdr As gisTypes.BilHeader = ReadBil_HeaderFile(afilename)
        ReDim aDataArray(abilhdr.ncols - 1)
        Dim aFileInfo As New IO.FileStream(afilename, IO.FileMode.Open, IO.FileAccess.Read)
        Dim brReader As BinaryReader = New BinaryReader(aFileInfo)
        ' jump to row in file ....
        brReader.BaseStream.Position = (abilhdr.ncols * 4 * (scanLineNumber - 1))
        Dim dataval As Single
        For i As Integer = 0 To (abilhdr.ncols - 1)
            dataval = brReader.ReadSingle()
            aDataArray(i) = dataval
        Next
        brReader.Close()
    End Function

    ''' <summary>
    ''' Reads a whole 8-bit image into a flat array of nrows × ncols elements. This overload also
    ''' passes the parsed header to ReadImgDataFileTo1dArray; the dispatchers below use it for 1-bit
    ''' files.
    ''' </summary>
    Public Shared Function ReadBilImageTo1Darray(ByVal afilename As String, ByRef aDataArray() As Byte, ByVal OneBit As Boolean)
        'data is in the form of bytes
        Dim abilhdr As gisTypes.BilHeader = ReadBil_HeaderFile(afilename)
        ReDim aDataArray(abilhdr.nrows * abilhdr.ncols - 1)
        ' 1 bit value ....
        ReadImgDataFileTo1dArray(afilename, aDataArray, abilhdr, 1)
    End Function
    ''' <summary>
    ''' Same as above without passing the header; the array is preallocated to nrows × ncols before
    ''' the raw read.
    ''' </summary>
    Public Shared Function ReadBilImageTo1Darray(ByVal afilename As String, ByRef aDataArray() As Byte)
        'data is in the form of bytes
        Dim abilhdr As gisTypes.BilHeader = ReadBil_HeaderFile(afilename)
        ReDim aDataArray(abilhdr.nrows * abilhdr.ncols - 1)
        ReadImgDataFileTo1dArray(afilename, aDataArray, 1)
    End Function
    ''' <summary>
    ''' Reads 16-bit values and, when the header byte order is "M" or "m", swaps the two bytes of
    ''' every value after reading. Example: file bytes 1,0 are read little-endian as 1, and become
    ''' 256 after the swap.
    ''' </summary>
    Public Shared Function ReadBilImageTo1Darray(ByVal afilename As String, ByRef aDataArray() As Short)
        'data is in the form of shorts
        Dim abilhdr As gisTypes.BilHeader = ReadBil_HeaderFile(afilename)
        ReDim aDataArray(abilhdr.nrows * abilhdr.ncols - 1)
        ReadImgDataFileTo1dArray(afilename, aDataArray, 1)
        If abilhdr.byteorder = "M" Or abilhdr.byteorder = "m" Then
            Dim bytear() As Byte
            Dim byteOrig1, byteOrig2 As Byte
            ' Swapping through GetBytes and ToInt16 relies on the host being little-endian, which
            ' matches how BinaryReader decoded the values.
            For irow As Integer = 0 To (abilhdr.nrows * abilhdr.ncols - 1)
                bytear = BitConverter.GetBytes(aDataArray(irow))
                byteOrig1 = bytear(0)
                byteOrig2 = bytear(1)
                bytear(0) = byteOrig2
                bytear(1) = byteOrig1
                aDataArray(irow) = BitConverter.ToInt16(bytear, 0)
            Next
        End If
    End Function
    ''' <summary>
    ''' 32-bit version of the byte-order handling: Array.Reverse turns bytes 0,0,0,1 into 1,0,0,0,
    ''' so a value read as 16777216 becomes 1.
    ''' </summary>
    Public Shared Function ReadBilImageTo1Darray(ByVal afilename As String, ByRef aDataArray() As Integer)
        'data is in the form of integers
        Dim abilhdr As gisTypes.BilHeader = ReadBil_HeaderFile(afilename)
        ReDim aDataArray(abilhdr.nrows * abilhdr.ncols - 1)
        ReadImgDataFileTo1dArray(afilename, aDataArray, 1)
        If abilhdr.byteorder = "M" Or abilhdr.byteorder = "m" Then
            Dim bytear() As Byte
            For irow As Integer = 0 To (abilhdr.nrows * abilhdr.ncols - 1)
                bytear = BitConverter.GetBytes(aDataArray(irow))
                Array.Reverse(bytear)
                aDataArray(irow) = BitConverter.ToInt32(bytear, 0)
            Next
        End If
    End Function


    ''' <summary>
    ''' Reads an 8-bit image and widens each byte to Short, so values stay in 0..255 with no sign
    ''' change; the read goes through a temporary byte buffer of nrows × ncols.
    ''' </summary>
    Public Shared Function ReadByteBilImageTo1D_ShortArray(ByVal afilename As String, ByRef aDataArray() As Short)
        ' can be used to convert bilbits values etc .....
        ' data is in the form of bytes
        Dim abilhdr As gisTypes.BilHeader = ReadBil_HeaderFile(afilename)
        ReDim aDataArray(abilhdr.nrows * abilhdr.ncols - 1)

        Dim tempData(abilhdr.nrows * abilhdr.ncols - 1) As Byte
        ReadImgDataFileTo1dArray(afilename, tempData, 1)
        Dim irow As Integer
        ' Every element of the temporary buffer is copied, so the output always has the
        ' preallocated nrows × ncols length.
        For irow = 0 To (abilhdr.nrows * abilhdr.ncols - 1)
            aDataArray(irow) = tempData(irow)
        Next

    End Function
    ' 1d
    '--------------------
    Public Shared Sub ReadClipResampleAnyBilImageTo1DArray(ByVal afilename As String, ByVal ReferenceHdr As gisTypes.BilHeader, ByRef ImageData As Single(), Optional ByVal MissingValueFrom As Integer = -9999999, Optional ByVal MissingValueTo As Integer = -9999999, Optional ByVal MissingValueOut As Integer = -9999)
        '--- Read image header and convert to geo-coords --- 
        ' Ref bil file
        Dim refulx, refuly, reflrx, reflry As Double
        ' Clips the source file to the reference grid's extent and leaves the windowed read to
        ' WindowGrid.ReadSubWindowGeoCoords. The test below requires the source to contain the
        ' whole reference extent, not just intersect it; otherwise ImageData is set to Nothing,
        ' which callers must check. reflrx and reflry point at the last column and row, while
        ' reflrx2 and reflry2 lie one cell beyond them.
        Dim srculx, srculy, srclrx, srclry As Double

        refulx = ReferenceHdr.ulxmap
        ' Example: ulxmap 10 with 100 columns of 0.5 gives reflrx = 59.5 (last column) and reflrx2
        ' = 60 (one cell past it). Rounding to 5 decimals removes floating-point noise such as 0.1
        ' × 3 = 0.30000000000000004 before the comparisons.
        reflrx = Math.Round((ReferenceHdr.ulxmap + ((ReferenceHdr.ncols - 1) * ReferenceHdr.xdim)), 5)
        refuly = ReferenceHdr.ulymap
        reflry = Math.Round((ReferenceHdr.ulymap - ((ReferenceHdr.nrows - 1) * ReferenceHdr.ydim)), 5)
        Dim reflrx2 As Double = Math.Round(ReferenceHdr.ulxmap + ReferenceHdr.ncols * ReferenceHdr.xdim, 5)
        Dim reflry2 As Double = Math.Round(ReferenceHdr.ulymap - ReferenceHdr.nrows * ReferenceHdr.ydim, 5)
        ' The source header may describe an integer or a float file; only its corner, cell size
        ' and counts are used here.
        Dim srcHdr As gisTypes.BilHeader = ReadBilOrFloat_Headerfile(afilename)
        '--- check for overlap in coords ...
        srculx = srcHdr.ulxmap
        ' The source lower-right is placed one full cell beyond the last column and row, matching
        ' reflrx2 and reflry2 rather than reflrx and reflry.
        srclrx = Math.Round((srcHdr.ulxmap + (srcHdr.ncols * srcHdr.xdim)), 5)
        srculy = srcHdr.ulymap
        srclry = Math.Round((srcHdr.ulymap - (srcHdr.nrows * srcHdr.ydim)), 5)
        ' Y values decrease downward: the source top must be at or above the reference top, and
        ' its bottom at or below the reference bottom. In the example, a source at ulxmap 0 with
        ' 200 columns of 0.5 ends at 100, which is at least 60, so the x test passes.
        If Not (srculx <= refulx And srclrx >= reflrx2 And srclry <= reflry2 And srculy >= refuly) Then
            '--- Source and reference do not overlap ---
            ImageData = Nothing
        Else
            ' -9999999 in both arguments means no replacement was requested, so -9999 is passed
            ' for all three missing-value arguments. If only one of From or To is given, the other
            ' keeps -9999999 and the caller's values are passed through. The window corners passed
            ' are the last-cell coordinates, not the outer edges used in the containment test.
            If MissingValueFrom = -9999999 And MissingValueTo = -9999999 Then
                ' read subwindow, geo...
                WindowGrid.ReadSubWindowGeoCoords(afilename, ImageData, True, ReferenceHdr, True, refulx, reflry, reflrx, refuly, -9999, -9999, -9999)
            Else
                ' replace missing value by other ...
                WindowGrid.ReadSubWindowGeoCoords(afilename, ImageData, True, ReferenceHdr, True, refulx, reflry, reflrx, refuly, MissingValueFrom, MissingValueTo, MissingValueOut)
            End If

        End If

    End Sub
    ''' <summary>
    ''' Short-array overload; the extents, the containment test and the missing-value handling are
    ''' the same as in the Single version above.
    ''' </summary>
    Public Shared Sub ReadClipResampleAnyBilImageTo1DArray(ByVal afilename As String, ByVal ReferenceHdr As gisTypes.BilHeader, ByRef ImageData As Short(), Optional ByVal MissingValueFrom As Integer = -9999999, Optional ByVal MissingValueTo As Integer = -9999999, Optional ByVal MissingValueOut As Integer = -9999)
        '--- Read image header and convert to geo-coords --- 
        ' Ref bil file
        Dim refulx, refuly, reflrx, reflry As Double
        Dim srculx, srculy, srclrx, srclry As Double

        refulx = ReferenceHdr.ulxmap
        reflrx = Math.Round((ReferenceHdr.ulxmap + ((ReferenceHdr.ncols - 1) * ReferenceHdr.xdim)), 5)
        refuly = ReferenceHdr.ulymap
        reflry = Math.Round((ReferenceHdr.ulymap - ((ReferenceHdr.nrows - 1) * ReferenceHdr.ydim)), 5)
        Dim reflrx2 As Double = Math.Round(ReferenceHdr.ulxmap + ReferenceHdr.ncols * ReferenceHdr.xdim, 5)
        Dim reflry2 As Double = Math.Round(ReferenceHdr.ulymap - ReferenceHdr.nrows * ReferenceHdr.ydim, 5)
        Dim srcHdr As gisTypes.BilHeader = ReadBilOrFloat_Headerfile(afilename)
        '--- check for overlap in coords ...
        srculx = srcHdr.ulxmap
        srclrx = Math.Round((srcHdr.ulxmap + (srcHdr.ncols * srcHdr.xdim)), 5)
        srculy = srcHdr.ulymap
        srclry = Math.Round((srcHdr.ulymap - (srcHdr.nrows * srcHdr.ydim)), 5)
        If Not (srculx <= refulx And srclrx >= reflrx2 And srclry <= reflry2 And srculy >= refuly) Then
            '--- Source and reference do not overlap ---
            ImageData = Nothing
        Else
            If MissingValueFrom = -9999999 And MissingValueTo = -9999999 Then
                ' read subwindow, geo...
                WindowGrid.ReadSubWindowGeoCoords(afilename, ImageData, True, ReferenceHdr, True, refulx, reflry, reflrx, refuly, -9999, -9999, -9999)
            Else
                ' replace missing value by other ...
                WindowGrid.ReadSubWindowGeoCoords(afilename, ImageData, True, ReferenceHdr, True, refulx, reflry, reflrx, refuly, MissingValueFrom, MissingValueTo, MissingValueOut)
            End If

        End If

    End Sub


    ' 2d
    '--------------------
    Public Shared Sub ReadClipResampleAnyBilImageTo2DArray(ByVal afilename As String, ByVal ReferenceHdr As gisTypes.BilHeader, ByRef ImageData As Short(,), Optional ByVal MissingValueFrom As Integer = -9999999, Optional ByVal MissingValueTo As Integer = -9999999, Optional ByVal MissingValueOut As Integer = -9999)
        '--- Read image header and convert to geo-coords --- 
        ' Ref bil file
        Dim refulx, refuly, reflrx, reflry As Double
        ' Two-dimensional Short overload of the same clip. WindowGrid.ReadSubWindowGeoCoords
        ' decides the shape of ImageData; this method only checks containment and picks the
        ' missing-value arguments.
        Dim srculx, srculy, srclrx, srclry As Double

        refulx = ReferenceHdr.ulxmap
        reflrx = Math.Round((ReferenceHdr.ulxmap + ((ReferenceHdr.ncols - 1) * ReferenceHdr.xdim)), 5)
        refuly = ReferenceHdr.ulymap
        reflry = Math.Round((ReferenceHdr.ulymap - ((ReferenceHdr.nrows - 1) * ReferenceHdr.ydim)), 5)
        Dim reflrx2 As Double = Math.Round(ReferenceHdr.ulxmap + ReferenceHdr.ncols * ReferenceHdr.xdim, 5)
        Dim reflry2 As Double = Math.Round(ReferenceHdr.ulymap - ReferenceHdr.nrows * ReferenceHdr.ydim, 5)
        Dim srcHdr As gisTypes.BilHeader = ReadBilOrFloat_Headerfile(afilename)
        '--- check for overlap in coords ...
        srculx = srcHdr.ulxmap
        srclrx = Math.Round((srcHdr.ulxmap + (srcHdr.ncols * srcHdr.xdim)), 5)
        srculy = srcHdr.ulymap
        srclry = Math.Round((srcHdr.ulymap - (srcHdr.nrows * srcHdr.ydim)), 5)
        If Not (srculx <= refulx And srclrx >= reflrx2 And srclry <= reflry2 And srculy >= refuly) Then
            '--- Source and reference do not overlap ---
            ImageData = Nothing
        Else
            If MissingValueFrom = -9999999 And MissingValueTo = -9999999 Then
                ' read subwindow, geo...
                WindowGrid.ReadSubWindowGeoCoords(afilename, ImageData, True, ReferenceHdr, True, refulx, reflry, reflrx, refuly, -9999, -9999, -9999)
            Else
                ' replace missing value by other ...
                WindowGrid.ReadSubWindowGeoCoords(afilename, ImageData, True, ReferenceHdr, True, refulx, reflry, reflrx, refuly, MissingValueFrom, MissingValueTo, MissingValueOut)
            End If

        End If

    End Sub
    ''' <summary>
    ''' Two-dimensional Byte overload with the same extent test and the same call to the window
    ''' reader.
    ''' </summary>
    Public Shared Sub ReadClipResampleAnyBilImageTo2DArray(ByVal afilename As String, ByVal ReferenceHdr As gisTypes.BilHeader, ByRef ImageData As Byte(,), Optional ByVal MissingValueFrom As Integer = -9999999, Optional ByVal MissingValueTo As Integer = -9999999, Optional ByVal MissingValueOut As Integer = -9999)
        '--- Read image header and convert to geo-coords --- 
        ' Ref bil file
        Dim refulx, refuly, reflrx, reflry As Double
        Dim srculx, srculy, srclrx, srclry As Double

        refulx = ReferenceHdr.ulxmap
        reflrx = Math.Round((ReferenceHdr.ulxmap + ((ReferenceHdr.ncols - 1) * ReferenceHdr.xdim)), 5)
        refuly = ReferenceHdr.ulymap
        reflry = Math.Round((ReferenceHdr.ulymap - ((ReferenceHdr.nrows - 1) * ReferenceHdr.ydim)), 5)
        Dim reflrx2 As Double = Math.Round(ReferenceHdr.ulxmap + ReferenceHdr.ncols * ReferenceHdr.xdim, 5)
        Dim reflry2 As Double = Math.Round(ReferenceHdr.ulymap - ReferenceHdr.nrows * ReferenceHdr.ydim, 5)
        Dim srcHdr As gisTypes.BilHeader = ReadBilOrFloat_Headerfile(afilename)
        '--- check for overlap in coords ...
        srculx = srcHdr.ulxmap
        srclrx = Math.Round((srcHdr.ulxmap + (srcHdr.ncols * srcHdr.xdim)), 5)
        srculy = srcHdr.ulymap
        srclry = Math.Round((srcHdr.ulymap - (srcHdr.nrows * srcHdr.ydim)), 5)
        If Not (srculx <= refulx And srclrx >= reflrx2 And srclry <= reflry2 And srculy >= refuly) Then
            '--- Source and reference do not overlap ---
            ImageData = Nothing
        Else
            If MissingValueFrom = -9999999 And MissingValueTo = -9999999 Then
                ' read subwindow, geo...
                WindowGrid.ReadSubWindowGeoCoords(afilename, ImageData, True, ReferenceHdr, True, refulx, reflry, reflrx, refuly, -9999, -9999, -9999)
            Else
                ' replace missing value by other ...
                WindowGrid.ReadSubWindowGeoCoords(afilename, ImageData, True, ReferenceHdr, True, refulx, reflry, reflrx, refuly, MissingValueFrom, MissingValueTo, MissingValueOut)
            End If

        End If

    End Sub
    ''' <summary>
    ''' Byte overload whose MissingValueOut defaults to 255 rather than -9999. That default only
    ''' matters when MissingValueFrom or MissingValueTo is supplied, because the all-default branch
    ''' passes -9999 for all three.
    ''' </summary>
    Public Shared Sub ReadClipResampleAnyBilImageTo1DArray(ByVal afilename As String, ByVal ReferenceHdr As gisTypes.BilHeader, ByRef ImageData As Byte(), Optional ByVal MissingValueFrom As Integer = -9999999, Optional ByVal MissingValueTo As Integer = -9999999, Optional ByVal MissingValueOut As Integer = 255)
        '--- Read image header and convert to geo-coords --- 
        ' Ref bil file
        Dim refulx, refuly, reflrx, reflry As Double
        Dim srculx, srculy, srclrx, srclry As Double

        ' Unlike the other overloads, the reference upper-left is also rounded to 5 decimals here,
        ' so the corner passed to the window read is rounded as well.
        refulx = Math.Round(ReferenceHdr.ulxmap, 5)
        reflrx = Math.Round((ReferenceHdr.ulxmap + ((ReferenceHdr.ncols - 1) * ReferenceHdr.xdim)), 5)
        refuly = Math.Round(ReferenceHdr.ulymap, 5)
        reflry = Math.Round((ReferenceHdr.ulymap - ((ReferenceHdr.nrows - 1) * ReferenceHdr.ydim)), 5)
        Dim reflrx2 As Double = Math.Round(ReferenceHdr.ulxmap + ReferenceHdr.ncols * ReferenceHdr.xdim, 5)
        Dim reflry2 As Double = Math.Round(ReferenceHdr.ulymap - ReferenceHdr.nrows * ReferenceHdr.ydim, 5)
        Dim srcHdr As gisTypes.BilHeader = ReadBilOrFloat_Headerfile(afilename)
        '--- check for overlap in coords ...
        srculx = srcHdr.ulxmap
        srclrx = Math.Round((srcHdr.ulxmap + (srcHdr.ncols * srcHdr.xdim)), 5)
        srculy = srcHdr.ulymap
        srclry = Math.Round((srcHdr.ulymap - (srcHdr.nrows * srcHdr.ydim)), 5)
        If Not (srculx <= refulx And srclrx >= reflrx2 And srclry <= reflry2 And srculy >= refuly) Then
            '--- Source and reference do not overlap ---
            ImageData = Nothing
        Else
            If MissingValueFrom = -9999999 And MissingValueTo = -9999999 Then
                ' read subwindow, geo...
                WindowGrid.ReadSubWindowGeoCoords(afilename, ImageData, True, ReferenceHdr, True, refulx, reflry, reflrx, refuly, -9999, -9999, -9999)
            Else
                ' replace missing value by other ...
                WindowGrid.ReadSubWindowGeoCoords(afilename, ImageData, True, ReferenceHdr, True, refulx, reflry, reflrx, refuly, MissingValueFrom, MissingValueTo, MissingValueOut)
            End If

        End If

    End Sub
    ''' <summary>
    ''' Int32 overload; same containment rule, window corners and missing-value defaults as the
    ''' Single version.
    ''' </summary>
    Public Shared Sub ReadClipResampleAnyBilImageTo1DArray(ByVal afilename As String, ByVal ReferenceHdr As gisTypes.BilHeader, ByRef ImageData As Int32(), Optional ByVal MissingValueFrom As Integer = -9999999, Optional ByVal MissingValueTo As Integer = -9999999, Optional ByVal MissingValueOut As Integer = -9999)
        '--- Read image header and convert to geo-coords --- 
        ' Ref bil file
        Dim refulx, refuly, reflrx, reflry As Double
        Dim srculx, srculy, srclrx, srclry As Double

        refulx = ReferenceHdr.ulxmap
        reflrx = Math.Round((ReferenceHdr.ulxmap + ((ReferenceHdr.ncols - 1) * ReferenceHdr.xdim)), 5)
        refuly = ReferenceHdr.ulymap
        reflry = Math.Round((ReferenceHdr.ulymap - ((ReferenceHdr.nrows - 1) * ReferenceHdr.ydim)), 5)
        Dim reflrx2 As Double = Math.Round(ReferenceHdr.ulxmap + ReferenceHdr.ncols * ReferenceHdr.xdim, 5)
        Dim reflry2 As Double = Math.Round(ReferenceHdr.ulymap - ReferenceHdr.nrows * ReferenceHdr.ydim, 5)
        Dim srcHdr As gisTypes.BilHeader = ReadBilOrFloat_Headerfile(afilename)
        '--- check for overlap in coords ...
        srculx = srcHdr.ulxmap
        srclrx = Math.Round(srcHdr.ulxmap + (srcHdr.ncols * srcHdr.xdim), 5)
        srculy = srcHdr.ulymap
        srclry = Math.Round(srcHdr.ulymap - (srcHdr.nrows * srcHdr.ydim), 5)
        If Not (srculx <= refulx And srclrx >= reflrx2 And srclry <= reflry2 And srculy >= refuly) Then
            '--- Source and reference do not overlap ---
            ImageData = Nothing
        Else
            If MissingValueFrom = -9999999 And MissingValueTo = -9999999 Then
                ' read subwindow, geo...
                WindowGrid.ReadSubWindowGeoCoords(afilename, ImageData, True, ReferenceHdr, True, refulx, reflry, reflrx, refuly, -9999, -9999, -9999)
            Else
                ' replace missing value by other ...
                WindowGrid.ReadSubWindowGeoCoords(afilename, ImageData, True, ReferenceHdr, True, refulx, reflry, reflrx, refuly, MissingValueFrom, MissingValueTo, MissingValueOut)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Reads any supported BIL or float image into Singles by branching on nbits. Values of 8, 1,
    ''' 16 and 32 go through the typed ReadBilImageTo1Darray overloads and are then widened; 33 is
    ''' read directly by ReadFloatImageTo1D_FloatArray. Any other nbits leaves aDataArray as nrows ×
    ''' ncols zeros.
    ''' </summary>
    Public Shared Function ReadAnyBilImageTo1D_FloatArray(ByVal afilename As String, ByRef aDataArray() As Single)
        Dim abilhdr As gisTypes.BilHeader = ReadBilOrFloat_Headerfile(afilename)
        ReDim aDataArray(abilhdr.nrows * abilhdr.ncols - 1)
        ' The typed readers each reread the header with ReadBil_HeaderFile and ReDim the array
        ' they receive, so the preallocations of aUint8 and similar buffers in these branches are
        ' replaced.
        If abilhdr.nbits = 8 Then
            Dim aUint8() As Byte
            ReDim aUint8(abilhdr.nrows * abilhdr.ncols - 1)
            'data is in the form of bytes
            ReadBilImageTo1Darray(afilename, aUint8)
            For i As Integer = 0 To (abilhdr.nrows * abilhdr.ncols - 1)
                aDataArray(i) = aUint8(i)
            Next
        ElseIf abilhdr.nbits = 1 Then
            Dim aUint8() As Byte
            ReDim aUint8(abilhdr.nrows * abilhdr.ncols - 1)
            'data is in the form of bytes
            ReadBilImageTo1Darray(afilename, aUint8, True)
            ' Each byte from the 1-bit read is negated, so 1 becomes -1 and 0 stays 0.
            For i As Integer = 0 To (abilhdr.nrows * abilhdr.ncols - 1)
                aDataArray(i) = aUint8(i) * -1
            Next
        ElseIf abilhdr.nbits = 16 Then
            Dim aInt16() As Short
            ReDim aInt16(abilhdr.nrows * abilhdr.ncols - 1)
            ReadBilImageTo1Darray(afilename, aInt16)
            For i As Integer = 0 To (abilhdr.nrows * abilhdr.ncols - 1)
                aDataArray(i) = aInt16(i)
            Next
        ElseIf abilhdr.nbits = 32 Then
            Dim aInt32() As Integer
            ReDim aInt32(abilhdr.nrows * abilhdr.ncols - 1)
            ReadBilImageTo1Darray(afilename, aInt32)
            For i As Integer = 0 To (abilhdr.nrows * abilhdr.ncols - 1)
                aDataArray(i) = aInt32(i)
            Next
        ElseIf abilhdr.nbits = 33 Then
            Dim temparr(abilhdr.nrows * abilhdr.ncols - 1) As Single
            ' The float path reads straight into aDataArray, because the element type already
            ' matches.
            ReadFloatImageTo1D_FloatArray(afilename, aDataArray)
        End If

    End Function
    ''' <summary>
    ''' Double version of the dispatcher; every source type, including Int32 and Single, converts to
    ''' Double exactly.
    ''' </summary>
    Public Shared Function ReadAnyBilImageTo1D_DoubleArray(ByVal afilename As String, ByRef aDataArray() As Double)
        Dim abilhdr As gisTypes.BilHeader = ReadBilOrFloat_Headerfile(afilename)
        ReDim aDataArray(abilhdr.nrows * abilhdr.ncols - 1)
        If abilhdr.nbits = 8 Then
            Dim aUint8() As Byte
            ReDim aUint8(abilhdr.nrows * abilhdr.ncols - 1)
            'data is in the form of bytes
            ReadBilImageTo1Darray(afilename, aUint8)
            For i As Integer = 0 To (abilhdr.nrows * abilhdr.ncols - 1)
                aDataArray(i) = aUint8(i)
            Next
        ElseIf abilhdr.nbits = 1 Then
            Dim aUint8() As Byte
            ReDim aUint8(abilhdr.nrows * abilhdr.ncols - 1)
            'data is in the form of bytes
            ReadBilImageTo1Darray(afilename, aUint8, True)
            For i As Integer = 0 To (abilhdr.nrows * abilhdr.ncols - 1)
                aDataArray(i) = aUint8(i) * -1
            Next

        ElseIf abilhdr.nbits = 16 Then
            Dim aInt16() As Short
            ReDim aInt16(abilhdr.nrows * abilhdr.ncols - 1)
            ReadBilImageTo1Darray(afilename, aInt16)
            For i As Integer = 0 To (abilhdr.nrows * abilhdr.ncols - 1)
                aDataArray(i) = aInt16(i)
            Next
        ElseIf abilhdr.nbits = 32 Then
            Dim aInt32() As Integer
            ReDim aInt32(abilhdr.nrows * abilhdr.ncols - 1)
            ReadBilImageTo1Darray(afilename, aInt32)
            For i As Integer = 0 To (abilhdr.nrows * abilhdr.ncols - 1)
                aDataArray(i) = aInt32(i)
            Next
        ElseIf abilhdr.nbits = 33 Then
            ' Unlike the Single dispatcher, float data is read into a temporary Single array and
            ' then widened element by element.
            Dim temparr(abilhdr.nrows * abilhdr.ncols - 1) As Single
            ReadFloatImageTo1D_FloatArray(afilename, temparr)
            For i As Integer = 0 To (abilhdr.nrows * abilhdr.ncols - 1)
                aDataArray(i) = temparr(i)
            Next
        End If
    End Function
    ''' <summary>
    ''' Short version of the dispatcher. 8-bit, 1-bit and 16-bit values fit directly, while 32-bit
    ''' and float values are clamped to the Short range.
    ''' </summary>
    Public Shared Function ReadAnyBilImageTo1D_ShortArray(ByVal afilename As String, ByRef aDataArray() As Short)
        Dim abilhdr As gisTypes.BilHeader = ReadBilOrFloat_Headerfile(afilename)
        ReDim aDataArray(abilhdr.nrows * abilhdr.ncols - 1)
        If abilhdr.nbits = 8 Then

            Dim aUint8() As Byte
            ReDim aUint8(abilhdr.nrows * abilhdr.ncols - 1)
            'data is in the form of bytes
            ReadBilImageTo1Darray(afilename, aUint8)
            For i As Integer = 0 To (abilhdr.nrows * abilhdr.ncols - 1)
                aDataArray(i) = aUint8(i)
            Next
        ElseIf abilhdr.nbits = 1 Then
            Dim aUint8() As Byte
            ReDim aUint8(abilhdr.nrows * abilhdr.ncols - 1)
            'data is in the form of bytes
            ReadBilImageTo1Darray(afilename, aUint8, True)
            For i As Integer = 0 To (abilhdr.nrows * abilhdr.ncols - 1)
                aDataArray(i) = aUint8(i) * -1
            Next
        ElseIf abilhdr.nbits = 16 Then
            Dim aInt16() As Short
            ReDim aInt16(abilhdr.nrows * abilhdr.ncols - 1)
            ReadBilImageTo1Darray(afilename, aInt16)
            For i As Integer = 0 To (abilhdr.nrows * abilhdr.ncols - 1)
                aDataArray(i) = aInt16(i)
            Next
        ElseIf abilhdr.nbits = 32 Then
            Dim aInt32() As Integer
            ReDim aInt32(abilhdr.nrows * abilhdr.ncols - 1)
            ReadBilImageTo1Darray(afilename, aInt32)
            For i As Integer = 0 To (abilhdr.nrows * abilhdr.ncols - 1)
                ' Clamping: 40000 becomes 32767 and -50000 becomes -32768; values in range are
                ' copied unchanged.
                If aInt32(i) > Short.MaxValue Then
                    aDataArray(i) = Short.MaxValue
                ElseIf aInt32(i) < Short.MinValue Then
                    aDataArray(i) = Short.MinValue
                Else
                    aDataArray(i) = aInt32(i)
                End If
            Next
        ElseIf abilhdr.nbits = 33 Then
            Dim temparr(abilhdr.nrows * abilhdr.ncols - 1) As Single
            ReadFloatImageTo1D_FloatArray(afilename, temparr)
            For i As Integer = 0 To (abilhdr.nrows * abilhdr.ncols - 1)
                ' Floats at or beyond the limits are clamped rather than rounded, so 32767.4
                ' becomes 32767 here.
                If temparr(i) >= Short.MaxValue Then
                    aDataArray(i) = Short.MaxValue
                ElseIf temparr(i) <= Short.MinValue Then
                    aDataArray(i) = Short.MinValue
                Else
                    ' The implicit Single-to-Short conversion rounds to the nearest integer with
                    ' ties to even, so 2.5 becomes 2 and 3.5 becomes 4.
                    aDataArray(i) = temparr(i)
                End If
            Next
        End If

    End Function
#End Region

End Class
