' Loads a shapefile into a VectorMapSet. The main file's header gives the shape type and the map
' extent, and the companion .shx index gives the count and the byte position of every record. A
' Select Case on the header's shape type then parses each record with a layout specific to that
' type. Most cases take two passes: they parse records into a local array while totalling
' vertices, then allocate flat vertex (and Z/M) arrays and copy coordinates so that featureIndex
' marks each feature's first vertex. All per-feature arrays are 1-based, and afterwards the .dbf
' table may replace the feature names.
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices


Partial Public Class MapIO


#Region "Shapefile IO"

    'Reads shapefile
    Public Shared Sub ReadShapefile(ByRef aMapset As gisTypes.VectorMapSet, ByVal aMapfilename As String)

        ' The ProgrammingUtilities instance supplies Big2LitlEndian. It is applied to each field
        ' the shapefile format stores big-endian: the file length in both headers, the offset and
        ' content length of each index entry, and the record number and content length of each
        ' record header.
        Dim aUtil As New ProgrammingUtilities
        aMapset.MapFileName = aMapfilename
        aMapset.FileNameRef = IO.Path.GetFileNameWithoutExtension(aMapset.MapFileName)

        Dim p As Integer
        ' The whole .shp file is read into memory at once. Every later read indexes into this
        ' array by byte position, and a position past its end makes BitConverter throw, which ends
        ' the load with an exception.
        Dim Data() As Byte = My.Computer.FileSystem.ReadAllBytes(aMapset.MapFileName)
        Dim Indexdata() As Byte
        Dim i As Integer
        Dim j As Integer
        Dim mShapefileHeader As gisTypes.ShapefileHeader
        Dim mIndexfileHeader As gisTypes.IndexfileHeader
        'Read Shapefile Header
        p = BitConverter.ToInt32(Data, 24)  'find the file length
        ' The length is stored big-endian and counted in 16-bit words, so a stored 1000 means 2000
        ' bytes. Record positions in the .shp come from the index entries, not from this length.
        mShapefileHeader.FileLength = aUtil.Big2LitlEndian(p)   'file length in 16-bit words
        ' Version, shape type and the eight bounding-box doubles are little-endian in the
        ' shapefile format, so BitConverter reads them without a swap. ShapeType is what the
        ' Select Case below switches on.
        mShapefileHeader.Version = BitConverter.ToInt32(Data, 28)
        mShapefileHeader.ShapeType = BitConverter.ToInt32(Data, 32)
        ' The box is eight doubles from byte 36: Xmin, Ymin, Xmax and Ymax, then the Z range at 68
        ' and the M range at 84. Only the four X/Y values feed the map extent set further down.
        mShapefileHeader.BoundingBoxXmin = BitConverter.ToDouble(Data, 36)
        mShapefileHeader.BoundingBoxYmin = BitConverter.ToDouble(Data, 44)
        mShapefileHeader.BoundingBoxXmax = BitConverter.ToDouble(Data, 52)
        mShapefileHeader.BoundingBoxYmax = BitConverter.ToDouble(Data, 60)
        mShapefileHeader.BoundingBoxZmin = BitConverter.ToDouble(Data, 68)
        mShapefileHeader.BoundingBoxZmax = BitConverter.ToDouble(Data, 76)
        mShapefileHeader.BoundingBoxMmin = BitConverter.ToDouble(Data, 84)
        mShapefileHeader.BoundingBoxMmax = BitConverter.ToDouble(Data, 92)


        'Read Index File
        Dim aIndexFilename As String = IO.Path.GetDirectoryName(aMapfilename)
        ' GetDirectoryName keeps the trailing backslash for a drive root such as C:\, so one is
        ' added only when it is missing from a non-empty directory.
        If Not String.IsNullOrEmpty(aIndexFilename) AndAlso Not aIndexFilename.EndsWith("\") Then aIndexFilename = aIndexFilename & "\"
        ' With the directory taken above, C:\maps\roads.shp gives C:\maps\roads.shx. A bare file
        ' name with no directory gives an empty directory, so the result is just roads.shx,
        ' resolved against the working directory.
        aIndexFilename = aIndexFilename & IO.Path.GetFileNameWithoutExtension(aMapfilename) & ".shx"

        ' The index file must sit beside the .shp under the same base name. ReadAllBytes throws if
        ' it is missing, and this method does not catch that.
        Indexdata = My.Computer.FileSystem.ReadAllBytes(aIndexFilename)
        ' The index header's length at byte 24 has the same big-endian, 16-bit-word form as the
        ' main file's length.
        p = BitConverter.ToInt32(Indexdata, 24)
        mIndexfileHeader.FileLength = aUtil.Big2LitlEndian(p)
        'number of records = (file length in 16-bit words - 50 ) / 4
        Dim NumRecords As Integer = ((mIndexfileHeader.FileLength) - 50) / 4
        ' The 100-byte index header is 50 words and each index entry is 8 bytes, or 4 words, so a
        ' length of 90 words gives (90 - 50) / 4 = 10 records. The / is floating-point division,
        ' rounded when assigned to Integer. CheckedCount confirms that 100 + NumRecords * 8 bytes
        ' fit in the index file (10 records need 180 bytes) and throws on a negative or oversized
        ' count.
        NumRecords = CheckedCount(NumRecords, 8, 100, Indexdata.Length)
        ' An upper bound of NumRecords gives NumRecords + 1 elements. Entry 0 is never used, and
        ' records run from 1 to NumRecords, matching the numbering of every per-feature array in
        ' the map set.
        Dim Indexrecords(NumRecords) As gisTypes.IndexRecord
        mIndexfileHeader.Version = BitConverter.ToInt32(Indexdata, 28)
        mIndexfileHeader.ShapeType = BitConverter.ToInt32(Indexdata, 32)
        mIndexfileHeader.BoundingBoxXmin = BitConverter.ToDouble(Indexdata, 36)
        mIndexfileHeader.BoundingBoxYmin = BitConverter.ToDouble(Indexdata, 44)
        mIndexfileHeader.BoundingBoxXmax = BitConverter.ToDouble(Indexdata, 52)
        mIndexfileHeader.BoundingBoxYmax = BitConverter.ToDouble(Indexdata, 60)
        mIndexfileHeader.BoundingBoxZmin = BitConverter.ToDouble(Indexdata, 68)
        mIndexfileHeader.BoundingBoxZmax = BitConverter.ToDouble(Indexdata, 76)
        mIndexfileHeader.BoundingBoxMmin = BitConverter.ToDouble(Indexdata, 84)
        mIndexfileHeader.BoundingBoxMmax = BitConverter.ToDouble(Indexdata, 92)

        'Read Index File Records
        For i = 1 To NumRecords
            ' Index entry i starts at byte 100 + (i - 1) * 8. Its first four bytes give the
            ' record's offset in the .shp and its next four the record's content length, both as
            ' big-endian counts of 16-bit words. Entry 3, for example, is read from bytes 116 and
            ' 120.
            p = BitConverter.ToInt32(Indexdata, 100 + (i - 1) * 8)
            ' The offset is in words, so every read below multiplies it by 2 to get a byte
            ' position in Data. An offset of 50 words is byte 100, the first byte after the .shp
            ' header.
            Indexrecords(i).Offset = aUtil.Big2LitlEndian(p)

            p = BitConverter.ToInt32(Indexdata, 100 + (i - 1) * 8 + 4)
            Indexrecords(i).ContentLength = aUtil.Big2LitlEndian(p)
        Next

        ' The feature count comes from the index, not from the .shp, so every record listed in the
        ' index becomes a feature, null shapes included.
        aMapset.NumFeatures = NumRecords
        ' The corners assume Y increases upwards: upper-left is (Xmin, Ymax) and lower-right is
        ' (Xmax, Ymin). The per-feature corners set in each case follow the same rule.
        aMapset.MapUL.X = mShapefileHeader.BoundingBoxXmin
        aMapset.MapUL.Y = mShapefileHeader.BoundingBoxYmax
        aMapset.MapLR.X = mShapefileHeader.BoundingBoxXmax
        aMapset.MapLR.Y = mShapefileHeader.BoundingBoxYmin

        ' Featurenames holds two name rows per feature, indexed from 1. Most cases fill both rows
        ' with the record number, and the DBF step at the end may replace them.
        ReDim aMapset.Featurenames(2, aMapset.NumFeatures)
        ReDim aMapset.featureIndex(aMapset.NumFeatures)
        ReDim aMapset.featureNumberOfVertices(aMapset.NumFeatures)
        ReDim aMapset.FeatureLR(aMapset.NumFeatures)
        ReDim aMapset.FeatureUL(aMapset.NumFeatures)


        ' NumParts holds the largest part count seen so far across all features. It sets the
        ' second dimension of the two sub-feature arrays, which grow only when a record has more
        ' parts than any before it.
        Dim NumParts As Integer = 0
        ReDim aMapset.featureNumberOfSubFeatures(aMapset.NumFeatures)
        ' Every feature starts with one sub-feature, and only multi-part records overwrite this
        ' count. The Point case reallocates this array and so discards these 1s.
        For i = 1 To aMapset.NumFeatures
            aMapset.featureNumberOfSubFeatures(i) = 1
        Next


        ' Each case reads records at the byte offsets taken from the index. A shape type that
        ' matches no case leaves MapFeaturesType and the vertex arrays unset, but the DBF step
        ' below still runs.
        Select Case mShapefileHeader.ShapeType
            'Format in Shapefiles Differ for Each Shapetype. 

            Case gisTypes.ShapeType.Polygon

                ' In the first loop each record is parsed into mPolygons while the vertex counts
                ' are summed. The second loop allocates FeatureVertices once at that total and
                ' copies the vertices feature after feature.
                aMapset.MapFeaturesType = gisTypes.ShapeType.Polygon
                Dim totNumVertices As Integer = 0
                Dim vertexCount As Integer

                Dim mRecord As gisTypes.Polygon
                Dim mPolygons(aMapset.NumFeatures) As gisTypes.Polygon
                For i = 1 To aMapset.NumFeatures

                    ' The record header holds the record number at byte offset*2 and the content
                    ' length at offset*2 + 4, both big-endian. The content begins at offset*2 + 8
                    ' with the little-endian shape type, and every content offset below is counted
                    ' from there.
                    p = BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2)
                    mRecord.FeatureRecordHeader.RecordNumber = aUtil.Big2LitlEndian(p)
                    p = BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 4)
                    mRecord.FeatureRecordHeader.ContentLength = aUtil.Big2LitlEndian(p)
                    mRecord.ShapeType = BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 8)
                    ' A null record jumps past the store, so mPolygons(i) keeps its default value:
                    ' zero points, a zero box and record number 0. The second loop then gives that
                    ' feature no vertices, a zero box and names of 0 unless the DBF supplies
                    ' others.
                    If mRecord.ShapeType = gisTypes.ShapeType.NullShape Then GoTo NextPolygon
                    ' The record's box is four doubles at content bytes 4, 12, 20 and 28, ahead of
                    ' the part count at 36 and the point count at 40.
                    mRecord.Xmin = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 4)
                    mRecord.Ymin = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 12)
                    mRecord.Xmax = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 20)
                    mRecord.Ymax = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 28)
                    ' Both counts are checked before any array is sized. NumParts must fit as
                    ' 4-byte entries from content byte 44, and NumPoints as 16-byte X/Y pairs
                    ' after the parts. With 2 parts the points start at content byte 52, so 100
                    ' points need 1600 bytes from there. CLng keeps NumParts * 4 from overflowing
                    ' Integer.
                    mRecord.NumParts = CheckedCount(BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 8 + 36), 4, Indexrecords(i).Offset * 2 + 8 + 44, Data.Length)
                    mRecord.NumPoints = CheckedCount(BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 8 + 40), 16, Indexrecords(i).Offset * 2 + 8 + 44 + CLng(mRecord.NumParts) * 4, Data.Length)

                    ' mRecord is reused across records, but ReDim makes new arrays on every pass.
                    ' The copy already stored in mPolygons for an earlier feature therefore keeps
                    ' its own Parts and Points.
                    ReDim mRecord.Parts(mRecord.NumParts)
                    ReDim mRecord.Points(mRecord.NumPoints)
                    ' The running total sizes FeatureVertices after the loop, so it must equal the
                    ' number of points copied in the second loop. Null records add nothing to it.
                    totNumVertices = totNumVertices + mRecord.NumPoints

                    For j = 1 To mRecord.NumParts
                        ' Parts holds the 0-based index of each part's first point within this
                        ' record, as stored in the file. These become 1-based positions when the
                        ' sub-feature arrays are filled.
                        mRecord.Parts(j) = BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 8 + 44 + (j - 1) * 4)
                    Next

                    ' p now marks the first X/Y pair, at content byte 44 plus 4 bytes per part.
                    ' Point j's X is at p + (j - 1) * 16 and its Y is 8 bytes later.
                    p = Indexrecords(i).Offset * 2 + 8 + 44 + mRecord.NumParts * 4
                    For j = 1 To mRecord.NumPoints
                        mRecord.Points(j).X = BitConverter.ToDouble(Data, p + (j - 1) * 16)
                        mRecord.Points(j).Y = BitConverter.ToDouble(Data, p + (j - 1) * 16 + 8)
                    Next
                    mPolygons(i) = mRecord
                    ' ReDim Preserve can change only the last dimension. The feature dimension
                    ' therefore stays fixed at NumFeatures, only the part dimension grows, and
                    ' values already written for earlier features are kept.
                    If mRecord.NumParts > NumParts Then
                        NumParts = mRecord.NumParts
                        ReDim Preserve aMapset.featureSubFeatureIndex(aMapset.NumFeatures, NumParts)
                        ReDim Preserve aMapset.featureSubFeatureNumVertices(aMapset.NumFeatures, NumParts)
                    End If
                    ' Only multi-part records get sub-feature entries. A single-part feature keeps
                    ' a count of 1, and its row in the sub-feature arrays stays at its default.
                    If mRecord.NumParts > 1 Then
                        aMapset.featureNumberOfSubFeatures(i) = mRecord.NumParts
                        For vertexCount = 1 To mRecord.NumParts ' For subfeature count
                            ' Each part's start becomes a 1-based index into the feature's own
                            ' points. Each part's vertex count is the gap to the next start, and
                            ' the last part takes the rest. With Parts = {0, 5} and 9 points, the
                            ' starts are 1 and 6 and the counts are 5 and 4.
                            aMapset.featureSubFeatureIndex(i, vertexCount) = mRecord.Parts(vertexCount) + 1
                            If vertexCount < mRecord.NumParts Then aMapset.featureSubFeatureNumVertices(i, vertexCount) = mRecord.Parts(vertexCount + 1) - mRecord.Parts(vertexCount) Else aMapset.featureSubFeatureNumVertices(i, vertexCount) = mRecord.NumPoints - mRecord.Parts(vertexCount)

                        Next
                    End If


