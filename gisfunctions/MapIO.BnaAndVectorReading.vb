' Loads vector map files into a gisTypes.VectorMapSet, filling parallel 1-based arrays of feature
' names, first-vertex offsets and vertex counts, a shared coordinate table FeatureVertices(1 = X,
' 2 = Y, vertex), and per-feature and whole-map bounding boxes. ReadVectorFile and
' ReadVectorFileForDisplay pick a reader from the file extension: BNA text goes to ReadBNA,
' directly or through ReadBNAandSplitHoles, and shapefiles go to ReadShapefile, directly or
' through ReadShapefileAndCombineHoles. The two wrapper subs read into a fresh mapset, then
' replace the caller's mapset with the result of a Topology reformatting call. ReadBNA loads the
' whole file into memory and indexes its header lines, while ReadBNA2 streams the file twice,
' first counting features and vertices to size the arrays, then filling them. Both BNA readers
' finish by giving every feature one sub-feature and zeroed Z and M ranges, and by building a data
' table from the two name columns.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports System.Management
Imports System.Security.Principal
Imports System.Math
Imports System.Object

Partial Public Class MapIO
    '==============================================================================================
#Region "Vector Read"
    ''' <summary>
    ''' Reads into a separate mapset first, so the caller's aMapset is replaced through ByRef only
    ''' after both the read and the Topology.FormatSHPmapsetHolesIntoMainPoly call have returned; an
    ''' exception leaves it as passed in.
    ''' </summary>
    Public Shared Sub ReadShapefileAndCombineHoles(ByRef aMapset As gisTypes.VectorMapSet, ByVal aMapfilename As String)
        Dim testMapset As New gisTypes.VectorMapSet
        MapIO.ReadShapefile(testMapset, aMapfilename)
        aMapset = Topology.FormatSHPmapsetHolesIntoMainPoly(testMapset)
    End Sub
    ''' <summary>
    ''' Same pattern as ReadShapefileAndCombineHoles, with ReadBNA as the reader and
    ''' Topology.FormatBNAmapsetHolesIntoMultipart producing the mapset handed back.
    ''' </summary>
    Public Shared Sub ReadBNAandSplitHoles(ByRef aMapset As gisTypes.VectorMapSet, ByVal aMapfilename As String)
        Dim testMapset As New gisTypes.VectorMapSet
        MapIO.ReadBNA(testMapset, aMapfilename)
        aMapset = Topology.FormatBNAmapsetHolesIntoMultipart(testMapset)
    End Sub
    ''' <summary>
    ''' Parses BNA text in which header lines contain a double quote and carry a primary name, a
    ''' secondary name and a vertex count, with coordinate lines following each header. The type of
    ''' the whole mapset is chosen once from the count on the first line. It returns True whenever
    ''' it finishes; CInt and CDbl throw on non-numeric fields.
    ''' </summary>
    Public Shared Function ReadBNA(ByRef aMapset As gisTypes.VectorMapSet, ByVal aMapfilename As String) As Boolean
        Dim rwIndex, iRow, jRow, kRow, rw1, rw2 As Integer
        Dim numRows, rowIndex As Integer
        ' Every line is split on the first character of the string returned here, so the file must
        ' use that same character between fields.
        Dim sep As String = ProgrammingUtilities.GetRegionListSeparator()
        Dim CornerUL, CornerLR, testCornerUL, testCornerLR As gisTypes.MapPoint
        testCornerUL.X = System.Double.MaxValue
        testCornerUL.Y = System.Double.MinValue
        testCornerLR.X = System.Double.MinValue
        testCornerLR.Y = System.Double.MaxValue
        Dim x, y As Single
        aMapset.MapFileName = aMapfilename
        ' FileNameRef is the last backslash-separated segment with its final four characters
        ' dropped, so maps\roads.bna gives roads; a name shorter than four characters makes Left$
        ' throw.
        Dim txtArray() As String = aMapset.MapFileName.Split("\")
        Dim mapname As String
        mapname = txtArray(txtArray.GetLength(0) - 1)
        aMapset.FileNameRef = Microsoft.VisualBasic.Left$(mapname, Len(mapname) - 4)

        Dim fs As FileStream
        fs = New FileStream(aMapfilename, FileMode.Open, FileAccess.Read)
        Dim sr As New StreamReader(fs)
        Dim BNAstring As String

        ' Splitting on line feed alone leaves any carriage return on the end of a line, and a
        ' trailing line feed adds a final empty element.
        Dim lines() As String = sr.ReadToEnd().Split(ControlChars.Lf)
        sr.Close()

        Dim upBound As Integer = lines.GetUpperBound(0)

        rw1 = 0
        aMapset.NumFeatures = 0
        'Count NumFeatures and Number of Features and determine if Point, PolyLine or Polygon type
        Dim RowsBeginFeatures() As Integer
        ' numCommas starts at -1 and is incremented before each test, so it always equals iRow;
        ' RowsBeginFeatures(k) holds the zero-based line index of the k-th header, and slot 0 is
        ' unused.
        Dim numCommas As Integer = (-1)
        Dim arrayVertex() As String
        arrayVertex = lines(0).Split(CChar(sep))
        ' The third field of the first line decides the type for every feature: 1 means points,
        ' above 1 polygons, below 0 polylines; 0 matches neither branch, so no features are
        ' collected.
        Dim dimension As Integer = CInt(arrayVertex(2))
        If dimension = 1 Then
            aMapset.MapFeaturesType = gisTypes.ShapeType.Point
            For iRow = 0 To upBound
                numCommas = numCommas + 1
                ' Any line containing a double quote counts as a header, so names must be quoted
                ' and coordinate lines must contain no quotes.
                If lines(iRow).Contains(ControlChars.Quote) Then
                    aMapset.NumFeatures += 1
                    ReDim Preserve RowsBeginFeatures(aMapset.NumFeatures)
                    RowsBeginFeatures(aMapset.NumFeatures) = numCommas
                End If
            Next
            ' A point mapset holds exactly one vertex per feature, so vertex k belongs to feature
            ' k.
            aMapset.TotalNumVertices = aMapset.NumFeatures

            ' All per-feature arrays are sized NumFeatures and used from index 1; index 0 stays
            ' empty.
            ReDim aMapset.Featurenames(2, aMapset.NumFeatures)
            ReDim aMapset.featureIndex(aMapset.NumFeatures)
            ReDim aMapset.featureNumberOfVertices(aMapset.NumFeatures)
            ReDim aMapset.FeatureLR(aMapset.NumFeatures)
            ReDim aMapset.FeatureUL(aMapset.NumFeatures)
            ReDim aMapset.FeatureVertices(2, aMapset.NumFeatures)
            aMapset.MapUL.X = System.Double.MaxValue
            aMapset.MapUL.Y = System.Double.MinValue
            aMapset.MapLR.X = System.Double.MinValue
            aMapset.MapLR.Y = System.Double.MaxValue
            Dim pointArrayVertex() As String
            For iRow = 1 To aMapset.NumFeatures
                aMapset.featureIndex(iRow) = iRow
                aMapset.featureNumberOfVertices(iRow) = 1
                Dim rownum As Integer = RowsBeginFeatures(iRow)
                arrayVertex = lines(rownum).Split(CChar(sep))
                aMapset.Featurenames(1, iRow) = arrayVertex(0).Trim().Replace(ControlChars.Quote, "")
                aMapset.Featurenames(2, iRow) = arrayVertex(1).Trim().Replace(ControlChars.Quote, "")
                ' A header with exactly five fields carries its coordinates inline in fields 3 and
                ' 4, as in "A","B",1,10.5,20.25; otherwise X and Y are read from the line after
                ' the header.
                If arrayVertex.GetUpperBound(0) = 4 Then
                    aMapset.FeatureVertices(1, iRow) = CDbl(arrayVertex(3))
                    aMapset.FeatureVertices(2, iRow) = CDbl(arrayVertex(4))
                Else
                    pointArrayVertex = lines(RowsBeginFeatures(iRow) + 1).Split(CChar(sep))
                    aMapset.FeatureVertices(1, iRow) = CDbl(pointArrayVertex(0))
                    aMapset.FeatureVertices(2, iRow) = CDbl(pointArrayVertex(1))
                End If
                ' Point MapCorners
                If aMapset.FeatureVertices(1, iRow) < aMapset.MapUL.X Then
                    aMapset.MapUL.X = aMapset.FeatureVertices(1, iRow)
                End If
                If aMapset.FeatureVertices(2, iRow) > aMapset.MapUL.Y Then
                    aMapset.MapUL.Y = aMapset.FeatureVertices(2, iRow)
                End If

                If aMapset.FeatureVertices(1, iRow) > aMapset.MapLR.X Then
                    aMapset.MapLR.X = aMapset.FeatureVertices(1, iRow)
                End If
                If aMapset.FeatureVertices(2, iRow) < aMapset.MapLR.Y Then
                    aMapset.MapLR.Y = aMapset.FeatureVertices(2, iRow)
                End If
            Next
        ElseIf dimension > 1 Or dimension < 0 Then
            If dimension > 1 Then
                aMapset.MapFeaturesType = gisTypes.ShapeType.Polygon
            Else
                aMapset.MapFeaturesType = gisTypes.ShapeType.PolyLine
            End If

            aMapset.NumFeatures = 0
            For iRow = 0 To upBound
                numCommas = numCommas + 1
                If lines(iRow).Contains(ControlChars.Quote) Then
                    aMapset.NumFeatures += 1
                    ReDim Preserve RowsBeginFeatures(aMapset.NumFeatures)
                    RowsBeginFeatures(aMapset.NumFeatures) = numCommas
                End If
            Next

            ReDim aMapset.Featurenames(2, aMapset.NumFeatures)
            ReDim aMapset.featureIndex(aMapset.NumFeatures)
            ReDim aMapset.featureNumberOfVertices(aMapset.NumFeatures)
            ReDim aMapset.FeatureLR(aMapset.NumFeatures)
            ReDim aMapset.FeatureUL(aMapset.NumFeatures)
            rwIndex = 0
            For iRow = 1 To aMapset.NumFeatures
                arrayVertex = lines(RowsBeginFeatures(iRow)).Split(CChar(sep))
                aMapset.Featurenames(1, iRow) = arrayVertex(0).Trim().Replace(ControlChars.Quote, "")
                aMapset.Featurenames(2, iRow) = arrayVertex(1).Trim().Replace(ControlChars.Quote, "")

                If dimension > 1 Then
                    ' Each feature's own header gives its vertex count, negated in a polyline
                    ' file, so a header "R","S",-3 stores 3.
                    aMapset.featureNumberOfVertices(iRow) = CInt(arrayVertex(2))
                Else
                    aMapset.featureNumberOfVertices(iRow) = (-1) * CInt(arrayVertex(2))
                End If
                ' featureIndex is the 1-based slot of the feature's first vertex in
                ' FeatureVertices: counts 4, 3 and 5 give starts 1, 5 and 8 and a total of 12.
                aMapset.featureIndex(iRow) = rwIndex + 1
                rwIndex = rwIndex + aMapset.featureNumberOfVertices(iRow)
            Next
            aMapset.TotalNumVertices = rwIndex
            ReDim aMapset.FeatureVertices(2, rwIndex)
            rowIndex = 0
            For iRow = 1 To aMapset.NumFeatures
                rw2 = RowsBeginFeatures(iRow) + 1
                rw1 = rw2 + aMapset.featureNumberOfVertices(iRow) - 1
                For jRow = rw2 To rw1
                    rowIndex = rowIndex + 1
                    arrayVertex = lines(jRow).Split(CChar(sep))
                    aMapset.FeatureVertices(1, rowIndex) = CDbl(arrayVertex(0))
                    aMapset.FeatureVertices(2, rowIndex) = CDbl(arrayVertex(1))
                Next
            Next
        End If

        ReDim aMapset.featureNumberOfSubFeatures(aMapset.NumFeatures)
        For rwIndex = 1 To aMapset.NumFeatures
            aMapset.featureNumberOfSubFeatures(rwIndex) = 1
        Next

        Dim PBI, PEI As Integer
        For rwIndex = 1 To aMapset.NumFeatures
            ' PEI is the slot of the feature's last vertex, so each box scans only its own slice;
            ' UL collects minimum X and maximum Y, and LR collects maximum X and minimum Y.
            PEI = aMapset.featureIndex(rwIndex) + aMapset.featureNumberOfVertices(rwIndex) - 1
            ' Seeding with the opposite extremes lets the first vertex replace all four values;
            ' Double.MinValue is the most negative double, so negative coordinates work. A feature
            ' with no vertices keeps these seeds.
            aMapset.FeatureUL(rwIndex).X = Double.MaxValue
            aMapset.FeatureUL(rwIndex).Y = Double.MinValue
            aMapset.FeatureLR(rwIndex).X = Double.MinValue
            aMapset.FeatureLR(rwIndex).Y = Double.MaxValue
            For jRow = aMapset.featureIndex(rwIndex) To PEI
                If aMapset.FeatureVertices(1, jRow) < aMapset.FeatureUL(rwIndex).X Then
                    aMapset.FeatureUL(rwIndex).X = aMapset.FeatureVertices(1, jRow)
                End If
                If aMapset.FeatureVertices(2, jRow) > aMapset.FeatureUL(rwIndex).Y Then
                    aMapset.FeatureUL(rwIndex).Y = aMapset.FeatureVertices(2, jRow)
                End If
                If aMapset.FeatureVertices(1, jRow) > aMapset.FeatureLR(rwIndex).X Then
                    aMapset.FeatureLR(rwIndex).X = aMapset.FeatureVertices(1, jRow)
                End If
                If aMapset.FeatureVertices(2, jRow) < aMapset.FeatureLR(rwIndex).Y Then
                    aMapset.FeatureLR(rwIndex).Y = aMapset.FeatureVertices(2, jRow)
                End If
            Next
        Next
        ' The map extent is the union of the feature boxes, so point, polygon and polyline files
        ' all share this one path.
        aMapset.MapUL.X = Double.MaxValue
        aMapset.MapUL.Y = Double.MinValue
        aMapset.MapLR.X = Double.MinValue
        aMapset.MapLR.Y = Double.MaxValue
        For rwIndex = 1 To aMapset.NumFeatures
            If aMapset.FeatureUL(rwIndex).X < aMapset.MapUL.X Then
                aMapset.MapUL.X = aMapset.FeatureUL(rwIndex).X
            End If
            If aMapset.FeatureUL(rwIndex).Y > aMapset.MapUL.Y Then
                aMapset.MapUL.Y = aMapset.FeatureUL(rwIndex).Y
            End If
            If aMapset.FeatureLR(rwIndex).X > aMapset.MapLR.X Then
                aMapset.MapLR.X = aMapset.FeatureLR(rwIndex).X
            End If
            If aMapset.FeatureLR(rwIndex).Y < aMapset.MapLR.Y Then
                aMapset.MapLR.Y = aMapset.FeatureLR(rwIndex).Y
            End If
        Next
        ReDim aMapset.FeatureMmax(aMapset.NumFeatures)
        ReDim aMapset.FeatureMmin(aMapset.NumFeatures)
        ReDim aMapset.FeatureZmax(aMapset.NumFeatures)
        ReDim aMapset.FeatureZmin(aMapset.NumFeatures)
        ReDim aMapset.featureNumberOfSubFeatures(aMapset.NumFeatures)
        ' Each feature gets one sub-feature starting at offset 0 and covering all its vertices;
        ' these arrays are sized (NumFeatures, 1) and used from index 1 in both dimensions.
        ReDim aMapset.featureSubFeatureIndex(aMapset.NumFeatures, 1)
        ReDim aMapset.featureSubFeatureNumVertices(aMapset.NumFeatures, 1)
        For rwIndex = 1 To aMapset.NumFeatures
            aMapset.FeatureMmax(rwIndex) = 0.0#
            aMapset.FeatureMmin(rwIndex) = 0.0#
            aMapset.FeatureZmax(rwIndex) = 0.0#
            aMapset.FeatureZmin(rwIndex) = 0.0#
            aMapset.featureNumberOfSubFeatures(rwIndex) = 1
            aMapset.featureSubFeatureIndex(rwIndex, 1) = 0
            aMapset.featureSubFeatureNumVertices(rwIndex, 1) = aMapset.featureNumberOfVertices(rwIndex)
        Next

        ' Only indices 1 and 2 are filled, matching field 1 (primary name) and field 2 (secondary
        ' name) of Featurenames, which is indexed (field, feature).
        Dim titles(2) As String
        titles(1) = "Prim_ID"
        titles(2) = "Sec_ID"
        aMapset.MapDataTable = ReadDataTables.ReadColRowArrayToDataTable(aMapset.Featurenames, titles, False)

        Return True
    End Function

    ''' <summary>
    ''' Chooses a reader by extension, ignoring case. For a missing file or any other extension
    ''' aMapset is left as passed in, and True is returned in every case, so the result does not
    ''' report whether anything was read.
    ''' </summary>
    Public Shared Function ReadVectorFile(ByRef aMapset As gisTypes.VectorMapSet, ByVal amapfile As String) As Boolean
        If File.Exists(amapfile) = True Then
            If Path.GetExtension(amapfile).ToLower() = ".bna" Then
                ReadBNA(aMapset, amapfile)
            ElseIf Path.GetExtension(amapfile).ToLower() = ".shp" Then
                ReadShapefileAndCombineHoles(aMapset, amapfile)
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Counterpart of ReadVectorFile with the post-processing swapped: BNA files go through
    ''' ReadBNAandSplitHoles, and shapefiles go straight to ReadShapefile without the hole-combining
    ''' step.
    ''' </summary>
    Public Shared Function ReadVectorFileForDisplay(ByRef aMapset As gisTypes.VectorMapSet, ByVal amapfile As String) As Boolean
        If File.Exists(amapfile) = True Then
            If Path.GetExtension(amapfile).ToLower() = ".bna" Then
                ReadBNAandSplitHoles(aMapset, amapfile)
            ElseIf Path.GetExtension(amapfile).ToLower() = ".shp" Then
                ReadShapefile(aMapset, amapfile)
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Streaming BNA reader: a first pass counts headers and vertex lines to size the arrays, and a
    ''' second pass reads each feature in order. The type is set per header rather than from the
    ''' first line, and the map extent is tracked vertex by vertex in testCornerUL and testCornerLR.
    ''' </summary>
    Public Shared Sub ReadBNA2(ByRef aMapset As gisTypes.VectorMapSet, ByVal aMapfilename As String)

        Dim PrimaryID, SecondaryID As String
        Dim NumVertices, TotalNumVertices, rwIndex, iRow, jRow, kRow, dimension As Integer
        Dim numRows, rowIndex, RowsBeginFeatures As Integer
        Dim sep As String = ProgrammingUtilities.GetRegionListSeparator()
        Dim CornerUL, CornerLR, testCornerUL, testCornerLR As gisTypes.MapPoint
        testCornerUL.X = System.Double.MaxValue
        testCornerUL.Y = System.Double.MinValue
        testCornerLR.X = System.Double.MinValue
        testCornerLR.Y = System.Double.MaxValue
        ' BNArowIndex is the 1-based slot in FeatureVertices where the next feature's first vertex
        ' is stored.
        Dim BNArowIndex As Integer = 1
        Dim x, y As Single
        aMapset.MapFileName = aMapfilename
        Dim txtArray() As String = aMapset.MapFileName.Split("\")
        Dim mapname As String
        mapname = txtArray(txtArray.GetLength(0) - 1)
        aMapset.FileNameRef = Microsoft.VisualBasic.Left$(mapname, Len(mapname) - 4)
        Dim arrayVertex() As String
        Dim Pi_Lng, Pi_Lat As Double
        Dim BNAstring As String


        Dim fs As FileStream
        fs = New FileStream(aMapfilename, FileMode.Open, FileAccess.Read)
        Dim sr As New StreamReader(fs)
        ' The Finally closes the reader, and with it the file stream, even when a field fails to
        ' convert.
        Try
        TotalNumVertices = 0
        aMapset.NumFeatures = 0

        'Count NumFeatures and Number of Features and determine if Point, PolyLine or Polygon type
        While sr.EndOfStream = False
            BNAstring = sr.ReadLine()
            ' A header is a line whose first character is a double quote; every other line,
            ' including a blank one, is counted as one vertex.
            If Left(BNAstring, 1) = ControlChars.Quote Then
                aMapset.NumFeatures += 1
                arrayVertex = BNAstring.Split(CChar(sep))
                dimension = CInt(arrayVertex(2))
                ' A one-vertex header with more than four fields holds its coordinates inline and
                ' adds a vertex itself; a one-vertex header without them relies on its following
                ' line, which the Else branch counts.
                If dimension = 1 And arrayVertex.GetUpperBound(0) > 3 Then
                    TotalNumVertices += 1
                End If
            Else
                TotalNumVertices += 1
            End If
        End While

        aMapset.TotalNumVertices = TotalNumVertices

        ReDim aMapset.Featurenames(2, aMapset.NumFeatures)
        ReDim aMapset.featureIndex(aMapset.NumFeatures)
        ReDim aMapset.FeatureVertices(2, TotalNumVertices)
        ReDim aMapset.featureNumberOfVertices(aMapset.NumFeatures)
        ReDim aMapset.FeatureLR(aMapset.NumFeatures)
        ReDim aMapset.FeatureUL(aMapset.NumFeatures)
        ReDim aMapset.featureNumberOfSubFeatures(aMapset.NumFeatures)
        For rwIndex = 1 To aMapset.NumFeatures
            aMapset.featureNumberOfSubFeatures(rwIndex) = 1
        Next
        ' Moves the underlying FileStream back to its start before the second pass reads through
        ' the same StreamReader; this pass treats the first line it reads as a header.
        fs.Seek(0, SeekOrigin.Begin)
        For rwIndex = 1 To aMapset.NumFeatures

            ' Per-feature box seeds, reset for every feature so each box covers only its own
            ' vertices.
            CornerUL.X = System.Double.MaxValue
            CornerUL.Y = System.Double.MinValue
            CornerLR.X = System.Double.MinValue
            CornerLR.Y = System.Double.MaxValue

            BNAstring = sr.ReadLine()
            arrayVertex = BNAstring.Split(CChar(sep))
            PrimaryID = Trim(arrayVertex(0))
            SecondaryID = Trim(arrayVertex(1))
            PrimaryID = PrimaryID.Replace(ControlChars.Quote, "")
            SecondaryID = SecondaryID.Replace(ControlChars.Quote, "")
            ' The signed count picks the branch: positive for points or polygons, negative for
            ' polylines. Abs keeps the stored count non-negative.
            NumVertices = CInt(arrayVertex(2))
            aMapset.Featurenames(1, rwIndex) = PrimaryID
            aMapset.Featurenames(2, rwIndex) = SecondaryID
            aMapset.featureIndex(rwIndex) = BNArowIndex
            aMapset.featureNumberOfVertices(rwIndex) = Abs(NumVertices)

            ' MapFeaturesType is overwritten for each feature, so a mixed file ends up typed by
            ' its last feature with a non-zero count.
            If NumVertices > 0 Then
                If NumVertices = 1 Then
                    aMapset.MapFeaturesType = gisTypes.ShapeType.Point
                Else
                    aMapset.MapFeaturesType = gisTypes.ShapeType.Polygon
                End If

                For iRow = BNArowIndex To (BNArowIndex + NumVertices - 1)

                    ' Inline coordinates apply only to a one-vertex header with more than four
                    ' fields; the loop then runs once and reads no further line.
                    If NumVertices = 1 And arrayVertex.GetUpperBound(0) > 3 Then
                        Pi_Lng = CDbl(arrayVertex(3))
                        Pi_Lat = CDbl(arrayVertex(4))
                    Else
                        BNAstring = sr.ReadLine()
                        arrayVertex = BNAstring.Split(CChar(sep))
                        Pi_Lng = CDbl(arrayVertex(0))
                        Pi_Lat = CDbl(arrayVertex(1))
                    End If

                    aMapset.FeatureVertices(1, iRow) = Pi_Lng
                    aMapset.FeatureVertices(2, iRow) = Pi_Lat

                    If aMapset.FeatureVertices(1, iRow) < CornerUL.X Then
                        CornerUL.X = aMapset.FeatureVertices(1, iRow)
                    End If
                    If aMapset.FeatureVertices(2, iRow) > CornerUL.Y Then
                        CornerUL.Y = aMapset.FeatureVertices(2, iRow)
                    End If

                    If aMapset.FeatureVertices(1, iRow) > CornerLR.X Then
                        CornerLR.X = aMapset.FeatureVertices(1, iRow)
                    End If
                    If aMapset.FeatureVertices(2, iRow) < CornerLR.Y Then
                        CornerLR.Y = aMapset.FeatureVertices(2, iRow)
                    End If

                    ' testCornerUL and testCornerLR accumulate the whole-map extent across all
                    ' features as each vertex is stored.
                    If aMapset.FeatureVertices(1, iRow) < testCornerUL.X Then
                        testCornerUL.X = aMapset.FeatureVertices(1, iRow)
                    End If
                    If aMapset.FeatureVertices(2, iRow) > testCornerUL.Y Then
                        testCornerUL.Y = aMapset.FeatureVertices(2, iRow)
                    End If

                    If aMapset.FeatureVertices(1, iRow) > testCornerLR.X Then
                        testCornerLR.X = aMapset.FeatureVertices(1, iRow)
                    End If
                    If aMapset.FeatureVertices(2, iRow) < testCornerLR.Y Then
                        testCornerLR.Y = aMapset.FeatureVertices(2, iRow)
                    End If
                Next
                aMapset.FeatureUL(rwIndex).X = CornerUL.X
                aMapset.FeatureUL(rwIndex).Y = CornerUL.Y
                aMapset.FeatureLR(rwIndex).X = CornerLR.X
                aMapset.FeatureLR(rwIndex).Y = CornerLR.Y
            ElseIf NumVertices < 0 Then
                aMapset.MapFeaturesType = gisTypes.ShapeType.PolyLine
                ' The count is negative here, so the end slot negates it: a count of -3 starting
                ' at slot 8 fills slots 8 to 10.
                For iRow = BNArowIndex To (BNArowIndex + NumVertices * -1 - 1)
                    BNAstring = sr.ReadLine()
                    arrayVertex = BNAstring.Split(CChar(sep))
                    Pi_Lng = CDbl(arrayVertex(0))
                    Pi_Lat = CDbl(arrayVertex(1))
                    aMapset.FeatureVertices(1, iRow) = Pi_Lng
                    aMapset.FeatureVertices(2, iRow) = Pi_Lat
                    If aMapset.FeatureVertices(1, iRow) < CornerUL.X Then
                        CornerUL.X = aMapset.FeatureVertices(1, iRow)
                    End If
                    If aMapset.FeatureVertices(2, iRow) > CornerUL.Y Then
                        CornerUL.Y = aMapset.FeatureVertices(2, iRow)
                    End If
                    If aMapset.FeatureVertices(1, iRow) > CornerLR.X Then
                        CornerLR.X = aMapset.FeatureVertices(1, iRow)
                    End If
                    If aMapset.FeatureVertices(2, iRow) < CornerLR.Y Then
                        CornerLR.Y = aMapset.FeatureVertices(2, iRow)
                    End If

                    If aMapset.FeatureVertices(1, iRow) < testCornerUL.X Then
                        testCornerUL.X = aMapset.FeatureVertices(1, iRow)
                    End If
                    If aMapset.FeatureVertices(2, iRow) > testCornerUL.Y Then
                        testCornerUL.Y = aMapset.FeatureVertices(2, iRow)
                    End If
                    If aMapset.FeatureVertices(1, iRow) > testCornerLR.X Then
                        testCornerLR.X = aMapset.FeatureVertices(1, iRow)
                    End If
                    If aMapset.FeatureVertices(2, iRow) < testCornerLR.Y Then
                        testCornerLR.Y = aMapset.FeatureVertices(2, iRow)
                    End If
                Next

                aMapset.FeatureUL(rwIndex).X = CornerUL.X
                aMapset.FeatureUL(rwIndex).Y = CornerUL.Y
                aMapset.FeatureLR(rwIndex).X = CornerLR.X
                aMapset.FeatureLR(rwIndex).Y = CornerLR.Y
            End If
            ' Advancing by the absolute count keeps slots contiguous: counts 1, -3 and 4 place
            ' features at slots 1, 2 and 5. A zero-count header takes no slot, reads no lines and
            ' leaves its box unassigned.
            BNArowIndex = BNArowIndex + Abs(NumVertices)
        Next

        ' Same single-sub-feature layout and zeroed Z and M ranges as in ReadBNA.
        ReDim aMapset.FeatureMmax(aMapset.NumFeatures)
        ReDim aMapset.FeatureMmin(aMapset.NumFeatures)
        ReDim aMapset.FeatureZmax(aMapset.NumFeatures)
        ReDim aMapset.FeatureZmin(aMapset.NumFeatures)
        ReDim aMapset.featureNumberOfSubFeatures(aMapset.NumFeatures)
        ReDim aMapset.featureSubFeatureIndex(aMapset.NumFeatures, 1)
        ReDim aMapset.featureSubFeatureNumVertices(aMapset.NumFeatures, 1)
        For rwIndex = 1 To aMapset.NumFeatures
            aMapset.FeatureMmax(rwIndex) = 0.0#
            aMapset.FeatureMmin(rwIndex) = 0.0#
            aMapset.FeatureZmax(rwIndex) = 0.0#
            aMapset.FeatureZmin(rwIndex) = 0.0#
            aMapset.featureNumberOfSubFeatures(rwIndex) = 1
            aMapset.featureSubFeatureIndex(rwIndex, 1) = 0
            aMapset.featureSubFeatureNumVertices(rwIndex, 1) = aMapset.featureNumberOfVertices(rwIndex)
        Next


        ' The extent comes from the running vertex extremes rather than from the feature boxes;
        ' with no vertices it keeps the seed values.
        aMapset.MapUL.X = testCornerUL.X
        aMapset.MapUL.Y = testCornerUL.Y
        aMapset.MapLR.X = testCornerLR.X
        aMapset.MapLR.Y = testCornerLR.Y
        Dim titles(2) As String
        titles(1) = "Prim_ID"
        titles(2) = "Sec_ID"
        ' Same two column titles as ReadBNA, but the names are passed to
        ' ReadRowColArrayToDataTable.
        aMapset.MapDataTable = ReadDataTables.ReadRowColArrayToDataTable(aMapset.Featurenames, titles, False)

        Finally
            sr.Close()
        End Try

    End Sub

#End Region

End Class
