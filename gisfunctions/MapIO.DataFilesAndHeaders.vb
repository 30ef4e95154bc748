' Reads raster data files and their text headers into .NET arrays and header structures. The
' header readers build a gisTypes.BilHeader from a ".hdr" file beside the image, with values from
' a ".blw" file overriding the pixel size and origin. Callers then use that header to size arrays
' or drive row-by-row reads. Generic_Read_ImageHeader and ReadBilOrFloat_Headerfile try the BIL
' reader first and fall back to other header readers when xdim comes back as zero. The bulk
' readers expect the caller to have allocated the target array to the exact pixel count, because
' the number of values read equals the array length.
Imports System.IO

Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

Partial Public Class MapIO

#Region " generic code for writing wavearrays to disk arrays"
    ''' <summary>
    ''' Reads a 32-bit integer raster into a flat row-major array sized nrows*ncols from its header,
    ''' then swaps byte order when the header says "M". For example, a big-endian value of 1 is read
    ''' as 16777216 (bytes 00 00 00 01 taken little-endian), and reversing the four bytes restores
    ''' 1.
    ''' </summary>
    Public Shared Function ReadIntegerImageTo1D_IntegerArray(ByVal afilename As String, ByRef aDataArray() As Integer)
        Dim lcHdr As gisTypes.BilHeader
        Dim lcCounter As Integer
        Dim lcBytes() As Byte
        Dim lcByte0 As Byte
        Dim lcByte1 As Byte
        Dim lcByte2 As Byte
        Dim lcByte3 As Byte
        lcHdr = ReadBil_HeaderFile(afilename)
        ' The array must be sized before ReadIntegerDataFileTo1dArray runs, since FileGet fills
        ' exactly as many elements as the array holds.
        ReDim aDataArray(lcHdr.nrows * lcHdr.ncols - 1)
        ReadIntegerDataFileTo1dArray(afilename, aDataArray)
        ' A "byteorder" value other than M or m, including an empty one from a missing header,
        ' leaves the values as FileGet read them.
        If (lcHdr.byteorder = "M" Or lcHdr.byteorder = "m") Then
            For lcCounter = 0 To lcHdr.nrows * lcHdr.ncols - 1
                lcBytes = BitConverter.GetBytes(aDataArray(lcCounter))
                lcByte0 = lcBytes(0)
                lcByte1 = lcBytes(1)
                lcByte2 = lcBytes(2)
                lcByte3 = lcBytes(3)
                lcBytes(0) = lcByte3
                lcBytes(1) = lcByte2
                lcBytes(2) = lcByte1
                lcBytes(3) = lcByte0
                aDataArray(lcCounter) = BitConverter.ToInt32(lcBytes, 0)
            Next
        End If
    End Function
    ''' <summary>
    ''' Reads raw bytes starting at the 1-based byte position given by offset, so the default of 1
    ''' means the start of the file; the array length sets how many bytes are read.
    ''' </summary>
    Public Shared Function ReadImgDataFileTo1dArray(ByVal afilename As String, ByRef aByteArray() As Byte, Optional ByVal offset As Integer = 1)

        'make sure you defined aByteArray the appropriate size before calling this function
        Dim filenum As Integer
        filenum = FreeFile()
        FileOpen(filenum, afilename, OpenMode.Binary, OpenAccess.Read, OpenShare.LockWrite)
        ' Passing False for ArrayIsDynamic makes FileGet read only element data, with no array
        ' descriptor expected in the file.
        FileGet(filenum, aByteArray, offset, False)
        FileClose(filenum)
        Return True
    End Function
    ''' <summary>
    ''' Expands one byte into eight 0/1 values with the most significant bit at index 0, by repeated
    ''' halving that fills the array from index 7 down. For 6, the halving gives bit7=0 (6/2=3
    ''' exactly), bit6=1 (3/2=1.5), bit5=1 (1/2=0.5), and the rest 0, giving 0,0,0,0,0,1,1,0.
    ''' </summary>
    Public Shared Function ConvertByteToBits(ByVal abyte As Byte) As Byte()
        Dim lcByteInBits As Byte()
        Dim lcTempByteVal As Integer
        Dim lcRemainder As Double
        Dim SPByteValue As Double

        SPByteValue = abyte
        ReDim lcByteInBits(7)
        For lcTempByteVal = 7 To 0 Step -1
            ' A fractional part in this halved value marks an odd value, meaning the current low
            ' bit is 1.
            lcRemainder = SPByteValue / 2

            ' Int drops the fraction, which shifts the value right one bit for the next pass.
            SPByteValue = Int((SPByteValue) / 2)

            If (lcRemainder - Int(lcRemainder)) <> 0 Then
                lcRemainder = 1
            Else
                lcRemainder = 0
            End If
            lcByteInBits(lcTempByteVal) = lcRemainder
        Next
        Return lcByteInBits
    End Function
    ''' <summary>
    ''' Unpacks a 1-bit-per-pixel raster into one byte per pixel at index row*ncols+column. Each row
    ''' occupies bandrowbytes bytes in the file, and its bits are taken MSB first. For example, with
    ''' ncols=10 and bandrowbytes=2, sixteen bits are unpacked per row, and the last six are padding
    ''' that is skipped.
    ''' </summary>
    Public Shared Function ReadImgDataFileTo1dArray(ByVal afilename As String, ByRef aByteArray() As Byte, ByVal ahdr As gisTypes.BilHeader, Optional ByVal offset As Integer = 1)

        Dim fs As New FileStream(afilename, FileMode.Open, FileAccess.Read)
        Dim r As New BinaryReader(fs)
        Dim lcBytes(ahdr.bandrowbytes - 1) As Byte
        Dim lcBitsInByte() As Byte
        Dim lcBitCounter As Integer
        Dim lcPixelCounter As Integer
        Dim lcByteCounter As Integer

        For lcRowCounter = 0 To ahdr.nrows - 1
            ' Reading a full bandrowbytes every row keeps the stream aligned to the next row even
            ' when the padding bits go unused.
            r.Read(lcBytes, 0, ahdr.bandrowbytes)
            lcPixelCounter = 0

            For lcByteCounter = 0 To lcBytes.GetUpperBound(0)
                lcBitsInByte = ConvertByteToBits(lcBytes(lcByteCounter))
                lcBitCounter = 0
                Do While lcBitCounter <= 7
                    ' Stops at the row's last column so padding bits are never written into the
                    ' next row's cells.
                    If lcPixelCounter > ahdr.ncols - 1 Then Exit Do
                    aByteArray((lcRowCounter * ahdr.ncols) + lcPixelCounter) = lcBitsInByte(lcBitCounter)
                    lcPixelCounter = lcPixelCounter + 1
                    lcBitCounter = lcBitCounter + 1
                Loop
                ' Once the row is full, the remaining bytes in the row buffer hold only padding.
                If (lcPixelCounter >= ahdr.ncols) Then Exit For
            Next
        Next
        fs.Close()
        Return True
    End Function
    ''' <summary>
    ''' The Short overload reads from the start of the file with no explicit position. The element
    ''' count comes from the array the caller allocated.
    ''' </summary>
    Private Shared Function ReadImgDataFileTo1dArray(ByVal afilename As String, ByRef aByteArray() As Short, Optional ByVal offset As Integer = 1)

        'make sure you defined aByteArray the appropriate size before calling this function
        Dim filenum As Integer
        filenum = FreeFile()
        FileOpen(filenum, afilename, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
        FileGet(filenum, aByteArray)
        FileClose(filenum)
        Return True
    End Function
    Private Shared Function ReadImgDataFileTo1dArray(ByVal afilename As String, ByRef aByteArray() As Integer, Optional ByVal offset As Integer = 1)

        'make sure you defined aByteArray the appropriate size before calling this function
        Dim filenum As Integer
        filenum = FreeFile()
        FileOpen(filenum, afilename, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
        FileGet(filenum, aByteArray)
        FileClose(filenum)
        Return True
    End Function
    ''' <summary>
    ''' Fills a caller-sized two-dimensional byte array from the whole file, starting at its first
    ''' byte.
    ''' </summary>
    Public Shared Function ReadByteDataFileTo2dArray(ByVal afilename As String, ByRef aByteArray(,) As Byte)
        'make sure you defined aByteArray the appropriate size before calling this function
        Dim filenum As Integer
        filenum = FreeFile()
        FileOpen(filenum, afilename, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
        FileGet(filenum, aByteArray)
        FileClose(filenum)
        Return True
    End Function

    Private Shared Function ReadDataFileTo2dArray(ByVal afilename As String, ByRef aShortArray(,) As Short)

        'make sure you defined aByteArray the appropriate size before calling this function
        Dim filenum As Integer
        filenum = FreeFile()
        FileOpen(filenum, afilename, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
        FileGet(filenum, aShortArray)
        FileClose(filenum)
        Return True
    End Function
    ''' <summary>
    ''' Same 1-bit unpacking as the flat version, but stores pixels as (column, row). The array's
    ''' first dimension must therefore cover ncols and the second nrows.
    ''' </summary>
    Private Shared Function ReadDataFileTo2dArray(ByVal afilename As String, ByRef aByteArray(,) As Byte, ByVal ahdr As gisTypes.BilHeader)

        Dim fs As New FileStream(afilename, FileMode.Open, FileAccess.Read)
        Dim r As New BinaryReader(fs)
        Dim lcBytes(ahdr.bandrowbytes - 1) As Byte
        Dim lcBitsInByte() As Byte
        Dim lcBitCounter As Integer
        Dim lcPixelCounter As Integer
        Dim lcByteCounter As Integer

        For lcRowCounter = 0 To ahdr.nrows - 1
            r.Read(lcBytes, 0, ahdr.bandrowbytes)
            lcPixelCounter = 0
            For lcByteCounter = 0 To lcBytes.GetUpperBound(0)
                lcBitsInByte = ConvertByteToBits(lcBytes(lcByteCounter))
                lcBitCounter = 0
                Do While lcBitCounter <= 7
                    If lcPixelCounter > ahdr.ncols - 1 Then Exit Do
                    aByteArray(lcPixelCounter, lcRowCounter) = lcBitsInByte(lcBitCounter)
                    lcPixelCounter = lcPixelCounter + 1
                    lcBitCounter = lcBitCounter + 1
                Loop
                If (lcPixelCounter >= ahdr.ncols) Then Exit For
            Next
        Next
        fs.Close()
        Return True
    End Function
    ''' <summary>
    ''' Same unpacking, stored as (row, column). Only the index order differs from
    ''' ReadDataFileTo2dArray with a header.
    ''' </summary>
    Private Shared Function ReadDataFileTo2dArrayRC(ByVal afilename As String, ByRef aByteArray(,) As Byte, ByVal ahdr As gisTypes.BilHeader)

        Dim fs As New FileStream(afilename, FileMode.Open, FileAccess.Read)
        Dim r As New BinaryReader(fs)
        Dim lcBytes(ahdr.bandrowbytes - 1) As Byte
        Dim lcBitsInByte() As Byte
        Dim lcBitCounter As Integer
        Dim lcPixelCounter As Integer
        Dim lcByteCounter As Integer

        For lcRowCounter = 0 To ahdr.nrows - 1
            r.Read(lcBytes, 0, ahdr.bandrowbytes)
            lcPixelCounter = 0
            For lcByteCounter = 0 To lcBytes.GetUpperBound(0)
                lcBitsInByte = ConvertByteToBits(lcBytes(lcByteCounter))
                lcBitCounter = 0
                Do While lcBitCounter <= 7
                    If lcPixelCounter > ahdr.ncols - 1 Then Exit Do
                    aByteArray(lcRowCounter, lcPixelCounter) = lcBitsInByte(lcBitCounter)
                    lcPixelCounter = lcPixelCounter + 1
                    lcBitCounter = lcBitCounter + 1
                Loop
                If (lcPixelCounter >= ahdr.ncols) Then Exit For
            Next
        Next
        fs.Close()
        Return True
    End Function
    ''' <summary>
    ''' Opened without an explicit access or share mode, unlike the Short and Byte readers above.
    ''' The value count again comes from the array's allocated size.
    ''' </summary>
    Private Shared Function ReadDataFileTo2dArray(ByVal afilename As String, ByRef aIntegerArray(,) As Integer)
        'make sure you defined aShortArray the appropriate size before calling this function
        Dim filenum As Integer
        filenum = FreeFile()
        FileOpen(filenum, afilename, OpenMode.Binary)
        FileGet(filenum, aIntegerArray)
        FileClose(filenum)

        Return True
    End Function
    Public Shared Function ReadDataFileTo2dArray(ByVal afilename As String, ByRef aByteArray(,) As Byte)
        'make sure you defined aShortArray the appropriate size before calling this function
        Dim filenum As Integer
        filenum = FreeFile()
        FileOpen(filenum, afilename, OpenMode.Binary)
        FileGet(filenum, aByteArray)
        FileClose(filenum)

        Return True
    End Function
    Private Shared Function ReadDataFileTo2dArray(ByVal afilename As String, ByRef aLongArray(,) As Long)
        'make sure you defined aShortArray the appropriate size before calling this function
        Dim filenum As Integer
        filenum = FreeFile()
        FileOpen(filenum, afilename, OpenMode.Binary)
        FileGet(filenum, aLongArray)
        FileClose(filenum)
        Return True
    End Function
    Private Shared Function ReadDataFileTo2dArray(ByVal afilename As String, ByRef aSingleArray(,) As Single)
        'make sure you defined aShortArray the appropriate size before calling this function
        Dim filenum As Integer
        filenum = FreeFile()
        FileOpen(filenum, afilename, OpenMode.Binary)
        FileGet(filenum, aSingleArray)
        FileClose(filenum)
        Return True
    End Function
    Private Shared Function ReadFloatDataFileTo1dArray(ByVal afilename As String, ByRef aFloatArray() As Single)
        'make sure you defined aByteArray the appropriate size before calling this function
        Dim filenum As Integer
        filenum = FreeFile()
        FileOpen(filenum, afilename, OpenMode.Binary)
        FileGet(filenum, aFloatArray)
        FileClose(filenum)
        Return True
    End Function
    ''' <summary>
    ''' Used by ReadIntegerImageTo1D_IntegerArray, which sizes the array from the header and swaps
    ''' byte order afterwards when needed.
    ''' </summary>
    Private Shared Function ReadIntegerDataFileTo1dArray(ByVal afilename As String, ByRef aIntegerArray() As Integer)
        'make sure you defined aShortArray the appropriate size before calling this function
        Dim filenum As Integer
        filenum = FreeFile()
        FileOpen(filenum, afilename, OpenMode.Binary)
        FileGet(filenum, aIntegerArray)
        FileClose(filenum)
        Return True
    End Function
    ''' <summary>
    ''' Reads the whole file into a caller-sized flat byte array from the first byte.
    ''' </summary>
    Public Shared Function Read_Byte_Data_File_To_Array(ByVal afilename As String, ByRef aByteArray() As Byte)

        Dim filenum As Integer
        filenum = FreeFile()
        FileOpen(filenum, afilename, OpenMode.Binary)
        FileGet(filenum, aByteArray)
        FileClose(filenum)
        Return True
    End Function

