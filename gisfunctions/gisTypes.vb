' Declares the enumerations and value-type structures shared across gisfunctions. They cover file
' and pixel data kinds, shapefile shape codes and record layouts, BIL, Windisp and ENVI header
' fields, projection parameters, symbol, label and zoom settings, and regression results. None of
' the members has behaviour; each is a plain field or an enum value, so meaning comes from the
' code that fills and reads them. ImageCalcFunctions reads BilHeader for the grid origin, pixel
' size and grid size, and returns positions as MapSngPoint and MapIntPoint. Assigning a structure
' copies its fields, but array, DataTable and MemoryStream fields are references, so both copies
' then share that data.
Option Strict On
''' <summary>
''' Serves as the container for the nested types, which code refers to as gisTypes.BilHeader,
''' gisTypes.ShapeType and so on.
''' </summary>
Public Class gisTypes

#Region "Enumerations"
    ''' <summary>
    ''' Values start at 1, so a variable of this type that was never assigned holds 0, which matches
    ''' no member.
    ''' </summary>
    Enum GisDataType
        Shapefile = 1
        Bil = 2
        Windisp = 3
        BNA = 4
    End Enum

    ''' <summary>
    ''' The codes match DataType member for member, except that 7 is left out here because DataType
    ''' uses it for StringType. A numeric value therefore keeps its meaning when converted by number
    ''' between the two enums.
    ''' </summary>
    Enum ImageDataType As Integer
        ByteType = 1
        ShortType = 2
        IntType = 3
        LongType = 4
        SingleType = 5
        DoubleType = 6
        UnsignedShortType = 8
        UnsignedIntType = 9
        UnsignedLongType = 10
        SignedByteType = 11
    End Enum

    ''' <summary>
    ''' Bil is 1 and Windisp is 2 here, but GisDataType gives them 2 and 3. Converting between
    ''' ImageType and GisDataType by number would therefore change their meaning.
    ''' </summary>
    Enum ImageType
        Bil = 1
        Windisp = 2
    End Enum

    ''' <summary>
    ''' The numbers follow the shapefile format's shape type codes, and ShapefileHeader.ShapeType
    ''' stores them as a plain Integer. Adding 10 to a flat code gives the Z variant and adding 20
    ''' gives the M variant. For example, Point 1 becomes PointZ 11 and PointM 21, and MultiPoint 8
    ''' becomes 18 and 28. Codes in the gaps, such as 2 or 4, are not members.
    ''' </summary>
    Enum ShapeType As Integer
        NullShape = 0
        Point = 1
        PolyLine = 3
        Polygon = 5
        MultiPoint = 8
        PointZ = 11
        PolyLineZ = 13
        PolygonZ = 15
        MultiPointZ = 18
        PointM = 21
        PolyLineM = 23
        PolygonM = 25
        MultiPointM = 28
        MultiPatch = 31
    End Enum


    ''' <summary>
    ''' No explicit values are set, so None is 0 and CubicConvolution is 3. None is also the value
    ''' of any variable of this type that was never assigned.
    ''' </summary>
    Enum ResamplingTechnique
        None
        NearestNeighbour
        BilinearInterpolation
        CubicConvolution
    End Enum

    ''' <summary>
    ''' Starts at 1, so 0 is not a member. CategoryGraphics.PointSymbol_Type is an Integer, so it is
    ''' not checked against these values.
    ''' </summary>
    Enum PointSymbolType
        Square = 1
        Circle = 2
    End Enum

    ''' <summary>
    ''' Only Nugget is numbered explicitly; the members after it count up in order, so Spherical is
    ''' 1 and Periodic is 11. Inserting or reordering a member renumbers every member after it and
    ''' changes the meaning of any stored number.
    ''' </summary>
    Enum VariogramModel As Integer
        Nugget = 0
        Spherical
        Exponential
        Linear
        LinearWithSill
        Circular
        Pentaspherical
        Gaussian
        Bessel
        Logarithmic
        Power
        Periodic
    End Enum

    Enum SpatialDataModel
        Raster = 1
        Vector = 2
    End Enum

    ''' <summary>
    ''' Numbered from 0 by position, so OrdinaryKriging is both the first member and the default
    ''' value.
    ''' </summary>
    Enum KrigingType
        OrdinaryKriging
        SimpleKriging
        IndicatorKriging
    End Enum

    ''' <summary>
    ''' Uses the same codes as ImageDataType and adds StringType at 7.
    ''' </summary>
    Enum DataType As Integer
        ByteType = 1
        ShortType = 2
        IntType = 3
        LongType = 4
        SingleType = 5
        DoubleType = 6
        StringType = 7
        UnsignedShortType = 8
        UnsignedIntType = 9
        UnsignedLongType = 10
        SignedByteType = 11
    End Enum

#End Region

#Region "Structures"
    ''' <summary>
    ''' Wraps a string array so that an array of these structures forms a jagged set of strings, as
    ''' StringVariableSet.VariableValues does.
    ''' </summary>
    Structure StringArray
        Dim StringSet() As String
    End Structure

    ''' <summary>
    ''' Holds a name array and an array of string sets side by side; nothing here keeps their
    ''' lengths equal.
    ''' </summary>
    Structure StringVariableSet
        Dim VariableName() As String
        Dim VariableValues() As StringArray
    End Structure

    ''' <summary>
    ''' Has one array field for each of the ten numeric DataType members, in the same order from
    ''' Byte to SByte. Fields that are never assigned stay Nothing.
    ''' </summary>
    Structure ArraySet
        Dim aByte() As Byte
        Dim aShort() As Short
        Dim aInteger() As Integer
        Dim aLong() As Int64
        Dim aSingle() As Single
        Dim aDouble() As Double
        Dim aUShort() As UInt16
        Dim aUInt() As UInt32
        Dim aULong() As UInt64
        Dim aSByte() As SByte
    End Structure

    ''' <summary>
    ''' Carries several arrays of different element types next to a plain Integer Datatype. Nothing
    ''' in the structure ties that number to which array is filled.
    ''' </summary>
    Structure GridVariable
        Dim VarName As String
        Dim VarFileName As String
        Dim VarArray() As Single
        Dim VarByteArray() As Byte
        Dim VarShortArray() As Short
        Dim VarDblArray() As Double
        Dim VarIntArray() As Integer
        Dim Datatype As Integer
    End Structure

    ''' <summary>
    ''' Single-precision map coordinates; xy2ll returns its results in this type.
    ''' </summary>
    Structure MapSngPoint
        Dim x As Single
        Dim y As Single
    End Structure


    ''' <summary>
    ''' MapPoint and PointData have the same two Double fields but are separate types. Neither
    ''' converts to the other implicitly, so values must be copied field by field.
    ''' </summary>
    Structure MapPoint
        Dim X As Double
        Dim Y As Double
    End Structure

    Structure PointData
        Dim X As Double
        Dim Y As Double
    End Structure

    ''' <summary>
    ''' Integer pixel position, with x the column and y the row, as ll2xy returns it. ll2xy can
    ''' return negative or out-of-range values.
    ''' </summary>
    Structure MapIntPoint
        Dim x As Integer
        Dim y As Integer
    End Structure

    ''' <summary>
    ''' Degree and Minute are whole numbers, while Second is a Double so it can hold fractions.
    ''' </summary>
    Structure DMS
        Dim Degree As Integer
        Dim Minute As Integer
        Dim Second As Double
    End Structure
#End Region

#Region "Image File Structures"
    ''' <summary>
    ''' In ImageCalcFunctions, ulxmap and ulymap are the map coordinates of column 0, row 0. xdim
    ''' and ydim are positive steps, with x rising per column and y falling per row. ncols and nrows
    ''' give the grid size. Since CompareBils relies on Equals across all fields, adding a field
    ''' here also changes what counts as a matching header.
    ''' </summary>
    Structure BilHeader
        Dim byteorder As String
        Dim layout As String
        Dim nbits As Integer
        Dim skipbytes As Integer
        Dim xdim As Single
        Dim ydim As Single
        Dim ncols As Integer
        Dim nrows As Integer
        Dim nbands As Integer
        Dim ulxmap As Double
        Dim ulymap As Double
        Dim missingvalue As Integer
        Dim bandrowbytes As Integer
        Dim totalrowbytes As Integer
        Dim bandgapbytes As Integer
    End Structure

    ''' <summary>
    ''' Height and Width are Short, so each image dimension fits only up to 32767. Lower, Upper and
    ''' Missing are single bytes.
    ''' </summary>
    Structure WindispHeader
        Dim Title As String
        Dim ImageType As Byte
        Dim Projection As Byte
        Dim Height As Short
        Dim Width As Short
        Dim LatCenter As Double
        Dim LongCenter As Double
        Dim XCenter As Double
        Dim yCenter As Double
        Dim DX As Double
        Dim DY As Double
        Dim Parallel1 As Double
        Dim Parallel2 As Double
        Dim Lower As Byte
        Dim Upper As Byte
        Dim Missing As Byte
        Dim Slope As Double
        Dim Intercept As Double
        Dim Decimals As Byte
    End Structure

    ''' <summary>
    ''' classlookup is a two-dimensional Integer array, and classnames holds its own array. Nothing
    ''' here keeps either one sized to classes.
    ''' </summary>
    Structure ENVIclassKeywords
        Dim classes As Integer
        Dim classlookup(,) As Integer
        Dim classnames() As String
        Dim SpectralNames() As String
    End Structure

    Structure ENVIpixelsize
        Dim x_size As Double
        Dim y_size As Double
        Dim units As String
    End Structure

    ''' <summary>
    ''' Unlike BilHeader, this structure stores xdim and ydim as Double, so copying them into a
    ''' BilHeader needs a narrowing conversion under Option Strict.
    ''' </summary>
    Structure ENVImapinfo
        Dim ProjectionName As String
        Dim ULpixrow As Double
        Dim ULpixcol As Double
        Dim ulxmap As Double
        Dim ulymap As Double
        Dim xdim As Double
        Dim ydim As Double
        Dim Datum As String
        Dim Units As String
        Dim UTMnorth As Boolean
    End Structure

    Structure ENVIprojectioninfo
        Dim notsure As String
    End Structure

    ''' <summary>
    ''' MapInfo, ProjectionInfo, pixelSize and ClassKeywords are nested structures, copied by value
    ''' along with this header. Its array fields, such as bandNames and wavelength, stay shared
    ''' between copies. ByteOrder is an Integer here but a String in BilHeader.
    ''' </summary>
    Structure ENVIheader
        Dim Description As String
        Dim Samples As Integer
        Dim Lines As Integer
        Dim Bands As Integer
        Dim HeaderOffset As Integer
        Dim FileType As String
        Dim DataType As Integer
        Dim interleave As String
        Dim SensorType As String
        Dim ByteOrder As Integer
        Dim x_start As Integer
        Dim y_start As Integer
        Dim MapInfo As ENVImapinfo
        Dim ProjectionInfo As ENVIprojectioninfo
        Dim DefaultBands() As Integer
        Dim WavelengthUnits As String
        Dim ReflectanceScaleFactor As Double
        Dim zPlotRange As Double
        Dim zPlotAverage As Integer
        Dim zPlotTitles() As String
        Dim dataIgnoreValue As Double
        Dim pixelSize As ENVIpixelsize
        Dim defaultStretch As String
        Dim bandNames() As String
        Dim wavelength() As Double
        Dim fwhm() As Double
        Dim bbl As Double
        Dim DataGainValues() As Double
        Dim DataoffsetValue() As Double
        Dim ClassKeywords As ENVIclassKeywords
    End Structure
