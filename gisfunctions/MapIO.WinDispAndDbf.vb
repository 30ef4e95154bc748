' Reads and writes three kinds of map data: a comma-separated BNA vector file into a VectorMapSet,
' the 512-byte header and one-byte pixels of Windisp images, and a dBase table into a DataTable.
' The Windisp header reader and writer use the same byte positions. They pass each six-byte real
' through ConvReal2Dbl and ConvDbl2Real, which read and write one layout: an exponent byte, a
' 39-bit mantissa and a sign bit. Both image readers call ReadWindispheader first and take the
' pixel count from its Height and Width. The BNA reader reads its file twice, counting on the
' first pass so every array can be sized before any vertex is stored.
Option Strict Off
Option Explicit On 

Imports System
Imports System.IO
Imports System.IO.File

Partial Public Class MapIO


    ''' <summary>
    ''' Fills aMapset from a BNA file. All arrays are used from index 1, so element 0 stays unused.
    ''' Each feature is a header (primary name, secondary name, signed vertex count) followed by its
    ''' X,Y pairs.
    ''' </summary>
    Public Shared Sub ReadBNA_old(ByRef aMapset As gisTypes.VectorMapSet, ByVal aMapfilename As String)
        ' Input reads the fields below at commas, so the name lines are split at commas too.
        Dim aDelim As String = ","
        ' Holds the current feature's upper-left corner, the smallest X and largest Y.
        ' aMaxMapBoundingBOx holds the lower-right corner, the largest X and smallest Y.
        Dim aMinMapBoundingBOx As gisTypes.MapPoint
        Dim aMaxMapBoundingBOx As gisTypes.MapPoint
        ' Whole-map corners, kept over every vertex of every feature. Each starts at the opposite
        ' extreme, so the first vertex replaces both coordinates.
        Dim newminmax As gisTypes.MapPoint
        Dim coords() As String
        newminmax.X = Double.MaxValue
        newminmax.Y = Double.MinValue
        Dim newmaxmin As gisTypes.MapPoint
        newmaxmin.X = Double.MinValue
        newmaxmin.Y = Double.MaxValue
        Dim PrimCat As String
        Dim SecCat As String
        Dim abnaline As String

        Dim numv As Integer
        Dim numvtotal As Integer
        Dim startInd As Integer = 1
        Dim i As Integer
        Dim j As Integer

        aMapset.MapFileName = aMapfilename
        Dim s() As String = aMapset.MapFileName.Split("\")
        Dim fdir As String = s(s.GetLength(0) - 1)
        ' Drops the last four characters of the file name, so "roads.bna" gives "roads".
        aMapset.FileNameRef = Left(fdir, Len(fdir) - 4)

        Dim RNs As Integer = FreeFile()           ' Determine next file number available.
        FileOpen(RNs, aMapset.MapFileName, OpenMode.Input)      ' Open file.

        ' Get number of features in the file
        numvtotal = 0
        aMapset.NumFeatures = 0
        ' count the number of lines starting with a quote in the file
        ' it corresponds to the number of features in this file
        Do Until EOF(RNs)
            abnaline = LineInput(RNs)                           ' Read a line from the input file RNs
            If Left(abnaline, 1) = Chr(34) Then
                aMapset.NumFeatures = aMapset.NumFeatures + 1      ' found a feature, increment the number of features
                coords = abnaline.Split(aDelim)
                ' A header whose count is 1 and that has more than four fields holds the point's
                ' coordinates on the same line. For example, "A","B",1,10.5,20.3 splits into five
                ' fields and counts one vertex. In every other case the vertices sit on the
                ' following lines, and each of those lines is counted below.
                If CInt(coords(2)) = 1 And coords.GetUpperBound(0) > 3 Then
                    numvtotal = numvtotal + 1
                End If
            Else
                numvtotal = numvtotal + 1
            End If
        Loop
        FileClose(RNs)                                  ' close the file looking for the number of features
        aMapset.TotalNumVertices = numvtotal
        ' Row 1 of Featurenames takes the primary name and row 2 the secondary name.
        ' FeatureVertices has row 1 for X and row 2 for Y, with one column per vertex.
        ReDim aMapset.Featurenames(2, aMapset.NumFeatures)
        ReDim aMapset.featureIndex(aMapset.NumFeatures)
        ReDim aMapset.FeatureVertices(2, numvtotal)
        ReDim aMapset.featureNumberOfVertices(aMapset.NumFeatures)
        ReDim aMapset.FeatureLR(aMapset.NumFeatures)
        ReDim aMapset.FeatureUL(aMapset.NumFeatures)
        ReDim aMapset.featureNumberOfSubFeatures(aMapset.NumFeatures)

        For i = 1 To aMapset.NumFeatures
            aMapset.featureNumberOfSubFeatures(i) = 1
        Next i
        ' Reopened to read from the start. Input reads comma-separated fields regardless of line
        ' breaks, so a point whose coordinates share its header line is read the same way as one
        ' whose coordinates are on the next line.
        FileOpen(RNs, aMapset.MapFileName, OpenMode.Input)      ' Open file.

        For i = 1 To aMapset.NumFeatures   ' for each feature in the file (Actually more than one feature at a time (all parts))

            ' Reset for each feature to opposite extremes, so the feature's first vertex sets all
            ' four values.
            aMinMapBoundingBOx.X = Double.MaxValue
            aMinMapBoundingBOx.Y = Double.MinValue
            aMaxMapBoundingBOx.X = Double.MinValue
            aMaxMapBoundingBOx.Y = Double.MaxValue

            Input(RNs, PrimCat)
            Input(RNs, SecCat)
            Input(RNs, numv)

            aMapset.Featurenames(1, i) = PrimCat
            aMapset.Featurenames(2, i) = SecCat
            ' Position of the feature's first vertex in FeatureVertices. It advances by the size
            ' of each feature's count.
            aMapset.featureIndex(i) = startInd
            aMapset.featureNumberOfVertices(i) = numv

            ' The sign of the count picks the shape: positive is a polygon (exactly 1 is a point)
            ' and negative is a polyline of that many vertices. MapFeaturesType is overwritten for
            ' each feature, so the last non-empty feature decides it.
            If numv > 0 Then     ' reading Polygons
                If numv = 1 Then
                    aMapset.MapFeaturesType = gisTypes.ShapeType.Point
                Else
                    aMapset.MapFeaturesType = gisTypes.ShapeType.Polygon
                End If
                For j = startInd To startInd + numv - 1
                    Dim p1 As Double
                    Dim p2 As Double
                    Input(RNs, p1)
                    Input(RNs, p2)
                    aMapset.FeatureVertices(1, j) = p1
                    aMapset.FeatureVertices(2, j) = p2
                    If aMapset.FeatureVertices(1, j) < aMinMapBoundingBOx.X Then
                        aMinMapBoundingBOx.X = aMapset.FeatureVertices(1, j)
                    End If
                    ' Y is compared with > for the upper-left corner because that corner has the
                    ' largest Y.
                    If aMapset.FeatureVertices(2, j) > aMinMapBoundingBOx.Y Then
                        aMinMapBoundingBOx.Y = aMapset.FeatureVertices(2, j)
                    End If
                    If aMapset.FeatureVertices(1, j) > aMaxMapBoundingBOx.X Then
                        aMaxMapBoundingBOx.X = aMapset.FeatureVertices(1, j)
                    End If
                    If aMapset.FeatureVertices(2, j) < aMaxMapBoundingBOx.Y Then
                        aMaxMapBoundingBOx.Y = aMapset.FeatureVertices(2, j)
                    End If
                    If aMapset.FeatureVertices(1, j) < newminmax.X Then
                        newminmax.X = aMapset.FeatureVertices(1, j)
                    End If
                    If aMapset.FeatureVertices(2, j) > newminmax.Y Then
                        newminmax.Y = aMapset.FeatureVertices(2, j)
                    End If
                    If aMapset.FeatureVertices(1, j) > newmaxmin.X Then
                        newmaxmin.X = aMapset.FeatureVertices(1, j)
                    End If
                    If aMapset.FeatureVertices(2, j) < newmaxmin.Y Then
                        newmaxmin.Y = aMapset.FeatureVertices(2, j)
                    End If
                Next
                aMapset.FeatureUL(i).X = aMinMapBoundingBOx.X
                aMapset.FeatureUL(i).Y = aMinMapBoundingBOx.Y
                aMapset.FeatureLR(i).X = aMaxMapBoundingBOx.X
                aMapset.FeatureLR(i).Y = aMaxMapBoundingBOx.Y
            ElseIf numv < 0 Then  ' reading polylines
                aMapset.MapFeaturesType = gisTypes.ShapeType.PolyLine
                For j = startInd To startInd + (numv * -1) - 1
                    Dim p1 As Double
                    Dim p2 As Double
                    Input(RNs, p1)
                    Input(RNs, p2)
                    aMapset.FeatureVertices(1, j) = p1
                    aMapset.FeatureVertices(2, j) = p2
                    If aMapset.FeatureVertices(1, j) < aMinMapBoundingBOx.X Then
                        aMinMapBoundingBOx.X = aMapset.FeatureVertices(1, j)
                    End If
                    If aMapset.FeatureVertices(2, j) > aMinMapBoundingBOx.Y Then
                        aMinMapBoundingBOx.Y = aMapset.FeatureVertices(2, j)
                    End If
                    If aMapset.FeatureVertices(1, j) > aMaxMapBoundingBOx.X Then
                        aMaxMapBoundingBOx.X = aMapset.FeatureVertices(1, j)
                    End If
                    If aMapset.FeatureVertices(2, j) < aMaxMapBoundingBOx.Y Then
                        aMaxMapBoundingBOx.Y = aMapset.FeatureVertices(2, j)
                    End If
                    If aMapset.FeatureVertices(1, j) < newminmax.X Then
                        newminmax.X = aMapset.FeatureVertices(1, j)
                    End If
                    If aMapset.FeatureVertices(2, j) > newminmax.Y Then
                        newminmax.Y = aMapset.FeatureVertices(2, j)
                    End If
                    If aMapset.FeatureVertices(1, j) > newmaxmin.X Then
                        newmaxmin.X = aMapset.FeatureVertices(1, j)
                    End If
                    If aMapset.FeatureVertices(2, j) < newmaxmin.Y Then
                        newmaxmin.Y = aMapset.FeatureVertices(2, j)
                    End If
                Next
                aMapset.FeatureUL(i).X = aMinMapBoundingBOx.X
                aMapset.FeatureUL(i).Y = aMinMapBoundingBOx.Y
                aMapset.FeatureLR(i).X = aMaxMapBoundingBOx.X
                aMapset.FeatureLR(i).Y = aMaxMapBoundingBOx.Y
            End If
            ' Counts of 4 and then -3 put the first feature in vertices 1 to 4 and the second in 5
            ' to 7, and the next feature starts at 8.
            startInd = startInd + Math.Abs(numv)
        Next
        ReDim aMapset.FeatureMmax(aMapset.NumFeatures)
        ReDim aMapset.FeatureMmin(aMapset.NumFeatures)
        ReDim aMapset.FeatureZmax(aMapset.NumFeatures)
        ReDim aMapset.FeatureZmin(aMapset.NumFeatures)

        ' ReDim without Preserve clears the values set earlier. The loop then gives each feature
        ' one sub-feature that starts at index 0 and holds all its vertices, with zero M and Z
        ' ranges.
        ReDim aMapset.featureNumberOfSubFeatures(aMapset.NumFeatures)
        ReDim aMapset.featureSubFeatureIndex(aMapset.NumFeatures, 1)
        ReDim aMapset.featureSubFeatureNumVertices(aMapset.NumFeatures, 1)
        For i = 1 To aMapset.NumFeatures
            aMapset.FeatureMmax(i) = 0
            aMapset.FeatureMmin(i) = 0
            aMapset.FeatureZmax(i) = 0
            aMapset.FeatureZmin(i) = 0
            aMapset.featureNumberOfSubFeatures(i) = 1
            aMapset.featureSubFeatureIndex(i, 1) = 0
            aMapset.featureSubFeatureNumVertices(i, 1) = aMapset.featureNumberOfVertices(i)
        Next
        aMapset.MapUL.X = newminmax.X
        aMapset.MapUL.Y = newminmax.Y
        aMapset.MapLR.X = newmaxmin.X
        aMapset.MapLR.Y = newmaxmin.Y

        Dim Xnames(2) As String
        Xnames(1) = "Prim_ID"
        Xnames(2) = "Sec_ID"
        ' Builds the attribute table from the two name rows, using Prim_ID and Sec_ID as column
        ' names. Element 0 of Xnames is left empty, like element 0 of the other arrays.
        aMapset.MapDataTable = ReadDataTables.ReadRowColArrayToDataTable(aMapset.Featurenames, Xnames, False)
        FileClose(RNs)
    End Sub

    ''' <summary>
    ''' Reads the Windisp header fields from fixed byte positions, then checks the image type, the
    ''' projection and the file length. On a rejected file the header comes back with zero DX and
    ''' DY, which the image readers use to detect failure.
    ''' </summary>
    Public Shared Function ReadWindispheader(ByVal afname As String) As gisTypes.WindispHeader

        ' Open file.
        'pretest reads the file to verify that it is at least 512 bytes long
        Dim s2 As New FileStream(afname, FileMode.Open)
        ' Files shorter than the 512-byte header return Nothing before being opened in binary
        ' mode.
        If CInt(s2.Length) < 512 Then
            s2.Close()
            Return Nothing
        End If
        s2.Close()


        Dim Outputhdr As New gisTypes.WindispHeader
        Dim aValue As Byte
        Dim aRealValue(5) As Byte
        Dim i As Integer
        Dim RNs As Integer = FreeFile()           ' Determine next file number available.
        FileOpen(RNs, afname, OpenMode.Binary)      ' Open file.

        ' FileGet positions start at 1: byte 23 holds the image type and byte 24 the projection.
        FileGet(RNs, aValue, 23)
        Outputhdr.ImageType = aValue
        FileGet(RNs, aValue)
        Outputhdr.Projection = aValue
        ' Height starts at byte 31 and Width follows at once. The number of bytes each takes
        ' depends on its type in WindispHeader.
        FileGet(RNs, Outputhdr.Height, 31)
        FileGet(RNs, Outputhdr.Width)
        ' Reading byte 38 leaves the position at 39, so the 80 title bytes come from bytes 39 to
        ' 118. Each byte is turned into a character with Chr.
        FileGet(RNs, aValue, 38)
        Outputhdr.Title = ""
        For i = 1 To 80
            FileGet(RNs, aValue)
            Outputhdr.Title = Outputhdr.Title & Chr(aValue)
        Next

        ' Reading byte 120 moves the position to 121. The eight six-byte reals from LatCenter to
        ' Parallel2 fill bytes 121 to 168.
        FileGet(RNs, aValue, 120)
        For i = 0 To 5
            FileGet(RNs, aRealValue(i))
        Next
        Outputhdr.LatCenter = ConvReal2Dbl(aRealValue)
        For i = 0 To 5
            FileGet(RNs, aRealValue(i))
        Next
        Outputhdr.LongCenter = ConvReal2Dbl(aRealValue)
        For i = 0 To 5
            FileGet(RNs, aRealValue(i))
        Next
        Outputhdr.XCenter = ConvReal2Dbl(aRealValue)
        For i = 0 To 5
            FileGet(RNs, aRealValue(i))
        Next
        Outputhdr.yCenter = ConvReal2Dbl(aRealValue)
        For i = 0 To 5
            FileGet(RNs, aRealValue(i))
        Next
        Outputhdr.DX = ConvReal2Dbl(aRealValue)
        For i = 0 To 5
            FileGet(RNs, aRealValue(i))
        Next
        Outputhdr.DY = ConvReal2Dbl(aRealValue)
        For i = 0 To 5
            FileGet(RNs, aRealValue(i))
        Next
        Outputhdr.Parallel1 = ConvReal2Dbl(aRealValue)
        For i = 0 To 5
            FileGet(RNs, aRealValue(i))
        Next
        Outputhdr.Parallel2 = ConvReal2Dbl(aRealValue)
        ' Lower, Upper and Missing are read in sequence with the sizes of their field types. Slope
        ' and Intercept follow as six-byte reals, then Decimals.
        FileGet(RNs, Outputhdr.Lower)
        FileGet(RNs, Outputhdr.Upper)
        FileGet(RNs, Outputhdr.Missing)
        For i = 0 To 5
            FileGet(RNs, aRealValue(i))
        Next
        Outputhdr.Slope = ConvReal2Dbl(aRealValue)
        For i = 0 To 5
            FileGet(RNs, aRealValue(i))
        Next
        Outputhdr.Intercept = ConvReal2Dbl(aRealValue)
        FileGet(RNs, Outputhdr.Decimals)

        FileClose(RNs)
        Dim p1 As Integer = Outputhdr.ImageType
        Dim p2 As Integer = Outputhdr.Projection
        ' Accepts only the listed image types and projections. After that, the file must be
        ' exactly the header plus one byte per pixel: 100 rows by 200 columns requires 20512
        ' bytes, and any other length is rejected.
        Select Case p1
            Case 0, 1, 6, 10, 11, 12, 13, 14, 100, 101, 106, 110, 111, 112, 113, 114, 200, 216
                Select Case p2
                    Case 0, 2, 3, 4, 5, 6, 8, 9
                        Dim tstream As New FileStream(afname, FileMode.Open)
                        Dim filesize As Integer = tstream.Length
                        Dim testsize As Integer = 512 + Outputhdr.Height * Outputhdr.Width
                        If filesize <> testsize Then
                            tstream.Close()
                            ' Resets the header and puts the reason in Title, so callers get zero
                            ' numeric fields together with a message.
                            Outputhdr = Nothing
                            Outputhdr.Title = "This is not a valid Windisp file"
                            Return Outputhdr
                        End If
                        tstream.Close()
                        Return Outputhdr
                    Case Else
                        Outputhdr = Nothing
                        Outputhdr.Title = "No valid windisp projection found on this file. This is not a valid windisp file"
                        Return Outputhdr
                End Select
            Case Else
                Outputhdr = Nothing
                Outputhdr.Title = "This file does not have a valid 'windisp image type' parameter. This is not a valid windisp file"
                Return Outputhdr
        End Select

    End Function

    ''' <summary>
    ''' Writes the header fields at the positions ReadWindispheader reads. The file is opened in
    ''' Binary mode without truncation, so bytes this method does not write, such as those before
    ''' 23, bytes 119 to 120 and the pixel data after 512, keep whatever the file already holds.
    ''' </summary>
    Public Sub WriteWindispheader(ByVal afname As String, ByVal aWDhdr As gisTypes.WindispHeader)

        ' Open file.
        Dim aValue As Byte
        Dim aRealValue(5) As Byte
        Dim i As Integer
        Dim RNs As Integer = FreeFile()           ' Determine next file number available.
        FileOpen(RNs, afname, OpenMode.Binary)      ' Open file.

        FilePut(RNs, aWDhdr.ImageType, 23)
        FilePut(RNs, aWDhdr.Projection)
        FilePut(RNs, aWDhdr.Height, 31)
        FilePut(RNs, aWDhdr.Width)
        ' The title starts at byte 39, as in the reader. Seek moves there without reading, which
        ' would fail past the end of a new file.
        Seek(RNs, 39)
        ' A shorter title is padded with spaces to exactly 80 bytes, and a longer one is cut to
        ' 80, so the reals always start at byte 121.
        If Len(aWDhdr.Title) <= 80 Then
            FilePut(RNs, aWDhdr.Title, , False)
            For i = Len(aWDhdr.Title) + 1 To 80
                FilePut(RNs, " ", , False)
            Next
        Else
            FilePut(RNs, Left(aWDhdr.Title, 80), , False)
        End If
        Seek(RNs, 121)
        ' ConvDbl2Real fills aRealValue in place. The same array is reused for every field, so
        ' each value is written out before the next conversion.
        ConvDbl2Real(aWDhdr.LatCenter, aRealValue)
        For i = 0 To 5
            FilePut(RNs, aRealValue(i))
        Next
        ConvDbl2Real(aWDhdr.LongCenter, aRealValue)
        For i = 0 To 5
            FilePut(RNs, aRealValue(i))
        Next
        ConvDbl2Real(aWDhdr.XCenter, aRealValue)
        For i = 0 To 5
            FilePut(RNs, aRealValue(i))
        Next
        ConvDbl2Real(aWDhdr.yCenter, aRealValue)
        For i = 0 To 5
            FilePut(RNs, aRealValue(i))
        Next
        ConvDbl2Real(aWDhdr.DX, aRealValue)
        For i = 0 To 5
            FilePut(RNs, aRealValue(i))
        Next
        ConvDbl2Real(aWDhdr.DY, aRealValue)
        For i = 0 To 5
            FilePut(RNs, aRealValue(i))
        Next
        ConvDbl2Real(aWDhdr.Parallel1, aRealValue)
        For i = 0 To 5
            FilePut(RNs, aRealValue(i))
        Next
        ConvDbl2Real(aWDhdr.Parallel2, aRealValue)
        For i = 0 To 5
            FilePut(RNs, aRealValue(i))
        Next
        FilePut(RNs, aWDhdr.Lower)
        FilePut(RNs, aWDhdr.Upper)
        FilePut(RNs, aWDhdr.Missing)
        ConvDbl2Real(aWDhdr.Slope, aRealValue)
        For i = 0 To 5
            FilePut(RNs, aRealValue(i))
        Next
        ConvDbl2Real(aWDhdr.Intercept, aRealValue)
        For i = 0 To 5
            FilePut(RNs, aRealValue(i))
        Next
        FilePut(RNs, aWDhdr.Decimals)
        FileClose(RNs)
    End Sub


    '
    ' This Shared function converts a Double to the Windisp Real Number format.
    ' The result is written into the 6 bytes of the array provided, the exponent in anArr(0).
    '
    Shared Sub ConvDbl2Real(ByVal the_number As Double, ByRef anArr() As Byte)
        ' Holds the eight bits of one output byte, least significant first.
        Dim NumBinary(7) As Byte ' Array with 8 itens each of them is 1 Byte

        Dim byte_ As Byte

        Dim i, k, count, Exponent, signal As Integer
        Dim number As Double

        Dim temp As Double

        ' Exponent calculation
        If Math.Abs(the_number) >= 1 Then
            ' The natural log times 3 gives only a rough first exponent, above the true base-2
            ' power. The loops below shift it to the exact value. For example, 3 gives
            ' CByte(3.2958 + 129) = 132.
            Exponent = CByte((Math.Log(Math.Abs(the_number)) * 3) + 129)
        ElseIf the_number = 0 Then
            ' For zero, Exponent is 0 and temp is 2^39. All mantissa bits below bit 39 are then
            ' zero, and bit 39 is replaced by a sign of 0, so all six bytes are zero. ConvReal2Dbl
            ' reads that back as zero through its exponent check.
            Exponent = 0
            temp = 549755813888
        ElseIf Math.Abs(the_number) < 1 Then
            Exponent = CByte((Math.Log(Math.Abs(the_number)) * 3) + 128)
        End If

        If (the_number < 0) Then
            signal = -1
        Else
            signal = 1
        End If


        ' This equation just works for the_number is different from zero
        If the_number <> 0 Then
            ' Scales the magnitude so temp is the mantissa times 2^39. The loops below then keep
            ' temp from 2^39 up to but not including 2^40, so the leading 1 lands in bit 39.
            ' Example: -2 starts with Exponent 131 and temp 2^38; one doubling gives temp 2^39 and
            ' Exponent 130, encoded as {130,0,0,0,0,128}. 0.5 starts at 2^41 and is halved to 2^39
            ' with Exponent 128.
            temp = the_number * 549755813888 / (signal * (2 ^ (Exponent - 129)))

            If temp >= (549755813888 * 2) Then
                Do
                    temp = temp / 2
                    Exponent += 1
                Loop Until temp < (549755813888 * 2)
            End If

            If temp < (549755813888) Then
                Do
                    temp = temp * 2
                    Exponent -= 1
                Loop Until temp >= (549755813888)
            End If

            ' Rounding keeps an integer 40-bit mantissa. For 3, temp is 3·2^39/2^3 = 1.5·2^37,
            ' doubled twice to 1.5·2^39 with Exponent 130. This sets bits 39 and 38, and the
            ' encoding is {130,0,0,0,0,64}.
            temp = Math.Round(temp, 0)
        End If

        ' First Byte is the Exponent
        anArr(0) = Exponent

        Dim aRealValue As Double
        aRealValue = temp


        ' After halving, the fraction is 0.5 exactly when aRealValue is odd, so number becomes its
        ' lowest bit.
        number = aRealValue / 2

        ' In order to find the bits for 'number', the concept of fractions is used, so
        ' we find a dividing the parts after zero, it happens looking for 0.5, 0.25, ...
        If number - Int(number) <> 0 Then
            number = 1
        Else
            number = 0
        End If

        ' Passes k = 1 to 5 fill anArr(1) to anArr(5) with mantissa bits 0 to 39, least
        ' significant first. Each step shifts aRealValue right by one bit through Int of half its
        ' value.
        For k = 1 To 5
            For i = 0 To 7

                ' The last bit holds the sign
                If k = 5 And i = 7 Then
                    If signal = 1 Then
                        number = 0
                    Else
                        number = 1
                    End If
                End If

                NumBinary(i) = Math.Round(number)
                aRealValue = Int(aRealValue / 2)
                number = aRealValue / 2

                If number - Int(number) <> 0 Then
                    number = 1
                Else
                    number = 0
                End If
            Next

            byte_ = 0
            count = 0

            ' Here the array with binarys will be translated to an Byte
            For i = 0 To 7
                ' Rebuilds the byte by adding each bit times its power of two.
                byte_ = Math.Round(byte_ + (NumBinary(i) * (2 ^ count)))
                count += 1
            Next

            anArr(k) = byte_
        Next
    End Sub

    '
    ' This Shared function converts a number from the Windisp REAL Number format
    ' to a Double. This function expects the 6 bytes of the number in the array provided,
    ' the exponent in anArr(0), and returns a double.
    '
    Shared Function ConvReal2Dbl(ByVal anArr() As Byte) As Double

        ' Holds the eight bits of the byte being decoded, least significant first.
        Dim NumBinary(7) As Byte ' Array with 8 itens each of them is 1 Byte

        Dim bit As Byte
        Dim number, byteAux As Byte
        Dim position, k, count As Integer
        Dim Exponent As Integer = 0
        Dim signal As Integer
        Dim num As Double = 0

        ' Get the exponent of ANumReal
        bit = anArr(0) Mod 2

        ' Splits anArr(0) into bits and sums them back, so Exponent ends up equal to anArr(0) as
        ' an integer.
        number = anArr(0)
        For position = 0 To 7
            NumBinary(position) = bit
            number \= 2
            bit = (number Mod 2)
        Next

        ' Exp represents the part related to the exponent of the number
        ' Exp will be used in the final equation in order to return the number
        count = 0
        For position = 0 To 7
            Exponent = Exponent + (NumBinary(position) * 2 ^ (count))
            count += 1
        Next


        ' count runs from 0 to 39 across the five bytes, so anArr(1) gives weights 2^0 to 2^7 and
        ' anArr(5) gives 2^32 to 2^39.
        count = 0

        For k = 1 To 5
            byteAux = anArr(k)

            ' Here we have a byte (in .net a byte is seen like a integer).
            ' We will try to find your bits using a divider by two
            bit = byteAux Mod 2
            number = byteAux
            For position = 0 To 7
                NumBinary(position) = bit
                number \= 2
                bit = number Mod 2
            Next

            For position = 0 To 7

                ' Verify if you are reading the sign
                If k = 5 And position = 7 Then
                    ' The top bit of anArr(5) holds the sign. Setting it to 1 restores the leading
                    ' mantissa bit, so num lies between 2^39 and 2^40 - 1 and num / 2^39 lies in
                    ' [1, 2). Decoding {130,0,0,0,0,64} gives 1.5 · 2^1 = 3.
                    If NumBinary(position) = 0 Then
                        signal = 1
                    Else
                        signal = -1
                    End If
                    NumBinary(position) = 1
                End If

                num = num + (NumBinary(position) * 2 ^ (count))
                count += 1
            Next
        Next

        ' Combine the sign, the mantissa and the exponent (stored with a bias of 129)
        Dim number2 As Double = signal * (num / 549755813888) * (2 ^ (Exponent - 129))

        ' An exponent byte of 0 means zero whatever the mantissa bytes hold, which matches how
        ' ConvDbl2Real encodes zero.
        If Exponent = 0 Then
            number2 = 0
        End If

        ' The result goes through RoundToSignificant with 11 before it is returned.
        number2 = ProgrammingUtilities.RoundToSignificant(number2, 11)

        Return number2
    End Function

    Public Shared Sub ReadWindispImageTo1DArray(ByVal afilename As String, ByRef ImageData() As Byte)

        Dim fstream As Integer
        Dim whdr As gisTypes.WindispHeader = ReadWindispheader(afilename)

        ' A zero DX or DY marks a rejected header, and the caller then gets Nothing instead of
        ' pixels.
        If whdr.DX = 0 Or whdr.DY = 0 Then
            ImageData = Nothing
            Exit Sub
        End If

        ' Open file.
        fstream = FreeFile()           ' Determine next file number available.
        FileOpen(fstream, afilename, OpenMode.Binary)      ' Open file.

        Dim nCols, nRows As Long
        nCols = whdr.Width
        nRows = whdr.Height
        ' One byte per pixel, with rows stored one after another, so the pixel at column c and row
        ' r is at c + r·nCols.
        ReDim ImageData(nCols * nRows - 1)
        ' Position 513 is the first byte after the 512-byte header. The whole array is filled from
        ' there.
        FileGet(fstream, ImageData, 513, , False)
        FileClose(fstream)

    End Sub
    Public Shared Sub ReadWindispImageTo2DArray(ByVal afilename As String, ByRef ImageData2D(,) As Byte)

        Dim ImageData() As Byte
        Dim whdr As gisTypes.WindispHeader = ReadWindispheader(afilename)

        ' On a rejected header the method returns without assigning ImageData2D.
        If whdr.DX = 0 Or whdr.DY = 0 Then
            ImageData = Nothing
            Exit Sub
        End If

        Dim nCols, nRows As Long
        nCols = whdr.Width
        nRows = whdr.Height
        ReDim ImageData(nCols * nRows - 1)

        Dim strm As New FileStream(afilename, FileMode.Open, FileAccess.Read, FileShare.Read)
        Dim reader As New BinaryReader(strm)
        Dim output(511) As Byte

        ' Reads and discards the 512 header bytes so the stream sits at the first pixel.
        output = reader.ReadBytes(512)
        ImageData = reader.ReadBytes(nCols * nRows)
        reader.Close()
        ' The first index is the column and the second the row. With a width of 3, pixel byte 4
        ' (counting from 0) goes to ImageData2D(1,1).
        ReDim ImageData2D(nCols - 1, nRows - 1)
        Dim i, j As Integer
        For j = 0 To nRows - 1
            For i = 0 To nCols - 1
                ImageData2D(i, j) = ImageData(i + (j * nCols))
            Next
        Next


    End Sub


    Partial Public Class ReadDataTables

        ''' <summary>
        ''' The Jet dBase IV provider treats the folder as the database and the file name without
        ''' extension as the table name. Every column is copied with the type the reader reports.
        ''' </summary>
        Public Shared Function ReadDBFtoDataTable(ByVal dbfFilename As String) As System.Data.DataTable
            Dim aDT As New System.Data.DataTable("DataTable")

            Dim tempDir As String
            Dim ConnString As String
            Dim sDir As String = System.IO.Path.GetDirectoryName(dbfFilename)
            Dim sFilename As String = System.IO.Path.GetFileNameWithoutExtension(dbfFilename)
            ' Following code for the path is only till vb6 old windows 98
            If Len(sFilename) > 8 Then
                tempDir = System.IO.Path.GetTempPath
                If Not tempDir.EndsWith("\") Then
                    tempDir = tempDir + "\"
                End If
                If System.IO.File.Exists(tempDir & "temp.dbf") Then
                    System.IO.File.Delete(tempDir & "temp.dbf")
                End If
                System.IO.File.Copy(dbfFilename, tempDir & "temp.dbf")
                sDir = tempDir
                sFilename = "temp"
            End If

            ConnString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sDir & ";Extended Properties=dBase IV"

            Dim Connection As New System.Data.OleDb.OleDbConnection(ConnString)
            Connection.Open()

            ' Brackets in the name are removed so it cannot end the bracketed table name early.
            Dim Command = New System.Data.OleDb.OleDbCommand("SELECT * FROM [" & sFilename.Replace("]", "") & "]", Connection)
            ' SequentialAccess requires each row's columns to be read in ascending order, which
            ' the inner loop does.
            Dim DataReader As System.Data.OleDb.OleDbDataReader = _
               Command.ExecuteReader(System.Data.CommandBehavior.SequentialAccess)

            Dim numc As Integer = DataReader.FieldCount
            Dim i, j As Integer


            aDT.Clear()
            aDT.Columns.Clear()
            For i = 0 To numc - 1
                aDT.Columns.Add(DataReader.GetName(i))
                aDT.Columns(i).DataType = DataReader.GetFieldType(i)
            Next
            j = 0
            Do While DataReader.Read
                aDT.Rows.Add()
                For i = 0 To numc - 1
                    aDT.Rows(j)(i) = DataReader(i)   ' could potentially need a typecast here
                Next
                j = j + 1
            Loop

            ' Columns become read-only only after all rows are filled, because writing values into
            ' a read-only column raises an error.
            For i = 0 To numc - 1
                aDT.Columns(i).ReadOnly = True
            Next

            Connection.Close()

            ' Deletes the temporary copy only when one was made.
            If tempDir IsNot Nothing Then
                System.IO.File.Delete(tempDir & "temp.dbf")
            End If

            Return aDT
        End Function

    End Class

End Class
