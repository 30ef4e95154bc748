' Converts a run of gridded BIL rasters, one per month or per dekad, into one netCDF file per time
' step, each holding a single time slice with lat, lon and time axes and descriptive attributes.
' On load the form fills its pickers from the GeoCLIM dataset list, and picking a data type or
' dataset fills in the input folder, file-name prefix and suffix, date format and missing value.
' The OK handler checks the inputs and opens the shared global-attributes dialog when its title or
' data type is blank. It then uses the chosen grid date format to run either the monthly or the
' dekadal generator. Both generators walk the date range, build each input name from the grid
' format and each output name from the output format, and skip dates whose input file is absent.
Imports System.IO
Imports gisfunctions.MapIO


Public Class frmNetCDFfromBil_ManyNetCDF
    ''' <summary>
    ''' Maps the GeoCLIM data type combo's positions 0 to 4 to the enum values used to filter
    ''' datasets. Position 0 is ppt, 1 tav, 2 tmn, 3 tmx and 4 pet; the combo's position 5 has no
    ''' entry here and is handled apart in the data type handler.
    ''' </summary>
    Dim ClimateDataTypes As ClimateDataType() = {ClimateDataType.ppt, ClimateDataType.tav, ClimateDataType.tmn, ClimateDataType.tmx, ClimateDataType.pet}
    ''' <summary>
    ''' Date-format codes indexed by the same positions as the grid and output date format combos,
    ''' so a combo's SelectedIndex is used directly as an index into this array.
    ''' </summary>
    Dim dateformats As String()
    ''' <summary>
    ''' One dialog instance lives as long as the form, so titles and other entries typed once carry
    ''' over to later OK clicks; once its title and data type are filled, the dialog is no longer
    ''' shown.
    ''' </summary>
    Dim globalattribs As New frmNetCDFglobalInfo
    ''' <summary>
    ''' Fills dateformats with 16 codes at indices 0 to 15. It must run before anything indexes
    ''' dateformats, which is why the Load handler calls it first.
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
    ''' <summary>
    ''' Prepares the form: loads the format codes, fills the dataset and year pickers, sets the
    ''' output folder and selects the default dataset, whose change event then fills in the input
    ''' fields.
    ''' </summary>
    Private Sub frmBilToNetCDF_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LoadDateFormats()

        ' ClimateParamDatasetOptions is filled here and then read by every handler below; its
        ' entries are used from index 1 upward, and index 0 is never read in this form.
        ReadGeoCLIMdatasets(ClimateParamDatasetOptions, False, False, True)
        ' An upper bound below 1 means there is no dataset at index 1 or above, so the GeoCLIM
        ' pickers are hidden and the user fills the folder, prefix and format by hand.
        If IsNothing(ClimateParamDatasetOptions) OrElse ClimateParamDatasetOptions.GetUpperBound(0) < 1 Then 'If the GeoCLIM is not installed
            lblGeoCLIMdataset.Visible = False
            cmbGeoCLIMdataset.Visible = False
            cmbGeoCLIMDataType.Visible = False
        Else
            lblGeoCLIMdataset.Visible = True
            cmbGeoCLIMdataset.Visible = True
            cmbGeoCLIMDataType.Visible = True

            cmbGeoCLIMdataset.Items.Clear()
            ' Lists every dataset name first; the next step may replace this list with a filtered
            ' one.
            For j As Integer = 1 To ClimateParamDatasetOptions.GetUpperBound(0)
                cmbGeoCLIMdataset.Items.Add(ClimateParamDatasetOptions(j).DatasetName)
            Next

            ' Choosing the first data type raises cmbGeoCLIMDataType_SelectedIndexChanged when
            ' this changes the selection, which clears the list and refills it with only the
            ' datasets of that type.
            cmbGeoCLIMDataType.SelectedIndex = 0


        End If

        Dim nowyear As Integer
        Dim commondates(100) As Integer
        Dim i As Integer

        nowyear = Now.Year


        ' Offers 101 years, from the current year back 100 years, newest first, identically in the
        ' From and To year pickers.
        For i = 0 To 100
            commondates(i) = nowyear - i
            cmbYearFrom.Items.Add(CStr(commondates(i)))
            cmbYearTo.Items.Add(CStr(commondates(i)))
        Next


        txtOutput.Text = ReadGeoCLIMoutputFolder()

        ' When several datasets are flagged as default, the last one in the list wins. Selecting
        ' it raises the dataset handler, which copies its folder, prefix, suffix, format and
        ' missing value into the form.
        If Not IsNothing(ClimateParamDatasetOptions) Then
            For i = 1 To ClimateParamDatasetOptions.GetUpperBound(0)
                If ClimateParamDatasetOptions(i).IsDefault Then
                    cmbGeoCLIMdataset.SelectedItem = ClimateParamDatasetOptions(i).DatasetName
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Starts the folder browser at the current output folder when that folder exists, and only
    ''' replaces the text when the user confirms.
    ''' </summary>
    Private Sub btnBrowseOutput_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseOutput.Click
        If System.IO.Directory.Exists(txtOutput.Text) Then
            FolderBrowserDialog1.SelectedPath = txtOutput.Text
        End If
        If FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtOutput.Text = FolderBrowserDialog1.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' Validates the inputs in a fixed order and stops at the first gap, opening the matching
    ''' control so the user can fix it. It then runs the generator that matches the grid date
    ''' format.
    ''' </summary>
    Private Sub bntOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bntOK.Click
        Dim code1 As String

        ' All four month and year pickers must be chosen; the dekad pickers are not checked here
        ' even though the dekadal generator reads them.
        If cmbMonthFrom.SelectedIndex = -1 Or cmbMonthTo.SelectedIndex = -1 Or cmbYearFrom.SelectedIndex = -1 Or cmbYearTo.SelectedIndex = -1 Then
            MsgBox("Please specify the dates to convert.", MsgBoxStyle.Information, "Missing information")
            cmbMonthFrom.DroppedDown = True
            Exit Sub
        ElseIf Not System.IO.Directory.Exists(txtOutput.Text) Then
            MsgBox("Please specify a valid output folder.", MsgBoxStyle.Information, "Missing information")
            btnBrowseOutput.PerformClick()
            Exit Sub
        ElseIf cmbGridDateFormat.SelectedIndex = -1 Then
            MsgBox("Please select a grid date format before proceeding", MsgBoxStyle.Information, "Error")
            cmbGridDateFormat.DroppedDown = True
            Exit Sub
        ElseIf globalattribs.txtTitle.Text = "" Or globalattribs.cmbDataType.SelectedIndex = -1 Then
            ' For GeoCLIM types at positions 0 to 3 the position is copied straight into the
            ' dialog's data type combo, so the match relies on both combos listing those types in
            ' the same order, not on their names.
            If cmbGeoCLIMDataType.SelectedIndex <= 3 And cmbGeoCLIMdataset.SelectedIndex <> -1 Then
                globalattribs.cmbDataType.SelectedIndex = cmbGeoCLIMDataType.SelectedIndex
            End If

            ' Cancelling the dialog abandons the whole conversion without writing anything.
            If globalattribs.ShowDialog() <> Windows.Forms.DialogResult.OK Then
                Exit Sub
            End If
        End If

        ' The selected grid format decides the time step. A format that counts as neither monthly
        ' nor dekadal falls through both tests, so nothing is written and no message is shown.
        code1 = dateformats(cmbGridDateFormat.SelectedIndex)
        If DateFunctions.IsDateFormatMonthly(code1) = True Then
            generateMonthlyNetCDFfiles()
        Else
            If DateFunctions.IsDateFormatDekadal(code1) = True Then
                generateDekadalNetCDFfiles()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Writes one netCDF file per month in the chosen range for which an input grid exists. Each
    ''' file gets the time, lat and lon dimensions, coordinate variables, global and variable
    ''' attributes, and one time slice of 2-byte grid values. Any library error shows a message and
    ''' ends the whole run, leaving earlier files in place; the Finally block still closes the file
    ''' in progress.
    ''' </summary>
    Public Sub generateMonthlyNetCDFfiles()
        'note : assume that bils do not contain a valid_range att.
        '       assume that bils dont cotain any notes (notes define landmask, basemap, pubdate, productid)
        '       assume that bils do not contain a short descript (eg. precipitation 10-day average)
        Dim xlatdimid As Integer
        Dim xlondimid As Integer
        Dim timedimid As Integer
        Dim ntbnds As Integer
        Dim var_dimids() As Integer
        Dim tbnds_dimids() As Integer
        Dim xLat() As Integer
        Dim xLon() As Integer
        Dim timevec() As Integer
        Dim timebnds_id As Integer
        Dim start() As Integer
        Dim varname As String
        Dim count_precip() As Integer
        Dim timevals() As Integer
        Dim Latvals() As Single
        Dim Lonvals() As Single
        Dim returnstatus As Integer
        Dim M1bilfile As String
        Dim ncfileType As Integer
        Dim precipvals() As Int16
        Dim M1wksH_precip As gisfunctions.gisTypes.BilHeader
        Dim M1dv As MonthDate
        Dim todaysdate As ADate
        Dim MonthDays As Integer

        Dim ppt As String = "rfe"
        Dim GridDateFormat As String

        Dim M1tdF As MonthDate
        Dim M1tdT As MonthDate
        Dim no_months As Integer
        Dim i As Integer
        Dim converteddate As String

        ' Output folder; the netCDF library gets the full output path built from it.
        Dim ppath As String = txtOutput.Text
        Dim FileNotFound As Boolean
        Dim varunits As String

        Dim timeunitstring As String
        Dim actualrange() As Single
        Dim lenactualrange As Integer
        Dim ORIGIN As ADate
        Dim yearstart As Integer
        Dim validrange() As Int16
        Dim validrangecount As Integer
        Dim indexD As Integer
        Dim varid As Integer

        Dim strvalue() As String
        Dim missingstatus As Integer

        ' The trailing separator lets output file names be appended by plain concatenation. The
        ' netCDF library gets the path as it is, so it must be this system's separator.
        If Not ppath.EndsWith(Path.DirectorySeparatorChar) Then
            ppath = ppath & Path.DirectorySeparatorChar
        End If
        FileNotFound = False

        ' The From and To months are built from the picker texts, and the count of months between
        ' them sets the loop length.
        M1tdF = DateFunctions.MakeMonthDate(cmbMonthFrom.Text, cmbYearFrom.Text)
        M1tdT = DateFunctions.MakeMonthDate(cmbMonthTo.Text, cmbYearTo.Text)
        no_months = DateFunctions.Subtract2Months(M1tdT, M1tdF)
        ' missingstatus counts the input files found so far and is also the next free slot in
        ' strvalue.
        missingstatus = 0

        Dim inputfile As String
        Dim Datafolder As String
        Dim OutputDateFormat As String
        Datafolder = txtDataFolder.Text
        ' A backslash is appended so grid file names can be added by plain concatenation.
        If Not Datafolder.EndsWith("\") Then
            Datafolder = Datafolder & "\"
        End If

        ' The grid format names the input files and the output format names the netCDF files, so
        ' the two may differ, for example reading YYYYMM-named grids and writing names in another
        ' pattern.
        GridDateFormat = dateformats(cmbGridDateFormat.SelectedIndex)
        OutputDateFormat = dateformats(cmbOutputDateFormat.SelectedIndex)


        Dim p As Integer
        ' p counts the dates whose input file exists, and it is the number reported at the end.
        p = 0

        ' Runs for offsets 0 through no_months from the start month, both ends included. If the
        ' count is negative the body never runs and the "0 bil files" message is shown.
        For i = 0 To no_months
            M1dv = DateFunctions.AddMonths(M1tdF, i)
            inputfile = Datafolder & DateFunctions.MakeMonthDateFileName(GridDateFormat, M1dv, txtGridPrefix.Text, txtGridSuffix.Text)
            ' A month without an input grid is skipped silently and produces no output file.
            If File.Exists(inputfile) Then
                p = p + 1
                M1bilfile = ppath & DateFunctions.MakeMonthDateFileName(OutputDateFormat, M1dv, txtOutputPrefix.Text, txtOutputSuffix.Text)
                ' Keeps every input path found, in date order, growing the array one slot at a
                ' time.
                ReDim Preserve strvalue(missingstatus)
                strvalue(missingstatus) = inputfile
                missingstatus = missingstatus + 1

                ' The header supplies nrows, ncols, cell size and the upper-left coordinates from
                ' which the dimensions, coordinate values and actual_range attributes below are
                ' derived.
                M1wksH_precip = gisfunctions.MapIO.ReadBilOrFloat_Headerfile(inputfile)

                ' ncfileType receives the handle of the new file from nc_create and is passed to
                ' every later call for this file.
                ncfileType = 1
                ' NC_CLOBBER replaces any existing file of the same name, so rerunning over a
                ' range overwrites earlier output.
                returnstatus = NetCDF.nc_create(M1bilfile, NetCDF.nc_flag.NC_CLOBBER, ncfileType)
                ' This failure comes before the Try, so no close is attempted, and the run ends
                ' here.
                If returnstatus <> 0 Then
                    MsgBox("Error creating netcdf file")
                    Exit Sub
                End If

                ' Exit Sub inside this Try still runs the Finally, so each early return below
                ' closes the file before leaving.
                Try
                ' Each file holds a single time step, so the time dimension has length 1.
                returnstatus = NetCDF.nc_def_dim(ncfileType, "time", 1, timedimid)
                If returnstatus <> 0 Then
                    MsgBox("Error creating time dimension")
                    Exit Sub
                End If

                returnstatus = NetCDF.nc_def_dim(ncfileType, "lat", M1wksH_precip.nrows, xlatdimid)
                If returnstatus <> 0 Then
                    MsgBox("Error creating latitude dimension")
                    Exit Sub
                End If

                returnstatus = NetCDF.nc_def_dim(ncfileType, "lon", M1wksH_precip.ncols, xlondimid)
                If returnstatus <> 0 Then
                    MsgBox("Error creating longitude dimension")
                    Exit Sub
                End If

                ' nbnds has length 2, the lower and upper bound per time step, and is used only by
                ' time_bnds.
                returnstatus = NetCDF.nc_def_dim(ncfileType, "nbnds", 2, ntbnds)
                If returnstatus <> 0 Then
                    MsgBox("Error creating nbnds dimension")
                    Exit Sub
                End If

                ' The dimension ids are copied into these arrays now because the nc_def_var calls
                ' below overwrite xlatdimid, xlondimid and timedimid with variable ids. The data
                ' variable is shaped time × lat × lon in that order.
                ReDim var_dimids(2)
                var_dimids(0) = timedimid
                var_dimids(1) = xlatdimid
                var_dimids(2) = xlondimid
                ReDim tbnds_dimids(1)
                tbnds_dimids(0) = timedimid
                tbnds_dimids(1) = ntbnds

                ReDim xLat(0)
                ReDim xLon(0)
                ReDim timevec(0)

                xLat(0) = xlatdimid
                xLon(0) = xlondimid
                timevec(0) = timedimid

                ' After this call timedimid holds the id of the time variable, which is what the
                ' later attribute and data calls address.
                returnstatus = NetCDF.nc_def_var(ncfileType, "time", NetCDF.nc_type.NC_INT, 1, timevec, timedimid)
                If returnstatus <> 0 Then
                    MsgBox("Error defining var")
                    Exit Sub
                End If

                ' From here on xlatdimid is the id of the lat variable, and likewise xlondimid for
                ' lon after the next call.
                returnstatus = NetCDF.nc_def_var(ncfileType, "lat", NetCDF.nc_type.NC_FLOAT, 1, xLat, xlatdimid)
                If returnstatus <> 0 Then
                    MsgBox("Error defining var")
                    Exit Sub
                End If

                returnstatus = NetCDF.nc_def_var(ncfileType, "lon", NetCDF.nc_type.NC_FLOAT, 1, xLon, xlondimid)
                If returnstatus <> 0 Then
                    MsgBox("Error defining var")
                    Exit Sub
                End If

                returnstatus = NetCDF.nc_def_var(ncfileType, "time_bnds", NetCDF.nc_type.NC_INT, 2, tbnds_dimids, timebnds_id)
                If returnstatus <> 0 Then
                    MsgBox("Error defining var")
                    Exit Sub
                End If

                ' Only these four data type texts set the variable name and units. Monthly
                ' precipitation is labelled mm/month, where the dekadal generator uses mm/dekad.
                Select Case globalattribs.cmbDataType.Text
                    Case "Precipitation"
                        varname = "precip"
                        varunits = "mm/month"
                    Case "Minimum_Temperature"
                        varname = "mintemp"
                        varunits = "degrees_celcius"
                    Case "Maximum_Temperature"
                        varname = "maxtemp"
                        varunits = "degrees_celcius"
                    Case "Average_Temperature"
                        varname = "avtemp"
                        varunits = "degrees_celcius"

                End Select

                ' The grid variable is stored as 2-byte integers, which matches the short array
                ' read from the BIL file below.
                returnstatus = NetCDF.nc_def_var(ncfileType, varname, NetCDF.nc_type.NC_SHORT, 3, var_dimids, varid)
                If returnstatus <> 0 Then
                    MsgBox("Error defining var")
                    Exit Sub
                End If

                ' Varid -1 is the netCDF NC_GLOBAL id, so these attributes describe the whole file
                ' rather than one variable.
                returnstatus = PutVarTextAttribs(ncfileType, -1, "title", globalattribs.txtTitle.Text)
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                ' The history text records the creation month as a three-letter abbreviation
                ' followed by the year.
                returnstatus = PutVarTextAttribs(ncfileType, -1, "history", "created by GeoCLIM using netcdf.dll. " & DateFunctions.MM2MMM(Now.Month) & " " & Now.Year)
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                ' The optional global attributes are written only when their dialog fields are
                ' non-empty, so blank fields leave no empty attribute behind.
                If globalattribs.rtxtComments.Text <> "" Then
                    returnstatus = PutVarTextAttribs(ncfileType, -1, "comments", globalattribs.rtxtComments.Text)
                    If returnstatus <> 0 Then
                        Exit Sub
                    End If
                End If

                If globalattribs.txtPlatform.Text <> "" Then
                    returnstatus = PutVarTextAttribs(ncfileType, -1, "platform", globalattribs.txtPlatform.Text)
                    If returnstatus <> 0 Then
                        Exit Sub
                    End If
                End If

                If globalattribs.txtSource.Text <> "" Then
                    returnstatus = PutVarTextAttribs(ncfileType, -1, "source", globalattribs.txtSource.Text)
                    If returnstatus <> 0 Then
                        Exit Sub
                    End If
                End If

                If globalattribs.txtInstitution.Text <> "" Then
                    returnstatus = PutVarTextAttribs(ncfileType, -1, "institution", globalattribs.txtInstitution.Text)
                    If returnstatus <> 0 Then
                        Exit Sub
                    End If
                End If

                If globalattribs.txtReferences.Text <> "" Then
                    returnstatus = PutVarTextAttribs(ncfileType, -1, "references", globalattribs.txtReferences.Text)
                    If returnstatus <> 0 Then
                        Exit Sub
                    End If
                End If

                If globalattribs.txtCitation.Text <> "" Then
                    returnstatus = PutVarTextAttribs(ncfileType, -1, "citation", globalattribs.txtCitation.Text)
                    If returnstatus <> 0 Then
                        Exit Sub
                    End If
                End If

                ' These attributes describe the grid variable itself; the same set is written
                ' again later, after the missing value and units.
                returnstatus = PutVarTextAttribs(ncfileType, varid, "var_desc", globalattribs.cmbDataType.Text)
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, varid, "dataset", globalattribs.txtTitle.Text)
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, varid, "level_desc", "Surface")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, varid, "statistic", "Mean")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, varid, "parent_stat", "Individual Ob")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, varid, "standard_name", globalattribs.cmbDataType.Text.ToLower)
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                ' Because xlatdimid now holds the lat variable id, these attributes land on the
                ' lat coordinate variable.
                returnstatus = PutVarTextAttribs(ncfileType, xlatdimid, "units", "degreesN")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, xlatdimid, "long_name", "latitude")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                'actual_range
                ReDim actualrange(1)

                ' The lowest row's centre lies (nrows − 1) cell heights below the top row's
                ' centre. For example, ulymap 40, ydim 0.1 and 401 rows give a range of 0 to 40.
                actualrange(0) = M1wksH_precip.ulymap - M1wksH_precip.ydim * (M1wksH_precip.nrows - 1)
                actualrange(1) = M1wksH_precip.ulymap
                lenactualrange = actualrange.GetUpperBound(0) + 1
                returnstatus = NetCDF.nc_put_att_float(ncfileType, xlatdimid, "actual_range", NetCDF.nc_type.NC_FLOAT, lenactualrange, actualrange)
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, xlatdimid, "standard_name", "latitude_north")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, xlatdimid, "axis", "Y")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, xlatdimid, "coordinate_defines", "center")
                If returnstatus <> 0 Then
                    Exit Sub
                End If


                returnstatus = PutVarTextAttribs(ncfileType, xlondimid, "units", "degreeE")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, xlondimid, "long_name", "Longitude")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                'actual_range
                ReDim actualrange(1)
                ' Longitude runs east from the upper-left centre. For example, ulxmap −20, xdim
                ' 0.1 and 701 columns give −20 to 50.
                actualrange(0) = M1wksH_precip.ulxmap
                actualrange(1) = M1wksH_precip.ulxmap + M1wksH_precip.xdim * (M1wksH_precip.ncols - 1)
                lenactualrange = actualrange.GetUpperBound(0) + 1
                returnstatus = NetCDF.nc_put_att_float(ncfileType, xlondimid, "actual_range", NetCDF.nc_type.NC_FLOAT, lenactualrange, actualrange)
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, xlondimid, "standard_name", "longitude_east")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, xlondimid, "axis", "X")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                ' The coordinates are cell centres, which fits the BIL header's ulxmap and ulymap
                ' giving the centre of the upper-left cell.
                returnstatus = PutVarTextAttribs(ncfileType, xlondimid, "coordinate_defines", "center")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                ' The time origin is the first day of the file's own month, so its single time
                ' value of 0 means that day. For example, March 2010 gives "days since 2010-3-1
                ' 00:00:00"; month and day are not zero-padded.
                converteddate = "days since " & M1dv.Year & "-" & M1dv.Month & "-1 00:00:00"
                timeunitstring = converteddate



                returnstatus = PutVarTextAttribs(ncfileType, timedimid, "units", timeunitstring)
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, timedimid, "long_name", "Time")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                'actual_range
                ORIGIN.Day = 1
                ORIGIN.Month = 1
                ORIGIN.Year = 1800
                todaysdate.Day = 1
                todaysdate.Month = cmbMonthFrom.Text
                todaysdate.Year = cmbYearFrom.Text
                yearstart = 0

                ' MonthDays is the offset of the month's last day from the 1st, which is the month
                ' length less one. For example, March gives 30, April 29, and February 28 in a
                ' leap year or 27 otherwise.
                Select Case M1dv.Month
                    Case 1, 3, 5, 7, 8, 10, 12
                        MonthDays = 30
                    Case 4, 6, 9, 11
                        MonthDays = 29
                    Case 2
                        If DateFunctions.IsLeapYear(M1dv.Year) = True Then
                            MonthDays = 28
                        Else
                            MonthDays = 27
                        End If
                End Select

                ' The time actual_range spans the whole month as day offsets from its origin, for
                ' example 0 to 30 for any March.
                ReDim actualrange(1)
                actualrange(0) = yearstart
                actualrange(1) = MonthDays
                lenactualrange = actualrange.GetUpperBound(0) + 1
                returnstatus = NetCDF.nc_put_att_float(ncfileType, timedimid, "actual_range", NetCDF.nc_type.NC_FLOAT, lenactualrange, actualrange)
                If returnstatus <> 0 Then
                    Exit Sub
                End If


                ' A step and averaging period of one month, written in the year-month-day time
                ' layout.
                returnstatus = PutVarTextAttribs(ncfileType, timedimid, "delta_t", "0000-01-00 00:00:00")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, timedimid, "avg_period", "0000-01-00 00:00:00")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, timedimid, "prev_avg_period", "0000-10-00 00:00:00")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, timedimid, "standard_name", "time")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, timedimid, "axis", "T")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, varid, "long_name", globalattribs.txtTitle.Text)
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                'valid_range
                ReDim validrange(1)

                ' The grid variable's valid range is fixed at 0 to 1000 whatever the data type.
                validrange(0) = 0
                validrange(1) = 1000

                validrangecount = validrange.GetUpperBound(0) + 1


                returnstatus = NetCDF.nc_put_att_short(ncfileType, varid, "valid_range", NetCDF.nc_type.NC_SHORT, validrangecount, validrange)
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                'missing_value
                'Short datatype - used
                ReDim validrange(0)

                ' The missing value comes from the dataset settings or user entry, with −9999 used
                ' when the box is blank. The text is converted with CInt into a 2-byte slot, so
                ' non-numeric text or a value outside the Int16 range raises an exception instead
                ' of returning a status.
                If txtMissingFrom.Text <> "" Then
                    validrange(0) = CInt(txtMissingFrom.Text)
                Else
                    validrange(0) = -9999
                End If

                validrangecount = validrange.GetUpperBound(0) + 1
                returnstatus = NetCDF.nc_put_att_short(ncfileType, varid, "missing_value", NetCDF.nc_type.NC_SHORT, validrangecount, validrange)
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, varid, "units", varunits)
                If returnstatus <> 0 Then
                    Exit Sub
                End If


                'precision

                'Short datatype - used
                ReDim validrange(0)

                ' Precision and least_significant_digit are both written as 0, matching
                ' whole-number storage.
                validrange(0) = 0
                validrangecount = validrange.GetUpperBound(0) + 1

                returnstatus = NetCDF.nc_put_att_short(ncfileType, varid, "precision", NetCDF.nc_type.NC_SHORT, validrangecount, validrange)
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                'least_significant_digit

                'Short datatype - used
                ReDim validrange(0)

                validrange(0) = 0
                validrangecount = validrange.GetUpperBound(0) + 1


                returnstatus = NetCDF.nc_put_att_short(ncfileType, varid, "least_significant_digit", NetCDF.nc_type.NC_SHORT, validrangecount, validrange)
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                ' This second write of the descriptive attributes uses the same values as the
                ' first, so the file ends up with one copy of each.
                returnstatus = PutVarTextAttribs(ncfileType, varid, "var_desc", globalattribs.cmbDataType.Text)
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, varid, "dataset", globalattribs.txtTitle.Text)
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, varid, "level_desc", "Surface")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, varid, "statistic", "Mean")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, varid, "parent_stat", "Individual Ob")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, varid, "standard_name", globalattribs.cmbDataType.Text.ToLower)
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                'end global attributes

                returnstatus = NetCDF.nc_enddef(ncfileType)
                If returnstatus <> 0 Then
                    MsgBox("Error ending definition")
                    Exit Sub
                End If

                'input lons data
                ReDim Lonvals(M1wksH_precip.ncols - 1)
                ' One longitude per column, stepping east by xdim from the upper-left centre; the
                ' array length must equal the lon dimension, ncols.
                For indexD = 0 To M1wksH_precip.ncols - 1
                    Lonvals(indexD) = M1wksH_precip.ulxmap + M1wksH_precip.xdim * indexD
                Next

                returnstatus = NetCDF.nc_put_var_float(ncfileType, xlondimid, Lonvals)
                If returnstatus <> 0 Then
                    MsgBox("Error inputting longitudes data")
                    Exit Sub
                End If

                'input lats data
                ReDim Latvals(M1wksH_precip.nrows - 1)
                ' Latitudes decrease down the rows, so element 0 is the northernmost row. This
                ' matches the top-to-bottom row order of the grid values written below.
                For indexD = 0 To M1wksH_precip.nrows - 1
                    Latvals(indexD) = M1wksH_precip.ulymap - M1wksH_precip.ydim * indexD
                Next

                returnstatus = NetCDF.nc_put_var_float(ncfileType, xlatdimid, Latvals)
                If returnstatus <> 0 Then
                    MsgBox("Error inputting latitudes data")
                    Exit Sub
                End If


                ReDim timevals(0)

                ' The single time value is offset 0, meaning the first day of the month given in
                ' the time units.
                timevals(0) = 0


                returnstatus = NetCDF.nc_put_var_int(ncfileType, timedimid, timevals)
                If returnstatus <> 0 Then
                    MsgBox("Error inputting time data")
                    Exit Sub
                End If


                ' A freshly dimensioned start array is all zeros, so the write begins at time 0,
                ' row 0, column 0.
                ReDim start(2)
                ReDim count_precip(2)

                ' Count covers one time step and the full grid, so precipvals must hold at least
                ' nrows × ncols values in row order for the library to read.
                count_precip(0) = 1
                count_precip(1) = M1wksH_precip.nrows
                count_precip(2) = M1wksH_precip.ncols

                ' The BIL data are read as 2-byte integers straight into the array passed to
                ' netCDF, without any scaling.
                ReadAnyBilImageTo1D_ShortArray(inputfile, precipvals) '2-byte data
                start(0) = 0
                returnstatus = NetCDF.nc_put_vara_short(ncfileType, varid, start, count_precip, precipvals)
                If returnstatus <> 0 Then
                    MsgBox("Error inputting " & globalattribs.cmbDataType.Text & " data")
                    Exit Sub
                End If

                Finally
                    ' Runs on normal completion and on every Exit Sub inside the Try, so the
                    ' current file is always closed before the next one is created or the method
                    ' returns.
                    NetCDF.nc_close(ncfileType)
                End Try
            End If
        Next

        ' The success message appears only when the loop finishes; an error exit skips it even if
        ' some files were written.
        If p > 0 Then
            MsgBox(p & " NetCDF files successfully made!", MsgBoxStyle.Information, "NetCDF Conversion")
        Else
            MsgBox("0 bil files matching the specifications were found. No NetCDF files successfully made", MsgBoxStyle.Information, "NetCDF Conversion")
        End If
    End Sub
    ''' <summary>
    ''' The dekadal counterpart of generateMonthlyNetCDFfiles: it walks from the From dekad to the
    ''' To dekad and writes one single-step netCDF file per dekad with an input grid. The
    ''' dimensions, variables, attributes and error handling follow the monthly method; the time
    ''' units start at the dekad's first day, the time actual_range is the dekad's own length, and
    ''' precipitation units are mm/dekad.
    ''' </summary>
    Public Sub generateDekadalNetCDFfiles()
        'note : assume that bils do not contain a valid_range att.
        '       assume that bils dont cotain any notes (notes define landmask, basemap, pubdate, productid)
        '       assume that bils do not contain a short descript (eg. precipitation 10-day average)
        Dim xlatdimid As Integer
        Dim xlondimid As Integer
        Dim timedimid As Integer
        Dim ntbnds As Integer
        Dim var_dimids() As Integer
        Dim tbnds_dimids() As Integer
        Dim xLat() As Integer
        Dim xLon() As Integer
        Dim timevec() As Integer
        Dim timebnds_id As Integer
        Dim start() As Integer
        Dim varname As String
        Dim count_precip() As Integer
        Dim timevals() As Integer
        Dim Latvals() As Single
        Dim Lonvals() As Single
        Dim returnstatus As Integer
        Dim bilfile As String
        Dim ncfileType As Integer
        Dim precipvals() As Int16
        Dim wksH_precip As gisfunctions.gisTypes.BilHeader
        Dim dv As DekDate
        Dim todaysdate As ADate
        Dim MonthDays As Integer

        Dim ppt As String = "rfe"
        Dim GridDateFormat As String

        Dim td0 As DekDate
        Dim td1 As DekDate
        Dim no_dekads As Integer
        Dim i As Integer
        Dim converteddate As String

        ' Output folder; the netCDF library gets the full output path built from it.
        Dim ppath As String = txtOutput.Text
        Dim FileNotFound As Boolean
        Dim varunits As String

        Dim timeunitstring As String
        Dim actualrange() As Single
        Dim lenactualrange As Integer
        Dim ORIGIN As ADate
        Dim dekadstart As Integer
        Dim validrange() As Int16
        Dim validrangecount As Integer
        Dim indexD As Integer
        Dim varid As Integer

        Dim strvalue() As String
        Dim startADay As ADate
        Dim endADay As ADate

        Dim missingstatus As Integer


        ' The trailing separator lets output file names be appended by plain concatenation. The
        ' netCDF library gets the path as it is, so it must be this system's separator.
        If Not ppath.EndsWith(Path.DirectorySeparatorChar) Then
            ppath = ppath & Path.DirectorySeparatorChar
        End If
        FileNotFound = False

        ' Dekad dates are built from the dekad, month and year pickers. The dekad pickers are not
        ' checked in the OK handler before this.
        td0 = DateFunctions.MakeDekDate(cmbDekadFrom.Text, cmbMonthFrom.Text, cmbYearFrom.Text)
        td1 = DateFunctions.MakeDekDate(cmbDekadTo.Text, cmbMonthTo.Text, cmbYearTo.Text)
        ' no_dekads is the gap between the two dekads; the loop below runs from offset 0 to that
        ' gap inclusive.
        no_dekads = DateFunctions.Subtract2Dekads(td1, td0)
        missingstatus = 0

        Dim inputfile As String
        Dim Datafolder As String
        Dim OutputDateFormat As String
        Datafolder = txtDataFolder.Text
        ' A backslash is appended so grid file names can be added by plain concatenation.
        If Not Datafolder.EndsWith("\") Then
            Datafolder = Datafolder & "\"
        End If

        GridDateFormat = dateformats(cmbGridDateFormat.SelectedIndex)
        OutputDateFormat = dateformats(cmbOutputDateFormat.SelectedIndex)


        Dim p As Integer
        p = 0

        ' A negative gap skips the loop entirely and ends in the "0 bil files" message.
        For i = 0 To no_dekads
            dv = DateFunctions.AddDekads(td0, i)
            inputfile = Datafolder & DateFunctions.MakeDekadDateFileName(GridDateFormat, dv, txtGridPrefix.Text, txtGridSuffix.Text)
            ' A dekad without an input grid is skipped silently and does not count toward p.
            If File.Exists(inputfile) Then
                p = p + 1
                bilfile = ppath & DateFunctions.MakeDekadDateFileName(OutputDateFormat, dv, txtOutputPrefix.Text, txtOutputSuffix.Text)
                ReDim Preserve strvalue(missingstatus)
                strvalue(missingstatus) = inputfile
                missingstatus = missingstatus + 1

                ' The header's rows, columns, cell sizes and upper-left centre drive the
                ' dimensions, coordinate arrays and actual_range values below.
                wksH_precip = gisfunctions.MapIO.ReadBilOrFloat_Headerfile(inputfile)


                ncfileType = 1
                ' nc_create puts the new file's handle into ncfileType; NC_CLOBBER overwrites an
                ' existing file of the same name.
                returnstatus = NetCDF.nc_create(bilfile, NetCDF.nc_flag.NC_CLOBBER, ncfileType)
                If returnstatus <> 0 Then
                    MsgBox("Error creating netcdf file")
                    Exit Sub
                End If

                ' Every Exit Sub from here on still passes through the Finally, which closes the
                ' file.
                Try
                ' One time step per file, so the time dimension has length 1.
                returnstatus = NetCDF.nc_def_dim(ncfileType, "time", 1, timedimid)
                If returnstatus <> 0 Then
                    MsgBox("Error creating time dimension")
                    Exit Sub
                End If

                returnstatus = NetCDF.nc_def_dim(ncfileType, "lat", wksH_precip.nrows, xlatdimid)
                If returnstatus <> 0 Then
                    MsgBox("Error creating latitude dimension")
                    Exit Sub
                End If

                returnstatus = NetCDF.nc_def_dim(ncfileType, "lon", wksH_precip.ncols, xlondimid)
                If returnstatus <> 0 Then
                    MsgBox("Error creating longitude dimension")
                    Exit Sub
                End If

                returnstatus = NetCDF.nc_def_dim(ncfileType, "nbnds", 2, ntbnds)
                If returnstatus <> 0 Then
                    MsgBox("Error creating nbnds dimension")
                    Exit Sub
                End If

                ' These arrays take the dimension ids before nc_def_var replaces xlatdimid,
                ' xlondimid and timedimid with the matching variable ids.
                ReDim var_dimids(2)
                var_dimids(0) = timedimid
                var_dimids(1) = xlatdimid
                var_dimids(2) = xlondimid
                ReDim tbnds_dimids(1)
                tbnds_dimids(0) = timedimid
                tbnds_dimids(1) = ntbnds

                ReDim xLat(0)
                ReDim xLon(0)
                ReDim timevec(0)

                xLat(0) = xlatdimid
                xLon(0) = xlondimid
                timevec(0) = timedimid

                ' timedimid now receives the time variable id, used by the time attribute and data
                ' calls further down.
                returnstatus = NetCDF.nc_def_var(ncfileType, "time", NetCDF.nc_type.NC_INT, 1, timevec, timedimid)
                If returnstatus <> 0 Then
                    MsgBox("Error defining var")
                    Exit Sub
                End If

                returnstatus = NetCDF.nc_def_var(ncfileType, "lat", NetCDF.nc_type.NC_FLOAT, 1, xLat, xlatdimid)
                If returnstatus <> 0 Then
                    MsgBox("Error defining var")
                    Exit Sub
                End If

                returnstatus = NetCDF.nc_def_var(ncfileType, "lon", NetCDF.nc_type.NC_FLOAT, 1, xLon, xlondimid)
                If returnstatus <> 0 Then
                    MsgBox("Error defining var")
                    Exit Sub
                End If

                returnstatus = NetCDF.nc_def_var(ncfileType, "time_bnds", NetCDF.nc_type.NC_INT, 2, tbnds_dimids, timebnds_id)
                If returnstatus <> 0 Then
                    MsgBox("Error defining var")
                    Exit Sub
                End If

                ' Only these four data type texts assign a variable name and units; precipitation
                ' is labelled per dekad here.
                Select Case globalattribs.cmbDataType.Text
                    Case "Precipitation"
                        varname = "precip"
                        varunits = "mm/dekad"
                    Case "Minimum_Temperature"
                        varname = "mintemp"
                        varunits = "degrees_celcius"
                    Case "Maximum_Temperature"
                        varname = "maxtemp"
                        varunits = "degrees_celcius"
                    Case "Average_Temperature"
                        varname = "avtemp"
                        varunits = "degrees_celcius"

                End Select

                returnstatus = NetCDF.nc_def_var(ncfileType, varname, NetCDF.nc_type.NC_SHORT, 3, var_dimids, varid)
                If returnstatus <> 0 Then
                    MsgBox("Error defining var")
                    Exit Sub
                End If

                ' Varid -1 is NC_GLOBAL, so the title, history and optional fields become
                ' file-level attributes.
                returnstatus = PutVarTextAttribs(ncfileType, -1, "title", globalattribs.txtTitle.Text)
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, -1, "history", "created by GeoCLIM using netcdf.dll. " & DateFunctions.MM2MMM(Now.Month) & " " & Now.Year)
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                If globalattribs.rtxtComments.Text <> "" Then
                    returnstatus = PutVarTextAttribs(ncfileType, -1, "comments", globalattribs.rtxtComments.Text)
                    If returnstatus <> 0 Then
                        Exit Sub
                    End If
                End If

                If globalattribs.txtPlatform.Text <> "" Then
                    returnstatus = PutVarTextAttribs(ncfileType, -1, "platform", globalattribs.txtPlatform.Text)
                    If returnstatus <> 0 Then
                        Exit Sub
                    End If
                End If

                If globalattribs.txtSource.Text <> "" Then
                    returnstatus = PutVarTextAttribs(ncfileType, -1, "source", globalattribs.txtSource.Text)
                    If returnstatus <> 0 Then
                        Exit Sub
                    End If
                End If

                If globalattribs.txtInstitution.Text <> "" Then
                    returnstatus = PutVarTextAttribs(ncfileType, -1, "institution", globalattribs.txtInstitution.Text)
                    If returnstatus <> 0 Then
                        Exit Sub
                    End If
                End If

                If globalattribs.txtReferences.Text <> "" Then
                    returnstatus = PutVarTextAttribs(ncfileType, -1, "references", globalattribs.txtReferences.Text)
                    If returnstatus <> 0 Then
                        Exit Sub
                    End If
                End If

                If globalattribs.txtCitation.Text <> "" Then
                    returnstatus = PutVarTextAttribs(ncfileType, -1, "citation", globalattribs.txtCitation.Text)
                    If returnstatus <> 0 Then
                        Exit Sub
                    End If
                End If

                returnstatus = PutVarTextAttribs(ncfileType, varid, "var_desc", globalattribs.cmbDataType.Text)
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, varid, "dataset", globalattribs.txtTitle.Text)
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, varid, "level_desc", "Surface")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, varid, "statistic", "Mean")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, varid, "parent_stat", "Individual Ob")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, varid, "standard_name", globalattribs.cmbDataType.Text.ToLower)
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, xlatdimid, "units", "degreesN")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, xlatdimid, "long_name", "latitude")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                'actual_range
                ReDim actualrange(1)

                ' Latitude range from the bottom row centre to the top row centre: ulymap − ydim ×
                ' (nrows − 1) up to ulymap.
                actualrange(0) = wksH_precip.ulymap - wksH_precip.ydim * (wksH_precip.nrows - 1)
                actualrange(1) = wksH_precip.ulymap
                lenactualrange = actualrange.GetUpperBound(0) + 1
                returnstatus = NetCDF.nc_put_att_float(ncfileType, xlatdimid, "actual_range", NetCDF.nc_type.NC_FLOAT, lenactualrange, actualrange)
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, xlatdimid, "standard_name", "latitude_north")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, xlatdimid, "axis", "Y")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, xlatdimid, "coordinate_defines", "center")
                If returnstatus <> 0 Then
                    Exit Sub
                End If


                returnstatus = PutVarTextAttribs(ncfileType, xlondimid, "units", "degreeE")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, xlondimid, "long_name", "Longitude")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                'actual_range
                ReDim actualrange(1)
                ' Longitude range from the left column centre to ulxmap + xdim × (ncols − 1).
                actualrange(0) = wksH_precip.ulxmap
                actualrange(1) = wksH_precip.ulxmap + wksH_precip.xdim * (wksH_precip.ncols - 1)
                lenactualrange = actualrange.GetUpperBound(0) + 1
                returnstatus = NetCDF.nc_put_att_float(ncfileType, xlondimid, "actual_range", NetCDF.nc_type.NC_FLOAT, lenactualrange, actualrange)
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, xlondimid, "standard_name", "longitude_east")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, xlondimid, "axis", "X")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, xlondimid, "coordinate_defines", "center")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                ' The start day of the dekad becomes the day in the time origin, so time value 0
                ' in this file means the dekad's first day.
                Call DateFunctions.GetDekadStartAndEndDays(dv, startADay, endADay)
                converteddate = "days since " & dv.Year & "-" & dv.Month & "-" & startADay.Day & " 00:00:00"
                timeunitstring = converteddate

                returnstatus = PutVarTextAttribs(ncfileType, timedimid, "units", timeunitstring)
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, timedimid, "long_name", "Time")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                'actual_range
                ORIGIN.Day = 1
                ORIGIN.Month = 1
                ORIGIN.Year = 1800
                todaysdate.Day = 1
                todaysdate.Month = cmbMonthFrom.Text
                todaysdate.Year = cmbYearFrom.Text

                ' dv.Dekad counts dekads through the year (1 to 36), and the cases group them by
                ' position within the month. The offsets are counted from the first of the month.
                ' The first dekad gives 0..9 and the second 10..19. The third runs from 20 to the
                ' month's last day less one, e.g. 20..30 in a 31-day month and 20..27 in a
                ' non-leap February. actual_range stores them from the dekad's first day, the
                ' origin of the units, so the third dekad of a 31-day month gives 0..10.
                Select Case dv.Dekad
                    Case 1, 4, 7, 10, 13, 16, 19, 22, 25, 28, 31, 34
                        dekadstart = 0
                        MonthDays = 9

                    Case 2, 5, 8, 11, 14, 17, 20, 23, 26, 29, 32, 35
                        dekadstart = 10
                        MonthDays = 19

                    Case 3, 6, 9, 12, 15, 18, 21, 24, 27, 30, 33, 36
                        dekadstart = 20
                        ' Only the third dekad of a month depends on the month's length; leap
                        ' years are handled only for February.
                        Select Case dv.Month
                            Case 1, 3, 5, 7, 8, 10, 12
                                MonthDays = 30
                            Case 4, 6, 9, 11
                                MonthDays = 29
                            Case 2
                                If DateFunctions.IsLeapYear(dv.Year) = True Then
                                    MonthDays = 28
                                Else
                                    MonthDays = 27
                                End If
                        End Select
                End Select

                ' The lower bound is 0 because offsets are counted from the dekad's first day. For
                ' example, the second dekad gives 19 − 10 = 9, so 0 to 9, and the third dekad of a
                ' leap-year February gives 28 − 20 = 8.
                ReDim actualrange(1)
                actualrange(0) = 0
                actualrange(1) = MonthDays - dekadstart
                lenactualrange = actualrange.GetUpperBound(0) + 1
                returnstatus = NetCDF.nc_put_att_float(ncfileType, timedimid, "actual_range", NetCDF.nc_type.NC_FLOAT, lenactualrange, actualrange)
                If returnstatus <> 0 Then
                    Exit Sub
                End If


                ' Step, averaging period and previous averaging period are all 10 days in the
                ' year-month-day layout.
                returnstatus = PutVarTextAttribs(ncfileType, timedimid, "delta_t", "0000-00-10 00:00:00")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, timedimid, "avg_period", "0000-00-10 00:00:00")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, timedimid, "prev_avg_period", "0000-00-10 00:00:00")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, timedimid, "standard_name", "time")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, timedimid, "axis", "T")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, varid, "long_name", globalattribs.txtTitle.Text)
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                'valid_range
                ReDim validrange(1)

                ' The same fixed 0 to 1000 valid range as in the monthly output.
                validrange(0) = 0
                validrange(1) = 1000

                validrangecount = validrange.GetUpperBound(0) + 1


                returnstatus = NetCDF.nc_put_att_short(ncfileType, varid, "valid_range", NetCDF.nc_type.NC_SHORT, validrangecount, validrange)
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                'missing_value
                'Short datatype - used
                ReDim validrange(0)

                ' A blank box falls back to −9999. The CInt result is stored in a 2-byte slot, so
                ' text that is not a number, or is outside the Int16 range, throws instead of
                ' returning a status.
                If txtMissingFrom.Text <> "" Then
                    validrange(0) = CInt(txtMissingFrom.Text)
                Else
                    validrange(0) = -9999
                End If

                validrangecount = validrange.GetUpperBound(0) + 1
                returnstatus = NetCDF.nc_put_att_short(ncfileType, varid, "missing_value", NetCDF.nc_type.NC_SHORT, validrangecount, validrange)
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, varid, "units", varunits)
                If returnstatus <> 0 Then
                    Exit Sub
                End If


                'precision

                'Short datatype - used
                ReDim validrange(0)

                ' Precision and least_significant_digit are both 0, as in the monthly files.
                validrange(0) = 0
                validrangecount = validrange.GetUpperBound(0) + 1

                returnstatus = NetCDF.nc_put_att_short(ncfileType, varid, "precision", NetCDF.nc_type.NC_SHORT, validrangecount, validrange)
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                'least_significant_digit

                'Short datatype - used
                ReDim validrange(0)

                validrange(0) = 0
                validrangecount = validrange.GetUpperBound(0) + 1


                returnstatus = NetCDF.nc_put_att_short(ncfileType, varid, "least_significant_digit", NetCDF.nc_type.NC_SHORT, validrangecount, validrange)
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, varid, "var_desc", globalattribs.cmbDataType.Text)
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, varid, "dataset", globalattribs.txtTitle.Text)
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, varid, "level_desc", "Surface")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, varid, "statistic", "Mean")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, varid, "parent_stat", "Individual Ob")
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                returnstatus = PutVarTextAttribs(ncfileType, varid, "standard_name", globalattribs.cmbDataType.Text.ToLower)
                If returnstatus <> 0 Then
                    Exit Sub
                End If

                'end global attributes

                returnstatus = NetCDF.nc_enddef(ncfileType)
                If returnstatus <> 0 Then
                    MsgBox("Error ending definition")
                    Exit Sub
                End If

                'input lons data
                ReDim Lonvals(wksH_precip.ncols - 1)
                ' Column centres stepping east by xdim, one per lon entry.
                For indexD = 0 To wksH_precip.ncols - 1
                    Lonvals(indexD) = wksH_precip.ulxmap + wksH_precip.xdim * indexD
                Next

                returnstatus = NetCDF.nc_put_var_float(ncfileType, xlondimid, Lonvals)
                If returnstatus <> 0 Then
                    MsgBox("Error inputting longitudes data")
                    Exit Sub
                End If

                'input lats data
                ReDim Latvals(wksH_precip.nrows - 1)
                ' Row centres stepping south by ydim, so index 0 is the top row, matching the
                ' grid's row order.
                For indexD = 0 To wksH_precip.nrows - 1
                    Latvals(indexD) = wksH_precip.ulymap - wksH_precip.ydim * indexD
                Next

                returnstatus = NetCDF.nc_put_var_float(ncfileType, xlatdimid, Latvals)
                If returnstatus <> 0 Then
                    MsgBox("Error inputting latitudes data")
                    Exit Sub
                End If


                ReDim timevals(0)

                ' Offset 0 days from the dekad's start day given in the time units.
                timevals(0) = 0


                returnstatus = NetCDF.nc_put_var_int(ncfileType, timedimid, timevals)
                If returnstatus <> 0 Then
                    MsgBox("Error inputting time data")
                    Exit Sub
                End If


                ReDim start(2)
                ReDim count_precip(2)

                ' One time step covering the whole grid from the origin; precipvals must contain
                ' nrows × ncols shorts in row order.
                count_precip(0) = 1
                count_precip(1) = wksH_precip.nrows
                count_precip(2) = wksH_precip.ncols

                ' The raster is read as 2-byte integers and passed on unchanged.
                ReadAnyBilImageTo1D_ShortArray(inputfile, precipvals) '2-byte data
                start(0) = 0
                returnstatus = NetCDF.nc_put_vara_short(ncfileType, varid, start, count_precip, precipvals)
                If returnstatus <> 0 Then
                    MsgBox("Error inputting " & globalattribs.cmbDataType.Text & " data")
                    Exit Sub
                End If

                Finally
                    ' Closes the current file both after a full write and after any early exit
                    ' inside the Try.
                    NetCDF.nc_close(ncfileType)
                End Try
            End If
        Next


        ' Reports how many dates had an input grid; this is reached only when no error ended the
        ' run early.
        If p > 0 Then
            MsgBox(p & " NetCDF files successfully made!", MsgBoxStyle.Information, "NetCDF Conversion")
        Else
            MsgBox("0 bil files matching the specifications were found. No NetCDF files successfully made", MsgBoxStyle.Information, "NetCDF Conversion")
        End If
    End Sub
    ''' <summary>
    ''' Writes one text attribute to the given variable, or to the whole file when varid is −1
    ''' (NC_GLOBAL). It shows a message naming the attribute on failure and returns the library
    ''' status, which callers check to abort.
    ''' </summary>
    Public Function PutVarTextAttribs(ByVal ancid As Integer, ByVal varid As Integer, ByVal varname As String, ByVal varattrib As String)
        Dim returnstatus As Integer

        ' The length passed is the string's character count, so no terminating character is
        ' stored; a Nothing value gives length 0.
        returnstatus = NetCDF.nc_put_att_text(ancid, varid, varname, Len(varattrib), varattrib)
        If returnstatus <> 0 Then
            MsgBox("Error putting attribute: " & varname)
        End If

        Return returnstatus

    End Function
    ''' <summary>
    ''' Starts the folder browser at the current input folder when it exists and only replaces the
    ''' text when the user confirms.
    ''' </summary>
    Private Sub cmdBrowseGridFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBrowseGridFolder.Click
        If System.IO.Directory.Exists(txtDataFolder.Text) Then
            FolderBrowserDialog1.SelectedPath = txtDataFolder.Text
        End If
        If FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtDataFolder.Text = FolderBrowserDialog1.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' The output format follows the grid format only while no output format has been chosen; later
    ''' grid changes leave a chosen output format alone.
    ''' </summary>
    Private Sub cmbGridDateFormat_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbGridDateFormat.SelectedIndexChanged
        If cmbOutputDateFormat.SelectedIndex = -1 Then
            cmbOutputDateFormat.SelectedIndex = cmbGridDateFormat.SelectedIndex
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Changing the data type resets every field a dataset fills in, then lists only the datasets
    ''' of that type, or all of them for no selection or position 5.
    ''' </summary>
    Private Sub cmbGeoCLIMDataType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbGeoCLIMDataType.SelectedIndexChanged
        cmbGeoCLIMdataset.Items.Clear()
        txtDataFolder.Text = ""
        txtGridPrefix.Text = ""
        txtGridSuffix.Text = ""
        txtMissingFrom.Text = ""
        cmbGridDateFormat.SelectedIndex = -1
        Dim selectedDataType As ClimateDataType

        ' Position 5 has no entry in ClimateDataTypes, which covers positions 0 to 4, so it is
        ' sent to the unfiltered branch instead of indexing past the array.
        If cmbGeoCLIMDataType.SelectedIndex <> -1 And cmbGeoCLIMDataType.SelectedIndex <> 5 Then
            selectedDataType = ClimateDataTypes(cmbGeoCLIMDataType.SelectedIndex)
            For i = 1 To ClimateParamDatasetOptions.GetUpperBound(0)
                If ClimateParamDatasetOptions(i).DataType = selectedDataType Then
                    cmbGeoCLIMdataset.Items.Add(ClimateParamDatasetOptions(i).DatasetName)
                End If
            Next
            ' The default dataset is looked up in the full list. If it belongs to the chosen type,
            ' selecting it fires the dataset handler, which refills the fields cleared above.
            For i = 1 To ClimateParamDatasetOptions.GetUpperBound(0)
                If ClimateParamDatasetOptions(i).IsDefault Then
                    cmbGeoCLIMdataset.SelectedItem = ClimateParamDatasetOptions(i).DatasetName
                End If
            Next
        Else
            For i = 1 To ClimateParamDatasetOptions.GetUpperBound(0)
                cmbGeoCLIMdataset.Items.Add(ClimateParamDatasetOptions(i).DatasetName)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies the chosen dataset's folder, prefix, suffix, date format and missing value into the
    ''' form, so the user does not type them.
    ''' </summary>
    Private Sub cmbGeoCLIMdataset_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbGeoCLIMdataset.SelectedIndexChanged
        Dim selectedindex As Integer = -1
        ' Matches by name, and the last entry with that name wins. After the list is cleared the
        ' text matches nothing, so the handler leaves the fields as they are.
        For i = 1 To ClimateParamDatasetOptions.GetUpperBound(0)
            If ClimateParamDatasetOptions(i).DatasetName = cmbGeoCLIMdataset.Text Then
                selectedindex = i
            End If
        Next
        If selectedindex = -1 Then Exit Sub

        txtDataFolder.Text = ClimateParamDatasetOptions(selectedindex).DataFolder
        txtGridPrefix.Text = ClimateParamDatasetOptions(selectedindex).DataPrefix
        txtGridSuffix.Text = ClimateParamDatasetOptions(selectedindex).DataSuffix
        Dim dateformatIND As Integer = -1
        ' The dataset's format code is matched against dateformats regardless of case, and the
        ' matching position is used as the combo index.
        For i = 0 To dateformats.GetUpperBound(0)
            If ClimateParamDatasetOptions(selectedindex).DataDateFormat.ToUpper = dateformats(i).ToUpper Then
                dateformatIND = i
            End If
        Next
        ' The format is set only when the position exists in the combo; otherwise the grid format
        ' stays unset and must be picked by hand. Setting it also fires the grid-format handler,
        ' which may copy it to the output format.
        If dateformatIND <> -1 AndAlso dateformatIND < cmbGridDateFormat.Items.Count Then cmbGridDateFormat.SelectedIndex = dateformatIND
        txtMissingFrom.Text = ClimateParamDatasetOptions(selectedindex).DataMissingFrom

    End Sub
End Class
