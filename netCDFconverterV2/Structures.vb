''' <summary>
''' Declares the data shapes shared across the converter: enums naming climate variables and
''' colours, and value-type structures grouping dataset locations, calendar periods, region bounds,
''' colour tables, and download and unpacking settings. The structures nest, so an FTPDataRegion
''' holds ftpZipDataInfo entries that each pair an ftpDataInfo with a compressionDataInfo. Because
''' these are structures, they are copied on assignment, but their array fields still refer to the
''' same arrays after a copy. The Structures class itself declares no members.
''' </summary>
Public Class Structures

End Class


''' <summary>
''' Members start at 1, so the default 0 of an unset DataType field matches no named member.
''' </summary>
Public Enum ClimateDataType
    ppt = 1
    tav = 2
    tmn = 3
    tmx = 4
    pet = 5
End Enum

''' <summary>
''' Describes one dataset and its average counterpart through matching folder, prefix, date-format
''' and suffix fields, plus an integer from/to pair for each.
''' </summary>
Public Structure ClimateDataset
    Dim DatasetName As String
    Dim DataType As ClimateDataType
    Dim DataFolder As String
    Dim DataPrefix As String
    Dim DataDateFormat As String
    Dim DataSuffix As String
    Dim DataMissingFrom As Integer
    Dim DataMissingTo As Integer
    Dim AvgDataFolder As String
    Dim AvgDataPrefix As String
    Dim AvgDataDateFormat As String
    Dim AvgDataSuffix As String
    Dim AvgDataMissingFrom As Integer
    Dim AvgDataMissingTo As Integer
    Dim IsDefault As Boolean
End Structure

Public Structure ADate
    Dim Day As Integer
    Dim Month As Integer
    Dim Year As Integer
End Structure

''' <summary>
''' Nothing here ties ColorTableNumVals to the array lengths, so whatever fills this structure must
''' set the count and the arrays separately.
''' </summary>
Public Structure ColorTableInfo
    Dim ColorTableDoubleNums(,) As Double
    Dim ColorTableLabels() As String
    Dim ColorTableNumVals As Integer
    Dim ColorTablePens() As Pen
    Dim ColorTableBrushes() As SolidBrush
End Structure

''' <summary>
''' As with ClimateDataType, numbering starts at 1 and leaves 0 unnamed.
''' </summary>
Public Enum ColoursEnum
    red = 1
    green = 2
    blue = 3
    cyan = 4
    yellow = 5
    magenta = 6
    black = 7
    white = 8
    brown = 9
End Enum

Public Structure DateHrMinSec
    Dim Year As Integer
    Dim Month As Integer
    Dim Day As Integer
    Dim Hour As Integer
    Dim Minute As Integer
    ''' <summary>
    ''' Second is Double so it can hold fractional seconds, unlike the Integer fields above it.
    ''' </summary>
    Dim Second As Double
End Structure

Public Structure DekDate
    Dim Dekad As Integer
    Dim Month As Integer
    Dim Year As Integer
End Structure

''' <summary>
''' Groups several download-and-unpack definitions under one region name.
''' </summary>
Public Structure FTPDataRegion
    Dim RegionName As String
    Dim isDefault As Boolean
    Dim ftpzipinfos() As ftpZipDataInfo
End Structure

Public Structure HourDate
    Dim Hour As Integer
    Dim Day As Integer
    Dim Month As Integer
    Dim Year As Integer
End Structure

Public Structure MonthDate
    Dim Month As Integer
    Dim Year As Integer
End Structure

Public Structure PentadDate
    Dim Pentad As Integer
    Dim Month As Integer
    Dim Year As Integer
End Structure

Public Structure RegionSet
    Dim RegionName As String
    Dim RegionDescription As String
    Dim minLat As Single
    Dim maxLat As Single
    Dim minLon As Single
    Dim maxLon As Single
    Dim PixelLat As Single
    Dim PixelLon As Single
    Dim initialDekad As Integer
    Dim finalDekad As Integer
    Dim wrsiClimName As String
    Dim sosClimName As String
    Dim defaultLGPname As String
    Dim defaultWHCname As String
    Dim defaultMaskName As String
    Dim defaultSOSclr As String
    ''' <summary>
    ''' Array of a type from the imported gisfunctions library; copying a RegionSet shares this
    ''' array rather than duplicating it.
    ''' </summary>
    Dim defaultMapFile() As gisfunctions.gisTypes.VectorMapSet
    Dim WRSIDataDir As String
End Structure

''' <summary>
''' Describes a file at three stages, compressed, uncompressed and final, each with its own naming
''' fields and day, dekad, pentad and month flags. Nothing in the structure enforces that only one
''' flag per stage is set.
''' </summary>
Public Structure compressionDataInfo
    Dim CompressionFormat As String
    Dim CompressedFileName As String
    Dim CompressedFileDirectory As String
    Dim CompressedDataIsDay As Boolean
    Dim CompressedDataIsDekad As Boolean
    Dim CompressedDataIsPentad As Boolean
    Dim CompressedDataIsMonth As Boolean
    Dim CompressedDataPrefix As String
    Dim CompressedDataSuffix As String
    Dim CompressedDataDateFormat As String
    Dim UncompressedDatadirectory As String
    Dim UncompressedDataFormat As String
    Dim UncompressedDataProjection As String
    Dim UncompressedDataPrefix As String
    Dim UncompressedDataSuffix As String
    Dim UncompressedDataDateFormat As String
    Dim UncompressedDataIsDay As Boolean
    Dim UncompressedDataIsDekad As Boolean
    Dim UncompressedDataIsPentad As Boolean
    Dim UncompressedDataIsMonth As Boolean
    Dim ReferenceDekDate As DekDate
    Dim ReferencePentadDate As PentadDate
    Dim ReferenceDate As ADate
    Dim ReferenceMonthDate As MonthDate
    Dim FinalDataPrefix As String
    Dim FinalDataSuffix As String
    Dim FinalDataDateFormat As String
    Dim FinalDataName As String
    Dim FinalDataDirectory As String
    Dim FinalDataDirActualTextRead As String
    Dim FinalDataIsDay As Boolean
    Dim FinalDataIsDekad As Boolean
    Dim FinalDataIsPentad As Boolean
    Dim FinalDataIsMonth As Boolean
    Dim FinalDataset As String
    Dim InitialFileIsDaily As Boolean
    Dim InitialFileIsDekadal As Boolean
    Dim FinalFileIsDaily As Boolean
    Dim FinalFileIsDekadal As Boolean
    Dim DataScaleFactor As Double
    Dim DekadalFTPregion As String
    Dim CreateDekadalImage As Boolean
    Dim PentadalFTPregion As String
    Dim CreatePentadalImage As Boolean
    Dim DataParameter As String
    ''' <summary>
    ''' Typed by an enum declared in MainModule, so this structure depends on that module.
    ''' </summary>
    Dim Data_Duration As MainModule.dataduration
End Structure

''' <summary>
''' Holds a remote host and directory, credentials, file-naming parts and a local directory.
''' </summary>
Public Structure ftpDataInfo
    Dim RemoteHost As String
    Dim RemoteDirectory As String
    Dim Username As String
    Dim Password As String
    Dim FileName As String
    Dim FileDateFormat As String
    Dim FilePrefix As String
    Dim FileSuffix As String
    Dim LocalDirectory As String
End Structure

''' <summary>
''' Pairs a download definition with the unpacking settings under one name.
''' </summary>
Public Structure ftpZipDataInfo
    Dim Name As String
    Dim ftpInfo As ftpDataInfo
    Dim zipInfo As compressionDataInfo
End Structure