#End Region

#Region "ReadImgHeaders"

    ''' <summary>
    ''' Identifies the header type and returns "bil", "flt" or "windisp", filling abilhdr along the
    ''' way. The BIL reader runs first, and the float reader runs only if the BIL header came back
    ''' with xdim 0. The Windisp check runs last either way and overwrites abilhdr when it finds a
    ''' non-zero DX. If nothing matches, the returned string is never assigned.
    ''' </summary>
    Public Function Generic_Read_ImageHeader(ByVal inputfile As String, ByRef abilhdr As gisTypes.BilHeader) As String
        Dim lcFileType As String
        Dim lcWindispHdr As gisTypes.WindispHeader
        Dim lcMapIO As New MapIO
        Dim lcDTypes As New ConvertImgDataTypes
        abilhdr = ReadBil_HeaderFile(inputfile)
        ' A zero xdim is the signal that no usable BIL header was found, as ReadBil_HeaderFile
        ' returns an empty header when the .hdr file is missing.
        If abilhdr.xdim = 0 Then
            abilhdr = ReadFlt_HeaderFile(inputfile)
            If abilhdr.xdim <> 0 Then
                lcFileType = "flt"
            End If
        Else
            lcFileType = "bil"
        End If
        lcWindispHdr = ReadWindispheader(inputfile)
        ' Windisp wins even over a BIL or float header already found, because it is tested after
        ' them and replaces abilhdr.
        If lcWindispHdr.DX <> 0 Then
            lcDTypes.ConvertWindispHeader2BilHeader(lcWindispHdr, abilhdr)
            lcFileType = "windisp"
        End If
        Return (lcFileType)

    End Function
    ''' <summary>
    ''' Returns the BIL header if its xdim is non-zero, otherwise the float header. If both give
    ''' xdim 0, the function result is left at its default value.
    ''' </summary>
    Public Shared Function ReadBilOrFloat_Headerfile(ByVal bilFile As String) As gisTypes.BilHeader
        Dim lcTempHdr As gisTypes.BilHeader

        lcTempHdr = ReadBil_HeaderFile(bilFile)
        If lcTempHdr.xdim = 0 Then
            lcTempHdr = ReadFlt_HeaderFile(bilFile)
            If lcTempHdr.xdim = 0 Then
                Exit Function
            End If
        End If
        ReadBilOrFloat_Headerfile = lcTempHdr
    End Function
    ''' <summary>
    ''' Builds an in-memory single-band BIL header for a grid covering the given map corners. The
    ''' upper-left corner becomes the origin, and both pixel dimensions equal outpixelsize.
    ''' </summary>
    Public Shared Function ReadBil_Header_FromMapLimitsAndPixelSize(ByVal ulxgeo As Double, ByVal ulygeo As Double, ByVal lrxgeo As Double, ByVal lrygeo As Double, ByVal outpixelsize As Double) As gisTypes.BilHeader
        Dim lcTempHdr As gisTypes.BilHeader
        lcTempHdr.ulxmap = ulxgeo
        lcTempHdr.ulymap = ulygeo
        ' Column and row counts come from ProgrammingUtilities, given the longitude and latitude
        ' ranges and the pixel size.
        lcTempHdr.ncols = ProgrammingUtilities.CalcNumColsFromMinMaxLongitude(lrxgeo, ulxgeo, outpixelsize)
        lcTempHdr.nrows = ProgrammingUtilities.CalcNumRowsFromMinMaxLatitude(ulygeo, lrygeo, outpixelsize)
        lcTempHdr.xdim = outpixelsize
        lcTempHdr.ydim = outpixelsize
        If lcTempHdr.bandrowbytes <> 0 Then
            lcTempHdr.bandrowbytes = lcTempHdr.ncols
            lcTempHdr.totalrowbytes = lcTempHdr.ncols
        End If
        lcTempHdr.nbands = 1
        lcTempHdr.layout = "BIL"
        ReadBil_Header_FromMapLimitsAndPixelSize = lcTempHdr
    End Function
    ''' <summary>
    ''' Parses the text header for a BIL file and returns its fields, leaving any key that is absent
    ''' at its default value. A world file, when one is present, then replaces xdim, ydim, ulxmap
    ''' and ulymap. If the .hdr file is missing, the header comes back empty, with xdim 0.
    ''' </summary>
    Public Shared Function ReadBil_HeaderFile(ByVal bilFile As String) As gisTypes.BilHeader
        Dim lcBilHdr As New gisTypes.BilHeader
        Dim lcDecimals As Integer
        '*   Purpose: Reads in the header file for the specified BIL file.
        '*   Returns: lcBilHdr
        Dim filenum As Integer
        Dim lcLine As String
        Dim lcRecsRead As Integer
        Dim lcSplitLine() As String
        Dim lcHDRFile As String
        Dim lcBLWFile As String
        Dim lcCounter As Integer
        Dim lcRegionDecimalSeparator As String
        '*  Build the header and blw filenames
        lcDecimals = 5
        ' Companion names come from replacing the last three characters of the path, so
        ' "scene.bil" becomes "scene.hdr" and "scene.blw". This assumes a three-letter extension.
        lcHDRFile = Microsoft.VisualBasic.Left(bilFile, Len(bilFile) - 3) & "hdr"
        lcBLWFile = Microsoft.VisualBasic.Left(bilFile, Len(bilFile) - 3) & "blw"
        ' The region's decimal separator is used to rewrite numeric strings before parsing, so
        ' that "0.5" still parses where the comma is the decimal mark.
        lcRegionDecimalSeparator = ProgrammingUtilities.GetRegionDecimalSeparator()
        '*  Does the header exist?
        If File.Exists(lcHDRFile) = False Then
            ReadBil_HeaderFile = lcBilHdr
            Return lcBilHdr
        End If

        '*  Open the header file for reading
        filenum = FreeFile()
        FileOpen(filenum, lcHDRFile, OpenMode.Input)
        '*  Go until the end of the file
        Do While Not EOF(filenum)
            lcLine = LineInput(filenum)
            '*   Did we read in a blank line then skip it
            If (lcLine = "") Then
            Else
                ' Keys and values are separated by single spaces, so runs of spaces produce empty
                ' tokens between them.
                lcSplitLine = lcLine.Split(" ")
                '*   Need to make sure that all blanks are removed.  Occasionally,
                '*    a blank is inserted into the middle of the array.
                For lcCounter = 1 To lcSplitLine.GetLength(0) - 1
                    If (lcSplitLine(lcCounter) = "") Then
                    Else
                        lcSplitLine(1) = lcSplitLine(lcCounter)
                    End If
                Next

                ' A line with only a key, and no space, has no value slot and is ignored.
                If lcSplitLine.GetUpperBound(0) < 1 Then
                    '*     We have blank lines between the HDR info.  This is to skip them
                Else
                    Select Case lcSplitLine(0).ToLower
                        ' Text-valued keys are matched before the numeric check, since values such
                        ' as "M" or "BIL" would fail IsNumeric.
                        Case "byteorder"
                            lcBilHdr.byteorder = lcSplitLine(1)
                            lcRecsRead = lcRecsRead + 1
                        Case "layout"
                            lcBilHdr.layout = lcSplitLine(1)
                            lcRecsRead = lcRecsRead + 1
                    End Select
                    lcSplitLine(1) = ProgrammingUtilities.CheckAndFixNumericStringSystemDecimal(lcSplitLine(1), lcRegionDecimalSeparator)

                    ' Numeric keys whose value does not parse are skipped, leaving that field at
                    ' its default.
                    If IsNumeric(lcSplitLine(1)) = True Then
                        Select Case lcSplitLine(0).ToLower
                            Case "nbits"
                                lcBilHdr.nbits = lcSplitLine(1)
                                lcRecsRead = lcRecsRead + 1
                            Case "xdim" 'made change from bil hdr to flt hdr
                                ' Map coordinates and pixel sizes are rounded to five decimal
                                ' places.
                                lcBilHdr.xdim = Math.Round(CType(lcSplitLine(1), Double), lcDecimals)
                                lcRecsRead = lcRecsRead + 1
                            Case "ydim" 'made change from bil hdr to flt hdr
                                lcBilHdr.ydim = Math.Round(CType(lcSplitLine(1), Double), lcDecimals)
                                lcRecsRead = lcRecsRead + 1
                            Case "ncols"
                                lcBilHdr.ncols = lcSplitLine(1)
                                lcRecsRead = lcRecsRead + 1
                            Case "nrows"
                                lcBilHdr.nrows = lcSplitLine(1)
                                lcRecsRead = lcRecsRead + 1
                            Case "nbands"
                                lcBilHdr.nbands = lcSplitLine(1)
                                lcRecsRead = lcRecsRead + 1
                            Case "ulxmap" 'made change from bil hdr to flt hdr
                                lcBilHdr.ulxmap = Math.Round(CType(lcSplitLine(1), Double), lcDecimals)
                                lcRecsRead = lcRecsRead + 1
                            Case "ulymap" 'made change from bil hdr to flt hdr
                                lcBilHdr.ulymap = Math.Round(CType(lcSplitLine(1), Double), lcDecimals)
                                lcRecsRead = lcRecsRead + 1
                            Case "bandrowbytes"
                                ' The header text is converted through Double before being
                                ' assigned to the field.
                                lcBilHdr.bandrowbytes = CType(lcSplitLine(1), Double) 'changed from int32 to Double
                                lcRecsRead = lcRecsRead + 1
                            Case "totalrowbytes"
                                lcBilHdr.totalrowbytes = CType(lcSplitLine(1), Double) 'changed from in32 to Double
                                lcRecsRead = lcRecsRead + 1
                            Case "bandgapbytes"
                                lcBilHdr.bandgapbytes = CType(lcSplitLine(1), Double) 'changed from int32 to Double
                                lcRecsRead = lcRecsRead + 1
                            Case Else
                        End Select
                    End If
                End If
            End If
        Loop
        FileClose(filenum)

        '*  BLW file next
        If File.Exists(lcBLWFile) = True Then
            filenum = FreeFile()
            FileOpen(filenum, lcBLWFile, OpenMode.Input)
            lcLine = LineInput(filenum)
            lcLine = ProgrammingUtilities.CheckAndFixNumericStringSystemDecimal(lcLine, lcRegionDecimalSeparator)
            lcBilHdr.xdim = Math.Round(CType(lcLine, Double), lcDecimals)
            ' The second and third lines are read and discarded. The fourth line holds the y pixel
            ' size.
            lcLine = LineInput(filenum)
            lcLine = LineInput(filenum)
            lcLine = LineInput(filenum)
            lcLine = ProgrammingUtilities.CheckAndFixNumericStringSystemDecimal(lcLine, lcRegionDecimalSeparator)
            ' The y size is negated, so a world-file value of -0.01 becomes a ydim of 0.01. It is
            ' parsed as Single before rounding.
            lcBilHdr.ydim = Math.Round(-1 * CType(lcLine, Single), lcDecimals)
            lcLine = LineInput(filenum)
            lcLine = ProgrammingUtilities.CheckAndFixNumericStringSystemDecimal(lcLine, lcRegionDecimalSeparator)
            ' The fifth and sixth lines give the upper-left x and y map coordinates.
            lcBilHdr.ulxmap = Math.Round(CType(lcLine, Double), lcDecimals)
            lcLine = LineInput(filenum)
            lcLine = ProgrammingUtilities.CheckAndFixNumericStringSystemDecimal(lcLine, lcRegionDecimalSeparator)
            lcBilHdr.ulymap = Math.Round(CType(lcLine, Double), lcDecimals)
            FileClose(filenum)
        End If
        ReadBil_HeaderFile = lcBilHdr
    End Function

#End Region

End Class