NextPolygon:
                Next

                ' The vertex array can only be allocated here, once every record has been parsed
                ' and the total is known. Index 0 of the vertex dimension stays unused.
                ReDim aMapset.FeatureVertices(2, totNumVertices)
                aMapset.TotalNumVertices = totNumVertices

                ' p_Index is the last filled position in FeatureVertices, and featureIndex(i)
                ' takes the next one. A feature's vertices then run from featureIndex(i) to
                ' featureIndex(i) + featureNumberOfVertices(i) - 1. With features of 4 and 3
                ' points, the indexes are 1 and 5.
                Dim p_Index As Integer = 0
                For i = 1 To aMapset.NumFeatures
                    aMapset.featureNumberOfVertices(i) = mPolygons(i).NumPoints
                    '+++ info added on Nov26,2001
                    aMapset.FeatureUL(i).X = mPolygons(i).Xmin
                    aMapset.FeatureUL(i).Y = mPolygons(i).Ymax
                    aMapset.FeatureLR(i).X = mPolygons(i).Xmax
                    aMapset.FeatureLR(i).Y = mPolygons(i).Ymin
                    '+++end of change Nov26,2001

                    aMapset.featureIndex(i) = p_Index + 1
                    ' Both name rows get the record number from the record header. They are
                    ' overwritten at the end only when the DBF's first two columns are PRIM_ID and
                    ' SEC_ID.
                    aMapset.Featurenames(1, i) = mPolygons(i).FeatureRecordHeader.RecordNumber
                    aMapset.Featurenames(2, i) = mPolygons(i).FeatureRecordHeader.RecordNumber

                    For j = 1 To mPolygons(i).NumPoints
                        p_Index += 1
                        aMapset.FeatureVertices(1, p_Index) = mPolygons(i).Points(j).X
                        aMapset.FeatureVertices(2, p_Index) = mPolygons(i).Points(j).Y
                    Next j

                Next

            Case gisTypes.ShapeType.PolygonM

                ' The PolygonM case follows the same two passes as Polygon. After its X/Y pairs,
                ' each record adds an M range and one M value per point, kept per feature and per
                ' vertex.
                aMapset.MapFeaturesType = gisTypes.ShapeType.PolygonM
                Dim totNumVertices As Integer = 0
                Dim vertexCount As Integer

                Dim mRecord As gisTypes.PolygonM
                Dim mPolygons(aMapset.NumFeatures) As gisTypes.PolygonM
                For i = 1 To aMapset.NumFeatures

                    p = BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2)
                    mRecord.FeatureRecordHeader.RecordNumber = aUtil.Big2LitlEndian(p)
                    p = BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 4)
                    mRecord.FeatureRecordHeader.ContentLength = aUtil.Big2LitlEndian(p)
                    mRecord.ShapeType = BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 8)
                    If mRecord.ShapeType = gisTypes.ShapeType.NullShape Then GoTo NextPolygonM
                    mRecord.Xmin = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 4)
                    mRecord.Ymin = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 12)
                    mRecord.Xmax = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 20)
                    mRecord.Ymax = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 28)
                    ' The counts are checked exactly as in the Polygon case, since the layout up
                    ' to the end of the points is the same.
                    mRecord.NumParts = CheckedCount(BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 8 + 36), 4, Indexrecords(i).Offset * 2 + 8 + 44, Data.Length)
                    mRecord.NumPoints = CheckedCount(BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 8 + 40), 16, Indexrecords(i).Offset * 2 + 8 + 44 + CLng(mRecord.NumParts) * 4, Data.Length)

                    ReDim mRecord.Parts(mRecord.NumParts)
                    ReDim mRecord.Points(mRecord.NumPoints)
                    totNumVertices = totNumVertices + mRecord.NumPoints

                    For j = 1 To mRecord.NumParts
                        mRecord.Parts(j) = BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 8 + 44 + (j - 1) * 4)
                    Next
                    p = Indexrecords(i).Offset * 2 + 8 + 44 + mRecord.NumParts * 4
                    For j = 1 To mRecord.NumPoints
                        mRecord.Points(j).X = BitConverter.ToDouble(Data, p + (j - 1) * 16)
                        mRecord.Points(j).Y = BitConverter.ToDouble(Data, p + (j - 1) * 16 + 8)
                    Next

                    ' The M block starts right after the points: Mmin and Mmax at p and p + 8,
                    ' then NumPoints doubles. No count check covers it, so a record cut short
                    ' makes BitConverter throw. For 3 points with p at base, Mmin is at base + 48
                    ' and the M values are at base + 64, 72 and 80.
                    p = p + (mRecord.NumPoints) * 16
                    mRecord.Mmin = BitConverter.ToDouble(Data, p)
                    mRecord.Mmax = BitConverter.ToDouble(Data, p + 8)
                    p = p + 16
                    ReDim mRecord.Marray(mRecord.NumPoints)
                    For j = 1 To mRecord.NumPoints
                        mRecord.Marray(j) = BitConverter.ToDouble(Data, p + (j - 1) * 8)
                    Next
                    mPolygons(i) = mRecord
                    If mRecord.NumParts > NumParts Then
                        NumParts = mRecord.NumParts
                        ReDim Preserve aMapset.featureSubFeatureIndex(aMapset.NumFeatures, NumParts)
                        ReDim Preserve aMapset.featureSubFeatureNumVertices(aMapset.NumFeatures, NumParts)
                    End If
                    If mRecord.NumParts > 1 Then
                        aMapset.featureNumberOfSubFeatures(i) = mRecord.NumParts
                        For vertexCount = 1 To mRecord.NumParts ' For subfeature count
                            aMapset.featureSubFeatureIndex(i, vertexCount) = mRecord.Parts(vertexCount) + 1
                            If vertexCount < mRecord.NumParts Then aMapset.featureSubFeatureNumVertices(i, vertexCount) = mRecord.Parts(vertexCount + 1) - mRecord.Parts(vertexCount) Else aMapset.featureSubFeatureNumVertices(i, vertexCount) = mRecord.NumPoints - mRecord.Parts(vertexCount)

                        Next
                    End If


