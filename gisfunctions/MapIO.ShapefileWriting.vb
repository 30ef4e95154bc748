' Writes a vector map set to disk as a shapefile set: the .shp geometry file, the .shx index and,
' through WriteDataTableToDBF, the .dbf attribute table. WriteShapefile first sizes every record
' from the feature, part and vertex counts. It then builds the whole .shp and .shx contents in
' memory: the 100-byte headers, each record's offset in 16-bit words, and each record's fields at
' that offset. Each array is written in one call at the end. The PutVarInByteArray overloads do
' all byte placement by copying a value's BitConverter bytes into an array at a given position.
' Integers that the format stores big-endian pass through ReverseEndian before reaching them.
Imports System.IO
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Text
Imports System.Management


Partial Public Class MapIO

#Region "Shapefile"

    ''' <summary>
    ''' Writes a Byte as two bytes, because the value is widened to Short first: the value and a
    ''' zero byte, in the machine's byte order. Like every overload here, it overwrites the caller's
    ''' array in place. The caller must leave indx plus the value's size inside the array, or the
    ''' element assignment throws IndexOutOfRangeException.
    ''' </summary>
    Public Shared Sub PutVarInByteArray(ByVal avariable As Byte, ByVal indx As Integer, ByRef ByteArray() As Byte)
        Dim tempbytes() As Byte = System.BitConverter.GetBytes(CShort(avariable))
        ' GetUpperBound(0) is the last index of the BitConverter result, so the loop copies
        ' exactly as many bytes as the type holds, in the order BitConverter.IsLittleEndian
        ' reports for the machine.
        For bbb As Integer = 0 To tempbytes.GetUpperBound(0)
            ByteArray(indx + bbb) = tempbytes(bbb)
        Next
    End Sub

    ''' <summary>
    ''' Short: two bytes, at indx and indx + 1.
    ''' </summary>
    Public Shared Sub PutVarInByteArray(ByVal avariable As Short, ByVal indx As Integer, ByRef ByteArray() As Byte)
        Dim tempbytes() As Byte = System.BitConverter.GetBytes(avariable)
        For bbb As Integer = 0 To tempbytes.GetUpperBound(0)
            ByteArray(indx + bbb) = tempbytes(bbb)
        Next
    End Sub

    ''' <summary>
    ''' Integer: four bytes from indx. Used for every 4-byte field below; fields the format stores
    ''' big-endian arrive already reversed by the caller.
    ''' </summary>
    Public Shared Sub PutVarInByteArray(ByVal avariable As Integer, ByVal indx As Integer, ByRef ByteArray() As Byte)
        Dim tempbytes() As Byte = System.BitConverter.GetBytes(avariable)
        For bbb As Integer = 0 To tempbytes.GetUpperBound(0)
            ByteArray(indx + bbb) = tempbytes(bbb)
        Next
    End Sub

    ''' <summary>
    ''' Long: eight bytes from indx.
    ''' </summary>
    Public Shared Sub PutVarInByteArray(ByVal avariable As Long, ByVal indx As Integer, ByRef ByteArray() As Byte)
        Dim tempbytes() As Byte = System.BitConverter.GetBytes(avariable)
        For bbb As Integer = 0 To tempbytes.GetUpperBound(0)
            ByteArray(indx + bbb) = tempbytes(bbb)
        Next
    End Sub

    ''' <summary>
    ''' Single: four IEEE 754 bytes from indx.
    ''' </summary>
    Public Shared Sub PutVarInByteArray(ByVal avariable As Single, ByVal indx As Integer, ByRef ByteArray() As Byte)
        Dim tempbytes() As Byte = System.BitConverter.GetBytes(avariable)
        For bbb As Integer = 0 To tempbytes.GetUpperBound(0)
            ByteArray(indx + bbb) = tempbytes(bbb)
        Next
    End Sub

    ''' <summary>
    ''' Double: eight IEEE 754 bytes from indx. Used for every coordinate, bounding box value, Z
    ''' value and M value, which the layout table stores little-endian.
    ''' </summary>
    Public Shared Sub PutVarInByteArray(ByVal avariable As Double, ByVal indx As Integer, ByRef ByteArray() As Byte)
        Dim tempbytes() As Byte = System.BitConverter.GetBytes(avariable)
        For bbb As Integer = 0 To tempbytes.GetUpperBound(0)
            ByteArray(indx + bbb) = tempbytes(bbb)
        Next
    End Sub

    'Index file header (first 100 bytes, same layout as the main file header)
    'Position	Value	        Type	    Byte Order
    'Byte 0	    File Code	    Integer	    Big
    'Byte 4	    Unused	        Integer	    Big
    'Byte 8	    Unused	        Integer	    Big
    'Byte 12	Unused	        Integer	    Big
    'Byte 16	Unused	        Integer	    Big
    'Byte 20	Unused	        Integer	    Big
    'Byte 24	File length	    Integer	    Big
    'Byte 28	Version	        Integer	    Little
    'Byte 32	Shape type	    Integer	    Little
    'Byte 36	Xmin	        Double	    Little
    'Byte 44	Ymin	        Double	    Little
    'Byte 52	Xmax	        Double	    Little
    'Byte 60	Ymax	        Double	    Little
    'Byte 68	Zmin	        Double	    Little
    'Byte 76	Zmax	        Double	    Little
    'Byte 84	Mmin	        Double	    Little
    'Byte 92	Mmax	        Double	    Little
    'Records begin at byte 100
    'Note: All values are stored in big endian order except for the Version, Shape  _ 
    'Type, and Bounding Box values, which are little endian

    'Index file record
    'Position	    Value	        Type	    Number	Byte Order
    'Byte 0	        Offset	        Integer	    1	Big
    'Byte 4	        Content length	Integer	    1	Big

    'Shape type

    'Value	        Shape type	        Shape type name
    '0	        Null shape	            NullShape
    '1	        Point	                Point
    '3	        PolyLine	            PolyLine
    '5	        Polygon	                Polygon
    '8	        MultiPoint	            MultiPoint
    '11	    PointZ	                PointZ
    '13	    PolyLineZ	            PolyLineZ
    '15	    PolygonZ	            PolygonZ
    '18	    MultiPointZ	            MultiPointZ
    '21	    PointM	                PointM
    '23	    PolyLineM	            PolyLineM
    '25	    PolygonM	            PolygonM
    '28	    MultiPointM	            MultiPointM
    '31	    MultiPatch	            MultiPatch


    Public Shared Sub WriteShapefile(ByRef aMapset As gisTypes.VectorMapSet, ByVal aMapfilename As String)
        ' The extension of aMapfilename is dropped, so "data\roads.map" yields roads.shp,
        ' roads.shx and roads.dbf in the data folder. Per-feature arrays of aMapset are read from
        ' index 1 to NumFeatures. This ProgrammingUtilities instance is used only to call
        ' ReverseEndian.
        Dim MapFunctions As New ProgrammingUtilities

        ' These two assignments change the caller's map set: afterwards MapFileName holds the name
        ' passed in, and FileNameRef holds that name without directory or extension.
        aMapset.MapFileName = aMapfilename

        aMapset.FileNameRef = System.IO.Path.GetFileNameWithoutExtension(aMapset.MapFileName)
        Dim FilePath As String = System.IO.Path.GetDirectoryName(aMapfilename)
        Dim IndexMain As Integer
        Dim ByteArray() As Byte
        Dim IByteArray() As Byte
        Dim MainByteArrayTotalSize As Integer

        Dim FeatureIndx As Integer
        Dim SubFeatureIndx As Integer

        Dim NameRefNoExt As String = System.IO.Path.GetFileNameWithoutExtension(aMapfilename)

        ' All three files share the directory and base name of aMapfilename and differ only in
        ' their fixed extensions.
        Dim headerfileSHP As String = FilePath & "\" & NameRefNoExt & ".shp"
        Dim headerfileSHX As String = FilePath & "\" & NameRefNoExt & ".shx"
        Dim headerfileDBF As String = FilePath & "\" & NameRefNoExt & ".dbf"


        ' FileMode.Create makes a new file or empties an existing one. Both geometry files are
        ' therefore emptied here, before any size is computed, and nothing reaches either stream
        ' until the final Write calls.
        Dim fstrmSHP As New System.IO.FileStream(headerfileSHP, FileMode.Create)
        Dim BinWriter As New BinaryWriter(fstrmSHP)

        Dim fstrmSHX As New System.IO.FileStream(headerfileSHX, FileMode.Create)
        Dim BinWriterIdx As New BinaryWriter(fstrmSHX)

        ' Header values are staged in these structures and then copied field by field into the
        ' byte arrays; the structures themselves are never written as a block.
        Dim MainFileHeader As gisTypes.ShapefileHeader
        Dim IndexFileHeader As gisTypes.IndexfileHeader

        ' Indexed 1 to NumFeatures like the other per-feature arrays; element 0 stays unused.
        ' Values are in 16-bit words. The offset loop below adds each value directly to reach the
        ' next record, so a value must count the whole record, including its 8-byte record header.
        ' The record headers and the .shx give the content alone, 4 words less.
        Dim ContentLength(aMapset.NumFeatures) As Integer
        Dim NumMax As Integer
        Dim IMainByteArrayTotalSize As Integer
        Dim IFileCode As Integer
        Dim IUnusedZero As Integer
        ' MainDataRecords keeps each record's offset and content length in native form for
        ' computing positions. MainDataRecordsI holds the same two values after ReverseEndian,
        ' ready to be stored as big-endian fields in both files.
        Dim MainDataRecords() As gisTypes.IndexRecord
        Dim MainDataRecordsI() As gisTypes.IndexRecord
        ' Running record offset in 16-bit words, starting just past the 100-byte header.
        Dim OffsetC As Integer
        ' Byte position inside ByteArray where the current record's point, Z or M section begins.
        Dim Offset As Integer
        ' Sizing pass: MainByteArrayTotalSize becomes the byte count of all records after the
        ' header, record headers included. ContentLength(i) becomes the whole size of record i in
        ' words. These sizes must match the layout the writing pass lays down, or records overlap
        ' or run past the array end.
        Select Case aMapset.MapFeaturesType
            Case gisTypes.ShapeType.MultiPatch
                ' MultiPatch gets a one-byte body and no ContentLength values. The writing Select
                ' has no MultiPatch case, so only the header and that single zero byte reach the
                ' .shp.
                MainByteArrayTotalSize = 1
            Case gisTypes.ShapeType.MultiPoint

                ' Each multipoint record is 48 fixed bytes: an 8-byte record header, 4 for the
                ' type, 32 for the box and 4 for the point count. Each X,Y point adds 16 bytes.
                ' Example: 3 points give 48 + 48 = 96 bytes, so ContentLength is 48 words.
                MainByteArrayTotalSize = 0
                For IndexMain = 1 To aMapset.NumFeatures
                    ' The point count here comes from featureNumberOfSubFeatures, which is also
                    ' written as the record's count, while the writing pass emits
                    ' featureNumberOfVertices points. For the multipoint types the two counts must
                    ' be equal for every feature.
                    MainByteArrayTotalSize = MainByteArrayTotalSize + 48 + aMapset.featureNumberOfSubFeatures(IndexMain) * (4 * 4)
                    ContentLength(IndexMain) = CInt((48 + aMapset.featureNumberOfSubFeatures(IndexMain) * (4 * 4)) / 2)
                Next IndexMain
            Case gisTypes.ShapeType.MultiPointM
                ' MultiPointM adds a 16-byte M range to the fixed part (64 bytes) and 8 bytes of M
                ' per point, so each point takes 24 bytes.
                MainByteArrayTotalSize = 0
                For IndexMain = 1 To aMapset.NumFeatures
                    MainByteArrayTotalSize = MainByteArrayTotalSize + 64 + aMapset.featureNumberOfSubFeatures(IndexMain) * 24
                    ContentLength(IndexMain) = CInt((64 + aMapset.featureNumberOfSubFeatures(IndexMain) * 24) / 2)
                Next IndexMain
            Case gisTypes.ShapeType.MultiPointZ
                ' MultiPointZ adds a Z range and an M range (80 fixed bytes), and each point
                ' carries X, Y, Z and M, 32 bytes.
                MainByteArrayTotalSize = 0
                For IndexMain = 1 To aMapset.NumFeatures
                    MainByteArrayTotalSize = MainByteArrayTotalSize + 80 + aMapset.featureNumberOfSubFeatures(IndexMain) * 32
                    ContentLength(IndexMain) = CInt((80 + aMapset.featureNumberOfSubFeatures(IndexMain) * 32) / 2)
                Next IndexMain
            Case gisTypes.ShapeType.NullShape
                ' NullShape leaves the body empty and every ContentLength at 0. No writing case
                ' handles it, so the .shp holds only the 100-byte header.
                MainByteArrayTotalSize = 0
            Case gisTypes.ShapeType.Point
                ' A Point record has a fixed size: 8 header bytes, 4 type bytes and 8 each for X
                ' and Y, 28 bytes or 14 words, so the total is a plain product.
                MainByteArrayTotalSize = 28 * aMapset.NumFeatures
                For IndexMain = 1 To aMapset.NumFeatures
                    ContentLength(IndexMain) = 14
                Next
            Case gisTypes.ShapeType.PointM
                ' PointM adds one 8-byte M value: 36 bytes, 18 words.
                MainByteArrayTotalSize = 36 * aMapset.NumFeatures
                For IndexMain = 1 To aMapset.NumFeatures
                    ContentLength(IndexMain) = 18
                Next
            Case gisTypes.ShapeType.PointZ
                ' PointZ adds Z and M, 8 bytes each: 44 bytes, 22 words.
                MainByteArrayTotalSize = 44 * aMapset.NumFeatures
                For IndexMain = 1 To aMapset.NumFeatures
                    ContentLength(IndexMain) = 22
                Next
            Case gisTypes.ShapeType.PolyLine, gisTypes.ShapeType.Polygon
                MainByteArrayTotalSize = 0
                For IndexMain = 1 To aMapset.NumFeatures
                    ' PolyLine and Polygon share one layout: 52 fixed bytes (8 header, 4 type, 32
                    ' box, 4 part count, 4 point count), 4 bytes per part start index and 16 per
                    ' X,Y vertex. Example: two parts of 5 and 4 vertices give 52 + 8 + 144 = 204
                    ' bytes, so ContentLength is 102 words.
                    MainByteArrayTotalSize = MainByteArrayTotalSize + 52 + aMapset.featureNumberOfSubFeatures(IndexMain) * 4 + aMapset.featureNumberOfVertices(IndexMain) * 16
                    'content length is num of 16-bit words
                    ContentLength(IndexMain) = (52)
                    ' ContentLength is rebuilt part by part from featureSubFeatureNumVertices,
                    ' while the byte total uses featureNumberOfVertices. The per-part vertex
                    ' counts must therefore add up to the feature's vertex count, or the offsets
                    ' and the array size disagree.
                    For SubFeatureIndx = 1 To aMapset.featureNumberOfSubFeatures(IndexMain)
                        ContentLength(IndexMain) = ContentLength(IndexMain) + aMapset.featureSubFeatureNumVertices(IndexMain, SubFeatureIndx) * 16 + 4
                    Next
                    ' The byte sum is made only of even terms, so halving it with CInt loses
                    ' nothing.
                    ContentLength(IndexMain) = CInt(ContentLength(IndexMain) / 2)
                Next
            Case gisTypes.ShapeType.PolyLineM, gisTypes.ShapeType.PolygonM
                MainByteArrayTotalSize = 0
                For IndexMain = 1 To aMapset.NumFeatures
                    ' The M variants add a 16-byte M range (68 fixed bytes) and 8 bytes of M per
                    ' vertex, so each vertex takes 24 bytes.
                    MainByteArrayTotalSize = MainByteArrayTotalSize + 68 + aMapset.featureNumberOfSubFeatures(IndexMain) * 4 + aMapset.featureNumberOfVertices(IndexMain) * 24
                    'content length is num of 16-bit words
                    ContentLength(IndexMain) = (68)
                    For SubFeatureIndx = 1 To aMapset.featureNumberOfSubFeatures(IndexMain)
                        ContentLength(IndexMain) = ContentLength(IndexMain) + aMapset.featureSubFeatureNumVertices(IndexMain, SubFeatureIndx) * 24 + 4
                    Next
                    ContentLength(IndexMain) = CInt(ContentLength(IndexMain) / 2)
                Next
            Case gisTypes.ShapeType.PolyLineZ, gisTypes.ShapeType.PolygonZ
                MainByteArrayTotalSize = 0
                For IndexMain = 1 To aMapset.NumFeatures
                    ' The Z variants add a Z range and an M range (84 fixed bytes), and each
                    ' vertex carries X, Y, Z and M, 32 bytes.
                    MainByteArrayTotalSize = MainByteArrayTotalSize + 84 + aMapset.featureNumberOfSubFeatures(IndexMain) * 4 + aMapset.featureNumberOfVertices(IndexMain) * 32

                    'content length is num of 16-bit words
                    ContentLength(IndexMain) = (84)
                    For SubFeatureIndx = 1 To aMapset.featureNumberOfSubFeatures(IndexMain)
                        ContentLength(IndexMain) = ContentLength(IndexMain) + aMapset.featureSubFeatureNumVertices(IndexMain, SubFeatureIndx) * 32 + 4
                    Next
                    ContentLength(IndexMain) = CInt(ContentLength(IndexMain) / 2)
                Next
        End Select


        'Initialize the file code
        IFileCode = MapFunctions.ReverseEndian(9994)
        ' Zero reversed is still zero; this value fills the five unused header Integers at bytes 4
        ' through 20.
        IUnusedZero = MapFunctions.ReverseEndian(0)

        'Initialize the main byte array
        ReDim ByteArray(MainByteArrayTotalSize + 100 - 1)


        'Set up the file header 
        MainFileHeader.FileLength = MapFunctions.ReverseEndian(CInt((100 + MainByteArrayTotalSize) / 2))
        MainFileHeader.Version = 1000
        ' The map set's feature type becomes the header shape type, and the same value chooses the
        ' record layout in the writing pass.
        MainFileHeader.ShapeType = CInt(aMapset.MapFeaturesType)
        ' The map corners become the box: the upper-left corner gives Xmin and Ymax, and the
        ' lower-right corner gives Xmax and Ymin. This relies on Y growing upward in map
        ' coordinates.
        MainFileHeader.BoundingBoxXmin = aMapset.MapUL.X
        MainFileHeader.BoundingBoxYmin = aMapset.MapLR.Y
        MainFileHeader.BoundingBoxXmax = aMapset.MapLR.X
        MainFileHeader.BoundingBoxYmax = aMapset.MapUL.Y
        ' Z and M ranges are copied for every shape type, including those whose records carry
        ' neither.
        MainFileHeader.BoundingBoxZmin = aMapset.Zmin
        MainFileHeader.BoundingBoxZmax = aMapset.Zmax
        MainFileHeader.BoundingBoxMmin = aMapset.Mmin
        MainFileHeader.BoundingBoxMmax = aMapset.Mmax

        ' Header bytes follow the table above. FileLength is a word count that includes the
        ' header; for 3 points, (100 + 84) / 2 = 92 words.
        PutVarInByteArray(IFileCode, 0, ByteArray)
        PutVarInByteArray(IUnusedZero, 4, ByteArray)
        PutVarInByteArray(IUnusedZero, 8, ByteArray)
        PutVarInByteArray(IUnusedZero, 12, ByteArray)
        PutVarInByteArray(IUnusedZero, 16, ByteArray)
        PutVarInByteArray(IUnusedZero, 20, ByteArray)
        PutVarInByteArray(MainFileHeader.FileLength, 24, ByteArray)
        ' Version and shape type are little-endian fields, so they are stored without
        ' ReverseEndian.
        PutVarInByteArray(MainFileHeader.Version, 28, ByteArray)
        PutVarInByteArray(MainFileHeader.ShapeType, 32, ByteArray)
        ' Each box value takes 8 bytes through the Double overload. Steps of 8 from byte 36 end
        ' exactly at byte 100, where records begin.
        PutVarInByteArray(MainFileHeader.BoundingBoxXmin, 36, ByteArray)
        PutVarInByteArray(MainFileHeader.BoundingBoxYmin, 44, ByteArray)
        PutVarInByteArray(MainFileHeader.BoundingBoxXmax, 52, ByteArray)
        PutVarInByteArray(MainFileHeader.BoundingBoxYmax, 60, ByteArray)
        PutVarInByteArray(MainFileHeader.BoundingBoxZmin, 68, ByteArray)
        PutVarInByteArray(MainFileHeader.BoundingBoxZmax, 76, ByteArray)
        PutVarInByteArray(MainFileHeader.BoundingBoxMmin, 84, ByteArray)
        PutVarInByteArray(MainFileHeader.BoundingBoxMmax, 92, ByteArray)

        'Initialize the index byte array
        'NumFeatures*8 is the index bytes after the 100 byte header
        IMainByteArrayTotalSize = 100 + 8 * aMapset.NumFeatures
        ' After its header, the .shx holds one 8-byte entry per feature. For 3 features that is
        ' 124 bytes, giving a FileLength of 62 words.
        ReDim IByteArray(IMainByteArrayTotalSize - 1)


        'Set up the index file header
        IndexFileHeader.FileLength = MapFunctions.ReverseEndian(CInt(IMainByteArrayTotalSize / 2))
        ' NumMax fixes the feature count for the offset loop. The record arrays get NumMax + 1
        ' slots and are used from index 1, matching ContentLength.
        NumMax = aMapset.NumFeatures
        ReDim MainDataRecords(NumMax)
        ReDim MainDataRecordsI(NumMax)
        ' The index header repeats the main header field for field, except for its own file
        ' length.
        IndexFileHeader.Version = 1000
        IndexFileHeader.ShapeType = CInt(aMapset.MapFeaturesType)
        IndexFileHeader.BoundingBoxXmin = aMapset.MapUL.X
        IndexFileHeader.BoundingBoxYmin = aMapset.MapLR.Y
        IndexFileHeader.BoundingBoxXmax = aMapset.MapLR.X
        IndexFileHeader.BoundingBoxYmax = aMapset.MapUL.Y
        IndexFileHeader.BoundingBoxZmin = aMapset.Zmin
        IndexFileHeader.BoundingBoxZmax = aMapset.Zmax
        IndexFileHeader.BoundingBoxMmin = aMapset.Mmin
        IndexFileHeader.BoundingBoxMmax = aMapset.Mmax

        ' Same byte positions as the .shp header, written into the index array.
        PutVarInByteArray(IFileCode, 0, IByteArray)
        PutVarInByteArray(IUnusedZero, 4, IByteArray)
        PutVarInByteArray(IUnusedZero, 8, IByteArray)
        PutVarInByteArray(IUnusedZero, 12, IByteArray)
        PutVarInByteArray(IUnusedZero, 16, IByteArray)
        PutVarInByteArray(IUnusedZero, 20, IByteArray)
        PutVarInByteArray(IndexFileHeader.FileLength, 24, IByteArray)
        PutVarInByteArray(IndexFileHeader.Version, 28, IByteArray)
        PutVarInByteArray(IndexFileHeader.ShapeType, 32, IByteArray)
        PutVarInByteArray(IndexFileHeader.BoundingBoxXmin, 36, IByteArray)
        PutVarInByteArray(IndexFileHeader.BoundingBoxYmin, 44, IByteArray)
        PutVarInByteArray(IndexFileHeader.BoundingBoxXmax, 52, IByteArray)
        PutVarInByteArray(IndexFileHeader.BoundingBoxYmax, 60, IByteArray)
        PutVarInByteArray(IndexFileHeader.BoundingBoxZmin, 68, IByteArray)
        PutVarInByteArray(IndexFileHeader.BoundingBoxZmax, 76, IByteArray)
        PutVarInByteArray(IndexFileHeader.BoundingBoxMmin, 84, IByteArray)
        PutVarInByteArray(IndexFileHeader.BoundingBoxMmax, 92, IByteArray)

        ' Word offset 50 is byte 100, the first byte after the header. Each record starts where
        ' the previous one ends: three Point records sit at words 50, 64 and 78, that is bytes
        ' 100, 128 and 156.
        OffsetC = 50
        For IndexMain = 1 To NumMax
            MainDataRecords(IndexMain).Offset = OffsetC
            MainDataRecordsI(IndexMain).Offset = MapFunctions.ReverseEndian(OffsetC)
            ' Entry i of the .shx sits at byte 100 + (i - 1) * 8, holding the big-endian offset
            ' followed by the big-endian content length.
            PutVarInByteArray(MainDataRecordsI(IndexMain).Offset, 100 + (IndexMain - 1) * 8, IByteArray)
            ' The content length stored in both files excludes the 8-byte record header (4 words),
            ' so a 14-word Point record is recorded as 10.
            MainDataRecords(IndexMain).ContentLength = ContentLength(IndexMain) - 4
            MainDataRecordsI(IndexMain).ContentLength = MapFunctions.ReverseEndian(MainDataRecords(IndexMain).ContentLength)
            PutVarInByteArray(MainDataRecordsI(IndexMain).ContentLength, 100 + (IndexMain - 1) * 8 + 4, IByteArray)
            ' The running offset advances by the full record size, header included. That is why
            ' ContentLength holds whole sizes and the stored value subtracts 4.
            OffsetC = OffsetC + ContentLength(IndexMain)
        Next IndexMain
        ' Writing pass: each case places record i at byte MainDataRecords(i).Offset * 2, twice its
        ' word offset. Every record starts with its number (i, 1-based, reversed) and the content
        ' length already reversed in MainDataRecordsI. The little-endian shape type follows at +8.
        Select Case MainFileHeader.ShapeType
            Case gisTypes.ShapeType.PolyLine, gisTypes.ShapeType.Polygon
                For IndexMain = 1 To aMapset.NumFeatures
                    PutVarInByteArray(MapFunctions.ReverseEndian(IndexMain), MainDataRecords(IndexMain).Offset * 2, ByteArray)
                    PutVarInByteArray(MainDataRecordsI(IndexMain).ContentLength, MainDataRecords(IndexMain).Offset * 2 + 4, ByteArray)

                    PutVarInByteArray(CInt(aMapset.MapFeaturesType), MainDataRecords(IndexMain).Offset * 2 + 8, ByteArray)
                    ' The feature box follows at +12, built from the feature's corners as the file
                    ' box is: Xmin from FeatureUL.X, Ymin from FeatureLR.Y, Xmax from FeatureLR.X
                    ' and Ymax from FeatureUL.Y.
                    PutVarInByteArray(aMapset.FeatureUL(IndexMain).X, MainDataRecords(IndexMain).Offset * 2 + 8 + 4, ByteArray)
                    PutVarInByteArray(aMapset.FeatureLR(IndexMain).Y, MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 8, ByteArray)
                    PutVarInByteArray(aMapset.FeatureLR(IndexMain).X, MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 16, ByteArray)
                    PutVarInByteArray(aMapset.FeatureUL(IndexMain).Y, MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 24, ByteArray)
                    ' The part count at +44 and the point count at +48 fill the two 4-byte slots
                    ' the sizing pass reserved.
                    PutVarInByteArray(aMapset.featureNumberOfSubFeatures(IndexMain), MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 32, ByteArray)
                    PutVarInByteArray(aMapset.featureNumberOfVertices(IndexMain), MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 36, ByteArray)
                    For SubFeatureIndx = 1 To aMapset.featureNumberOfSubFeatures(IndexMain)
                        ' Part start indexes follow from +52, 4 bytes each, written as stored. The
                        ' format reads them as positions in this record's point array counted from
                        ' 0, so the map set must already hold them in that form.
                        PutVarInByteArray(aMapset.featureSubFeatureIndex(IndexMain, SubFeatureIndx), MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 40 + (SubFeatureIndx - 1) * 4, ByteArray)
                    Next
                    ' Vertices begin after the 52 fixed bytes and the part indexes; in the
                    ' two-part example above that is record start + 60.
                    Offset = MainDataRecords(IndexMain).Offset * 2 + 8 + 40 + 4 + aMapset.featureNumberOfSubFeatures(IndexMain) * 4
                    ' Vertices live in one array shared by all features, and featureIndex(i) is
                    ' feature i's first vertex in it. Subtracting FeatureIndx turns a shared index
                    ' into a position within the record, 16 bytes per X,Y pair.
                    FeatureIndx = aMapset.featureIndex(IndexMain)
                    For SubFeatureIndx = aMapset.featureIndex(IndexMain) To aMapset.featureIndex(IndexMain) + aMapset.featureNumberOfVertices(IndexMain) - 1
                        ' Row 1 of FeatureVertices holds X and row 2 holds Y, each stored as 8
                        ' bytes.
                        PutVarInByteArray(aMapset.FeatureVertices(1, SubFeatureIndx), Offset + (SubFeatureIndx - FeatureIndx) * 16, ByteArray)
                        PutVarInByteArray(aMapset.FeatureVertices(2, SubFeatureIndx), Offset + (SubFeatureIndx - FeatureIndx) * 16 + 8, ByteArray)
                    Next
                Next IndexMain

            ' Same record head, parts and X,Y points as PolyLine. After the points come the
            ' feature's M range and one M value per vertex.
            Case gisTypes.ShapeType.PolyLineM, gisTypes.ShapeType.PolygonM
                For IndexMain = 1 To aMapset.NumFeatures
                    PutVarInByteArray(MapFunctions.ReverseEndian(IndexMain), MainDataRecords(IndexMain).Offset * 2, ByteArray)
                    PutVarInByteArray(MainDataRecordsI(IndexMain).ContentLength, MainDataRecords(IndexMain).Offset * 2 + 4, ByteArray)
                    PutVarInByteArray(CInt(aMapset.MapFeaturesType), MainDataRecords(IndexMain).Offset * 2 + 8, ByteArray)
                    PutVarInByteArray(aMapset.FeatureUL(IndexMain).X, MainDataRecords(IndexMain).Offset * 2 + 8 + 4, ByteArray)
                    PutVarInByteArray(aMapset.FeatureLR(IndexMain).Y, MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 8, ByteArray)
                    PutVarInByteArray(aMapset.FeatureLR(IndexMain).X, MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 16, ByteArray)
                    PutVarInByteArray(aMapset.FeatureUL(IndexMain).Y, MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 24, ByteArray)
                    PutVarInByteArray(aMapset.featureNumberOfSubFeatures(IndexMain), MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 32, ByteArray)
                    PutVarInByteArray(aMapset.featureNumberOfVertices(IndexMain), MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 36, ByteArray)
                    For SubFeatureIndx = 1 To aMapset.featureNumberOfSubFeatures(IndexMain)
                        PutVarInByteArray(aMapset.featureSubFeatureIndex(IndexMain, SubFeatureIndx), MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 40 + (SubFeatureIndx - 1) * 4, ByteArray)
                    Next
                    'beginning of vertices section
                    Offset = MainDataRecords(IndexMain).Offset * 2 + 8 + 40 + 4 + aMapset.featureNumberOfSubFeatures(IndexMain) * 4
                    FeatureIndx = aMapset.featureIndex(IndexMain)
                    For SubFeatureIndx = aMapset.featureIndex(IndexMain) To aMapset.featureIndex(IndexMain) + aMapset.featureNumberOfVertices(IndexMain) - 1
                        PutVarInByteArray(aMapset.FeatureVertices(1, SubFeatureIndx), Offset + (SubFeatureIndx - FeatureIndx) * 16, ByteArray)
                        PutVarInByteArray(aMapset.FeatureVertices(2, SubFeatureIndx), Offset + (SubFeatureIndx - FeatureIndx) * 16 + 8, ByteArray)
                    Next
                    'beginning of M values section
                    Offset = Offset + aMapset.featureNumberOfVertices(IndexMain) * 16
                    ' The M range starts at the first byte past the X,Y pairs and takes 16 bytes.
                    PutVarInByteArray(aMapset.FeatureMmin(IndexMain), Offset, ByteArray)
                    PutVarInByteArray(aMapset.FeatureMmax(IndexMain), Offset + 8, ByteArray)
                    'beginning of M values
                    Offset = Offset + 16
                    ' M values are read from M_values with the same shared vertex index as the
                    ' coordinates, 8 bytes each.
                    For SubFeatureIndx = aMapset.featureIndex(IndexMain) To aMapset.featureIndex(IndexMain) + aMapset.featureNumberOfVertices(IndexMain) - 1
                        PutVarInByteArray(aMapset.M_values(SubFeatureIndx), Offset + (SubFeatureIndx - FeatureIndx) * 8, ByteArray)
                    Next
                Next IndexMain

            ' Same head, parts and points again. Then come the Z range and Z values, then the M
            ' range and M values; each range takes 16 bytes and each value 8.
            Case gisTypes.ShapeType.PolyLineZ, gisTypes.ShapeType.PolygonZ
                For IndexMain = 1 To aMapset.NumFeatures
                    PutVarInByteArray(MapFunctions.ReverseEndian(IndexMain), MainDataRecords(IndexMain).Offset * 2, ByteArray)
                    PutVarInByteArray(MainDataRecordsI(IndexMain).ContentLength, MainDataRecords(IndexMain).Offset * 2 + 4, ByteArray)
                    PutVarInByteArray(CInt(aMapset.MapFeaturesType), MainDataRecords(IndexMain).Offset * 2 + 8, ByteArray)
                    PutVarInByteArray(aMapset.FeatureUL(IndexMain).X, MainDataRecords(IndexMain).Offset * 2 + 8 + 4, ByteArray)
                    PutVarInByteArray(aMapset.FeatureLR(IndexMain).Y, MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 8, ByteArray)
                    PutVarInByteArray(aMapset.FeatureLR(IndexMain).X, MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 16, ByteArray)
                    PutVarInByteArray(aMapset.FeatureUL(IndexMain).Y, MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 24, ByteArray)
                    PutVarInByteArray(aMapset.featureNumberOfSubFeatures(IndexMain), MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 32, ByteArray)
                    PutVarInByteArray(aMapset.featureNumberOfVertices(IndexMain), MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 36, ByteArray)
                    For SubFeatureIndx = 1 To aMapset.featureNumberOfSubFeatures(IndexMain)
                        PutVarInByteArray(aMapset.featureSubFeatureIndex(IndexMain, SubFeatureIndx), MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 40 + (SubFeatureIndx - 1) * 4, ByteArray)
                    Next
                    'beginning of vertices section
                    Offset = MainDataRecords(IndexMain).Offset * 2 + 8 + 40 + 4 + aMapset.featureNumberOfSubFeatures(IndexMain) * 4
                    FeatureIndx = aMapset.featureIndex(IndexMain)
                    For SubFeatureIndx = aMapset.featureIndex(IndexMain) To aMapset.featureIndex(IndexMain) + aMapset.featureNumberOfVertices(IndexMain) - 1
                        PutVarInByteArray(aMapset.FeatureVertices(1, SubFeatureIndx), Offset + (SubFeatureIndx - FeatureIndx) * 16, ByteArray)
                        PutVarInByteArray(aMapset.FeatureVertices(2, SubFeatureIndx), Offset + (SubFeatureIndx - FeatureIndx) * 16 + 8, ByteArray)
                    Next

                    'beginning of Z values section
                    Offset = Offset + aMapset.featureNumberOfVertices(IndexMain) * 16
                    ' The Z range sits directly after the X,Y pairs.
                    PutVarInByteArray(aMapset.FeatureZmin(IndexMain), Offset, ByteArray)
                    PutVarInByteArray(aMapset.FeatureZmax(IndexMain), Offset + 8, ByteArray)
                    'beginning of Z values
                    Offset = Offset + 16

                    ' Z values use the shared vertex index, just as the coordinates do.
                    For SubFeatureIndx = aMapset.featureIndex(IndexMain) To aMapset.featureIndex(IndexMain) + aMapset.featureNumberOfVertices(IndexMain) - 1
                        PutVarInByteArray(aMapset.Z_values(SubFeatureIndx), Offset + (SubFeatureIndx - FeatureIndx) * 8, ByteArray)
                    Next

                    'beginning of M values section
                    Offset = Offset + aMapset.featureNumberOfVertices(IndexMain) * 8
                    ' The M section starts after one 8-byte Z per vertex.
                    PutVarInByteArray(aMapset.FeatureMmin(IndexMain), Offset, ByteArray)
                    PutVarInByteArray(aMapset.FeatureMmax(IndexMain), Offset + 8, ByteArray)
                    'beginning of M values
                    Offset = Offset + 16

                    ' This last section ends exactly at the record's end, 84 + 4 per part + 32 per
                    ' vertex bytes from the record start, as sized above.
                    For SubFeatureIndx = aMapset.featureIndex(IndexMain) To aMapset.featureIndex(IndexMain) + aMapset.featureNumberOfVertices(IndexMain) - 1
                        PutVarInByteArray(aMapset.M_values(SubFeatureIndx), Offset + (SubFeatureIndx - FeatureIndx) * 8, ByteArray)
                    Next

                Next IndexMain

            ' Point records have no box or counts: X goes at +12 and Y at +20. For point types
            ' FeatureVertices is indexed by the feature number itself, one vertex per feature,
            ' without featureIndex.
            Case gisTypes.ShapeType.Point
                For IndexMain = 1 To aMapset.NumFeatures
                    PutVarInByteArray(MapFunctions.ReverseEndian(IndexMain), _
                                      MainDataRecords(IndexMain).Offset * 2, _
                                      ByteArray)
                    PutVarInByteArray(MainDataRecordsI(IndexMain).ContentLength, _
                                      MainDataRecords(IndexMain).Offset * 2 + 4, _
                                      ByteArray)
                    PutVarInByteArray(CInt(aMapset.MapFeaturesType), _
                                      MainDataRecords(IndexMain).Offset * 2 + 8, _
                                      ByteArray)
                    PutVarInByteArray(aMapset.FeatureVertices(1, IndexMain), _
                                      MainDataRecords(IndexMain).Offset * 2 + 4 + 8, _
                                      ByteArray)
                    PutVarInByteArray(aMapset.FeatureVertices(2, IndexMain), _
                                      MainDataRecords(IndexMain).Offset * 2 + 4 + 4 * 2 + 8, _
                                      ByteArray)
                Next IndexMain
            ' PointM adds M at +28, read from M_values by feature number, ending at the 36 bytes
            ' sized above.
            Case gisTypes.ShapeType.PointM
                For IndexMain = 1 To aMapset.NumFeatures
                    PutVarInByteArray(MapFunctions.ReverseEndian(IndexMain), _
                                      MainDataRecords(IndexMain).Offset * 2, _
                                      ByteArray)
                    PutVarInByteArray(MainDataRecordsI(IndexMain).ContentLength, _
                                      MainDataRecords(IndexMain).Offset * 2 + 4, _
                                      ByteArray)
                    PutVarInByteArray(CInt(aMapset.MapFeaturesType), _
                                      MainDataRecords(IndexMain).Offset * 2 + 8, _
                                      ByteArray)
                    PutVarInByteArray(aMapset.FeatureVertices(1, IndexMain), _
                                      MainDataRecords(IndexMain).Offset * 2 + 4 + 8, _
                                      ByteArray)
                    PutVarInByteArray(aMapset.FeatureVertices(2, IndexMain), _
                                      MainDataRecords(IndexMain).Offset * 2 + 4 + 4 * 2 + 8, _
                                      ByteArray)
                    PutVarInByteArray(aMapset.M_values(IndexMain), _
                                      MainDataRecords(IndexMain).Offset * 2 + 20 + 8, _
                                      ByteArray)
                Next IndexMain

            ' PointZ puts Z at +28 and M at +36, both read by feature number, ending at +44 as
            ' sized above.
            Case gisTypes.ShapeType.PointZ
                For IndexMain = 1 To aMapset.NumFeatures
                    PutVarInByteArray(MapFunctions.ReverseEndian(IndexMain), MainDataRecords(IndexMain).Offset * 2, ByteArray)
                    PutVarInByteArray(MainDataRecordsI(IndexMain).ContentLength, MainDataRecords(IndexMain).Offset * 2 + 4, ByteArray)
                    PutVarInByteArray(CInt(aMapset.MapFeaturesType), MainDataRecords(IndexMain).Offset * 2 + 8, ByteArray)
                    PutVarInByteArray(aMapset.FeatureVertices(1, IndexMain), MainDataRecords(IndexMain).Offset * 2 + 4 + 8, ByteArray)
                    PutVarInByteArray(aMapset.FeatureVertices(2, IndexMain), MainDataRecords(IndexMain).Offset * 2 + 4 + 4 * 2 + 8, ByteArray)
                    PutVarInByteArray(aMapset.Z_values(IndexMain), MainDataRecords(IndexMain).Offset * 2 + 4 * 5 + 8, ByteArray)
                    PutVarInByteArray(aMapset.M_values(IndexMain), MainDataRecords(IndexMain).Offset * 2 + 4 * 7 + 8, ByteArray)
                Next IndexMain
            ' A multipoint record has a box but no parts: the point count sits at +44 and the
            ' points start at +48.
            Case gisTypes.ShapeType.MultiPoint

                For IndexMain = 1 To aMapset.NumFeatures

                    PutVarInByteArray(MapFunctions.ReverseEndian(IndexMain), MainDataRecords(IndexMain).Offset * 2, ByteArray)
                    PutVarInByteArray(MainDataRecordsI(IndexMain).ContentLength, MainDataRecords(IndexMain).Offset * 2 + 4, ByteArray)

                    PutVarInByteArray(CInt(aMapset.MapFeaturesType), MainDataRecords(IndexMain).Offset * 2 + 8, ByteArray)
                    PutVarInByteArray(aMapset.FeatureUL(IndexMain).X, MainDataRecords(IndexMain).Offset * 2 + 8 + 4, ByteArray)
                    PutVarInByteArray(aMapset.FeatureLR(IndexMain).Y, MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 8, ByteArray)
                    PutVarInByteArray(aMapset.FeatureLR(IndexMain).X, MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 16, ByteArray)
                    PutVarInByteArray(aMapset.FeatureUL(IndexMain).Y, MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 24, ByteArray)
                    ' The count written is featureNumberOfSubFeatures, the same value the sizing
                    ' pass used for this type.
                    PutVarInByteArray(aMapset.featureNumberOfSubFeatures(IndexMain), MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 32, ByteArray)

                    'beginning of vertices section
                    Offset = MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 32 + 4
                    FeatureIndx = aMapset.featureIndex(IndexMain)
                    ' Points are copied from the shared vertex array: featureNumberOfVertices of
                    ' them, starting at featureIndex(i).
                    For SubFeatureIndx = aMapset.featureIndex(IndexMain) To aMapset.featureIndex(IndexMain) + aMapset.featureNumberOfVertices(IndexMain) - 1
                        PutVarInByteArray(aMapset.FeatureVertices(1, SubFeatureIndx), Offset + (SubFeatureIndx - FeatureIndx) * 16, ByteArray)
                        PutVarInByteArray(aMapset.FeatureVertices(2, SubFeatureIndx), Offset + (SubFeatureIndx - FeatureIndx) * 16 + 8, ByteArray)
                    Next

                Next IndexMain

            ' MultiPointM follows the X,Y points with the M range and one M value per point.
            Case gisTypes.ShapeType.MultiPointM
                For IndexMain = 1 To aMapset.NumFeatures
                    PutVarInByteArray(MapFunctions.ReverseEndian(IndexMain), MainDataRecords(IndexMain).Offset * 2, ByteArray)
                    PutVarInByteArray(MainDataRecordsI(IndexMain).ContentLength, MainDataRecords(IndexMain).Offset * 2 + 4, ByteArray)

                    PutVarInByteArray(CInt(aMapset.MapFeaturesType), MainDataRecords(IndexMain).Offset * 2 + 8, ByteArray)
                    PutVarInByteArray(aMapset.FeatureUL(IndexMain).X, MainDataRecords(IndexMain).Offset * 2 + 8 + 4, ByteArray)
                    PutVarInByteArray(aMapset.FeatureLR(IndexMain).Y, MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 8, ByteArray)
                    PutVarInByteArray(aMapset.FeatureLR(IndexMain).X, MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 16, ByteArray)
                    PutVarInByteArray(aMapset.FeatureUL(IndexMain).Y, MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 24, ByteArray)
                    PutVarInByteArray(aMapset.featureNumberOfSubFeatures(IndexMain), MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 32, ByteArray)

                    'beginning of vertices section
                    Offset = MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 32 + 4
                    FeatureIndx = aMapset.featureIndex(IndexMain)
                    For SubFeatureIndx = aMapset.featureIndex(IndexMain) To aMapset.featureIndex(IndexMain) + aMapset.featureNumberOfVertices(IndexMain) - 1
                        PutVarInByteArray(aMapset.FeatureVertices(1, SubFeatureIndx), Offset + (SubFeatureIndx - FeatureIndx) * 16, ByteArray)
                        PutVarInByteArray(aMapset.FeatureVertices(2, SubFeatureIndx), Offset + (SubFeatureIndx - FeatureIndx) * 16 + 8, ByteArray)
                    Next
                    'beginning of M values section
                    Offset = Offset + aMapset.featureNumberOfVertices(IndexMain) * 16
                    PutVarInByteArray(aMapset.FeatureMmin(IndexMain), Offset, ByteArray)
                    PutVarInByteArray(aMapset.FeatureMmax(IndexMain), Offset + 8, ByteArray)
                    'beginning of M values
                    Offset = Offset + 16

                    ' M values use the shared vertex index and end the record at 64 + 24 bytes per
                    ' point.
                    For SubFeatureIndx = aMapset.featureIndex(IndexMain) To aMapset.featureIndex(IndexMain) + aMapset.featureNumberOfVertices(IndexMain) - 1
                        PutVarInByteArray(aMapset.M_values(SubFeatureIndx), Offset + (SubFeatureIndx - FeatureIndx) * 8, ByteArray)
                    Next
                Next IndexMain
            ' MultiPointZ follows the points with the Z range and Z values, then the M range and M
            ' values, 80 + 32 bytes per point in all.
            Case gisTypes.ShapeType.MultiPointZ
                For IndexMain = 1 To aMapset.NumFeatures
                    PutVarInByteArray(MapFunctions.ReverseEndian(IndexMain), MainDataRecords(IndexMain).Offset * 2, ByteArray)
                    PutVarInByteArray(MainDataRecordsI(IndexMain).ContentLength, MainDataRecords(IndexMain).Offset * 2 + 4, ByteArray)

                    PutVarInByteArray(CInt(aMapset.MapFeaturesType), MainDataRecords(IndexMain).Offset * 2 + 8, ByteArray)
                    PutVarInByteArray(aMapset.FeatureUL(IndexMain).X, MainDataRecords(IndexMain).Offset * 2 + 8 + 4, ByteArray)
                    PutVarInByteArray(aMapset.FeatureLR(IndexMain).Y, MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 8, ByteArray)
                    PutVarInByteArray(aMapset.FeatureLR(IndexMain).X, MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 16, ByteArray)
                    PutVarInByteArray(aMapset.FeatureUL(IndexMain).Y, MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 24, ByteArray)
                    PutVarInByteArray(aMapset.featureNumberOfSubFeatures(IndexMain), MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 32, ByteArray)

                    'beginning of vertices section
                    Offset = MainDataRecords(IndexMain).Offset * 2 + 8 + 4 + 32 + 4
                    FeatureIndx = aMapset.featureIndex(IndexMain)
                    For SubFeatureIndx = aMapset.featureIndex(IndexMain) To aMapset.featureIndex(IndexMain) + aMapset.featureNumberOfVertices(IndexMain) - 1
                        PutVarInByteArray(aMapset.FeatureVertices(1, SubFeatureIndx), Offset + (SubFeatureIndx - FeatureIndx) * 16, ByteArray)
                        PutVarInByteArray(aMapset.FeatureVertices(2, SubFeatureIndx), Offset + (SubFeatureIndx - FeatureIndx) * 16 + 8, ByteArray)
                    Next
                    'beginning of Z values section
                    Offset = Offset + aMapset.featureNumberOfVertices(IndexMain) * 16
                    PutVarInByteArray(aMapset.FeatureZmin(IndexMain), Offset, ByteArray)
                    PutVarInByteArray(aMapset.FeatureZmax(IndexMain), Offset + 8, ByteArray)
                    'beginning of Z values
                    Offset = Offset + 16
                    For SubFeatureIndx = aMapset.featureIndex(IndexMain) To aMapset.featureIndex(IndexMain) + aMapset.featureNumberOfVertices(IndexMain) - 1
                        PutVarInByteArray(aMapset.Z_values(SubFeatureIndx), Offset + (SubFeatureIndx - FeatureIndx) * 8, ByteArray)
                    Next
                    'beginning of M values section
                    Offset = Offset + aMapset.featureNumberOfVertices(IndexMain) * 8
                    ' The M section starts after one 8-byte Z value per point.
                    PutVarInByteArray(aMapset.FeatureMmin(IndexMain), Offset, ByteArray)
                    PutVarInByteArray(aMapset.FeatureMmax(IndexMain), Offset + 8, ByteArray)
                    'beginning of M values
                    Offset = Offset + 16
                    For SubFeatureIndx = aMapset.featureIndex(IndexMain) To aMapset.featureIndex(IndexMain) + aMapset.featureNumberOfVertices(IndexMain) - 1
                        PutVarInByteArray(aMapset.M_values(SubFeatureIndx), Offset + (SubFeatureIndx - FeatureIndx) * 8, ByteArray)
                    Next
                Next IndexMain


        End Select

        ' Each array is written whole in one call. Its length comes from the sizing pass, so any
        ' byte no case filled is written as zero.
        BinWriter.Write(ByteArray)
        BinWriterIdx.Write(IByteArray)
        ' Closing a BinaryWriter also closes its FileStream, so both geometry files are complete
        ' before WriteDataTableToDBF writes aMapset.MapDataTable to the .dbf path.
        BinWriter.Close()
        BinWriterIdx.Close()

        'now write out the DBF 
        WriteDataTableToDBF(aMapset.MapDataTable, headerfileDBF)

    End Sub


#End Region

End Class
