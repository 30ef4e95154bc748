''' <summary>
''' MapImageDisplay: a Windisp colour table (a title line, then tab-separated low, high, red,
''' green, blue, label) read into arrays, turned into a palette and written as ESRI .clr files.
''' </summary>
Public Class ColourTableTests
    Inherits TempDirTest

    ''' <summary>
    ''' Writes table.txt in the temp folder with the title line, each row, and CRLF after every
    ''' line. Every call uses the same name, so a later table replaces an earlier one.
    ''' </summary>
    Private Function WriteTable(ParamArray rows As String()) As String
        Dim f = Path.Combine(dir, "table.txt")
        File.WriteAllText(f, "Windisp colour table" & vbCrLf & String.Join(vbCrLf, rows) & vbCrLf)
        Return f
    End Function

    <Fact>
    Public Sub ReadColorTableFillsRowsFromOne()
        Dim nums(,) As Long = Nothing, labels() As String = Nothing, n As Integer
        Assert.True(New MapImageDisplay().ReadColorTable(WriteTable("1" & vbTab & "2" & vbTab & "255" & vbTab & "0" & vbTab & "0" & vbTab & "Low",
                                                                    "3" & vbTab & "3" & vbTab & "0" & vbTab & "255" & vbTab & "0" & vbTab & "High"), nums, labels, n))
        Assert.Equal(2, n)
        ' Rows start at index 1. Columns 1 to 5 hold low, high, red, green and blue, and the label
        ' goes only to labels.
        Assert.Equal({1L, 2, 255, 0, 0}, {nums(1, 1), nums(1, 2), nums(1, 3), nums(1, 4), nums(1, 5)})
        Assert.Equal({3L, 3, 0, 255, 0}, {nums(2, 1), nums(2, 2), nums(2, 3), nums(2, 4), nums(2, 5)})
        Assert.Equal({"Low", "High"}, {labels(1), labels(2)})
    End Sub

    ' Values 0..255 give a 256-entry palette, anything outside a 65536-entry one. Values no row
    ' covers (here 0) stay white.
    <Theory>
    <InlineData(2, 256)>
    <InlineData(300, 65536)>
    Public Sub PaletteColoursEachValueOfEachRow(high As Integer, size As Integer)
        Dim pal() As MapImageDisplay.RGBQUAD = Nothing, map() As Long = Nothing
        Call New MapImageDisplay().ConvertClrTable2bmpPalette(WriteTable("1" & vbTab & high & vbTab & "255" & vbTab & "10" & vbTab & "20" & vbTab & "Low"), pal, map)
        Assert.Equal(size, pal.Length)
        ' CInt on the first element makes the literal an Integer array. pal(high) is the last
        ' value the row covers; with high 300 it lies past 255, hence the larger palette.
        Assert.Equal({255, 10, 20}, {CInt(pal(high).rgbRed), pal(high).rgbGreen, pal(high).rgbBlue})
        Assert.Equal({255, 255, 255}, {CInt(pal(0).rgbRed), pal(0).rgbGreen, pal(0).rgbBlue})
    End Sub

    <Fact>
    Public Sub EsriClrFilesListOneColourPerValueBesideEachBil()
        Dim table = WriteTable("1" & vbTab & "2" & vbTab & "255" & vbTab & "0" & vbTab & "0" & vbTab & "Low",
                               "3" & vbTab & "3" & vbTab & "0" & vbTab & "255" & vbTab & "0" & vbTab & "High")
        ' There is one line per value from low to high, written as value, red, green and blue with
        ' single spaces: 1 and 2 come from the Low row and 3 from High. Labels are dropped.
        Dim expected = {"1 255 0 0", "2 255 0 0", "3 0 255 0"}
        Dim display As New MapImageDisplay()
        display.WriteESRIclrFileFromWindispClrFileForBil(table, Path.Combine(dir, "a.bil"))
        Assert.Equal(expected, File.ReadAllLines(Path.Combine(dir, "a.clr")))
        ' b.bil must exist for the directory search to find it. One byte is enough, since its
        ' content is not checked.
        File.WriteAllBytes(Path.Combine(dir, "b.bil"), New Byte() {1})
        display.makeESRIclrFilesForBilFiles(table, dir, "*.bil")
        Assert.Equal(expected, File.ReadAllLines(Path.Combine(dir, "b.clr")))
    End Sub

End Class
