' Converts a run of dated netCDF grid files, one per month or per dekad, into single-band BIL
' raster files. The form's controls supply the folders, the name prefixes and suffixes, the date
' formats and the missing values. The OK handler chooses the monthly or the dekadal generator from
' the input date format. Each generator walks the date range and builds the expected input path
' for each date. For each file that exists it calls ReadHeader and GetVariableNames, reads the
' data variable's first time step and writes it with a BIL header. ReadHeader fills the shared
' ImgHdr (dimension names, grid size, origin, cell size, type code) and the time-origin fields, so
' it must run on a file before that file's grid is read.
Imports System.Text
Public Class frmNetCDFtoBil_ManyNetCDF
    ''' <summary>
    ''' Holds the geometry of the file being converted; ReadHeader and GetVariableNames overwrite it
    ''' per file, and a field keeps its earlier file's value when a later file has no matching
    ''' dimension or attribute.
    ''' </summary>
    Structure HeaderInfo
        Dim longitude_name As String            ' name of longitude variable
        Dim latitude_name As String              ' name of the latitude variable
        ''' <summary>
        ''' nrows and ncols are the lengths of the dimensions named lat, lati or latitude and lon,
        ''' long or longitude, matched without regard to case.
        ''' </summary>
        Dim nrows As Integer
        Dim ncols As Integer
        ''' <summary>
        ''' xdim and ydim are cell sizes taken from each coordinate variable's actual_range divided
        ''' by the cell count minus one; ulxmap is the first longitude of its range and ulymap the
        ''' second latitude of its range.
        ''' </summary>
        Dim xdim As Double
        Dim ydim As Double
        Dim ulxmap As Double
        Dim ulymap As Double

        ''' <summary>
        ''' nbits is a type code rather than a plain width: 8 byte, 16 short, 32 int, 33 float and
        ''' 65 double, so int and float data, both 32 bits wide, take separate branches in the
        ''' generators.
        ''' </summary>
        Dim nbits As Integer
    End Structure
    ''' <summary>
    ''' Indexed by the selected index of cmbGeoCLIMDataType; with five entries (0 to 4), index 5 of
    ''' that combo falls outside it and the type handler treats it as the case that lists every
    ''' dataset.
    ''' </summary>
    Dim ClimateDataTypes() As ClimateDataType = {ClimateDataType.ppt, ClimateDataType.tav, ClimateDataType.tmn, ClimateDataType.tmx, ClimateDataType.pet}
    ''' <summary>
    ''' Filled by LoadDateFormats; the grid and output date-format combos are read by index into
    ''' this array, so each combo's item at index i stands for dateformats(i).
    ''' </summary>
    Dim dateformats() As String
    Dim globalattribs As New frmNetCDFglobalInfo
    ''' <summary>
    ''' Set by each generator from txtGridMissingValFrom; when that text is blank it becomes the
    ''' text 255 through the implicit conversion of CByte(255) to String.
    ''' </summary>
    Dim missingvalue As String
    ''' <summary>
    ''' Members after Second count up from 1, so Hour is 3 and Day is 4; a DataTimeUnit that no file
    ''' has set stays 0, which matches no member.
    ''' </summary>
    Public Enum TimeUnitType
        Second = 1
        Minute
        Hour
        Day
        Week
        Dekad
        Month
        Year
    End Enum
    ''' <summary>
    ''' This nested DateTime shadows System.DateTime inside the class, so StartDateTime is this
    ''' plain field structure, filled from a "days since" or "hours since" text attribute.
    ''' </summary>
    Structure DateTime
        Public Year As Integer
        Public Month As Integer
        Public Day As Integer
        Public Hour As Integer
        Public Minute As Integer
        Public Second As Double
    End Structure
    ''' <summary>
    ''' Set by ReadHeader to Day or Hour together with StartDateTime.
    ''' </summary>
    Dim DataTimeUnit As TimeUnitType
    Public StartDateTime As DateTime
    Public ImgHdr As HeaderInfo
    ''' <summary>
    ''' Rebuilds the sixteen format patterns, indices 0 to 15, that the file-name builders and
    ''' IsDateFormatMonthly interpret; the Load handler calls it before any handler reads
    ''' dateformats.
    ''' </summary>
    Public Sub LoadDateFormats()
        ReDim dateformats(15)
        dateformats(0) = "YYYYMMK"
        dateformats(1) = "YYYYEK"
        dateformats(2) = "YYMMK"
        dateformats(3) = "YYEK"
        dateformats(4) = "MMK"
        dateformats(5) = "EK"
        dateformats(6) = "K"
        dateformats(7) = "YYYYMM"
        dateformats(8) = "YYMM"
        dateformats(9) = "MM"
        dateformats(10) = "YYYYMMP"
        dateformats(11) = "YYYYPT"
        dateformats(12) = "YYMMP"
        dateformats(13) = "YYPT"
        dateformats(14) = "MMP"
        dateformats(15) = "PT"

    End Sub
    Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Requires a selection in both month combos and both year combos, then lets the selected input
    ''' format decide whether files are named by month or by dekad and runs the matching generator.
    ''' </summary>
    Private Sub bntOK_Click(sender As System.Object, e As System.EventArgs) Handles bntOK.Click
        If cmbMonthFrom.SelectedIndex = -1 Or cmbMonthTo.SelectedIndex = -1 Or cmbYearFrom.SelectedIndex = -1 Or cmbYearTo.SelectedIndex = -1 Then
            MsgBox("Please specify the dates to convert.", MsgBoxStyle.Information, "Missing information")
            ' Opening the From month list points the user at the first field to fill.
            cmbMonthFrom.DroppedDown = True
            Return
        End If
        Dim datestring As String
        ' Relies on LoadDateFormats having run in the Load handler.
        datestring = dateformats(cmbGridDateFormat.SelectedIndex)
        If IsDateFormatMonthly(datestring) = True Then
            generateMonthlyBilFromNetCDFfiles()
        Else
            generateDekadalBilFromNetCDFfiles()
        End If

    End Sub
    ''' <summary>
    ''' For each month from the From date to the To date, builds the input file name and skips
    ''' months whose file is absent. Each file found has its first time step written as one BIL file
    ''' named with the output format, prefix and suffix. Results go straight to disk, and the only
    ''' summary is the count in the closing message box. A failed open or inquiry jumps to [error],
    ''' which ends the whole run, so later files are not converted and no summary is shown.
    ''' </summary>
    Sub generateMonthlyBilFromNetCDFfiles()
        Dim fieldname As String = "rfe"
        missingvalue = txtGridMissingValFrom.Text
        Dim CleanBilHdr As Boolean
        Dim MonthlyDatesAddedOrAveraged As Boolean
        Dim gridsInputDateFormat As String

        ' CInt of the output missing-value text, for example "-9999" gives -9999; blank or
        ' non-numeric text makes CInt raise an exception before any file is touched.
        Dim SpecifiedNodataVal As Integer = CInt(txtOutputMissing.Text)
        Dim StartDate, EndDate As MonthDate

        Dim monthstoconvert, pos As Integer
        Dim bilfolder As String = txtOutputFolder.Text
        Dim tempnetcdfgridpath, netcdffoldername As String
        Dim netcdfGridNames() As String
        Dim newBilHdr As gisfunctions.gisTypes.BilHeader
        Dim strOldLatName As String
        Dim IsLongitudeVariable As Boolean

        Dim corder() As Integer
        Dim LatVarIndex As Integer
        Dim LonVarIndex As Integer
        Dim nvars As Integer
        Dim sBuf As StringBuilder
        Dim sName As String
        Dim cdfAttLatDimIndex As Integer

        Dim txthead As String
        Dim o As String
        Dim n As Integer
        Dim ncid As Integer
        Dim latdimid As Integer
        Dim londimid As Integer
        Dim varid As Integer
        Dim ndims_in As Integer
        Dim varx, vary As Integer
        Dim nvars_in As Integer
        Dim natts_in As Integer
        Dim vartype_in As Integer
        Dim unlimdimid_in As Integer

        Dim varstart(), varcount(), varstride(), varshape() As Integer

        Dim netCDFStartDate, LastDateProcessed As MonthDate

        Dim netCDFDataDateInterval As Integer

        Dim AllCDFfields() As String                'contains the variable name containing the data values
        Dim monthoffset As Integer
        Dim netCDFDatalayer As String
        Dim cdfFormatType As NetCDF.nc_type
        Dim TempString As String
        Dim xstring As String
        Dim dimlen As Integer
        Dim AttNumericVals() As Single
        Dim cdfAttLonDimIndex As Integer
        Dim cdfGridValFloat() As Single
        Dim OverwrittenFileCount As Integer

        Dim cdfGridValByte() As Byte
        Dim cdfGridValByteOutput() As Byte
        Dim BilHdrForByteMonth As MonthDate
        Dim newbilFileName As String

        Dim cdfGridValShort() As Short
        Dim cdfGridValShortoutput() As Short
        Dim BilHdrForShortMonth As MonthDate

        Dim cdfGridValInt() As Int32
        Dim cdfGridValIntOutput() As Int32
        Dim BilHdrForIntMonth As MonthDate

        Dim BilHdrForFloatMonth As MonthDate
        Dim cdfGridValFloatoutput() As Single

        ' A trailing backslash lets file names be appended straight to the folder.
        If bilfolder.EndsWith("\") = False Then bilfolder = bilfolder & "\"

        CleanBilHdr = False
        'The dates of interest
        StartDate = MakeMonthDate(cmbMonthFrom.Text, cmbYearFrom.Text)
        EndDate = MakeMonthDate(cmbMonthTo.Text, cmbYearTo.Text)
        ' Used as the inclusive upper bound of offsets from StartDate, so offsets 0 through
        ' monthstoconvert are tried; a negative result means the loop body never runs.
        monthstoconvert = Subtract2Months(EndDate, StartDate)

        pos = 0
        netcdffoldername = txtGridFolder.Text
        ' Normalizes the input folder so the generated file name can be appended directly.
        If netcdffoldername.EndsWith(IO.Path.DirectorySeparatorChar) = False Then netcdffoldername = netcdffoldername & IO.Path.DirectorySeparatorChar

        ' Inputs are looked up with the grid date format and outputs named with the output date
        ' format, so the two naming schemes can differ.
        gridsInputDateFormat = dateformats(cmbGridDateFormat.SelectedIndex)

        Dim datetoProcess As MonthDate

        Dim newdatestring As String
        newdatestring = dateformats(cmbOutputDateFormat.SelectedIndex)

        Dim RecordsProcessed As Integer
        RecordsProcessed = 0              ' number of records processed
        For monthoffset = 0 To monthstoconvert
            ' The month at this offset from StartDate drives both the input lookup and the output
            ' name.
            datetoProcess = AddMonths(StartDate, monthoffset)
            tempnetcdfgridpath = netcdffoldername & MakeMonthDateFileName(gridsInputDateFormat, datetoProcess, txtGridPrefix.Text, txtGridSuffix.Text)
            ' Months without an input file are skipped without a message and do not count toward
            ' RecordsProcessed.
            If IO.File.Exists(tempnetcdfgridpath) = True Then
                RecordsProcessed = RecordsProcessed + 1
                'return the output file path
                Dim newbilpath As String
                newbilpath = bilfolder & MakeMonthDateFileName(newdatestring, datetoProcess, txtOutputPrefix.Text, txtOutputSuffix.Text)

                ' ReadHeader runs first because it sets ImgHdr's coordinate names, size, origin,
                ' cell size and nbits for this file, which the variable filter and the header
                ' below use; its text listing is kept in o only.
                o = ReadHeader(tempnetcdfgridpath)
                'return variable names
                Dim varnames() As String
                varnames = GetVariableNames(tempnetcdfgridpath)
                Dim q As Integer
                Dim ValueFieldName As String

                ' The data variable is whichever variable is not time, time_bnds or one of the two
                ' coordinate names; if several qualify, the last one in variable order wins, and
                ' if none does this loop does not set ValueFieldName.
                For q = 0 To varnames.GetUpperBound(0)
                    If varnames(q) <> "time" And varnames(q) <> "time_bnds" And _
                       varnames(q) <> ImgHdr.latitude_name And varnames(q) <> ImgHdr.longitude_name Then
                        ValueFieldName = varnames(q)
                    End If
                Next

                ' Collects each converted input path in order, growing the array by one slot per
                ' file with ReDim Preserve.
                ReDim Preserve netcdfGridNames(pos)
                netcdfGridNames(pos) = tempnetcdfgridpath
                pos = pos + 1

                strOldLatName = Nothing

                ReDim corder(1)
                sBuf = New StringBuilder(128)
                sName = sBuf.ToString

                ' open the file
                n = NetCDF.nc_open(tempnetcdfgridpath, NetCDF.NC_NOWRITE, ncid)
                ' A failed open jumps to [error] and ends the run.
                If n <> 0 Then GoTo [error]

                n = NetCDF.nc_inq(ncid, ndims_in, nvars_in, natts_in, unlimdimid_in)
                If n <> 0 Then GoTo [error]

                ' Looks up the id of the data variable by the name chosen above; that id drives
                ' the grid read in the nbits branch.
                n = NetCDF.nc_inq_varid(ncid, ValueFieldName, varid)

                Dim newarray(,) As Integer

                Dim ncols, nrows As Integer

                '  get the dimensions
                nrows = 0
                ' nrows and ncols are re-read here from this file's coordinate dimensions and size
                ' the read buffers, while the header below uses ImgHdr.nrows and ImgHdr.ncols,
                ' which ReadHeader filled from the same dimensions.
                NetCDF.nc_inq_dimid(ncid, ImgHdr.latitude_name, latdimid)
                NetCDF.nc_inq_dimlen(ncid, latdimid, nrows)
                'get columns
                ncols = 0
                NetCDF.nc_inq_dimid(ncid, ImgHdr.longitude_name, londimid)
                NetCDF.nc_inq_dimlen(ncid, londimid, ncols)

                ' For nc_get_vars, varstart, varcount and varstride as start, count and stride
                ' read one time step of nrows by ncols cells, so the data variable
                ' is expected as (time, lat, lon) in that order.
                varstart = {0, 0, 0}
                varcount = {1, nrows, ncols}
                varstride = {1, 1, 1}

                ' Single band, line interleaved, byte order I (the BIL code for Intel,
                ' little-endian order); the grid values are copied from ImgHdr, so they describe
                ' this file only because ReadHeader just ran on it.
                newBilHdr = New gisfunctions.gisTypes.BilHeader
                newBilHdr.byteorder = "I"
                newBilHdr.layout = "BIL"
                newBilHdr.nbands = 1
                ' Carries the HeaderInfo type code, so float data is written with 33 here rather
                ' than a plain bit count.
                newBilHdr.nbits = ImgHdr.nbits
                newBilHdr.ulxmap = ImgHdr.ulxmap
                newBilHdr.ulymap = ImgHdr.ulymap
                newBilHdr.ncols = ImgHdr.ncols
                newBilHdr.nrows = ImgHdr.nrows
                newBilHdr.xdim = ImgHdr.xdim
                newBilHdr.ydim = ImgHdr.ydim

                Dim OutputBILFolder As String
                ' Repeats the bilfolder normalization; the output names below join this folder to
                ' the prefix.
                OutputBILFolder = txtOutputFolder.Text
                If OutputBILFolder.EndsWith("\") = False Then OutputBILFolder = OutputBILFolder & "\"
                Dim outputBILPrefix, outputBILSuffix As String
                outputBILPrefix = txtOutputPrefix.Text
                outputBILSuffix = txtOutputSuffix.Text


                ' Time index 0: only the first time step of each file is converted.
                varstart(0) = 0
                If ImgHdr.nbits = 8 Then
                    ' Each buffer holds one full grid of nrows times ncols cells; 200 rows by 300
                    ' columns gives 60000 cells, indices 0 to 59999.
                    ReDim cdfGridValByte(nrows * ncols - 1)
                    ReDim cdfGridValByteOutput(nrows * ncols - 1)
                    If missingvalue = "" Then missingvalue = CByte(255)
                    n = NetCDF.nc_get_vars_schar(ncid, varid, varstart, varcount, varstride, cdfGridValByte)
                    ' Cells equal to 255 count as missing and take the output nodata value; a
                    ' negative nodata is first raised to 0 so CByte can hold it, so -9999 gives 0
                    ' in byte output, and CByte still needs nodata no higher than 255.
                    For zzy = 0 To cdfGridValByte.GetUpperBound(0)
                        cdfGridValByteOutput(zzy) = cdfGridValByte(zzy)
                        If SpecifiedNodataVal < 0 Then SpecifiedNodataVal = 0
                        If cdfGridValByteOutput(zzy) = CByte(255) Then cdfGridValByteOutput(zzy) = CByte(SpecifiedNodataVal)
                    Next
                    ' Only month and year are copied into a fresh MonthDate for naming the output.
                    BilHdrForByteMonth.Month = datetoProcess.Month
                    BilHdrForByteMonth.Year = datetoProcess.Year

                    ' The folder joined to the prefix is passed as the prefix, so the returned
                    ' name is a full path.
                    newbilFileName = MakeMonthDateFileName(newdatestring, BilHdrForByteMonth, OutputBILFolder & outputBILPrefix, outputBILSuffix)
                    gisfunctions.MapIO.writeArrayToBilFile(newbilFileName, cdfGridValByteOutput, newBilHdr)
                ElseIf ImgHdr.nbits = 16 Then
                    ReDim cdfGridValShort(nrows * ncols - 1)
                    ReDim cdfGridValShortoutput(nrows * ncols - 1)
                    If missingvalue = "" Then missingvalue = CByte(255)
                    n = NetCDF.nc_get_vars_short(ncid, varid, varstart, varcount, varstride, cdfGridValShort)
                    For zzy = 0 To cdfGridValShort.GetUpperBound(0)
                        cdfGridValShortoutput(zzy) = cdfGridValShort(zzy)
                        If cdfGridValShortoutput(zzy) = Int16.MaxValue Then cdfGridValShortoutput(zzy) = CShort(SpecifiedNodataVal)
                    Next
                    BilHdrForShortMonth.Month = datetoProcess.Month
                    BilHdrForShortMonth.Year = datetoProcess.Year
                    newbilFileName = MakeMonthDateFileName(newdatestring, BilHdrForShortMonth, OutputBILFolder & outputBILPrefix, outputBILSuffix)
                    gisfunctions.MapIO.writeArrayToBilFile(newbilFileName, cdfGridValShortoutput, newBilHdr)
                ElseIf ImgHdr.nbits = 32 Then
                    ReDim cdfGridValInt(nrows * ncols - 1)
                    ReDim cdfGridValIntOutput(nrows * ncols - 1)
                    If missingvalue = "" Then missingvalue = CByte(255)
                    n = NetCDF.nc_get_vars_int(ncid, varid, varstart, varcount, varstride, cdfGridValInt)
                    For zzy = 0 To cdfGridValInt.GetUpperBound(0)
                        cdfGridValIntOutput(zzy) = cdfGridValInt(zzy)
                        If cdfGridValIntOutput(zzy) = Int32.MaxValue Then cdfGridValIntOutput(zzy) = CInt(SpecifiedNodataVal)
                    Next
                    BilHdrForIntMonth.Month = datetoProcess.Month
                    BilHdrForIntMonth.Year = datetoProcess.Year
                    newbilFileName = MakeMonthDateFileName(newdatestring, BilHdrForIntMonth, OutputBILFolder & outputBILPrefix, outputBILSuffix)
                    gisfunctions.MapIO.writeArrayToBilFile(newbilFileName, cdfGridValIntOutput, newBilHdr)
                ElseIf ImgHdr.nbits = 33 Then
                    ReDim cdfGridValFloat(nrows * ncols - 1)
                    ReDim cdfGridValFloatoutput(nrows * ncols - 1)
                    If missingvalue = "" Then missingvalue = CByte(255)
                    n = NetCDF.nc_get_vars_float(ncid, varid, varstart, varcount, varstride, cdfGridValFloat)
                    For zzy = 0 To cdfGridValFloat.GetUpperBound(0)
                        cdfGridValFloatoutput(zzy) = cdfGridValFloat(zzy)
                        If cdfGridValFloatoutput(zzy) = Single.MaxValue Then cdfGridValFloatoutput(zzy) = SpecifiedNodataVal
                    Next
                    BilHdrForFloatMonth.Month = datetoProcess.Month
                    BilHdrForFloatMonth.Year = datetoProcess.Year
                    newbilFileName = MakeMonthDateFileName(newdatestring, BilHdrForFloatMonth, OutputBILFolder & outputBILPrefix, outputBILSuffix)
                    gisfunctions.MapIO.writeArrayToBilFile(newbilFileName, cdfGridValFloatoutput, newBilHdr)
                ElseIf ImgHdr.nbits = 65 Then

                End If

                'close file
                n = NetCDF.nc_close(ncid)
            End If
        Next

        ' RecordsProcessed counts the input files found in the range.
        If RecordsProcessed > 0 Then
            MsgBox(RecordsProcessed & " bil files successfully generated from netCDF files!", MsgBoxStyle.Information, "NetCDF Conversion")
        Else
            MsgBox("0 netCDF files matching the specifications were found. No bil files successfully made", MsgBoxStyle.Information, "NetCDF Conversion")
        End If

        ' Keeps the normal path from falling into the [error] block, which only the GoTo jumps
        ' reach.
        Return
[error]:
        ' n holds the code of the call that failed, and nc_strerror turns it into the netCDF
        ' library's message.
        MsgBox("error:" & NetCDF.nc_strerror(n))

    End Sub
    ''' <summary>
    ''' Same conversion as the monthly generator, stepping one dekad at a time. Dates carry a dekad
    ''' as well as month and year, taken from the dekad, month and year combos, and names come from
    ''' MakeDekadDateFileName. Per-file reading, nodata replacement, BIL writing and the [error]
    ''' exit follow the same rules as the monthly version.
    ''' </summary>
    Public Sub generateDekadalBilFromNetCDFfiles()
        Dim fieldname As String = "rfe"
        missingvalue = txtGridMissingValFrom.Text
        Dim CleanBilHdr As Boolean
        Dim MonthlyDatesAddedOrAveraged As Boolean
        Dim gridsInputDateFormat As String

        ' Same CInt conversion of the output missing-value text as in the monthly path.
        Dim SpecifiedNodataVal As Integer = CInt(txtOutputMissing.Text)
        Dim StartDate, EndDate As DekDate

        Dim dekadstoconvert, pos As Integer
        Dim bilfolder As String = txtOutputFolder.Text
        Dim tempnetcdfgridpath, netcdffoldername As String
        Dim netcdfGridNames() As String
        Dim newBilHdr As gisfunctions.gisTypes.BilHeader
        Dim strOldLatName As String
        Dim IsLongitudeVariable As Boolean

        Dim corder() As Integer
        Dim LatVarIndex As Integer
        Dim LonVarIndex As Integer
        Dim nvars As Integer
        Dim sBuf As StringBuilder
        Dim sName As String
        Dim cdfAttLatDimIndex As Integer

        Dim txthead As String
        Dim o As String
        Dim n As Integer
        Dim ncid As Integer
        Dim latdimid As Integer
        Dim londimid As Integer
        Dim varid As Integer
        Dim ndims_in As Integer
        Dim varx, vary As Integer
        Dim nvars_in As Integer
        Dim natts_in As Integer
        Dim vartype_in As Integer
        Dim unlimdimid_in As Integer

        Dim varstart(), varcount(), varstride(), varshape() As Integer

        Dim netCDFStartDate, LastDateProcessed As DekDate

        Dim netCDFDataDateInterval As Integer

        Dim AllCDFfields() As String                'contains the variable name containing the data values
        Dim dekadoffset As Integer
        Dim netCDFDatalayer As String
        Dim cdfFormatType As NetCDF.nc_type
        Dim TempString As String
        Dim xstring As String
        Dim dimlen As Integer
        Dim AttNumericVals() As Single
        Dim cdfAttLonDimIndex As Integer
        Dim cdfGridValFloat() As Single
        Dim OverwrittenFileCount As Integer

        Dim cdfGridValByte() As Byte
        Dim cdfGridValByteOutput() As Byte
        Dim BilHdrForByteDekad As DekDate
        Dim newbilFileName As String

        Dim cdfGridValShort() As Short
        Dim cdfGridValShortoutput() As Short
        Dim BilHdrForShortDekad As DekDate

        Dim cdfGridValInt() As Int32
        Dim cdfGridValIntOutput() As Int32
        Dim BilHdrForIntDekad As DekDate

        Dim BilHdrForFloatDekad As DekDate
        Dim cdfGridValFloatoutput() As Single

        If bilfolder.EndsWith("\") = False Then bilfolder = bilfolder & "\"

        CleanBilHdr = False
        'The dates of interest
        StartDate = MakeDekDate(cmbDekadFrom.Text, cmbMonthFrom.Text, cmbYearFrom.Text)
        EndDate = MakeDekDate(cmbDekadTo.Text, cmbMonthTo.Text, cmbYearTo.Text)

        ' Offsets 0 through dekadstoconvert are tried, both ends included; a negative result runs
        ' no iteration.
        dekadstoconvert = Subtract2Dekads(EndDate, StartDate)

        pos = 0
        netcdffoldername = txtGridFolder.Text
        If netcdffoldername.EndsWith(IO.Path.DirectorySeparatorChar) = False Then netcdffoldername = netcdffoldername & IO.Path.DirectorySeparatorChar

        gridsInputDateFormat = dateformats(cmbGridDateFormat.SelectedIndex)

        Dim datetoProcess As DekDate

        Dim newdatestring As String
        newdatestring = dateformats(cmbOutputDateFormat.SelectedIndex)

        Dim RecordsProcessed As Integer
        RecordsProcessed = 0              ' number of records processed
        For dekadoffset = 0 To dekadstoconvert
            ' The dekad at this offset from StartDate drives both the input lookup and the output
            ' name.
            datetoProcess = AddDekads(StartDate, dekadoffset)
            tempnetcdfgridpath = netcdffoldername & MakeDekadDateFileName(gridsInputDateFormat, datetoProcess, txtGridPrefix.Text, txtGridSuffix.Text)
            ' Dekads without an input file are skipped without a message and not counted.
            If IO.File.Exists(tempnetcdfgridpath) = True Then
                RecordsProcessed = RecordsProcessed + 1
                'return the output file path
                Dim newbilpath As String
                newbilpath = bilfolder & MakeDekadDateFileName(newdatestring, datetoProcess, txtOutputPrefix.Text, txtOutputSuffix.Text)

                ' ReadHeader must run before the variable filter and header setup, because both
                ' read the ImgHdr values it sets for this file.
                o = ReadHeader(tempnetcdfgridpath)
                'return variable names
                Dim varnames() As String
                varnames = GetVariableNames(tempnetcdfgridpath)
                Dim q As Integer
                Dim ValueFieldName As String

                ' Same choice of data variable as the monthly path: the last variable that is not
                ' time, time_bnds or a coordinate wins.
                For q = 0 To varnames.GetUpperBound(0)
                    If varnames(q) <> "time" And varnames(q) <> "time_bnds" And _
                       varnames(q) <> ImgHdr.latitude_name And varnames(q) <> ImgHdr.longitude_name Then
                        ValueFieldName = varnames(q)
                    End If
                Next

                ReDim Preserve netcdfGridNames(pos)
                netcdfGridNames(pos) = tempnetcdfgridpath
                pos = pos + 1

                strOldLatName = Nothing

                ReDim corder(1)
                sBuf = New StringBuilder(128)
                sName = sBuf.ToString

                ' open the file
                n = NetCDF.nc_open(tempnetcdfgridpath, NetCDF.NC_NOWRITE, ncid)
                If n <> 0 Then GoTo [error]

                n = NetCDF.nc_inq(ncid, ndims_in, nvars_in, natts_in, unlimdimid_in)
                If n <> 0 Then GoTo [error]

                n = NetCDF.nc_inq_varid(ncid, ValueFieldName, varid)

                Dim newarray(,) As Integer

                Dim ncols, nrows As Integer

                '  get the dimensions
                nrows = 0
                ' Buffer sizes come from this file's coordinate dimensions; the header below takes
                ' ImgHdr's copies of the same lengths.
                NetCDF.nc_inq_dimid(ncid, ImgHdr.latitude_name, latdimid)
                NetCDF.nc_inq_dimlen(ncid, latdimid, nrows)
                'get columns
                ncols = 0
                NetCDF.nc_inq_dimid(ncid, ImgHdr.longitude_name, londimid)
                NetCDF.nc_inq_dimlen(ncid, londimid, ncols)

                varstart = {0, 0, 0}
                varcount = {1, nrows, ncols}
                varstride = {1, 1, 1}


                newBilHdr = New gisfunctions.gisTypes.BilHeader
                newBilHdr.byteorder = "I"
                newBilHdr.layout = "BIL"
                newBilHdr.nbands = 1
                newBilHdr.nbits = ImgHdr.nbits
                newBilHdr.ulxmap = ImgHdr.ulxmap
                newBilHdr.ulymap = ImgHdr.ulymap
                newBilHdr.ncols = ImgHdr.ncols
                newBilHdr.nrows = ImgHdr.nrows
                newBilHdr.xdim = ImgHdr.xdim
                newBilHdr.ydim = ImgHdr.ydim


                'Set up some variables to write the bil output
                Dim OutputBILFolder As String
                OutputBILFolder = txtOutputFolder.Text
                If OutputBILFolder.EndsWith("\") = False Then OutputBILFolder = OutputBILFolder & "\"
                Dim outputBILPrefix, outputBILSuffix As String
                outputBILPrefix = txtOutputPrefix.Text
                outputBILSuffix = txtOutputSuffix.Text


                ' Only the first time step of the file is read.
                varstart(0) = 0
                If ImgHdr.nbits = 8 Then
                    ReDim cdfGridValByte(nrows * ncols - 1)
                    ReDim cdfGridValByteOutput(nrows * ncols - 1)
                    If missingvalue = "" Then missingvalue = CByte(255)
                    n = NetCDF.nc_get_vars_schar(ncid, varid, varstart, varcount, varstride, cdfGridValByte)
                    ' Cells equal to 255 take the nodata value, with a negative nodata first
                    ' raised to 0 so CByte accepts it.
                    For zzy = 0 To cdfGridValByte.GetUpperBound(0)
                        cdfGridValByteOutput(zzy) = cdfGridValByte(zzy)
                        If SpecifiedNodataVal < 0 Then SpecifiedNodataVal = 0
                        If cdfGridValByteOutput(zzy) = CByte(255) Then cdfGridValByteOutput(zzy) = CByte(SpecifiedNodataVal)
                    Next
                    ' Dekad, month and year are all copied, so the output name carries the same
                    ' dekad as the input.
                    BilHdrForByteDekad.Dekad = datetoProcess.Dekad
                    BilHdrForByteDekad.Month = datetoProcess.Month
                    BilHdrForByteDekad.Year = datetoProcess.Year

                    newbilFileName = MakeDekadDateFileName(newdatestring, BilHdrForByteDekad, OutputBILFolder & outputBILPrefix, outputBILSuffix)
                    gisfunctions.MapIO.writeArrayToBilFile(newbilFileName, cdfGridValByteOutput, newBilHdr)
                ElseIf ImgHdr.nbits = 16 Then
                    ReDim cdfGridValShort(nrows * ncols - 1)
                    ReDim cdfGridValShortoutput(nrows * ncols - 1)
                    If missingvalue = "" Then missingvalue = CByte(255)
                    n = NetCDF.nc_get_vars_short(ncid, varid, varstart, varcount, varstride, cdfGridValShort)
                    ' Cells equal to 32767, Int16.MaxValue, take the nodata value.
                    For zzy = 0 To cdfGridValShort.GetUpperBound(0)
                        cdfGridValShortoutput(zzy) = cdfGridValShort(zzy)
                        If cdfGridValShortoutput(zzy) = Int16.MaxValue Then cdfGridValShortoutput(zzy) = CShort(SpecifiedNodataVal)
                    Next
                    BilHdrForShortDekad.Dekad = datetoProcess.Dekad
                    BilHdrForShortDekad.Month = datetoProcess.Month
                    BilHdrForShortDekad.Year = datetoProcess.Year
                    newbilFileName = MakeDekadDateFileName(newdatestring, BilHdrForShortDekad, OutputBILFolder & outputBILPrefix, outputBILSuffix)
                    gisfunctions.MapIO.writeArrayToBilFile(newbilFileName, cdfGridValShortoutput, newBilHdr)
                ElseIf ImgHdr.nbits = 32 Then
                    ReDim cdfGridValInt(nrows * ncols - 1)
                    ReDim cdfGridValIntOutput(nrows * ncols - 1)
                    If missingvalue = "" Then missingvalue = CByte(255)
                    n = NetCDF.nc_get_vars_int(ncid, varid, varstart, varcount, varstride, cdfGridValInt)
                    ' Cells equal to Int32.MaxValue take the nodata value.
                    For zzy = 0 To cdfGridValInt.GetUpperBound(0)
                        cdfGridValIntOutput(zzy) = cdfGridValInt(zzy)
                        If cdfGridValIntOutput(zzy) = Int32.MaxValue Then cdfGridValIntOutput(zzy) = CInt(SpecifiedNodataVal)
                    Next
                    BilHdrForIntDekad.Dekad = datetoProcess.Dekad
                    BilHdrForIntDekad.Month = datetoProcess.Month
                    BilHdrForIntDekad.Year = datetoProcess.Year
                    newbilFileName = MakeDekadDateFileName(newdatestring, BilHdrForIntDekad, OutputBILFolder & outputBILPrefix, outputBILSuffix)
                    gisfunctions.MapIO.writeArrayToBilFile(newbilFileName, cdfGridValIntOutput, newBilHdr)
                ElseIf ImgHdr.nbits = 33 Then
                    ReDim cdfGridValFloat(nrows * ncols - 1)
                    ReDim cdfGridValFloatoutput(nrows * ncols - 1)
                    If missingvalue = "" Then missingvalue = CByte(255)
                    n = NetCDF.nc_get_vars_float(ncid, varid, varstart, varcount, varstride, cdfGridValFloat)
                    ' Cells equal to Single.MaxValue take the nodata value as a Single.
                    For zzy = 0 To cdfGridValFloat.GetUpperBound(0)
                        cdfGridValFloatoutput(zzy) = cdfGridValFloat(zzy)
                        If cdfGridValFloatoutput(zzy) = Single.MaxValue Then cdfGridValFloatoutput(zzy) = SpecifiedNodataVal
                    Next
                    BilHdrForFloatDekad.Dekad = datetoProcess.Dekad
                    BilHdrForFloatDekad.Month = datetoProcess.Month
                    BilHdrForFloatDekad.Year = datetoProcess.Year
                    newbilFileName = MakeDekadDateFileName(newdatestring, BilHdrForFloatDekad, OutputBILFolder & outputBILPrefix, outputBILSuffix)
                    gisfunctions.MapIO.writeArrayToBilFile(newbilFileName, cdfGridValFloatoutput, newBilHdr)
                ElseIf ImgHdr.nbits = 65 Then

                End If

                'close file
                n = NetCDF.nc_close(ncid)
            End If
        Next

        ' The count is the number of input files found for the dekads in range.
        If RecordsProcessed > 0 Then
            MsgBox(RecordsProcessed & " bil files successfully generated from netCDF files!", MsgBoxStyle.Information, "NetCDF Conversion")
        Else
            MsgBox("0 netCDF files matching the specifications were found. No bil files successfully made", MsgBoxStyle.Information, "NetCDF Conversion")
        End If

        ' Keeps the normal path out of the [error] block.
        Return
[error]:
        MsgBox("error:" & NetCDF.nc_strerror(n))
    End Sub
    ''' <summary>
    ''' Opens the file read-only and builds a text listing of its dimensions, global attributes and
    ''' variables with their attributes, setting shared state along the way. ImgHdr gets names and
    ''' sizes from the lat/lon dimensions, origin and cell size from the coordinate variables'
    ''' actual_range, and nbits from the data variable's type. DataTimeUnit and StartDateTime come
    ''' from a "days since" or "hours since" text. It returns the listing; when a checked netCDF
    ''' call fails it shows a message and returns Nothing.
    ''' </summary>
    Private Function ReadHeader(ByVal netCDFfile As String) As String

        Dim ndims, nvars, natts, unlimdimid As Integer
        Dim retval, ncid, i, j As Integer
        Dim ndims_in As Integer
        Dim varid As Integer
        Dim nvars_in As Integer
        Dim natts_in As Integer
        Dim vartype_in As NetCDF.nc_type
        Dim unlimdimid_in As Integer

        Dim txthead As String = Nothing
        Dim globalattnames(), globallengths() As String
        Dim dimLen As Integer
        Dim ip, ir As Integer
        Dim lenp As Integer
        Dim varid2 As Integer
        Dim vartype As NetCDF.nc_type
        Dim atttype As NetCDF.nc_type
        Dim numvals As Integer

        Dim attnum As Integer
        Dim numvars As Integer
        Dim numdims As Integer
        Dim dimids() As Integer
        Dim numAutts As Integer
        Dim varid3 As Integer
        Dim attname As String
        Dim len As Integer
        Dim cname As String
        Dim attnamestr, atttextstr As String
        Dim ubytearray() As Byte
        Dim doublearray() As Double
        Dim floatarray() As Single
        Dim intarray() As Int32
        Dim shortarray() As Short
        Dim ubyteval As Byte
        Dim attxtype As NetCDF.nc_type
        Dim C As Single
        Dim lonatt As Single
        Dim latatt As String
        Dim latatt2() As String
        Dim latatt3() As String
        Dim latatt4() As String
        Dim latatt5 As String
        Dim latatt6() As String
        Dim latatt7() As String
        Dim latatt8() As String
        Dim dataTimeInfo() As String
        Dim datetime1() As String


        Dim varid4 As Integer
        Dim varx As Integer
        Dim vary As Integer
        Dim dimname As String
        Dim temp() As Int32
        Dim londimid As Integer
        Dim latdimname As String
        Dim varstart(), varcount(), varstride(), varshape() As Integer
        Dim londimname As String
        Dim latdimid As Integer
        Dim ncols, nrows As Integer
        Dim afloat As Single
        Dim bfloat As Single
        Dim nctype As NetCDF.nc_type
        Dim AttNumericValsX() As Single
        Dim AttNumericValsY() As Single


        Dim count(1) As Integer
        ' sName starts as the empty text of a new StringBuilder and is refilled from sBuf after
        ' each dimension query.
        Dim sBuf As StringBuilder = New StringBuilder(128)
        Dim sName As String = sBuf.ToString
        Dim cxAttributeNames As Integer
        Dim varid5 As Integer
        Dim fstring As String

        Dim retstring As String
        Dim fieldstring As String

        ' open the file
        retval = NetCDF.nc_open(netCDFfile, NetCDF.NC_NOWRITE, ncid)
        ' A failed open shows the library message and returns Nothing.
        If retval <> 0 Then GoTo [error]

        retval = NetCDF.nc_inq(ncid, ndims_in, nvars_in, natts_in, unlimdimid_in)
        If retval <> 0 Then GoTo [error]

        ' txthead starts as Nothing, which string concatenation in LogText treats as empty.
        LogText(txthead, "Read " & Str(ndims_in) & " dims, " & Str(nvars_in) & " vars, " & Str(natts_in) & " global atts, and an unlimited dimension of " & Str(unlimdimid_in) & ".")
        ' get the dimensions
        LogText(txthead, "")
        LogText(txthead, "dimensions:")
        ' Dimension ids run 0 to ndims_in - 1; names are compared lower-cased, so LAT or Longitude
        ' also match, and a later matching dimension overwrites an earlier one.
        For i = 0 To ndims_in - 1
            retval = NetCDF.nc_inq_dim(ncid, i, sBuf, dimLen)
            sName = sBuf.ToString
            If retval <> 0 Then GoTo [error]

            LogText(txthead, Str(i) & " " & sName & " = " & Str(dimLen) & " ;")

            Select Case sName.ToLower
                Case "lon", "long", "longitude"
                    ImgHdr.ncols = dimLen
                    ImgHdr.longitude_name = sName
                Case "lat", "lati", "latitude"
                    ImgHdr.nrows = dimLen
                    ImgHdr.latitude_name = sName
            End Select

        Next
        LogText(txthead, "")

        ' With no global attributes natts_in is 0, so both arrays get upper bound -1, meaning no
        ' elements, and the loop below does not run.
        ReDim globalattnames(natts_in - 1)
        ReDim globallengths(natts_in - 1)

        ' get global attributes
        LogText(txthead, "global attributes")
        For i = 0 To natts_in - 1
            ' varid -1 is the netCDF id for global attributes; names and text land in the local
            ' arrays and lines in txthead.
            ReadAttReturn(ncid, -1, txthead, i, globalattnames(i), globallengths(i), vartype)
        Next
        cname = ""
        Dim lengths() As String = Nothing
        Dim attnames() As String = Nothing

        sBuf = New StringBuilder(128)

        LogText(txthead, "")

        ' get variables

        LogText(txthead, "variables:")
        For i = 0 To nvars_in - 1
            ' nc_inq_var overwrites ndims_in and natts_in with this variable's own counts, so the
            ' attribute loop below walks this variable's attributes, not the global ones.
            retval = NetCDF.nc_inq_var(ncid, i, sBuf, vartype_in, ndims_in, count, natts_in)
            cname = sBuf.ToString

            varid2 = i

            ' numAutts receives this variable's number of dimensions and sizes dimids.
            retval = NetCDF.nc_inq_varndims(ncid, varid2, numAutts)
            ReDim dimids(numAutts - 1)
            retval = NetCDF.nc_inq_vardimid(ncid, varid2, dimids, numdims)

            Dim dimstring As String
            dimstring = Nothing
            Dim sBuf2 As StringBuilder = New StringBuilder(128)

            ' Dimension names are joined with a comma and space and none after the last, as in
            ' time, lat, lon.
            For j = 0 To numAutts - 1

                retval = NetCDF.nc_inq_dim(ncid, dimids(j), sBuf2, dimLen)

                If j = numAutts - 1 Then
                    dimstring = dimstring & sBuf2.ToString
                Else
                    dimstring = dimstring & sBuf2.ToString & ", "
                End If

            Next

            LogText(txthead, cname & " (" & vartype_in.ToString & "): " & dimstring)
            ' This check sees the result of the last dimension lookup, or of nc_inq_vardimid for a
            ' variable with no dimensions.
            If retval <> 0 Then GoTo [error]

            ' Fresh arrays for each variable, so entries for numeric attributes stay Nothing; the
            ' IsNothing test further down relies on this.
            ReDim lengths(natts_in - 1)
            ReDim attnames(natts_in - 1)
            For j = 0 To natts_in - 1
                ' Fills the attribute's name and type, and its text only when it is a text
                ' attribute.
                ReadAttReturn(ncid, i, txthead, j, attnames(j), lengths(j), atttype)

                If cname = ImgHdr.longitude_name Then
                    ' actual_range is matched case-insensitively, and only on the longitude
                    ' variable in this block.
                    If attnames(j).ToLower = "actual_range" Then
                        'read the actual range attributes
                        GetNumericAttributes(ncid, i, txthead, AttNumericValsX, j, attnames(j), lengths(j), atttype)
                        ImgHdr.ulxmap = AttNumericValsX(0)
                        Dim finx As Single
                        finx = AttNumericValsX(1)
                        ' Example: actual_range 30 to 40 over 11 columns gives ulxmap 30 and xdim
                        ' (40 - 30) / 10 = 1; the first element is used as the west end, so the
                        ' range is read as low then high, and a single column makes the divisor
                        ' zero.
                        ImgHdr.xdim = (finx - ImgHdr.ulxmap) / (ImgHdr.ncols - 1)
                    End If
                End If

                If cname = ImgHdr.latitude_name Then
                    If attnames(j).ToLower = "actual_range" Then
                        'read the actual range attributes
                        GetNumericAttributes(ncid, i, txthead, AttNumericValsY, j, attnames(j), lengths(j), atttype)
                        ' The second, higher element becomes the top row's latitude; example: -10
                        ' to 10 over 21 rows gives ulymap 10 and ydim (10 - (-10)) / 20 = 1.
                        ImgHdr.ulymap = AttNumericValsY(1)
                        Dim finy As Single
                        finy = AttNumericValsY(0)
                        ImgHdr.ydim = (ImgHdr.ulymap - finy) / (ImgHdr.nrows - 1)
                    End If
                End If

                ' Runs once per attribute of each variable that is neither coordinate nor time, so
                ' nbits ends up from the last such variable that has at least one attribute; a
                ' variable with no attributes never reaches it.
                If cname <> ImgHdr.longitude_name And cname <> ImgHdr.latitude_name And cname <> "time" And cname <> "time_bnds" Then
                    retval = NetCDF.nc_inq_var(ncid, i, sBuf, attxtype, ndims_in, count, natts_in)
                    ' Types outside these five leave nbits as it was.
                    Select Case attxtype
                        Case NetCDF.nc_type.NC_BYTE  ' 	single byte
                            ImgHdr.nbits = 8
                        Case NetCDF.nc_type.NC_INT ' signed 4 byte integer
                            ImgHdr.nbits = 32
                        Case NetCDF.nc_type.NC_DOUBLE
                            ImgHdr.nbits = 65
                        Case NetCDF.nc_type.NC_FLOAT
                            ImgHdr.nbits = 33
                        Case NetCDF.nc_type.NC_SHORT
                            ImgHdr.nbits = 16
                    End Select

                End If

                'I-ATTRIBUTES
                'The recorded attributes are based on the CF conventions for climate fields. 
                'Basically each field is required to have a rather complete metadata 
                'description in order to provide the grave values such as temporal and 
                'geographic references. The mandatory attributes are standard_name, 
                'units, and long_name. 

                If Not IsNothing(lengths(j)) Then
                    ' lengths(j) is filled only for NC_CHAR attributes, and numeric ones leave it
                    ' Nothing, hence the check above. Any text attribute of any variable that
                    ' starts with "days since" or "hours since" sets the time unit and origin, not
                    ' only one named units. The text holds a date and a time separated by a
                    ' space, as in "days since YYYY-MM-DD hh:mm:ss", or a date alone for
                    ' midnight. The date splits on "-" into year, month and day, and the time
                    ' splits on ":" into hour, minute and seconds.
                    If lengths(j).ToLower.StartsWith("days since") Then
                        ' Every matching attribute overwrites DataTimeUnit and StartDateTime, so
                        ' the last one in variable and attribute order wins.
                        DataTimeUnit = TimeUnitType.Day
                        Dim dstring As String

                        ' Substring skips the prefix by its length and TrimStart drops the space
                        ' after it.
                        dstring = lengths(j).Substring("days since".Length).TrimStart()
                        If IsNothing(dstring) Then dstring = lengths(j).Replace("days since", "")
                        ' Splits the date from the time on a space; a time part of 6:30:15 gives
                        ' Hour 6, Minute 30 and Second 15.0, and a date alone takes 0:0:0.
                        dataTimeInfo = dstring.Split(" ")

                        datetime1 = (dataTimeInfo(0).Split("-"))

                        ' The first three dash-separated parts are year, month and day; CInt
                        ' raises an exception on a part that is not a number.
                        StartDateTime.Year = CInt(datetime1(0))
                        StartDateTime.Month = CInt(datetime1(1))
                        StartDateTime.Day = CInt(datetime1(2))
                        latatt7 = (If(dataTimeInfo.Length > 1, dataTimeInfo(1), "0:0:0").Split(":"))

                        StartDateTime.Hour = CInt(latatt7(0))
                        StartDateTime.Minute = CInt(latatt7(1))

                        StartDateTime.Second = CDbl(latatt7(2))
                    ElseIf lengths(j).ToLower.StartsWith("hours since") Then
                        DataTimeUnit = TimeUnitType.Hour
                        Dim dstring As String

                        dstring = lengths(j).Substring("hours since".Length).TrimStart()
                        If IsNothing(dstring) Then dstring = lengths(j).Replace("hours since", "")
                        dataTimeInfo = dstring.Split(" ")
                        datetime1 = (dataTimeInfo(0).Split("-"))

                        StartDateTime.Year = CInt(datetime1(0))
                        StartDateTime.Month = CInt(datetime1(1))
                        StartDateTime.Day = CInt(datetime1(2))
                        latatt7 = (If(dataTimeInfo.Length > 1, dataTimeInfo(1), "0:0:0").Split(":"))

                        StartDateTime.Hour = CInt(latatt7(0))
                        StartDateTime.Minute = CInt(latatt7(1))

                        StartDateTime.Second = CDbl(latatt7(2))
                    End If
                End If

            Next
        Next

        ' close netcdf
        retval = NetCDF.nc_close(ncid)
        ' The file is closed here on the success path, and the listing is returned only when
        ' closing succeeds.
        If retval <> 0 Then
            GoTo [error]
        End If

        Return txthead
[error]:
        ' After the message the function ends without a Return value, so the caller receives
        ' Nothing.
        MsgBox("error:" & NetCDF.nc_strerror(retval))


    End Function

    ''' <summary>
    ''' Opens the file read-only and returns its variable names indexed by variable id. It repeats
    ''' ReadHeader's dimension scan, so it also sets ImgHdr's coordinate names and sizes. It reads
    ''' global attributes only into local arrays and a listing that is not returned. When a checked
    ''' call fails it shows a message and returns Nothing.
    ''' </summary>
    Private Function GetVariableNames(ByVal netCDFfile As String) As String()

        Dim ndims, nvars, natts, unlimdimid As Integer
        Dim retval, ncid, i, j As Integer
        Dim ndims_in As Integer
        Dim varid As Integer
        Dim nvars_in As Integer
        Dim natts_in As Integer
        Dim vartype_in As NetCDF.nc_type
        Dim unlimdimid_in As Integer

        Dim txthead As String = Nothing
        Dim globalattnames(), globallengths() As String
        Dim dimLen As Integer
        Dim ip, ir As Integer
        Dim lenp As Integer
        Dim varid2 As Integer
        Dim vartype As NetCDF.nc_type
        Dim numvals As Integer

        Dim attnum As Integer
        Dim numvars As Integer
        Dim numdims() As Integer
        Dim dimids() As Integer
        Dim numAutts As Integer
        Dim varid3 As Integer
        Dim attname As String
        Dim len As Integer
        Dim cname As String
        Dim dstring As String
        Dim attnamestr, atttextstr As String
        Dim ubytearray() As Byte
        Dim doublearray() As Double
        Dim floatarray() As Single
        Dim intarray() As Int32
        Dim shortarray() As Short
        Dim ubyteval As Byte
        Dim attxtype As NetCDF.nc_type
        Dim C As Single
        Dim lonatt As Single
        Dim latatt As String
        Dim latatt2() As String
        Dim latatt3() As String
        Dim latatt4() As String
        Dim latatt5 As String
        Dim latatt6() As String
        Dim latatt7() As String
        Dim latatt8() As String
        Dim dataTimeInfo() As String
        Dim datetime1() As String

        Dim varid4 As Integer
        Dim varx As Integer
        Dim vary As Integer
        Dim dimname As String
        Dim temp() As Int32
        Dim londimid As Integer
        Dim latdimname As String
        Dim varstart(), varcount(), varstride(), varshape() As Integer
        Dim londimname As String
        Dim latdimid As Integer
        Dim ncols, nrows As Integer
        Dim afloat As Single
        Dim bfloat As Single
        Dim nctype As NetCDF.nc_type


        Dim count(1) As Integer
        Dim sBuf As StringBuilder = New StringBuilder(128)
        Dim sName As String = sBuf.ToString
        Dim cxAttributeNames As Integer
        Dim varid5 As Integer
        Dim fstring As String

        Dim retstring As String
        Dim fieldstring As String

        Dim netcdfvariables() As String

        ' open the file
        retval = NetCDF.nc_open(netCDFfile, NetCDF.NC_NOWRITE, ncid)
        If retval <> 0 Then GoTo [error]

        retval = NetCDF.nc_inq(ncid, ndims_in, nvars_in, natts_in, unlimdimid_in)
        If retval <> 0 Then GoTo [error]

        LogText(txthead, "Read " & Str(ndims_in) & " dims, " & Str(nvars_in) & " vars, " & Str(natts_in) & " global atts, and an unlimited dimension of " & Str(unlimdimid_in) & ".")
        ' get the dimensions
        LogText(txthead, "")
        LogText(txthead, "dimensions:")
        ' Same dimension matching as ReadHeader, overwriting ImgHdr's coordinate names and sizes
        ' with this file's values.
        For i = 0 To ndims_in - 1
            retval = NetCDF.nc_inq_dim(ncid, i, sBuf, dimLen)
            sName = sBuf.ToString
            If retval <> 0 Then GoTo [error]

            LogText(txthead, Str(i) & " " & sName & " = " & Str(dimLen) & " ;")

            Select Case sName.ToLower
                Case "lon", "long", "longitude"
                    ImgHdr.ncols = dimLen
                    ImgHdr.longitude_name = sName
                Case "lat", "lati", "latitude"
                    ImgHdr.nrows = dimLen
                    ImgHdr.latitude_name = sName
            End Select

        Next
        LogText(txthead, "")

        ReDim globalattnames(natts_in - 1)
        ReDim globallengths(natts_in - 1)

        ' get global attributes
        LogText(txthead, "global attributes")
        For i = 0 To natts_in - 1
            ReadAttReturn(ncid, -1, txthead, i, globalattnames(i), globallengths(i), vartype)
        Next
        cname = ""
        Dim lengths() As String = Nothing
        Dim attnames() As String = Nothing

        sBuf = New StringBuilder(128)

        LogText(txthead, "")

        ' get variables

        LogText(txthead, "variables:")
        ' nvars_in sizes the result; with no variables the array has no elements.
        ReDim netcdfvariables(nvars_in - 1)
        For i = 0 To nvars_in - 1
            ' Only the name written to sBuf is kept; the other outputs of the query are discarded
            ' here.
            retval = NetCDF.nc_inq_var(ncid, i, sBuf, vartype_in, ndims_in, count, natts_in)
            netcdfvariables(i) = sBuf.ToString

        Next

        ' close netcdf
        retval = NetCDF.nc_close(ncid)
        If retval <> 0 Then
            GoTo [error]
        End If

        ' Names come back in variable id order, which the generators' last-match rule depends on.
        Return netcdfvariables
[error]:
        ' The function then ends without a value, so the caller receives Nothing.
        MsgBox("error:" & NetCDF.nc_strerror(retval))


    End Function

    ''' <summary>
    ''' Reads attribute attnum of variable varid (-1 for global) and appends a line for it to
    ''' mainstring. It sets attnamestr, and xtype once the type query runs. atttextstr is set only
    ''' for NC_CHAR attributes, which is how ReadHeader tells text from numeric ones. Values of the
    ''' four numeric types handled are logged one per line with their index; other types get no
    ''' line.
    ''' </summary>
    Private Sub ReadAttReturn(ByVal ncid As Integer, ByVal varid As Integer, ByRef mainstring As String, ByVal attnum As Integer, ByRef attnamestr As String, ByRef atttextstr As String, ByRef xtype As NetCDF.nc_type)
        Dim ubytearray() As Byte
        Dim doublearray() As Double
        Dim floatarray() As Single
        Dim intarray() As Int32
        Dim shortarray() As Int16
        Dim attlen As Integer
        Dim index As Integer
        Dim sBuf As StringBuilder = New StringBuilder(128)
        Dim sampleBuf As StringBuilder

        Dim retval As Integer = NetCDF.nc_inq_attname(ncid, varid, attnum, sBuf)
        attnamestr = sBuf.ToString
        If retval <> 0 Then GoTo [error]

        ' The name just read is passed back as text to query the attribute's type and length.
        retval = NetCDF.nc_inq_att(ncid, varid, sBuf.ToString, xtype, attlen)
        If retval <> 0 Then GoTo [error]
        Select Case xtype
            Case NetCDF.nc_type.NC_CHAR
                ' The buffer is sized to the attribute's length in characters.
                sampleBuf = New StringBuilder(attlen)
                retval = NetCDF.nc_get_att_text(ncid, varid, sBuf.ToString, sampleBuf)
                atttextstr = sampleBuf.ToString
                If retval <> 0 Then GoTo [error]
                LogText(mainstring, "     " & Str(varid) & ":" & Str(attnum) & " " & sBuf.ToString & "(" & Str(attlen) & "): " & atttextstr)

            ' Byte attributes are read as unsigned chars, so logged values range 0 to 255.
            Case NetCDF.nc_type.NC_BYTE  ' 	single byte
                ReDim ubytearray(attlen - 1)
                retval = NetCDF.nc_get_att_uchar(ncid, varid, sBuf.ToString, ubytearray)
                If retval <> 0 Then GoTo [error]
                LogText(mainstring, "     " & Str(varid) & ":" & Str(attnum) & " " & sBuf.ToString & "(" & Str(attlen) & "): ")
                For index = 0 To attlen - 1
                    LogText(mainstring, "      " & Str(index) & ": " & Str(ubytearray(index)))
                Next
            Case NetCDF.nc_type.NC_INT ' signed 4 byte integer
                ReDim intarray(attlen - 1)
                retval = NetCDF.nc_get_att_int(ncid, varid, sBuf.ToString, intarray)
                If retval <> 0 Then GoTo [error]
                LogText(mainstring, "     " & Str(varid) & ":" & Str(attnum) & " " & sBuf.ToString & "(" & Str(attlen) & "): ")
                For index = 0 To attlen - 1
                    LogText(mainstring, "      " & Str(index) & ": " & Str(intarray(index)))
                Next
            Case NetCDF.nc_type.NC_DOUBLE
                ReDim doublearray(attlen - 1)
                retval = NetCDF.nc_get_att_double(ncid, varid, sBuf.ToString, doublearray)
                If retval <> 0 Then GoTo [error]
                LogText(mainstring, "     " & Str(varid) & ":" & Str(attnum) & " " & sBuf.ToString & "(" & Str(attlen) & "): ")
                For index = 0 To attlen - 1
                    LogText(mainstring, "      " & Str(index) & ": " & Str(doublearray(index)))
                Next
            Case NetCDF.nc_type.NC_FLOAT
                ReDim floatarray(attlen - 1)
                retval = NetCDF.nc_get_att_float(ncid, varid, sBuf.ToString, floatarray)
                If retval <> 0 Then GoTo [error]
                LogText(mainstring, "     " & Str(varid) & ":" & Str(attnum) & " " & sBuf.ToString & "(" & Str(attlen) & "): ")
                For index = 0 To attlen - 1
                    LogText(mainstring, "      " & Str(index) & ": " & Str(floatarray(index)))
                Next
            Case NetCDF.nc_type.NC_SHORT
                ReDim shortarray(attlen - 1)
                retval = NetCDF.nc_get_att_short(ncid, varid, sBuf.ToString, shortarray)
                If retval <> 0 Then GoTo [error]
                LogText(mainstring, "     " & Str(varid) & ":" & Str(attnum) & " " & sBuf.ToString & "(" & Str(attlen) & "): ")
                For index = 0 To attlen - 1
                    LogText(mainstring, "      " & Str(index) & ": " & Str(shortarray(index)))
                Next
        End Select
        Return
