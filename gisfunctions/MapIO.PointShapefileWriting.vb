' Converts point coordinates and a matching attribute array into a point shapefile. xy_to_mapset
' builds the feature geometry, the attribute rows become the map's data table, and the loops
' derive the overall extent and per-feature part and measure fields before WriteShapefile writes
' the result.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data.SqlClient
Imports System.Management

Imports gisfunctions.gisTypes
Imports gisfunctions.GeneralIO
Imports gisfunctions.Conversion
Imports gisfunctions.General

Partial Public Class MapIO

    Public Shared Sub WritePointDataInArraysToShapeFile(ByVal xydata As Double(,), ByVal attributedata As String(,), ByVal colnames As String(), ByVal outputfile As String)

        Dim mapset As VectorMapSet
        Dim ul As MapPoint
        Dim lr As MapPoint
        Dim n As Int32

        xy_to_mapset(xydata, mapset)


        mapset.MapDataTable = MapIO.ReadDataTables.ReadColRowArrayToDataTable(attributedata, colnames, False)

        ' Extremes start at opposite limits so the first point replaces each; with no features the
        ' extent keeps these limits.
        ul.X = Double.MaxValue
        ul.Y = Double.MinValue
        lr.X = Double.MinValue
        lr.Y = Double.MaxValue
        For n = 1 To mapset.NumFeatures

            ' Y grows upward, so UL takes min X and max Y; points (2,5) and (7,1) give UL (2,5)
            ' and LR (7,1).
            If mapset.FeatureVertices(1, n) < ul.X Then ul.X = mapset.FeatureVertices(1, n)
            If mapset.FeatureVertices(2, n) > ul.Y Then ul.Y = mapset.FeatureVertices(2, n)
            If mapset.FeatureVertices(1, n) > lr.X Then lr.X = mapset.FeatureVertices(1, n)
            If mapset.FeatureVertices(2, n) < lr.Y Then lr.Y = mapset.FeatureVertices(2, n)

        Next
        mapset.MapUL.X = ul.X
        mapset.MapUL.Y = ul.Y
        mapset.MapLR.X = lr.X
        mapset.MapLR.Y = lr.Y

        ' Features are indexed from 1, so a size of NumFeatures leaves element 0 unused.
        ReDim mapset.FeatureMmax(mapset.NumFeatures)
        ReDim mapset.FeatureMmin(mapset.NumFeatures)
        ReDim mapset.FeatureZmax(mapset.NumFeatures)
        ReDim mapset.FeatureZmin(mapset.NumFeatures)
        ReDim mapset.featureNumberOfSubFeatures(mapset.NumFeatures)
        ReDim mapset.featureSubFeatureIndex(mapset.NumFeatures, 1)
        ReDim mapset.featureSubFeatureNumVertices(mapset.NumFeatures, 1)
        For n = 1 To mapset.NumFeatures
            mapset.FeatureMmax(n) = 0
            mapset.FeatureMmin(n) = 0
            mapset.FeatureZmax(n) = 0
            mapset.FeatureZmin(n) = 0
            ' Each point is one part starting at vertex offset 0 and holding all its vertices.
            mapset.featureNumberOfSubFeatures(n) = 1
            mapset.featureSubFeatureIndex(n, 1) = 0
            mapset.featureSubFeatureNumVertices(n, 1) = mapset.featureNumberOfVertices(n)
        Next

        ' The last four characters are replaced, so "wells.txt" becomes "wells.shp"; a name
        ' shorter than four characters makes Left fail.
        mapset.MapFileName = Left(outputfile, Len(outputfile) - 4) & ".shp"

        WriteShapefile(mapset, mapset.MapFileName)

    End Sub

End Class