NextPolygonM:
                Next

                ReDim aMapset.FeatureVertices(2, totNumVertices)
                ' M_values matches FeatureVertices position for position, so it is sized with the
                ' same total vertex count.
                ReDim aMapset.M_values(totNumVertices)
                ReDim aMapset.FeatureMmin(aMapset.NumFeatures)
                ReDim aMapset.FeatureMmax(aMapset.NumFeatures)
                aMapset.TotalNumVertices = totNumVertices
                aMapset.MapFileName = aMapfilename
                aMapset.FileNameRef = IO.Path.GetFileNameWithoutExtension(aMapfilename)

                Dim p_Index As Integer = 0
                For i = 1 To aMapset.NumFeatures
                    aMapset.featureNumberOfVertices(i) = mPolygons(i).NumPoints
                    '+++ info added on Nov26,2001
                    aMapset.FeatureUL(i).X = mPolygons(i).Xmin
                    aMapset.FeatureUL(i).Y = mPolygons(i).Ymax
                    aMapset.FeatureLR(i).X = mPolygons(i).Xmax
                    aMapset.FeatureLR(i).Y = mPolygons(i).Ymin
                    '+++end of change Nov26,2001
                    aMapset.FeatureMmin(i) = mPolygons(i).Mmin
                    aMapset.FeatureMmax(i) = mPolygons(i).Mmax

                    aMapset.featureIndex(i) = p_Index + 1
                    aMapset.Featurenames(1, i) = mPolygons(i).FeatureRecordHeader.RecordNumber
                    aMapset.Featurenames(2, i) = mPolygons(i).FeatureRecordHeader.RecordNumber

                    For j = 1 To mPolygons(i).NumPoints
                        p_Index = p_Index + 1
                        aMapset.FeatureVertices(1, p_Index) = mPolygons(i).Points(j).X
                        aMapset.FeatureVertices(2, p_Index) = mPolygons(i).Points(j).Y
                        ' Each M value is stored at the same position p_Index as its X and Y, so
                        ' vertex and measure stay aligned.
                        aMapset.M_values(p_Index) = mPolygons(i).Marray(j)
                    Next j

                Next

            ' PolygonZ and PolyLineZ records share this layout: parts, X/Y pairs, a Z block and an
            ' optional M block. One branch reads both, and only the recorded map type differs.
            Case gisTypes.ShapeType.PolygonZ, gisTypes.ShapeType.PolyLineZ

                If mShapefileHeader.ShapeType = gisTypes.ShapeType.PolygonZ Then
                    aMapset.MapFeaturesType = gisTypes.ShapeType.PolygonZ
                ElseIf mShapefileHeader.ShapeType = gisTypes.ShapeType.PolyLineZ Then
                    aMapset.MapFeaturesType = gisTypes.ShapeType.PolyLineZ
                End If
                Dim totNumVertices As Integer = 0
                Dim vertexCount As Integer

                Dim mRecord As gisTypes.PolygonZ
                Dim mPolygons(aMapset.NumFeatures) As gisTypes.PolygonZ

                For i = 1 To aMapset.NumFeatures

                    p = BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2)
                    mRecord.FeatureRecordHeader.RecordNumber = aUtil.Big2LitlEndian(p)
                    p = BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 4)
                    mRecord.FeatureRecordHeader.ContentLength = aUtil.Big2LitlEndian(p)
                    mRecord.ShapeType = BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 8)
                    If mRecord.ShapeType = gisTypes.ShapeType.NullShape Then GoTo NextPolygonZ
                    mRecord.Xmin = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 4)
                    mRecord.Ymin = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 12)
                    mRecord.Xmax = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 20)
                    mRecord.Ymax = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 28)
                    mRecord.NumParts = CheckedCount(BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 8 + 36), 4, Indexrecords(i).Offset * 2 + 8 + 44, Data.Length)
                    ' The counts are checked as in the other part-based cases. The Z and M blocks
                    ' that follow are not covered by CheckedCount.
                    mRecord.NumPoints = CheckedCount(BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 8 + 40), 16, Indexrecords(i).Offset * 2 + 8 + 44 + CLng(mRecord.NumParts) * 4, Data.Length)

                    ReDim mRecord.Parts(mRecord.NumParts)
                    ReDim mRecord.Points(mRecord.NumPoints)
                    totNumVertices = totNumVertices + mRecord.NumPoints

                    For j = 1 To mRecord.NumParts
                        mRecord.Parts(j) = BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 8 + 44 + (j - 1) * 4)
                    Next
                    p = Indexrecords(i).Offset * 2 + 8 + 44 + mRecord.NumParts * 4
                    For j = 1 To mRecord.NumPoints
                        mRecord.Points(j).X = BitConverter.ToDouble(Data, p + (j - 1) * 16)
                        mRecord.Points(j).Y = BitConverter.ToDouble(Data, p + (j - 1) * 16 + 8)
                    Next

                    ' The Z block follows the points in the same form as an M block: the range
                    ' first, then one double per point.
                    p = p + (mRecord.NumPoints) * 16

                    mRecord.Zmin = BitConverter.ToDouble(Data, p)
                    mRecord.Zmax = BitConverter.ToDouble(Data, p + 8)
                    p = p + 16
                    ReDim mRecord.Zarray(mRecord.NumPoints)
                    For j = 1 To mRecord.NumPoints
                        mRecord.Zarray(j) = BitConverter.ToDouble(Data, p + (j - 1) * 8)
                    Next

                    p = p + (mRecord.NumPoints) * 8
                    ' The M block is optional in this layout. If the record's content length
                    ' leaves no room for it, Marray is all zeros. If reading it runs past the end
                    ' of Data, the exception is caught and Marray is replaced with zeros, so this
                    ' feature's M_values become 0.
                    Try
                        ' A record ends at byte offset*2 + 8 + content length * 2. With one part
                        ' and 4 points, content without M is 44 + 4 + 64 + 16 + 32 = 160 bytes, or
                        ' 80 words. p then sits at the record end, p + 48 passes it, and M is
                        ' zeroed. A content length of 104 words leaves room, so M is read.
                        If p + 16 + CLng(mRecord.NumPoints) * 8 > Indexrecords(i).Offset * 2 + 8 + CLng(mRecord.FeatureRecordHeader.ContentLength) * 2 Then
                            mRecord.Mmin = 0
                            mRecord.Mmax = 0
                            ReDim mRecord.Marray(mRecord.NumPoints)
                        Else
                            mRecord.Mmin = BitConverter.ToDouble(Data, p)
                            mRecord.Mmax = BitConverter.ToDouble(Data, p + 8)
                            p = p + 16
                            ReDim mRecord.Marray(mRecord.NumPoints)
                            For j = 1 To mRecord.NumPoints
                                mRecord.Marray(j) = BitConverter.ToDouble(Data, p + (j - 1) * 8)
                            Next
                        End If
                    Catch ex As Exception
                        ReDim mRecord.Marray(mRecord.NumPoints)
                    End Try

                    mPolygons(i) = mRecord
                    If mRecord.NumParts > NumParts Then
                        NumParts = mRecord.NumParts
                        ReDim Preserve aMapset.featureSubFeatureIndex(aMapset.NumFeatures, NumParts)
                        ReDim Preserve aMapset.featureSubFeatureNumVertices(aMapset.NumFeatures, NumParts)
                    End If
                    If mRecord.NumParts > 1 Then
                        aMapset.featureNumberOfSubFeatures(i) = mRecord.NumParts
                        For vertexCount = 1 To mRecord.NumParts ' For subfeature count
                            aMapset.featureSubFeatureIndex(i, vertexCount) = mRecord.Parts(vertexCount) + 1
                            If vertexCount < mRecord.NumParts Then aMapset.featureSubFeatureNumVertices(i, vertexCount) = mRecord.Parts(vertexCount + 1) - mRecord.Parts(vertexCount) Else aMapset.featureSubFeatureNumVertices(i, vertexCount) = mRecord.NumPoints - mRecord.Parts(vertexCount)

                        Next
                    End If

