Imports System.IO

''' <summary>
''' Converts between BIL, delimited text and WinDisp rasters. The WinDisp paths handle single-band
''' 8-bit images only.
''' </summary>
Public Class ConvertImgDataTypes

    Dim mapIOs As New MapIO
    Dim aProjection As New Projection

    Public Sub Bil2Ascii(ByVal bilfilename As String, ByVal AsciiFilename As String, ByVal delimiter As String)

        'read in bil image as shorts
        Dim ashortdata As Short()
        ' Pixels are read as 16-bit values, and the header is read separately for the text writer.
        MapIO.ReadAnyBilImageTo1D_ShortArray(bilfilename, ashortdata)

        Dim abilheader As gisTypes.BilHeader
        abilheader = MapIO.ReadBil_HeaderFile(bilfilename)

        MapIO.WriteArrayToAsciiFile(AsciiFilename, delimiter, ashortdata, abilheader)

    End Sub

    Public Sub Windisp2Bil(ByVal afilename As String)

        Dim awdheader As gisTypes.WindispHeader
        Dim abilheader As gisTypes.BilHeader

        awdheader = MapIO.ReadWindispheader(afilename)
        Dim aimagedata() As Byte
        MapIO.ReadWindispImageTo1DArray(afilename, aimagedata)

        ' BIL HEADER
        abilheader.byteorder = "I"
        abilheader.layout = "BIL"
        abilheader.nbands = 1
        abilheader.nbits = 8
        abilheader.ncols = awdheader.Width
        abilheader.nrows = awdheader.Height
        Dim ulx As Double
        Dim uly As Double
        ' With Projection 3 the center fields are map coordinates, so the corner is found by
        ' stepping back by whole pixels. For example, LongCenter 30, XCenter 10 and DX 0.5 give
        ' ulxmap 25. Y is added because rows run downward.
        If awdheader.Projection = 3 Then  'then awdheader.longcenter is actually the ulxmap
            abilheader.ulxmap = awdheader.LongCenter - awdheader.XCenter * awdheader.DX
            abilheader.ulymap = awdheader.LatCenter + awdheader.yCenter * awdheader.DY
        Else
            'convert middle coordinates to ul
            aProjection.getprojparmsfromwindisphdr(awdheader, aProjection.outparm)
            aProjection.reproject_point_forward(awdheader.LongCenter, awdheader.LatCenter, ulx, uly, aProjection.outparm)
            abilheader.ulxmap = ulx - awdheader.XCenter * awdheader.DX + awdheader.DY / 2.0
            abilheader.ulymap = awdheader.yCenter * awdheader.DY - uly + awdheader.DY / 2.0
            'NOTE: apparently we need to add DY/2 to the upper left coordinate here, even though it sounds 
            'crazy. However, if we do not, the lat/long coordinates get slightly mixed when displayed. 

        End If
        abilheader.xdim = awdheader.DX
        abilheader.ydim = awdheader.DY

        MapIO.writeArrayToBilFile(afilename, aimagedata, abilheader)

    End Sub

    ''' <summary>
    ''' Fills the caller's BIL header from a WinDisp header. Fields not set here keep whatever the
    ''' caller passed in.
    ''' </summary>
    Public Sub ConvertWindispHeader2BilHeader(ByVal awdheader As gisTypes.WindispHeader, ByRef abilheader As gisTypes.BilHeader)

        ' BIL HEADER
        abilheader.byteorder = "I"
        abilheader.layout = "BIL"
        abilheader.nbands = 1
        abilheader.nbits = 8
        abilheader.ncols = awdheader.Width
        abilheader.nrows = awdheader.Height
        Dim ulx As Double
        Dim uly As Double
        ' With Projection 3 the corner is the center minus XCenter pixels in x and plus yCenter
        ' pixels in y. For example, LatCenter 10, yCenter 4 and DY 0.25 give ulymap 11.
        If awdheader.Projection = 3 Then  'then awdheader.longcenter is actually the ulxmap
            abilheader.ulxmap = awdheader.LongCenter - awdheader.XCenter * awdheader.DX
            abilheader.ulymap = awdheader.LatCenter + awdheader.yCenter * awdheader.DY
        Else
            'convert middle coordinates to ul
            aProjection.getprojparmsfromwindisphdr(awdheader, aProjection.outparm)
            aProjection.reproject_point_forward(awdheader.LongCenter, awdheader.LatCenter, ulx, uly, aProjection.outparm)
            abilheader.ulxmap = ulx - awdheader.XCenter * awdheader.DX + awdheader.DY / 2.0
            abilheader.ulymap = awdheader.yCenter * awdheader.DY - uly + awdheader.DY / 2.0
            'NOTE: apparently we need to add DY/2 to the upper left coordinate here, even though it sounds 
            'crazy. However, if we do not, the lat/long coordinates get slightly mixed when displayed. 

        End If
        abilheader.xdim = awdheader.DX
        abilheader.ydim = awdheader.DY

    End Sub
    Public Sub Windisp2Bil(ByVal infilename As String, ByVal outfilename As String)
        ' ASSUMES THAT THE WINDISP IMAGE IS NOT ROTATED AT ALL.

        Dim awdheader As gisTypes.WindispHeader
        Dim abilheader As gisTypes.BilHeader

        awdheader = MapIO.ReadWindispheader(infilename)
        Dim aimagedata() As Byte
        MapIO.ReadWindispImageTo1DArray(infilename, aimagedata)
        ConvertWindispHeader2BilHeader(awdheader, abilheader)

        MapIO.writeArrayToBilFile(outfilename, aimagedata, abilheader)

    End Sub
    Public Sub Bil2Windisp_old(ByVal afilename As String, Optional ByVal otherWindispParams As String = "WindispConverterTempFile.txt")

        ' ASSUMES THAT THE BIL IMAGE IS NOT ROTATED OR skewed

        'first write the header file
        Dim awdheader As gisTypes.WindispHeader
        ' The default name is a marker. Only that exact value is moved into the application
        ' folder. The file is not created here, so it must already exist.
        If otherWindispParams = "WindispConverterTempFile.txt" Then
            otherWindispParams = System.AppDomain.CurrentDomain.BaseDirectory + "WindispConverterTempFile.txt"
        End If

        ' The last three characters are replaced, so the input must have a three-letter extension.
        ' For example, scene.bil becomes scene.hdr and scene.iml.
        Dim awdhdrfilename As String = Microsoft.VisualBasic.Left(afilename, Len(afilename) - 3) + "hdr"
        Dim awdimgfilename As String = Microsoft.VisualBasic.Left(afilename, Len(afilename) - 3) + "iml" 'bil has the bil ext

        '1. Read bil header file
        Dim abilheader As gisTypes.BilHeader
        abilheader = MapIO.ReadBil_HeaderFile(afilename)

        ''   WRITE THE WINDISP_HEADER FILE

        '2. Read in the "other params" text file
        Dim file As Integer
        file = FreeFile()
        FileOpen(file, otherWindispParams, OpenMode.Input)
        Dim nrecsread As Integer = 0
        Dim astrar() As String
        While Not EOF(file)
            ' Each line is split on single spaces. Only the first word after the key is used, so a
            ' Title with spaces is cut short. A known key with no value throws. Unknown keys and
            ' blank lines are skipped. A repeated key overwrites the earlier one. CByte fields
            ' throw outside 0 to 255.
            astrar = Microsoft.VisualBasic.Split(LineInput(file), " ")
            Select Case astrar(0)
                Case "Title"
                    awdheader.Title = astrar(1)
                    nrecsread = nrecsread + 1
                Case "ImageType"
                    awdheader.ImageType = CByte(astrar(1))
                    nrecsread = nrecsread + 1
                Case "Projection"
                    awdheader.Projection = CByte(astrar(1))
                    nrecsread = nrecsread + 1
                Case "Parallel1"
                    awdheader.Parallel1 = CDbl(astrar(1))
                    nrecsread = nrecsread + 1
                Case "Parallel2"
                    awdheader.Parallel2 = CDbl(astrar(1))
                    nrecsread = nrecsread + 1
                Case "Lower"
                    awdheader.Lower = CByte(astrar(1))
                    nrecsread = nrecsread + 1
                Case "Upper"
                    awdheader.Upper = CByte(astrar(1))
                    nrecsread = nrecsread + 1
                Case "Missing"
                    awdheader.Missing = CByte(astrar(1))
                    nrecsread = nrecsread + 1
                Case "Slope"
                    awdheader.Slope = CDbl(astrar(1))
                    nrecsread = nrecsread + 1
                Case "Intercept"
                    awdheader.Intercept = CDbl(astrar(1))
                    nrecsread = nrecsread + 1
                Case "Decimals"
                    awdheader.Decimals = CByte(astrar(1))
                    nrecsread = nrecsread + 1
            End Select
        End While
        FileClose(file)

        '3. Set the rest of the params using the Bil hdr
        awdheader.Height = abilheader.nrows
        awdheader.Width = abilheader.ncols
        awdheader.LatCenter = abilheader.ulymap
        awdheader.LongCenter = abilheader.ulxmap

        ' LongCenter was just set to ulxmap, so XCenter is always 0 and yCenter below is always 0.
        ' The reference point is the upper-left corner, which matches the Projection 3 reading in
        ' ConvertWindispHeader2BilHeader.
        awdheader.XCenter = (awdheader.LongCenter - abilheader.ulxmap) / abilheader.xdim
        awdheader.yCenter = (awdheader.LatCenter - abilheader.ulymap) / abilheader.ydim
        awdheader.DX = abilheader.xdim
        awdheader.DY = abilheader.ydim

        'Skip the functionality of "GeoProj" and hope for the best

        '4. Now write the windisp header file
        mapIOs.WriteWindispheader(awdimgfilename, awdheader)

        ''WRITE THE IMAGE FILE
        '1. open the input file and read entire image at once
        Dim inputfile As Integer
        Dim aimagedata() As Byte
        inputfile = FreeFile()
        FileOpen(inputfile, afilename, OpenMode.Binary)
        file = FreeFile()
        FileOpen(file, awdimgfilename, OpenMode.Binary)
        ' One byte per pixel, with no header in the BIL file. For example, 100 columns by 50 rows
        ' gives indices 0 to 4999. FileGet fills exactly that many bytes from the start of the
        ' file, so any extra bands or wider pixels are not read.
        ReDim aimagedata(abilheader.ncols * abilheader.nrows - 1)
        FileGet(inputfile, aimagedata)


        '2. write out the image data to the end of the file
        FilePut(file, aimagedata, 513) 'windisp has 512 byte header
        FileClose(inputfile)
        FileClose(file)

    End Sub
    Public Sub Bil2Windisp(ByVal infilename As String, Optional ByVal otherWindispParamsFile As String = "", Optional ByVal outfilename As String = "")

        ' ASSUMES THAT THE BIL IMAGE IS NOT ROTATED OR skewed

        Dim awdheader As gisTypes.WindispHeader
        ' With no parameters file given, a defaults file is written to the application folder,
        ' replacing any earlier one, and then read back below. Projection 3 makes the center
        ' fields hold the upper-left corner.
        If otherWindispParamsFile = "" Then
            otherWindispParamsFile = System.AppDomain.CurrentDomain.BaseDirectory + "WindispConverterTempFile.txt"
            Dim afile As Integer = FreeFile()
            FileOpen(afile, otherWindispParamsFile, OpenMode.Output)
            PrintLine(afile, "Title Windisp_Image")
            PrintLine(afile, "ImageType 0")
            PrintLine(afile, "Projection 3")
            PrintLine(afile, "Parallel1 0")
            PrintLine(afile, "Parallel2 0")
            PrintLine(afile, "Lower 0")
            PrintLine(afile, "Upper 255")
            PrintLine(afile, "Missing 255")
            PrintLine(afile, "Slope 1")
            PrintLine(afile, "Intercept 0")
            PrintLine(afile, "Decimals 0")

            FileClose(afile)
        End If

        ' The last three characters are replaced, so the input needs a three-letter extension.
        Dim awdhdrfilename As String = Microsoft.VisualBasic.Left(infilename, Len(infilename) - 3) + "hdr"
        Dim awdimgfilename As String
        If outfilename = "" Then awdimgfilename = Microsoft.VisualBasic.Left(infilename, Len(infilename) - 3) + "iml" Else awdimgfilename = outfilename 'bil has the bil ext

        '1. Read bil header file
        Dim abilheader As gisTypes.BilHeader
        abilheader = MapIO.ReadBil_HeaderFile(infilename)

        ''   WRITE THE WINDISP_HEADER FILE
        Dim file As Integer = FreeFile()
        FileOpen(file, otherWindispParamsFile, OpenMode.Input)

        '2. Read in the "other params" text file
        Dim nrecsread As Integer = 0
        Dim astrar() As String
        While Not EOF(file)
            ' Each line is split on single spaces. Only the second token is used, so a multi-word
            ' Title is cut short. A known key with no value throws. Unknown keys are ignored. The
            ' last repeat of a key wins. CByte fields throw outside 0 to 255.
            astrar = Microsoft.VisualBasic.Split(LineInput(file), " ")
            Select Case astrar(0)
                Case "Title"
                    awdheader.Title = astrar(1)
                    nrecsread = nrecsread + 1
                Case "ImageType"
                    awdheader.ImageType = CByte(astrar(1))
                    nrecsread = nrecsread + 1
                Case "Projection"
                    awdheader.Projection = CByte(astrar(1))
                    nrecsread = nrecsread + 1
                Case "Parallel1"
                    awdheader.Parallel1 = CDbl(astrar(1))
                    nrecsread = nrecsread + 1
                Case "Parallel2"
                    awdheader.Parallel2 = CDbl(astrar(1))
                    nrecsread = nrecsread + 1
                Case "Lower"
                    awdheader.Lower = CByte(astrar(1))
                    nrecsread = nrecsread + 1
                Case "Upper"
                    awdheader.Upper = CByte(astrar(1))
                    nrecsread = nrecsread + 1
                Case "Missing"
                    awdheader.Missing = CByte(astrar(1))
                    nrecsread = nrecsread + 1
                Case "Slope"
                    awdheader.Slope = CDbl(astrar(1))
                    nrecsread = nrecsread + 1
                Case "Intercept"
                    awdheader.Intercept = CDbl(astrar(1))
                    nrecsread = nrecsread + 1
                Case "Decimals"
                    awdheader.Decimals = CByte(astrar(1))
                    nrecsread = nrecsread + 1
            End Select
        End While
        FileClose(file)

        '3. Set the rest of the params using the Bil hdr
        awdheader.Height = abilheader.nrows
        awdheader.Width = abilheader.ncols
        awdheader.LatCenter = abilheader.ulymap
        awdheader.LongCenter = abilheader.ulxmap

        ' LongCenter equals ulxmap here, so XCenter and yCenter both come out 0. The reference
        ' pixel is the upper-left corner.
        awdheader.XCenter = (awdheader.LongCenter - abilheader.ulxmap) / abilheader.xdim
        awdheader.yCenter = (awdheader.LatCenter - abilheader.ulymap) / abilheader.ydim
        awdheader.DX = abilheader.xdim
        awdheader.DY = abilheader.ydim

        'Skip the functionality of "GeoProj" and hope for the best

        '4. Now write the windisp header file
        mapIOs.WriteWindispheader(awdimgfilename, awdheader)

        ''WRITE THE IMAGE FILE
        '1. open the input file and read entire image at once
        Dim inputfile As Integer
        Dim aimagedata() As Byte
        inputfile = FreeFile()
        FileOpen(inputfile, infilename, OpenMode.Binary)
        file = FreeFile()
        FileOpen(file, awdimgfilename, OpenMode.Binary)
        ReDim aimagedata(abilheader.ncols * abilheader.nrows - 1)
        FileGet(inputfile, aimagedata)


        '2. write out the image data to the end of the file
        FilePut(file, aimagedata, 513) 'windisp has 512 byte header
        FileClose(inputfile)
        FileClose(file)

    End Sub
    Public Sub Bil2Windisp(ByVal afilename As String, ByVal awdheader As gisTypes.WindispHeader)

        ' ASSUMES THAT THE BIL IMAGE IS NOT ROTATED OR skewed

        'first write the header file

        Dim awdhdrfilename As String = Microsoft.VisualBasic.Left(afilename, Len(afilename) - 3) + "hdr"
        Dim awdimgfilename As String = Microsoft.VisualBasic.Left(afilename, Len(afilename) - 3) + "iml" 'bil has the bil ext

        '1. Read bil header file
        Dim abilheader As gisTypes.BilHeader
        abilheader = MapIO.ReadBil_HeaderFile(afilename)

        '3. Set the rest of the params using the Bil hdr
        awdheader.Height = abilheader.nrows
        awdheader.Width = abilheader.ncols
        awdheader.LatCenter = abilheader.ulymap
        awdheader.LongCenter = abilheader.ulxmap

        ' LongCenter equals ulxmap here, so XCenter and yCenter both come out 0. The reference
        ' pixel is the upper-left corner.
        awdheader.XCenter = (awdheader.LongCenter - abilheader.ulxmap) / abilheader.xdim
        awdheader.yCenter = (awdheader.LatCenter - abilheader.ulymap) / abilheader.ydim
        awdheader.DX = abilheader.xdim
        awdheader.DY = abilheader.ydim

        'Skip the functionality of "GeoProj" and hope for the best

        '4. Now write the windisp header file
        mapIOs.WriteWindispheader(awdimgfilename, awdheader)

        ''WRITE THE IMAGE FILE
        '1. open the input file and read entire image at once
        Dim inputfile As Integer
        Dim outputfile As Integer
        Dim aimagedata() As Byte
        inputfile = FreeFile()
        FileOpen(inputfile, afilename, OpenMode.Binary)
        outputfile = FreeFile()
        FileOpen(outputfile, awdimgfilename, OpenMode.Binary)
        ReDim aimagedata(abilheader.ncols * abilheader.nrows - 1)
        FileGet(inputfile, aimagedata)


        '2. write out the image data to the end of the file
        FilePut(outputfile, aimagedata, 513) 'windisp has 512 byte header
        FileClose(inputfile)
        FileClose(outputfile)

    End Sub
    ''' <summary>
    ''' Writes the header and then the raw pixels into one file. ImageData must already be in
    ''' WinDisp row order.
    ''' </summary>
    Public Sub writeNewWindispFileFromData(ByVal ImageData() As Byte, ByVal awdheader As gisTypes.WindispHeader, ByVal aWindispFile As String)
        ' ASSUMES THAT THE BIL IMAGE IS NOT ROTATED OR skewed

        mapIOs.WriteWindispheader(aWindispFile, awdheader)


        Dim outputfile As Integer
        outputfile = FreeFile()
        FileOpen(outputfile, aWindispFile, OpenMode.Binary)
        ' The header must be written before this. Binary mode keeps those 512 bytes, and the
        ' pixels go in from 1-based position 513.
        FilePut(outputfile, ImageData, 513) 'windisp has 512 byte header
        FileClose(outputfile)

    End Sub

End Class