#End Region

#Region "File Header Structures"
    ''' <summary>
    ''' Has the same fields, in the same order, as IndexfileHeader, but the two are separate types.
    ''' One cannot be assigned to the other without copying each field.
    ''' </summary>
    Structure ShapefileHeader
        Dim FileLength As Integer
        Dim Version As Integer
        Dim ShapeType As Integer
        Dim BoundingBoxXmin As Double
        Dim BoundingBoxYmin As Double
        Dim BoundingBoxXmax As Double
        Dim BoundingBoxYmax As Double
        Dim BoundingBoxZmin As Double
        Dim BoundingBoxZmax As Double
        Dim BoundingBoxMmin As Double
        Dim BoundingBoxMmax As Double
    End Structure

    Structure IndexfileHeader
        Dim FileLength As Integer
        Dim Version As Integer
        Dim ShapeType As Integer
        Dim BoundingBoxXmin As Double
        Dim BoundingBoxYmin As Double
        Dim BoundingBoxXmax As Double
        Dim BoundingBoxYmax As Double
        Dim BoundingBoxZmin As Double
        Dim BoundingBoxZmax As Double
        Dim BoundingBoxMmin As Double
        Dim BoundingBoxMmax As Double
    End Structure
#End Region

#Region "Feature Record Types - headers"
    ''' <summary>
    ''' RecordNumber and ContentLength are read as Integers; this structure applies no unit or
    ''' range.
    ''' </summary>
    Structure FeatureShapeRecordHeader
        Dim RecordNumber As Integer
        Dim ContentLength As Integer
    End Structure

    Structure IndexRecord
        Dim Offset As Integer
        Dim ContentLength As Integer
    End Structure