NextPolygonZ:
                Next

                ReDim aMapset.FeatureVertices(2, totNumVertices)
                ' Z_values and M_values are both sized like FeatureVertices, so each vertex's Z
                ' and M share its position.
                ReDim aMapset.Z_values(totNumVertices)
                ReDim aMapset.FeatureZmin(aMapset.NumFeatures)
                ReDim aMapset.FeatureZmax(aMapset.NumFeatures)
                ReDim aMapset.M_values(totNumVertices)
                ReDim aMapset.FeatureMmin(aMapset.NumFeatures)
                ReDim aMapset.FeatureMmax(aMapset.NumFeatures)
                aMapset.TotalNumVertices = totNumVertices
                aMapset.MapFileName = aMapfilename
                aMapset.FileNameRef = IO.Path.GetFileNameWithoutExtension(aMapfilename)

                Dim p_Index As Integer = 0
                For i = 1 To aMapset.NumFeatures
                    aMapset.featureNumberOfVertices(i) = mPolygons(i).NumPoints
                    aMapset.FeatureUL(i).X = mPolygons(i).Xmin
                    aMapset.FeatureUL(i).Y = mPolygons(i).Ymax
                    aMapset.FeatureLR(i).X = mPolygons(i).Xmax
                    aMapset.FeatureLR(i).Y = mPolygons(i).Ymin
                    ' The per-feature Z and M ranges are copied from the record ranges. A record
                    ' whose M block was absent or unreadable gets Marray zeroed.
                    aMapset.FeatureZmin(i) = mPolygons(i).Zmin
                    aMapset.FeatureZmax(i) = mPolygons(i).Zmax
                    aMapset.FeatureMmin(i) = mPolygons(i).Mmin
                    aMapset.FeatureMmax(i) = mPolygons(i).Mmax

                    aMapset.featureIndex(i) = p_Index + 1
                    aMapset.Featurenames(1, i) = mPolygons(i).FeatureRecordHeader.RecordNumber
                    aMapset.Featurenames(2, i) = mPolygons(i).FeatureRecordHeader.RecordNumber

                    For j = 1 To mPolygons(i).NumPoints
                        p_Index = p_Index + 1
                        aMapset.FeatureVertices(1, p_Index) = mPolygons(i).Points(j).X
                        aMapset.FeatureVertices(2, p_Index) = mPolygons(i).Points(j).Y
                        aMapset.Z_values(p_Index) = mPolygons(i).Zarray(j)
                        aMapset.M_values(p_Index) = mPolygons(i).Marray(j)
                    Next j

                Next

            Case gisTypes.ShapeType.Point

                ' Point records have no box or parts, so each feature is written in a single loop,
                ' and FeatureVertices position i holds feature i's only vertex.
                aMapset.MapFeaturesType = gisTypes.ShapeType.Point
                Dim mRecord As gisTypes.PointRecord
                Dim mPlot(aMapset.NumFeatures) As gisTypes.PointRecord

                ReDim aMapset.FeatureVertices(2, aMapset.NumFeatures)   'input all points/vertices in one array
                aMapset.TotalNumVertices = aMapset.NumFeatures
                ReDim aMapset.Featurenames(2, aMapset.NumFeatures)      'no actual feature names
                ReDim aMapset.FeatureUL(aMapset.NumFeatures)            'ul corner for each point
                ReDim aMapset.FeatureLR(aMapset.NumFeatures)            'lr corner for each point
                ' The Z and M arrays are allocated and zeroed for points because Point records
                ' carry neither, so code that reads them finds arrays of the right size.
                ReDim aMapset.FeatureMmax(aMapset.NumFeatures)
                ReDim aMapset.FeatureMmin(aMapset.NumFeatures)
                ReDim aMapset.FeatureZmax(aMapset.NumFeatures)
                ReDim aMapset.FeatureZmin(aMapset.NumFeatures)
                ' Reallocating clears the 1s set before the Select Case. A null point ends with 0
                ' sub-features, while every point that is read sets 1 again.
                ReDim aMapset.featureNumberOfSubFeatures(aMapset.NumFeatures)
                ReDim aMapset.featureNumberOfVertices(aMapset.NumFeatures)
                ' A second bound of 1 gives each point one sub-feature slot, at index 1.
                ReDim aMapset.featureSubFeatureIndex(aMapset.NumFeatures, 1)
                ReDim aMapset.featureSubFeatureNumVertices(aMapset.NumFeatures, 1)


                For i = 1 To aMapset.NumFeatures

                    p = BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2)
                    mRecord.FeatureRecordHeader.RecordNumber = aUtil.Big2LitlEndian(p)
                    p = BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 4)
                    mRecord.FeatureRecordHeader.ContentLength = aUtil.Big2LitlEndian(p)
                    mRecord.ShapeType = BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 8)
                    If mRecord.ShapeType = gisTypes.ShapeType.NullShape Then GoTo NextPoint

                    'THIS CODE IS HERE TO BYPASS REFERENCING THE DBF FILE
                    aMapset.Featurenames(1, i) = i
                    aMapset.Featurenames(2, i) = i

                    ' X and Y follow the 4-byte shape type, at content bytes 4 and 12.
                    aMapset.FeatureVertices(1, i) = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 4)
                    aMapset.FeatureVertices(2, i) = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 12)
                    ' Vertex position equals feature number here. A null point leaves featureIndex
                    ' at 0 and its vertex slot at (0, 0).
                    aMapset.featureIndex(i) = i
                    ' A point's box has no extent: both corners equal the point itself.
                    aMapset.FeatureUL(i).X = aMapset.FeatureVertices(1, i)
                    aMapset.FeatureUL(i).Y = aMapset.FeatureVertices(2, i)
                    aMapset.FeatureLR(i).X = aMapset.FeatureVertices(1, i)
                    aMapset.FeatureLR(i).Y = aMapset.FeatureVertices(2, i)
                    aMapset.featureNumberOfVertices(i) = 1
                    aMapset.FeatureMmax(i) = 0
                    aMapset.FeatureMmin(i) = 0
                    aMapset.FeatureZmax(i) = 0
                    aMapset.FeatureZmin(i) = 0
                    aMapset.featureNumberOfSubFeatures(i) = 1
                    ' Here the sub-feature start is stored as 0, whereas the part-based cases
                    ' store 1-based starts.
                    aMapset.featureSubFeatureIndex(i, 1) = 0
                    aMapset.featureSubFeatureNumVertices(i, 1) = 1

                    mPlot(i) = mRecord
