''' <summary>
''' Writes one netCDF file from the grids named in a list file (one time step a grid), monthly
''' or dekadal.
''' </summary>
Public Class frmNetCDFfromBil

    ''' <summary>
    ''' Only the year box gets items in this handler; the dekad and month boxes that the writers
    ''' also read are not filled here.
    ''' </summary>
    Private Sub frmNetCDFfromBil_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The first-date years, as in frmNetCDFfromBil_ManyNetCDF: this year back 100 years, newest first.
        For i As Integer = 0 To 100
            ' With i from 0 to 100 this adds 101 entries. For a current year Y the list runs Y,
            ' Y-1, down to Y-100, stored as text because the writers read cmbYearFrom.Text.
            cmbYearFrom.Items.Add(CStr(Now.Year - i))
        Next
    End Sub

    ''' <summary>
    ''' The dekadal radio button is the only switch tested. Any other state, including neither
    ''' button checked, runs the monthly writer.
    ''' </summary>
    Private Sub btnConvert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConvert.Click
        If rbDekadal.Checked Then
            ' Takes no arguments; output path, list path and first date all come from the form
            ' controls.
            btnMakeNetCDF_ForDekads()
        Else
            ' btnMakeNetCDF_Click has no Handles clause of its own, so it is reached through this
            ' call, with the click's sender and arguments passed through unchanged.
            btnMakeNetCDF_Click(sender, e)
        End If
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        ' Both writers run to the end inside their click handler, so no conversion is in progress
        ' when this closes the form.
        Me.Close()
    End Sub

    ''' <summary>
    ''' Builds a dekadal rainfall file from the rasters in the list file. The rasters are taken
    ''' to be consecutive dekads in list order and to share one grid.
    ''' </summary>
    Private Sub btnMakeNetCDF_ForDekads()
        ' The path is used exactly as typed. nc_create below opens it with NC_CLOBBER, which
        ' replaces any file already at that path.
        Dim fname As String = txtOutputFile.Text

        Dim infilename As String = txtListFile.Text
        ' The list file is opened before any check. A missing or locked file throws here, before
        ' any netCDF output exists.
        Dim sr1 As New IO.StreamReader(infilename)
        Dim sline1 As String
        Dim arr() As String
        Dim mindate As ADate
        Dim maxdate As ADate
        ' temphdr is reassigned for every accepted raster, so after the scan it holds the header
        ' of the last one. Its nrows, ncols, ulxmap, ulymap, xdim and ydim set the grid for the
        ' whole output file.
        Dim temphdr As gisfunctions.gisTypes.BilHeader
        Dim i As Integer
        Dim rastercount As Integer = 0
        Dim SingleRstFname As String
        Dim RstFnames() As String 'this will hold the filenames in an array
        Dim rec_loop As Integer
        ' The library handle filled by nc_create and passed to every later call until nc_close in
        ' the Finally block.
        Dim nc_file As Integer
        Dim retval As Integer
        Dim dimid_lat As Integer
        Dim dimids() As Integer
        Dim dimid_lon As Integer
        ' One value per time step: the day count from refdate to the first day of that step's
        ' dekad. It is written in one call, so it must hold exactly rastercount entries.
        Dim array_for_1_time As Integer()

        Dim dimid_time As Integer

        Dim dimslonids() As Integer
        Dim dimstimeids() As Integer
        Dim id_precip_rate As Integer
        ' Holds one step's day count between Subtract2Days and its store into array_for_1_time.
        Dim mindeksinceZero As Integer
        Dim hasvalidheader As Boolean = False

        Dim dimid_nbnds As Integer
        Dim tbounds_id As Integer
        Dim sdekDate As DekDate
        Dim edekDate As DekDate
        Dim start_t As ADate
        Dim stop_t As ADate
        Dim qstart_t As ADate
        Dim qdekDate As DekDate
        'now open the file for reading

        While sr1.EndOfStream = False
            sline1 = sr1.ReadLine
            ' A line may hold several comma-separated paths. They are taken left to right, so time
            ' order is line order, then position within the line. Fields are not trimmed, so a
            ' path with surrounding spaces is checked as written.
            arr = sline1.Split(","c)
            For i = 0 To arr.GetUpperBound(0)
                ' Fields that name no existing file, or that IsGisFile rejects, are skipped
                ' silently. Blank lines and header text therefore do not stop the scan.
                If System.IO.File.Exists(arr(i)) Then
                    If gisfunctions.MapIO.IsGisFile(arr(i)) Then
                        hasvalidheader = True
                        SingleRstFname = arr(i)
                        ' Every accepted raster has its header read, but only the last header
                        ' survives the loop.
                        temphdr = gisfunctions.MapIO.ReadBilOrFloat_Headerfile(SingleRstFname)
                        rastercount += 1
                        ' The array grows by one for each accepted raster. rastercount ends up as the
                        ' number of time steps.
                        ReDim Preserve RstFnames(rastercount - 1)

                        RstFnames(rastercount - 1) = SingleRstFname
                    End If
                End If
            Next i
        End While
        ' The reader is closed before any netCDF work starts, so the list file is free again
        ' whatever happens later.
        sr1.Close()

        ' hasvalidheader becomes True on the first accepted raster anywhere in the list. This exit
        ' happens only when no field passed both checks, and no output file is created in that
        ' case.
        If hasvalidheader = False Then
            MsgBox("The list file did not contain a valid raster bil file in the first 2 rows. Exporting routine cannot continue", MsgBoxStyle.Information, "Error")
            Exit Sub
        End If
        '1. CREATE A FILE
        '===========================================
        retval = NetCDF.nc_create(fname, NetCDF.nc_flag.NC_CLOBBER, nc_file)
        ' nc_create fills nc_file only on success. Returning here, before the Try, leaves no
        ' handle that needs closing.
        If retval <> NetCDF.nc_error.NC_NOERR Then
            MsgBox("Error creating netcdf file")
            Exit Sub
        End If

        ' Every Exit Sub from here on still runs the Finally block, so the handle is always
        ' closed. Output that fails part way is left on disk with whatever was defined or written
        ' up to that point.
        Try
        'OK, now define the dimensions

        '==============================================
        'define dimensions (1. lat, 2. lon, 3. time, 2. some_bounds dimension...(2 required)
        retval = NetCDF.nc_def_dim(nc_file, "lat", temphdr.nrows, dimid_lat)
        ' Dimensions are defined in the order lat, lon, time, nbnds, so the library numbers them
        ' 0, 1, 2 and 3. The ids returned into dimid_lat, dimid_lon and dimid_time are reused
        ' below.
        If retval <> NetCDF.nc_error.NC_NOERR Then
            MsgBox("Error creating latitude dimension")
            Exit Sub
        End If

        retval = NetCDF.nc_def_dim(nc_file, "lon", temphdr.ncols, dimid_lon)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            MsgBox("Error creating longitude dimension")
            Exit Sub
        End If
        ' time is defined with a fixed length of rastercount rather than as unlimited, so the file
        ' holds exactly the rasters accepted from the list.
        retval = NetCDF.nc_def_dim(nc_file, "time", rastercount, dimid_time)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            MsgBox("Error creating time dimension")
            Exit Sub
        End If
        ' nbnds has length 2 and is used only as the second axis of time_bnds.
        retval = NetCDF.nc_def_dim(nc_file, "nbnds", 2, dimid_nbnds)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            MsgBox("Error creating longitude dimension")
            Exit Sub
        End If

        'DEFINE VARIABLES TO WRITE THE DATA ONTO
        ReDim dimids(0)
        ReDim dimslonids(0)
        ' dimids(0) takes the lat dimension id now, because nc_def_var just below overwrites
        ' dimid_lat with the new variable's id.
        dimids(0) = dimid_lat
        dimslonids(0) = dimid_lon
        ReDim dimstimeids(0)
        dimstimeids(0) = dimid_time
        ' netCDF numbers variables from 0 in definition order. Defining lat, lon and time in the
        ' same order as their dimensions gives each variable the same number as its dimension.
        ' time_bnds and precip below pass these variable ids as dimension ids, so reordering
        ' either list would give precip the wrong shape.
        retval = NetCDF.nc_def_var(nc_file, "lat", NetCDF.nc_type.NC_FLOAT, 1, dimids, dimid_lat)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            MsgBox("Error defining var")
            Exit Sub
        End If

        retval = NetCDF.nc_def_var(nc_file, "lon", NetCDF.nc_type.NC_FLOAT, 1, dimslonids, dimid_lon)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            MsgBox("Error defining var")
            Exit Sub
        End If

        ' time is an integer variable because it stores whole day counts.
        retval = NetCDF.nc_def_var(nc_file, "time", NetCDF.nc_type.NC_INT, 1, dimstimeids, dimid_time)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            MsgBox("Error defining var")
            Exit Sub
        End If
        ReDim dimids(1)
        dimids(0) = dimid_time
        dimids(1) = dimid_nbnds
        ' time_bnds has shape (time, nbnds). dimid_time now holds the time variable id, which
        ' equals the time dimension id only because of the order kept above.
        retval = NetCDF.nc_def_var(nc_file, "time_bnds", NetCDF.nc_type.NC_INT, 2, dimids, tbounds_id)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            MsgBox("Error defining var")
            Exit Sub
        End If


        'NOW GET REST OF VARIABLES

        ReDim dimids(2)
        dimids(0) = dimid_time
        dimids(1) = dimid_lat
        dimids(2) = dimid_lon

        ' precip has shape (time, lat, lon) and holds 16-bit values. Each raster fills one slice
        ' along time in the loop at the end of this method.
        retval = NetCDF.nc_def_var(nc_file, "precip", NetCDF.nc_type.NC_SHORT, 3, dimids, id_precip_rate)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            MsgBox("Error defining var")
            Exit Sub
        End If
        'NOW GET REST OF VARIABLES
        '==========================================
        retval = PutVarTextAttribs(nc_file, -1, "title", "Zambia CHIRPS-Improved Rainfall Estimates")
        ' PutVarTextAttribs has already shown a message naming the attribute. A failure only needs
        ' to return here, and the Finally block still closes the file.
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If

        retval = PutVarTextAttribs(nc_file, -1, "Conventions", "CF-1.0")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If

        ' The history text gets the month as converted by DateFunctions.MM2MMM, plus the year in
        ' which the conversion runs.
        retval = PutVarTextAttribs(nc_file, -1, "history", "created by GeoCLIM using netcdf.dll. " & DateFunctions.MM2MMM(Now.Month) & " " & Now.Year)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, -1, "comments", "Data blended from CHIRPS 1.8 and rain gauge data")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If

        retval = PutVarTextAttribs(nc_file, -1, "platform", "satellite-blended interpolation")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, -1, "source", "TALDETO")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, -1, "institution", "TALDETO")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, -1, "references", "TALDETO; http://climate-data.example")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If

        'NOW WRITE TEXT ATTRIBUTES ASSOCIATED WITH EACH VARIABLE (THE PRECIP VARIABLE, LONGITUDE VARIABLE, AND LATITUDE VARIABLE)

        retval = PutVarTextAttribs(nc_file, id_precip_rate, "var_desc", "Precipitation")
        ' These attributes go to precip through the id that its nc_def_var returned.
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, id_precip_rate, "dataset", "Zambia CHIRPS-Improved Rainfall Estimates: 0.05 degree: Combined CHIRPS1.8 and rain gauge")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, id_precip_rate, "level_desc", "Surface")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, id_precip_rate, "statistic", "Mean")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, id_precip_rate, "parent_stat", "Individual Ob")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, id_precip_rate, "standard_name", "precipitation")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If


        'define the lats and longs:
        retval = PutVarTextAttribs(nc_file, dimid_lat, "units", "degrees_north")
        ' From here on dimid_lat and dimid_lon are used as variable ids, which is what attribute
        ' calls need.
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, dimid_lat, "long_name", "latitude")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        Dim varAttName As String
        Dim varAttText() As Single
        Dim vartextlen As Integer
        varAttName = "actual_range"
        ReDim varAttText(1)
        ' Latitude falls one ydim per row below the top row, so the lowest value is nrows - 1
        ' steps below ulymap. For example, ulymap -8.0, ydim 0.05 and nrows 3 give a range of -8.1
        ' to -8.0.
        varAttText(0) = CSng(temphdr.ulymap - temphdr.ydim * (temphdr.nrows - 1)) 'minimum latitude
        varAttText(1) = CSng(temphdr.ulymap) 'maximum latitude
        vartextlen = varAttText.GetUpperBound(0) + 1
        ' vartextlen is 2 here, the count of values passed to nc_put_att_float.
        retval = NetCDF.nc_put_att_float(nc_file, dimid_lat, varAttName, NetCDF.nc_type.NC_FLOAT, vartextlen, varAttText)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If

        retval = PutVarTextAttribs(nc_file, dimid_lat, "standard_name", "latitude_north")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, dimid_lat, "axis", "Y")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        ' The lat and lon values written later are ulymap and ulxmap plus whole steps, which
        ' matches this centre setting.
        retval = PutVarTextAttribs(nc_file, dimid_lat, "coordinate_defines", "center")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, dimid_lon, "units", "degrees_east")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, dimid_lon, "long_name", "Longitude")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If

        varAttName = "actual_range"
        ReDim varAttText(1)
        ' Longitude rises one xdim per column from ulxmap. For example, ulxmap 22.0, xdim 0.05 and
        ' ncols 4 give a range of 22.0 to 22.15.
        varAttText(0) = CSng(temphdr.ulxmap) 'minimum longitude
        varAttText(1) = CSng(temphdr.ulxmap + temphdr.xdim * (temphdr.ncols - 1)) 'maximum longitude
        vartextlen = varAttText.GetUpperBound(0) + 1
        retval = NetCDF.nc_put_att_float(nc_file, dimid_lon, varAttName, NetCDF.nc_type.NC_FLOAT, vartextlen, varAttText)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If

        retval = PutVarTextAttribs(nc_file, dimid_lon, "standard_name", "longitude_east")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, dimid_lon, "axis", "X")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, dimid_lon, "coordinate_defines", "center")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        ' Day 0 in this units string is the same day that refdate holds below. If the two
        ' disagree, every stored time value is read as the wrong day.
        retval = PutVarTextAttribs(nc_file, dimid_time, "units", "days since 1800-1-1 00:00:00")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, dimid_time, "long_name", "Time")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        Dim data_start As Integer
        Dim data_end As Integer
        Dim refdate As ADate
        ' refdate is the zero point for all day counts in this method, including actual_range and
        ' the time values.
        refdate.Day = 1
        refdate.Month = 1
        refdate.Year = 1800
        'USE FOLLOWING CODE TO DETERMINE MIN AND MAX DATES AMONG RESPECTVIE RASTERS WHENEVER DOING MULTIPLE YEARS
        ' Time step 0 is the first dekad of sdekDate, the date chosen on the form. Each later raster
        ' is one dekad further on, so edekDate is the dekad of the last raster.
        sdekDate = DateFunctions.MakeDekDate(cmbDekadFrom.Text, cmbMonthFrom.Text, cmbYearFrom.Text)
        ' With one raster, AddDekads is asked for 0 dekads, so edekDate equals sdekDate and both
        ' ends of actual_range fall on the same day.
        edekDate = DateFunctions.AddDekads(sdekDate, rastercount - 1)
        ' Only the start day is kept from each call: mindate becomes the first day of the first
        ' dekad and maxdate the first day of the last.
        DateFunctions.GetDekadStartAndEndDays(sdekDate, mindate, stop_t)
        DateFunctions.GetDekadStartAndEndDays(edekDate, maxdate, stop_t)
        ' actual_range for time runs from the first day of the first dekad to that of the last.
        data_start = DateFunctions.Subtract2Days(mindate, refdate)
        ' data_start and data_end are computed the same way as the stored time values, so they
        ' equal the first and last entries of array_for_1_time.
        data_end = DateFunctions.Subtract2Days(maxdate, refdate)

        'determine start day since from ref date

        DateFunctions.GetDekadStartAndEndDays(sdekDate, start_t, stop_t)


        ' nc_put_var_int later writes the whole time variable from this array, so its length must
        ' equal the time dimension, rastercount.
        ReDim array_for_1_time(rastercount - 1)
        For rec_loop = 0 To rastercount - 1
            ' Each step is offset from sdekDate directly rather than from the previous step. At
            ' rec_loop = rastercount - 1 it gives the same dekad as edekDate, and so the same day
            ' as data_end.
            qdekDate = DateFunctions.AddDekads(sdekDate, rec_loop)
            DateFunctions.GetDekadStartAndEndDays(qdekDate, qstart_t, stop_t)

            ' The day count from refdate to this dekad's first day becomes the stored time value
            ' for raster rec_loop.
            mindeksinceZero = DateFunctions.Subtract2Days(qstart_t, refdate)
            array_for_1_time(rec_loop) = mindeksinceZero
        Next rec_loop

        varAttName = "actual_range"
        ReDim varAttText(1)
        ' Integer day counts go into a Single array. Whole numbers up to 16,777,216 are exact in a
        ' Single, so these counts carry over unchanged.
        varAttText(0) = data_start
        varAttText(1) = data_end
        vartextlen = varAttText.GetUpperBound(0) + 1
        ' The range is attached to the time variable as floats, while the time values themselves
        ' are stored as integers.
        retval = NetCDF.nc_put_att_float(nc_file, dimid_time, varAttName, NetCDF.nc_type.NC_FLOAT, vartextlen, varAttText)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If


        ' delta_t and avg_period state a 10-day step as fixed text; they are not derived from the
        ' computed day counts.
        retval = PutVarTextAttribs(nc_file, dimid_time, "delta_t", "0000-00-10 00:00:00")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If

        retval = PutVarTextAttribs(nc_file, dimid_time, "avg_period", "0000-00-10 00:00:00")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, dimid_time, "prev_avg_period", "0000-00-01 00:00:00")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, dimid_time, "standard_name", "time")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, dimid_time, "axis", "T")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If

        ' long_name for precip is written here, after the time attributes. Attribute order within
        ' define mode does not affect the file's layout.
        retval = PutVarTextAttribs(nc_file, id_precip_rate, "long_name", "Zambia CHIRPS-Improved Rainfall Estimates")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If


        ' valid_range is written as Short, the same type as precip, with 0 and 1000 as its two
        ' ends.
        varAttName = "valid_range"
        Dim varAttShortText() As Short
        ReDim varAttShortText(1)
        varAttShortText(0) = 0
        varAttShortText(1) = 1000
        vartextlen = varAttShortText.GetUpperBound(0) + 1
        retval = NetCDF.nc_put_att_short(nc_file, id_precip_rate, varAttName, NetCDF.nc_type.NC_SHORT, vartextlen, varAttShortText)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If

        varAttName = "missing_value"
        ReDim varAttShortText(0)
        ' -9999 fits in a Short, whose range is -32768 to 32767, so it can be stored in the same
        ' type as the data.
        varAttShortText(0) = -9999
        vartextlen = varAttShortText.GetUpperBound(0) + 1
        retval = NetCDF.nc_put_att_short(nc_file, id_precip_rate, varAttName, NetCDF.nc_type.NC_SHORT, vartextlen, varAttShortText)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If


        ' The units text is the only unit label. Raster values are written as read, with no
        ' scaling.
        retval = PutVarTextAttribs(nc_file, id_precip_rate, "units", "mm/dekad")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If

        ' precision and least_significant_digit are both written as 0, as one-element Short
        ' attributes.
        varAttName = "precision"
        ReDim varAttShortText(0)
        varAttShortText(0) = 0
        vartextlen = varAttShortText.GetUpperBound(0) + 1
        retval = NetCDF.nc_put_att_short(nc_file, id_precip_rate, varAttName, NetCDF.nc_type.NC_SHORT, vartextlen, varAttShortText)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If

        varAttName = "least_significant_digit"
        ReDim varAttShortText(0)
        varAttShortText(0) = 0
        vartextlen = varAttShortText.GetUpperBound(0) + 1
        retval = NetCDF.nc_put_att_short(nc_file, id_precip_rate, varAttName, NetCDF.nc_type.NC_SHORT, vartextlen, varAttShortText)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        ' These six repeat the precip attributes set earlier with the same values. Putting an
        ' attribute that already exists replaces it in netCDF, so the file keeps one copy of each.
        retval = PutVarTextAttribs(nc_file, id_precip_rate, "var_desc", "Precipitation")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, id_precip_rate, "dataset", "Zambia CHIRPS-Improved Rainfall Estimates: 0.05 degree: Combined CHIRPS1.8 and rain gauge")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, id_precip_rate, "level_desc", "Surface")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, id_precip_rate, "statistic", "Mean")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, id_precip_rate, "parent_stat", "Individual Ob")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, id_precip_rate, "standard_name", "precipitation")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If


        'Leave define mode
        retval = NetCDF.nc_enddef(nc_file)

        ' nc_enddef moves the file from define mode to data mode. Every dimension, variable and
        ' attribute must be in place before this call, and the put_var calls below need data mode.
        If retval <> NetCDF.nc_error.NC_NOERR Then
            MsgBox("Error ending definition")
            Exit Sub
        End If
        ''''DONE WITH THE DEFINITION
        Dim ncols() As Single
        ' The array is sized to the lon dimension, because nc_put_var_float below writes the whole
        ' variable from it.
        ReDim ncols(temphdr.ncols - 1)
        For j As Integer = 0 To temphdr.ncols - 1
            ' Column j's longitude is ulxmap plus j steps of xdim, the same rule used for the lon
            ' actual_range.
            ncols(j) = CSng(temphdr.ulxmap + temphdr.xdim * j)
        Next j
        retval = NetCDF.nc_put_var_float(nc_file, dimid_lon, ncols) 'input the array of longitude variables
        If retval <> NetCDF.nc_error.NC_NOERR Then
            MsgBox("Error inputting longitudes data")
            Exit Sub
        End If


        Dim nrows() As Single
        ReDim nrows(temphdr.nrows - 1)
        For i = 0 To temphdr.nrows - 1
            ' Row i is i steps below the top, so latitudes run from north to south. That is the
            ' same order in which raster rows go into precip.
            nrows(i) = CSng(temphdr.ulymap - temphdr.ydim * i)
        Next i
        retval = NetCDF.nc_put_var_float(nc_file, dimid_lat, nrows) 'input the array of latitude variables
        If retval <> NetCDF.nc_error.NC_NOERR Then
            MsgBox("Error inputting latitudes data")
            Exit Sub
        End If

        ' The time values go in as one block, one entry per raster, in list order.
        retval = NetCDF.nc_put_var_int(nc_file, dimid_time, array_for_1_time)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            MsgBox("Error inputting time data")
            Exit Sub
        End If

        Dim x() As Short

        Dim indxpos As Integer
        Dim start_one_elem() As Integer
        ' All three start indices begin at zero. Only index 0 changes per raster, so each slice
        ' starts at row 0, column 0.
        ReDim start_one_elem(2) 'start at the beginning of x and y for the whole array
        Dim count_one_elem() As Integer
        ReDim count_one_elem(2)
        count_one_elem(0) = 1 'only 1 image at a time
        ' The count covers a full grid taken from the last raster's header. Every listed raster
        ' must have these rows and columns, since each x is written with this count.
        count_one_elem(1) = temphdr.nrows
        count_one_elem(2) = temphdr.ncols
        For indxpos = 0 To rastercount - 1

            ' nc_put_vara_short takes x as nrows * ncols values, with lon varying fastest. The
            ' reader must fill x in that order and to that length.
            gisfunctions.MapIO.ReadAnyBilImageTo1D_ShortArray(RstFnames(indxpos), x)

            ' For example, the third raster has indxpos 2, so it is written at start (2, 0, 0)
            ' with count (1, nrows, ncols).
            start_one_elem(0) = indxpos

            retval = NetCDF.nc_put_vara_short(nc_file, id_precip_rate, start_one_elem, count_one_elem, x)
            If retval <> NetCDF.nc_error.NC_NOERR Then
                MsgBox("Error inputting precip data")
                ' A failed slice stops the loop. Slices already written stay in the file, which
                ' the Finally block then closes.
                Exit Sub
            End If
        Next indxpos
        Finally
            ' Runs on every path that got past nc_create, including each Exit Sub above, and
            ' releases the handle.
            NetCDF.nc_close(nc_file)
        End Try

    End Sub
    ''' <summary>
    ''' Monthly counterpart of btnMakeNetCDF_ForDekads. It uses the same list scan and the same
    ''' grid, but time steps are calendar months and dimensions are defined with time first. Its
    ''' success message appears only when no step left early.
    ''' </summary>
    Private Sub btnMakeNetCDF_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim fname As String = txtOutputFile.Text

        Dim infilename As String = txtListFile.Text
        ' As in the dekadal writer, a missing list file throws here, before any output is created.
        Dim sr1 As New IO.StreamReader(infilename)
        Dim sline1 As String
        Dim arr() As String
        Dim mindate As ADate
        Dim maxdate As ADate
        Dim temphdr As gisfunctions.gisTypes.BilHeader
        Dim i As Integer
        Dim rastercount As Integer = 0
        Dim SingleRstFname As String
        Dim RstFnames() As String 'this will hold the filenames in an array
        Dim rec_loop As Integer
        Dim nc_file As Integer
        Dim retval As Integer
        Dim dimid_lat As Integer
        Dim dimids() As Integer
        Dim dimid_lon As Integer
        Dim array_for_1_time As Integer()

        Dim dimid_time As Integer

        Dim dimslonids() As Integer
        Dim dimstimeids() As Integer
        Dim id_precip_rate As Integer
        Dim mindeksinceZero As Integer
        Dim hasvalidheader As Boolean = False

        Dim dimid_nbnds As Integer
        Dim tbounds_id As Integer
        ' Despite the dek names, these hold month dates built by MakeMonthDate and AddMonths.
        Dim sdekDate As MonthDate
        Dim edekDate As MonthDate
        Dim startdate As ADate
        Dim qdate As ADate
        Dim qdekDate As MonthDate
        'now open the file for reading

        While sr1.EndOfStream = False
            sline1 = sr1.ReadLine
            arr = sline1.Split(","c)
            For i = 0 To arr.GetUpperBound(0)
                If System.IO.File.Exists(arr(i)) Then
                    ' The same acceptance rule as the dekadal scan: the file must exist and
                    ' IsGisFile must accept it.
                    If gisfunctions.MapIO.IsGisFile(arr(i)) Then
                        hasvalidheader = True
                        SingleRstFname = arr(i)
                        ' As before, only the last accepted raster's header is kept for the grid.
                        temphdr = gisfunctions.MapIO.ReadBilOrFloat_Headerfile(SingleRstFname)
                        rastercount += 1
                        ReDim Preserve RstFnames(rastercount - 1)

                        RstFnames(rastercount - 1) = SingleRstFname
                    End If
                End If
            Next i
        End While
        sr1.Close()

        ' This exits only when nothing in the whole list was accepted, and no output file is made.
        If hasvalidheader = False Then
            MsgBox("The list file did not contain a valid raster bil file in the first 2 rows. Exporting routine cannot continue", MsgBoxStyle.Information, "Error")
            Exit Sub
        End If
        '1. CREATE A FILE
        '===========================================
        retval = NetCDF.nc_create(fname, NetCDF.nc_flag.NC_CLOBBER, nc_file)
        ' On failure nothing is open yet, so returning before the Try needs no close.
        If retval <> NetCDF.nc_error.NC_NOERR Then
            MsgBox("Error creating netcdf file")
            Exit Sub
        End If

        ' Exits inside this block still run the Finally close but skip the success message after
        ' End Try.
        Try
        'OK, now define the dimensions

        '==============================================
        'define dimensions (1. time, 2. lat, 3. lon, 4. some_bounds dimension...(2 required)
        retval = NetCDF.nc_def_dim(nc_file, "time", rastercount, dimid_time)
        ' Here time is defined first, so the dimension ids are time 0, lat 1, lon 2 and nbnds 3.
        If retval <> NetCDF.nc_error.NC_NOERR Then
            MsgBox("Error creating time dimension")
            Exit Sub
        End If
        retval = NetCDF.nc_def_dim(nc_file, "lat", temphdr.nrows, dimid_lat)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            MsgBox("Error creating latitude dimension")
            Exit Sub
        End If

        retval = NetCDF.nc_def_dim(nc_file, "lon", temphdr.ncols, dimid_lon)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            MsgBox("Error creating longitude dimension")
            Exit Sub
        End If
        retval = NetCDF.nc_def_dim(nc_file, "nbnds", 2, dimid_nbnds)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            MsgBox("Error creating longitude dimension")
            Exit Sub
        End If

        'DEFINE VARIABLES TO WRITE THE DATA ONTO
        ReDim dimids(0)
        ReDim dimstimeids(0)
        dimids(0) = dimid_time
        dimstimeids(0) = dimid_time
        ' Variables are defined in the same order as the dimensions (time, lat, lon), so each
        ' variable id equals its dimension id. time_bnds and precip below depend on that, since
        ' they are given these variable ids as dimension ids.
        retval = NetCDF.nc_def_var(nc_file, "time", NetCDF.nc_type.NC_INT, 1, dimstimeids, dimid_time)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            MsgBox("Error defining var")
            Exit Sub
        End If
        ' dimids is refilled with the lat dimension id before nc_def_var replaces dimid_lat with
        ' the variable id.
        ReDim dimids(0)
        dimids(0) = dimid_lat
        retval = NetCDF.nc_def_var(nc_file, "lat", NetCDF.nc_type.NC_FLOAT, 1, dimids, dimid_lat)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            MsgBox("Error defining var")
            Exit Sub
        End If
        ReDim dimslonids(0)
        dimslonids(0) = dimid_lon
        retval = NetCDF.nc_def_var(nc_file, "lon", NetCDF.nc_type.NC_FLOAT, 1, dimslonids, dimid_lon)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            MsgBox("Error defining var")
            Exit Sub
        End If

        ' time_bnds has shape (time, nbnds), built from ids that match only because of the
        ' definition order above.
        ReDim dimids(1)
        dimids(0) = dimid_time
        dimids(1) = dimid_nbnds
        retval = NetCDF.nc_def_var(nc_file, "time_bnds", NetCDF.nc_type.NC_INT, 2, dimids, tbounds_id)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            MsgBox("Error defining var")
            Exit Sub
        End If


        'NOW GET REST OF VARIABLES

        ReDim dimids(2)
        dimids(0) = dimid_time
        dimids(1) = dimid_lat
        dimids(2) = dimid_lon

        ' precip has the same (time, lat, lon) axis order as in the dekadal file, although the
        ' dimensions here were numbered in a different order.
        retval = NetCDF.nc_def_var(nc_file, "precip", NetCDF.nc_type.NC_SHORT, 3, dimids, id_precip_rate)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            MsgBox("Error defining var")
            Exit Sub
        End If
        'NOW GET REST OF VARIABLES
        '==========================================
        retval = PutVarTextAttribs(nc_file, -1, "title", "Zambia CHIRPS-Improved Rainfall Estimates")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If

        retval = PutVarTextAttribs(nc_file, -1, "Conventions", "CF-1.0")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If

        retval = PutVarTextAttribs(nc_file, -1, "history", "created by GeoCLIM using netcdf.dll. " & DateFunctions.MM2MMM(Now.Month) & " " & Now.Year)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, -1, "comments", "Data blended from CHIRPS 1.8 and rain gauge data")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If

        retval = PutVarTextAttribs(nc_file, -1, "platform", "satellite-blended interpolation")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, -1, "source", "TALDETO")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, -1, "institution", "TALDETO")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, -1, "references", "TALDETO; http://climate-data.example")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        ' The monthly file carries an extra citation global attribute that the dekadal writer does
        ' not write.
        retval = PutVarTextAttribs(nc_file, -1, "citation", "TALDETO; http://climate-data.example")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        'NOW WRITE TEXT ATTRIBUTES ASSOCIATED WITH EACH VARIABLE (THE PRECIP VARIABLE, LONGITUDE VARIABLE, AND LATITUDE VARIABLE)

        retval = PutVarTextAttribs(nc_file, id_precip_rate, "var_desc", "Precipitation")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, id_precip_rate, "dataset", "Zambia CHIRPS-Improved Rainfall Estimates: 0.05 degree: Combined CHIRPS1.8 and rain gauge")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, id_precip_rate, "level_desc", "Surface")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, id_precip_rate, "statistic", "Mean")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, id_precip_rate, "parent_stat", "Individual Ob")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, id_precip_rate, "standard_name", "precipitation")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If


        'define the lats and longs:
        retval = PutVarTextAttribs(nc_file, dimid_lat, "units", "degrees_north")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, dimid_lat, "long_name", "latitude")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        Dim varAttName As String
        Dim varAttText() As Single
        Dim vartextlen As Integer
        varAttName = "actual_range"
        ReDim varAttText(1)
        ' The latitude range uses the same rule as the dekadal writer: from nrows - 1 steps below
        ' ulymap up to ulymap.
        varAttText(0) = CSng(temphdr.ulymap - temphdr.ydim * (temphdr.nrows - 1)) 'minimum latitude
        varAttText(1) = CSng(temphdr.ulymap) 'maximum latitude
        vartextlen = varAttText.GetUpperBound(0) + 1
        retval = NetCDF.nc_put_att_float(nc_file, dimid_lat, varAttName, NetCDF.nc_type.NC_FLOAT, vartextlen, varAttText)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If

        retval = PutVarTextAttribs(nc_file, dimid_lat, "standard_name", "latitude_north")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, dimid_lat, "axis", "Y")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, dimid_lat, "coordinate_defines", "center")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, dimid_lon, "units", "degrees_east")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, dimid_lon, "long_name", "Longitude")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If

        varAttName = "actual_range"
        ReDim varAttText(1)
        varAttText(0) = CSng(temphdr.ulxmap) 'minimum longitude
        ' The longitude range runs from ulxmap to ncols - 1 steps of xdim east of it.
        varAttText(1) = CSng(temphdr.ulxmap + temphdr.xdim * (temphdr.ncols - 1)) 'maximum longitude
        vartextlen = varAttText.GetUpperBound(0) + 1
        retval = NetCDF.nc_put_att_float(nc_file, dimid_lon, varAttName, NetCDF.nc_type.NC_FLOAT, vartextlen, varAttText)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If

        retval = PutVarTextAttribs(nc_file, dimid_lon, "standard_name", "longitude_east")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, dimid_lon, "axis", "X")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, dimid_lon, "coordinate_defines", "center")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        ' The same zero day as refdate below; the two must stay in step.
        retval = PutVarTextAttribs(nc_file, dimid_time, "units", "days since 1800-1-1 00:00:00")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, dimid_time, "long_name", "Time")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        Dim data_start As Integer
        Dim data_end As Integer
        Dim refdate As ADate
        refdate.Day = 1
        refdate.Month = 1
        refdate.Year = 1800
        'USE FOLLOWING CODE TO DETERMINE MIN AND MAX DATES AMONG RESPECTVIE RASTERS WHENEVER DOING MULTIPLE YEARS
        ' Time step 0 is the first month of sdekDate, the date chosen on the form; edekDate is the
        ' month of the last raster.
        sdekDate = DateFunctions.MakeMonthDate(cmbMonthFrom.Text, cmbYearFrom.Text)
        edekDate = DateFunctions.AddMonths(sdekDate, rastercount - 1)
        ' Both range ends are the first day of a month. For example, with 12 rasters, maxdate is
        ' the first day of the month 11 months after the start.
        mindate = DateFunctions.MakeDayDate(1, sdekDate.Month, sdekDate.Year)
        maxdate = DateFunctions.MakeDayDate(1, edekDate.Month, edekDate.Year)
        data_start = DateFunctions.Subtract2Days(mindate, refdate)
        ' data_end equals the last stored time value, because both come from the same month offset
        ' and day 1.
        data_end = DateFunctions.Subtract2Days(maxdate, refdate)

        'determine start day since from ref date

        startdate.Day = 1
        startdate.Month = sdekDate.Month
        startdate.Year = sdekDate.Year


        ' One day count per raster, written in one nc_put_var_int call, so the length must be
        ' rastercount.
        ReDim array_for_1_time(rastercount - 1)
        For rec_loop = 0 To rastercount - 1
            ' Each month is offset from sdekDate directly, so step rec_loop is always rec_loop
            ' months after the first.
            qdekDate = DateFunctions.AddMonths(sdekDate, rec_loop)
            ' The day is fixed at 1, so every time value marks the first day of its month.
            qdate.Day = 1
            qdate.Month = qdekDate.Month
            qdate.Year = qdekDate.Year
            mindeksinceZero = DateFunctions.Subtract2Days(qdate, refdate)
            array_for_1_time(rec_loop) = mindeksinceZero
        Next rec_loop

        varAttName = "actual_range"
        ReDim varAttText(1)
        ' Day counts stored as Single stay exact at this size, as in the dekadal writer.
        varAttText(0) = data_start
        varAttText(1) = data_end
        vartextlen = varAttText.GetUpperBound(0) + 1
        retval = NetCDF.nc_put_att_float(nc_file, dimid_time, varAttName, NetCDF.nc_type.NC_FLOAT, vartextlen, varAttText)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If


        ' delta_t and avg_period state a one-month step as fixed text, independent of the computed
        ' days.
        retval = PutVarTextAttribs(nc_file, dimid_time, "delta_t", "0000-01-00 00:00:00")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If

        retval = PutVarTextAttribs(nc_file, dimid_time, "avg_period", "0000-01-00 00:00:00")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        ' In this file prev_avg_period is the 10-day text, whereas the dekadal writer uses one
        ' day.
        retval = PutVarTextAttribs(nc_file, dimid_time, "prev_avg_period", "0000-00-10 00:00:00")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, dimid_time, "standard_name", "time")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, dimid_time, "axis", "T")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If

        retval = PutVarTextAttribs(nc_file, id_precip_rate, "long_name", "Zambia CHIRPS-Improved Rainfall Estimates")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If


        varAttName = "valid_range"
        Dim varAttShortText() As Short
        ReDim varAttShortText(1)
        varAttShortText(0) = 0
        varAttShortText(1) = 1000
        vartextlen = varAttShortText.GetUpperBound(0) + 1
        retval = NetCDF.nc_put_att_short(nc_file, id_precip_rate, varAttName, NetCDF.nc_type.NC_SHORT, vartextlen, varAttShortText)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If

        varAttName = "missing_value"
        ReDim varAttShortText(0)
        varAttShortText(0) = -9999
        vartextlen = varAttShortText.GetUpperBound(0) + 1
        retval = NetCDF.nc_put_att_short(nc_file, id_precip_rate, varAttName, NetCDF.nc_type.NC_SHORT, vartextlen, varAttShortText)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If


        ' The units text is the only unit label; raster values are written unscaled.
        retval = PutVarTextAttribs(nc_file, id_precip_rate, "units", "mm/month")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If

        varAttName = "precision"
        ReDim varAttShortText(0)
        varAttShortText(0) = 0
        vartextlen = varAttShortText.GetUpperBound(0) + 1
        retval = NetCDF.nc_put_att_short(nc_file, id_precip_rate, varAttName, NetCDF.nc_type.NC_SHORT, vartextlen, varAttShortText)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If

        varAttName = "least_significant_digit"
        ReDim varAttShortText(0)
        varAttShortText(0) = 0
        vartextlen = varAttShortText.GetUpperBound(0) + 1
        retval = NetCDF.nc_put_att_short(nc_file, id_precip_rate, varAttName, NetCDF.nc_type.NC_SHORT, vartextlen, varAttShortText)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        ' These repeat earlier precip attributes. Each put replaces the existing attribute of the
        ' same name.
        retval = PutVarTextAttribs(nc_file, id_precip_rate, "var_desc", "Precipitation")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, id_precip_rate, "dataset", "Zambia CHIRPS-Improved Rainfall Estimates: 0.05 degree: Combined CHIRPS1.8 and rain gauge")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, id_precip_rate, "level_desc", "Surface")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, id_precip_rate, "statistic", "Mean")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, id_precip_rate, "parent_stat", "Individual Ob")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If
        retval = PutVarTextAttribs(nc_file, id_precip_rate, "standard_name", "precipitation")
        If retval <> NetCDF.nc_error.NC_NOERR Then
            Exit Sub
        End If


        'Leave define mode
        retval = NetCDF.nc_enddef(nc_file)
        ' After this call no more attributes can be added, and the data writes below become
        ' possible.
        If retval <> NetCDF.nc_error.NC_NOERR Then
            MsgBox("Error ending definition")
            Exit Sub
        End If
        ''''DONE WITH THE DEFINITION
        Dim ncols() As Single
        ReDim ncols(temphdr.ncols - 1)
        For j As Integer = 0 To temphdr.ncols - 1
            ncols(j) = CSng(temphdr.ulxmap + temphdr.xdim * j)
        Next j
        ' Writes all ncols longitudes at once, from ulxmap eastward.
        retval = NetCDF.nc_put_var_float(nc_file, dimid_lon, ncols) 'input the array of longitude variables
        If retval <> NetCDF.nc_error.NC_NOERR Then
            MsgBox("Error inputting longitudes data")
            Exit Sub
        End If


        Dim nrows() As Single
        ReDim nrows(temphdr.nrows - 1)
        For i = 0 To temphdr.nrows - 1
            ' Latitudes run north to south, matching the row order of the rasters.
            nrows(i) = CSng(temphdr.ulymap - temphdr.ydim * i)
        Next i
        retval = NetCDF.nc_put_var_float(nc_file, dimid_lat, nrows) 'input the array of latitude variables
        If retval <> NetCDF.nc_error.NC_NOERR Then
            MsgBox("Error inputting latitudes data")
            Exit Sub
        End If

        ' One integer day count per month goes into the time variable.
        retval = NetCDF.nc_put_var_int(nc_file, dimid_time, array_for_1_time)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            MsgBox("Error inputting time data")
            Exit Sub
        End If

        Dim x() As Short

        Dim indxpos As Integer
        Dim start_one_elem() As Integer
        ReDim start_one_elem(2) 'start at the beginning of x and y for the whole array
        Dim count_one_elem() As Integer
        ReDim count_one_elem(2)
        count_one_elem(0) = 1 'only 1 image at a time
        count_one_elem(1) = temphdr.nrows
        count_one_elem(2) = temphdr.ncols
        ' Rasters are written in list order, so list position sets which month each grid gets.
        For indxpos = 0 To rastercount - 1

            gisfunctions.MapIO.ReadAnyBilImageTo1D_ShortArray(RstFnames(indxpos), x)

            start_one_elem(0) = indxpos

            ' Each call writes one full grid at time index indxpos. A raster whose size differs
            ' from the last header's would not match the count.
            retval = NetCDF.nc_put_vara_short(nc_file, id_precip_rate, start_one_elem, count_one_elem, x)
            If retval <> NetCDF.nc_error.NC_NOERR Then
                MsgBox("Error inputting precip data")
                Exit Sub
            End If
        Next indxpos
        Finally
            ' Closes the handle on every path after nc_create, including early exits.
            NetCDF.nc_close(nc_file)
        End Try

        ' Shown only when the Try block finished with no early Exit Sub. Error paths leave after
        ' their own message and skip this one.
        MsgBox("NetCDF file successfully made!", MsgBoxStyle.Information, "NetCDF Conversion")

    End Sub
    ''' <summary>
    ''' Writes one text attribute, shows a message naming it on failure, and returns the library
    ''' status boxed as Object. Callers store that in an Integer and compare it with NC_NOERR.
    ''' </summary>
    Public Function PutVarTextAttribs(ByVal ancid As Integer, ByVal varid As Integer, ByVal varname As String, ByVal varattrib As String) As Object
        Dim retval As Integer
        ' Len gives the character count sent as the attribute length, and it returns 0 for
        ' Nothing.
        retval = NetCDF.nc_put_att_text(ancid, varid, varname, Len(varattrib), varattrib)
        If retval <> NetCDF.nc_error.NC_NOERR Then
            ' Because the message is shown here, the callers only check the status and exit.
            MsgBox("Error putting attribute: " & varname)
        End If

        Return retval

    End Function
    Private Sub btnMakeList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMakeList.Click
        Dim newf As New frmListBuilder
        ' MustSaveFile is set before ShowDialog, so the builder has it from the moment it opens.
        newf.MustSaveFile = True
        If newf.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' filename is read only on OK; cancelling leaves txtListFile as it was.
            txtListFile.Text = newf.filename
        End If
    End Sub
End Class