' On failure it shows a message and returns; the caller gets no error code and carries on with
' whatever was already set.
[error]:
        MsgBox("error:" & NetCDF.nc_strerror(retval))

    End Sub

    ''' <summary>
    ''' Appends one line ending in vbNewLine; a Nothing mainstring is treated as empty by
    ''' concatenation, so callers can start from Nothing.
    ''' </summary>
    Private Sub LogText(ByRef mainstring As String, ByVal appendedstring As String)
        mainstring = mainstring & appendedstring & vbNewLine
    End Sub
    ''' <summary>
    ''' Reads the same attribute that ReadAttReturn reads, but returns its values through
    ''' numericattrib converted to Single whatever the stored type, and logs only text attributes.
    ''' The array is resized to the attribute's length, so a two-value actual_range gives elements 0
    ''' and 1. Double values are narrowed to Single precision, and an integer type keeps its value
    ''' only where Single can represent it.
    ''' </summary>
    Private Sub GetNumericAttributes(ByVal ncid As Integer, ByVal varid As Integer, ByRef mainstring As String, ByRef numericattrib() As Single, ByVal attnum As Integer, _
            ByRef attnamestr As String, ByRef atttextstr As String, ByRef xtype As NetCDF.nc_type)
        Dim ubytearray() As Byte
        Dim doublearray() As Double
        Dim floatarray() As Single
        Dim intarray() As Int32
        Dim shortarray() As Int16
        Dim attlen As Integer
        Dim sBuf As StringBuilder = New StringBuilder(128)
        Dim sampleBuf As StringBuilder
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer
        Dim m As Integer

        Dim retval As Integer = NetCDF.nc_inq_attname(ncid, varid, attnum, sBuf)
        attnamestr = sBuf.ToString

        If retval <> 0 Then GoTo [error]


        retval = NetCDF.nc_inq_att(ncid, varid, sBuf.ToString, xtype, attlen)

        If retval <> 0 Then GoTo [error]
        Select Case xtype
            Case NetCDF.nc_type.NC_CHAR
                sampleBuf = New StringBuilder(attlen)
                retval = NetCDF.nc_get_att_text(ncid, varid, sBuf.ToString, sampleBuf)
                atttextstr = sampleBuf.ToString
                ' Left with length minus one drops the text's final character before logging.
                atttextstr = Strings.Left(atttextstr, Len(atttextstr) - 1)
                If retval <> 0 Then GoTo [error]
                LogText(mainstring, "     " & Str(varid) & ":" & Str(attnum) & " " & sBuf.ToString & "(" & Str(attlen) & "): " & atttextstr)

            Case NetCDF.nc_type.NC_BYTE  ' 	single byte
                ReDim ubytearray(attlen - 1)
                retval = NetCDF.nc_get_att_uchar(ncid, varid, sBuf.ToString, ubytearray)
                If retval <> 0 Then GoTo [error]
                ' numericattrib is ByRef, so this ReDim replaces the caller's array with one sized
                ' to the attribute.
                ReDim numericattrib(ubytearray.GetUpperBound(0))
                For j = 0 To numericattrib.GetUpperBound(0)
                    numericattrib(j) = ubytearray(j)
                Next

            Case NetCDF.nc_type.NC_INT ' signed 4 byte integer
                ReDim intarray(attlen - 1)
                retval = NetCDF.nc_get_att_int(ncid, varid, sBuf.ToString, intarray)
                If retval <> 0 Then GoTo [error]
                ReDim numericattrib(intarray.GetUpperBound(0))
                For k = 0 To numericattrib.GetUpperBound(0)
                    numericattrib(k) = intarray(k)
                Next

            Case NetCDF.nc_type.NC_DOUBLE
                ReDim doublearray(attlen - 1)
                retval = NetCDF.nc_get_att_double(ncid, varid, sBuf.ToString, doublearray)
                If retval <> 0 Then GoTo [error]
                ReDim numericattrib(doublearray.GetUpperBound(0))
                For l = 0 To numericattrib.GetUpperBound(0)
                    numericattrib(l) = doublearray(l)
                Next

            Case NetCDF.nc_type.NC_FLOAT
                ReDim floatarray(attlen - 1)
                retval = NetCDF.nc_get_att_float(ncid, varid, sBuf.ToString, floatarray)
                If retval <> 0 Then GoTo [error]
                ReDim numericattrib(floatarray.GetUpperBound(0))
                For m = 0 To numericattrib.GetUpperBound(0)
                    numericattrib(m) = floatarray(m)
                Next

            Case NetCDF.nc_type.NC_SHORT
                ReDim shortarray(attlen - 1)
                retval = NetCDF.nc_get_att_short(ncid, varid, sBuf.ToString, shortarray)
                If retval <> 0 Then GoTo [error]
                ReDim numericattrib(shortarray.GetUpperBound(0))
                For i = 0 To numericattrib.GetUpperBound(0)
                    numericattrib(i) = shortarray(i)
                Next
        End Select
        Return
[error]:
        MsgBox("error:" & NetCDF.nc_strerror(retval))

    End Sub

    Private Sub frmNetCDFtoBil_ManyNetCDF_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' Runs first so every later lookup into dateformats finds data.
        Call LoadDateFormats()
        ' Fills ClimateParamDatasetOptions; each loop in this form starts at index 1, so entry 0
        ' is never listed.
        Call ReadGeoCLIMdatasets(ClimateParamDatasetOptions, False, False, True)
        ' An upper bound below 1 means no entry at index 1 or above, so the dataset controls are
        ' hidden.
        If IsNothing(ClimateParamDatasetOptions) = True OrElse ClimateParamDatasetOptions.GetUpperBound(0) < 1 Then
            lblGeoCLIMdataset.Visible = False
            cmbGeoCLIMdataset.Visible = False
            cmbGeoCLIMDataType.Visible = False
        Else
            lblGeoCLIMdataset.Visible = True
            cmbGeoCLIMdataset.Visible = True
            cmbGeoCLIMDataType.Visible = True
            cmbGeoCLIMdataset.Items.Clear()
            Dim b As Integer
            For b = 1 To ClimateParamDatasetOptions.GetUpperBound(0)
                cmbGeoCLIMdataset.Items.Add(ClimateParamDatasetOptions(b).DatasetName)
            Next
            ' Index 5 is past the five ClimateDataTypes entries; setting it fires the type
            ' handler, which for 5 lists every dataset.
            cmbGeoCLIMDataType.SelectedIndex = 5
        End If

        ' Both year lists hold 101 years, the current year first and then each year back to 100
        ' years earlier.
        Dim years(100), thisyear As Integer

        thisyear = Now.Year
        Dim countyear As Integer
        cmbYearFrom.Items.Clear()
        cmbYearTo.Items.Clear()
        For countyear = 0 To 100
            years(countyear) = thisyear - countyear
            cmbYearFrom.Items.Add(CStr(years(countyear)))
            cmbYearTo.Items.Add(CStr(years(countyear)))
        Next
        ' The output folder starts at the GeoCLIM output folder, which btnDefaultOutput also
        ' restores.
        txtOutputFolder.Text = ReadGeoCLIMoutputFolder()
    End Sub

    ''' <summary>
    ''' Starts the dialog at the current grid folder when it exists; Cancel leaves the text
    ''' unchanged.
    ''' </summary>
    Private Sub cmdBrowseGridFolder_Click(sender As System.Object, e As System.EventArgs) Handles cmdBrowseGridFolder.Click
        Dim fldr As New FolderBrowserDialog
        If IO.Directory.Exists(txtGridFolder.Text) = True Then
            fldr.SelectedPath = txtGridFolder.Text
        End If
        If fldr.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtGridFolder.Text = fldr.SelectedPath
        End If

    End Sub

    ''' <summary>
    ''' Same as the grid-folder browser, for the output folder.
    ''' </summary>
    Private Sub btnBrowseOutput_Click(sender As System.Object, e As System.EventArgs) Handles btnBrowseOutput.Click
        Dim fldr As New FolderBrowserDialog
        If IO.Directory.Exists(txtOutputFolder.Text) = True Then
            fldr.SelectedPath = txtOutputFolder.Text
        End If
        If fldr.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtOutputFolder.Text = fldr.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' After the user confirms the overwrite warning, fills the output folder, prefix, suffix, date
    ''' format and missing value from the chosen dataset's settings.
    ''' </summary>
    Private Sub cmbGeoCLIMdataset_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbGeoCLIMdataset.SelectedIndexChanged
        If cmbGeoCLIMdataset.SelectedIndex <> -1 Then
            'prompt user the possible dangers of overwriting
            Dim msgstring As String
            msgstring = "Selecting a GeoCLIM dataset as output will cause existing geoclim data with dates specified here to be overwritten. Are you sure you want to continue?"
            If MsgBox(msgstring, MsgBoxStyle.YesNo, "Potential Overwrite Warning") = MsgBoxResult.No Then
                ' Resetting to -1 fires this handler again, and the -1 check makes that second
                ' call do nothing.
                cmbGeoCLIMdataset.SelectedIndex = -1
                Return
            End If

            Dim i, datasetindex, dateformatindex As Integer
            datasetindex = -1
            ' Matches by dataset name; if names repeat, the last match wins.
            For i = 1 To ClimateParamDatasetOptions.GetUpperBound(0)
                If ClimateParamDatasetOptions(i).DatasetName = cmbGeoCLIMdataset.Text Then
                    datasetindex = i
                End If
            Next

            ' With no name match the output fields stay as they were.
            If datasetindex = -1 Then Return

            txtOutputFolder.Text = ClimateParamDatasetOptions(datasetindex).DataFolder
            txtOutputPrefix.Text = ClimateParamDatasetOptions(datasetindex).DataPrefix
            txtOutputSuffix.Text = ClimateParamDatasetOptions(datasetindex).DataSuffix
            'determine dataformat
            dateformatindex = -1
            Dim j As Integer
            For j = 0 To dateformats.GetUpperBound(0)
                ' Formats match case-insensitively; an unmatched format leaves the output format
                ' combo as it was.
                If ClimateParamDatasetOptions(datasetindex).DataDateFormat.ToUpper = dateformats(j).ToUpper Then
                    dateformatindex = j
                End If
            Next
            If dateformatindex <> -1 Then
                cmbOutputDateFormat.SelectedIndex = dateformatindex
            End If
            ' This text later goes through CInt in the generators, so a dataset's missing value
            ' must be whole-number text.
            txtOutputMissing.Text = ClimateParamDatasetOptions(datasetindex).DataMissingFrom

        End If

    End Sub

    ''' <summary>
    ''' Clears the output settings and the grid format, then refills the dataset list with datasets
    ''' of the chosen type, or with all of them when nothing is selected or index 5 is chosen.
    ''' </summary>
    Private Sub cmbGeoCLIMDataType_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbGeoCLIMDataType.SelectedIndexChanged
        Dim i As Integer
        cmbGeoCLIMdataset.Items.Clear()
        txtOutputFolder.Text = ""
        txtOutputPrefix.Text = ""
        txtOutputSuffix.Text = ""
        txtOutputMissing.Text = ""
        cmbGridDateFormat.SelectedIndex = -1
        If cmbGeoCLIMDataType.SelectedIndex <> -1 And cmbGeoCLIMDataType.SelectedIndex <> 5 Then
            Dim ClimateDataTypeX As ClimateDataType
            ' Indices 0 to 4 map through ClimateDataTypes to ppt, tav, tmn, tmx and pet in that
            ' order.
            ClimateDataTypeX = ClimateDataTypes(cmbGeoCLIMDataType.SelectedIndex)
            For i = 1 To ClimateParamDatasetOptions.GetUpperBound(0)
                If ClimateParamDatasetOptions(i).DataType = ClimateDataTypeX Then
                    cmbGeoCLIMdataset.Items.Add(ClimateParamDatasetOptions(i).DatasetName)
                End If
            Next

        Else
            For i = 1 To ClimateParamDatasetOptions.GetUpperBound(0)
                cmbGeoCLIMdataset.Items.Add(ClimateParamDatasetOptions(i).DatasetName)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Resets the output settings: GeoCLIM output folder, the grid prefix reused, a .bil suffix,
    ''' -9999 nodata and the grid date format copied by index.
    ''' </summary>
    Private Sub btnDefaultOutput_Click(sender As System.Object, e As System.EventArgs) Handles btnDefaultOutput.Click
        txtOutputFolder.Text = ReadGeoCLIMoutputFolder()
        txtOutputPrefix.Text = txtGridPrefix.Text
        txtOutputSuffix.Text = ".bil"
        txtOutputMissing.Text = "-9999"
        cmbOutputDateFormat.SelectedIndex = cmbGridDateFormat.SelectedIndex
    End Sub

End Class