NextPoint:
                Next

            Case gisTypes.ShapeType.MultiPoint

                ' MultiPoint records have a box and points but no parts, so the point count sits
                ' at content byte 36 and the points start at 40. The sub-feature arrays are not
                ' filled, and each feature keeps the single sub-feature set before the Select
                ' Case.
                aMapset.MapFeaturesType = gisTypes.ShapeType.MultiPoint
                Dim totNumVertices As Integer = 0

                Dim mRecord As gisTypes.MultiPoint
                Dim mPlots(aMapset.NumFeatures) As gisTypes.MultiPoint

                For i = 1 To aMapset.NumFeatures

                    p = BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2)
                    mRecord.FeatureRecordHeader.RecordNumber = aUtil.Big2LitlEndian(p)
                    p = BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 4)
                    mRecord.FeatureRecordHeader.ContentLength = aUtil.Big2LitlEndian(p)
                    mRecord.ShapeType = BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 8)
                    If mRecord.ShapeType = gisTypes.ShapeType.NullShape Then GoTo NextMultiPoint
                    mRecord.Xmin = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 4)
                    mRecord.Ymin = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 12)
                    mRecord.Xmax = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 20)
                    mRecord.Ymax = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 28)
                    ' The count is checked as 16-byte X/Y pairs starting at content byte 40.
                    mRecord.NumPoints = CheckedCount(BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 8 + 36), 16, Indexrecords(i).Offset * 2 + 8 + 40, Data.Length)

                    ReDim mRecord.Points(mRecord.NumPoints)
                    totNumVertices = totNumVertices + mRecord.NumPoints

                    p = Indexrecords(i).Offset * 2 + 8 + 40
                    For j = 1 To mRecord.NumPoints
                        mRecord.Points(j).X = BitConverter.ToDouble(Data, p + (j - 1) * 16)
                        mRecord.Points(j).Y = BitConverter.ToDouble(Data, p + (j - 1) * 16 + 8)
                    Next
                    mPlots(i) = mRecord