#End Region

#Region "Feature Record types - data in records"
    ''' <summary>
    ''' Every record structure below embeds FeatureShapeRecordHeader and a ShapeType Integer.
    ''' Nothing here checks that ShapeType matches the structure it sits in.
    ''' </summary>
    Structure NullShapeRecord
        Dim FeatureRecordHeader As FeatureShapeRecordHeader
        Dim ShapeType As Integer
    End Structure

    Structure PointRecord
        Dim FeatureRecordHeader As FeatureShapeRecordHeader
        Dim ShapeType As Integer
        Dim X As Double
        Dim Y As Double
    End Structure

    ''' <summary>
    ''' Unlike the other record structures, ShapeType comes before FeatureRecordHeader here.
    ''' </summary>
    Structure MultiPoint
        Dim ShapeType As Integer
        Dim FeatureRecordHeader As FeatureShapeRecordHeader
        Dim Xmin As Double
        Dim Ymin As Double
        Dim Xmax As Double
        Dim Ymax As Double
        Dim NumPoints As Integer
        Dim Points() As PointData
    End Structure

    Structure PointZ
        Dim FeatureRecordHeader As FeatureShapeRecordHeader
        Dim ShapeType As Integer
        Dim X As Double
        Dim Y As Double
        Dim Z As Double
        Dim M As Double
    End Structure

    ''' <summary>
    ''' NumParts and NumPoints are stored separately from the lengths of Parts and Points. Nothing
    ''' in the structure keeps them equal, so code that resizes either array has to update the
    ''' matching count.
    ''' </summary>
    Structure PolyLine
        Dim FeatureRecordHeader As FeatureShapeRecordHeader
        Dim ShapeType As Integer
        Dim Xmin As Double
        Dim Ymin As Double
        Dim Xmax As Double
        Dim Ymax As Double
        Dim NumParts As Integer
        Dim NumPoints As Integer
        Dim Parts() As Integer
        Dim Points() As PointData
    End Structure

    Structure Polygon
        Dim FeatureRecordHeader As FeatureShapeRecordHeader
        Dim ShapeType As Integer
        Dim Xmin As Double
        Dim Ymin As Double
        Dim Xmax As Double
        Dim Ymax As Double
        Dim NumParts As Integer
        Dim NumPoints As Integer
        Dim Parts() As Integer
        Dim Points() As PointData
    End Structure

    ''' <summary>
    ''' Each point record carries its coordinates directly, while the multi-point and poly records
    ''' further down hold arrays of PointData.
    ''' </summary>
    Structure PointM
        Dim FeatureRecordHeader As FeatureShapeRecordHeader
        Dim ShapeType As Integer
        Dim X As Double
        Dim Y As Double
        Dim M As Double
    End Structure

    ''' <summary>
    ''' Mmin and Mmax sit beside Marray, but nothing here keeps them equal to the smallest and
    ''' largest entries of Marray.
    ''' </summary>
    Structure MultiPointM
        Dim FeatureRecordHeader As FeatureShapeRecordHeader
        Dim ShapeType As Integer
        Dim Xmin As Double
        Dim Ymin As Double
        Dim Xmax As Double
        Dim Ymax As Double
        Dim NumPoints As Integer
        Dim Points() As PointData
        Dim Mmin As Double
        Dim Mmax As Double
        Dim Marray() As Double
    End Structure

    Structure PolyLineM
        Dim FeatureRecordHeader As FeatureShapeRecordHeader
        Dim ShapeType As Integer
        Dim Xmin As Double
        Dim Ymin As Double
        Dim Xmax As Double
        Dim Ymax As Double
        Dim NumParts As Integer
        Dim NumPoints As Integer
        Dim Parts() As Integer
        Dim Points() As PointData
        Dim Mmin As Double
        Dim Mmax As Double
        Dim Marray() As Double
    End Structure

    Structure PolygonM
        Dim FeatureRecordHeader As FeatureShapeRecordHeader
        Dim ShapeType As Integer
        Dim Xmin As Double
        Dim Ymin As Double
        Dim Xmax As Double
        Dim Ymax As Double
        Dim NumParts As Integer
        Dim NumPoints As Integer
        Dim Parts() As Integer
        Dim Points() As PointData
        Dim Mmin As Double
        Dim Mmax As Double
        Dim Marray() As Double
    End Structure

    ''' <summary>
    ''' Has both a Z set and an M set, each with its own range fields and value array, added to the
    ''' PolyLine fields.
    ''' </summary>
    Structure PolyLineZ
        Dim FeatureRecordHeader As FeatureShapeRecordHeader
        Dim ShapeType As Integer
        Dim Xmin As Double
        Dim Ymin As Double
        Dim Xmax As Double
        Dim Ymax As Double
        Dim NumParts As Integer
        Dim NumPoints As Integer
        Dim Parts() As Integer
        Dim Points() As PointData
        Dim Zmin As Double
        Dim Zmax As Double
        Dim Zarray() As Double
        Dim Mmin As Double
        Dim Mmax As Double
        Dim Marray() As Double
    End Structure

    ''' <summary>
    ''' PolygonZ has the same field layout as PolyLineZ.
    ''' </summary>
    Structure PolygonZ
        Dim FeatureRecordHeader As FeatureShapeRecordHeader
        Dim ShapeType As Integer
        Dim Xmin As Double
        Dim Ymin As Double
        Dim Xmax As Double
        Dim Ymax As Double
        Dim NumParts As Integer
        Dim NumPoints As Integer
        Dim Parts() As Integer
        Dim Points() As PointData
        Dim Zmin As Double
        Dim Zmax As Double
        Dim Zarray() As Double
        Dim Mmin As Double
        Dim Mmax As Double
        Dim Marray() As Double
    End Structure

#End Region

#Region "Feature Attribute-dbf file type"
    ''' <summary>
    ''' ADate, MonthDate and DekDate store their parts as plain Integers with no range checks.
    ''' </summary>
    Structure ADate
        Dim Day As Integer
        Dim Month As Integer
        Dim Year As Integer
    End Structure

    Structure MonthDate
        Dim Month As Integer
        Dim Year As Integer
    End Structure

    Structure DekDate
        Dim Dekad As Integer
        Dim Month As Integer
        Dim Year As Integer
    End Structure
