Public Class VectorToRaster
    ''' <summary>
    ''' Burns polygon features into a row-major Byte grid. The grid is first filled with
    ''' missingvalue. Then, for each feature in numbering order, only the cells inside that
    ''' feature's extent are tested, and a cell whose centre lies in the polygon gets 1 in mask mode
    ''' or that feature's column value otherwise. Where features overlap, the later feature
    ''' overwrites the earlier one.
    ''' </summary>
    Public Sub RasterizePolygons(ByRef anOutArray() As Byte, _
            ByVal ahdr As gisTypes.BilHeader, ByVal vectorfile As String, ByVal aColumnName As String, ByVal isMask As Boolean, _
            Optional ByVal aJoinDataFile As String = "", Optional ByVal aJoinColumnName As String = "", _
            Optional ByVal aRasterValueColumnName As String = "", Optional ByVal missingvalue As Integer = 0)
        ' The grid is a flat array indexed as row * ncols + col. For example, with nrows=3 and
        ' ncols=4 it has 12 elements, and row 2, col 1 is element 9.
        ReDim anOutArray((ahdr.nrows * ahdr.ncols) - 1)
        Dim row As Integer
        Dim col As Integer
        Dim fno As Integer
        Dim xmap, ymap As Double

        Dim aVMapSet As gisTypes.VectorMapSet
        ' The extension test ignores case, and only .shp and .bna files are read. The shapefile
        ' reader is asked to combine holes, so each feature's holes stay with it for the
        ' point-in-polygon test.
        If IO.Path.GetExtension(vectorfile).ToLower = ".shp" Then
            MapIO.ReadShapefileAndCombineHoles(aVMapSet, vectorfile)
        ElseIf IO.Path.GetExtension(vectorfile).ToLower = ".bna" Then
            MapIO.ReadBNA(aVMapSet, vectorfile)
        End If
        Dim aVectorValue() As Double
        ' In mask mode no column is read, so aVectorValue is left unassigned. It is indexed only
        ' in the non-mask branch below.
        If isMask = False Then
            aVectorValue = DataUtilities.ReadMapDataColumnToArray(vectorfile, aColumnName, aJoinDataFile, aJoinColumnName, aRasterValueColumnName, missingvalue)
        End If
        Dim ymax As Double = ahdr.ydim * ahdr.nrows
        Dim xmax As Double = ahdr.xdim * ahdr.ncols
        ymap = ahdr.ulymap
        xmap = ahdr.ulxmap
        Dim xrelative, yrelative, uly As Double
        Dim ulx, lrx, lry As Integer
        Dim rowmin, rowmax, colmin, colmax As Integer
        For row = 0 To ahdr.nrows - 1
            For col = 0 To ahdr.ncols - 1
                ' Every cell starts as missingvalue, so cells that no polygon covers keep it. This
                ' write has no Try, so missingvalue has to fit the Byte element type.
                anOutArray((row * ahdr.ncols) + col) = missingvalue
            Next col
        Next row
        Dim ulxy, lrxy As gisTypes.MapPoint
        ulxy.X = ahdr.ulxmap
        ulxy.Y = ahdr.ulymap
        Dim xydim As gisTypes.MapPoint
        xydim.X = ahdr.xdim
        xydim.Y = ahdr.ydim
        ' Features are numbered from 1, and aVectorValue is indexed by the same number.
        For fno = 1 To aVMapSet.NumFeatures
            ' Turns the feature's bounding corners into a column and row range. This limits the
            ' per-cell polygon tests to that window instead of the whole grid.
            Topology.GetMapPolygonExtent(aVMapSet.FeatureUL(fno), aVMapSet.FeatureLR(fno), ahdr, colmin, rowmin, colmax, rowmax)

            ' Gives the y of the centre of row rowmin, since rows run downward from ulymap. For
            ' example, ulymap=100, ydim=10 and rowmin=2 give 100 - 20 - 5 = 75.
            uly = ahdr.ulymap - (rowmin * ahdr.ydim) - (0.5 * ahdr.ydim)
            xmap = ahdr.ulxmap + (colmin * ahdr.xdim) + (0.5 * ahdr.xdim)
            ymap = uly
            For row = rowmin To rowmax
                ' x is reset to the centre of column colmin at the start of each row. For example,
                ' ulxmap=0, xdim=10 and colmin=3 give 35.
                xmap = ahdr.ulxmap + (colmin * ahdr.xdim) + (0.5 * ahdr.xdim)
                For col = colmin To colmax
                    If Topology.IsPointinMapPolygon(aVMapSet, fno, xmap, ymap) Then
                        ' The feature's extent can reach past the grid edges, so this check keeps
                        ' writes inside the array. The polygon test above still runs for those
                        ' outside cells.
                        If row >= 0 And col >= 0 And row < ahdr.nrows And col < ahdr.ncols Then
                            If isMask = True Then
                                anOutArray((row * ahdr.ncols) + col) = 1
                            Else
                                Try
                                    ' A Double assigned to a Byte is rounded. A value outside
                                    ' 0–255 throws, which lands in the catch below.
                                    anOutArray((row * ahdr.ncols) + col) = aVectorValue(fno)
                                Catch ex As Exception
                                    ' Any failure leaves the cell at missingvalue.
                                    anOutArray((row * ahdr.ncols) + col) = missingvalue
                                End Try
                            End If
                        End If
                    End If
                    xmap = xmap + ahdr.xdim
                Next col
                ' Moves one cell south for the next row, matching the downward row order.
                ymap = ymap - ahdr.ydim
            Next row
            ' Gives the percentage of features processed. For example, with 4 features, fno=1
            ' gives 25 and fno=4 gives 100.
            Dim frac As Integer = CInt(fno * 100 / aVMapSet.NumFeatures)
        Next fno
    End Sub
    ''' <summary>
    ''' Does the same work as the Byte overload, but stores values in a Short grid. Column values
    ''' outside -32768 to 32767 therefore fall to missingvalue through the catch.
    ''' </summary>
    Public Sub RasterizePolygons(ByRef anOutArray() As Short, _
            ByVal ahdr As gisTypes.BilHeader, ByVal vectorfile As String, ByVal aColumnName As String, ByVal isMask As Boolean, _
            Optional ByVal aJoinDataFile As String = "", Optional ByVal aJoinColumnName As String = "", _
            Optional ByVal aRasterValueColumnName As String = "", Optional ByVal missingvalue As Integer = 0)
        'Purpose: Assigns values to a raster grid from a column in a dbf table
        '  anOutArray - array of raster values; type: Short
        '  ahdr - BIL header for raster
        '  vectorfile - name of MAP/BNA/SHP file with polygons
        '  aColumnName - name of field to get values from 
        '  isMask - whether the vector map is to be used as a mask only
        '           if true, grid is to be set to 1 if map polygon overlaps
        '           grid cell center.
        '  aJoinDataFile - join the vectorfile with the relate dbf table , Optional
        '  aJoinColumnName - column in vectorfile containing the general ID, Optional
        '  aRasterValueColumnName - column in relate file containing the desired values, Optional
        '  missingvalue - value of raster cells with polygon value not available
        '               default Value of zero (0), Optional

        ReDim anOutArray((ahdr.nrows * ahdr.ncols) - 1)
        Dim row As Integer
        Dim col As Integer
        Dim fno As Integer
        Dim xmap, ymap As Double

        Dim aVMapSet As gisTypes.VectorMapSet
        If IO.Path.GetExtension(vectorfile).ToLower = ".shp" Then
            MapIO.ReadShapefileAndCombineHoles(aVMapSet, vectorfile)
        ElseIf IO.Path.GetExtension(vectorfile).ToLower = ".bna" Then
            MapIO.ReadBNA(aVMapSet, vectorfile)
        End If
        Dim aVectorValue() As Double
        If isMask = False Then
            aVectorValue = DataUtilities.ReadMapDataColumnToArray(vectorfile, aColumnName, aJoinDataFile, aJoinColumnName, aRasterValueColumnName, missingvalue)
        End If
        Dim ymax As Double = ahdr.ydim * ahdr.nrows
        Dim xmax As Double = ahdr.xdim * ahdr.ncols
        ymap = ahdr.ulymap
        xmap = ahdr.ulxmap
        Dim xrelative, yrelative, uly As Double
        Dim ulx, lrx, lry As Integer
        Dim rowmin, rowmax, colmin, colmax As Integer
        For row = 0 To ahdr.nrows - 1
            For col = 0 To ahdr.ncols - 1
                anOutArray((row * ahdr.ncols) + col) = missingvalue
            Next col
        Next row
        Dim ulxy, lrxy As gisTypes.MapPoint
        ulxy.X = ahdr.ulxmap
        ulxy.Y = ahdr.ulymap
        Dim xydim As gisTypes.MapPoint
        xydim.X = ahdr.xdim
        xydim.Y = ahdr.ydim
        For fno = 1 To aVMapSet.NumFeatures
            Topology.GetMapPolygonExtent(aVMapSet.FeatureUL(fno), aVMapSet.FeatureLR(fno), ahdr, colmin, rowmin, colmax, rowmax)

            uly = ahdr.ulymap - (rowmin * ahdr.ydim) - (0.5 * ahdr.ydim)
            xmap = ahdr.ulxmap + (colmin * ahdr.xdim) + (0.5 * ahdr.xdim)
            ymap = uly
            For row = rowmin To rowmax
                xmap = ahdr.ulxmap + (colmin * ahdr.xdim) + (0.5 * ahdr.xdim)
                For col = colmin To colmax
                    If Topology.IsPointinMapPolygon(aVMapSet, fno, xmap, ymap) Then
                        If row >= 0 And col >= 0 And row < ahdr.nrows And col < ahdr.ncols Then
                            If isMask = True Then
                                anOutArray((row * ahdr.ncols) + col) = 1
                            Else
                                Try
                                    ' The Double is rounded into a Short here. An overflow is
                                    ' caught below.
                                    anOutArray((row * ahdr.ncols) + col) = aVectorValue(fno)
                                Catch ex As Exception
                                    anOutArray((row * ahdr.ncols) + col) = missingvalue
                                End Try
                            End If
                        End If
                    End If
                    xmap = xmap + ahdr.xdim
                Next col
                ymap = ymap - ahdr.ydim
            Next row
            Dim frac As Integer = CInt(fno * 100 / aVMapSet.NumFeatures)
        Next fno
    End Sub
    ''' <summary>
    ''' Rasterizes a BNA file by scanning every grid cell inside the whole map's extent. It tests
    ''' the corner point of each cell and remembers the last feature that matched. The cell value is
    ''' 1 in mask mode, or otherwise a feature name entry read as a number.
    ''' </summary>
    Public Sub RasterizeBNAPolygon_OLD(ByRef anOutArray() As Byte, ByVal ahdr As gisTypes.BilHeader, ByVal bnafile As String, _
            Optional ByVal missingvalue As Integer = 0, Optional ByVal FeatureIDindexForConversion As Integer = 0)
        Dim row As Integer
        Dim col As Integer
        Dim fno As Integer
        ' Holds the feature that matched most recently. It starts at feature 1 and is tested first
        ' for each cell, because neighbouring cells often fall in the same polygon.
        Dim aFeatStartFNo As Integer = 1
        Dim xmap, ymap As Double
        ReDim anOutArray((ahdr.nrows * ahdr.ncols) - 1)
        Dim myprogram As ProgrammingUtilities = New ProgrammingUtilities
        Dim aVMapSet As gisTypes.VectorMapSet
        MapIO.ReadBNA(aVMapSet, bnafile)
        Dim ymax As Double = ahdr.ydim * ahdr.nrows
        Dim xmax As Double = ahdr.xdim * ahdr.ncols
        ' The test point starts at the grid's upper-left corner, not at a cell centre. It advances
        ' one cell size per column and per row.
        ymap = ahdr.ulymap
        xmap = ahdr.ulxmap
        Dim xrelative, yrelative As Double
        Dim ulx, uly, lrx, lry As Integer
        For row = 0 To ahdr.nrows - 1
            For col = 0 To ahdr.ncols - 1
                anOutArray((row * ahdr.ncols) + col) = missingvalue
            Next col
        Next row
        Dim ulxy, lrxy As gisTypes.MapPoint
        ulxy.X = ahdr.ulxmap
        ulxy.Y = ahdr.ulymap
        Dim xydim As gisTypes.MapPoint
        xydim.X = ahdr.xdim
        xydim.Y = ahdr.ydim
        Dim mapulxy, maplrxy As gisTypes.MapPoint
        ' Upper-left and lower-right corners of the whole vector map, used to bound the scan.
        mapulxy = Topology.GetVectorMap_ULcoords(aVMapSet)
        maplrxy = Topology.GetVectorMap_LRcoords(aVMapSet)
        Dim mapulcr, maplrcr As gisTypes.MapIntPoint
        ' The result's x is compared with col and its y with row below. So these give the column
        ' and row of the map corners relative to the grid origin and cell size.
        mapulcr = myprogram.ll2xy(mapulxy, ulxy, xydim)
        maplrcr = myprogram.ll2xy(maplrxy, ulxy, xydim)
        ' Unlike the per-feature loops above, this scans all rows and skips cells outside the
        ' map's column and row window.
        For row = 0 To ahdr.nrows - 1
            xmap = ahdr.ulxmap
            For col = 0 To ahdr.ncols - 1
                If row >= mapulcr.y And row <= maplrcr.y And col >= mapulcr.x And col <= maplrcr.x Then
                    ' Tries the remembered feature first, before falling back to a search of all
                    ' features.
                    If Topology.IsPointinMapPolygon(aVMapSet, aFeatStartFNo, xmap, ymap) Then
                        ' An index of 0 means mask mode. Otherwise the entry is parsed as a
                        ' number, and text that is not a number writes missingvalue.
                        If FeatureIDindexForConversion = 0 Then
                            anOutArray((row * ahdr.ncols) + col) = 1
                        Else
                            Try
                                ' The name entry is parsed with CDbl and then stored as a Byte.
                                ' Both the parse and a value outside 0–255 can throw.
                                anOutArray((row * ahdr.ncols) + col) = CDbl(aVMapSet.Featurenames(FeatureIDindexForConversion, aFeatStartFNo))
                            Catch ex As Exception
                                anOutArray((row * ahdr.ncols) + col) = missingvalue
                            End Try
                        End If
                    Else
                        ' Searches features in numbering order, so where polygons overlap, the
                        ' lowest-numbered one that contains the point wins.
                        For fno = 1 To aVMapSet.NumFeatures
                            If Topology.IsPointinMapPolygon(aVMapSet, fno, xmap, ymap) Then
                                ' Remembers this feature so the next cell tests it first.
                                aFeatStartFNo = fno
                                If FeatureIDindexForConversion = 0 Then
                                    anOutArray((row * ahdr.ncols) + col) = 1
                                Else
                                    Try
                                        anOutArray((row * ahdr.ncols) + col) = CDbl(aVMapSet.Featurenames(FeatureIDindexForConversion, fno))
                                    Catch ex As Exception
                                        anOutArray((row * ahdr.ncols) + col) = missingvalue
                                    End Try
                                End If
                                ' Stops at the first containing feature, so each cell is written
                                ' at most once.
                                Exit For
                            End If
                        Next fno
                    End If
                End If
                xmap = xmap + ahdr.xdim
            Next col
            ymap = ymap - ahdr.ydim
            ' Gives the percentage of rows done before the current row. For example, with nrows=4,
            ' row 3 gives 75.
            Dim frac As Integer = CInt(row * 100 / ahdr.nrows)
        Next row
    End Sub
End Class