NextMultiPoint:
                Next

                ReDim aMapset.FeatureVertices(2, totNumVertices)
                aMapset.TotalNumVertices = totNumVertices
                aMapset.MapFileName = aMapfilename
                aMapset.FileNameRef = IO.Path.GetFileNameWithoutExtension(aMapfilename)

                Dim p_Index As Integer = 0
                For i = 1 To aMapset.NumFeatures
                    aMapset.featureNumberOfVertices(i) = mPlots(i).NumPoints
                    aMapset.FeatureUL(i).X = mPlots(i).Xmin
                    aMapset.FeatureUL(i).Y = mPlots(i).Ymax
                    aMapset.FeatureLR(i).X = mPlots(i).Xmax
                    aMapset.FeatureLR(i).Y = mPlots(i).Ymin

                    ' The vertices of all features are packed end to end in FeatureVertices, and
                    ' featureIndex marks where each feature's vertices begin.
                    aMapset.featureIndex(i) = p_Index + 1
                    aMapset.Featurenames(1, i) = mPlots(i).FeatureRecordHeader.RecordNumber
                    aMapset.Featurenames(2, i) = mPlots(i).FeatureRecordHeader.RecordNumber

                    For j = 1 To mPlots(i).NumPoints
                        p_Index = p_Index + 1
                        aMapset.FeatureVertices(1, p_Index) = mPlots(i).Points(j).X
                        aMapset.FeatureVertices(2, p_Index) = mPlots(i).Points(j).Y
                    Next j

                Next

            Case gisTypes.ShapeType.PolyLine

                ' The PolyLine case repeats the Polygon layout and its two passes: part starts,
                ' then X/Y pairs, with no Z or M block.
                aMapset.MapFeaturesType = gisTypes.ShapeType.PolyLine
                Dim totNumVertices As Integer = 0
                Dim vertexCount As Integer

                Dim mRecord As gisTypes.PolyLine
                Dim mPolylines(aMapset.NumFeatures) As gisTypes.PolyLine

                For i = 1 To aMapset.NumFeatures

                    p = BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2)
                    mRecord.FeatureRecordHeader.RecordNumber = aUtil.Big2LitlEndian(p)
                    p = BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 4)
                    mRecord.FeatureRecordHeader.ContentLength = aUtil.Big2LitlEndian(p)
                    mRecord.ShapeType = BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 8)
                    If mRecord.ShapeType = gisTypes.ShapeType.NullShape Then GoTo NextPolyLine
                    mRecord.Xmin = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 4)
                    mRecord.Ymin = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 12)
                    mRecord.Xmax = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 20)
                    mRecord.Ymax = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 28)
                    mRecord.NumParts = CheckedCount(BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 8 + 36), 4, Indexrecords(i).Offset * 2 + 8 + 44, Data.Length)
                    mRecord.NumPoints = CheckedCount(BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 8 + 40), 16, Indexrecords(i).Offset * 2 + 8 + 44 + CLng(mRecord.NumParts) * 4, Data.Length)

                    ReDim mRecord.Parts(mRecord.NumParts)
                    ReDim mRecord.Points(mRecord.NumPoints)
                    totNumVertices = totNumVertices + mRecord.NumPoints

                    For j = 1 To mRecord.NumParts
                        mRecord.Parts(j) = BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 8 + 44 + (j - 1) * 4)
                    Next
                    p = Indexrecords(i).Offset * 2 + 8 + 44 + mRecord.NumParts * 4
                    For j = 1 To mRecord.NumPoints
                        mRecord.Points(j).X = BitConverter.ToDouble(Data, p + (j - 1) * 16)
                        mRecord.Points(j).Y = BitConverter.ToDouble(Data, p + (j - 1) * 16 + 8)
                    Next
                    mPolylines(i) = mRecord
                    If mRecord.NumParts > NumParts Then
                        NumParts = mRecord.NumParts
                        ReDim Preserve aMapset.featureSubFeatureIndex(aMapset.NumFeatures, NumParts)
                        ReDim Preserve aMapset.featureSubFeatureNumVertices(aMapset.NumFeatures, NumParts)
                    End If
                    ' Sub-features are built as in the Polygon case, with 1-based part starts and
                    ' a vertex count for each part.
                    If mRecord.NumParts > 1 Then
                        aMapset.featureNumberOfSubFeatures(i) = mRecord.NumParts
                        For vertexCount = 1 To mRecord.NumParts ' For subfeature count
                            aMapset.featureSubFeatureIndex(i, vertexCount) = mRecord.Parts(vertexCount) + 1
                            If vertexCount < mRecord.NumParts Then aMapset.featureSubFeatureNumVertices(i, vertexCount) = mRecord.Parts(vertexCount + 1) - mRecord.Parts(vertexCount) Else aMapset.featureSubFeatureNumVertices(i, vertexCount) = mRecord.NumPoints - mRecord.Parts(vertexCount)

                        Next
                    End If


