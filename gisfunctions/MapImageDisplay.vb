''' <summary>
''' Turns a tab-delimited color table into a palette and into text files that hold one "value red
''' green blue" line per data value. ReadColorTable loads the table's rows. Each row holds a low and
''' high data value, red, green and blue, and a label. ConvertClrTable2bmpPalette reads the same
''' table again and spreads each row's color over its value range in a palette of bitmap-style
''' entries. The writer methods call both: they walk the table's ranges and print each value's
''' palette color. makeESRIclrFilesForBilFiles repeats this for every matching file in a directory.
''' </summary>
Public Class MapImageDisplay


    ''' <summary>
    ''' Reads the file in two passes. The first counts the data lines after the header, and the
    ''' second fills arrays sized to that count. Rows and columns start at 1, and index 0 is left
    ''' unused. A file with only a header gives zero rows. Errors surface as exceptions, so any run
    ''' that finishes returns True.
    ''' </summary>
    Public Function ReadColorTable(ByVal fname As String, ByRef ColorTableNums(,) As Int64, ByRef ColorTableLabels() As String, ByRef colorTableNumVals As Integer) As Boolean
        Dim data As String()
        Dim v As Integer
        Dim i As Integer
        Dim ff As Integer
        ff = FreeFile()
        FileOpen(ff, fname, OpenMode.Input)
        ' Skips the header row so the count covers data lines only.
        LineInput(ff)
        colorTableNumVals = 0
        Do Until EOF(ff)
            LineInput(ff)
            colorTableNumVals = colorTableNumVals + 1
        Loop
        FileClose(ff)
        ReDim ColorTableNums(colorTableNumVals, 5)
        ReDim ColorTableLabels(colorTableNumVals)
        FileOpen(ff, fname, OpenMode.Input)
        LineInput(ff)
        For v = 1 To colorTableNumVals
            ' Each row needs at least six tab fields. For example,
            ' "10<tab>19<tab>255<tab>0<tab>0<tab>Water" fills row v with 10, 19, 255, 0, 0 and
            ' sets the label "Water".
            data = LineInput(ff).Split(CChar(vbTab))
            For i = 1 To 5
                ColorTableNums(v, i) = CLng(data(i - 1))
                ColorTableLabels(v) = data(5)
            Next
        Next
        FileClose(ff)
        Return True
    End Function
    ''' <summary>
    ''' Blue, green, red, reserved is the byte order of a Windows bitmap palette entry.
    ''' </summary>
    Public Structure RGBQUAD
        Public rgbBlue As Byte
        Public rgbGreen As Byte
        Public rgbRed As Byte
        Public rgbReserved As Byte
    End Structure

    ''' <summary>
    ''' Builds a palette indexed by data value from the color table file. Entries that no row covers
    ''' stay white.
    ''' </summary>
    Public Sub ConvertClrTable2bmpPalette(ByVal aclrtable As String, ByRef anRGBpalette() As RGBQUAD, ByRef colorsMap() As Int64)
        Dim UppereListIndex As Integer
        Dim numVals As Integer
        Dim v As Integer
        Dim i As Integer
        Dim j As Integer
        Dim maxcolvalue As Integer = Int32.MinValue
        Dim mincolvalue As Integer = Int32.MaxValue
        Dim ColorTableNums(,) As Int64
        Dim ColorTableLabels() As String
        If ReadColorTable(aclrtable, ColorTableNums, ColorTableLabels, numVals) Then
            ' UBound of the labels equals the row count, because ReadColorTable sized that array
            ' to it.
            numVals = UBound(ColorTableLabels)
            For v = 1 To numVals
                If ColorTableNums(v, 1) > maxcolvalue Then maxcolvalue = CInt(ColorTableNums(v, 1))
                If ColorTableNums(v, 2) > maxcolvalue Then maxcolvalue = CInt(ColorTableNums(v, 2))
                If ColorTableNums(v, 1) < mincolvalue Then mincolvalue = CInt(ColorTableNums(v, 1))
                If ColorTableNums(v, 2) < mincolvalue Then mincolvalue = CInt(ColorTableNums(v, 2))
            Next
            ' Ranges 0–9 and 250–255 fit in 256 entries. Any bound below 0 or above 255, such as a
            ' range of 300–400, switches to 65536 entries.
            If ((mincolvalue >= 0) And (maxcolvalue < 256)) Then
                ReDim anRGBpalette(255)
                UppereListIndex = 255
            Else
                UppereListIndex = 65535
                ReDim anRGBpalette(65535)
            End If
            For i = 0 To UppereListIndex
                anRGBpalette(i).rgbRed = 255
                anRGBpalette(i).rgbGreen = 255
                anRGBpalette(i).rgbBlue = 255
                anRGBpalette(i).rgbReserved = 0
            Next
            ' Where ranges overlap, later rows overwrite earlier ones. RGB values must be in 0–255
            ' for CByte to succeed.
            For v = 1 To numVals
                For j = CInt(ColorTableNums(v, 1)) To CInt(ColorTableNums(v, 2))
                    anRGBpalette(j).rgbRed = CByte(ColorTableNums(v, 3))
                    anRGBpalette(j).rgbGreen = CByte(ColorTableNums(v, 4))
                    anRGBpalette(j).rgbBlue = CByte(ColorTableNums(v, 5))
                Next
            Next
        End If
    End Sub
    Public Sub WriteESRIclrFileFromWindispClrFile(ByVal WindispClrFile As String, ByVal ESRIclrFileName As String)
        'Creates RGB Color Table File in ESRI format
        'from a Windisp CLR File
        'Takes only one set of RGB values for each data value
        Dim ofil As Integer
        Dim i As Integer
        Dim j As Integer
        Dim anRGBpalette() As RGBQUAD
        Dim colorsMap() As Int64
        Dim numColorTableVals As Integer
        Dim ColorTableNums(,) As Int64
        Dim ColorTableLabels() As String
        If ReadColorTable(WindispClrFile, ColorTableNums, ColorTableLabels, numColorTableVals) Then
            ofil = FreeFile()
            FileOpen(ofil, ESRIclrFileName, OpenMode.Output)
            ' Reads the same table again to get the final color of each value.
            ConvertClrTable2bmpPalette(WindispClrFile, anRGBpalette, colorsMap)
            ' A row of 5–7 red prints "5 255 0 0", "6 255 0 0" and "7 255 0 0". A value covered by
            ' two rows is printed twice, each time with the color of the later row.
            For i = 1 To numColorTableVals
                For j = CInt(ColorTableNums(i, 1)) To CInt(ColorTableNums(i, 2))
                    PrintLine(ofil, j.ToString & " " & anRGBpalette(j).rgbRed.ToString & " " & _
                        anRGBpalette(j).rgbGreen.ToString & " " & anRGBpalette(j).rgbBlue.ToString)
                Next
            Next
            FileClose(ofil)
        End If
    End Sub
    Public Sub WriteESRIclrFileFromWindispClrFileForBil(ByVal WindispClrFile As String, ByVal bilfilename As String)
        'Creates RGB Color Table File in ESRI format
        'from a Windisp CLR File
        'Takes only one set of RGB values for each data value
        Dim ESRIclrFileName As String = Left(bilfilename, Len(bilfilename) - 3) & "clr"
        Dim ofil As Integer
        Dim i As Integer
        Dim j As Integer
        Dim anRGBpalette() As RGBQUAD
        Dim colorsMap() As Int64
        Dim numColorTableVals As Integer
        Dim ColorTableNums(,) As Int64
        Dim ColorTableLabels() As String
        If ReadColorTable(WindispClrFile, ColorTableNums, ColorTableLabels, numColorTableVals) Then
            ofil = FreeFile()
            FileOpen(ofil, ESRIclrFileName, OpenMode.Output)
            ConvertClrTable2bmpPalette(WindispClrFile, anRGBpalette, colorsMap)
            For i = 1 To numColorTableVals
                For j = CInt(ColorTableNums(i, 1)) To CInt(ColorTableNums(i, 2))
                    PrintLine(ofil, j.ToString & " " & anRGBpalette(j).rgbRed.ToString & " " & _
                        anRGBpalette(j).rgbGreen.ToString & " " & anRGBpalette(j).rgbBlue.ToString)
                Next
            Next
            FileClose(ofil)
        End If
    End Sub
    ''' <summary>
    ''' Writes a color file next to each file in inpdir (top level only) that matches ext_pattern.
    ''' If nothing matches, GetFiles returns an empty array, UBound is -1 and the loop does not run.
    ''' </summary>
    Public Sub makeESRIclrFilesForBilFiles(ByVal WindispClrFile As String, ByVal inpdir As String, ByVal ext_pattern As String)
        Dim files_to_process() As String
        files_to_process = System.IO.Directory.GetFiles(inpdir, ext_pattern)
        Dim esff As String
        For i As Integer = 0 To UBound(files_to_process)
            ' Uses the same extension swap as in the ForBil method, so "a.bil" becomes "a.clr".
            esff = Left(files_to_process(i), Len(files_to_process(i)) - 3) & "clr"
            WriteESRIclrFileFromWindispClrFile(WindispClrFile, esff)
        Next
    End Sub

End Class
