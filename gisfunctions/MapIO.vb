Imports System.IO
Imports gisTypes

''' <summary>
''' Methods for reading and writing raster files and their header files
''' </summary>
Partial Public Class MapIO
    ''' <summary>
    ''' Save the header in BIL format for a raster file
    ''' </summary>
    ''' <param name="afname">File name for the data file.  The header file gets the same name with the extension .hdr</param>
    ''' <param name="abilheader">The 'BilHeader' object that contains the raster header information to be written </param>
    Public Shared Sub WriteBilHeaderToFile(ByVal afname As String, ByVal abilheader As BilHeader)

        Dim pu As New ProgrammingUtilities

        ' The last four characters are cut off, so afname must end in a dot and a three-letter
        ' extension. For example, dem.bil gives dem.hdr.
        Dim hdrfilename As String = Left(afname, Len(afname) - 4) & ".hdr"

        Dim fs As New FileStream(hdrfilename, FileMode.Create, FileAccess.ReadWrite)
        Dim sw As New StreamWriter(fs)
        ' BinaryWriter always writes little-endian, which this header marks as I. That is the
        ' same letter ReadENVI2BILheader gives to ENVI byte order 0.
        sw.WriteLine("byteorder I")
        sw.WriteLine("layout " & abilheader.layout)
        sw.WriteLine("nbits " & abilheader.nbits)
        ' Negative nbits, which mark unsigned types, never get this line, and neither does 8.
        If abilheader.nbits > 8 AndAlso abilheader.nbits <> 33 AndAlso abilheader.nbits <> 65 Then sw.WriteLine("pixeltype signedint")
        sw.WriteLine("xdim " & abilheader.xdim)
        sw.WriteLine("ydim " & abilheader.ydim)
        sw.WriteLine("ncols " & abilheader.ncols)
        sw.WriteLine("nrows " & abilheader.nrows)
        sw.WriteLine("nbands " & abilheader.nbands)
        ' Software issues if 6 digit 
        sw.WriteLine("ulxmap " & pu.RoundToSignificant(abilheader.ulxmap, 5))
        sw.WriteLine("ulymap " & pu.RoundToSignificant(abilheader.ulymap, 5))

        ' Closing the writer flushes it and closes fs. Without this the header can be left
        ' empty or locked.
        sw.Close()
    End Sub
    ''' <summary>
    ''' Writes delimited text, one line per value, to afilename with its last four characters
    ''' replaced by .bil. The array is read row by row with ncols values per row. With ulxmap
    ''' 10, xdim 0.5, ulymap 50 and ydim 0.5, the first value is written at x 10.5, y 49.5.
    ''' </summary>
    Public Shared Sub WriteArrayToAsciiFile(ByVal afilename As String, ByVal delimiter As String, ByRef anImageArray() As Single, ByVal ahdr As BilHeader)
        Dim asciifilename As String = Left(afilename, Len(afilename) - 4) & ".bil"
        Dim fs As New FileStream(asciifilename, FileMode.Create, FileAccess.ReadWrite)
        Dim sw As New StreamWriter(fs)
        Dim ln As Integer = 0
        Dim col As Integer = 0
        Dim astringtowrite As String

        Dim ax, ay As Double
        sw.WriteLine("Longitude" & delimiter & "Latitude" & delimiter & "Value")
        For i = 0 To anImageArray.GetUpperBound(0)
            col = col + 1
            ' col is raised before this line, so the first value of a row sits one xdim east
            ' of ulxmap.
            ax = ahdr.ulxmap + col * ahdr.xdim 'changed col-1 to col (and ln)
            ' ln + 1 places the first row one ydim below ulymap. For example, 50 - 1 * 0.5
            ' gives 49.5.
            ay = ahdr.ulymap - (ln + 1) * ahdr.ydim

            ' The coordinates are taken before the wrap, so the last value of a row still gets
            ' that row's x and y. Only the next value moves to the next line.
            If col = ahdr.ncols Then
                col = 0
                ln = ln + 1
            End If

            ' ln reaches nrows only at the last value of row nrows. An array of exactly nrows
            ' * ncols values is therefore written in full.
            If ln <= ahdr.nrows Then
                astringtowrite = Math.Round(ax, 4) & delimiter & Math.Round(ay, 4) & delimiter & Math.Round(anImageArray(i), 4)
                sw.WriteLine(astringtowrite)

            End If
        Next
        sw.Close()
    End Sub
    ''' <summary>
    ''' Unlike the Single overload, this writes to afilename as given. Here col - 1 is used, so
    ''' the first value of each row sits at ulxmap itself.
    ''' </summary>
    Public Shared Sub WriteArrayToAsciiFile(ByVal afilename As String, ByVal delimiter As String, ByRef anImageArray() As Int16, ByVal ahdr As BilHeader)
        Dim fs As New FileStream(afilename, FileMode.Create, FileAccess.ReadWrite)
        Dim sw As New StreamWriter(fs)
        Dim ln As Integer = 0
        Dim col As Integer = 0
        Dim astringtowrite As String

        Dim ax, ay As Double
        sw.WriteLine("Longitude" & delimiter & "Latitude" & delimiter & "Value")
        For i = 0 To anImageArray.GetUpperBound(0)
            col = col + 1
            ax = ahdr.ulxmap + (col - 1) * ahdr.xdim
            ay = ahdr.ulymap - (ln + 1) * ahdr.ydim

            If col = ahdr.ncols Then
                col = 0
                ln = ln + 1
            End If

            If ln <= ahdr.nrows Then
                astringtowrite = Math.Round(ax, 4) & delimiter & Math.Round(ay, 4) & delimiter & Math.Round(anImageArray(i), 4)
                sw.WriteLine(astringtowrite)
            End If
        Next
        sw.Close()
    End Sub
    ''' <summary>
    ''' Save an image contained in a one dimensional array into an 8 bit bil file and write the header information into the hdr header file.
    ''' </summary>
    ''' <param name="afilename">Name of the bil data file - the extension will be replaced by .bil</param>
    ''' <param name="anImageArray">One dimensional array of data values</param>
    ''' <param name="abilheader">BilHeader object that contains the header information for the raster.</param>
    Public Shared Sub writeArrayToBilFile(ByVal afilename As String, ByRef anImageArray() As Byte, ByVal abilheader As BilHeader)
        ' Deleting these files first stops a world file or statistics from an earlier raster
        ' with the same base name from being read together with the new data.
        DeleteExistingBLW(afilename)
        ' The header file takes its bit depth from nbits, so nbits must be set before
        ' WriteBilHeaderToFile. Any nbits the caller gave is replaced.
        abilheader.nbits = 8
        WriteBilHeaderToFile(afilename, abilheader)
        Dim filename As String = Left(afilename, Len(afilename) - 4) & ".bil"
        ' FileMode.Create empties an existing file of this name.
        Dim myStream As New FileStream(filename, FileMode.Create, FileAccess.ReadWrite)
        Dim myWriter As New BinaryWriter(myStream)
        ' Values are written in array order with no padding. A 100 by 200 raster is 20000
        ' bytes here, 40000 as Int16 and 80000 as Int32.
        For i = 0 To anImageArray.GetUpperBound(0)
            myWriter.Write(anImageArray(i))
        Next
        myWriter.Close()
    End Sub
    ''' <summary>
    ''' Save an image contained in one dimensional array into a 16 bit bil file and write the header information into the hdr header file.
    ''' </summary>
    ''' <param name="afilename">Name of the bil data file - the extension will be replaced by .bil</param>
    ''' <param name="anImageArray">One dimensional array of data values</param>
    ''' <param name="abilheader">BilHeader object that contains the header information for the raster.</param>
    Public Shared Sub writeArrayToBilFile(ByVal afilename As String, ByRef anImageArray() As Int16, ByVal abilheader As BilHeader)
        DeleteExistingBLW(afilename)
        abilheader.nbits = 16
        WriteBilHeaderToFile(afilename, abilheader)
        Dim filename As String = Left(afilename, Len(afilename) - 4) & ".bil"
        Dim myStream As New FileStream(filename, FileMode.Create, FileAccess.ReadWrite)
        Dim myWriter As New BinaryWriter(myStream)
        For i = 0 To anImageArray.GetUpperBound(0)
            myWriter.Write(anImageArray(i))
        Next
        myWriter.Close()
    End Sub


    ''' <summary>
    ''' Save an image contained in one dimensional array into a 32 bit integer bil file and write the header information into the hdr header file.
    ''' </summary>
    ''' <param name="afilename">Name of the bil data file - the extension will be replaced by .bil</param>
    ''' <param name="anImageArray">One dimensional array of data values</param>
    ''' <param name="abilheader">BilHeader object that contains the header information for the raster.</param>
    Public Shared Sub writeArrayToBilFile(ByVal afilename As String, ByRef anImageArray() As Int32, ByVal abilheader As BilHeader)
        DeleteExistingBLW(afilename)
        abilheader.nbits = 32
        WriteBilHeaderToFile(afilename, abilheader)
        Dim filename As String = Left(afilename, Len(afilename) - 4) & ".bil"
        Dim myStream As New FileStream(filename, FileMode.Create, FileAccess.ReadWrite)
        Dim myWriter As New BinaryWriter(myStream)
        For i = 0 To anImageArray.GetUpperBound(0)
            myWriter.Write(anImageArray(i))
        Next
        myWriter.Close()
    End Sub

    ''' <summary>
    ''' Save an image contained in one dimensional array into a 64 bit integer bil file and write the header information into the hdr header file.
    ''' </summary>
    ''' <param name="afilename">Name of the bil data file - the extension will be replaced by .bil</param>
    ''' <param name="anImageArray">One dimensional array of data values</param>
    ''' <param name="abilheader">BilHeader object that contains the header information for the raster.</param>
    Public Shared Sub writeArrayToBilFile(ByVal afilename As String, ByRef anImageArray() As Int64, ByVal abilheader As BilHeader)
        DeleteExistingBLW(afilename)
        abilheader.nbits = 64
        WriteBilHeaderToFile(afilename, abilheader)
        Dim filename As String = Left(afilename, Len(afilename) - 4) & ".bil"
        Dim myStream As New FileStream(filename, FileMode.Create, FileAccess.ReadWrite)
        Dim myWriter As New BinaryWriter(myStream)
        For i = 0 To anImageArray.GetUpperBound(0)
            myWriter.Write(anImageArray(i))
        Next
        myWriter.Close()
    End Sub
    ''' <summary>
    ''' Save an image contained in one dimensional array into a bil file and write the header information into the hdr header file.  The header records nbits 33 for single precision floating point values.
    ''' </summary>
    ''' <param name="afilename">Name of the bil data file - the extension will be replaced by .bil</param>
    ''' <param name="anImageArray">One dimensional array of data values</param>
    ''' <param name="abilheader">BilHeader object that contains the header information for the raster.</param>
    Public Shared Sub writeArrayToBilFile(ByVal afilename As String, ByRef anImageArray() As Single, ByVal abilheader As BilHeader)
        DeleteExistingBLW(afilename)
        ' 33 is this library's tag for 4-byte Single values. 65 is its tag for 8-byte Double.
        abilheader.nbits = 33
        WriteBilHeaderToFile(afilename, abilheader)
        Dim filename As String = Left(afilename, Len(afilename) - 4) & ".bil"
        Dim myStream As New FileStream(filename, FileMode.Create, FileAccess.ReadWrite)
        Dim myWriter As New BinaryWriter(myStream)
        For i = 0 To anImageArray.GetUpperBound(0)
            myWriter.Write(anImageArray(i))
        Next
        myWriter.Close()
    End Sub
    ''' <summary>
    ''' Save an image contained in one dimensional array into a bil file and write the header information into the hdr header file.  The header records nbits 65 for double precision floating point values.
    ''' </summary>
    ''' <param name="afilename">Name of the bil data file - the extension will be replaced by .bil</param>
    ''' <param name="anImageArray">One dimensional array of data values</param>
    ''' <param name="abilheader">BilHeader object that contains the header information for the raster.</param>
    Public Shared Sub writeArrayToBilFile(ByVal afilename As String, ByRef anImageArray() As Double, ByVal abilheader As BilHeader)
        DeleteExistingBLW(afilename)
        abilheader.nbits = 65
        WriteBilHeaderToFile(afilename, abilheader)
        Dim filename As String = Left(afilename, Len(afilename) - 4) & ".bil"
        Dim myStream As New FileStream(filename, FileMode.Create, FileAccess.ReadWrite)
        Dim myWriter As New BinaryWriter(myStream)
        For i = 0 To anImageArray.GetUpperBound(0)
            myWriter.Write(anImageArray(i))
        Next
        myWriter.Close()
    End Sub
    ''' <summary>
    ''' Save an image contained in one dimensional array into a bil file and write the header information into the hdr header file.  Negative values for the data type (precision) signify unsigned values.  For instance -16 is unsigned 16 bit integers.
    ''' </summary>
    Public Shared Sub writeArrayToBilFile(ByVal afilename As String, ByRef anImageArray() As UInt16, ByVal abilheader As BilHeader)
        DeleteExistingBLW(afilename)
        ' -16 tags unsigned 16-bit values. 2 bytes are still written per value.
        abilheader.nbits = -16
        WriteBilHeaderToFile(afilename, abilheader)
        Dim filename As String = Left(afilename, Len(afilename) - 4) & ".bil"
        Dim myStream As New FileStream(filename, FileMode.Create, FileAccess.ReadWrite)
        Dim myWriter As New BinaryWriter(myStream)
        For i = 0 To anImageArray.GetUpperBound(0)
            myWriter.Write(anImageArray(i))
        Next
        myWriter.Close()
    End Sub

    ''' <summary>
    ''' Same as the other overloads, with nbits -32 for unsigned 32-bit values.
    ''' </summary>
    Public Shared Sub writeArrayToBilFile(ByVal afilename As String, ByRef anImageArray() As UInt32, ByVal abilheader As BilHeader)
        DeleteExistingBLW(afilename)
        abilheader.nbits = -32
        WriteBilHeaderToFile(afilename, abilheader)
        Dim filename As String = Left(afilename, Len(afilename) - 4) & ".bil"
        Dim myStream As New FileStream(filename, FileMode.Create, FileAccess.ReadWrite)
        Dim myWriter As New BinaryWriter(myStream)
        For i = 0 To anImageArray.GetUpperBound(0)
            myWriter.Write(anImageArray(i))
        Next
        myWriter.Close()
    End Sub

    ''' <summary>
    ''' Save an image contained in one dimensional array into a bil file and write the header information into the hdr header file.  The data type is recorded as -64.  Negative values for the data type (precision) signify unsigned values.  For instance -16 is unsigned 16 bit integers.
    ''' </summary>
    Public Shared Sub writeArrayToBilFile(ByVal afilename As String, ByRef anImageArray() As UInt64, ByVal abilheader As BilHeader)
        DeleteExistingBLW(afilename)
        abilheader.nbits = -64
        WriteBilHeaderToFile(afilename, abilheader)
        Dim filename As String = Left(afilename, Len(afilename) - 4) & ".bil"
        Dim myStream As New FileStream(filename, FileMode.Create, FileAccess.ReadWrite)
        Dim myWriter As New BinaryWriter(myStream)
        For i = 0 To anImageArray.GetUpperBound(0)
            myWriter.Write(anImageArray(i))
        Next
        myWriter.Close()
    End Sub
    ''' <summary>
    ''' Save an image contained in one dimensional array into an 8, 16 or 32 bit integer bil file, the smallest that holds the value range, and write the header information into the hdr header file.
    ''' </summary>
    ''' <param name="afilename">Name of the bil data file - the extension will be replaced by .bil</param>
    ''' <param name="anImageArray">One dimensional array of data values</param>
    ''' <param name="abilheader">BilHeader object that contains the header information for the raster.</param>
    Public Shared Function WriteArrayToOptimumIntBilFile(ByVal afilename As String, ByRef anImageArray() As Single, ByVal abilheader As BilHeader)
        ' The function declares no return type, so the caller receives the Boolean as Object.
        ' Every branch sets it to True.
        Dim hasbeenwritten As Boolean = False
        Dim aigs As New ImageGlobalStatistics
        Dim pcd As New ChangeDataPrecision
        Dim minvalue, maxvalue As Double
        ImageGlobalStatistics.CalcImgMinMax(anImageArray, minvalue, maxvalue, -9999, True, False)

        ' The smallest type wins. For example, min 0 and max 200 gives Byte, min -1 and max
        ' 100 gives Int16, and max 40000 gives Int32.
        If (minvalue >= 0 And maxvalue <= 255) Then
            Dim outbyte() As Byte
            ChangeDataPrecision.ConvertTo8bit(anImageArray, outbyte)
            writeArrayToBilFile(afilename, outbyte, abilheader)
            hasbeenwritten = True
        ElseIf (minvalue >= -32768 And maxvalue <= 32767) Then
            Dim outint16() As Int16
            ChangeDataPrecision.ConvertTo16bit(anImageArray, outint16)
            writeArrayToBilFile(afilename, outint16, abilheader)
            hasbeenwritten = True
        Else
            Dim outint32() As Int32
            ChangeDataPrecision.ConvertTo32bit(anImageArray, outint32)
            writeArrayToBilFile(afilename, outint32, abilheader)
            hasbeenwritten = True
        End If
        Return hasbeenwritten
    End Function
    ''' <summary>
    ''' Removes the .blw and .stx files that share the base name of abilfile. Unlike the
    ''' Left-based renaming, this works for any length of extension.
    ''' </summary>
    Public Shared Sub DeleteExistingBLW(ByVal abilfile As String)
        Dim dirname As String = Path.GetDirectoryName(abilfile)

        ' An empty directory leaves the names relative to the current directory. Otherwise a
        ' backslash is added so the file name is not glued to the folder name.
        If dirname <> "" AndAlso Not dirname.EndsWith("\") Then dirname += "\"
        ' For example, C:\data\dem.bil gives C:\data\dem.blw and C:\data\dem.stx.
        Dim blwfile As String = dirname & Path.GetFileNameWithoutExtension(abilfile) & ".blw"

        ' the .stx statistics file must be deleted too
        Dim stxfile As String = dirname & Path.GetFileNameWithoutExtension(abilfile) & ".stx"

        If IO.File.Exists(blwfile) Then
            IO.File.Delete(blwfile)
        End If
        If IO.File.Exists(stxfile) Then
            IO.File.Delete(stxfile)
        End If

    End Sub
    ''' <summary>
    ''' Save an image contained in one dimensional array into an 8, 16 or 32 bit integer bil file, the smallest that holds the value range, and write the header information into the hdr header file.
    ''' </summary>
    ''' <param name="afilename">Name of the bil data file - the extension will be replaced by .bil</param>
    ''' <param name="anImageArray">One dimensional array of data values</param>
    ''' <param name="abilheader">BilHeader object that contains the header information for the raster.</param>
    Public Shared Function WriteArrayToOptimumIntBilFile(ByVal afilename As String, ByRef anImageArray() As Double, ByVal abilheader As BilHeader)
        Dim hasbeenwritten As Boolean = False
        Dim aigs As New ImageGlobalStatistics
        Dim pcd As New ChangeDataPrecision
        Dim minvalue, maxvalue As Double
        ImageGlobalStatistics.CalcImgMinMax(anImageArray, minvalue, maxvalue, -9999, True, False)

        If (minvalue >= 0 And maxvalue <= 255) Then
            Dim outbyte() As Byte
            ChangeDataPrecision.ConvertTo8bit(anImageArray, outbyte)
            writeArrayToBilFile(afilename, outbyte, abilheader)
            hasbeenwritten = True
        ElseIf (minvalue >= -32768 And maxvalue <= 32767) Then
            Dim outint16() As Int16
            ChangeDataPrecision.ConvertTo16bit(anImageArray, outint16)
            writeArrayToBilFile(afilename, outint16, abilheader)
            hasbeenwritten = True
        Else
            Dim outint32() As Int32
            ChangeDataPrecision.ConvertTo32bit(anImageArray, outint32)
            writeArrayToBilFile(afilename, outint32, abilheader)
            hasbeenwritten = True
        End If
        Return hasbeenwritten
    End Function

    ''' <summary>
    ''' Int16 input that fits 0 to 255 is stored as Byte. Otherwise the array is written
    ''' unchanged as 16-bit.
    ''' </summary>
    Public Shared Function WriteArrayToOptimumIntBilFile(ByVal afilename As String, ByRef anImageArray() As Int16, ByVal abilheader As BilHeader)
        Dim hasbeenwritten As Boolean = False
        Dim aigs As New ImageGlobalStatistics
        Dim pcd As New ChangeDataPrecision
        Dim minvalue, maxvalue As Double
        ImageGlobalStatistics.CalcImgMinMax(anImageArray, minvalue, maxvalue, -9999, True, False)

        If (minvalue >= 0 And maxvalue <= 255) Then
            Dim outbyte() As Byte
            ChangeDataPrecision.ConvertTo8bit(anImageArray, outbyte)
            writeArrayToBilFile(afilename, outbyte, abilheader)
            hasbeenwritten = True
        ElseIf (minvalue >= -32768 And maxvalue <= 32767) Then
            ' The array is already Int16, so it is written without conversion.
            writeArrayToBilFile(afilename, anImageArray, abilheader)
            hasbeenwritten = True
        Else
            Dim outint32() As Int32
            ChangeDataPrecision.ConvertTo32bit(anImageArray, outint32)
            writeArrayToBilFile(afilename, outint32, abilheader)
            hasbeenwritten = True
        End If
        Return hasbeenwritten
    End Function

    ''' <summary>
    ''' Int32 input is narrowed to Byte or Int16 when its range allows.
    ''' </summary>
    Public Shared Function WriteArrayToOptimumIntBilFile(ByVal afilename As String, ByRef anImageArray() As Int32, ByVal abilheader As BilHeader)
        Dim hasbeenwritten As Boolean = False
        Dim aigs As New ImageGlobalStatistics
        Dim pcd As New ChangeDataPrecision
        Dim minvalue, maxvalue As Double
        ImageGlobalStatistics.CalcImgMinMax(anImageArray, minvalue, maxvalue, -9999, True, False)

        If (minvalue >= 0 And maxvalue <= 255) Then
            Dim outbyte() As Byte
            ChangeDataPrecision.ConvertTo8bit(anImageArray, outbyte)
            writeArrayToBilFile(afilename, outbyte, abilheader)
            hasbeenwritten = True
        ElseIf (minvalue >= -32768 And maxvalue <= 32767) Then
            Dim outint16() As Int16
            ChangeDataPrecision.ConvertTo16bit(anImageArray, outint16)
            writeArrayToBilFile(afilename, outint16, abilheader)
            hasbeenwritten = True
        Else    'keep it 32 bit
            writeArrayToBilFile(afilename, anImageArray, abilheader)
            hasbeenwritten = True
        End If
        Return hasbeenwritten
    End Function
    ''' <summary>
    ''' Saves the image as a single precision floating point .flt file with a .hdr header file.
    ''' </summary>
    ''' <param name="afilename">Name of the file to save</param>
    ''' <param name="anImageArray">One dimensional array of single precision values</param>
    ''' <param name="abilheader">Header information for the bil file</param>
    Public Shared Sub writeArrayTofltFile(ByVal afilename As String, ByRef anImageArray() As Single, ByVal abilheader As BilHeader)

        Dim lyll, index As Integer
        ' This is the lower-left y, the upper row moved down by nrows - 1 cells. With ulymap
        ' 50, ydim 0.5 and nrows 10, it gives 45.5.
        Dim ayll As Double = abilheader.ulymap - abilheader.ydim * (abilheader.nrows - 1)
        Dim pu As New ProgrammingUtilities

        index = FreeFile()
        FileOpen(index, Left(afilename, Len(afilename) - 4) & ".hdr", OpenMode.Output)
        PrintLine(index, "byteorder lsbfirst")
        ' Only xdim is written as cellsize. ydim is used only for yllcorner.
        Print(index, "cellsize " & abilheader.xdim & vbCrLf)
        ' The no-data value is always -32768, whatever missingvalue the header holds.
        Print(index, "nodata_value -32768 " & vbCrLf)
        Print(index, "ncols " & abilheader.ncols & vbCrLf)
        Print(index, "nrows " & abilheader.nrows & vbCrLf)
        Print(index, "nbands " & abilheader.nbands & vbCrLf)
        ' ulxmap is written as the lower-left x, because the left edge is the same for the
        ' upper and lower corners.
        Print(index, "xllcorner " & pu.RoundToSignificant(abilheader.ulxmap, 5) & vbCrLf)
        Print(index, "yllcorner " & pu.RoundToSignificant(ayll, 5) & vbCrLf)

        FileClose(index)

        ' FileOpen in Binary mode does not truncate an existing file. Without this delete, an
        ' older and longer .flt would keep its trailing bytes after the new values.
        If File.Exists(Left(afilename, Len(afilename) - 4) & ".flt") Then
            File.Delete(Left(afilename, Len(afilename) - 4) & ".flt")
        End If

        lyll = FreeFile()
        FileOpen(lyll, Left(afilename, Len(afilename) - 4) & ".flt", OpenMode.Binary)
        ' With the default ArrayIsDynamic of False, FilePut writes no array descriptor. The
        ' .flt file then holds only the 4-byte Single values in array order, low byte first.
        FilePut(lyll, anImageArray)
        FileClose(lyll)
    End Sub

    ''' <summary>
    ''' Converts an ENVI header into a BilHeader which contains the important raster parameters
    ''' </summary>
    ''' <param name="envihdr">ENVI header information</param>
    ''' <returns>hdrparam which is of type BilHeader</returns>
    Public Shared Function ReadENVI2BILheader(ByVal envihdr As ENVIheader) As BilHeader

        ' Fields that no branch sets keep their defaults. byteorder is set only for ENVI byte
        ' order 0 or 1, and nbits only for the data types listed below.
        Dim hdrparam As BilHeader

        'Use ENVI syntax for Interleave. Possibilities are: "BSQ", "BIL" or "BIP"
        If envihdr.ByteOrder = 0 Then
            ' ENVI byte order 0 is little-endian and 1 is big-endian.
            hdrparam.byteorder = "I"
        ElseIf envihdr.ByteOrder = 1 Then
            hdrparam.byteorder = "M"
        End If
        hdrparam.layout = envihdr.interleave


        ' CInt rounds to the nearest integer, with halves going to the even number, so -9999.5
        ' becomes -10000. A value outside the Int32 range throws OverflowException.
        hdrparam.missingvalue = CInt(envihdr.dataIgnoreValue)

        hdrparam.nbands = envihdr.Bands
        'ENVI data type to nbits: negative nbits are unsigned integers, 33 and 65 are single and double floating point
        Select Case envihdr.DataType
            Case 1
                hdrparam.nbits = 8
            Case 2
                hdrparam.nbits = 16
            Case 3
                hdrparam.nbits = 32
            Case 4
                hdrparam.nbits = 33 'floating point real numbers single
            Case 5
                hdrparam.nbits = 65 'floating point real numbers double
            Case 12
                hdrparam.nbits = -16
            Case 13
                hdrparam.nbits = -32
            Case 14
                ' ENVI type 14 is signed 64-bit, so it gets a positive 64, while type 15 gets
                ' -64.
                hdrparam.nbits = 64
            Case 15
                hdrparam.nbits = -64 'unsigned 64 bit integer

        End Select
        hdrparam.ncols = envihdr.Samples
        hdrparam.nrows = envihdr.Lines
        ' skipbytes is the number of bytes before the first data value in the data file.
        hdrparam.skipbytes = envihdr.HeaderOffset
        hdrparam.ulxmap = envihdr.MapInfo.ulxmap


        hdrparam.ulymap = envihdr.MapInfo.ulymap

        hdrparam.xdim = envihdr.MapInfo.xdim
        hdrparam.ydim = envihdr.MapInfo.ydim

        Return (hdrparam)
    End Function

    ''' <summary>
    ''' Reads an ENVI header file (.hdr) and returns a gisTypes.ENVIheader variable
    ''' </summary>
    ''' <param name="envifile">Full path and filename for the data file, the name of the .hdr will be determined accordingly</param>
    ''' <returns>gisTypes.ENVIheader variable of relevant information</returns>
    Public Shared Function ReadENVIheader(ByVal envifile As String) As ENVIheader
        'open file
        Dim hdrsuf As String = Left(envifile, Len(envifile) - 3) & "hdr"
        ' The last three characters are replaced, so scene.img and scene.dat both lead to
        ' scene.hdr.
        Dim fs As New FileStream(hdrsuf, FileMode.Open, FileAccess.Read)
        Dim sr As New StreamReader(fs)
        Dim larr() As String
        Dim lw As String
        Dim rtn As String
        Dim hdr As New ENVIheader
        Dim arow As Integer
        ' ENVI headers separate list items with commas and write numbers with a decimal point,
        ' whatever the region, so lists are split at commas and numbers read in the invariant
        ' culture.
        Dim lsep As String = ","
        Try
        ' The first line must read envi exactly, in any case. Otherwise an empty ENVIheader is
        ' returned. An empty file makes ReadLine return Nothing, and ToLower then throws.
        rtn = sr.ReadLine.ToLower
        If rtn = "envi" Then

            While Not sr.EndOfStream
                ReDim Preserve larr(arow)
                larr(arow) = sr.ReadLine()
                arow = arow + 1
            End While

            sr.Close()

            ' A file with only the envi line leaves larr unset, so GetUpperBound throws here.
            For arow = 0 To larr.GetUpperBound(0)

                ' Keys are matched after trimming and lower-casing, and values split from lw
                ' are lower case too. An interleave of BIL therefore comes back as bil, and
                ' that string becomes the layout in ReadENVI2BILheader.
                lw = larr(arow).Trim.ToLower
                If lw.StartsWith("description") Then
                    hdr.Description = ProgrammingUtilities.FormatParametersFromPotentialMultipleLines(larr, arow, "{", "}", "description", True)

                End If
                If lw.StartsWith("samples") Then
                    ' Only the part between the first and second equals sign is used as the
                    ' value.
                    Dim ls() As String = lw.Split("=")
                    hdr.Samples = CInt(ls(1))
                End If
                If lw.StartsWith("lines") Then
                    Dim ls() As String = lw.Split("=")
                    hdr.Lines = CInt(ls(1))
                End If
                If lw.StartsWith("bands") Then
                    Dim ls() As String = lw.Split("=")
                    hdr.Bands = CInt(ls(1))
                End If
                If lw.StartsWith("header offset") Then
                    Dim ls() As String = lw.Split("=")
                    hdr.HeaderOffset = CInt(ls(1))
                End If
                If lw.StartsWith("file type") Then
                    Dim ls() As String = lw.Split("=")
                    hdr.FileType = Trim(ls(1))
                End If
                If lw.StartsWith("data type") Then
                    Dim ls() As String = lw.Split("=")
                    hdr.DataType = CInt(ls(1))
                End If
                If lw.StartsWith("interleave") Then
                    Dim ls() As String = lw.Split("=")
                    hdr.interleave = Trim(ls(1))
                End If
                If lw.StartsWith("sensor type") Then
                    Dim ls() As String = lw.Split("=")
                    hdr.SensorType = Trim(ls(1))
                End If
                If lw.StartsWith("byte order") Then
                    Dim ls() As String = lw.Split("=")
                    hdr.ByteOrder = CInt(ls(1))
                End If
                If lw.StartsWith("x start") Then
                    Dim ls() As String = lw.Split("=")
                    hdr.x_start = CInt(ls(1))
                End If
                If lw.StartsWith("y start") Then
                    Dim ls() As String = lw.Split("=")
                    hdr.y_start = CInt(ls(1))
                End If
                If lw.StartsWith("map info") Then
                    ' Brace lists are read from larr, not lw, so they keep their case. They
                    ' can also span several lines, which is why all lines are read into larr
                    ' before parsing.
                    Dim mprms As String = ProgrammingUtilities.FormatParametersFromPotentialMultipleLines(larr, arow, "{", "}", "map info", False)
                    ' A geographic header such as {Geographic Lat/Lon, 1, 1,
                    ' 10.0, 50.0, 0.5, 0.5, WGS-84, units=Degrees} gives ulxmap 10, ulymap 50
                    ' and xdim 0.5. Fewer than nine fields throws IndexOutOfRangeException.
                    Dim ls() As String = mprms.Split(lsep)
                    hdr.MapInfo.ProjectionName = ls(0)
                    hdr.MapInfo.ULpixcol = Double.Parse(ls(1), Globalization.CultureInfo.InvariantCulture)
                    hdr.MapInfo.ULpixrow = Double.Parse(ls(2), Globalization.CultureInfo.InvariantCulture)
                    hdr.MapInfo.ulxmap = Double.Parse(ls(3), Globalization.CultureInfo.InvariantCulture)
                    hdr.MapInfo.ulymap = Double.Parse(ls(4), Globalization.CultureInfo.InvariantCulture)
                    hdr.MapInfo.xdim = Double.Parse(ls(5), Globalization.CultureInfo.InvariantCulture)
                    hdr.MapInfo.ydim = Double.Parse(ls(6), Globalization.CultureInfo.InvariantCulture)
                    If ls(0).Trim.ToLower = "utm" Then
                        hdr.MapInfo.Datum = ls(9)
                        If ls.GetUpperBound(0) > 9 Then hdr.MapInfo.Units = ls(10)
                    Else
                        hdr.MapInfo.Datum = ls(7)
                        hdr.MapInfo.Units = ls(8)
                    End If
                End If

                If lw.StartsWith("wavelength units") Then
                    Dim ls() As String = lw.Split("=")
                    hdr.WavelengthUnits = ls(1)
                End If

                If lw.StartsWith("data ignore value") Then
                    Dim ls() As String = lw.Split("=")
                    hdr.dataIgnoreValue = Double.Parse(ls(1), Globalization.CultureInfo.InvariantCulture)
                End If

                If lw.StartsWith("pixel size") Then
                    Dim mprms As String = ProgrammingUtilities.FormatParametersFromPotentialMultipleLines(larr, arow, "{", "}", "pixel size", False)
                    Dim ls() As String = mprms.Split(lsep)
                    hdr.pixelSize.x_size = Double.Parse(ls(0), Globalization.CultureInfo.InvariantCulture)
                    hdr.pixelSize.y_size = Double.Parse(ls(1), Globalization.CultureInfo.InvariantCulture)
                    ' Units are optional and are read only when a third field exists.
                    If ls.GetUpperBound(0) > 1 Then hdr.pixelSize.units = ls(2)
                End If

                If lw.StartsWith("band names") Then
                    Dim mprms As String = ProgrammingUtilities.FormatParametersFromPotentialMultipleLines(larr, arow, "{", "}", "band names", False)
                    Dim ls() As String = mprms.Split(lsep)
                    If ls.Length > 0 Then
                        ReDim hdr.bandNames(ls.GetUpperBound(0))
                        For j = 0 To ls.GetUpperBound(0)
                            ' Band names keep their case, and colons become underscores. For
                            ' example, B1:red becomes B1_red.
                            hdr.bandNames(j) = ls(j).Replace(":", "_")
                        Next
                    End If
                End If

            Next
        End If
        Finally
            sr.Close()
        End Try
        ' When the first line is not envi, every field keeps its default.
        Return hdr
    End Function

End Class