#End Region

    ''' <summary>
    ''' Tag and FieldType are 16-bit unsigned, and CountNumValues is 32-bit unsigned. Values can sit
    ''' in the Integer array, the Double array or the string; the structure does not record which of
    ''' the three is in use.
    ''' </summary>
    Structure IFD_Entry
        Dim Tag As UShort
        Dim FieldType As UShort
        Dim CountNumValues As UInteger
        Dim ValueOffset As Integer()
        Dim ValueOffsetDouble As Double()
        Dim ValueString As String
    End Structure

#Region "Map Set Structures"
    ''' <summary>
    ''' The per-feature arrays, such as FeatureUL, FeatureLR, FeatureZmin, featureIndex and Labels,
    ''' are independent arrays. Nothing ties their lengths to NumFeatures, so code that adds or
    ''' removes a feature must resize each one. MapDataTable and MapGraphics are references, so
    ''' copies of a map set share them.
    ''' </summary>
    Structure VectorMapSet
        Dim MapFileName As String
        Dim DisplayName As String 'for use passing specific variables other than map name
        Dim Featurenames(,) As String
        Dim FeatureUL() As MapPoint
        Dim FeatureLR() As MapPoint
        Dim MapUL As MapPoint
        Dim MapLR As MapPoint
        Dim Zmin As Double
        Dim Zmax As Double
        Dim FeatureZmin() As Double
        Dim FeatureZmax() As Double
        Dim Z_values() As Double
        Dim Mmin As Double
        Dim Mmax As Double
        Dim FeatureMmin() As Double
        Dim FeatureMmax() As Double
        Dim M_values() As Double
        Dim featureIndex() As Integer
        Dim featureNumberOfVertices() As Integer
        Dim featureNumberOfSubFeatures() As Integer
        Dim featureSubFeatureIndex(,) As Integer
        Dim featureSubFeatureNumVertices(,) As Integer
        Dim FeatureVertices(,) As Double
        Dim NumFeatures As Integer
        Dim FileNameRef As String
        Dim TotalNumVertices As Long
        Dim MapFeaturesType As ShapeType
        Dim MapDataTable As DataTable
        Dim MapGraphics() As CategoryGraphics
        Dim LabelGraphicsInfo As LabelInfo
        Dim LabelLocations(,) As Double
        Dim Labels() As String
        Dim FeatureValuesOfInterest() As Double
        Dim Projection As ProjCS
        Dim LegendTitle As String
        Dim MapTitle As String
    End Structure

    ''' <summary>
    ''' ImageHdr is a nested BilHeader and is copied by value. The pixel array fields, MapDataTable
    ''' and BMPmemoryStream are references shared by every copy. Disposing the stream through one
    ''' copy therefore affects all of them. RasterDataType and the array fields are set
    ''' independently.
    ''' </summary>
    Structure RasterMapSet
        Dim MapFile As String
        Dim DisplayName As String 'for use passing specific variables other than map name
        Dim ColourTableFile As String
        Dim ImageHdr As gisTypes.BilHeader
        Dim MapUL As MapPoint
        Dim MapLR As MapPoint
        Dim Zmin As Double  'only one min and max for an integer image, use featureX when applied to shapefiles
        Dim Zmax As Double
        Dim FeatureZmin() As Double
        Dim FeatureZmax() As Double
        Dim Z_values() As Double
        Dim Mmin As Double
        Dim Mmax As Double
        Dim FeatureMmin() As Double
        Dim FeatureMmax() As Double
        Dim M_values() As Double
        Dim FileNameRef As String
        Dim RasterDataType As ImageDataType
        Dim RasterType As ImageType
        Dim MapDataTable As DataTable
        Dim MapGraphics() As CategoryGraphics
        Dim FeatureValuesOfInterest() As Double
        Dim ByteArray(,) As Byte ' spatial arrangement of image data
        Dim ShortArray(,) As Short
        Dim IntegerArray(,) As Integer
        Dim LongArray(,) As Long
        Dim SingleArray(,) As Single
        Dim DoubleArray(,) As Double
        Dim UShortArray(,) As UShort
        Dim UIntegerArray(,) As UInteger
        Dim ULongArray(,) As ULong
        Dim ZoomParams As ImageZoomParams
        Dim BMPmemoryStream As System.IO.MemoryStream
        Dim Source_Rect As System.Drawing.Rectangle
        Dim Target_Rect As System.Drawing.Rectangle
        Dim Projection As ProjCS
        Dim LegendTitle As String
        Dim MapTitle As String

    End Structure
#End Region

#Region "Projection Structures"
    ''' <summary>
    ''' Datum holds only names and Doubles, so a copy is fully independent of the original.
    ''' </summary>
    Structure Datum
        Dim Datum_Name As String
        Dim Spheroid_Name As String
        Dim Spheroid_Major As Double
        Dim Spheroid_Minor As Double
        Dim Sphere_radius As Double
        Dim Spheroid_ivf As Double
    End Structure

    Structure GeogCS
        Dim GeogCS_Name As String
        Dim Datum_ As Datum
        Dim PrimeM_Name As String
        Dim PrimeM_Value As Double
        Dim Unit_Name As String
        Dim Unit_Value As Double
    End Structure

    Structure ProjectionParams
        Dim Projection_Name As String
        Dim False_Easting As Double
        Dim False_Northing As Double
        Dim Central_Meridian As Double
        Dim Latitude_Of_Origin As Double
        Dim Standard_Parallel_1 As Double
        Dim Standard_Parallel_2 As Double
        Dim Longitude_Of_Center As Double
        Dim Latitude_Of_Center As Double
        Dim Scale_Factor As Double
        Dim Unit_Name As String
        Dim Unit_Value As Double
    End Structure

    ''' <summary>
    ''' Nests GeogCS, which nests Datum and ProjectionParams. Assigning a ProjCS copies all three
    ''' levels, and because their members are strings and Doubles, changing the copy never affects
    ''' the original.
    ''' </summary>
    Structure ProjCS
        Dim ProjCS_Name As String
        Dim Geog_CS As GeogCS
        Dim ProjParams As ProjectionParams
        Dim Init As String
    End Structure

#End Region

#Region "Graphics related Structures"
    ''' <summary>
    ''' FromValue and ToValue bound the category's value range. Fill and line colours are kept as
    ''' separate Integer channels rather than as a Color, so nothing here limits them to a colour
    ''' range.
    ''' </summary>
    Structure CategoryGraphics
        Dim FromValue As Double
        Dim ToValue As Double
        Dim FillRed As Integer
        Dim FillGreen As Integer
        Dim FillBlue As Integer
        Dim FillAlpha As Integer
        Dim LineRed As Integer
        Dim LineGreen As Integer
        Dim LineBlue As Integer
        Dim LineAlpha As Integer
        Dim LineThickness As Single
        Dim PointSize As Single
        Dim ShowPoint As Boolean
        Dim CategoryLabel As String
        Dim PointSymbol_Type As Integer
    End Structure

    ''' <summary>
    ''' Holds both individual style Booleans and a FontStyle value. Nothing here keeps the two in
    ''' agreement.
    ''' </summary>
    Structure LabelInfo
        Dim FontSize As Single
        Dim FontType As String
        Dim IsItalic As Boolean
        Dim IsBold As Boolean
        Dim IsUnderLined As Boolean
        Dim IsStrikeOut As Boolean
        Dim FontColor As System.Drawing.Color
        Dim ShowLabel As Boolean
        Dim LabelFieldName As String
        Dim FontStyle As System.Drawing.FontStyle
    End Structure

    ''' <summary>
    ''' Pairs pixel-space bounds (ImageZoomULx and the others) with geographic bounds (the Geo
    ''' fields), and pairs zoom row and column limits with nCols and nRows. All of these are stored
    ''' separately, with no link between them in this structure.
    ''' </summary>
    Structure ImageZoomParams
        Dim ImageZoomULx As Double
        Dim ImageZoomULy As Double
        Dim ImageZoomLRx As Double
        Dim ImageZoomLRy As Double
        Dim ImageZoomULxGeo As Double
        Dim ImageZoomULyGeo As Double
        Dim ImageZoomLRxGeo As Double
        Dim ImageZoomLRyGeo As Double
        Dim ImageZoomDX As Double
        Dim ImageZoomDY As Double
        Dim ImageZoomFactor As Double
        Dim ImageULzoomRow As Integer
        Dim ImageLRzoomRow As Integer
        Dim ImageULzoomCol As Integer
        Dim ImageLRzoomCol As Integer
        Dim nCols As Integer
        Dim nRows As Integer
        Dim minGeoX As Double
        Dim maxGeoX As Double
        Dim minGeoY As Double
        Dim maxGeoY As Double
    End Structure
#End Region

#Region "Analysis Related structures"

    ''' <summary>
    ''' n is the sample count stored with the results; every other field is a Double result.
    ''' </summary>
    Structure RegressionStats
        Dim MeanX As Double
        Dim MeanY As Double
        Dim Variance_x As Double
        Dim Variance_y As Double
        Dim Covariance_xy As Double
        Dim Slope As Double
        Dim Intercept As Double
        Dim R_squared As Double
        Dim SE_estimate As Double
        Dim SE_intercept As Double
        Dim SE_slope As Double
        Dim n As Integer
        Dim MeanBias As Double
        Dim MAE As Double
        Dim R As Double
    End Structure

    ''' <summary>
    ''' The Xv-prefixed fields repeat ESS, RSS, Reg_MS, Res_MS, SEE, F_Value, Prob_GT_F, R2 and the
    ''' confidence intervals as a second set of results. The degrees of freedom and TSS have no Xv
    ''' counterpart.
    ''' </summary>
    Structure ANOVAstats
        Dim Reg_df As Integer
        Dim Tot_df As Integer
        Dim Res_df As Integer
        Dim TSS As Double
        Dim RSS As Double
        Dim ESS As Double
        Dim Reg_MS As Double
        Dim Res_MS As Double
        Dim S2 As Double
        Dim S As Double
        Dim SEE As Double
        Dim F_Value As Double
        Dim Prob_GT_F As Double
        Dim R2 As Double
        Dim CI95pct As Double
        Dim CI99pct As Double
        Dim XvESS As Double
        Dim XvRSS As Double
        Dim XvReg_MS As Double
        Dim XvRes_MS As Double
        Dim XvSEE As Double
        Dim XvF_Value As Double
        Dim XvProb_GT_F As Double
        Dim XvR2 As Double
        Dim XvCI95pct As Double
        Dim XvCI99pct As Double
    End Structure

    ''' <summary>
    ''' Shares member names with SummaryType but not their numbers. Maximum is 4 here but 3 there,
    ''' and Sum is 3 here but 8 there, so the two enums must be converted by name, not by number.
    ''' </summary>
    Enum StatisticType
        Average = 1
        Count = 2
        Sum = 3
        Maximum = 4
        Median = 5
        Minimum = 6
        Mode = 7
        Percentile = 8
        Quantile = 9
        Range = 10
        Rank = 11
        StdDev = 12
    End Enum

    ''' <summary>
    ''' Starts at 1, so 0 is not a member.
    ''' </summary>
    Enum ColorRampType
        EqualIntervals = 1
        Percentiles = 2
        NaturalBreaks = 3
        UniqueValues = 4
    End Enum

    ''' <summary>
    ''' Has a subset of the StatisticType names, numbered 1 to 8 in a different order. Only Average,
    ''' Count and Median have the same number in both enums.
    ''' </summary>
    Enum SummaryType
        Average = 1
        Count = 2
        Maximum = 3
        Minimum = 4
        Median = 5
        Range = 6
        StdDev = 7
        Sum = 8
    End Enum
#End Region

End Class