NextPolyLine:
                Next



                ReDim aMapset.FeatureVertices(2, totNumVertices)
                aMapset.TotalNumVertices = totNumVertices
                aMapset.MapFileName = aMapfilename
                aMapset.FileNameRef = IO.Path.GetFileNameWithoutExtension(aMapfilename)

                Dim p_Index As Integer = 0
                For i = 1 To aMapset.NumFeatures
                    aMapset.featureNumberOfVertices(i) = mPolylines(i).NumPoints
                    aMapset.FeatureUL(i).X = mPolylines(i).Xmin
                    aMapset.FeatureUL(i).Y = mPolylines(i).Ymax
                    aMapset.FeatureLR(i).X = mPolylines(i).Xmax
                    aMapset.FeatureLR(i).Y = mPolylines(i).Ymin

                    aMapset.featureIndex(i) = p_Index + 1
                    aMapset.Featurenames(1, i) = mPolylines(i).FeatureRecordHeader.RecordNumber
                    aMapset.Featurenames(2, i) = mPolylines(i).FeatureRecordHeader.RecordNumber

                    For j = 1 To mPolylines(i).NumPoints
                        p_Index += 1
                        aMapset.FeatureVertices(1, p_Index) = mPolylines(i).Points(j).X
                        aMapset.FeatureVertices(2, p_Index) = mPolylines(i).Points(j).Y
                    Next j


                Next

            Case gisTypes.ShapeType.PointM

                ' PointM records hold X, Y and M at content bytes 4, 12 and 20. Each feature gets
                ' one vertex at position i, and its M value serves as both the feature's Mmin and
                ' its Mmax.
                aMapset.MapFeaturesType = gisTypes.ShapeType.PointM
                Dim mRecord As gisTypes.PointM
                Dim mPlot(aMapset.NumFeatures) As gisTypes.PointM

                ' Only the vertex and M arrays are reallocated here. The sub-feature index arrays
                ' are not allocated in this case, and featureNumberOfSubFeatures keeps the 1s set
                ' earlier.
                ReDim aMapset.FeatureVertices(2, aMapset.NumFeatures)
                ReDim aMapset.M_values(aMapset.NumFeatures)
                ReDim aMapset.FeatureMmin(aMapset.NumFeatures)
                ReDim aMapset.FeatureMmax(aMapset.NumFeatures)
                aMapset.TotalNumVertices = aMapset.NumFeatures

                For i = 1 To aMapset.NumFeatures

                    p = BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2)
                    mRecord.FeatureRecordHeader.RecordNumber = aUtil.Big2LitlEndian(p)
                    p = BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 4)
                    mRecord.FeatureRecordHeader.ContentLength = aUtil.Big2LitlEndian(p)
                    mRecord.ShapeType = BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 8)
                    If mRecord.ShapeType = gisTypes.ShapeType.NullShape Then GoTo NextPointM

                    mRecord.X = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 4)
                    mRecord.Y = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 12)
                    mRecord.M = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 20)

                    aMapset.FeatureVertices(1, i) = mRecord.X
                    aMapset.FeatureVertices(2, i) = mRecord.Y
                    aMapset.M_values(i) = mRecord.M
                    aMapset.featureIndex(i) = i
                    aMapset.featureNumberOfVertices(i) = 1
                    aMapset.FeatureUL(i).X = mRecord.X
                    aMapset.FeatureUL(i).Y = mRecord.Y
                    aMapset.FeatureLR(i).X = mRecord.X
                    aMapset.FeatureLR(i).Y = mRecord.Y
                    aMapset.FeatureMmin(i) = mRecord.M
                    aMapset.FeatureMmax(i) = mRecord.M
                    ' Unlike the Point case, the names here come from the record header's record
                    ' number.
                    aMapset.Featurenames(1, i) = mRecord.FeatureRecordHeader.RecordNumber
                    aMapset.Featurenames(2, i) = mRecord.FeatureRecordHeader.RecordNumber

                    mPlot(i) = mRecord
NextPointM:
                Next


            Case gisTypes.ShapeType.MultiPointM

                ' The MultiPointM case combines the MultiPoint layout with an M block after the
                ' points, and it takes two passes like the part-based cases.
                aMapset.MapFeaturesType = gisTypes.ShapeType.MultiPointM
                Dim totNumVertices As Integer = 0

                Dim mRecord As gisTypes.MultiPointM
                Dim mPlots(aMapset.NumFeatures) As gisTypes.MultiPointM

                For i = 1 To aMapset.NumFeatures

                    p = BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2)
                    mRecord.FeatureRecordHeader.RecordNumber = aUtil.Big2LitlEndian(p)
                    p = BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 4)
                    mRecord.FeatureRecordHeader.ContentLength = aUtil.Big2LitlEndian(p)
                    mRecord.ShapeType = BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 8)
                    If mRecord.ShapeType = gisTypes.ShapeType.NullShape Then GoTo NextMultiPointM
                    mRecord.Xmin = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 4)
                    mRecord.Ymin = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 12)
                    mRecord.Xmax = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 20)
                    mRecord.Ymax = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 28)
                    ' The points are checked as 16-byte pairs from content byte 40. The M block
                    ' that follows is read without a count check.
                    mRecord.NumPoints = CheckedCount(BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 8 + 36), 16, Indexrecords(i).Offset * 2 + 8 + 40, Data.Length)
                    ReDim mRecord.Points(mRecord.NumPoints)
                    totNumVertices = totNumVertices + mRecord.NumPoints

                    p = Indexrecords(i).Offset * 2 + 8 + 40
                    For j = 1 To mRecord.NumPoints
                        mRecord.Points(j).X = BitConverter.ToDouble(Data, p + (j - 1) * 16)
                        mRecord.Points(j).Y = BitConverter.ToDouble(Data, p + (j - 1) * 16 + 8)
                    Next

                    ' The M range and the per-point M values follow the points exactly as in
                    ' PolygonM. 2 points starting at p put Mmin at p + 32 and the first M value at
                    ' p + 48.
                    p = p + (mRecord.NumPoints) * 16
                    mRecord.Mmin = BitConverter.ToDouble(Data, p)
                    mRecord.Mmax = BitConverter.ToDouble(Data, p + 8)
                    p = p + 16
                    ReDim mRecord.Marray(mRecord.NumPoints)
                    For j = 1 To mRecord.NumPoints
                        mRecord.Marray(j) = BitConverter.ToDouble(Data, p + (j - 1) * 8)
                    Next

                    mPlots(i) = mRecord
