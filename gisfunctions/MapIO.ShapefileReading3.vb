' Loads a shapefile's geometry into a VectorMapSet. The .shx index next to the .shp is read first,
' to learn how many features there are and where each record starts; then each record is read from
' the .shp at that position. Each shape type runs in two passes. The first decodes every record
' into a temporary array of typed records while summing vertex counts; the second sizes
' FeatureVertices once and lays all X/Y pairs end to end in it, filling each feature's start
' column, vertex count and bounding box. CheckCount runs before any array is sized from a count
' read from disk, so a count that would run past the end of the file raises InvalidDataException
' instead of allocating. Feature and vertex arrays are addressed from 1, with element 0 left
' unused.
Option Strict Off
Option Explicit On

Imports System.IO

Partial Public Class MapIO
    '*
    '* provides functions to read ArcGIS shapefiles: .shp file
    '*          .shp contains the vector data of a map
    '*
    '* subroutines
    '*          ReadShapefile3 - reads a shapefile (.shp with its .shx index)
    '*

    Public Shared Sub ReadShapefile3(ByRef aMapset As gisTypes.VectorMapSet, ByVal aMapfilename As String)
        ' handyUtils supplies Big2LitlEndian, applied to every integer the shapefile format stores
        ' big-endian: the file lengths, the index offsets and content lengths, and each record's
        ' number and content length. Version, shape type, counts and coordinates are stored
        ' little-endian and are read as they are.
        Dim handyUtils As New ProgrammingUtilities
        Dim polygonRead As gisTypes.Polygon
        Dim polyMRead As gisTypes.PolygonM
        Dim pointRead As gisTypes.PointRecord
        Dim multipointRead As gisTypes.MultiPoint
        Dim polyLineRead As gisTypes.PolyLine
        Dim pointMRead As gisTypes.PointM
        Dim multiPointMRead As gisTypes.MultiPointM
        Dim polyLineMRead As gisTypes.PolyLineM
        Dim primitiveType As Integer
        Dim inumverticesTotal As Integer
        Dim inumverticesTotalFinal As Integer
        Dim offset2 As Integer
        Dim f As Integer
        Dim i1 As Integer
        Dim iShapefile As Integer
        Dim shapefileHeader As gisTypes.ShapefileHeader
        Dim indexfileHeader As gisTypes.IndexfileHeader
        Dim lIntBuf As Integer
        Dim IndexRecords As Integer
        Dim indexfilename As String
        Dim iIndex As Integer
        Dim shapefileLength As Long

        ' The full path and bare base name are stored before any reading, so the map set carries
        ' them even if a later read throws.
        aMapset.MapFileName = aMapfilename
        aMapset.FileNameRef = Path.GetFileNameWithoutExtension(aMapset.MapFileName)

        ' The .shp is opened before the Try, so a failed open leaves nothing for the Finally block
        ' to close.
        iShapefile = FreeFile()
        FileOpen(iShapefile, aMapset.MapFileName, OpenMode.Binary)
        Try
        ' Total .shp size in bytes; every CheckCount on a record measures against this value.
        shapefileLength = LOF(iShapefile)
        'get file header
        FileGet(iShapefile, lIntBuf, 25)
        ' FileGet positions in Binary mode count from 1, so position 25 is byte offset 24, where
        ' the format keeps the file length as a big-endian count of 16-bit words.
        shapefileHeader.FileLength = handyUtils.Big2LitlEndian(lIntBuf)
        ' Version sits at byte 28 and shape type at byte 32, both little-endian Integers.
        FileGet(iShapefile, shapefileHeader.Version, 29)
        FileGet(iShapefile, shapefileHeader.ShapeType, 33)
        ' Eight bounding-box Doubles start at byte 36 in 8-byte steps: X min, Y min, X max, Y max,
        ' then the Z range and the M range.
        FileGet(iShapefile, shapefileHeader.BoundingBoxXmin, 37)
        FileGet(iShapefile, shapefileHeader.BoundingBoxYmin, 37 + 8)
        FileGet(iShapefile, shapefileHeader.BoundingBoxXmax, 37 + 16)
        FileGet(iShapefile, shapefileHeader.BoundingBoxYmax, 37 + 24)
        FileGet(iShapefile, shapefileHeader.BoundingBoxZmin, 37 + 32)
        FileGet(iShapefile, shapefileHeader.BoundingBoxZmax, 37 + 40)
        FileGet(iShapefile, shapefileHeader.BoundingBoxMmin, 37 + 48)
        FileGet(iShapefile, shapefileHeader.BoundingBoxMmax, 37 + 56)
        ' read IndexfileName
        indexfilename = Path.GetDirectoryName(aMapfilename)
        ' GetDirectoryName returns a root with its trailing backslash, such as "C:\", so a
        ' backslash is added only when it is missing from a non-empty directory. The .shx must sit
        ' beside the .shp with the same base name.
        If indexfilename <> "" AndAlso indexfilename.EndsWith("\") = False Then
            indexfilename = indexfilename + "\"
        End If
        ' The .shx is looked up only by swapping the extension on the .shp's own name; for
        ' maps\roads.shp this builds maps\roads.shx.
        indexfilename = indexfilename + Path.GetFileNameWithoutExtension(aMapfilename) + ".shx"
        iIndex = FreeFile()
        ' The .shx header has the same 100-byte layout as the .shp header, but only its length
        ' field decides how many records are read.
        FileOpen(iIndex, indexfilename, OpenMode.Binary)
        FileGet(iIndex, lIntBuf, 25)
        indexfileHeader.FileLength = handyUtils.Big2LitlEndian(lIntBuf)
        ' The length counts 16-bit words; the 100-byte header is 50 words and each index entry is
        ' 8 bytes, or 4 words. A length of 90 gives (90 - 50) / 4 = 10 records.
        IndexRecords = CInt((indexfileHeader.FileLength - 50) / 4)
        ' Entries start at position 101 and take 8 bytes each, so 10 records need 101 + 80 - 1 =
        ' 180 bytes. A shorter .shx, or a negative count, throws here before the array below is
        ' allocated.
        CheckCount(IndexRecords, 101, 8, LOF(iIndex))
        ' Sized IndexRecords + 1 so that entries can be addressed 1 to IndexRecords.
        Dim IndexRecord(IndexRecords) As gisTypes.IndexRecord
        FileGet(iIndex, indexfileHeader.Version, 29)
        FileGet(iIndex, indexfileHeader.ShapeType, 33)
        FileGet(iIndex, indexfileHeader.BoundingBoxXmin, 37)
        FileGet(iIndex, indexfileHeader.BoundingBoxYmin, 37 + 8)
        FileGet(iIndex, indexfileHeader.BoundingBoxXmax, 37 + 16)
        FileGet(iIndex, indexfileHeader.BoundingBoxYmax, 37 + 24)
        FileGet(iIndex, indexfileHeader.BoundingBoxZmin, 37 + 32)
        FileGet(iIndex, indexfileHeader.BoundingBoxZmax, 37 + 40)
        FileGet(iIndex, indexfileHeader.BoundingBoxMmin, 37 + 48)
        ' This last header read ends at byte 100, leaving the file position at the first index
        ' entry. The loop below depends on that order, because its FileGet calls take no position
        ' and simply read on from there.
        FileGet(iIndex, indexfileHeader.BoundingBoxMmax, 37 + 56)
        ' Each entry is two big-endian Integers read in sequence: the record's offset from the
        ' start of the .shp, and its content length, both in 16-bit words.
        For f = 1 To IndexRecords
            FileGet(iIndex, lIntBuf)
            IndexRecord(f).Offset = handyUtils.Big2LitlEndian(lIntBuf)
            FileGet(iIndex, lIntBuf)
            IndexRecord(f).ContentLength = handyUtils.Big2LitlEndian(lIntBuf)
        Next f
        'at this point, the .shp file is open and the header is read
        FileClose(iIndex)
        ' Zeroing the file number tells the Finally block that the index is already closed, so it
        ' is not closed a second time.
        iIndex = 0
        ' The feature count comes from the index alone; the .shp is never scanned to count
        ' records.
        aMapset.NumFeatures = IndexRecords
        ' Map corners take Y max for the upper edge and Y min for the lower, so Y grows upward. A
        ' box with X 0..10 and Y 0..5 gives UL (0, 5) and LR (10, 0).
        aMapset.MapUL.X = shapefileHeader.BoundingBoxXmin
        aMapset.MapUL.Y = shapefileHeader.BoundingBoxYmax
        aMapset.MapLR.X = shapefileHeader.BoundingBoxXmax
        aMapset.MapLR.Y = shapefileHeader.BoundingBoxYmin
        ' Each per-feature array is sized NumFeatures + 1 so features are numbered from 1.
        ' Featurenames has two rows, and every case below fills both rows with the feature number.
        ReDim aMapset.Featurenames(2, aMapset.NumFeatures)
        ReDim aMapset.featureIndex(aMapset.NumFeatures)
        ReDim aMapset.featureNumberOfVertices(aMapset.NumFeatures)
        ReDim aMapset.FeatureLR(aMapset.NumFeatures)
        ReDim aMapset.FeatureUL(aMapset.NumFeatures)
        ' Only the header's shape type picks the branch. Each record's own ShapeType is read but
        ' does not change how that record is parsed.
        primitiveType = shapefileHeader.ShapeType
        Select Case primitiveType
            Case gisTypes.ShapeType.Polygon
                aMapset.MapFeaturesType = gisTypes.ShapeType.Polygon
                ' First pass: each record is decoded into polygonArrayRead and its point count is
                ' added to a running total, so FeatureVertices can be sized exactly once
                ' afterwards.
                inumverticesTotal = 0
                Dim polygonArrayRead(0) As gisTypes.Polygon
                ReDim polygonArrayRead(aMapset.NumFeatures)
                For f = 1 To aMapset.NumFeatures
                    ' Index offsets count 16-bit words, so Offset * 2 is the byte offset and + 1
                    ' turns it into a 1-based file position. A record at word offset 50 starts at
                    ' position 101.
                    FileGet(iShapefile, lIntBuf, IndexRecord(f).Offset * 2 + 1)
                    polygonRead.FeatureRecordHeader.RecordNumber = handyUtils.Big2LitlEndian(lIntBuf)
                    ' The 8-byte record header holds the record number and then the content
                    ' length, both big-endian. The content, starting with its shape type, begins 8
                    ' bytes in.
                    FileGet(iShapefile, lIntBuf, IndexRecord(f).Offset * 2 + 4 + 1)
                    polygonRead.FeatureRecordHeader.ContentLength = handyUtils.Big2LitlEndian(lIntBuf)
                    FileGet(iShapefile, polygonRead.ShapeType, IndexRecord(f).Offset * 2 + 8 + 1)
                    ' Within the content the box Doubles sit at +4, +12, +20 and +28, NumParts at
                    ' +36, NumPoints at +40, and the part start indices from +44. For a record at
                    ' position 101 that puts NumParts at 145 and the first part index at 153.
                    FileGet(iShapefile, polygonRead.Xmin, IndexRecord(f).Offset * 2 + 8 + 1 + 4)
                    FileGet(iShapefile, polygonRead.Ymin, IndexRecord(f).Offset * 2 + 8 + 1 + 12)
                    FileGet(iShapefile, polygonRead.Xmax, IndexRecord(f).Offset * 2 + 8 + 1 + 20)
                    FileGet(iShapefile, polygonRead.Ymax, IndexRecord(f).Offset * 2 + 8 + 1 + 28)
                    FileGet(iShapefile, polygonRead.NumParts, IndexRecord(f).Offset * 2 + 8 + 1 + 36)
                    FileGet(iShapefile, polygonRead.NumPoints, IndexRecord(f).Offset * 2 + 8 + 1 + 40)
                    ' Part indices take 4 bytes and points 16 bytes (an X and a Y Double). The
                    ' points check starts right after the parts and is computed in Long, so a huge
                    ' NumParts cannot overflow before the comparison is made.
                    CheckCount(polygonRead.NumParts, IndexRecord(f).Offset * 2 + 8 + 1 + 44, 4, shapefileLength)
                    CheckCount(polygonRead.NumPoints, IndexRecord(f).Offset * 2 + 8 + 1 + 44 + CLng(polygonRead.NumParts) * 4, 16, shapefileLength)
                    ' ReDim without Preserve gives polygonRead new arrays for every record. Copies
                    ' already stored in polygonArrayRead therefore keep their own Parts and
                    ' Points.
                    ReDim polygonRead.Parts(polygonRead.NumParts)
                    ReDim polygonRead.Points(polygonRead.NumPoints)
                    inumverticesTotal = inumverticesTotal + polygonRead.NumPoints
                    For i1 = 1 To polygonRead.NumParts
                        FileGet(iShapefile, polygonRead.Parts(i1), IndexRecord(f).Offset * 2 + 8 + 1 + 44 + (i1 - 1) * 4)
                    Next i1
                    ' Points follow the part indices directly. With NumParts = 2 and parts at 153,
                    ' the points start at 161, and point 3 has X at 161 + 32 = 193 and Y at 201.
                    offset2 = IndexRecord(f).Offset * 2 + 8 + 1 + 44 + polygonRead.NumParts * 4
                    For i1 = 1 To polygonRead.NumPoints
                        FileGet(iShapefile, polygonRead.Points(i1).X, offset2 + (i1 - 1) * (16))
                        FileGet(iShapefile, polygonRead.Points(i1).Y, offset2 + (i1 - 1) * (16) + 8)
                    Next i1
                    polygonArrayRead(f) = polygonRead
                Next f
                ' Second pass: a single 2-row table holds every vertex of every feature, row 1 for
                ' X and row 2 for Y, in columns 1 to TotalNumVertices.
                ReDim aMapset.FeatureVertices(2, inumverticesTotal)
                aMapset.TotalNumVertices = inumverticesTotal
                inumverticesTotalFinal = 0
                For f = 1 To aMapset.NumFeatures
                    ' Each feature's box is stored as UL (Xmin, Ymax) and LR (Xmax, Ymin), the
                    ' same convention as the map corners.
                    aMapset.featureNumberOfVertices(f) = polygonArrayRead(f).NumPoints
                    aMapset.FeatureUL(f).X = polygonArrayRead(f).Xmin
                    aMapset.FeatureUL(f).Y = polygonArrayRead(f).Ymax
                    aMapset.FeatureLR(f).X = polygonArrayRead(f).Xmax
                    aMapset.FeatureLR(f).Y = polygonArrayRead(f).Ymin
                    ' featureIndex holds the column of the feature's first vertex. With two
                    ' features of 4 and 3 points, the starts are 1 and 5, and the table ends at
                    ' column 7.
                    aMapset.featureIndex(f) = inumverticesTotalFinal + 1
                    aMapset.Featurenames(1, f) = f
                    aMapset.Featurenames(2, f) = f
                    ' A feature with zero points still gets a start column, equal to the next
                    ' feature's start, but adds no columns of its own.
                    For i1 = 1 To polygonArrayRead(f).NumPoints
                        inumverticesTotalFinal += 1
                        aMapset.FeatureVertices(1, inumverticesTotalFinal) = polygonArrayRead(f).Points(i1).X
                        aMapset.FeatureVertices(2, inumverticesTotalFinal) = polygonArrayRead(f).Points(i1).Y
                    Next i1
                Next f
            ' PolygonM records use the Polygon layout, followed by an M range and one M value per
            ' point. Only X and Y reach the map set; the M values stay in the temporary records.
            Case gisTypes.ShapeType.PolygonM
                aMapset.MapFeaturesType = gisTypes.ShapeType.PolygonM
                inumverticesTotal = 0
                Dim polyMArrayRead(0) As gisTypes.PolygonM
                ReDim polyMArrayRead(aMapset.NumFeatures)
                For f = 1 To aMapset.NumFeatures
                    FileGet(iShapefile, lIntBuf, IndexRecord(f).Offset * 2 + 1)
                    polyMRead.FeatureRecordHeader.RecordNumber = handyUtils.Big2LitlEndian(lIntBuf)
                    FileGet(iShapefile, lIntBuf, IndexRecord(f).Offset * 2 + 4 + 1)
                    polyMRead.FeatureRecordHeader.ContentLength = handyUtils.Big2LitlEndian(lIntBuf)
                    FileGet(iShapefile, polyMRead.ShapeType, IndexRecord(f).Offset * 2 + 8 + 1)
                    FileGet(iShapefile, polyMRead.Xmin, IndexRecord(f).Offset * 2 + 8 + 1 + 4)
                    FileGet(iShapefile, polyMRead.Ymin, IndexRecord(f).Offset * 2 + 8 + 1 + 12)
                    FileGet(iShapefile, polyMRead.Xmax, IndexRecord(f).Offset * 2 + 8 + 1 + 20)
                    FileGet(iShapefile, polyMRead.Ymax, IndexRecord(f).Offset * 2 + 8 + 1 + 28)
                    FileGet(iShapefile, polyMRead.NumParts, IndexRecord(f).Offset * 2 + 8 + 1 + 36)
                    FileGet(iShapefile, polyMRead.NumPoints, IndexRecord(f).Offset * 2 + 8 + 1 + 40)
                    CheckCount(polyMRead.NumParts, IndexRecord(f).Offset * 2 + 8 + 1 + 44, 4, shapefileLength)
                    CheckCount(polyMRead.NumPoints, IndexRecord(f).Offset * 2 + 8 + 1 + 44 + CLng(polyMRead.NumParts) * 4, 16, shapefileLength)
                    ReDim polyMRead.Parts(polyMRead.NumParts)
                    ReDim polyMRead.Points(polyMRead.NumPoints)
                    inumverticesTotal = inumverticesTotal + polyMRead.NumPoints
                    For i1 = 1 To polyMRead.NumParts
                        FileGet(iShapefile, polyMRead.Parts(i1), IndexRecord(f).Offset * 2 + 8 + 1 + 44 + (i1 - 1) * 4)
                    Next i1
                    offset2 = IndexRecord(f).Offset * 2 + 8 + 1 + 44 + polyMRead.NumParts * 4
                    For i1 = 1 To polyMRead.NumPoints
                        FileGet(iShapefile, polyMRead.Points(i1).X, offset2 + (i1 - 1) * (16))
                        FileGet(iShapefile, polyMRead.Points(i1).Y, offset2 + (i1 - 1) * (16) + 8)
                    Next i1
                    ' The M block begins right after the last point. With 3 points starting at
                    ' 161, Mmin is at 209, Mmax at 217 and the M values from 225, 8 bytes each.
                    offset2 = offset2 + polyMRead.NumPoints * 16
                    FileGet(iShapefile, polyMRead.Mmin, offset2)
                    FileGet(iShapefile, polyMRead.Mmax, offset2 + 8)
                    offset2 = offset2 + 16
                    ' Sized from NumPoints, which CheckCount has already accepted for this record.
                    ReDim polyMRead.Marray(polyMRead.NumPoints)
                    For i1 = 1 To polyMRead.NumPoints
                        FileGet(iShapefile, polyMRead.Marray(i1), offset2 + (i1 - 1) * 8)
                    Next i1
                    polyMArrayRead(f) = polyMRead
                Next f
                ReDim aMapset.FeatureVertices(2, inumverticesTotal)
                aMapset.TotalNumVertices = inumverticesTotal
                aMapset.MapFileName = aMapfilename
                aMapset.FileNameRef = Path.GetFileNameWithoutExtension(aMapfilename)

                inumverticesTotalFinal = 0
                For f = 1 To aMapset.NumFeatures
                    aMapset.featureNumberOfVertices(f) = polyMArrayRead(f).NumPoints
                    aMapset.FeatureUL(f).X = polyMArrayRead(f).Xmin
                    aMapset.FeatureUL(f).Y = polyMArrayRead(f).Ymax
                    aMapset.FeatureLR(f).X = polyMArrayRead(f).Xmax
                    aMapset.FeatureLR(f).Y = polyMArrayRead(f).Ymin
                    aMapset.featureIndex(f) = inumverticesTotalFinal + 1
                    aMapset.Featurenames(1, f) = f
                    aMapset.Featurenames(2, f) = f
                    For i1 = 1 To polyMArrayRead(f).NumPoints
                        inumverticesTotalFinal += 1
                        aMapset.FeatureVertices(1, inumverticesTotalFinal) = polyMArrayRead(f).Points(i1).X
                        aMapset.FeatureVertices(2, inumverticesTotalFinal) = polyMArrayRead(f).Points(i1).Y
                    Next i1
                Next f
            ' Point records carry no box, parts or counts, just X at +4 and Y at +12 in the
            ' content, so no CheckCount is needed.
            Case gisTypes.ShapeType.Point
                aMapset.MapFeaturesType = gisTypes.ShapeType.Point
                Dim pointArrayRead(0) As gisTypes.PointRecord
                ReDim pointArrayRead(aMapset.NumFeatures)
                For f = 1 To aMapset.NumFeatures
                    FileGet(iShapefile, lIntBuf, IndexRecord(f).Offset * 2 + 1)
                    pointRead.FeatureRecordHeader.RecordNumber = handyUtils.Big2LitlEndian(lIntBuf)
                    FileGet(iShapefile, lIntBuf, IndexRecord(f).Offset * 2 + 4 + 1)
                    pointRead.FeatureRecordHeader.ContentLength = handyUtils.Big2LitlEndian(lIntBuf)
                    FileGet(iShapefile, pointRead.ShapeType, IndexRecord(f).Offset * 2 + 8 + 1)
                    FileGet(iShapefile, pointRead.X, IndexRecord(f).Offset * 2 + 8 + 1 + 4)
                    FileGet(iShapefile, pointRead.Y, IndexRecord(f).Offset * 2 + 8 + 1 + 12)
                    pointArrayRead(f) = pointRead
                Next f
                ' Every point feature has exactly one vertex, so the table is sized from the
                ' feature count and needs no first-pass total.
                ReDim aMapset.FeatureVertices(2, aMapset.NumFeatures)
                aMapset.TotalNumVertices = aMapset.NumFeatures
                ' One vertex per feature, so feature f is column f of FeatureVertices.
                For f = 1 To aMapset.NumFeatures
                    aMapset.featureNumberOfVertices(f) = 1
                    aMapset.FeatureUL(f).X = pointArrayRead(f).X
                    aMapset.FeatureUL(f).Y = pointArrayRead(f).Y
                    ' A single point's box collapses onto the point itself, so its UL and LR are
                    ' equal.
                    aMapset.FeatureLR(f) = aMapset.FeatureUL(f)
                    aMapset.featureIndex(f) = f
                    aMapset.Featurenames(1, f) = f
                    aMapset.Featurenames(2, f) = f
                    aMapset.FeatureVertices(1, f) = pointArrayRead(f).X
                    aMapset.FeatureVertices(2, f) = pointArrayRead(f).Y
                Next f
            ' MultiPoint records have a box and a point count but no parts, so NumPoints sits at
            ' +36 and the points start at +40.
            Case gisTypes.ShapeType.MultiPoint
                aMapset.MapFeaturesType = gisTypes.ShapeType.MultiPoint
                inumverticesTotal = 0
                Dim multipointArrayRead(0) As gisTypes.MultiPoint
                Dim pointOffset As Integer
                ReDim multipointArrayRead(aMapset.NumFeatures)
                For f = 1 To aMapset.NumFeatures
                    FileGet(iShapefile, lIntBuf, IndexRecord(f).Offset * 2 + 1)
                    multipointRead.FeatureRecordHeader.RecordNumber = handyUtils.Big2LitlEndian(lIntBuf)
                    FileGet(iShapefile, lIntBuf, IndexRecord(f).Offset * 2 + 4 + 1)
                    multipointRead.FeatureRecordHeader.ContentLength = handyUtils.Big2LitlEndian(lIntBuf)
                    FileGet(iShapefile, multipointRead.ShapeType, IndexRecord(f).Offset * 2 + 8 + 1)
                    FileGet(iShapefile, multipointRead.Xmin, IndexRecord(f).Offset * 2 + 8 + 1 + 4)
                    FileGet(iShapefile, multipointRead.Ymin, IndexRecord(f).Offset * 2 + 8 + 1 + 12)
                    FileGet(iShapefile, multipointRead.Xmax, IndexRecord(f).Offset * 2 + 8 + 1 + 20)
                    FileGet(iShapefile, multipointRead.Ymax, IndexRecord(f).Offset * 2 + 8 + 1 + 28)
                    FileGet(iShapefile, multipointRead.NumPoints, IndexRecord(f).Offset * 2 + 8 + 1 + 36)
                    ' Points are 16 bytes each, counted from +40 because there are no part indices
                    ' before them.
                    CheckCount(multipointRead.NumPoints, IndexRecord(f).Offset * 2 + 8 + 1 + 40, 16, shapefileLength)
                    ReDim multipointRead.Points(multipointRead.NumPoints)
                    inumverticesTotal = inumverticesTotal + multipointRead.NumPoints
                    pointOffset = IndexRecord(f).Offset * 2 + 8 + 1 + 40
                    For i1 = 1 To multipointRead.NumPoints
                        FileGet(iShapefile, multipointRead.Points(i1).X, pointOffset + (i1 - 1) * (16))
                        FileGet(iShapefile, multipointRead.Points(i1).Y, pointOffset + (i1 - 1) * (16) + 8)
                    Next i1
                    multipointArrayRead(f) = multipointRead
                Next f
                ReDim aMapset.FeatureVertices(2, inumverticesTotal)
                aMapset.TotalNumVertices = inumverticesTotal
                aMapset.MapFileName = aMapfilename
                aMapset.FileNameRef = Path.GetFileNameWithoutExtension(aMapfilename)
                inumverticesTotalFinal = 0
                For f = 1 To aMapset.NumFeatures
                    aMapset.featureNumberOfVertices(f) = multipointArrayRead(f).NumPoints
                    aMapset.FeatureUL(f).X = multipointArrayRead(f).Xmin
                    aMapset.FeatureUL(f).Y = multipointArrayRead(f).Ymax
                    aMapset.FeatureLR(f).X = multipointArrayRead(f).Xmax
                    aMapset.FeatureLR(f).Y = multipointArrayRead(f).Ymin
                    aMapset.featureIndex(f) = inumverticesTotalFinal + 1
                    aMapset.Featurenames(1, f) = f
                    aMapset.Featurenames(2, f) = f
                    For i1 = 1 To multipointArrayRead(f).NumPoints
                        inumverticesTotalFinal += 1
                        aMapset.FeatureVertices(1, inumverticesTotalFinal) = multipointArrayRead(f).Points(i1).X
                        aMapset.FeatureVertices(2, inumverticesTotalFinal) = multipointArrayRead(f).Points(i1).Y
                    Next i1
                Next f
            ' PolyLine records share the Polygon byte layout exactly; apart from MapFeaturesType,
            ' what is stored in the map set is the same.
            Case gisTypes.ShapeType.PolyLine
                aMapset.MapFeaturesType = gisTypes.ShapeType.PolyLine
                inumverticesTotal = 0
                Dim polylineArrayRead(0) As gisTypes.PolyLine
                ReDim polylineArrayRead(aMapset.NumFeatures)
                For f = 1 To aMapset.NumFeatures
                    FileGet(iShapefile, lIntBuf, IndexRecord(f).Offset * 2 + 1)
                    polyLineRead.FeatureRecordHeader.RecordNumber = handyUtils.Big2LitlEndian(lIntBuf)
                    FileGet(iShapefile, lIntBuf, IndexRecord(f).Offset * 2 + 4 + 1)
                    polyLineRead.FeatureRecordHeader.ContentLength = handyUtils.Big2LitlEndian(lIntBuf)
                    FileGet(iShapefile, polyLineRead.ShapeType, IndexRecord(f).Offset * 2 + 8 + 1)
                    FileGet(iShapefile, polyLineRead.Xmin, IndexRecord(f).Offset * 2 + 8 + 1 + 4)
                    FileGet(iShapefile, polyLineRead.Ymin, IndexRecord(f).Offset * 2 + 8 + 1 + 12)
                    FileGet(iShapefile, polyLineRead.Xmax, IndexRecord(f).Offset * 2 + 8 + 1 + 20)
                    FileGet(iShapefile, polyLineRead.Ymax, IndexRecord(f).Offset * 2 + 8 + 1 + 28)
                    FileGet(iShapefile, polyLineRead.NumParts, IndexRecord(f).Offset * 2 + 8 + 1 + 36)
                    FileGet(iShapefile, polyLineRead.NumPoints, IndexRecord(f).Offset * 2 + 8 + 1 + 40)
                    CheckCount(polyLineRead.NumParts, IndexRecord(f).Offset * 2 + 8 + 1 + 44, 4, shapefileLength)
                    CheckCount(polyLineRead.NumPoints, IndexRecord(f).Offset * 2 + 8 + 1 + 44 + CLng(polyLineRead.NumParts) * 4, 16, shapefileLength)
                    ReDim polyLineRead.Parts(polyLineRead.NumParts)
                    ReDim polyLineRead.Points(polyLineRead.NumPoints)
                    inumverticesTotal = inumverticesTotal + polyLineRead.NumPoints
                    For i1 = 1 To polyLineRead.NumParts
                        FileGet(iShapefile, polyLineRead.Parts(i1), IndexRecord(f).Offset * 2 + 8 + 1 + 44 + (i1 - 1) * 4)
                    Next i1
                    offset2 = IndexRecord(f).Offset * 2 + 8 + 1 + 44 + polyLineRead.NumParts * 4
                    For i1 = 1 To polyLineRead.NumPoints
                        FileGet(iShapefile, polyLineRead.Points(i1).X, offset2 + (i1 - 1) * (16))
                        FileGet(iShapefile, polyLineRead.Points(i1).Y, offset2 + (i1 - 1) * (16) + 8)
                    Next i1
                    polylineArrayRead(f) = polyLineRead
                Next f
                ReDim aMapset.FeatureVertices(2, inumverticesTotal)
                aMapset.TotalNumVertices = inumverticesTotal
                aMapset.MapFileName = aMapfilename
                aMapset.FileNameRef = Path.GetFileNameWithoutExtension(aMapfilename)

                inumverticesTotalFinal = 0
                For f = 1 To aMapset.NumFeatures
                    aMapset.featureNumberOfVertices(f) = polylineArrayRead(f).NumPoints
                    aMapset.FeatureUL(f).X = polylineArrayRead(f).Xmin
                    aMapset.FeatureUL(f).Y = polylineArrayRead(f).Ymax
                    aMapset.FeatureLR(f).X = polylineArrayRead(f).Xmax
                    aMapset.FeatureLR(f).Y = polylineArrayRead(f).Ymin
                    aMapset.featureIndex(f) = inumverticesTotalFinal + 1
                    aMapset.Featurenames(1, f) = f
                    aMapset.Featurenames(2, f) = f
                    For i1 = 1 To polylineArrayRead(f).NumPoints
                        inumverticesTotalFinal += 1
                        aMapset.FeatureVertices(1, inumverticesTotalFinal) = polylineArrayRead(f).Points(i1).X
                        aMapset.FeatureVertices(2, inumverticesTotalFinal) = polylineArrayRead(f).Points(i1).Y
                    Next i1
                Next f
            ' PointM records follow the Point layout, with an M Double at +20 that is read but not
            ' copied into the map set.
            Case gisTypes.ShapeType.PointM
                aMapset.MapFeaturesType = gisTypes.ShapeType.PointM
                Dim pointMArrayRead(0) As gisTypes.PointM
                ReDim pointMArrayRead(aMapset.NumFeatures)
                For f = 1 To aMapset.NumFeatures
                    FileGet(iShapefile, lIntBuf, IndexRecord(f).Offset * 2 + 1)
                    pointMRead.FeatureRecordHeader.RecordNumber = handyUtils.Big2LitlEndian(lIntBuf)
                    FileGet(iShapefile, lIntBuf, IndexRecord(f).Offset * 2 + 4 + 1)
                    pointMRead.FeatureRecordHeader.ContentLength = handyUtils.Big2LitlEndian(lIntBuf)
                    FileGet(iShapefile, pointMRead.ShapeType, IndexRecord(f).Offset * 2 + 8 + 1)
                    FileGet(iShapefile, pointMRead.X, IndexRecord(f).Offset * 2 + 8 + 1 + 4)
                    FileGet(iShapefile, pointMRead.Y, IndexRecord(f).Offset * 2 + 8 + 1 + 12)
                    FileGet(iShapefile, pointMRead.M, IndexRecord(f).Offset * 2 + 8 + 1 + 20)
                    pointMArrayRead(f) = pointMRead
                Next f
                ReDim aMapset.FeatureVertices(2, aMapset.NumFeatures)
                aMapset.TotalNumVertices = aMapset.NumFeatures
                For f = 1 To aMapset.NumFeatures
                    aMapset.featureNumberOfVertices(f) = 1
                    aMapset.FeatureUL(f).X = pointMArrayRead(f).X
                    aMapset.FeatureUL(f).Y = pointMArrayRead(f).Y
                    aMapset.FeatureLR(f) = aMapset.FeatureUL(f)
                    aMapset.featureIndex(f) = f
                    aMapset.Featurenames(1, f) = f
                    aMapset.Featurenames(2, f) = f
                    aMapset.FeatureVertices(1, f) = pointMArrayRead(f).X
                    aMapset.FeatureVertices(2, f) = pointMArrayRead(f).Y
                Next f
            ' MultiPointM records use the MultiPoint layout, followed by Mmin, Mmax and one M
            ' Double per point.
            Case gisTypes.ShapeType.MultiPointM
                aMapset.MapFeaturesType = gisTypes.ShapeType.MultiPointM
                inumverticesTotal = 0
                Dim multiPointMArrayRead(0) As gisTypes.MultiPointM
                Dim pointOffset As Integer
                ReDim multiPointMArrayRead(aMapset.NumFeatures)
                For f = 1 To aMapset.NumFeatures
                    FileGet(iShapefile, lIntBuf, IndexRecord(f).Offset * 2 + 1)
                    multiPointMRead.FeatureRecordHeader.RecordNumber = handyUtils.Big2LitlEndian(lIntBuf)
                    FileGet(iShapefile, lIntBuf, IndexRecord(f).Offset * 2 + 4 + 1)
                    multiPointMRead.FeatureRecordHeader.ContentLength = handyUtils.Big2LitlEndian(lIntBuf)
                    FileGet(iShapefile, multiPointMRead.ShapeType, IndexRecord(f).Offset * 2 + 8 + 1)
                    FileGet(iShapefile, multiPointMRead.Xmin, IndexRecord(f).Offset * 2 + 8 + 1 + 4)
                    FileGet(iShapefile, multiPointMRead.Ymin, IndexRecord(f).Offset * 2 + 8 + 1 + 12)
                    FileGet(iShapefile, multiPointMRead.Xmax, IndexRecord(f).Offset * 2 + 8 + 1 + 20)
                    FileGet(iShapefile, multiPointMRead.Ymax, IndexRecord(f).Offset * 2 + 8 + 1 + 28)
                    FileGet(iShapefile, multiPointMRead.NumPoints, IndexRecord(f).Offset * 2 + 8 + 1 + 36)
                    CheckCount(multiPointMRead.NumPoints, IndexRecord(f).Offset * 2 + 8 + 1 + 40, 16, shapefileLength)
                    ReDim multiPointMRead.Points(multiPointMRead.NumPoints)
                    inumverticesTotal = inumverticesTotal + multiPointMRead.NumPoints
                    pointOffset = IndexRecord(f).Offset * 2 + 8 + 1 + 40
                    For i1 = 1 To multiPointMRead.NumPoints
                        FileGet(iShapefile, multiPointMRead.Points(i1).X, pointOffset + (i1 - 1) * (16))
                        FileGet(iShapefile, multiPointMRead.Points(i1).Y, pointOffset + (i1 - 1) * (16) + 8)
                    Next i1
                    ' Skips past the X/Y pairs; with 2 points starting at position P, Mmin is read
                    ' at P + 32 and Mmax at P + 40.
                    pointOffset = pointOffset + multiPointMRead.NumPoints * 16
                    FileGet(iShapefile, multiPointMRead.Mmin, pointOffset)
                    FileGet(iShapefile, multiPointMRead.Mmax, pointOffset + 8)
                    pointOffset = pointOffset + 16
                    ReDim multiPointMRead.Marray(multiPointMRead.NumPoints)
                    For i1 = 1 To multiPointMRead.NumPoints
                        FileGet(iShapefile, multiPointMRead.Marray(i1), pointOffset + (i1 - 1) * 8)
                    Next i1
                    multiPointMArrayRead(f) = multiPointMRead
                Next f
                ReDim aMapset.FeatureVertices(2, inumverticesTotal)
                aMapset.MapFileName = aMapfilename
                aMapset.FileNameRef = Path.GetFileNameWithoutExtension(aMapfilename)
                aMapset.TotalNumVertices = inumverticesTotal

                inumverticesTotalFinal = 0
                For f = 1 To aMapset.NumFeatures
                    aMapset.featureNumberOfVertices(f) = multiPointMArrayRead(f).NumPoints
                    aMapset.FeatureUL(f).X = multiPointMArrayRead(f).Xmin
                    aMapset.FeatureUL(f).Y = multiPointMArrayRead(f).Ymax
                    aMapset.FeatureLR(f).X = multiPointMArrayRead(f).Xmax
                    aMapset.FeatureLR(f).Y = multiPointMArrayRead(f).Ymin
                    aMapset.featureIndex(f) = inumverticesTotalFinal + 1
                    aMapset.Featurenames(1, f) = f
                    aMapset.Featurenames(2, f) = f
                    For i1 = 1 To multiPointMArrayRead(f).NumPoints
                        inumverticesTotalFinal += 1
                        aMapset.FeatureVertices(1, inumverticesTotalFinal) = multiPointMArrayRead(f).Points(i1).X
                        aMapset.FeatureVertices(2, inumverticesTotalFinal) = multiPointMArrayRead(f).Points(i1).Y
                    Next i1
                Next f
            ' PolyLineM records use the PolygonM byte layout: box, counts, part indices, points,
            ' then the M range and M values.
            Case gisTypes.ShapeType.PolyLineM
                aMapset.MapFeaturesType = gisTypes.ShapeType.PolyLineM
                inumverticesTotal = 0
                ReDim aMapset.FeatureVertices(2, inumverticesTotal)
                Dim polylineMArrayRead(0) As gisTypes.PolyLineM
                ReDim polylineMArrayRead(aMapset.NumFeatures)
                For f = 1 To aMapset.NumFeatures
                    FileGet(iShapefile, lIntBuf, IndexRecord(f).Offset * 2 + 1)
                    polyLineMRead.FeatureRecordHeader.RecordNumber = handyUtils.Big2LitlEndian(lIntBuf)
                    FileGet(iShapefile, lIntBuf, IndexRecord(f).Offset * 2 + 4 + 1)
                    polyLineMRead.FeatureRecordHeader.ContentLength = handyUtils.Big2LitlEndian(lIntBuf)
                    FileGet(iShapefile, polyLineMRead.ShapeType, IndexRecord(f).Offset * 2 + 8 + 1)
                    FileGet(iShapefile, polyLineMRead.Xmin, IndexRecord(f).Offset * 2 + 8 + 1 + 4)
                    FileGet(iShapefile, polyLineMRead.Ymin, IndexRecord(f).Offset * 2 + 8 + 1 + 12)
                    FileGet(iShapefile, polyLineMRead.Xmax, IndexRecord(f).Offset * 2 + 8 + 1 + 20)
                    FileGet(iShapefile, polyLineMRead.Ymax, IndexRecord(f).Offset * 2 + 8 + 1 + 28)
                    FileGet(iShapefile, polyLineMRead.NumParts, IndexRecord(f).Offset * 2 + 8 + 1 + 36)
                    FileGet(iShapefile, polyLineMRead.NumPoints, IndexRecord(f).Offset * 2 + 8 + 1 + 40)
                    CheckCount(polyLineMRead.NumParts, IndexRecord(f).Offset * 2 + 8 + 1 + 44, 4, shapefileLength)
                    CheckCount(polyLineMRead.NumPoints, IndexRecord(f).Offset * 2 + 8 + 1 + 44 + CLng(polyLineMRead.NumParts) * 4, 16, shapefileLength)
                    ReDim polyLineMRead.Parts(polyLineMRead.NumParts)
                    ReDim polyLineMRead.Points(polyLineMRead.NumPoints)
                    inumverticesTotal = inumverticesTotal + polyLineMRead.NumPoints
                    For i1 = 1 To polyLineMRead.NumParts
                        FileGet(iShapefile, polyLineMRead.Parts(i1), IndexRecord(f).Offset * 2 + 8 + 1 + 44 + (i1 - 1) * 4)
                    Next i1
                    offset2 = IndexRecord(f).Offset * 2 + 8 + 1 + 44 + polyLineMRead.NumParts * 4
                    For i1 = 1 To polyLineMRead.NumPoints
                        FileGet(iShapefile, polyLineMRead.Points(i1).X, offset2 + (i1 - 1) * (16))
                        FileGet(iShapefile, polyLineMRead.Points(i1).Y, offset2 + (i1 - 1) * (16) + 8)
                    Next i1
                    ' As in the PolygonM case, the M block starts right after the last X/Y pair,
                    ' and only X and Y are copied to the map set.
                    offset2 = offset2 + polyLineMRead.NumPoints * 16
                    FileGet(iShapefile, polyLineMRead.Mmin, offset2)
                    FileGet(iShapefile, polyLineMRead.Mmax, offset2 + 8)
                    offset2 = offset2 + 16
                    ReDim polyLineMRead.Marray(polyLineMRead.NumPoints)
                    For i1 = 1 To polyLineMRead.NumPoints
                        FileGet(iShapefile, polyLineMRead.Marray(i1), offset2 + (i1 - 1) * 8)
                    Next i1
                    polylineMArrayRead(f) = polyLineMRead
                Next f
                ReDim aMapset.FeatureVertices(2, inumverticesTotal)
                aMapset.TotalNumVertices = inumverticesTotal
                aMapset.MapFileName = aMapfilename
                aMapset.FileNameRef = Path.GetFileNameWithoutExtension(aMapfilename)
                inumverticesTotalFinal = 0
                For f = 1 To aMapset.NumFeatures
                    aMapset.featureNumberOfVertices(f) = polylineMArrayRead(f).NumPoints
                    aMapset.FeatureUL(f).X = polylineMArrayRead(f).Xmin
                    aMapset.FeatureUL(f).Y = polylineMArrayRead(f).Ymax
                    aMapset.FeatureLR(f).X = polylineMArrayRead(f).Xmax
                    aMapset.FeatureLR(f).Y = polylineMArrayRead(f).Ymin
                    aMapset.featureIndex(f) = inumverticesTotalFinal + 1
                    aMapset.Featurenames(1, f) = f
                    aMapset.Featurenames(2, f) = f
                    For i1 = 1 To polylineMArrayRead(f).NumPoints
                        inumverticesTotalFinal += 1
                        aMapset.FeatureVertices(1, inumverticesTotalFinal) = polylineMArrayRead(f).Points(i1).X
                        aMapset.FeatureVertices(2, inumverticesTotalFinal) = polylineMArrayRead(f).Points(i1).Y
                    Next i1
                Next f
            ' MultiPatch matches a case but runs nothing. For it, and for any shape type with no
            ' case, MapFeaturesType and FeatureVertices keep whatever values they had before the
            ' call, while the per-feature arrays above have already been resized.
            Case gisTypes.ShapeType.MultiPatch
        End Select

        Select Case aMapset.MapFeaturesType
        End Select

        Finally
            ' The .shx is closed here only when the normal close, which sets iIndex to zero, was
            ' not reached.
            If iIndex <> 0 Then FileClose(iIndex)
            FileClose(iShapefile)
        End Try
    End Sub

    ''' <summary>
    ''' Throws InvalidDataException if count is negative, or if count items of itemSize bytes
    ''' starting at the 1-based position would end past fileLength. The last byte is at position +
    ''' count * itemSize - 1, computed in Long. For example, 3 points of 16 bytes at position 161
    ''' end at 208, which passes when the file has at least 208 bytes.
    ''' </summary>
    Private Shared Sub CheckCount(ByVal count As Integer, ByVal position As Long, ByVal itemSize As Integer, ByVal fileLength As Long)
        If count < 0 OrElse position + CLng(count) * itemSize - 1 > fileLength Then
            Throw New InvalidDataException("Record count does not fit in the file: " & count)
        End If
    End Sub
End Class
