' Moves vector map sets between in-memory arrays, text files and database tables. A VectorMapSet
' keeps the vertices of all its features in one shared FeatureVertices array, numbered from 1:
' featureIndex gives each feature's first slot and featureNumberOfVertices gives how many slots
' follow. Writers export a map set to BNA text or CSV. Builders turn point arrays or a selection
' table into a new map set, and CopyMapFeatureToAnotherMapSet appends one feature with its
' per-feature arrays and its attribute row. Attribute tables are read from the .dbf beside a
' shapefile or from an MDB file, and written to dBASE through OLE DB.
Partial Public Class MapIO


#Region "read ascii files"

    ''' <summary>
    ''' Reads a delimited text file of points into 1-based arrays and returns the number of lines.
    ''' Each line holds x, y and then some z values. The file is read twice: once to count lines and
    ''' to get the number of z columns from the first line alone, then again to pull the values
    ''' field by field with Input. Example: a first line with four fields gives num_zcols = 2, so
    ''' valuesarray is sized (lines, 2), with row 0 and column 0 left unused.
    ''' </summary>
    Private Function read_xy_multi_z_OLD(ByRef xyarray(,) As Double, ByRef valuesarray(,) As Double, ByVal afilename As String, ByRef num_zcols As Integer) As Integer

        ' read in ascii file containing x and y point values
        ' with arbitrary number of values as
        ' tab delimited or space delimited
        Dim fnum As Integer = FreeFile()
        Dim line_array() As String
        Dim anum As Integer
        Dim j As Integer
        Dim i As Integer = 0
        Dim delim As String = ProgrammingUtilities.GetRegionListSeparator

        num_zcols = 0

        FileOpen(fnum, afilename, OpenMode.Input)
        Dim aline As String
        ' Only the first line sets the column count; every later line is read with that same
        ' count.
        aline = LineInput(fnum)
        i = i + 1
        line_array = aline.Split(delim)
        num_zcols = line_array.Length - 2 ' this is the number of z values

        ' This counting pass only advances through the file, so i ends as the total line count,
        ' first line included.
        While Not EOF(fnum)
            LineInput(fnum)
            i = i + 1
        End While
        ReDim xyarray(i, 2)
        ReDim valuesarray(i, num_zcols)

        FileClose(fnum)

        ' Reopening rewinds to the start, so the first line is read again as data and is not
        ' skipped as a header.
        FileOpen(fnum, afilename, OpenMode.Input)

        ' Input reads fields in sequence rather than line by line, so each record takes exactly 2
        ' + num_zcols fields from the stream.
        For anum = 1 To i
            Input(fnum, xyarray(anum, 1))
            Input(fnum, xyarray(anum, 2))
            For j = 1 To num_zcols
                Input(fnum, valuesarray(anum, j))
            Next j
        Next anum
        FileClose(fnum)
        Return i
    End Function


#End Region

#Region "Write Mapset to Disk"
    ''' <summary>
    ''' Writes each feature as a BNA record: a header line with the two quoted feature names and the
    ''' vertex count, then one x, y line per vertex. The vertices are the feature's run in
    ''' FeatureVertices, starting at featureIndex. The file is created or overwritten, and closing
    ''' the writer also closes the underlying stream.
    ''' </summary>
    Public Shared Sub write_bna(ByRef aMapset As gisTypes.VectorMapSet, ByVal aMapfilename As String)
        ' write out map feature set in bna format
        Dim delim As String = ProgrammingUtilities.GetRegionListSeparator
        Dim fout As New System.IO.FileStream(aMapfilename, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Read)
        Dim sw As System.IO.StreamWriter = New System.IO.StreamWriter(fout)
        Dim astring As String

        For anum As Integer = 1 To aMapset.NumFeatures
            ' Polyline features get a leading minus sign on their count, e.g. a 5-vertex line
            ' writes -5, which sets them apart from every other feature type in the output.
            If aMapset.MapFeaturesType <> gisTypes.ShapeType.PolyLine Then
                astring = Chr(34) & aMapset.Featurenames(1, anum) & Chr(34) & delim _
                        & Chr(34) & aMapset.Featurenames(2, anum) & Chr(34) & delim _
                        & CStr(aMapset.featureNumberOfVertices(anum))
            Else
                astring = Chr(34) & aMapset.Featurenames(1, anum) & Chr(34) & delim _
                        & Chr(34) & aMapset.Featurenames(2, anum) & Chr(34) & delim _
                        & "-" & CStr(aMapset.featureNumberOfVertices(anum))
            End If
            sw.WriteLine(astring)
            ' j is an offset from the feature's first slot; e.g. featureIndex 11 with 3 vertices
            ' writes slots 11, 12 and 13.
            For j As Integer = 0 To aMapset.featureNumberOfVertices(anum) - 1
                astring = (aMapset.FeatureVertices(1, aMapset.featureIndex(anum) + j)) _
                          & delim _
                         & (aMapset.FeatureVertices(2, aMapset.featureIndex(anum) + j))
                sw.WriteLine(astring)
            Next
        Next
        sw.Close()
    End Sub

    ''' <summary>
    ''' Builds a new map set holding only the features listed in column 0 of aMapTable, taking
    ''' geometry and extents from aMapTableMapSet and names from columns 1 and 2. A first pass
    ''' counts the usable rows and their vertices so each array is sized once. A second pass copies
    ''' each feature's vertices into the next free run. A row whose feature number is 0, or whose
    ''' column 0 cannot be read as an Integer, is skipped in both passes.
    ''' </summary>
    Public Function SaveMapTabletoMapset(ByVal aMapTable As System.Data.DataTable, _
                                          ByVal aMapTableMapSet As gisTypes.VectorMapSet, _
                                          ByVal amapfilename As String) As gisTypes.VectorMapSet
        Dim aVectorMapset As New gisTypes.VectorMapSet
        Dim afeaturenumber As Integer
        Dim extend1, extend2 As gisTypes.MapPoint
        ' Extents start at opposite extremes so the first vertex seen replaces all four values.
        ' extend1 tracks the upper-left corner (smallest X, largest Y) and extend2 tracks the
        ' lower-right corner (largest X, smallest Y).
        extend1.X = Double.MaxValue : extend1.Y = Double.MinValue
        extend2.X = Double.MinValue : extend2.Y = Double.MaxValue
        aVectorMapset.TotalNumVertices = 0
        Dim acount As Integer = 0

        ' Determine the total number of features and vertices
        For i As Integer = 0 To aMapTable.Rows.Count - 1
            Try
                ' Example: rows naming features 3 and 7, with 4 and 2 vertices, give NumFeatures =
                ' 2 and TotalNumVertices = 6. A feature number that appears on two rows is
                ' counted, and later copied, once per row.
                afeaturenumber = aMapTable.Rows(i).Item(0)
                If afeaturenumber <> 0 And afeaturenumber <> 0 Then
                    aVectorMapset.TotalNumVertices += aMapTableMapSet.featureNumberOfVertices(afeaturenumber)
                    acount += 1
                Else
                    afeaturenumber = 0
                End If
            Catch ex As Exception
                afeaturenumber = 0
            End Try
        Next
        aVectorMapset.NumFeatures = acount
        ' Arrays are sized to the count, which makes indexes 1..NumFeatures and
        ' 1..TotalNumVertices valid and leaves slot 0 unused.
        ReDim aVectorMapset.featureNumberOfVertices(aVectorMapset.NumFeatures)
        ReDim aVectorMapset.FeatureVertices(2, aVectorMapset.TotalNumVertices)
        ReDim aVectorMapset.Featurenames(2, aVectorMapset.NumFeatures)
        ReDim aVectorMapset.featureIndex(aVectorMapset.NumFeatures)
        ReDim aVectorMapset.FeatureLR(aVectorMapset.NumFeatures)
        ReDim aVectorMapset.FeatureUL(aVectorMapset.NumFeatures)
        Dim acounter As Integer = 0
        ' kept is the output number of the last copied feature and acounter is the number of
        ' vertex slots used so far. Together they place each new feature right after the previous
        ' one.
        Dim kept As Integer = 0
        Dim index As Integer

        'Load the vertex coordinates of the selected feature from the original data layer
        For i As Integer = 0 To aMapTable.Rows.Count - 1
            Try
                afeaturenumber = aMapTable.Rows(i).Item(0)
                If afeaturenumber = 0 Then Continue For
                Dim k As Integer = kept + 1
                ' Continuing the example, feature 3 gets featureIndex 1 and slots 1 to 4. acounter
                ' then becomes 4, so feature 7 gets featureIndex 5 and slots 5 to 6.
                aVectorMapset.featureIndex(k) = acounter + 1
                aVectorMapset.Featurenames(1, k) = aMapTable.Rows(i).Item(1)
                aVectorMapset.Featurenames(2, k) = aMapTable.Rows(i).Item(2)
                aVectorMapset.featureNumberOfVertices(k) = aMapTableMapSet.featureNumberOfVertices(afeaturenumber)
                aVectorMapset.FeatureLR(k) = aMapTableMapSet.FeatureLR(afeaturenumber)
                aVectorMapset.FeatureUL(k) = aMapTableMapSet.FeatureUL(afeaturenumber)
                acounter += aVectorMapset.featureNumberOfVertices(k)
                kept = k
                For j As Integer = aVectorMapset.featureIndex(k) To aVectorMapset.featureIndex(k) + aVectorMapset.featureNumberOfVertices(k) - 1
                    ' index is the offset within the feature, used to read the same vertex from
                    ' the source run that begins at the source featureIndex.
                    index = j - aVectorMapset.featureIndex(k)
                    aVectorMapset.FeatureVertices(1, j) = aMapTableMapSet.FeatureVertices(1, aMapTableMapSet.featureIndex(afeaturenumber) + index)
                    aVectorMapset.FeatureVertices(2, j) = aMapTableMapSet.FeatureVertices(2, aMapTableMapSet.featureIndex(afeaturenumber) + index)
                    ' Extents are accumulated only when the selected count differs from the source
                    ' count. When the counts match, the source map extents are reused below
                    ' instead.
                    If aVectorMapset.NumFeatures <> aMapTableMapSet.NumFeatures Then
                        If aVectorMapset.FeatureVertices(1, j) < extend1.X Then extend1.X = aVectorMapset.FeatureVertices(1, j)
                        If aVectorMapset.FeatureVertices(2, j) > extend1.Y Then extend1.Y = aVectorMapset.FeatureVertices(2, j)
                        If aVectorMapset.FeatureVertices(1, j) > extend2.X Then extend2.X = aVectorMapset.FeatureVertices(1, j)
                        If aVectorMapset.FeatureVertices(2, j) < extend2.Y Then extend2.Y = aVectorMapset.FeatureVertices(2, j)
                    End If
                Next

            Catch ex As Exception

            End Try
        Next
        If aVectorMapset.NumFeatures <> aMapTableMapSet.NumFeatures Then
            aVectorMapset.MapUL.X = extend1.X
            aVectorMapset.MapUL.Y = extend1.Y
            aVectorMapset.MapLR.X = extend2.X
            aVectorMapset.MapLR.Y = extend2.Y
        Else
            aVectorMapset.MapUL = aMapTableMapSet.MapUL
            aVectorMapset.MapLR = aMapTableMapSet.MapLR
        End If

        ' FileNameRef is the file name without folder or extension, e.g. roads for a path ending
        ' in roads.shp.
        aVectorMapset.MapFileName = amapfilename
        aVectorMapset.MapFeaturesType = aMapTableMapSet.MapFeaturesType
        aVectorMapset.FileNameRef = System.IO.Path.GetFileNameWithoutExtension(amapfilename)
        Return aVectorMapset
    End Function
    ''' <summary>
    ''' Appends feature number FeatureIndex (counted from 1) of MapSetToCopyFrom to the end of
    ''' MapSetToCopyTo. Its vertices go after the existing ones, each per-feature array grows by one
    ''' slot, the map extents widen to cover it, and its attribute row is added to the destination
    ''' data table. Repeated calls build a map set one feature at a time, so every array is grown
    ''' with ReDim Preserve.
    ''' </summary>
    Public Shared Sub CopyMapFeatureToAnotherMapSet(ByVal MapSetToCopyFrom As gisTypes.VectorMapSet, _
                                                   ByRef MapSetToCopyTo As gisTypes.VectorMapSet, _
                                                   ByVal FeatureIndex As Integer)

        ' An empty destination gets sentinel extents so that the first copied vertex sets all four
        ' sides. Otherwise the current extents are only widened.
        If MapSetToCopyTo.TotalNumVertices = 0 Then
            MapSetToCopyTo.MapUL.X = Double.MaxValue
            MapSetToCopyTo.MapUL.Y = Double.MinValue
            MapSetToCopyTo.MapLR.X = Double.MinValue
            MapSetToCopyTo.MapLR.Y = Double.MaxValue
        End If

        ' copy the vertices
        Dim anum, anum2, numvertices As Integer
        Dim oldtotal As Object
        Dim xval, yval As Double
        Dim rowindex As Integer

        MapSetToCopyTo.NumFeatures += 1
        anum = MapSetToCopyTo.NumFeatures
        ReDim Preserve MapSetToCopyTo.featureNumberOfVertices(anum)
        MapSetToCopyTo.featureNumberOfVertices(anum) = MapSetToCopyFrom.featureNumberOfVertices(FeatureIndex)
        numvertices = MapSetToCopyTo.featureNumberOfVertices(anum)

        ' Example: a destination with 10 vertices that receives a 5-vertex feature sets
        ' TotalNumVertices to 15 and featureIndex to 11, so the new vertices fill slots 11 to 15.
        oldtotal = MapSetToCopyTo.TotalNumVertices
        MapSetToCopyTo.TotalNumVertices = oldtotal + numvertices
        ReDim Preserve MapSetToCopyTo.featureIndex(anum)
        MapSetToCopyTo.featureIndex(anum) = oldtotal + 1

        ' ReDim Preserve may change only the last dimension, which here is the vertex slot, so
        ' both coordinate rows keep their values as the array grows.
        ReDim Preserve MapSetToCopyTo.FeatureVertices(2, MapSetToCopyTo.TotalNumVertices + MapSetToCopyFrom.featureNumberOfVertices(FeatureIndex))
        For anum2 = 0 To MapSetToCopyTo.featureNumberOfVertices(anum) - 1
            xval = MapSetToCopyFrom.FeatureVertices(1, MapSetToCopyFrom.featureIndex(FeatureIndex) + anum2)
            yval = MapSetToCopyFrom.FeatureVertices(2, MapSetToCopyFrom.featureIndex(FeatureIndex) + anum2)
            MapSetToCopyTo.FeatureVertices(1, MapSetToCopyTo.featureIndex(anum) + anum2) = xval
            MapSetToCopyTo.FeatureVertices(2, MapSetToCopyTo.featureIndex(anum) + anum2) = yval
            ' MapUL holds the smallest X and largest Y, and MapLR holds the largest X and smallest
            ' Y.
            If yval < MapSetToCopyTo.MapLR.Y Then
                MapSetToCopyTo.MapLR.Y = yval
            End If
            If yval > MapSetToCopyTo.MapUL.Y Then
                MapSetToCopyTo.MapUL.Y = yval
            End If
            If xval > MapSetToCopyTo.MapLR.X Then
                MapSetToCopyTo.MapLR.X = xval
            End If
            If xval < MapSetToCopyTo.MapUL.X Then
                MapSetToCopyTo.MapUL.X = xval
            End If
        Next
        ' copy the attributes
        ReDim Preserve MapSetToCopyTo.Featurenames(2, anum)
        MapSetToCopyTo.Featurenames(1, anum) = MapSetToCopyFrom.Featurenames(1, FeatureIndex)
        MapSetToCopyTo.Featurenames(2, anum) = MapSetToCopyFrom.Featurenames(2, FeatureIndex)
        ' copy the extents
        ReDim Preserve MapSetToCopyTo.FeatureLR(anum)
        ReDim Preserve MapSetToCopyTo.FeatureUL(anum)
        MapSetToCopyTo.FeatureLR(anum) = MapSetToCopyFrom.FeatureLR(FeatureIndex)
        MapSetToCopyTo.FeatureUL(anum) = MapSetToCopyFrom.FeatureUL(FeatureIndex)
        ' FeatureMmax, FeatureMmin, featureNumberOfSubFeatures, FeatureZmax, FeatureZmin, M_values
        ' and Z_values are always grown to stay in step with NumFeatures. Each is filled only when
        ' the source has that array; otherwise the new slot keeps its default value.
        ReDim Preserve MapSetToCopyTo.FeatureMmax(anum)
        If Not IsNothing(MapSetToCopyFrom.FeatureMmax) Then MapSetToCopyTo.FeatureMmax(anum) = MapSetToCopyFrom.FeatureMmax(FeatureIndex)

        ReDim Preserve MapSetToCopyTo.FeatureMmin(anum)
        If Not IsNothing(MapSetToCopyFrom.FeatureMmin) Then MapSetToCopyTo.FeatureMmin(anum) = MapSetToCopyFrom.FeatureMmin(FeatureIndex)
        ' copy the subparts
        ReDim Preserve MapSetToCopyTo.featureNumberOfSubFeatures(anum)
        If Not IsNothing(MapSetToCopyFrom.featureNumberOfSubFeatures) Then MapSetToCopyTo.featureNumberOfSubFeatures(anum) = MapSetToCopyFrom.featureNumberOfSubFeatures(FeatureIndex)
        ' Rows are features and columns parts, as the readers fill them. ReDim Preserve can only
        ' grow the parts, so both arrays are rebuilt with a row for the new feature. The source
        ' arrays must not be Nothing.
        Dim nparts As Integer = MapSetToCopyFrom.featureSubFeatureIndex.GetUpperBound(1)
        ' nparts is the widest part count of either map set, so neither the existing rows nor the
        ' new row are cut off. For example, upper bounds of 3 and 5 give columns 0 to 5.
        If Not IsNothing(MapSetToCopyTo.featureSubFeatureIndex) Then nparts = Math.Max(nparts, MapSetToCopyTo.featureSubFeatureIndex.GetUpperBound(1))
        Dim subindex(anum, nparts), subnumvertices(anum, nparts) As Integer
        ' Rows 1 to anum-1 come from the destination's old arrays, and row anum comes from the
        ' source's FeatureIndex row. Columns beyond a source's own width stay 0, and a row whose
        ' source array is Nothing stays all 0.
        For f As Integer = 1 To anum
            Dim fromindex(,) As Integer = If(f < anum, MapSetToCopyTo.featureSubFeatureIndex, MapSetToCopyFrom.featureSubFeatureIndex)
            Dim fromnumvertices(,) As Integer = If(f < anum, MapSetToCopyTo.featureSubFeatureNumVertices, MapSetToCopyFrom.featureSubFeatureNumVertices)
            If IsNothing(fromindex) Then Continue For
            For k As Integer = 0 To fromindex.GetUpperBound(1)
                subindex(f, k) = fromindex(If(f < anum, f, FeatureIndex), k)
                subnumvertices(f, k) = fromnumvertices(If(f < anum, f, FeatureIndex), k)
            Next
        Next
        MapSetToCopyTo.featureSubFeatureIndex = subindex
        MapSetToCopyTo.featureSubFeatureNumVertices = subnumvertices

        ReDim Preserve MapSetToCopyTo.FeatureZmax(anum)
        If Not IsNothing(MapSetToCopyFrom.FeatureZmax) Then MapSetToCopyTo.FeatureZmax(anum) = MapSetToCopyFrom.FeatureZmax(FeatureIndex)

        ReDim Preserve MapSetToCopyTo.FeatureZmin(anum)
        If Not IsNothing(MapSetToCopyFrom.FeatureZmin) Then MapSetToCopyTo.FeatureZmin(anum) = MapSetToCopyFrom.FeatureZmin(FeatureIndex)

        ReDim Preserve MapSetToCopyTo.M_values(anum)
        If Not IsNothing(MapSetToCopyFrom.M_values) Then MapSetToCopyTo.M_values(anum) = MapSetToCopyFrom.M_values(FeatureIndex)

        ReDim Preserve MapSetToCopyTo.Z_values(anum)
        If Not IsNothing(MapSetToCopyFrom.Z_values) Then MapSetToCopyTo.Z_values(anum) = MapSetToCopyFrom.Z_values(FeatureIndex)

        ' copy the table
        Dim adatatable As System.Data.DataTable
        ' A missing destination table is created with the source's column names and types, so the
        ' positional copy below lines up column for column.
        If IsNothing(MapSetToCopyTo.MapDataTable) Then
            ' if the datatable doesn't exist then create a new one
            adatatable = New System.Data.DataTable
            ' add collumns for data table
            For i = 0 To MapSetToCopyFrom.MapDataTable.Columns.Count - 1
                adatatable.Columns.Add(MapSetToCopyFrom.MapDataTable.Columns(i).ColumnName, MapSetToCopyFrom.MapDataTable.Columns(i).DataType)
            Next

            MapSetToCopyTo.MapDataTable = adatatable
        End If
        ' add a new row to the data table
        MapSetToCopyTo.MapDataTable.Rows.Add()
        ' The source row is FeatureIndex - 1 because features are numbered from 1 and data rows
        ' from 0, so feature 1 is row 0.
        rowindex = MapSetToCopyTo.MapDataTable.Rows.Count - 1
        ' copy the row from the MapSetToCopyFrom to be copied to MapSetToCopyTo datatable
        For index As Integer = 0 To MapSetToCopyFrom.MapDataTable.Columns.Count - 1
            ' copy values over

            MapSetToCopyTo.MapDataTable.Rows(rowindex).Item(index) = MapSetToCopyFrom.MapDataTable.Rows(FeatureIndex - 1).Item(index)
        Next
        Return
    End Sub

#End Region


#Region "Save Maptable to csv file"

    ''' <summary>
    ''' Writes a CSV of the rows in aMapTable: the names from columns 1 and 2, and the vertex count
    ''' that aMapTableMapSet holds for the feature number in column 0. A row whose feature number
    ''' cannot be read or looked up is skipped without a message. True is returned once the file is
    ''' closed.
    ''' </summary>
    Public Function SaveMapTabletoCSV(ByVal aMapTable As System.Data.DataTable, _
                                          ByVal aMapTableMapSet As gisTypes.VectorMapSet, _
                                          ByVal acsvfilename As String) As Boolean
        ' this procedure saves only the 2 left most columns in the DataGrid
        ' these columns are assumed to hold an ID and a FID (see code below)
        Dim delim As String = ProgrammingUtilities.GetRegionListSeparator
        Dim fout As New System.IO.FileStream(acsvfilename, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Read)
        Dim sw As System.IO.StreamWriter = New System.IO.StreamWriter(fout)
        Dim afeaturenumber As Integer
        Dim astring As String
        ' The header uses literal commas, while data lines use the regional list separator, so the
        ' two differ wherever that separator is not a comma.
        sw.WriteLine("PrimaryID, SecondaryID, Numvertices")
        For i As Integer = 0 To aMapTable.Rows.Count - 1
            Try
                afeaturenumber = aMapTable.Rows(i).Item(0)
                astring = aMapTable.Rows(i).Item(1) & delim & _
                          aMapTable.Rows(i).Item(2) & delim & _
                          aMapTableMapSet.featureNumberOfVertices(afeaturenumber)
                sw.WriteLine(astring)
            Catch ex As Exception

            End Try
        Next
        sw.Close()
        Return True
    End Function

    ''' <summary>
    ''' Writes the whole MapDataTable of aMapSet: a header of column names, then one line per row in
    ''' column order. Fields are joined by the regional list separator plus a space and are not
    ''' quoted.
    ''' </summary>
    Public Function SaveMapTabletoCSV(ByVal aMapSet As gisTypes.VectorMapSet, _
                                      ByVal acsvfilename As String) As Boolean
        ' this procedure saves the mapdatable from the mapset using the 
        ' column names as the first line of the csv file
        Dim adelim As String = ProgrammingUtilities.GetRegionListSeparator & " "
        Dim fout As New System.IO.FileStream(acsvfilename, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Read)
        Dim sw As System.IO.StreamWriter = New System.IO.StreamWriter(fout)
        Dim numcolumns As Integer = 0
        Dim astring As String = Nothing
        'add the collumn names
        For Each amapdatacol As System.Data.DataColumn In aMapSet.MapDataTable.Columns
            numcolumns += 1
            Dim acolumnname As String
            ' A column named id, in any letter case, is written as the_ID in the header only; the
            ' data under it is unchanged.
            If amapdatacol.ColumnName.ToLower = "id" Then
                acolumnname = "the_ID"
            Else
                acolumnname = amapdatacol.ColumnName
            End If
            ' The first name starts the line and each later one is prefixed with the separator, so
            ' no separator leads or trails.
            If numcolumns = 1 Then
                astring = acolumnname
            Else
                astring = astring & adelim & acolumnname
            End If
        Next
        Dim j As Integer
        j = 0
        sw.WriteLine(astring)
        'add the data
        For Each amapdatarow As System.Data.DataRow In aMapSet.MapDataTable.Rows
            j = 0
            For Each amapdatacol As System.Data.DataColumn In aMapSet.MapDataTable.Columns
                j += 1
                ' copy values over
                Dim acolumnvalue As String
                ' Null database values become empty fields, and every other value is written as
                ' its string form.
                If IsDBNull(amapdatarow.Item(amapdatacol)) Then
                    acolumnvalue = ""
                Else
                    acolumnvalue = amapdatarow.Item(amapdatacol)
                End If
                If j = 1 Then
                    astring = acolumnvalue
                Else
                    astring = astring & adelim & acolumnvalue
                End If
            Next
            sw.WriteLine(astring)
        Next
        sw.Close()
        Return True
    End Function