NextMultiPointM:
                Next

                ReDim aMapset.FeatureVertices(2, totNumVertices)
                ReDim aMapset.M_values(totNumVertices)
                ReDim aMapset.FeatureMmin(aMapset.NumFeatures)
                ReDim aMapset.FeatureMmax(aMapset.NumFeatures)
                aMapset.MapFileName = aMapfilename
                aMapset.FileNameRef = IO.Path.GetFileNameWithoutExtension(aMapfilename)

                aMapset.TotalNumVertices = totNumVertices

                Dim p_Index As Integer = 0
                For i = 1 To aMapset.NumFeatures
                    aMapset.featureNumberOfVertices(i) = mPlots(i).NumPoints
                    aMapset.FeatureUL(i).X = mPlots(i).Xmin
                    aMapset.FeatureUL(i).Y = mPlots(i).Ymax
                    aMapset.FeatureLR(i).X = mPlots(i).Xmax
                    aMapset.FeatureLR(i).Y = mPlots(i).Ymin
                    aMapset.FeatureMmin(i) = mPlots(i).Mmin
                    aMapset.FeatureMmax(i) = mPlots(i).Mmax

                    aMapset.featureIndex(i) = p_Index + 1
                    aMapset.Featurenames(1, i) = mPlots(i).FeatureRecordHeader.RecordNumber
                    aMapset.Featurenames(2, i) = mPlots(i).FeatureRecordHeader.RecordNumber

                    For j = 1 To mPlots(i).NumPoints
                        p_Index = p_Index + 1
                        aMapset.FeatureVertices(1, p_Index) = mPlots(i).Points(j).X
                        aMapset.FeatureVertices(2, p_Index) = mPlots(i).Points(j).Y
                        ' Each M value is placed beside its vertex at the same position p_Index.
                        aMapset.M_values(p_Index) = mPlots(i).Marray(j)
                    Next j

                Next

            Case gisTypes.ShapeType.PolyLineM

                ' The PolyLineM case mirrors PolygonM for polyline records: parts, X/Y pairs, then
                ' the M range and per-point M values.
                aMapset.MapFeaturesType = gisTypes.ShapeType.PolyLineM
                Dim totNumVertices As Integer = 0
                Dim vertexCount As Integer

                Dim mRecord As gisTypes.PolyLineM
                ReDim aMapset.FeatureVertices(2, totNumVertices)
                Dim mPolylines(aMapset.NumFeatures) As gisTypes.PolyLineM

                For i = 1 To aMapset.NumFeatures

                    p = BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2)
                    mRecord.FeatureRecordHeader.RecordNumber = aUtil.Big2LitlEndian(p)
                    p = BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 4)
                    mRecord.FeatureRecordHeader.ContentLength = aUtil.Big2LitlEndian(p)
                    mRecord.ShapeType = BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 8)
                    If mRecord.ShapeType = gisTypes.ShapeType.NullShape Then GoTo NextPolyLineM
                    mRecord.Xmin = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 4)
                    mRecord.Ymin = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 12)
                    mRecord.Xmax = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 20)
                    mRecord.Ymax = BitConverter.ToDouble(Data, Indexrecords(i).Offset * 2 + 8 + 28)
                    mRecord.NumParts = CheckedCount(BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 8 + 36), 4, Indexrecords(i).Offset * 2 + 8 + 44, Data.Length)
                    mRecord.NumPoints = CheckedCount(BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 8 + 40), 16, Indexrecords(i).Offset * 2 + 8 + 44 + CLng(mRecord.NumParts) * 4, Data.Length)

                    ReDim mRecord.Parts(mRecord.NumParts)
                    ReDim mRecord.Points(mRecord.NumPoints)
                    totNumVertices = totNumVertices + mRecord.NumPoints

                    For j = 1 To mRecord.NumParts
                        mRecord.Parts(j) = BitConverter.ToInt32(Data, Indexrecords(i).Offset * 2 + 8 + 44 + (j - 1) * 4)
                    Next
                    p = Indexrecords(i).Offset * 2 + 8 + 44 + mRecord.NumParts * 4
                    For j = 1 To mRecord.NumPoints
                        mRecord.Points(j).X = BitConverter.ToDouble(Data, p + (j - 1) * 16)
                        mRecord.Points(j).Y = BitConverter.ToDouble(Data, p + (j - 1) * 16 + 8)
                    Next

                    p = p + (mRecord.NumPoints) * 16
                    mRecord.Mmin = BitConverter.ToDouble(Data, p)
                    mRecord.Mmax = BitConverter.ToDouble(Data, p + 8)
                    p = p + 16
                    ReDim mRecord.Marray(mRecord.NumPoints)
                    For j = 1 To mRecord.NumPoints
                        mRecord.Marray(j) = BitConverter.ToDouble(Data, p + (j - 1) * 8)
                    Next

                    mPolylines(i) = mRecord
                    If mRecord.NumParts > NumParts Then
                        NumParts = mRecord.NumParts
                        ReDim Preserve aMapset.featureSubFeatureIndex(aMapset.NumFeatures, NumParts)
                        ReDim Preserve aMapset.featureSubFeatureNumVertices(aMapset.NumFeatures, NumParts)
                    End If
                    If mRecord.NumParts > 1 Then
                        aMapset.featureNumberOfSubFeatures(i) = mRecord.NumParts
                        For vertexCount = 1 To mRecord.NumParts ' For subfeature count
                            aMapset.featureSubFeatureIndex(i, vertexCount) = mRecord.Parts(vertexCount) + 1
                            If vertexCount < mRecord.NumParts Then aMapset.featureSubFeatureNumVertices(i, vertexCount) = mRecord.Parts(vertexCount + 1) - mRecord.Parts(vertexCount) Else aMapset.featureSubFeatureNumVertices(i, vertexCount) = mRecord.NumPoints - mRecord.Parts(vertexCount)

                        Next
                    End If


NextPolyLineM:
                Next

                ' This allocation uses the total found in the loop and replaces the one made
                ' before the loop at a vertex count of 0.
                ReDim aMapset.FeatureVertices(2, totNumVertices)

                ReDim aMapset.M_values(totNumVertices)
                ReDim aMapset.FeatureMmin(aMapset.NumFeatures)
                ReDim aMapset.FeatureMmax(aMapset.NumFeatures)
                aMapset.TotalNumVertices = totNumVertices
                aMapset.MapFileName = aMapfilename
                aMapset.FileNameRef = IO.Path.GetFileNameWithoutExtension(aMapfilename)

                Dim p_Index As Integer = 0
                For i = 1 To aMapset.NumFeatures
                    aMapset.featureNumberOfVertices(i) = mPolylines(i).NumPoints
                    aMapset.FeatureUL(i).X = mPolylines(i).Xmin
                    aMapset.FeatureUL(i).Y = mPolylines(i).Ymax
                    aMapset.FeatureLR(i).X = mPolylines(i).Xmax
                    aMapset.FeatureLR(i).Y = mPolylines(i).Ymin
                    aMapset.FeatureMmin(i) = mPolylines(i).Mmin
                    aMapset.FeatureMmax(i) = mPolylines(i).Mmax

                    aMapset.featureIndex(i) = p_Index + 1
                    aMapset.Featurenames(1, i) = mPolylines(i).FeatureRecordHeader.RecordNumber
                    aMapset.Featurenames(2, i) = mPolylines(i).FeatureRecordHeader.RecordNumber

                    For j = 1 To mPolylines(i).NumPoints
                        p_Index = p_Index + 1
                        aMapset.FeatureVertices(1, p_Index) = mPolylines(i).Points(j).X
                        aMapset.FeatureVertices(2, p_Index) = mPolylines(i).Points(j).Y
                        ' Each vertex's M value is stored at the same position as its X and Y, as
                        ' in the other M cases.
                        aMapset.M_values(p_Index) = mPolylines(i).Marray(j)
                    Next j

                Next

        End Select


        ' The attribute table is looked up beside the .shp under the same base name with a .dbf
        ' extension, and ReadDataTables.ReadDBFtoDataTable loads it.
        Dim dblFilename As String = IO.Path.Combine(IO.Path.GetDirectoryName(aMapfilename), IO.Path.GetFileNameWithoutExtension(aMapfilename) & ".dbf")
        aMapset.MapDataTable = ReadDataTables.ReadDBFtoDataTable(dblFilename)


        ' Names are replaced only when the table has at least two columns and the first two are
        ' named PRIM_ID and SEC_ID, in that order.
        If aMapset.MapDataTable.Columns.Count > 1 Then
            If aMapset.MapDataTable.Columns(0).ColumnName = "PRIM_ID" AndAlso aMapset.MapDataTable.Columns(1).ColumnName = "SEC_ID" Then
                Dim count As Integer
                ' Row n, counted from 0, names feature n + 1, so this relies on the DBF rows being
                ' in the same order as the index records. A failure on any row, such as a row
                ' beyond the last feature or a value Featurenames cannot take, is swallowed, and
                ' that feature keeps its earlier names.
                For count = 0 To aMapset.MapDataTable.Rows.Count - 1
                    Try
                        aMapset.Featurenames(1, count + 1) = aMapset.MapDataTable.Rows(count).Item("PRIM_ID")
                        aMapset.Featurenames(2, count + 1) = aMapset.MapDataTable.Rows(count).Item("SEC_ID")
                    Catch ex As Exception
                    End Try
                Next
            End If
        End If


    End Sub

    'Returns a count read from a file after checking that its items fit in the file
    Private Shared Function CheckedCount(ByVal count As Integer, ByVal itemSize As Integer, ByVal start As Long, ByVal dataLength As Integer) As Integer
        ' The product is formed as a Long so large counts do not wrap: 200,000,000 items of 16
        ' bytes is 3.2 billion bytes, beyond Integer's range. For example, 10 items of 8 bytes
        ' from byte 100 need a dataLength of at least 180, so 172 throws. A count of 0 passes
        ' whenever start does not exceed dataLength.
        If count < 0 OrElse start < 0 OrElse start + CLng(count) * itemSize > dataLength Then
            Throw New IO.InvalidDataException("Record count exceeds the size of the shapefile.")
        End If
        Return count
    End Function

#End Region


End Class
