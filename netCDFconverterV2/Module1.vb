''' <summary>
''' Reads plain-text settings files from the ProgramSettings folder under My Documents (or a
''' workspace folder named in workspacepath.txt) into module-level state and structures.
''' ReadGeoCLIMdatasets picks which dataset definitions file to use and hands it to
''' ReadDatasetOptionsFile, which builds one Datasets entry per "begin dataset" block and passes
''' each nested "ftpinfo" block to ReadFTPzipInfo on the same StreamReader, so that block's lines
''' are consumed before the outer loop resumes. ReadLastIRE first calls ClearIREstruct, which sets
''' every column index to -1 and puts the Shared IREstruct settings back to their defaults, then
''' fills an IREstruct from a key/value file. Problems found while reading are appended to
''' ErrorMessage, and any non-empty message stops the read. ReadGeoCLIMoutputFolder separately pulls
''' one folder path from a comma-separated settings file.
''' </summary>
Module Module1

    ''' <summary>
    ''' ReadLastIRE sets this to empty at its start and appends two lines per problem, a heading and
    ''' a detail. As soon as it is non-empty after a line is parsed, the text is shown in a critical
    ''' message box and the read stops, so callers can inspect it afterwards to tell a failed read
    ''' from a good one.
    ''' </summary>
    Public ErrorMessage As String
    Public KEYWORDS() As DictionaryEntry
    ''' <summary>
    ''' ReadGeoCLIMdatasets sets this to the path of the dataset definitions file it chose. The path
    ''' is kept even when no file exists there, in which case nothing is loaded.
    ''' </summary>
    Public GeoCLIMdatasetsfile As String
    ''' <summary>
    ''' ReadGeoCLIMdatasets sets this only when it falls back to datasets.txt or takes a folder from
    ''' workspacepath.txt. Both paths end in a backslash, so a file name can be appended directly;
    ''' if neither case arises it keeps its earlier value.
    ''' </summary>
    Public GeoCLIMProgramSettingsFolder As String

    ''' <summary>
    ''' ReadGeoCLIMdatasets fills this through ReadDatasetOptionsFile. Entries start at index 1 and
    ''' element 0 stays at its default value. It stays Nothing, or keeps an earlier result, when no
    ''' definitions file is found.
    ''' </summary>
    Public ClimateParamDatasetOptions() As Datasets

    ''' <summary>
    ''' Holds one "begin dataset ... end dataset" block of the definitions file. Each field is
    ''' filled from the key of the same name in lower case, and text values keep the case written in
    ''' the file. The Avg fields follow the same pattern as the Data fields and are read from keys
    ''' that start with "avg". Fields whose key is absent keep their default: empty, zero or False.
    ''' </summary>
    Public Structure Datasets
        Dim DatasetName As String
        Dim RegionName As String
        Dim DataType As ClimateDataType
        Dim DataFolder As String
        Dim DataPrefix As String
        Dim DataDateFormat As String
        Dim DataSuffix As String
        ''' <summary>
        ''' Parsed with CInt. A value that is not a whole number raises an exception that leaves
        ''' ReadDatasetOptionsFile, because that function has no Catch block.
        ''' </summary>
        Dim DataMissingFrom As Integer
        Dim DataMissingTo As Integer

        Dim AvgDataFolder As String
        Dim AvgDataPrefix As String
        Dim AvgDataDateFormat As String
        Dim AvgDataSuffix As String
        Dim AvgDataMissingFrom As Integer
        Dim AvgDataMissingTo As Integer

        ''' <summary>
        ''' Becomes True only when the block's begin line has exactly three tokens and the third is
        ''' "default"; the reader never sets it back to False.
        ''' </summary>
        Dim IsDefault As Boolean
        Dim RemoteHost As String
        ''' <summary>
        ''' Filled only when the block has an "ftpinfo" line with a name; otherwise it stays a
        ''' default ftpZipDataInfo.
        ''' </summary>
        Dim ftpzipinfos As ftpZipDataInfo

    End Structure

    ''' <summary>
    ''' Chooses the dataset definitions file and loads it into ClimateParamDatasetOptions; the
    ''' result is written to that module field, not returned. Order of preference:
    ''' climatedatasetdefinitions.txt in ProgramSettings, then datasets.txt in the same folder, and
    ''' finally datasets.txt in a workspace folder named in workspacepath.txt, which overrides both
    ''' when that folder exists.
    ''' </summary>
    Public Sub ReadGeoCLIMdatasets(ByRef climatedatasets As Datasets(), Optional ByVal AppendDekAndPentadDatasetOnly As Boolean = False, Optional ByVal AppendOnlyDatasetsWithAverages As Boolean = False, Optional ByVal OverwriteExistingGeoWRSIdatasets As Boolean = False)
        ' First candidate. If this file exists it is used unless workspacepath.txt overrides it
        ' below, and GeoCLIMProgramSettingsFolder is left as it was.
        GeoCLIMdatasetsfile = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\GeoCLIM\ProgramSettings\climatedatasetdefinitions.txt"
        If Not System.IO.File.Exists(GeoCLIMdatasetsfile) Then
            ' Fallback to the older file name. The settings folder is recorded at the same time,
            ' so later code can build paths inside it.
            GeoCLIMdatasetsfile = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\GeoCLIM\ProgramSettings\datasets.txt"
            GeoCLIMProgramSettingsFolder = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\GeoCLIM\ProgramSettings\"
        End If
        ' An optional one-line file naming a workspace. When it names an existing folder, that
        ' folder's datasets.txt replaces whichever file was picked above.
        Dim aholder As String = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\GeoCLIM\ProgramSettings\workspacepath.txt"
        If System.IO.File.Exists(aholder) Then
            Dim dataregionSR As New IO.StreamReader(aholder)
            Try
                Dim lineread As String = dataregionSR.ReadLine
                ' Removes the label text wherever it occurs. Example: "Workspace Path: C:\Data"
                ' becomes "C:\Data", and the next step makes it "C:\Data\". A line without the
                ' label is used whole as the path.
                Dim aNewWorkspace As String = lineread.Replace("Workspace Path: ", "")
                If Not aNewWorkspace.EndsWith("\") Then aNewWorkspace = aNewWorkspace & "\"
                ' The folder must exist, but datasets.txt inside it is not checked here. If it is
                ' missing, the File.Exists test below skips loading and ClimateParamDatasetOptions
                ' keeps its previous value.
                If IO.Directory.Exists(aNewWorkspace) Then
                    GeoCLIMProgramSettingsFolder = aNewWorkspace
                    GeoCLIMdatasetsfile = aNewWorkspace & "datasets.txt"
                End If
            Catch ex As Exception
            End Try
            ' Runs after the Try block whether or not the read failed. An empty file, where
            ' ReadLine returns Nothing, throws inside the Try and is swallowed, leaving the
            ' earlier choice of file in place.
            dataregionSR.Close()

        End If
        ' Loads only when the chosen file exists. Exceptions from ReadDatasetOptionsFile are not
        ' caught here and pass to the caller.
        If System.IO.File.Exists(GeoCLIMdatasetsfile) Then ClimateParamDatasetOptions = ReadDatasetOptionsFile(GeoCLIMdatasetsfile)
    End Sub

    ''' <summary>
    ''' Settings for one interpolation run as read by ReadLastIRE. Members marked Shared exist once
    ''' for the whole program, so writing them through any instance (IRE.SEARCHRADIUS = ...) changes
    ''' the value every IREstruct sees. ClearIREstruct puts most of them back to their initial
    ''' values before each read. Dim members belong to each instance.
    ''' </summary>
    Public Structure IREstruct
        Dim SPECIFICPROCESS As String

        ''' <summary>
        ''' The map extent corners, shared by all instances. -9999 means no extent has been given.
        ''' They are set by the upperleft_xy and lowerright_xy keys or derived from a vector file.
        ''' </summary>
        Shared ULX As Double = -9999
        Shared ULY As Double = -9999
        Shared LRX As Double = -9999
        Shared LRY As Double = -9999

        ''' <summary>
        ''' Accepted by ReadLastIRE only when greater than 0. ClearIREstruct sets it to 0.0, which
        ''' therefore means no pixel size was given.
        ''' </summary>
        Dim OUTPIXELSIZE As Double
        Dim OUTSAMPLEGRID As String

        Dim MULTISTATIONFILE As String
        ''' <summary>
        ''' Column layout of the multi-station file, filled from the "begin filedetails" sub-block
        ''' of the run settings file.
        ''' </summary>
        Dim MULTISTATIONFILEDETAILS As RainFileColumnDetails

        Dim STATIONFOLDER As String
        Dim STATIONPREFIX As String
        Dim STATIONDATEFORMAT As String
        Dim STATIONSUFFIX As String
        ''' <summary>
        ''' Shared separator set by the top-level "delimiter" key. It is always stored as a single
        ''' character: space, comma, semicolon or tab.
        ''' </summary>
        Shared STATIONDELIMITER As String = ","

        Dim GRIDFOLDER As String
        Dim GRIDPREFIX As String
        Dim GRIDDATEFORMAT As String
        Dim GRIDSUFFIX As String

        ''' <summary>
        ''' Start and end of the run's date range, filled from the "datebracket" key. ClearIREstruct
        ''' zeroes them, so a Year of 0 means no bracket was read.
        ''' </summary>
        Dim DATEBRACKETfrom As DekDate
        Dim DATEBRACKETto As DekDate

        Dim OUTPUTFOLDER As String
        Dim OUTPUTPREFIX As String
        Dim OUTPUTDATEFORMAT As String
        Dim OUTPUTSUFFIX As String
        Dim OUTPUTSTATSFILE As String

        ''' <summary>
        ''' ClearIREstruct resets these to zero or empty; ReadLastIRE does not fill them from the
        ''' file.
        ''' </summary>
        Dim DATE_ As DekDate
        Dim STATION As String
        Dim GRID As String
        Dim OUTPUT As String

        ''' <summary>
        ''' Shared interpolation settings. The initial values here match those ClearIREstruct
        ''' restores. ReadLastIRE accepts SEARCHRADIUS, WEIGHTPOWER, MAXEFFECTIVEDIST and MAXRATIO
        ''' only when above 0, and MINSTNS and MAXSTNS only when at least 0.
        ''' </summary>
        Shared SEARCHRADIUS As Double = 3000
        Shared WEIGHTPOWER As Double = 2.0
        Shared MINSTNS As Integer = 3
        Shared MAXSTNS As Integer = 10
        ''' <summary>
        ''' MAXRATIO, COINTERPOLATIONTYPE, EPSILON, UNBIAS_AT_HIGHRESOLUTION, UNBIASRFEBEFOREIRE and
        ''' ALLOWNEGATIVESTATIONVALUES are not reset by ClearIREstruct. Once a file sets them, they
        ''' keep that value for later reads that do not mention them.
        ''' </summary>
        Shared MAXRATIO As Single = 3
        Shared MAXEFFECTIVEDIST As Single = 300
        Shared INTERPOLATIONALGORITHM As String = "idw_s"
        Shared INTERPOLATIONALGORITHMDEK As String = "idw_o"
        Shared COINTERPOLATIONTYPE As String = "ratio_and_anom"
        Shared EPSILON As Integer = 10
        Shared FUZZFACTOR As Single = 1.0
        Shared FORCEDLONGRANGEVAL As Single = 1.0
        Shared FORCEDLONGRANGEVALDEK As Single = 0.33
        Shared DIAGNOSTICOUTPUTS As Boolean = False

        ''' <summary>
        ''' Shared bounds reset to -9999 by ClearIREstruct; ReadLastIRE does not read them from the
        ''' file.
        ''' </summary>
        Shared UNBIASMISSINGVALUEFROM As Integer = -9999
        Shared UNBIASMISSINGVALUETO As Integer = -9999
        Shared UNBIAS_AT_HIGHRESOLUTION As Boolean = False
        ''' <summary>
        ''' Per-instance range of values treated as missing, from the "missingvaluerange" key.
        ''' ReadLastIRE always stores the smaller number in FROM. ClearIREstruct sets both to -9999.
        ''' </summary>
        Dim MISSINGVALUEFROM As Integer
        Dim MISSINGVALUETO As Integer

        ''' <summary>
        ''' These are Short fields, so a file value outside -32768 to 32767 makes the conversion
        ''' overflow. ReadLastIRE catches that and reports the value as not valid.
        ''' </summary>
        Shared MINPERMISSIBLEVALUE As Short = -32768
        Shared MAXPERMISSIBLEVALUE As Short = 32767
        Shared MINCROSSVALDIST As Double = 0.0
        Shared UNBIASRFEBEFOREIRE As Boolean = False
        Shared ALLOWNEGATIVESTATIONVALUES As Boolean = False

        ''' <summary>
        ''' ClearIREstruct and ReadLastIRE leave these fields alone; they hold whatever the caller
        ''' assigns.
        ''' </summary>
        Dim RFEFOLDER As String
        Dim RFEPREFIX As String
        Dim RFEDATEFORMAT As String
        Dim RFESUFFIX As String
        Dim RAINCLIMFOLDER As String
        Dim RAINCLIMPREFIX As String
        Dim RAINCLIMDATEFORMAT As String
        Dim RAINCLIMSUFFIX As String
        Dim RFEAVGFOLDER As String
        Dim RFEAVGPREFIX As String
        Dim RFEAVGDATEFORMAT As String
        Dim RFEAVGSUFFIX As String

        ''' <summary>
        ''' Time-step flags. ReadLastIRE sets them from the station date format and from the
        ''' column-range keys in the filedetails sub-block, and each of those keys overwrites the
        ''' flags, so the last one in the file wins. At the end of the read, IRE_MONTH can be turned
        ''' into IRE_MONTHTODEKAD.
        ''' </summary>
        Dim IRE_DAY As Boolean
        Dim IRE_PENTAD As Boolean
        Dim IRE_DEKAD As Boolean
        Dim IRE_MONTH As Boolean
        Dim IRE_MONTHTODEKAD As Boolean
        Dim IRE_MONTHGRIDTODEKAD As Boolean

    End Structure

    ''' <summary>
    ''' Describes how to read a station data file and an optional station location file. Column
    ''' numbers read from the file must be greater than 0, and ClearIREstruct sets unread ones to
    ''' -1, so -1 means the column was not given.
    ''' </summary>
    Public Structure RainFileColumnDetails
        Dim StationID_Column As Integer
        Dim Longitude_Column As Integer
        Dim Latitude_Column As Integer
        Dim Altitude_Column As Integer

        ''' <summary>
        ''' Indexed 1 to 36. ClearIREstruct allocates it with upper bound 36 and fills slots 1 to 36
        ''' with -1; slot 0 is never set. Writes from ReadLastIRE depend on that allocation having
        ''' happened first.
        ''' </summary>
        Dim Dekad_Column() As Integer
        Dim Year_Column As Integer
        Dim JulianDay_Column As Integer
        Dim ComboDMYdate_Column As Integer

        ''' <summary>
        ''' Normalised by ReadLastIRE to one character, so callers can split on it directly. The
        ''' default from ClearIREstruct is a comma.
        ''' </summary>
        Dim Delimiter As String
        Dim MissingVal As Integer
        Dim NumHdrLines As Integer
        Dim HeaderRow As Integer

        ''' <summary>
        ''' Settings for a separate file of station locations. They are matched on
        ''' StationLocationFileID_Column, and IgnoreCase decides whether case is ignored when
        ''' comparing IDs.
        ''' </summary>
        Dim StationLocationFile As String
        Dim StnLocnDelimiter As String
        Dim StnLocnMissingVal As Integer
        Dim StnLocnNumHdrLines As Integer
        Dim StationLocationFileID_Column As Integer
        ''' <summary>
        ''' ClearIREstruct sets this to True, so IDs are compared ignoring case unless
        ''' "stnlocnignorecase" says otherwise.
        ''' </summary>
        Public IgnoreCase As Boolean

        ''' <summary>
        ''' Day_Columns (1 to 31), Month_Columns (1 to 12) and Pentad_Columns (1 to 72) follow the
        ''' same 1-based, -1-means-unset rule as Dekad_Column, and ClearIREstruct also allocates
        ''' them.
        ''' </summary>
        Dim Day_Columns() As Integer
        Dim Day_Column As Integer
        Dim Month_Column As Integer
        Dim Month_Columns() As Integer

        Dim Pentad_Column As Integer
        Dim Pentad_Columns() As Integer

        ''' <summary>
        ''' Layout where a header row holds the station names or the years. The First and Last
        ''' columns give the span of data columns, and ReadLastIRE does not check their order.
        ''' </summary>
        Dim StationNamesInHeaderRow As Boolean
        Dim StationDataFirst_Column As Integer
        Dim StationDataLast_Column As Integer
        Dim YearsInHeaderRow As Boolean
        Dim YearDataFirst_Column As Integer
        Dim YearDataLast_Column As Integer

    End Structure

    ''' <summary>
    ''' Parses a dataset definitions file into an array of Datasets, one per "begin dataset" block,
    ''' starting at index 1. Returns Nothing when the file is missing or has no blocks. Each line is
    ''' split by GetSplitInputArray, and GetLoweredInputArray gives a lower-case copy: keys are
    ''' matched against the copy while values come from the split array, so names and paths keep
    ''' their case.
    ''' </summary>
    Public Function ReadDatasetOptionsFile(ByVal datasetsfile As String) As Datasets()
        If Not System.IO.File.Exists(datasetsfile) Then Return Nothing
        ' Opened read-only with FileShare.Read, so other readers can have the file open at the
        ' same time, but not a writer.
        Dim datasetSR As New IO.FileStream(datasetsfile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        Dim alinestream As New IO.StreamReader(datasetSR)
        ' Incremented before each ReDim, so the first dataset goes to index 1. Example: three
        ' blocks give an array with upper bound 3 and an empty element 0.
        Dim arrayindex As Integer = 0
        Dim markerRead As Boolean = False
        Dim ClimDataset() As Datasets = Nothing
        Dim aHolder() As String = Nothing
        markerRead = False
        Dim aZipFTPstruct As ftpZipDataInfo = New ftpZipDataInfo
        Dim anotherHolder() As String = Nothing

        ' Try/Finally with no Catch: a bad value, such as an unknown data type or a non-numeric
        ' missing value, closes both streams and then passes the exception to the caller.
        Try
        Do Until alinestream.EndOfStream
            anotherHolder = GetSplitInputArray(alinestream)
            aHolder = GetLoweredInputArray(anotherHolder)
            ' Only a "begin dataset" line opens a block; any other line outside a block is
            ' skipped.
            If aHolder(0) = "begin" AndAlso aHolder(1) = "dataset" Then
                arrayindex += 1
                ' Grows the array by one element, keeping the entries already read.
                ReDim Preserve ClimDataset(arrayindex)
                If aHolder.GetUpperBound(0) = 2 AndAlso aHolder(2) = "default" Then ClimDataset(arrayindex).IsDefault = True
                markerRead = False
                ' Reads key lines until "end dataset" or end of stream. A file that ends inside a
                ' block still keeps that partly filled dataset.
                Do Until markerRead
                    anotherHolder = GetSplitInputArray(alinestream)
                    aHolder = GetLoweredInputArray(anotherHolder)

                    Select Case aHolder(0)
                        Case "end"
                            ' A different second word, as in a stray "end ftpinfo", is ignored
                            ' here and the block continues.
                            If aHolder(1) = "dataset" Then markerRead = True
                            '==================================================DATASET NAME
                        Case "datasetname"
                            ClimDataset(arrayindex).DatasetName = anotherHolder(1)
                            If ClimDataset(arrayindex).DatasetName = "CHIRPS" Then
                                arrayindex = arrayindex
                            End If
                            '==================================================Data TYPE
                        Case "datatype"
                            ' Enum.Parse with two arguments is case-sensitive. Because the text is
                            ' lowered first, the value must match a ClimateDataType member written
                            ' in lower case, or an exception leaves the function.
                            ClimDataset(arrayindex).DataType = [Enum].Parse(GetType(ClimateDataType), anotherHolder(1).ToLower)
                            '==================================================Datafolder
                        Case "datafolder"
                            ClimDataset(arrayindex).DataFolder = anotherHolder(1)
                            '==================================================dataprefix
                        Case "dataprefix"
                            ClimDataset(arrayindex).DataPrefix = anotherHolder(1)
                            '==================================================region name
                        Case "region"
                            ' Set to empty first, so a "region" line with no value clears any
                            ' earlier region in the same block.
                            ClimDataset(arrayindex).RegionName = "" : If anotherHolder.Length > 1 Then ClimDataset(arrayindex).RegionName = anotherHolder(1)

                        Case "datadateformat"
                            ClimDataset(arrayindex).DataDateFormat = anotherHolder(1)
                        Case "datasuffix"
                            ClimDataset(arrayindex).DataSuffix = anotherHolder(1)
                        Case "datamissingfrom"
                            ' Whole-number values; CInt throws on text, and the exception passes
                            ' to the caller through the Finally.
                            ClimDataset(arrayindex).DataMissingFrom = CInt(anotherHolder(1))
                        Case "datamissingto"
                            ClimDataset(arrayindex).DataMissingTo = CInt(anotherHolder(1))

                        Case "avgdatafolder"
                            ClimDataset(arrayindex).AvgDataFolder = anotherHolder(1)
                        Case "avgdataprefix"
                            ClimDataset(arrayindex).AvgDataPrefix = anotherHolder(1)
                        Case "avgdatadateformat"
                            ClimDataset(arrayindex).AvgDataDateFormat = anotherHolder(1)
                        Case "avgdatasuffix"
                            ClimDataset(arrayindex).AvgDataSuffix = anotherHolder(1)
                        Case "avgdatamissingfrom"
                            ClimDataset(arrayindex).AvgDataMissingFrom = CInt(anotherHolder(1))
                        Case "avgdatamissingto"
                            ClimDataset(arrayindex).AvgDataMissingTo = CInt(anotherHolder(1))

                            '====================================================LOAD ZIP FILE PARAMETERS
                        Case "ftpinfo"
                            ' With a name, ReadFTPzipInfo reads the following lines from the same
                            ' reader up to "end ftpinfo", so this loop continues after that block.
                            If anotherHolder.Length > 1 Then
                                aZipFTPstruct.Name = anotherHolder(1)
                                aZipFTPstruct = ReadFTPzipInfo(anotherHolder(1), alinestream)
                                ClimDataset(arrayindex).ftpzipinfos = aZipFTPstruct
                            Else
                                ' Without a name, nothing is read ahead. The block's own lines
                                ' then come through this loop, where keys such as remotehost match
                                ' no case and its "end ftpinfo" does not end the dataset.
                                aZipFTPstruct.Name = ""
                            End If

                        Case "end"
                            If aHolder(1) = "ftpinfo" Then markerRead = True
                        Case "End Climate"
                            markerRead = True
                    End Select
                    ' Stops the block at end of file, so a missing "end dataset" does not loop
                    ' forever.
                    If alinestream.EndOfStream Then markerRead = True
                Loop
            End If
        Loop

        Finally
        ' Runs on both normal and exceptional exits.
        datasetSR.Close()
        alinestream.Close()
        End Try
        ' Nothing when no "begin dataset" line was found.
        Return ClimDataset
    End Function

    ''' <summary>
    ''' Reads one ftpinfo block, from the line after the named "ftpinfo" line up to "end ftpinfo",
    ''' using the caller's reader. The caller's reader position moves past the block. Each key is
    ''' split by FixLineArguments and matched on a lowered copy, while values are taken from the
    ''' unlowered split.
    ''' </summary>
    Public Function ReadFTPzipInfo(ByVal aholder As String, ByRef dataregionSR As IO.StreamReader) As ftpZipDataInfo
        Dim thisZipFTPstruct As New ftpZipDataInfo
        ' The name comes from the ftpinfo line the caller has already read.
        thisZipFTPstruct.Name = aholder
        Dim anotherHolder() As String
        Dim loweredHolder() As String
        Dim markerRead As Boolean = False
        Do Until markerRead
            ' The parameter is reused to hold each raw line, because finaldirectory below splits
            ' it again.
            aholder = dataregionSR.ReadLine
            anotherHolder = FixLineArguments(aholder, True)
            loweredHolder = GetLoweredInputArray(anotherHolder)

            Select Case loweredHolder(0)
                Case "end"
                    If loweredHolder(1) = "ftpinfo" Then markerRead = True
                Case "remotehost"
                    ' Each key clears its field first, so a key written without a value leaves the
                    ' field empty; when a key repeats, the last occurrence wins.
                    thisZipFTPstruct.ftpInfo.RemoteHost = "" : If anotherHolder.Length > 1 Then thisZipFTPstruct.ftpInfo.RemoteHost = anotherHolder(1)
                Case "remotedirectory"
                    thisZipFTPstruct.ftpInfo.RemoteDirectory = "" : If anotherHolder.Length > 1 Then thisZipFTPstruct.ftpInfo.RemoteDirectory = anotherHolder(1)
                Case "username"
                    thisZipFTPstruct.ftpInfo.Username = "" : If anotherHolder.Length > 1 Then thisZipFTPstruct.ftpInfo.Username = anotherHolder(1)
                Case "password"
                    thisZipFTPstruct.ftpInfo.Password = "" : If anotherHolder.Length > 1 Then thisZipFTPstruct.ftpInfo.Password = anotherHolder(1)
                Case "filedateformat"
                    thisZipFTPstruct.ftpInfo.FileDateFormat = "" : If anotherHolder.Length > 1 Then thisZipFTPstruct.ftpInfo.FileDateFormat = anotherHolder(1)
                Case "fileprefix"
                    ' The prefix is taken only when the line splits into exactly two parts.
                    ' Example: "fileprefix abc" gives "abc", while "fileprefix" or "fileprefix abc
                    ' def" leaves it empty.
                    thisZipFTPstruct.ftpInfo.FilePrefix = "" : If anotherHolder.Length > 1 Then If anotherHolder.GetUpperBound(0) = 1 Then thisZipFTPstruct.ftpInfo.FilePrefix = anotherHolder(1)
                Case "filesuffix"
                    thisZipFTPstruct.ftpInfo.FileSuffix = "" : If anotherHolder.Length > 1 Then If anotherHolder.GetUpperBound(0) = 1 Then thisZipFTPstruct.ftpInfo.FileSuffix = anotherHolder(1)
                Case "uncompresseddataformat"
                    thisZipFTPstruct.zipInfo.UncompressedDataFormat = "" : If anotherHolder.Length > 1 Then thisZipFTPstruct.zipInfo.UncompressedDataFormat = anotherHolder(1)
                Case "uncompresseddataprojection"
                    thisZipFTPstruct.zipInfo.UncompressedDataProjection = "" : If anotherHolder.Length > 1 Then thisZipFTPstruct.zipInfo.UncompressedDataProjection = anotherHolder(1)
                Case "uncompresseddatadateformat"
                    thisZipFTPstruct.zipInfo.UncompressedDataDateFormat = "" : If anotherHolder.Length > 1 Then thisZipFTPstruct.zipInfo.UncompressedDataDateFormat = anotherHolder(1)
                Case "uncompresseddataprefix"
                    thisZipFTPstruct.zipInfo.UncompressedDataPrefix = "" : If anotherHolder.Length > 1 Then If anotherHolder.GetUpperBound(0) = 1 Then thisZipFTPstruct.zipInfo.UncompressedDataPrefix = anotherHolder(1)
                Case "uncompresseddatasuffix"
                    thisZipFTPstruct.zipInfo.UncompressedDataSuffix = "" : If anotherHolder.Length > 1 Then If anotherHolder.GetUpperBound(0) = 1 Then thisZipFTPstruct.zipInfo.UncompressedDataSuffix = anotherHolder(1)
                Case "finaldateformat"
                    ' Both statements after Then run only when a value is present, so
                    ' Data_Duration is derived by GetDataDuration from the same format text.
                    thisZipFTPstruct.zipInfo.FinalDataDateFormat = "" : If anotherHolder.Length > 1 Then thisZipFTPstruct.zipInfo.FinalDataDateFormat = anotherHolder(1) : thisZipFTPstruct.zipInfo.Data_Duration = GetDataDuration(anotherHolder(1))
                Case "finaldataset"
                    thisZipFTPstruct.zipInfo.FinalDataset = "" : If anotherHolder.Length > 1 Then thisZipFTPstruct.zipInfo.FinalDataset = anotherHolder(1)
                Case "finaldirectory"
                    ' Unlike the other keys, this does not clear the field first. It keeps two
                    ' forms of the value: the split from FixLineArguments with True and the second
                    ' part of a second split with False.
                    If anotherHolder.Length > 1 Then thisZipFTPstruct.zipInfo.FinalDataDirectory = anotherHolder(1) : thisZipFTPstruct.zipInfo.FinalDataDirActualTextRead = FixLineArguments(aholder, False)(1)
                Case "finalprefix"
                    thisZipFTPstruct.zipInfo.FinalDataPrefix = "" : If anotherHolder.Length > 1 Then If anotherHolder.GetUpperBound(0) = 1 Then thisZipFTPstruct.zipInfo.FinalDataPrefix = anotherHolder(1)
                Case "finalsuffix"
                    thisZipFTPstruct.zipInfo.FinalDataSuffix = "" : If anotherHolder.Length > 1 Then If anotherHolder.GetUpperBound(0) = 1 Then thisZipFTPstruct.zipInfo.FinalDataSuffix = anotherHolder(1)
                Case "datascalefactor"
                    ' A missing or non-positive-looking entry stays 0.0 here and becomes 1.0 after
                    ' the loop. A value CDbl cannot read throws out of the function and out of
                    ' ReadDatasetOptionsFile.
                    thisZipFTPstruct.zipInfo.DataScaleFactor = 0.0 : If anotherHolder.Length > 1 Then If anotherHolder.GetUpperBound(0) = 1 Then thisZipFTPstruct.zipInfo.DataScaleFactor = CDbl(anotherHolder(1))
                Case "dataparameter"
                    thisZipFTPstruct.zipInfo.DataParameter = "" : If anotherHolder.Length > 1 Then If anotherHolder.GetUpperBound(0) = 1 Then thisZipFTPstruct.zipInfo.DataParameter = anotherHolder(1)
                Case "dekadalftpregion"
                    thisZipFTPstruct.zipInfo.DekadalFTPregion = "" : If anotherHolder.Length > 1 Then If anotherHolder.GetUpperBound(0) = 1 Then thisZipFTPstruct.zipInfo.DekadalFTPregion = anotherHolder(1)
                Case "createdekadalimage"
                    ' CBool accepts "true" and "false" in any case, or a number where 0 means
                    ' False; any other text throws.
                    thisZipFTPstruct.zipInfo.CreateDekadalImage = False : If anotherHolder.Length > 1 Then If anotherHolder.GetUpperBound(0) = 1 Then thisZipFTPstruct.zipInfo.CreateDekadalImage = CBool(anotherHolder(1))
                Case "pentadalftpregion"
                    thisZipFTPstruct.zipInfo.PentadalFTPregion = "" : If anotherHolder.Length > 1 Then If anotherHolder.GetUpperBound(0) = 1 Then thisZipFTPstruct.zipInfo.PentadalFTPregion = anotherHolder(1)
                Case "createpentadalimage"
                    thisZipFTPstruct.zipInfo.CreatePentadalImage = False : If anotherHolder.Length > 1 Then If anotherHolder.GetUpperBound(0) = 1 Then thisZipFTPstruct.zipInfo.CreatePentadalImage = CBool(anotherHolder(1))


            End Select
            ' Ends the block at end of file if "end ftpinfo" is missing.
            If dataregionSR.EndOfStream Then markerRead = True
        Loop

        ' 0.0 is the marker for not set. Example: no datascalefactor line gives 1.0, so values are
        ' left unscaled.
        If thisZipFTPstruct.zipInfo.DataScaleFactor = 0.0 Then thisZipFTPstruct.zipInfo.DataScaleFactor = 1.0
        ' Makes the directory end in a backslash so a file name can be appended. Example: "D:\out"
        ' becomes "D:\out\". An empty value is left empty.
        If thisZipFTPstruct.zipInfo.FinalDataDirectory <> "" AndAlso Not thisZipFTPstruct.zipInfo.FinalDataDirectory.EndsWith("\") Then thisZipFTPstruct.zipInfo.FinalDataDirectory = thisZipFTPstruct.zipInfo.FinalDataDirectory & "\"
        Return thisZipFTPstruct
    End Function

    ''' <summary>
    ''' Reads GeoCLIMlastIRE.txt from ProgramSettings into a fresh IREstruct. It clears defaults
    ''' first, then handles one key per line until an end line, with a nested "begin filedetails"
    ''' sub-block for the station file layout. Every value is checked, and a bad one appends text to
    ''' ErrorMessage. After any line that leaves ErrorMessage non-empty, the message is shown and
    ''' the function exits, returning a default IREstruct rather than the partly read one.
    ''' </summary>
    Public Function ReadLastIRE() As IREstruct
        Dim IRE As IREstruct
        ' Must come first: it allocates the column arrays the filedetails keys write into and
        ' restores the Shared settings, so values from an earlier read do not leak into this one.
        ClearIREstruct(IRE)


        Dim lineRead As String
        Dim tempholder As String = (Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)) & "\GeoCLIM\ProgramSettings\GeoCLIMlastIRE.txt"
        ' Returning Nothing from a Structure function gives a default IREstruct, whose column
        ' arrays are Nothing. The Shared values have already been reset by the call above.
        If Not System.IO.File.Exists(tempholder) Then Return Nothing
        Dim afunctionstream As New IO.StreamReader(tempholder)
        ' The Finally closes the reader on every exit, including the early Exit Function calls and
        ' the Return below.
        Try
        Dim LatestRD2_D As String
        Dim LatestRD2_Ytd As String
        Dim aLon As String
        Dim aLat As String
        Dim AREAOFINTEREST As String
        ErrorMessage = ""
        ' This first line is only checked against the end markers, never parsed, so it can carry a
        ' heading line that opens the settings.
        lineRead = afunctionstream.ReadLine
        Dim aHolder() As String
        Dim anotherHolder() As String
        Dim adata As String

        ' The loop ends only after one of these end lines is read. That end line is itself parsed
        ' once first, where "end" matches no case.
        Do Until lineRead.ToLower.Trim.Equals("end ire") Or lineRead.ToLower.Trim.Equals("end iregeoclim") Or lineRead.ToLower.Trim.Equals("end interpolate") Or lineRead.ToLower.Trim.Equals("end interpolategeoclim") Or lineRead.ToLower.Trim.Equals("end validaterfe")
            lineRead = afunctionstream.ReadLine
            anotherHolder = FixLineArguments(lineRead, True)
            ' Exit Function returns the function's implicit result, which was never assigned, so
            ' the caller gets a default IREstruct; ErrorMessage keeps the text.
            If ErrorMessage <> "" Then MsgBox(ErrorMessage, MsgBoxStyle.Critical) : Exit Function
            ' A lower-case copy of the split line. Values are read from this copy, so prefixes,
            ' suffixes, paths and date formats are all stored in lower case.
            ReDim aHolder(anotherHolder.GetUpperBound(0))
            For i As Integer = 0 To anotherHolder.GetUpperBound(0)
                aHolder(i) = anotherHolder(i).ToLower
            Next
            adata = aHolder(0).ToLower
            Select Case adata
                Case "multistationfile"
                    'READ THE MULTI FORMAT STATION FILE IN THE INCLUSIVE/ EXCLUSIVE FILE PROVIDED
                    LatestRD2_D = GetParamValue("multistationfile", aHolder, "ire")
                    ' In VB, comparing a String with = Nothing is true for both Nothing and "", so
                    ' an empty value counts as not given and the key is skipped.
                    If Not LatestRD2_D = Nothing Then
                        If IO.File.Exists(LatestRD2_D) Then
                            IRE.MULTISTATIONFILE = LatestRD2_D
                        Else
                            ' The path is stored even when the file is missing, so the caller sees
                            ' what was asked for, but the recorded error ends the read after this
                            ' line.
                            IRE.MULTISTATIONFILE = LatestRD2_D
                            ErrorMessage += "multistationfile Error" & vbNewLine
                            ErrorMessage += "The multistationfile " & LatestRD2_D & " does not exist" & vbNewLine
                        End If
                    End If

                Case "begin"
                    LatestRD2_D = GetParamValue("begin", aHolder, "ire")
                    ' Only "begin filedetails" opens the sub-block; any other begin line is
                    ' ignored.
                    If LatestRD2_D = "filedetails" Then
                        ' Reads sub-block lines until "end filedetails", handling each the same
                        ' way as the outer loop: split, lower-case copy, then key dispatch.
                        Do Until lineRead.ToLower.Trim.Equals("end filedetails")
                            lineRead = afunctionstream.ReadLine
                            anotherHolder = FixLineArguments(lineRead, True)
                            If ErrorMessage <> "" Then MsgBox(ErrorMessage, MsgBoxStyle.Critical) : Exit Function
                            ReDim aHolder(anotherHolder.GetUpperBound(0))
                            For i As Integer = 0 To anotherHolder.GetUpperBound(0)
                                aHolder(i) = anotherHolder(i).ToLower
                            Next

                            Select Case aHolder(0).ToLower
                                Case "delimiter"
                                    LatestRD2_D = GetParamValue("delimiter", aHolder, "ire filedetails")
                                    If Not LatestRD2_D = Nothing Then
                                        ' Accepts both the word and the character. Example: "tab"
                                        ' stores vbTab and "comma" stores ",". A token not in this
                                        ' list adds an error.
                                        If LatestRD2_D = "space" Or LatestRD2_D = "comma" Or LatestRD2_D = "semicolon" Or LatestRD2_D = " " Or LatestRD2_D = "," Or LatestRD2_D = ";" Or LatestRD2_D = "tab" Then
                                            Select Case LatestRD2_D
                                                Case "space", " "
                                                    IRE.MULTISTATIONFILEDETAILS.Delimiter = " "
                                                Case "comma", ","
                                                    IRE.MULTISTATIONFILEDETAILS.Delimiter = ","
                                                Case "semicolon", ";"
                                                    IRE.MULTISTATIONFILEDETAILS.Delimiter = ";"
                                                Case "tab"
                                                    IRE.MULTISTATIONFILEDETAILS.Delimiter = vbTab
                                            End Select
                                        Else
                                            ErrorMessage += "stationfiledetails Error" & vbNewLine
                                            ErrorMessage += "The delimiter " & LatestRD2_D & " is not valid" & vbNewLine
                                        End If
                                    Else
                                        ErrorMessage += "stationfiledetails Error" & vbNewLine
                                        ErrorMessage += "The delimiter " & LatestRD2_D & " is not valid" & vbNewLine
                                    End If

                                Case "missingval"
                                    LatestRD2_D = GetParamValue("missingval", aHolder, "ire filedetails")
                                    If LatestRD2_D <> Nothing Then
                                        Try
                                            ' CInt rounds text such as "2.5", using banker's
                                            ' rounding to 2, and throws on non-numeric text, which
                                            ' the Catch reports.
                                            IRE.MULTISTATIONFILEDETAILS.MissingVal = CInt(LatestRD2_D)
                                        Catch ex As Exception
                                            ErrorMessage += "stationfiledetails Error" & vbNewLine
                                            ErrorMessage += "The missingvalue " & LatestRD2_D & " is not valid" & vbNewLine
                                        End Try
                                    Else
                                        ErrorMessage += "stationfiledetails Error" & vbNewLine
                                        ErrorMessage += "No missing value was specified" & vbNewLine
                                    End If
                                Case "numhdrlines"
                                    LatestRD2_D = GetParamValue("numhdrlines", aHolder, "ire filedetails")
                                    If LatestRD2_D <> Nothing Then
                                        Try
                                            ' Zero is allowed, meaning no header lines.
                                            If CInt(LatestRD2_D) >= 0 Then
                                                IRE.MULTISTATIONFILEDETAILS.NumHdrLines = CInt(LatestRD2_D)
                                            Else
                                                ErrorMessage += "stationfiledetails Error" & vbNewLine
                                                ErrorMessage += "The numhdrlines value cannot be less than 0" & vbNewLine
                                            End If
                                        Catch ex As Exception
                                            ErrorMessage += "stationfiledetails Error" & vbNewLine
                                            ErrorMessage += "The numhdrlines " & LatestRD2_D & " is not valid" & vbNewLine
                                        End Try
                                    Else
                                        ErrorMessage += "stationfiledetails Error" & vbNewLine
                                        ErrorMessage += "No numhdrlines value was specified" & vbNewLine
                                    End If
                                Case "stnidcol"
                                    LatestRD2_D = GetParamValue("stnidcol", aHolder, "ire filedetails")
                                    If LatestRD2_D <> Nothing Then
                                        Try
                                            ' Column numbers must be 1 or more; 0 and negative
                                            ' values are reported.
                                            If CInt(LatestRD2_D) > 0 Then
                                                IRE.MULTISTATIONFILEDETAILS.StationID_Column = CInt(LatestRD2_D)
                                            Else
                                                ErrorMessage += "stationfiledetails Error" & vbNewLine
                                                ErrorMessage += "The stnidcol value must be greater than 0" & vbNewLine
                                            End If
                                        Catch ex As Exception
                                            ErrorMessage += "stationfiledetails Error" & vbNewLine
                                            ErrorMessage += "The stnidcol " & LatestRD2_D & " is not valid" & vbNewLine
                                        End Try
                                    Else
                                        ErrorMessage += "stationfiledetails Error" & vbNewLine
                                        ErrorMessage += "No stnidcol value was specified" & vbNewLine
                                    End If

                                Case "jdaycol"
                                    LatestRD2_D = GetParamValue("jdaycol", aHolder, "ire filedetails")
                                    If LatestRD2_D <> Nothing Then
                                        Try
                                            If CInt(LatestRD2_D) > 0 Then
                                                IRE.MULTISTATIONFILEDETAILS.JulianDay_Column = CInt(LatestRD2_D)
                                            Else
                                                ErrorMessage += "stationfiledetails Error" & vbNewLine
                                                ErrorMessage += "The jdaycol value must be greater than 0" & vbNewLine
                                            End If
                                        Catch ex As Exception
                                            ErrorMessage += "stationfiledetails Error" & vbNewLine
                                            ErrorMessage += "The jdaycol " & LatestRD2_D & " is not valid" & vbNewLine
                                        End Try
                                    Else
                                        ErrorMessage += "stationfiledetails Error" & vbNewLine
                                        ErrorMessage += "No jdaycol value was specified" & vbNewLine
                                    End If

                                Case "dmydatecol"
                                    LatestRD2_D = GetParamValue("dmydatecol", aHolder, "ire filedetails")
                                    If LatestRD2_D <> Nothing Then
                                        Try
                                            If CInt(LatestRD2_D) > 0 Then
                                                IRE.MULTISTATIONFILEDETAILS.ComboDMYdate_Column = CInt(LatestRD2_D)
                                            Else
                                                ErrorMessage += "stationfiledetails Error" & vbNewLine
                                                ErrorMessage += "The dmydatecol value must be greater than 0" & vbNewLine
                                            End If
                                        Catch ex As Exception
                                            ErrorMessage += "stationfiledetails Error" & vbNewLine
                                            ErrorMessage += "The dmydatecol " & LatestRD2_D & " is not valid" & vbNewLine
                                        End Try
                                    Else
                                        ErrorMessage += "stationfiledetails Error" & vbNewLine
                                        ErrorMessage += "No dmydatecol value was specified" & vbNewLine
                                    End If

                                Case "longcol"
                                    LatestRD2_D = GetParamValue("longcol", aHolder, "ire filedetails")
                                    If LatestRD2_D <> Nothing Then
                                        Try
                                            If CInt(LatestRD2_D) > 0 Then
                                                IRE.MULTISTATIONFILEDETAILS.Longitude_Column = CInt(LatestRD2_D)
                                            Else
                                                ErrorMessage += "stationfiledetails Error" & vbNewLine
                                                ErrorMessage += "The longcol value must be greater than 0" & vbNewLine
                                            End If
                                        Catch ex As Exception
                                            ErrorMessage += "stationfiledetails Error" & vbNewLine
                                            ErrorMessage += "The longcol " & LatestRD2_D & " is not valid" & vbNewLine
                                        End Try
                                    Else
                                        ErrorMessage += "stationfiledetails Error" & vbNewLine
                                        ErrorMessage += "No longcol value was specified" & vbNewLine
                                    End If

                                Case "latcol"
                                    LatestRD2_D = GetParamValue("latcol", aHolder, "ire filedetails")
                                    If LatestRD2_D <> Nothing Then
                                        Try
                                            If CInt(LatestRD2_D) > 0 Then
                                                IRE.MULTISTATIONFILEDETAILS.Latitude_Column = CInt(LatestRD2_D)
                                            Else
                                                ErrorMessage += "stationfiledetails Error" & vbNewLine
                                                ErrorMessage += "The latcol value must be greater than 0" & vbNewLine
                                            End If
                                        Catch ex As Exception
                                            ErrorMessage += "stationfiledetails Error" & vbNewLine
                                            ErrorMessage += "The latcol " & LatestRD2_D & " is not valid" & vbNewLine
                                        End Try
                                    Else
                                        ErrorMessage += "stationfiledetails Error" & vbNewLine
                                        ErrorMessage += "No latcol value was specified" & vbNewLine
                                    End If

                                Case "altcol"
                                    LatestRD2_D = GetParamValue("altcol", aHolder, "ire filedetails")
                                    If LatestRD2_D <> Nothing Then
                                        Try
                                            If CInt(LatestRD2_D) > 0 Then
                                                IRE.MULTISTATIONFILEDETAILS.Altitude_Column = CInt(LatestRD2_D)
                                            Else
                                                ErrorMessage += "stationfiledetails Error" & vbNewLine
                                                ErrorMessage += "The altcol value must be greater than 0" & vbNewLine
                                            End If
                                        Catch ex As Exception
                                            ErrorMessage += "stationfiledetails Error" & vbNewLine
                                            ErrorMessage += "The altcol " & LatestRD2_D & " is not valid" & vbNewLine
                                        End Try
                                    Else
                                        ErrorMessage += "stationfiledetails Error" & vbNewLine
                                        ErrorMessage += "No altcol value was specified" & vbNewLine
                                    End If

                                Case "yearcol"
                                    LatestRD2_D = GetParamValue("yearcol", aHolder, "ire filedetails")
                                    If LatestRD2_D <> Nothing Then
                                        Try
                                            If CInt(LatestRD2_D) > 0 Then
                                                IRE.MULTISTATIONFILEDETAILS.Year_Column = CInt(LatestRD2_D)
                                            Else
                                                ErrorMessage += "stationfiledetails Error" & vbNewLine
                                                ErrorMessage += "The yearcol value must be greater than 0" & vbNewLine
                                            End If
                                        Catch ex As Exception
                                            ErrorMessage += "stationfiledetails Error" & vbNewLine
                                            ErrorMessage += "The yearcol " & LatestRD2_D & " is not valid" & vbNewLine
                                        End Try
                                    Else
                                        ErrorMessage += "stationfiledetails Error" & vbNewLine
                                        ErrorMessage += "No yearcol value was specified" & vbNewLine
                                    End If

                                Case "monthcol"
                                    LatestRD2_D = GetParamValue("monthcol", aHolder, "ire filedetails")
                                    If LatestRD2_D <> Nothing Then
                                        Try
                                            If CInt(LatestRD2_D) > 0 Then
                                                IRE.MULTISTATIONFILEDETAILS.Month_Column = CInt(LatestRD2_D)
                                            Else
                                                ErrorMessage += "stationfiledetails Error" & vbNewLine
                                                ErrorMessage += "The monthcol value must be greater than 0" & vbNewLine
                                            End If
                                        Catch ex As Exception
                                            ErrorMessage += "stationfiledetails Error" & vbNewLine
                                            ErrorMessage += "The monthcol " & LatestRD2_D & " is not valid" & vbNewLine
                                        End Try
                                    Else
                                        ErrorMessage += "stationfiledetails Error" & vbNewLine
                                        ErrorMessage += "No monthcol value was specified" & vbNewLine
                                    End If

                                Case "stnlocnfile"
                                    LatestRD2_D = GetParamValue("stnlocnfile", aHolder, "ire filedetails")
                                    If Not LatestRD2_D = Nothing Then
                                        Try
                                            ' Only an existing file is accepted; a path that
                                            ' cannot be tested ends in the Catch with the same
                                            ' message.
                                            If IO.File.Exists(LatestRD2_D) Then
                                                IRE.MULTISTATIONFILEDETAILS.StationLocationFile = LatestRD2_D
                                            Else
                                                ErrorMessage += "stationfiledetails Error" & vbNewLine
                                                ErrorMessage += "The stnlocnfile specified: " & LatestRD2_D & " does not exist " & vbNewLine

                                            End If
                                        Catch ex As Exception
                                            ErrorMessage += "stationfiledetails Error" & vbNewLine
                                            ErrorMessage += "The stnlocnfile specified: " & LatestRD2_D & " does not exist " & vbNewLine
                                        End Try
                                    Else
                                        ErrorMessage += "stationfiledetails Error" & vbNewLine
                                        ErrorMessage += "No stnlocnfile was specified" & vbNewLine
                                    End If

                                Case "stnlocndelimiter"
                                    LatestRD2_D = GetParamValue("stnlocndelimiter", aHolder, "ire filedetails")
                                    If Not LatestRD2_D = Nothing Then
                                        If LatestRD2_D = "space" Or LatestRD2_D = "comma" Or LatestRD2_D = "semicolon" Or LatestRD2_D = " " Or LatestRD2_D = "," Or LatestRD2_D = ";" Or LatestRD2_D = "tab" Then
                                            Select Case LatestRD2_D
                                                Case "space", " "
                                                    IRE.MULTISTATIONFILEDETAILS.StnLocnDelimiter = " "
                                                Case "comma", ","
                                                    IRE.MULTISTATIONFILEDETAILS.StnLocnDelimiter = ","
                                                Case "semicolon", ";"
                                                    IRE.MULTISTATIONFILEDETAILS.StnLocnDelimiter = ";"
                                                Case "tab"
                                                    IRE.MULTISTATIONFILEDETAILS.StnLocnDelimiter = vbTab
                                            End Select
                                        Else
                                            ErrorMessage += "stationfiledetails Error" & vbNewLine
                                            ErrorMessage += "The stnlocndelimiter " & LatestRD2_D & " is not valid" & vbNewLine
                                        End If
                                    Else
                                        ErrorMessage += "stationfiledetails Error" & vbNewLine
                                        ErrorMessage += "The stnlocndelimiter " & LatestRD2_D & " is not valid" & vbNewLine
                                    End If

                                Case "stnlocnmissingval"
                                    LatestRD2_D = GetParamValue("stnlocnmissingval", aHolder, "ire filedetails")
                                    If LatestRD2_D <> Nothing Then
                                        Try
                                            IRE.MULTISTATIONFILEDETAILS.StnLocnMissingVal = CInt(LatestRD2_D)
                                        Catch ex As Exception
                                            ErrorMessage += "stationfiledetails Error" & vbNewLine
                                            ErrorMessage += "The stnlocnmissingvalue " & LatestRD2_D & " is not valid" & vbNewLine
                                        End Try
                                    Else
                                        ErrorMessage += "stationfiledetails Error" & vbNewLine
                                        ErrorMessage += "No stnlocnmissing value was specified" & vbNewLine
                                    End If

                                Case "stnlocnnumhdrlines"
                                    LatestRD2_D = GetParamValue("stnlocnnumhdrlines", aHolder, "ire filedetails")
                                    If LatestRD2_D <> Nothing Then
                                        Try
                                            If CInt(LatestRD2_D) >= 0 Then
                                                IRE.MULTISTATIONFILEDETAILS.StnLocnNumHdrLines = CInt(LatestRD2_D)
                                            Else
                                                ErrorMessage += "stationfiledetails Error" & vbNewLine
                                                ErrorMessage += "The stnlocnnumhdrlines value cannot be less than 0" & vbNewLine
                                            End If
                                        Catch ex As Exception
                                            ErrorMessage += "stationfiledetails Error" & vbNewLine
                                            ErrorMessage += "The stnlocnnumhdrlines " & LatestRD2_D & " is not valid" & vbNewLine
                                        End Try
                                    Else
                                        ErrorMessage += "stationfiledetails Error" & vbNewLine
                                        ErrorMessage += "No stnlocnnumhdrlines value was specified" & vbNewLine
                                    End If

                                Case "stnlocnidcol"
                                    LatestRD2_D = GetParamValue("stnlocnidcol", aHolder, "ire filedetails")
                                    If LatestRD2_D <> Nothing Then
                                        Try
                                            If CInt(LatestRD2_D) > 0 Then
                                                IRE.MULTISTATIONFILEDETAILS.StationLocationFileID_Column = CInt(LatestRD2_D)
                                            Else
                                                ErrorMessage += "stationfiledetails Error" & vbNewLine
                                                ErrorMessage += "The stnlocnidcol value must be greater than 0" & vbNewLine
                                            End If
                                        Catch ex As Exception
                                            ErrorMessage += "stationfiledetails Error" & vbNewLine
                                            ErrorMessage += "The stnlocnidcol " & LatestRD2_D & " is not valid" & vbNewLine
                                        End Try
                                    Else
                                        ErrorMessage += "stationfiledetails Error" & vbNewLine
                                        ErrorMessage += "No stnlocnidcol value was specified" & vbNewLine
                                    End If

                                Case "stnlocnignorecase"
                                    LatestRD2_D = GetParamValue("stnlocnignorecase", aHolder, "ire filedetails")
                                    If LatestRD2_D <> Nothing Then
                                        Try
                                            ' CBool takes "true", "false" or a number; any other
                                            ' text is reported as not valid.
                                            IRE.MULTISTATIONFILEDETAILS.IgnoreCase = CBool(LatestRD2_D)
                                        Catch ex As Exception
                                            ErrorMessage += "stationfiledetails Error" & vbNewLine
                                            ErrorMessage += "The stnlocnignorecase " & LatestRD2_D & " is not valid" & vbNewLine
                                        End Try
                                    Else
                                        ErrorMessage += "stationfiledetails Error" & vbNewLine
                                        ErrorMessage += "No stnlocnignorecase value was specified" & vbNewLine
                                    End If

                                Case "namesinheaderrow"
                                    LatestRD2_D = GetParamValue("namesinheaderrow", aHolder, "ire filedetails")
                                    If LatestRD2_D <> Nothing Then
                                        Try
                                            IRE.MULTISTATIONFILEDETAILS.StationNamesInHeaderRow = CBool(LatestRD2_D)
                                        Catch ex As Exception
                                            ErrorMessage += "namesinheaderrow Error" & vbNewLine
                                            ErrorMessage += "The namesinheaderrow " & LatestRD2_D & " is not valid" & vbNewLine
                                        End Try
                                    Else
                                        ErrorMessage += "filedetails Error" & vbNewLine
                                        ErrorMessage += "No namesinheaderrow value was specified" & vbNewLine
                                    End If

                                Case "yearsinheaderrow"
                                    LatestRD2_D = GetParamValue("yearsinheaderrow", aHolder, "ire filedetails")
                                    If LatestRD2_D <> Nothing Then
                                        Try
                                            IRE.MULTISTATIONFILEDETAILS.YearsInHeaderRow = CBool(LatestRD2_D)
                                        Catch ex As Exception
                                            ErrorMessage += "yearsinheaderrow Error" & vbNewLine
                                            ErrorMessage += "The yearsinheaderrow " & LatestRD2_D & " is not valid" & vbNewLine
                                        End Try
                                    Else
                                        ErrorMessage += "filedetails Error" & vbNewLine
                                        ErrorMessage += "No yearsinheaderrow value was specified" & vbNewLine
                                    End If

                                Case "headerrow"
                                    LatestRD2_D = GetParamValue("headerrow", aHolder, "ire filedetails")
                                    If LatestRD2_D <> Nothing Then
                                        Try
                                            ' No range check, so any whole number, including 0 or
                                            ' a negative, is stored.
                                            IRE.MULTISTATIONFILEDETAILS.HeaderRow = CInt(LatestRD2_D)
                                        Catch ex As Exception
                                            ErrorMessage += "headerrow Error" & vbNewLine
                                            ErrorMessage += "The headerrow " & LatestRD2_D & " is not valid" & vbNewLine
                                        End Try
                                    Else
                                        ErrorMessage += "filedetails Error" & vbNewLine
                                        ErrorMessage += "No headerrow value was specified" & vbNewLine
                                    End If

                                Case "dek01to36cols"
                                    LatestRD2_D = GetParamValue("dek01to36cols", aHolder, "ire filedetails")
                                    LatestRD2_Ytd = Get2ndParamValue("dek01to36cols", aHolder, "ire filedetails")
                                    If LatestRD2_D <> Nothing And LatestRD2_Ytd <> Nothing Then
                                        Try
                                            If CInt(LatestRD2_D) > 0 And CInt(LatestRD2_Ytd) > 0 Then
                                                ' First and last must be 35 apart, covering 36
                                                ' consecutive columns. Example: "dek01to36cols 5 40"
                                                ' gives Dekad_Column(1) = 5 and Dekad_Column(36) =
                                                ' 40, and switches the run to dekadal.
                                                If CInt(LatestRD2_Ytd) - CInt(LatestRD2_D) = 35 Then
                                                    IRE.IRE_DAY = False
                                                    IRE.IRE_DEKAD = True
                                                    IRE.IRE_MONTH = False
                                                    IRE.IRE_PENTAD = False

                                                    For i = 1 To 36
                                                        IRE.MULTISTATIONFILEDETAILS.Dekad_Column(i) = CInt(LatestRD2_D) + i - 1
                                                    Next
                                                Else
                                                    ErrorMessage += "stationfiledetails Error" & vbNewLine
                                                    ErrorMessage += "The dek01to36cols values must have a difference of 36" & vbNewLine
                                                End If
                                            Else
                                                ' A non-positive pair is an error only when neither
                                                ' value is -1. Example: "-1 20" is skipped silently
                                                ' and the columns stay -1, while "0 35" is reported.
                                                If Not CInt(LatestRD2_D) = -1 And Not CInt(LatestRD2_Ytd) = -1 Then
                                                    ErrorMessage += "stationfiledetails Error" & vbNewLine
                                                    ErrorMessage += "The dek01to36cols values must be greater than 0" & vbNewLine
                                                End If
                                            End If
                                        Catch ex As Exception
                                            ErrorMessage += "stationfiledetails Error" & vbNewLine
                                            ErrorMessage += "The dek01to36cols value " & LatestRD2_D & " or " & LatestRD2_Ytd & " is not valid" & vbNewLine
                                        End Try
                                    Else
                                        ErrorMessage += "stationfiledetails Error" & vbNewLine
                                        ErrorMessage += "At least one of the dek01to36cols values was not specified" & vbNewLine
                                    End If

                                Case "pentad01to72cols"
                                    LatestRD2_D = GetParamValue("pentad01to72cols", aHolder, "ire filedetails")
                                    LatestRD2_Ytd = Get2ndParamValue("pentad01to72cols", aHolder, "ire filedetails")
                                    If LatestRD2_D <> Nothing And LatestRD2_Ytd <> Nothing Then
                                        Try
                                            If CInt(LatestRD2_D) > 0 And CInt(LatestRD2_Ytd) > 0 Then
                                                ' 72 columns need a gap of 71. Example: 10 and 81
                                                ' fill Pentad_Columns(1 to 72) with 10 to 81. This
                                                ' range also clears IRE_MONTHTODEKAD.
                                                If CInt(LatestRD2_Ytd) - CInt(LatestRD2_D) = 71 Then
                                                    IRE.IRE_DAY = False
                                                    IRE.IRE_DEKAD = False
                                                    IRE.IRE_MONTH = False
                                                    IRE.IRE_PENTAD = True
                                                    IRE.IRE_MONTHTODEKAD = False

                                                    For i = 1 To 72
                                                        IRE.MULTISTATIONFILEDETAILS.Pentad_Columns(i) = CInt(LatestRD2_D) + i - 1
                                                    Next
                                                Else
                                                    ErrorMessage += "stationfiledetails Error" & vbNewLine
                                                    ErrorMessage += "The pentad01to72cols values must have a difference of 72" & vbNewLine
                                                End If
                                            Else
                                                If Not CInt(LatestRD2_D) = -1 And Not CInt(LatestRD2_Ytd) = -1 Then
                                                    ErrorMessage += "stationfiledetails Error" & vbNewLine
                                                    ErrorMessage += "The pentad01to72cols values must be greater than 0" & vbNewLine
                                                End If
                                            End If
                                        Catch ex As Exception
                                            ErrorMessage += "stationfiledetails Error" & vbNewLine
                                            ErrorMessage += "The pentad01to72cols value " & LatestRD2_D & " or " & LatestRD2_Ytd & " is not valid" & vbNewLine
                                        End Try
                                    Else
                                        ErrorMessage += "stationfiledetails Error" & vbNewLine
                                        ErrorMessage += "At least one of the pentad01to72cols values was not specified" & vbNewLine
                                    End If

                                Case "day01to31cols"
                                    LatestRD2_D = GetParamValue("day01to31cols", aHolder, "ire filedetails")
                                    LatestRD2_Ytd = Get2ndParamValue("day01to31cols", aHolder, "ire filedetails")
                                    If LatestRD2_D <> Nothing And LatestRD2_Ytd <> Nothing Then
                                        Try
                                            If CInt(LatestRD2_D) > 0 And CInt(LatestRD2_Ytd) > 0 Then
                                                ' 31 columns need a gap of 30. Example: 3 and 33
                                                ' fill Day_Columns(1 to 31) with 3 to 33 and switch
                                                ' the run to daily.
                                                If CInt(LatestRD2_Ytd) - CInt(LatestRD2_D) = 30 Then
                                                    IRE.IRE_DAY = True
                                                    IRE.IRE_DEKAD = False
                                                    IRE.IRE_MONTH = False
                                                    IRE.IRE_PENTAD = False
                                                    IRE.IRE_MONTHTODEKAD = False

                                                    For i = 1 To 31
                                                        IRE.MULTISTATIONFILEDETAILS.Day_Columns(i) = CInt(LatestRD2_D) + i - 1
                                                    Next
                                                Else
                                                    ErrorMessage += "stationfiledetails Error" & vbNewLine
                                                    ErrorMessage += "The day01to31cols values must have a difference of 36" & vbNewLine
                                                End If
                                            Else
                                                If Not CInt(LatestRD2_D) = -1 And Not CInt(LatestRD2_Ytd) = -1 Then
                                                    ErrorMessage += "stationfiledetails Error" & vbNewLine
                                                    ErrorMessage += "The day01to31cols values must be greater than 0" & vbNewLine
                                                End If
                                            End If
                                        Catch ex As Exception
                                            ErrorMessage += "stationfiledetails Error" & vbNewLine
                                            ErrorMessage += "The day01to31cols value " & LatestRD2_D & " or " & LatestRD2_Ytd & " is not valid" & vbNewLine
                                        End Try
                                    Else
                                        ErrorMessage += "stationfiledetails Error" & vbNewLine
                                        ErrorMessage += "At least one of the dek01to36cols values was not specified" & vbNewLine
                                    End If

                                Case "month01to12cols"
                                    LatestRD2_D = GetParamValue("month01to12cols", aHolder, "ire filedetails")
                                    LatestRD2_Ytd = Get2ndParamValue("month01to12cols", aHolder, "ire filedetails")
                                    If LatestRD2_D <> Nothing And LatestRD2_Ytd <> Nothing Then
                                        Try
                                            If CInt(LatestRD2_D) > 0 And CInt(LatestRD2_Ytd) > 0 Then
                                                ' 12 columns need a gap of 11. Example: 2 and 13
                                                ' fill Month_Columns(1 to 12) with 2 to 13 and set
                                                ' IRE_MONTH; IRE_MONTHTODEKAD is not changed here.
                                                If CInt(LatestRD2_Ytd) - CInt(LatestRD2_D) = 11 Then
                                                    IRE.IRE_DAY = False
                                                    IRE.IRE_DEKAD = False
                                                    IRE.IRE_MONTH = True
                                                    IRE.IRE_PENTAD = False

                                                    For i = 1 To 12
                                                        IRE.MULTISTATIONFILEDETAILS.Month_Columns(i) = CInt(LatestRD2_D) + i - 1
                                                    Next
                                                Else
                                                    ErrorMessage += "stationfiledetails Error" & vbNewLine
                                                    ErrorMessage += "The month01to12cols values must have a difference of 36" & vbNewLine
                                                End If
                                            Else
                                                If Not CInt(LatestRD2_D) = -1 And Not CInt(LatestRD2_Ytd) = -1 Then
                                                    ErrorMessage += "stationfiledetails Error" & vbNewLine
                                                    ErrorMessage += "The month01to12cols values must be greater than 0" & vbNewLine
                                                End If
                                            End If
                                        Catch ex As Exception
                                            ErrorMessage += "stationfiledetails Error" & vbNewLine
                                            ErrorMessage += "The month01to12cols value " & LatestRD2_D & " or " & LatestRD2_Ytd & " is not valid" & vbNewLine
                                        End Try
                                    Else
                                        ErrorMessage += "stationfiledetails Error" & vbNewLine
                                        ErrorMessage += "At least one of the month01to12cols values was not specified" & vbNewLine
                                    End If

                                Case "stncolsrange"
                                    LatestRD2_D = GetParamValue("stncolsrange", aHolder, "ire filedetails")
                                    LatestRD2_Ytd = Get2ndParamValue("stncolsrange", aHolder, "ire filedetails")
                                    If LatestRD2_D <> Nothing And LatestRD2_Ytd <> Nothing Then
                                        Try
                                            ' Both ends must be above 0; their order is not
                                            ' checked.
                                            If CInt(LatestRD2_D) > 0 And CInt(LatestRD2_Ytd) > 0 Then
                                                IRE.MULTISTATIONFILEDETAILS.StationDataFirst_Column = CInt(LatestRD2_D)
                                                IRE.MULTISTATIONFILEDETAILS.StationDataLast_Column = CInt(LatestRD2_Ytd)
                                            Else
                                                ErrorMessage += "stationfiledetails Error" & vbNewLine
                                                ErrorMessage += "The stncolsrange values must be greater than 0" & vbNewLine
                                            End If
                                        Catch ex As Exception
                                            ErrorMessage += "stationfiledetails Error" & vbNewLine
                                            ErrorMessage += "The stncolsrange value " & LatestRD2_D & " or " & LatestRD2_Ytd & " is not valid" & vbNewLine
                                        End Try
                                    Else
                                        ErrorMessage += "stationfiledetails Error" & vbNewLine
                                        ErrorMessage += "At least one of the stncolsrange values was not specified" & vbNewLine
                                    End If

                                ' This range writes into Pentad_Columns 1 to 36 and switches the
                                ' pentad flag on.
                                Case "pentad01to36cols"
                                    LatestRD2_D = GetParamValue("pentad01to36cols", aHolder, "ire filedetails")
                                    LatestRD2_Ytd = Get2ndParamValue("pentad01to36cols", aHolder, "ire filedetails")
                                    If LatestRD2_D <> Nothing And LatestRD2_Ytd <> Nothing Then
                                        Try
                                            ' Unlike the full-year ranges, there is no -1
                                            ' exemption here, so any non-positive value is
                                            ' reported.
                                            If CInt(LatestRD2_D) > 0 And CInt(LatestRD2_Ytd) > 0 Then
                                                If CInt(LatestRD2_Ytd) - CInt(LatestRD2_D) = 35 Then
                                                    IRE.IRE_DAY = False
                                                    IRE.IRE_DEKAD = False
                                                    IRE.IRE_MONTH = False
                                                    IRE.IRE_PENTAD = True
                                                    For i = 1 To 36
                                                        IRE.MULTISTATIONFILEDETAILS.Pentad_Columns(i) = CInt(LatestRD2_D) + i - 1
                                                    Next
                                                Else
                                                    ErrorMessage += "stationfiledetails Error" & vbNewLine
                                                    ErrorMessage += "The pentad01to36cols values must have a difference of 36" & vbNewLine
                                                End If
                                            Else
                                                ErrorMessage += "stationfiledetails Error" & vbNewLine
                                                ErrorMessage += "The pentad01to36cols values must be greater than 0" & vbNewLine
                                            End If
                                        Catch ex As Exception
                                            ErrorMessage += "stationfiledetails Error" & vbNewLine
                                            ErrorMessage += "The pentad01to36cols value " & LatestRD2_D & " or " & LatestRD2_Ytd & " is not valid" & vbNewLine
                                        End Try
                                    Else
                                        ErrorMessage += "stationfiledetails Error" & vbNewLine
                                        ErrorMessage += "At least one of the pentad01to36cols values was not specified" & vbNewLine
                                    End If

                                Case "pentad37to72cols"
                                    LatestRD2_D = GetParamValue("pentad37to72cols", aHolder, "ire filedetails")
                                    LatestRD2_Ytd = Get2ndParamValue("pentad37to72cols", aHolder, "ire filedetails")
                                    If LatestRD2_D <> Nothing And LatestRD2_Ytd <> Nothing Then
                                        Try
                                            If CInt(LatestRD2_D) > 0 And CInt(LatestRD2_Ytd) > 0 Then
                                                If CInt(LatestRD2_Ytd) - CInt(LatestRD2_D) = 35 Then
                                                    IRE.IRE_DAY = False
                                                    IRE.IRE_DEKAD = False
                                                    IRE.IRE_MONTH = False
                                                    IRE.IRE_PENTAD = True
                                                    For i = 37 To 72
                                                        ' The columns are shifted so that slot 37 gets the
                                                        ' first value. Example: 50 and 85 give
                                                        ' Pentad_Columns(37) = 50 and Pentad_Columns(72) =
                                                        ' 85. Used with pentad01to36cols to fill the full 72
                                                        ' slots.
                                                        IRE.MULTISTATIONFILEDETAILS.Pentad_Columns(i) = CInt(LatestRD2_D) + i - 37
                                                    Next
                                                Else
                                                    ErrorMessage += "stationfiledetails Error" & vbNewLine
                                                    ErrorMessage += "The dek01to18cols values must have a difference of 36" & vbNewLine
                                                End If
                                            Else
                                                ErrorMessage += "stationfiledetails Error" & vbNewLine
                                                ErrorMessage += "The pentad37to72cols values must be greater than 0" & vbNewLine
                                            End If
                                        Catch ex As Exception
                                            ErrorMessage += "stationfiledetails Error" & vbNewLine
                                            ErrorMessage += "The pentad37to72cols value " & LatestRD2_D & " or " & LatestRD2_Ytd & " is not valid" & vbNewLine
                                        End Try
                                    Else
                                        ErrorMessage += "stationfiledetails Error" & vbNewLine
                                        ErrorMessage += "At least one of the pentad37to72cols values was not specified" & vbNewLine
                                    End If

                                Case "dek01to18cols"
                                    LatestRD2_D = GetParamValue("dek01to18cols", aHolder, "ire filedetails")
                                    LatestRD2_Ytd = Get2ndParamValue("dek01to18cols", aHolder, "ire filedetails")
                                    If LatestRD2_D <> Nothing And LatestRD2_Ytd <> Nothing Then
                                        Try
                                            If CInt(LatestRD2_D) > 0 And CInt(LatestRD2_Ytd) > 0 Then
                                                If CInt(LatestRD2_Ytd) - CInt(LatestRD2_D) = 17 Then
                                                    IRE.IRE_DAY = False
                                                    IRE.IRE_DEKAD = True
                                                    IRE.IRE_MONTH = False
                                                    IRE.IRE_PENTAD = False

                                                    ' Fills only slots 1 to 18; slots 19 to 36 keep
                                                    ' their -1 default unless dek19to36cols or single
                                                    ' dekNNcol keys fill them.
                                                    For i = 1 To 18
                                                        IRE.MULTISTATIONFILEDETAILS.Dekad_Column(i) = CInt(LatestRD2_D) + i - 1
                                                    Next
                                                Else
                                                    ErrorMessage += "stationfiledetails Error" & vbNewLine
                                                    ErrorMessage += "The dek01to18cols values must have a difference of 18" & vbNewLine
                                                End If
                                            Else
                                                ErrorMessage += "stationfiledetails Error" & vbNewLine
                                                ErrorMessage += "The dek01to18cols values must be greater than 0" & vbNewLine
                                            End If
                                        Catch ex As Exception
                                            ErrorMessage += "stationfiledetails Error" & vbNewLine
                                            ErrorMessage += "The dek01to18cols value " & LatestRD2_D & " or " & LatestRD2_Ytd & " is not valid" & vbNewLine
                                        End Try
                                    Else
                                        ErrorMessage += "stationfiledetails Error" & vbNewLine
                                        ErrorMessage += "At least one of the dek01to18cols values was not specified" & vbNewLine
                                    End If

                                Case "dek19to36cols"
                                    LatestRD2_D = GetParamValue("dek19to36cols", aHolder, "ire filedetails")
                                    LatestRD2_Ytd = Get2ndParamValue("dek19to36cols", aHolder, "ire filedetails")
                                    If LatestRD2_D <> Nothing And LatestRD2_Ytd <> Nothing Then
                                        Try
                                            If CInt(LatestRD2_D) > 0 And CInt(LatestRD2_Ytd) > 0 Then
                                                If CInt(LatestRD2_Ytd) - CInt(LatestRD2_D) = 17 Then
                                                    IRE.IRE_DAY = False
                                                    IRE.IRE_DEKAD = True
                                                    IRE.IRE_MONTH = False
                                                    IRE.IRE_PENTAD = False

                                                    For i = 19 To 36
                                                        ' Slot 19 gets the first value. Example: 30 and 47
                                                        ' give Dekad_Column(19) = 30 and Dekad_Column(36) =
                                                        ' 47.
                                                        IRE.MULTISTATIONFILEDETAILS.Dekad_Column(i) = CInt(LatestRD2_D) + i - 19
                                                    Next
                                                Else
                                                    ErrorMessage += "stationfiledetails Error" & vbNewLine
                                                    ErrorMessage += "The dek19to36cols values must have a difference of 18" & vbNewLine
                                                End If
                                            Else
                                                ErrorMessage += "stationfiledetails Error" & vbNewLine
                                                ErrorMessage += "The dek19to36cols values must be greater than 0" & vbNewLine
                                            End If
                                        Catch ex As Exception
                                            ErrorMessage += "stationfiledetails Error" & vbNewLine
                                            ErrorMessage += "The dek19to36cols value " & LatestRD2_D & " or " & LatestRD2_Ytd & " is not valid" & vbNewLine
                                        End Try
                                    Else
                                        ErrorMessage += "stationfiledetails Error" & vbNewLine
                                        ErrorMessage += "At least one of the dek01to18cols values was not specified" & vbNewLine
                                    End If

                            End Select

                            ' Runs for every sub-block line after the key dispatch above. The key
                            ' is built from "dek", justify2digitstr(i) and "col", and a match sets
                            ' that one dekad column and switches the run to dekadal.
                            For i = 1 To 36
                                If aHolder(0).ToLower = "dek" & DateFunctions.justify2digitstr(i) & "col" Then
                                    LatestRD2_D = GetParamValue(aHolder(0).ToLower, aHolder, "ire filedetails")
                                    If LatestRD2_D <> Nothing Then
                                        Try
                                            If CInt(LatestRD2_D) > 0 Then
                                                IRE.IRE_DAY = False : IRE.IRE_DEKAD = True : IRE.IRE_MONTH = False : IRE.IRE_PENTAD = False
                                                ' Example: a key that matches at i = 5 with value 12
                                                ' sets Dekad_Column(5) = 12 and leaves the other
                                                ' slots as they were.
                                                IRE.MULTISTATIONFILEDETAILS.Dekad_Column(i) = CInt(LatestRD2_D)
                                            Else
                                                ErrorMessage += "stationfiledetails Error" & vbNewLine
                                                ErrorMessage += "The " & aHolder(0).ToLower & " value must be greater than 0" & vbNewLine
                                            End If
                                        Catch ex As Exception
                                            ErrorMessage += "stationfiledetails Error" & vbNewLine
                                            ErrorMessage += "The " & aHolder(0).ToLower & " value " & LatestRD2_D & " is not valid" & vbNewLine
                                        End Try
                                    Else
                                        ErrorMessage += "stationfiledetails Error" & vbNewLine
                                        ErrorMessage += "The " & aHolder(0).ToLower & " value was not specified" & vbNewLine
                                    End If
                                End If
                            Next

                            ' Checked after each sub-block line, so the first bad line stops the
                            ' read before "end filedetails" is reached.
                            If Not ErrorMessage = "" Then MsgBox(ErrorMessage, MsgBoxStyle.Critical) : Exit Function
                        Loop

                    End If

                Case "stationfolder"
                    LatestRD2_D = GetParamValue("stationfolder", aHolder, "ire")
                    If Not LatestRD2_D = Nothing Then
                        ' A trailing backslash is added before the existence test, so file names
                        ' can be appended later. A folder that does not exist is reported, not
                        ' created.
                        If Not LatestRD2_D.EndsWith("\") Then LatestRD2_D += "\"
                        If IO.Directory.Exists(LatestRD2_D) Then
                            IRE.STATIONFOLDER = LatestRD2_D
                        Else
                            ErrorMessage += "stationfolder Error" & vbNewLine
                            ErrorMessage += "The stationfolder " & LatestRD2_D & " does not exist" & vbNewLine

                        End If
                    End If

                Case "stationprefix"
                    aLon = GetParamValue("stationprefix", aHolder, "ire")

                    ' Rejects characters that cannot appear in a file name. A lone "*" stands for
                    ' an empty prefix. The suffix, grid and output name parts below use the same
                    ' rule.
                    If Not aLon.Contains("\") And Not aLon.Contains("/") And Not aLon.Contains(":") And Not aLon.Contains("?") And Not aLon.Contains(Chr(34)) And Not aLon.Contains("<") And Not aLon.Contains(">") And Not aLon.Contains("|") Then
                        If aLon = "*" Then aLon = ""
                        IRE.STATIONPREFIX = aLon
                    Else
                        ErrorMessage += "stationprefix Error" & vbNewLine
                        ErrorMessage += "The stationprefix " & aLon & " contains invalid characters" & vbNewLine
                    End If

                Case "stationsuffix"
                    aLon = GetParamValue("stationsuffix", aHolder, "ire")

                    If Not aLon.Contains("\") And Not aLon.Contains("/") And Not aLon.Contains(":") And Not aLon.Contains("?") And Not aLon.Contains(Chr(34)) And Not aLon.Contains("<") And Not aLon.Contains(">") And Not aLon.Contains("|") Then
                        If aLon = "*" Then aLon = ""
                        IRE.STATIONSUFFIX = aLon
                    Else
                        ErrorMessage += "stationsuffix Error" & vbNewLine
                        ErrorMessage += "The stationsuffix " & aLon & " contains invalid characters" & vbNewLine
                    End If

                Case "stationdateformat"
                    aLon = GetParamValue("stationdateformat", aHolder, "ire")

                    ' Must be one of the listed formats or "n/a". "n/a" is stored but leaves the
                    ' time-step flags as they are.
                    If aLon = "yyyymmdd" Or aLon = "yyyymmd" Or aLon = "yyyyjjj" Or aLon = "yyyyj" Or aLon = "yymmdd" Or aLon = "yymmd" Or aLon = "yyjjj" Or aLon = "yyj" Or aLon = "mmdd" Or aLon = "mmd" Or aLon = "jjj" Or aLon = "j" Or aLon = "yyyymmk" Or aLon = "yyyyek" Or aLon = "yymmk" Or aLon = "yyek" Or aLon = "mmk" Or aLon = "ek" Or aLon = "k" Or aLon = "yyyymmp" Or aLon = "yyyypt" Or aLon = "yymmp" Or aLon = "yypt" Or aLon = "mmp" Or aLon = "pt" Or aLon = "p" Or aLon = "yyyymm" Or aLon = "yyyym" Or aLon = "yymm" Or aLon = "yym" Or aLon = "mm" Or aLon = "m" Or aLon = "n/a" Then
                        IRE.STATIONDATEFORMAT = aLon
                        ' Flags follow the format's time step. Example: "yyyymmk" makes the run
                        ' dekadal and "yyyymm" monthly, overwriting any flags set by an earlier
                        ' key.
                        Select Case aLon 'ire_day values are set for the cases below
                            Case "yyyymmdd", "yyyymmd", "yyyyjjj", "yyyyj", "yymmdd", "yymmd", "yyjjj", "yyj", "mmdd", "mmd", "jjj", "j"
                                IRE.IRE_DAY = True
                                IRE.IRE_DEKAD = False
                                IRE.IRE_MONTH = False
                                IRE.IRE_PENTAD = False
                            Case "yyyymmk", "yyyyek", "yymmk", "yyek", "mmk", "ek", "k"
                                IRE.IRE_DAY = False
                                IRE.IRE_DEKAD = True
                                IRE.IRE_MONTH = False
                                IRE.IRE_PENTAD = False
                            Case "yyyymmp", "yyyypt", "yymmp", "yypt", "mmp", "pt", "p"
                                IRE.IRE_DAY = False
                                IRE.IRE_DEKAD = False
                                IRE.IRE_MONTH = False
                                IRE.IRE_PENTAD = True
                            Case "yyyymm", "yyyym", "yymm", "yym", "mm", "m"
                                IRE.IRE_DAY = False
                                IRE.IRE_DEKAD = False
                                IRE.IRE_MONTH = True
                                IRE.IRE_PENTAD = False
                        End Select
                    Else
                        ErrorMessage += "stationdateformat Error" & vbNewLine
                        ErrorMessage += "The stationdateformat " & aLon & " is not a valid option. Try YYYYMMK, YYYYEK, YYMMK, YYEK, MMK, EK, K, or N/A." & vbNewLine
                    End If

                Case "gridfolder"
                    LatestRD2_D = GetParamValue("gridfolder", aHolder, "ire")
                    If Not LatestRD2_D = Nothing Then
                        If Not LatestRD2_D.EndsWith("\") Then LatestRD2_D += "\"
                        If IO.Directory.Exists(LatestRD2_D) Then
                            IRE.GRIDFOLDER = LatestRD2_D
                        Else
                            ErrorMessage += "gridfolder Error" & vbNewLine
                            ErrorMessage += "The gridfolder " & LatestRD2_D & " does not exist" & vbNewLine

                        End If
                    End If

                Case "gridprefix"
                    aLon = GetParamValue("gridprefix", aHolder, "ire")

                    If Not aLon.Contains("\") And Not aLon.Contains("/") And Not aLon.Contains(":") And Not aLon.Contains("?") And Not aLon.Contains(Chr(34)) And Not aLon.Contains("<") And Not aLon.Contains(">") And Not aLon.Contains("|") Then
                        If aLon = "*" Then aLon = ""
                        IRE.GRIDPREFIX = aLon
                    Else
                        ErrorMessage += "gridprefix Error" & vbNewLine
                        ErrorMessage += "The gridprefix " & aLon & " contains invalid characters" & vbNewLine
                    End If

                Case "gridsuffix"
                    aLon = GetParamValue("gridsuffix", aHolder, "ire")

                    If Not aLon.Contains("\") And Not aLon.Contains("/") And Not aLon.Contains(":") And Not aLon.Contains("?") And Not aLon.Contains(Chr(34)) And Not aLon.Contains("<") And Not aLon.Contains(">") And Not aLon.Contains("|") Then
                        If aLon = "*" Then aLon = ""
                        IRE.GRIDSUFFIX = aLon
                    Else
                        ErrorMessage += "gridsuffix Error" & vbNewLine
                        ErrorMessage += "The gridsuffix " & aLon & " contains invalid characters" & vbNewLine
                    End If

                Case "griddateformat"
                    aLon = GetParamValue("griddateformat", aHolder, "ire")

                    ' Stored without touching the flags; it is only consulted after the loop, to
                    ' decide whether a monthly run becomes month-to-dekad.
                    If aLon = "yyyymmdd" Or aLon = "yyyymmd" Or aLon = "yyyyjjj" Or aLon = "yyyyj" Or aLon = "yymmdd" Or aLon = "yymmd" Or aLon = "yyjjj" Or aLon = "yyj" Or aLon = "mmdd" Or aLon = "mmd" Or aLon = "jjj" Or aLon = "j" Or aLon = "yyyymmk" Or aLon = "yyyyek" Or aLon = "yymmk" Or aLon = "yyek" Or aLon = "mmk" Or aLon = "ek" Or aLon = "k" Or aLon = "yyyymmp" Or aLon = "yyyypt" Or aLon = "yymmp" Or aLon = "yypt" Or aLon = "mmp" Or aLon = "pt" Or aLon = "p" Or aLon = "yyyymm" Or aLon = "yyyym" Or aLon = "yymm" Or aLon = "yym" Or aLon = "mm" Or aLon = "m" Or aLon = "n/a" Then
                        IRE.GRIDDATEFORMAT = aLon
                    Else
                        ErrorMessage += "griddateformat Error" & vbNewLine
                        ErrorMessage += "The griddateformat " & aLon & " is not a valid option. Try YYYYMMK, YYYYEK, YYMMK, YYEK, YYYYMM, YYMM, YYYYM, YYM, MMK, EK, K, MM, M or N/A." & vbNewLine
                    End If

                Case "outputstatsfile"
                    LatestRD2_D = GetParamValue("outputstatsfile", aHolder, "ire")
                    Try
                        ' The file's folder is created if missing; failure, or a value with no
                        ' folder part, is reported as cannot be created.
                        If Not IO.Directory.Exists(IO.Path.GetDirectoryName(LatestRD2_D)) Then IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(LatestRD2_D))
                        If IO.Directory.Exists(IO.Path.GetDirectoryName(LatestRD2_D)) Then
                            IRE.OUTPUTSTATSFILE = LatestRD2_D
                        Else
                            ErrorMessage += "outputstatsfile Error" & vbNewLine
                            ErrorMessage += "The outputstatsfile " & LatestRD2_D & " cannot be created" & vbNewLine
                        End If
                    Catch ex As Exception
                        ErrorMessage += "outputstatsfile Error" & vbNewLine
                        ErrorMessage += "The outputstatsfile " & LatestRD2_D & " cannot be created" & vbNewLine
                    End Try

                Case "outputfolder"
                    LatestRD2_D = GetParamValue("outputfolder", aHolder, "ire")

                    If Not LatestRD2_D = Nothing Then
                        If Not LatestRD2_D.EndsWith("\") Then LatestRD2_D += "\"
                        ' Unlike stationfolder and gridfolder, a missing output folder is created
                        ' here, and only a failed create is reported.
                        If IO.Directory.Exists(LatestRD2_D) Then
                            IRE.OUTPUTFOLDER = LatestRD2_D
                        Else
                            Try
                                IO.Directory.CreateDirectory(LatestRD2_D)
                                IRE.OUTPUTFOLDER = LatestRD2_D
                            Catch ex As Exception
                                ErrorMessage += "outputfolder Error" & vbNewLine
                                ErrorMessage += "The outputfolder " & LatestRD2_D & " does not exist and cannot be created" & vbNewLine

                            End Try

                        End If
                    End If

                Case "outputprefix"
                    aLon = GetParamValue("outputprefix", aHolder, "ire")


                    If Not aLon.Contains("\") And Not aLon.Contains("/") And Not aLon.Contains(":") And Not aLon.Contains("?") And Not aLon.Contains(Chr(34)) And Not aLon.Contains("<") And Not aLon.Contains(">") And Not aLon.Contains("|") Then
                        If aLon = "*" Then aLon = ""
                        IRE.OUTPUTPREFIX = aLon
                    Else
                        ErrorMessage += "outputprefix Error" & vbNewLine
                        ErrorMessage += "The outputprefix " & aLon & " contains invalid characters" & vbNewLine
                    End If

                Case "outputsuffix"
                    aLon = GetParamValue("outputsuffix", aHolder, "ire")


                    If Not aLon.Contains("\") And Not aLon.Contains("/") And Not aLon.Contains(":") And Not aLon.Contains("?") And Not aLon.Contains(Chr(34)) And Not aLon.Contains("<") And Not aLon.Contains(">") And Not aLon.Contains("|") Then
                        If aLon = "*" Then aLon = ""
                        IRE.OUTPUTSUFFIX = aLon
                    Else
                        ErrorMessage += "outputsuffix Error" & vbNewLine
                        ErrorMessage += "The outputsuffix " & aLon & " contains invalid characters" & vbNewLine
                    End If

                Case "outputdateformat"
                    aLon = GetParamValue("outputdateformat", aHolder, "ire")

                    If aLon = "yyyymmdd" Or aLon = "yyyymmd" Or aLon = "yyyyjjj" Or aLon = "yyyyj" Or aLon = "yymmdd" Or aLon = "yymmd" Or aLon = "yyjjj" Or aLon = "yyj" Or aLon = "mmdd" Or aLon = "mmd" Or aLon = "jjj" Or aLon = "j" Or aLon = "yyyymmk" Or aLon = "yyyyek" Or aLon = "yymmk" Or aLon = "yyek" Or aLon = "mmk" Or aLon = "ek" Or aLon = "k" Or aLon = "yyyymmp" Or aLon = "yyyypt" Or aLon = "yymmp" Or aLon = "yypt" Or aLon = "mmp" Or aLon = "pt" Or aLon = "p" Or aLon = "yyyymm" Or aLon = "yyyym" Or aLon = "yymm" Or aLon = "yym" Or aLon = "mm" Or aLon = "m" Or aLon = "n/a" Then
                        IRE.OUTPUTDATEFORMAT = aLon
                    Else
                        ErrorMessage += "outputdateformat Error" & vbNewLine
                        ErrorMessage += "The outputdateformat " & aLon & " is not a valid option. Try YYYYMMK, YYYYEK, YYMMK, YYEK, MMK, EK, K, or N/A." & vbNewLine
                    End If

                Case "outsamplegrid"
                    LatestRD2_D = GetParamValue("outsamplegrid", aHolder, "ire")
                    If Not LatestRD2_D = Nothing Then
                        ' The sample grid must already exist; it is stored only then.
                        If IO.File.Exists(LatestRD2_D) Then
                            IRE.OUTSAMPLEGRID = LatestRD2_D
                        Else
                            ErrorMessage += "outsamplegrid Error" & vbNewLine
                            ErrorMessage += "The outsamplegrid " & LatestRD2_D & " does not exist" & vbNewLine

                        End If
                    End If

                Case "outpixelsize"
                    LatestRD2_D = GetParamValue("outpixelsize", aHolder, "ire")
                    If Not LatestRD2_D = Nothing Then
                        Try
                            ' Must be above 0; CDbl throws on text, which the Catch reports as not
                            ' valid.
                            If CDbl(LatestRD2_D) > 0 Then
                                IRE.OUTPIXELSIZE = CDbl(LatestRD2_D)
                            Else
                                ErrorMessage += "outpixelsize Error" & vbNewLine
                                ErrorMessage += "The output pixel size is not valid" & vbNewLine
                            End If
                        Catch ex As Exception
                            ErrorMessage += "outpixelsize Error" & vbNewLine
                            ErrorMessage += "The output pixel size is not valid" & vbNewLine
                        End Try

                    End If

                Case "datebracket"
                    Dim fde() As String

                    ' Both "from" and "to" tokens must appear after the key, at a position above
                    ' 0, or the whole bracket is rejected.
                    If Array.IndexOf(aHolder, "from") > 0 And Array.IndexOf(aHolder, "to") > 0 Then
                        Dim errornum As Integer = 0
                        aLon = GetParamValue("from", aHolder, "datebracket")
                        If Not aLon = Nothing Then
                            ' Split on "/", so "from" takes year/month or year/month/period.
                            ' Example: "2001/03/2" gives Year 2001, Month 3, Dekad 2.
                            fde = aLon.Split("/")
                            If fde.GetUpperBound(0) = 1 Or fde.GetUpperBound(0) = 2 Then
                                ' Val reads the leading number and gives 0 for text, so a
                                ' non-numeric year fails this test.
                                If Val(fde(0)) > 1900 Then
                                    IRE.DATEBRACKETfrom.Year = CInt(fde(0))
                                Else
                                    errornum = -9999
                                End If
                                If Val(fde(1)) >= 1 And Val(fde(1)) <= 12 Then
                                    IRE.DATEBRACKETfrom.Month = CInt(fde(1))
                                Else
                                    errornum = -9999
                                End If
                                ' The third part is checked against 1 to 31 and stored in the
                                ' Dekad field.
                                If fde.GetUpperBound(0) = 2 Then
                                    If Val(fde(2)) >= 1 And Val(fde(2)) <= 31 Then
                                        IRE.DATEBRACKETfrom.Dekad = CInt(fde(2))
                                    Else
                                        errornum = -9999
                                    End If
                                End If
                            Else
                                errornum = -9999
                            End If
                        End If

                        aLon = GetParamValue("to", aHolder, "datebracket")
                        If Not aLon = Nothing Then
                            fde = aLon.Split("/")
                            ' "to" must have all three parts; year/month alone is reported as an
                            ' error here, although "from" accepts it.
                            If fde.GetUpperBound(0) = 2 Then
                                If Val(fde(0)) > 1900 Then
                                    IRE.DATEBRACKETto.Year = CInt(fde(0))
                                Else
                                    errornum = -9999
                                End If
                                If Val(fde(1)) >= 1 And Val(fde(1)) <= 12 Then
                                    IRE.DATEBRACKETto.Month = CInt(fde(1))
                                Else
                                    errornum = -9999
                                End If
                                If fde.GetUpperBound(0) = 2 Then
                                    If Val(fde(2)) >= 1 And Val(fde(2)) <= 31 Then
                                        IRE.DATEBRACKETto.Dekad = CInt(fde(2))
                                    Else
                                        errornum = -9999
                                    End If
                                End If
                            Else
                                errornum = -9999
                            End If
                        End If

                        ' All date problems give one combined message. Parts that passed before
                        ' the failure have already been stored.
                        If errornum = -9999 Then
                            ErrorMessage += "datebracket Error" & vbNewLine
                            ErrorMessage += "The datebracket does not contain appropriate 'to' and 'from' date brackets" & vbNewLine
                        End If
                    Else
                        ErrorMessage += "datebracket Error" & vbNewLine
                        ErrorMessage += "The datebracket does not contain appropriate 'to' and 'from' date brackets" & vbNewLine
                    End If

                Case "missingvaluerange"
                    LatestRD2_D = GetParamValue("missingvaluerange", aHolder, "ire")
                    LatestRD2_Ytd = Get2ndParamValue("missingvaluerange", aHolder, "ire")
                    If Not LatestRD2_D = Nothing Then
                        Try
                            ' A single value sets a one-value range. Example: "-9999" gives FROM =
                            ' TO = -9999.
                            If LatestRD2_Ytd = Nothing Then LatestRD2_Ytd = LatestRD2_D
                            ' Puts the smaller value in FROM. Example: "5 -9999" gives FROM =
                            ' -9999 and TO = 5.
                            If CInt(LatestRD2_D) > CInt(LatestRD2_Ytd) Then
                                IRE.MISSINGVALUEFROM = CInt(LatestRD2_Ytd) : IRE.MISSINGVALUETO = CInt(LatestRD2_D)
                            Else
                                IRE.MISSINGVALUEFROM = CInt(LatestRD2_D) : IRE.MISSINGVALUETO = CInt(LatestRD2_Ytd)
                            End If
                        Catch ex As Exception
                            ErrorMessage += "missingvaluerange Error" & vbNewLine
                            ErrorMessage += "The missingvaluerange value " & LatestRD2_D & vbNewLine
                        End Try
                    Else
                        ErrorMessage += "missingvaluerange Error" & vbNewLine
                        ErrorMessage += "A missingvaluerange value was not specified" & vbNewLine
                    End If

                Case "minpermissiblevalue"
                    LatestRD2_D = GetParamValue("minpermissiblevalue", aHolder, "ire")
                    If Not LatestRD2_D = Nothing Then
                        Try
                            ' Writes the Shared Short field. A value that cannot fit, such as
                            ' 40000, overflows and is reported through the Catch.
                            IREstruct.MINPERMISSIBLEVALUE = CDbl(LatestRD2_D)
                        Catch ex As Exception
                            ErrorMessage += "minpermissiblevalue Error" & vbNewLine
                            ErrorMessage += "The minpermissiblevalue " & LatestRD2_D & " is not valid" & vbNewLine
                        End Try
                    Else
                        ErrorMessage += "minpermissiblevalue Error" & vbNewLine
                        ErrorMessage += "No minpermissiblevalue value was specified" & vbNewLine
                    End If

                Case "maxpermissiblevalue"
                    LatestRD2_D = GetParamValue("maxpermissiblevalue", aHolder, "ire")
                    If Not LatestRD2_D = Nothing Then
                        Try
                            IREstruct.MAXPERMISSIBLEVALUE = CDbl(LatestRD2_D)
                        Catch ex As Exception
                            ErrorMessage += "maxpermissiblevalue Error" & vbNewLine
                            ErrorMessage += "The maxpermissiblevalue " & LatestRD2_D & " is not valid" & vbNewLine
                        End Try
                    Else
                        ErrorMessage += "maxpermissiblevalue Error" & vbNewLine
                        ErrorMessage += "No maxpermissiblevalue value was specified" & vbNewLine
                    End If

                Case "mincrossvaldist"
                    LatestRD2_D = GetParamValue("mincrossvaldist", aHolder, "ire")
                    If Not LatestRD2_D = Nothing Then
                        Try
                            IREstruct.MINCROSSVALDIST = CDbl(LatestRD2_D)
                        Catch ex As Exception
                            ErrorMessage += "mincrossvaldist Error" & vbNewLine
                            ErrorMessage += "The mincrossvaldist " & LatestRD2_D & " is not valid" & vbNewLine
                        End Try
                    Else
                        ErrorMessage += "mincrossvaldist Error" & vbNewLine
                        ErrorMessage += "No mincrossvaldist value was specified" & vbNewLine
                    End If

                Case "delimiter"
                    LatestRD2_D = GetParamValue("delimiter", aHolder, "ire")
                    If Not LatestRD2_D = Nothing Then
                        ' Writes the Shared STATIONDELIMITER through the instance, so it changes
                        ' for every IREstruct; it is a different setting from the filedetails
                        ' delimiter.
                        If LatestRD2_D = "space" Or LatestRD2_D = "comma" Or LatestRD2_D = "semicolon" Or LatestRD2_D = " " Or LatestRD2_D = "," Or LatestRD2_D = ";" Or LatestRD2_D = "tab" Then
                            Select Case LatestRD2_D
                                Case "space", " "
                                    IRE.STATIONDELIMITER = " "
                                Case "comma", ","
                                    IRE.STATIONDELIMITER = ","
                                Case "semicolon", ";"
                                    IRE.STATIONDELIMITER = ";"
                                Case "tab"
                                    IRE.STATIONDELIMITER = vbTab

                            End Select
                        Else
                            ErrorMessage += "delimiter Error" & vbNewLine
                            ErrorMessage += "The delimiter " & LatestRD2_D & " is not valid" & vbNewLine
                        End If
                    Else
                        ErrorMessage += "stationdelimiter Error" & vbNewLine
                        ErrorMessage += "The delimiter " & LatestRD2_D & " is not valid" & vbNewLine
                    End If

                Case "searchradius"
                    LatestRD2_D = GetParamValue("searchradius", aHolder, "ire")
                    If Not LatestRD2_D = Nothing Then
                        Try
                            ' Must be above 0; 0 and negative values are reported.
                            If CDbl(LatestRD2_D) > 0 Then
                                IRE.SEARCHRADIUS = CDbl(LatestRD2_D)
                            Else
                                ErrorMessage += "searchradius Error" & vbNewLine
                                ErrorMessage += "The searchradius value must be greater than 0" & vbNewLine
                            End If
                        Catch ex As Exception
                            ErrorMessage += "searchradius Error" & vbNewLine
                            ErrorMessage += "The searchradius " & LatestRD2_D & " is not valid" & vbNewLine
                        End Try
                    Else
                        ErrorMessage += "searchradius Error" & vbNewLine
                        ErrorMessage += "No searchradius value was specified" & vbNewLine
                    End If

                Case "weightpower"
                    LatestRD2_D = GetParamValue("weightpower", aHolder, "ire")
                    If Not LatestRD2_D = Nothing Then
                        Try
                            If CDbl(LatestRD2_D) > 0 Then
                                IRE.WEIGHTPOWER = CDbl(LatestRD2_D)
                            Else
                                ErrorMessage += "weightpower Error" & vbNewLine
                                ErrorMessage += "The weightpower value must be greater than 0" & vbNewLine
                            End If
                        Catch ex As Exception
                            ErrorMessage += "weightpower Error" & vbNewLine
                            ErrorMessage += "The weightpower " & LatestRD2_D & " is not valid" & vbNewLine
                        End Try
                    Else
                        ErrorMessage += "weightpower Error" & vbNewLine
                        ErrorMessage += "No weightpower value was specified" & vbNewLine
                    End If

                Case "minstns"
                    LatestRD2_D = GetParamValue("minstns", aHolder, "ire")
                    If Not LatestRD2_D = Nothing Then
                        Try
                            ' Checked as a whole number but stored from CDbl; the Integer field
                            ' then rounds it. Zero is allowed.
                            If CInt(LatestRD2_D) >= 0 Then
                                IRE.MINSTNS = CDbl(LatestRD2_D)
                            Else
                                ErrorMessage += "minstns Error" & vbNewLine
                                ErrorMessage += "The minstns value must be at least 0" & vbNewLine
                            End If
                        Catch ex As Exception
                            ErrorMessage += "minstns Error" & vbNewLine
                            ErrorMessage += "The minstns " & LatestRD2_D & " is not valid" & vbNewLine
                        End Try
                    Else
                        ErrorMessage += "minstns Error" & vbNewLine
                        ErrorMessage += "No minstns value was specified" & vbNewLine
                    End If

                Case "maxstns"
                    LatestRD2_D = GetParamValue("maxstns", aHolder, "ire")
                    If Not LatestRD2_D = Nothing Then
                        Try
                            If CInt(LatestRD2_D) >= 0 Then
                                IRE.MAXSTNS = CDbl(LatestRD2_D)
                            Else
                                ErrorMessage += "maxstns Error" & vbNewLine
                                ErrorMessage += "The maxstns value must be at least 0" & vbNewLine
                            End If
                        Catch ex As Exception
                            ErrorMessage += "maxstns Error" & vbNewLine
                            ErrorMessage += "The maxstns " & LatestRD2_D & " is not valid" & vbNewLine
                        End Try
                    Else
                        ErrorMessage += "maxstns Error" & vbNewLine
                        ErrorMessage += "No maxstns value was specified" & vbNewLine
                    End If

                Case "maxeffectivedist"
                    LatestRD2_D = GetParamValue("maxeffectivedist", aHolder, "ire")
                    If Not LatestRD2_D = Nothing Then
                        Try
                            If CDbl(LatestRD2_D) > 0 Then
                                IRE.MAXEFFECTIVEDIST = CDbl(LatestRD2_D)
                            Else
                                ErrorMessage += "maxeffectivedist Error" & vbNewLine
                                ErrorMessage += "The maxeffectivedist value must be greater than 0" & vbNewLine
                            End If
                        Catch ex As Exception
                            ErrorMessage += "maxeffectivedist Error" & vbNewLine
                            ErrorMessage += "The maxeffectivedist " & LatestRD2_D & " is not valid" & vbNewLine
                        End Try
                    Else
                        ErrorMessage += "maxeffectivedist Error" & vbNewLine
                        ErrorMessage += "No maxeffectivedist value was specified" & vbNewLine
                    End If

                Case "maxratio"
                    LatestRD2_D = GetParamValue("maxratio", aHolder, "ire")
                    If Not LatestRD2_D = Nothing Then
                        Try
                            If CDbl(LatestRD2_D) > 0 Then
                                IRE.MAXRATIO = CDbl(LatestRD2_D)
                            Else
                                ErrorMessage += "maxratio Error" & vbNewLine
                                ErrorMessage += "The maxratio value must be greater than 0" & vbNewLine
                            End If
                        Catch ex As Exception
                            ErrorMessage += "maxratio Error" & vbNewLine
                            ErrorMessage += "The maxratio " & LatestRD2_D & " is not valid" & vbNewLine
                        End Try
                    Else
                        ErrorMessage += "maxratio Error" & vbNewLine
                        ErrorMessage += "No maxratio value was specified" & vbNewLine
                    End If

                Case "interpolationalgorithm"
                    aLon = GetParamValue("interpolationalgorithm", aHolder, "ire")
                    ' Only the two listed algorithm names are accepted; anything else is reported.
                    If aLon = "idw_o" Or aLon = "idw_s" Then
                        IRE.INTERPOLATIONALGORITHM = aLon
                    Else
                        ErrorMessage += "interpolationalgorithm Error" & vbNewLine
                        ErrorMessage += "The interpolationalgorithm " & aLon & " is not a valid option. Try idw_o or idw_s." & vbNewLine
                    End If

                Case "interpolationalgorithmdek"
                    aLon = GetParamValue("interpolationalgorithmdek", aHolder, "ire")
                    If aLon = "idw_o" Or aLon = "idw_s" Then
                        IRE.INTERPOLATIONALGORITHMDEK = aLon
                    Else
                        ErrorMessage += "interpolationalgorithmdek Error" & vbNewLine
                        ErrorMessage += "The interpolationalgorithmdek " & aLon & " is not a valid option. Try idw_o or idw_s." & vbNewLine
                    End If

                Case "cointerpolationtype"
                    aLon = GetParamValue("cointerpolationtype", aHolder, "ire")
                    ' Accepts "ratio", "ratio_and_anom" or "regression".
                    If aLon = "ratio" Or aLon = "ratio_and_anom" Or aLon = "regression" Then
                        IRE.COINTERPOLATIONTYPE = aLon
                    Else
                        ErrorMessage += "interpolationalgorithm Error" & vbNewLine
                        ErrorMessage += "The interpolationalgorithm " & aLon & " is not a valid option. Try idw_o or idw_s." & vbNewLine
                    End If

                Case "fuzzfactor"
                    LatestRD2_D = GetParamValue("fuzzfactor", aHolder, "ire")
                    If Not LatestRD2_D = Nothing Then
                        Try
                            ' Zero is allowed here, unlike the distance settings.
                            If CDbl(LatestRD2_D) >= 0 Then
                                IRE.FUZZFACTOR = CDbl(LatestRD2_D)
                            Else
                                ErrorMessage += "fuzzfactor Error" & vbNewLine
                                ErrorMessage += "The fuzzfactor value must be greater than or equal to 0" & vbNewLine
                            End If
                        Catch ex As Exception
                            ErrorMessage += "fuzzfactor Error" & vbNewLine
                            ErrorMessage += "The fuzzfactor " & LatestRD2_D & " is not valid" & vbNewLine
                        End Try
                    Else
                        ErrorMessage += "fuzzfactor Error" & vbNewLine
                        ErrorMessage += "No fuzzfactor value was specified" & vbNewLine
                    End If

                Case "forcedlongrangeval"
                    LatestRD2_D = GetParamValue("forcedlongrangeval", aHolder, "ire")
                    If Not LatestRD2_D = Nothing Then
                        Try
                            ' No range check; any number is stored, narrowed to the Single field.
                            IRE.FORCEDLONGRANGEVAL = CDbl(LatestRD2_D)
                        Catch ex As Exception
                            ErrorMessage += "forcedlongrangeval Error" & vbNewLine
                            ErrorMessage += "The forcedlongrangeval " & LatestRD2_D & " is not valid" & vbNewLine
                        End Try
                    Else
                        ErrorMessage += "forcedlongrangeval Error" & vbNewLine
                        ErrorMessage += "No forcedlongrangeval value was specified" & vbNewLine
                    End If

                Case "forcedlongrangevaldek"
                    LatestRD2_D = GetParamValue("forcedlongrangevaldek", aHolder, "ire")
                    If Not LatestRD2_D = Nothing Then
                        Try
                            IRE.FORCEDLONGRANGEVALDEK = CDbl(LatestRD2_D)
                        Catch ex As Exception
                            ErrorMessage += "forcedlongrangevaldek Error" & vbNewLine
                            ErrorMessage += "The forcedlongrangevaldek " & LatestRD2_D & " is not valid" & vbNewLine
                        End Try
                    Else
                        ErrorMessage += "forcedlongrangevaldek Error" & vbNewLine
                        ErrorMessage += "No forcedlongrangevaldek value was specified" & vbNewLine
                    End If

                Case "diagnosticoutputs"
                    LatestRD2_D = GetParamValue("diagnosticoutputs", aHolder, "ire")
                    If Not LatestRD2_D = Nothing Then
                        Try
                            ' Writes the Shared flag through the instance; CBool failures are
                            ' reported.
                            IRE.DIAGNOSTICOUTPUTS = CBool(LatestRD2_D)
                        Catch ex As Exception
                            ErrorMessage += "DiagnosticOutputs Error" & vbNewLine
                            ErrorMessage += "The DiagnosticOutputs value must be true or false" & vbNewLine
                        End Try
                    Else
                        ErrorMessage += "DiagnosticOutputs Error" & vbNewLine
                        ErrorMessage += "No DiagnosticOutputs value was specified" & vbNewLine
                    End If

                Case "allownegativestationvalues"
                    LatestRD2_D = GetParamValue("allownegativestationvalues", aHolder, "ire")
                    If Not LatestRD2_D = Nothing Then
                        Try
                            IRE.ALLOWNEGATIVESTATIONVALUES = CBool(LatestRD2_D)
                        Catch ex As Exception
                            ErrorMessage += "AllowNegativeStationValues Error" & vbNewLine
                            ErrorMessage += "The AllowNegativeStationValues value must be true or false" & vbNewLine
                        End Try
                    Else
                        ErrorMessage += "AllowNegativeStationValues Error" & vbNewLine
                        ErrorMessage += "No AllowNegativeStationValues value was specified" & vbNewLine
                    End If

                Case "unbiasrfe"
                    LatestRD2_D = GetParamValue("unbiasrfe", aHolder, "ire")
                    If Not LatestRD2_D = Nothing Then
                        Try
                            ' Stored in UNBIASRFEBEFOREIRE, which ClearIREstruct does not reset,
                            ' so it carries into later reads that lack this key.
                            IRE.UNBIASRFEBEFOREIRE = CBool(LatestRD2_D)
                        Catch ex As Exception
                            ErrorMessage += "unbiasrfe Error" & vbNewLine
                            ErrorMessage += "The unbiasrfe value must be true or false" & vbNewLine
                        End Try
                    Else
                        ErrorMessage += "unbiasrfe Error" & vbNewLine
                        ErrorMessage += "No unbiasrfe value was specified" & vbNewLine
                    End If

                Case "upperleft_xy"
                    LatestRD2_D = GetParamValue("upperleft_xy", aHolder, "ire")
                    LatestRD2_Ytd = Get2ndParamValue("upperleft_xy", aHolder, "ire")
                    If Not LatestRD2_D = Nothing Then
                        Try
                            ' Character codes 45 to 57 cover "-", ".", "/" and the digits 0 to 9,
                            ' so both values must start like a number. Example: "-17.5" passes and
                            ' "x" fails. An empty second value makes Asc throw, which the Catch
                            ' reports.
                            If Asc(Left(LatestRD2_Ytd, 1)) >= 45 And Asc(Left(LatestRD2_Ytd, 1)) <= 57 And Asc(Left(LatestRD2_D, 1)) >= 45 And Asc(Left(LatestRD2_D, 1)) <= 57 Then

                                ' ULX and ULY are Shared, so the extent applies to every IREstruct
                                ' until the next clear.
                                IRE.ULX = CDbl(LatestRD2_D) : IRE.ULY = CDbl(LatestRD2_Ytd)
                            Else
                                ErrorMessage += "upperleft_xy value Error" & vbNewLine
                                ErrorMessage += "The upperleft_xy value is not valid" & vbCrLf
                            End If
                        Catch ex As Exception
                            ErrorMessage += "upperleft_xy value Error" & vbNewLine
                            ErrorMessage += "The upperleft_xy value is not valid" & vbCrLf
                        End Try
                    End If

                Case "lowerright_xy"
                    LatestRD2_D = GetParamValue("lowerright_xy", aHolder, "ire")
                    LatestRD2_Ytd = Get2ndParamValue("lowerright_xy", aHolder, "ire")
                    If Not LatestRD2_D = Nothing Then
                        Try
                            If Asc(Left(LatestRD2_Ytd, 1)) >= 45 And Asc(Left(LatestRD2_Ytd, 1)) <= 57 And Asc(Left(LatestRD2_D, 1)) >= 45 And Asc(Left(LatestRD2_D, 1)) <= 57 Then

                                IRE.LRX = CDbl(LatestRD2_D) : IRE.LRY = CDbl(LatestRD2_Ytd)
                            Else
                                ErrorMessage += "lowerright_xy value Error" & vbNewLine
                                ErrorMessage += "The lowerright_xy value is not valid" & vbCrLf
                            End If
                        Catch ex As Exception
                            ErrorMessage += "lowerright_xy value Error" & vbNewLine
                            ErrorMessage += "The lowerright_xy value is not valid" & vbCrLf
                        End Try
                    End If

                Case "getmaplimits_fromvectorfile"
                    LatestRD2_D = GetParamValue("getmaplimits_fromvectorfile", aHolder, "ire")
                    If Not LatestRD2_D = Nothing Then
                        If IO.File.Exists(LatestRD2_D) Then
                            Dim avectorinput As gisfunctions.gisTypes.VectorMapSet
                            ' If the vector file cannot be read, the extent is left unchanged and
                            ' no error is recorded.
                            If gisfunctions.MapIO.ReadVectorFile(avectorinput, LatestRD2_D) Then
                                ' Pads the vector extent by one twentieth of its width and height
                                ' on each side. Example: UL (30, 10) and LR (50, -10) give margins
                                ' of 1, so UL becomes (29, 11) and LR becomes (51, -11).
                                Dim horincres As Double = (avectorinput.MapLR.X - avectorinput.MapUL.X) / 20 : Dim verincres As Double = (avectorinput.MapUL.Y - avectorinput.MapLR.Y) / 20
                                IRE.ULX = avectorinput.MapUL.X - horincres : IRE.ULY = avectorinput.MapUL.Y + verincres
                                IRE.LRX = avectorinput.MapLR.X + horincres : IRE.LRY = avectorinput.MapLR.Y - verincres
                            End If
                        Else
                            ErrorMessage += "outsamplegrid Error" & vbNewLine
                            ErrorMessage += "The outsamplegrid " & LatestRD2_D & " does not exist" & vbNewLine

                        End If
                    End If

            End Select
        Loop

        ' Station data given monthly while the grid format is dekadal is switched to
        ' month-to-dekad mode. Example: station "yyyymm" with grid "yyyymmk" clears IRE_MONTH and
        ' sets IRE_MONTHTODEKAD.
        If DateFunctions.IsDateFormatDekadal(IRE.GRIDDATEFORMAT) And (IRE.IRE_MONTH = True) Then
            IRE.IRE_MONTH = False
            IRE.IRE_MONTHTODEKAD = True
        End If

        ' The Finally still closes the reader after this Return.
        Return IRE
        Finally
            afunctionstream.Close()
        End Try
    End Function

    ''' <summary>
    ''' Brings an IREstruct to its starting state. It allocates the four column arrays with 1-based
    ''' slots set to -1, sets the file-layout and naming fields to defaults, and restores most
    ''' Shared settings to their initial values. IRE_ flags, HeaderRow and the other per-instance
    ''' fields not named here keep the values they already had.
    ''' </summary>
    Public Sub ClearIREstruct(ByRef anIREstr As IREstruct)
        anIREstr.MULTISTATIONFILE = ""
        anIREstr.MULTISTATIONFILEDETAILS.Altitude_Column = -1
        ' Upper bound 72 gives slots 0 to 72; the loop below sets only 1 to 72, matching the
        ' 1-based writes in ReadLastIRE.
        ReDim anIREstr.MULTISTATIONFILEDETAILS.Pentad_Columns(72)
        For i As Integer = 1 To 72
            anIREstr.MULTISTATIONFILEDETAILS.Pentad_Columns(i) = -1
        Next
        ReDim anIREstr.MULTISTATIONFILEDETAILS.Dekad_Column(36)

        For i As Integer = 1 To 36
            anIREstr.MULTISTATIONFILEDETAILS.Dekad_Column(i) = -1
        Next
        ReDim anIREstr.MULTISTATIONFILEDETAILS.Day_Columns(31)

        For i As Integer = 1 To 31
            anIREstr.MULTISTATIONFILEDETAILS.Day_Columns(i) = -1
        Next

        ReDim anIREstr.MULTISTATIONFILEDETAILS.Month_Columns(12)

        For i As Integer = 1 To 12
            anIREstr.MULTISTATIONFILEDETAILS.Month_Columns(i) = -1
        Next

        ' A comma is the default separator for both the station file and the station location
        ' file.
        anIREstr.MULTISTATIONFILEDETAILS.Delimiter = ","
        anIREstr.MULTISTATIONFILEDETAILS.Latitude_Column = -1
        anIREstr.MULTISTATIONFILEDETAILS.Longitude_Column = -1
        anIREstr.MULTISTATIONFILEDETAILS.MissingVal = 0
        anIREstr.MULTISTATIONFILEDETAILS.NumHdrLines = 0
        anIREstr.MULTISTATIONFILEDETAILS.StationID_Column = -1
        anIREstr.MULTISTATIONFILEDETAILS.Year_Column = -1
        ' IDs are compared ignoring case by default.
        anIREstr.MULTISTATIONFILEDETAILS.IgnoreCase = True
        anIREstr.MULTISTATIONFILEDETAILS.Month_Column = -1


        anIREstr.MULTISTATIONFILEDETAILS.StationLocationFile = ""
        anIREstr.MULTISTATIONFILEDETAILS.StationLocationFileID_Column = -1

        anIREstr.MULTISTATIONFILEDETAILS.StnLocnDelimiter = ","
        anIREstr.MULTISTATIONFILEDETAILS.StnLocnMissingVal = 0
        anIREstr.MULTISTATIONFILEDETAILS.StnLocnNumHdrLines = 0


        anIREstr.STATIONFOLDER = ""
        anIREstr.STATIONPREFIX = ""
        anIREstr.STATIONDATEFORMAT = ""
        anIREstr.STATIONSUFFIX = ""
        anIREstr.GRIDFOLDER = ""
        anIREstr.GRIDPREFIX = ""
        anIREstr.GRIDDATEFORMAT = ""
        anIREstr.GRIDSUFFIX = ""
        ' Zeros mark the date bracket and current date as not set.
        anIREstr.DATEBRACKETfrom.Dekad = 0
        anIREstr.DATEBRACKETfrom.Month = 0
        anIREstr.DATEBRACKETfrom.Year = 0
        anIREstr.DATEBRACKETto.Dekad = 0
        anIREstr.DATEBRACKETto.Month = 0
        anIREstr.DATEBRACKETto.Year = 0
        anIREstr.OUTPUTFOLDER = ""
        anIREstr.OUTPUTPREFIX = ""
        anIREstr.OUTPUTDATEFORMAT = ""
        anIREstr.OUTPUTSUFFIX = ""
        anIREstr.OUTPUTSTATSFILE = ""
        anIREstr.DATE_.Dekad = 0
        anIREstr.DATE_.Month = 0
        anIREstr.DATE_.Year = 0
        anIREstr.STATION = ""
        anIREstr.GRID = ""
        anIREstr.OUTPUT = ""
        anIREstr.OUTPIXELSIZE = 0.0
        anIREstr.OUTSAMPLEGRID = ""

        ' Shared members are per type, so they are reset through the type name. Without this,
        ' settings from an earlier read would carry into the next.
        IREstruct.STATIONDELIMITER = ","
        IREstruct.SEARCHRADIUS = 3000
        IREstruct.WEIGHTPOWER = 2.0
        IREstruct.MINSTNS = 3
        IREstruct.MAXSTNS = 10
        IREstruct.MAXEFFECTIVEDIST = 300
        IREstruct.INTERPOLATIONALGORITHM = "idw_s"
        IREstruct.INTERPOLATIONALGORITHMDEK = "idw_o"
        IREstruct.FUZZFACTOR = 1.0
        IREstruct.FORCEDLONGRANGEVAL = 1.0
        IREstruct.FORCEDLONGRANGEVALDEK = 0.33
        ' -9999 to -9999 is the default missing-value range.
        anIREstr.MISSINGVALUEFROM = -9999
        anIREstr.MISSINGVALUETO = -9999


        IREstruct.DIAGNOSTICOUTPUTS = False
        IREstruct.UNBIASMISSINGVALUEFROM = -9999
        IREstruct.UNBIASMISSINGVALUETO = -9999
        IREstruct.MINPERMISSIBLEVALUE = -32768
        IREstruct.MAXPERMISSIBLEVALUE = 32767
        IREstruct.MINCROSSVALDIST = 0
        ' -9999 marks the extent as not given, matching the initial values of these Shared fields.
        IREstruct.LRX = -9999
        IREstruct.LRY = -9999
        IREstruct.ULX = -9999
        IREstruct.ULY = -9999
    End Sub

    ''' <summary>
    ''' Returns the third comma-separated field of the first line whose first field is
    ''' "outputfolder", trimmed. Example: "outputfolder, true, C:\out" gives "C:\out". Returns
    ''' Nothing when the file or the line is missing, or when reading fails.
    ''' </summary>
    Public Function ReadGeoCLIMoutputFolder() As String
        Dim tempholder As String = (Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)) & "\GeoCLIM\ProgramSettings\GeoCLIM_WhatToSave.txt"
        If System.IO.File.Exists(tempholder) Then
            Dim outputpath As String
            ' FileShare.ReadWrite lets another process keep the file open for writing while it is
            ' read here.
            Dim afunctionstream As New IO.FileStream(tempholder, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            Dim afuncstreamreader As New IO.StreamReader(afunctionstream)
            Try
                Do Until afuncstreamreader.EndOfStream
                    Dim bline As String = afuncstreamreader.ReadLine
                    Dim anarrayholder() As String = bline.Split(",")
                    ' Only lines with exactly three fields are considered; others are skipped.
                    If Not IsNothing(anarrayholder) AndAlso anarrayholder.GetUpperBound(0) = 2 Then
                        For i = 0 To anarrayholder.GetUpperBound(0) : anarrayholder(i) = anarrayholder(i).Trim() : Next
                        Select Case anarrayholder(0).ToLower.Trim
                            Case "outputfolder"
                                ' The first matching line wins; Exit Do skips the rest of the
                                ' file.
                                outputpath = anarrayholder(2)
                                Exit Do
                        End Select

                    End If
                Loop
                afuncstreamreader.Close()
                ' outputpath is still Nothing when no line matched.
                Return outputpath
            Catch ex As Exception
                ' On an exception the reader is closed and the function ends without a Return, so
                ' the caller gets Nothing.
                afuncstreamreader.Close()

            End Try
        End If
    End Function
End Module