#End Region

#Region "xyarray code"


    ''' <summary>
    ''' Turns n points into a point map set in which each point is its own one-vertex feature at
    ''' slot i. xyarray is read by row from 1, with x in column 1 and y in column 2. zarray(i)
    ''' becomes the first name and the point number i becomes the second. Example: xyarray sized (3,
    ''' 2) gives three features with featureIndex 1, 2 and 3. zarray must reach index n.
    ''' </summary>
    Public Shared Sub xy_and_z_to_mapset(ByVal xyarray(,) As Double, ByVal zarray() As Double, ByRef aMapset As gisTypes.VectorMapSet)
        aMapset.MapFeaturesType = gisTypes.ShapeType.Point
        aMapset.NumFeatures = xyarray.GetUpperBound(0)
        aMapset.TotalNumVertices = xyarray.GetUpperBound(0)
        ReDim aMapset.FeatureVertices(2, aMapset.NumFeatures)
        ReDim aMapset.Featurenames(2, aMapset.NumFeatures)
        ReDim aMapset.featureNumberOfVertices(aMapset.NumFeatures)
        ReDim aMapset.featureIndex(aMapset.NumFeatures)

        For i As Integer = 1 To xyarray.GetUpperBound(0)
            aMapset.featureNumberOfVertices(i) = 1
            aMapset.FeatureVertices(1, i) = xyarray(i, 1)
            aMapset.FeatureVertices(2, i) = xyarray(i, 2)
            aMapset.featureIndex(i) = i
            aMapset.Featurenames(1, i) = zarray(i)
            aMapset.Featurenames(2, i) = i

        Next
    End Sub

    ''' <summary>
    ''' Same layout as xy_and_z_to_mapset, except that the first name comes from column 3 of
    ''' xyzarray.
    ''' </summary>
    Public Shared Sub xyz_to_mapset(ByVal xyzarray(,) As Double, ByRef aMapset As gisTypes.VectorMapSet)
        aMapset.MapFeaturesType = gisTypes.ShapeType.Point
        aMapset.NumFeatures = xyzarray.GetUpperBound(0)
        aMapset.TotalNumVertices = xyzarray.GetUpperBound(0)
        ReDim aMapset.FeatureVertices(2, aMapset.NumFeatures)
        ReDim aMapset.Featurenames(2, aMapset.NumFeatures)
        ReDim aMapset.featureNumberOfVertices(aMapset.NumFeatures)
        ReDim aMapset.featureIndex(aMapset.NumFeatures)

        For i As Integer = 1 To xyzarray.GetUpperBound(0)
            aMapset.featureNumberOfVertices(i) = 1
            aMapset.FeatureVertices(1, i) = xyzarray(i, 1)
            aMapset.FeatureVertices(2, i) = xyzarray(i, 2)
            aMapset.featureIndex(i) = i
            aMapset.Featurenames(1, i) = xyzarray(i, 3)
            aMapset.Featurenames(2, i) = i

        Next
    End Sub

    ''' <summary>
    ''' Reads a transposed array in which points are columns, with x in row 1 and y in row 2, so the
    ''' point count is the upper bound of dimension 1. Both names are set to the point number.
    ''' </summary>
    Public Shared Sub xy_to_mapset(ByVal xyarray(,) As Double, ByRef aMapset As gisTypes.VectorMapSet)
        aMapset.MapFeaturesType = gisTypes.ShapeType.Point
        aMapset.NumFeatures = xyarray.GetUpperBound(1)
        aMapset.TotalNumVertices = xyarray.GetUpperBound(1)
        ReDim aMapset.FeatureVertices(2, aMapset.NumFeatures)
        ReDim aMapset.Featurenames(2, aMapset.NumFeatures)
        ReDim aMapset.featureNumberOfVertices(aMapset.NumFeatures)
        ReDim aMapset.featureIndex(aMapset.NumFeatures)

        For i As Integer = 1 To xyarray.GetUpperBound(1)
            aMapset.featureNumberOfVertices(i) = 1
            aMapset.FeatureVertices(1, i) = xyarray(1, i)
            aMapset.FeatureVertices(2, i) = xyarray(2, i)
            aMapset.featureIndex(i) = i
            aMapset.Featurenames(1, i) = i
            aMapset.Featurenames(2, i) = i
        Next
    End Sub

#End Region
#Region "data tables"

    ''' <summary>
    ''' Loads the attribute table stored beside a shapefile, in the same folder with the same base
    ''' name and a .dbf extension; e.g. maps\roads.shp gives maps\roads.dbf. When that file does not
    ''' exist, an empty table with no columns is returned rather than Nothing.
    ''' </summary>
    Public Shared Function ReadShapefileTable(ByVal aMapfilename As String) As System.Data.DataTable
        ' this function is called to load in data from a .shp file
        ' it returns a datatable
        Dim adatatable As New System.Data.DataTable
        Dim dbffilename As String = IO.Path.GetDirectoryName(aMapfilename)
        ' A backslash is added only when there is a folder, so a bare file name yields a bare .dbf
        ' name.
        If dbffilename <> "" AndAlso dbffilename.EndsWith("\") = False Then dbffilename = dbffilename & "\"
        dbffilename = dbffilename & IO.Path.GetFileNameWithoutExtension(aMapfilename) & ".dbf"
        Dim afileexists As Boolean = IO.File.Exists(dbffilename)
        If afileexists Then
            adatatable = MapIO.ReadDataTables.ReadDBFtoDataTable(dbffilename)
        End If

        Return adatatable
    End Function

    ''' <summary>
    ''' Creates a dBASE table from adatatable and inserts each of its rows, using the Jet OLE DB
    ''' provider. Its Data Source is a folder and each table is a file in that folder, so the table
    ''' takes the file's base name. Table and column names are bracketed with any ] doubled. An
    ''' empty column set throws before the connection is opened.
    ''' </summary>
    Public Shared Function WriteDataTableToDBF2(ByVal adatatable As System.Data.DataTable, ByVal afilename As String) As Boolean
        Dim directoryname As String = IO.Path.GetDirectoryName(afilename)
        Dim fileNameWithoutExt As String = IO.Path.GetFileNameWithoutExtension(afilename)
        Dim connstring As String = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" + directoryname + "; Extended Properties=DBASE IV;"
        Dim atabledefinition As String = "Create Table [" + Replace(fileNameWithoutExt, "]", "]]") + "] ( "
        Dim astatement As String = "Insert Into [" + Replace(fileNameWithoutExt, "]", "]]") + "] Values ( "
        Dim insertcommand As String = String.Empty
        Dim createcommand As New System.Data.OleDb.OleDbCommand
        Dim adbaseconnection As New System.Data.OleDb.OleDbConnection(connstring)

        If adatatable.Columns.Count <= 0 Then
            Throw New Exception
        End If

        ' Builds the column list, using varchar(50) for any type SystemTypeToSQLtype does not map.
        ' Example: String NAME and Int32 POP in a file named roads give Create Table [roads] (
        ' [NAME] varchar(50), [POP] int ).
        For j As Integer = 0 To adatatable.Columns.Count - 1
            Dim asqltype As String = SystemTypeToSQLtype(adatatable.Columns(j).DataType)
            If IsNothing(asqltype) Then asqltype = SystemTypeToSQLtype(GetType(String))
            atabledefinition &= "[" & Replace(adatatable.Columns(j).ColumnName, "]", "]]") & "] " & asqltype & If(j = adatatable.Columns.Count - 1, " )", ", ")
        Next

        adbaseconnection.Open()
        Try
        Dim adataset As New System.Data.DataSet
        ' Fill executes the create statement on the open connection. The statement returns no
        ' rows, so adatatable keeps its contents.
        Dim adataAdapter As New System.Data.OleDb.OleDbDataAdapter(atabledefinition, adbaseconnection)
        ' fill the data adapter with empty table
        adataAdapter.Fill(adatatable)


        Dim newdatatable As New System.Data.DataTable
        Dim testtable As System.Data.DataTable
        testtable = adatatable.Copy
        For i = 0 To adatatable.Rows.Count - 1
            ' Each row becomes its own INSERT, with every value written as a quoted string and
            ' single quotes doubled, e.g. Insert Into [roads] Values ( 'it''s' , '12' ) ;
            insertcommand = astatement

            Dim adatarow As System.Data.DataRow
            adatarow = newdatatable.NewRow
            newdatatable.Rows.Add(adatarow)
            For j As Integer = 0 To adatatable.Columns.Count - 1
                If i = 0 Then
                    Dim adatacol As New System.Data.DataColumn(adatatable.Columns(j).ColumnName, adatatable.Columns(j).DataType)
                    newdatatable.Columns.Add(adatacol)
                End If
                ' populate the insert string
                If j = adatatable.Columns.Count - 1 Then
                    insertcommand = insertcommand & "'" & Replace(adatatable.Rows(i).Item(j), "'", "''") & "' ) ;"
                Else
                    insertcommand = insertcommand & "'" & Replace(adatatable.Rows(i).Item(j), "'", "''") & "' , "
                End If
            Next

            Dim amapdataadapter As New System.Data.OleDb.OleDbDataAdapter(insertcommand, adbaseconnection)
            ' The insert runs at once on the open connection through the adapter's select command.
            amapdataadapter.SelectCommand.ExecuteNonQuery()


        Next
        ' A message box reports success. The Finally block then closes the connection, and it also
        ' runs when an insert throws.
        MsgBox("Exported  Successfully to DBF File.")
        Return True ' succeeded
        Finally
            adbaseconnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Maps a .NET column type to the SQL type text used in the dBASE create statement: String to
    ''' varchar of strlength characters (50 by default), Int16 and Int32 to int, Single to real and
    ''' Double to float. Any other type returns Nothing, which the caller replaces with the string
    ''' type.
    ''' </summary>
    Public Shared Function SystemTypeToSQLtype(ByVal atype As Type, Optional ByVal strlength As Integer = 50) As String
        Dim atypedef As String = Nothing
        If atype.Equals(System.Type.GetType("System.String")) Then
            atypedef = "varchar(" & strlength & ")"
        ElseIf atype.Equals(System.Type.GetType("System.Int8")) Then
            atypedef = "int"
        ElseIf atype.Equals(System.Type.GetType("System.Int16")) Then
            atypedef = "int"
        ElseIf atype.Equals(System.Type.GetType("System.Int32")) Then
            atypedef = "int"
        ElseIf atype.Equals(System.Type.GetType("System.Single")) Then
            atypedef = "real"
        ElseIf atype.Equals(System.Type.GetType("System.Double")) Then
            atypedef = "float"
        End If

        Return atypedef

    End Function

#End Region

#Region "MDB file I/O"
    ''' <summary>
    ''' Fills adatatable with the rows of aTableName from the MDB database file afilename and names
    ''' the table after it; Fill adds rows to whatever the table already holds. The connection is
    ''' opened before the Try, so a failure to open throws straight out. After that, the Finally
    ''' block closes the connection whether the query succeeds or throws, and True is returned only
    ''' on success.
    ''' </summary>
    Public Shared Function ReadDataTableFromMDB(ByRef adatatable As System.Data.DataTable, ByVal afilename As String, ByVal aTableName As String) As Boolean

        Dim aconnection As New System.Data.OleDb.OleDbConnection
        aconnection.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & afilename
        aconnection.Open()
        Try
        Dim astring As String = "SELECT * from [" & Replace(aTableName, "]", "]]") & "]"
        Dim adataadapter As New System.Data.OleDb.OleDbDataAdapter(astring, aconnection)
        adatatable.TableName = aTableName
        adataadapter.Fill(adatatable)
        Return True
        Finally
            aconnection.Close()
        End Try
    End Function

#End Region

End Class
