' Converts a batch of GeoCLIM .bil grids, one per month or dekad, into one netCDF file each. The
' Load handler reads a list file of "date|path" lines into two parallel arrays and picks a default
' output date format. The OK handler checks the global metadata and the output folder, then calls
' the monthly or dekadal routine chosen by TimeInterval. Each routine loops over the list and
' derives the output name from the date. In define mode it builds the dimensions, coordinate
' variables, one short data variable and their attributes; it then ends define mode and writes the
' coordinates, a single time value and the grid. PutVarTextAttribs is the shared helper for every
' text attribute, and the globalattribs form supplies the title, data type and optional metadata.
Imports System.IO
Public Class frmNetCDFfromBil_GeoCLIM

#Region "Declarations"
    ''' <summary>
    ''' Filled on load. Its index order must match the items of cmbOutputDateFormat, because both
    ''' generators index it with that combo's SelectedIndex.
    ''' </summary>
    Dim dateformats() As String
    ''' <summary>
    ''' Metadata dialog that lives as long as this form, so text entered once is reused on later OK
    ''' clicks and by both generators.
    ''' </summary>
    Dim globalattribs As New frmNetCDFglobalInfo
    ''' <summary>
    ''' Compared case-insensitively against "month" and "dekad" on load and on OK. Any other value
    ''' leaves the date format unselected and makes OK run neither generator.
    ''' </summary>
    Public TimeInterval As String ' monthly or dekadal-monthly
    Public ImgHdr As HeaderInfo
    ''' <summary>
    ''' Path of a text file that the Load handler opens straight away, so it must be set before the
    ''' form loads.
    ''' </summary>
    Public FileWithListOfFiles As String
    ''' <summary>
    ''' Parallel to ListOfDates: entry k of each array comes from the same line of the list file.
    ''' </summary>
    Private ListOfFiles() As String
    ''' <summary>
    ''' Slash-separated dates, "year/month" for monthly runs and "year/month/dekad" for dekadal
    ''' runs, which the generators split on "/".
    ''' </summary>
    Private ListOfDates() As String
#End Region

#Region "Structures"
    ''' <summary>
    ''' Grid size and placement fields. The generators do not use this structure; they read each
    ''' grid's layout from the gisfunctions BilHeader of that file.
    ''' </summary>
    Public Structure HeaderInfo
        Dim longitude_name As String
        Dim latitude_name As String
        Dim nrows As Integer
        Dim ncols As Integer
        Dim xdim As Double
        Dim ydim As Double
        Dim ulxmap As Double
        Dim ulymap As Double
        Dim nbits As Integer
    End Structure
#End Region


    ''' <summary>
    ''' Runs the conversion only after two checks pass: the metadata is filled in and the output
    ''' folder exists. If either check fails, nothing is written.
    ''' </summary>
    Private Sub bntOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bntOK.Click
        ' The dialog only opens when the title is empty or no data type is picked. Once both are
        ' filled, later runs skip the dialog and reuse its values.
        If globalattribs.txtTitle.Text = "" Or globalattribs.cmbDataType.SelectedIndex = -1 Then
            ' Cancelling the metadata dialog aborts the whole run.
            If globalattribs.ShowDialog <> Windows.Forms.DialogResult.OK Then
                Exit Sub
            End If

        End If
        If Not IO.Directory.Exists(txtOutput.Text) Then
            MsgBox("Please specify a valid output folder.", MsgBoxStyle.Information, "Missing information")
            ' Opens the folder picker but still exits, so the user has to press OK again after
            ' choosing a folder.
            btnBrowseOutput.PerformClick()
            Exit Sub
        End If

        ' A TimeInterval other than these two words runs neither generator and shows no message.
        If TimeInterval.ToLower = "month" Then
            generateMonthlyNetCDFfiles()
        ElseIf TimeInterval.ToLower = "dekad" Then
            generateDekadalNetCDFfiles()
        End If


    End Sub

    ''' <summary>
    ''' Writes one netCDF file per listed monthly grid. Each pass reads the grid header, creates the
    ''' file, defines its dimensions, variables and attributes, and leaves define mode. It then
    ''' writes lon, lat, time and the grid, and the Finally closes the file. Any netCDF error
    ''' message ends the whole batch at that file, and files already written stay on disk.
    ''' </summary>
    Sub generateMonthlyNetCDFfiles()

        Dim outputFolder As String = txtOutput.Text

        Dim fileAlreadyExists As Boolean
        Dim bilCount As Integer
        Dim ListIndex As Integer
        Dim ListofBils() As String
        Dim declineOverwrite As Boolean
        Dim output As String
        Dim outputFull As String
        Dim ancid, latdim, londim, nbnds, timedim, bndsvar As Integer
        Dim latid, lonid, err As Integer
        Dim srcGridMissingVal As Integer
        Dim destGridMissingVal As Integer
        Dim dimids(), varid, dimcount As Integer
        Dim var As String
        Dim units As String
        Dim datearray As ADate
        Dim spvar As String
        Dim numAttField() As Short
        Dim nr As Integer
        Dim startset(), countset() As Integer
        Dim i, j, rowcount As Integer
        Dim floatArray() As Single
        Dim numAttValue() As Single
        Dim Tlat, Tlon, Ttime(), Ttimebnds(,) As Integer
        Dim fileInterval As Integer
        Dim midDate As Date
        Dim dateformat As String
        Dim Lat(), Lon() As Single
        Dim oneDimArray() As Short
        Dim arrayDateComponents() As String
        Dim arrayMonthDate As MonthDate
        Dim outputVariable As String
        Dim timeStr As String
        Dim fileheader As gisfunctions.gisTypes.BilHeader
        Dim numOfFiles As Integer
        Dim noOfDaysInMonth As Integer


        ' make sure that there is a trailing separator char (the system's own: the netCDF library
        ' gets the path as it is).
        If Not outputFolder.EndsWith(Path.DirectorySeparatorChar) Then outputFolder = outputFolder & Path.DirectorySeparatorChar

        fileAlreadyExists = False
        bilCount = 0



        ' Throws when cmbOutputDateFormat has no selection (SelectedIndex -1), which is the state
        ' left by a TimeInterval that matched neither word on load.
        dateformat = dateformats(cmbOutputDateFormat.SelectedIndex)


        ' This is the upper bound, not the count, so the loop covers every list entry. An empty
        ' list file leaves ListOfFiles as Nothing, and this call then throws.
        numOfFiles = ListOfFiles.GetUpperBound(0)
        For ListIndex = 0 To numOfFiles

            ' For "2010/03" this gives year 2010 and month 3; the text parts are converted
            ' implicitly when assigned to the MonthDate fields.
            arrayDateComponents = ListOfDates(ListIndex).Split("/"c)
            arrayMonthDate.Year = arrayDateComponents(0)
            arrayMonthDate.Month = arrayDateComponents(1)


            output = ListOfFiles(ListIndex)
            ' A listed grid that does not exist is skipped silently: no output file and no
            ' message.
            If Not System.IO.File.Exists(output) Then Continue For


            Dim CFdate As String
            ' This is the native resolution between rows and columns in degrees.
            Dim XDimSize As Double

            Dim YDimSize As Double

            ' The name depends only on the date, the format, the prefix and the suffix. Two list
            ' entries with the same month therefore write the same path, and the later file
            ' replaces the earlier one.
            outputFull = outputFolder & MakeMonthDateFileName(dateformat, arrayMonthDate, txtOutputPrefix.Text, Me.txtOutputSuffix.Text)
            ReDim Preserve ListofBils(bilCount)
            ListofBils(bilCount) = output
            bilCount = bilCount + 1


            ' The row and column counts, cell sizes and upper-left coordinates used below all come
            ' from this header; the grid values themselves are read near the end.
            fileheader = gisfunctions.MapIO.ReadBilOrFloat_Headerfile(output)


            ancid = 1
            ' nc_create overwrites ancid with the new file's id, and NC_CLOBBER replaces any
            ' existing file at this path. The call sits before the Try, so when it fails no close
            ' is attempted.
            err = NetCDF.nc_create(outputFull, NetCDF.nc_flag.NC_CLOBBER, ancid)
            If err <> 0 Then
                MsgBox("Error creating netcdf file")
                Exit Sub
            End If

            ' Every Exit Sub inside this block still passes through the Finally, so the open file
            ' is closed before the routine returns.
            Try
            'Set up dimension ids
            err = NetCDF.nc_def_dim(ancid, "time", 1, timedim)
            If err <> 0 Then
                MsgBox("Error creating time dimension")
                Exit Sub
            End If

            err = NetCDF.nc_def_dim(ancid, "lat", fileheader.nrows, latdim)
            If err <> 0 Then
                MsgBox("Error creating latitude dimension")
                Exit Sub
            End If

            err = NetCDF.nc_def_dim(ancid, "lon", fileheader.ncols, londim)
            If err <> 0 Then
                MsgBox("Error creating longitude dimension")
                Exit Sub
            End If

            ' Length-2 dimension that serves only as the second axis of time_bnds.
            err = NetCDF.nc_def_dim(ancid, "nbnds", 2, nbnds)
            If err <> 0 Then
                MsgBox("Error creating nbnds dimension")
                Exit Sub
            End If

            'Set up large variables
            ReDim dimids(2)
            ' These copies must be taken before the nc_def_var calls below reuse timedim, latdim
            ' and londim as variable ids.
            dimids(0) = timedim  'as defined before
            dimids(1) = latdim
            dimids(2) = londim

            Dim dimstime_bndsids(1) As Integer
            dimstime_bndsids(0) = timedim  'as defined before
            dimstime_bndsids(1) = nbnds

            'Set up small variables
            Dim dimslatids(0) As Integer
            Dim dimslonids(0) As Integer
            Dim dimstimeids(0) As Integer
            dimslatids(0) = latdim
            dimslonids(0) = londim
            dimstimeids(0) = timedim  'as defined before


            ' From here on timedim, latdim and londim hold variable ids, not dimension ids. All
            ' later attribute and put calls on them address the time, lat and lon variables.
            err = NetCDF.nc_def_var(ancid, "time", NetCDF.nc_type.NC_INT, 1, dimstimeids, timedim)
            If err <> 0 Then
                MsgBox("Error defining var")
                Exit Sub
            End If

            ' Latitude and longitude are stored as floats, while time is stored as an int.
            err = NetCDF.nc_def_var(ancid, "lat", NetCDF.nc_type.NC_FLOAT, 1, dimslatids, latdim)
            If err <> 0 Then
                MsgBox("Error defining var")
                Exit Sub
            End If

            err = NetCDF.nc_def_var(ancid, "lon", NetCDF.nc_type.NC_FLOAT, 1, dimslonids, londim)
            If err <> 0 Then
                MsgBox("Error defining var")
                Exit Sub
            End If

            ' time_bnds is shaped time by nbnds, that is 1 x 2.
            err = NetCDF.nc_def_var(ancid, "time_bnds", NetCDF.nc_type.NC_INT, 2, dimstime_bndsids, bndsvar)
            If err <> 0 Then
                MsgBox("Error defining var")
                Exit Sub
            End If

            ' Only these four data type labels set var and units. The netCDF variable takes the
            ' short name, and precipitation is in units per month here.
            Select Case Me.globalattribs.cmbDataType.Text
                Case "Precipitation"
                    var = "precip"
                    units = "mm/month"
                Case "Minimum_Temperature"
                    var = "mintemp"
                    units = "degrees_celcius"
                Case "Maximum_Temperature"
                    var = "maxtemp"
                    units = "degrees_celcius"
                Case "Average_Temperature"
                    var = "avtemp"
                    units = "degrees_celcius"
            End Select

            ' The grid is stored as 16-bit integers in time, lat, lon order, which is the order
            ' the single slab write at the end relies on.
            err = NetCDF.nc_def_var(ancid, var, NetCDF.nc_type.NC_SHORT, 3, dimids, varid)
            If err <> 0 Then
                MsgBox("Error defining var")
                Exit Sub
            End If

            ' A varid of -1 addresses the file's global attributes (NC_GLOBAL in the netCDF
            ' library).
            err = PutVarTextAttribs(ancid, -1, "title", globalattribs.txtTitle.Text)
            If err <> 0 Then Exit Sub

            ' MM2MMM turns the current month number into text, so the stamp records only the month
            ' and year of the run.
            err = PutVarTextAttribs(ancid, -1, "history", "created by GeoCLIM using netcdf.dll. " & MM2MMM(Now.Month) & " " & Now.Year)
            If err <> 0 Then Exit Sub

            ' Optional global fields are written only when their dialog field has text, so an
            ' empty field is absent from the file rather than stored as an empty string.
            If Me.globalattribs.rtxtComments.Text <> "" Then
                err = PutVarTextAttribs(ancid, -1, "comments", globalattribs.rtxtComments.Text)
                If err <> 0 Then Exit Sub
            End If

            'platform
            If Me.globalattribs.txtPlatform.Text <> "" Then
                err = PutVarTextAttribs(ancid, -1, "platform", globalattribs.txtPlatform.Text)
                If err <> 0 Then Exit Sub
            End If

            ' source
            If Me.globalattribs.txtSource.Text <> "" Then
                err = PutVarTextAttribs(ancid, -1, "source", globalattribs.txtSource.Text)
                If err <> 0 Then Exit Sub
            End If

            'institution
            If Me.globalattribs.txtInstitution.Text <> "" Then
                err = PutVarTextAttribs(ancid, -1, "institution", globalattribs.txtInstitution.Text)
                If err <> 0 Then Exit Sub
            End If

            'references
            If Me.globalattribs.txtReferences.Text <> "" Then
                err = PutVarTextAttribs(ancid, -1, "references", globalattribs.txtReferences.Text)
                If err <> 0 Then Exit Sub
            End If
            'citation
            If Me.globalattribs.txtCitation.Text <> "" Then
                err = PutVarTextAttribs(ancid, -1, "citation", globalattribs.txtCitation.Text)
                If err <> 0 Then Exit Sub
            End If

            'var_desc
            err = PutVarTextAttribs(ancid, varid, "var_desc", globalattribs.cmbDataType.Text)
            If err <> 0 Then Exit Sub

            'dataset - custom attribute   
            err = PutVarTextAttribs(ancid, varid, "dataset", globalattribs.txtTitle.Text)
            If err <> 0 Then Exit Sub


            'level_desc
            err = PutVarTextAttribs(ancid, varid, "level_desc", "Surface")
            If err <> 0 Then Exit Sub

            'statistic
            err = PutVarTextAttribs(ancid, varid, "statistic", "Mean")
            If err <> 0 Then Exit Sub

            'parent_stat
            err = PutVarTextAttribs(ancid, varid, "parent_stat", "Individual Ob")
            If err <> 0 Then Exit Sub


            'standard_name
            err = PutVarTextAttribs(ancid, varid, "standard_name", globalattribs.cmbDataType.Text.ToLower)
            If err <> 0 Then Exit Sub


            err = PutVarTextAttribs(ancid, latdim, "units", "degreesN")  'Latitude has degrees units.
            If err <> 0 Then Exit Sub

            err = PutVarTextAttribs(ancid, latdim, "long_name", "latitude")
            If err <> 0 Then Exit Sub

            spvar = "actual_range"
            ReDim numAttValue(1)
            ' Latitude decreases down the rows, so the lowest centre is ulymap minus nrows-1
            ' steps. For example, ulymap 20, ydim 0.1 and nrows 201 give a range of 0 to 20.
            numAttValue(0) = fileheader.ulymap - fileheader.ydim * (fileheader.nrows - 1)
            numAttValue(1) = fileheader.ulymap
            ' nr is the element count, here 2, and is passed as the attribute length.
            nr = numAttValue.GetUpperBound(0) + 1
            err = NetCDF.nc_put_att_float(ancid, latdim, spvar, NetCDF.nc_type.NC_FLOAT, nr, numAttValue)
            If err <> 0 Then Exit Sub

            err = PutVarTextAttribs(ancid, latdim, "standard_name", "latitude_north")
            If err <> 0 Then Exit Sub

            'axis
            err = PutVarTextAttribs(ancid, latdim, "axis", "Y")
            If err <> 0 Then Exit Sub

            'coordinate_defines
            err = PutVarTextAttribs(ancid, latdim, "coordinate_defines", "center")
            If err <> 0 Then Exit Sub

            'longitude       
            err = PutVarTextAttribs(ancid, londim, "units", "degreeE")
            If err <> 0 Then Exit Sub

            err = PutVarTextAttribs(ancid, londim, "long_name", "Longitude")
            If err <> 0 Then Exit Sub

            spvar = "actual_range"
            ReDim numAttValue(1)
            numAttValue(0) = fileheader.ulxmap
            ' Longitude increases along the columns. For example, ulxmap 30, xdim 0.1 and ncols
            ' 101 give a range of 30 to 40.
            numAttValue(1) = fileheader.ulxmap + fileheader.xdim * (fileheader.ncols - 1)
            nr = numAttValue.GetUpperBound(0) + 1
            err = NetCDF.nc_put_att_float(ancid, londim, spvar, NetCDF.nc_type.NC_FLOAT, nr, numAttValue)
            If err <> 0 Then Exit Sub

            err = PutVarTextAttribs(ancid, londim, "standard_name", "longitude_east")
            If err <> 0 Then Exit Sub

            'axis
            err = PutVarTextAttribs(ancid, londim, "axis", "X")
            If err <> 0 Then Exit Sub

            'coordinate_defines
            err = PutVarTextAttribs(ancid, londim, "coordinate_defines", "center")
            If err <> 0 Then Exit Sub


            'time
            timeStr = "days since " & arrayMonthDate.Year & "-" & arrayMonthDate.Month & "-1 00:00:00"
            err = PutVarTextAttribs(ancid, timedim, "units", timeStr)
            If err <> 0 Then Exit Sub

            err = PutVarTextAttribs(ancid, timedim, "long_name", "Time")
            If err <> 0 Then Exit Sub

            'reference date
            datearray.Day = 1
            datearray.Month = 1
            datearray.Year = 1800

            'reference date
            fileInterval = 0
            'days since start date
            Select Case arrayMonthDate.Month - 1
                Case 0, 2, 4, 6, 7, 9, 11
                    noOfDaysInMonth = 30
                Case 3, 5, 8, 10
                    noOfDaysInMonth = 29
                Case 1
                    If IsLeapYear(arrayMonthDate.Year) Then
                        noOfDaysInMonth = 28
                    Else
                        noOfDaysInMonth = 27
                    End If
            End Select

            spvar = "actual_range"
            ReDim numAttValue(1)
            numAttValue(0) = fileInterval
            ' The time actual_range runs from 0 to that last offset, for example 0 to 30 for
            ' January.
            numAttValue(1) = noOfDaysInMonth
            nr = numAttValue.GetUpperBound(0) + 1
            err = NetCDF.nc_put_att_float(ancid, timedim, spvar, NetCDF.nc_type.NC_FLOAT, nr, numAttValue)
            If err <> 0 Then Exit Sub

            'delta_t
            err = PutVarTextAttribs(ancid, timedim, "delta_t", "0000-01-00 00:00:00")
            If err <> 0 Then Exit Sub

            'avg_period
            err = PutVarTextAttribs(ancid, timedim, "avg_period", "0000-01-00 00:00:00")
            If err <> 0 Then Exit Sub

            'prev_avg_period
            err = PutVarTextAttribs(ancid, timedim, "prev_avg_period", "0000-10-00 00:00:00")
            If err <> 0 Then Exit Sub

            'standard_name time
            err = PutVarTextAttribs(ancid, timedim, "standard_name", "time")
            If err <> 0 Then Exit Sub

            'axis
            err = PutVarTextAttribs(ancid, timedim, "axis", "T")
            If err <> 0 Then Exit Sub

            If err <> 0 Then Exit Sub


            ' The data variable's long_name is the title entered in the metadata dialog.
            err = PutVarTextAttribs(ancid, varid, "long_name", Me.globalattribs.txtTitle.Text)
            If err <> 0 Then Exit Sub


            'valid_range, attribute may be deleted
            spvar = "valid_range"
            ' valid_range 0 to 1000 is stored as shorts so that it matches the data variable's
            ' type.
            ReDim numAttField(1)
            numAttField(0) = 0
            numAttField(1) = 1000
            nr = numAttField.GetUpperBound(0) + 1
            err = NetCDF.nc_put_att_short(ancid, varid, spvar, NetCDF.nc_type.NC_SHORT, nr, numAttField)
            If err <> 0 Then Exit Sub

            'missing_value
            spvar = "missing_value"
            ReDim numAttField(0)

            ' An empty box gives -9999. Typed text goes through CInt and is then narrowed into a
            ' Short, so non-numeric text or a value outside -32768 to 32767 throws instead of
            ' returning an error code.
            If Me.txtGridMissingValFrom.Text <> "" Then
                numAttField(0) = CInt(txtGridMissingValFrom.Text)
            Else
                numAttField(0) = -9999
            End If
            nr = numAttField.GetUpperBound(0) + 1
            err = NetCDF.nc_put_att_short(ancid, varid, spvar, NetCDF.nc_type.NC_SHORT, nr, numAttField)
            If err <> 0 Then Exit Sub


            'units
            err = PutVarTextAttribs(ancid, varid, "units", units)
            If err <> 0 Then Exit Sub

            'precision
            spvar = "precision"
            ReDim numAttField(0)
            ' A precision and least_significant_digit of 0 declare whole-number values, which fits
            ' storage as shorts.
            numAttField(0) = 0   'Must also be used for the no data values
            nr = numAttField.GetUpperBound(0) + 1
            err = NetCDF.nc_put_att_short(ancid, varid, spvar, NetCDF.nc_type.NC_SHORT, nr, numAttField)
            If err <> 0 Then Exit Sub

            'least_significant_digit
            spvar = "least_significant_digit"
            ReDim numAttField(0)
            numAttField(0) = 0  'Zero_based least significant digit.
            nr = numAttField.GetUpperBound(0) + 1
            err = NetCDF.nc_put_att_short(ancid, varid, spvar, NetCDF.nc_type.NC_SHORT, nr, numAttField)
            If err <> 0 Then Exit Sub

            'var_desc
            err = PutVarTextAttribs(ancid, varid, "var_desc", globalattribs.cmbDataType.Text)
            If err <> 0 Then Exit Sub

            'dataset - custom attribute   
            err = PutVarTextAttribs(ancid, varid, "dataset", globalattribs.txtTitle.Text)
            If err <> 0 Then Exit Sub

            'level_desc
            err = PutVarTextAttribs(ancid, varid, "level_desc", "Surface")
            If err <> 0 Then Exit Sub

            'statistic
            err = PutVarTextAttribs(ancid, varid, "statistic", "Mean")
            If err <> 0 Then Exit Sub

            'parent_stat
            err = PutVarTextAttribs(ancid, varid, "parent_stat", "Individual Ob")
            If err <> 0 Then Exit Sub

            'standard_name
            err = PutVarTextAttribs(ancid, varid, "standard_name", globalattribs.cmbDataType.Text.ToLower)
            If err <> 0 Then Exit Sub


            'End definitions
            err = NetCDF.nc_enddef(ancid)
            If err <> 0 Then
                MsgBox("Error ending definition")
                Exit Sub
            End If

            ' One centre per column, starting at ulxmap. The array length must equal the lon
            ' dimension, because nc_put_var writes the whole variable.
            ReDim Lon(0 To fileheader.ncols - 1)
            For j = 0 To fileheader.ncols - 1
                Lon(j) = fileheader.ulxmap + fileheader.xdim * j
            Next

            err = NetCDF.nc_put_var_float(ancid, londim, Lon)
            If err <> 0 Then
                MsgBox("Error inputting longitudes data")
                Exit Sub
            End If


            ReDim Lat(0 To fileheader.nrows - 1)

            For i = 0 To fileheader.nrows - 1
                ' Row 0 is the top row, so the latitudes run from north to south.
                Lat(i) = fileheader.ulymap - fileheader.ydim * i
            Next


            err = NetCDF.nc_put_var_float(ancid, latdim, Lat)
            If err <> 0 Then
                MsgBox("Error inputting latitudes data")
                Exit Sub

            End If


            ' The single time value is 0, which is the reference day named in the units string.
            ReDim Ttime(0)
            Ttime(0) = 0

            err = NetCDF.nc_put_var_int(ancid, timedim, Ttime)
            If err <> 0 Then
                MsgBox("Error inputting time data")
                Exit Sub
            End If


            ReDim startset(2)
            ReDim countset(2)

            ' The slab is one time step by the full grid. ReDim leaves startset all zeros, so the
            ' whole variable is written in a single call.
            countset(0) = 1
            countset(1) = fileheader.nrows
            countset(2) = fileheader.ncols

            ' The grid arrives as a flat Short array. nc_put_vara_short reads it with lon varying
            ' fastest and then lat, so the array must hold nrows*ncols values row by row, starting
            ' with the top row.
            gisfunctions.MapIO.ReadAnyBilImageTo1D_ShortArray(output, oneDimArray)
            startset(0) = 0

            err = NetCDF.nc_put_vara_short(ancid, varid, startset, countset, oneDimArray)
            If err <> 0 Then
                MsgBox("Error inputting " & globalattribs.cmbDataType.Text & " data")
                Exit Sub
            End If

            ' Closing writes the file out, also when a failure above ends the batch; the same
            ' handle name is reused for the next grid.
            Finally
                ' Closes the handle whether the file was completed or a check above exited early.
                NetCDF.nc_close(ancid)
            End Try

        Next

        ' Shown after the loop even when missing files were skipped; it is not reached when a
        ' netCDF error ended the run.
        MsgBox("NetCDF files successfully made!", MsgBoxStyle.Information, "NetCDF Conversion")

    End Sub

    ''' <summary>
    ''' Dekadal counterpart of the monthly routine, with the same file layout. Names come from
    ''' MakeDekadDateFileName, precipitation is in units per dekad, and the time reference and range
    ''' depend on where the dekad falls in its month.
    ''' </summary>
    Sub generateDekadalNetCDFfiles()

        Dim outputFolder As String = txtOutput.Text

        Dim fileAlreadyExists As Boolean
        Dim bilCount As Integer
        Dim ListIndex As Integer
        Dim ListofBils() As String
        Dim declineOverwrite As Boolean
        Dim output As String
        Dim outputFull As String
        Dim ancid, latdim, londim, nbnds, timedim, bndsvar As Integer
        Dim latid, lonid, err As Integer
        Dim srcGridMissingVal As Integer
        Dim destGridMissingVal As Integer
        Dim dimids(), varid, dimcount As Integer
        Dim var As String
        Dim units As String
        Dim dday1, dday2 As ADate
        Dim datearray As ADate
        Dim dekadDate As DekDate
        Dim spvar As String
        Dim numAttField() As Short
        Dim nr As Integer
        Dim startset(), countset() As Integer
        Dim i, j, rowcount As Integer
        Dim floatArray() As Single
        Dim numAttValue() As Single
        Dim Tlat, Tlon, Ttime(), Ttimebnds(,) As Integer
        Dim fileInterval As Integer
        Dim midDate As Date
        Dim dateformat As String
        Dim Lat(), Lon() As Single
        Dim oneDimArray() As Short
        Dim arrayDateComponents() As String
        Dim outputVariable As String
        Dim timeStr As String
        Dim fileheader As gisfunctions.gisTypes.BilHeader
        Dim numOfFiles As Integer


        ' make sure that there is a trailing separator char (the system's own: the netCDF library
        ' gets the path as it is).
        If Not outputFolder.EndsWith(Path.DirectorySeparatorChar) Then outputFolder = outputFolder & Path.DirectorySeparatorChar

        fileAlreadyExists = False
        bilCount = 0



        dateformat = dateformats(cmbOutputDateFormat.SelectedIndex)


        numOfFiles = ListOfFiles.GetUpperBound(0)
        For ListIndex = 0 To numOfFiles

            ' For "2010/05/14" this gives year 2010, month 5 and dekad 14, the dekad being
            ' numbered through the year.
            arrayDateComponents = ListOfDates(ListIndex).Split("/"c)
            dekadDate.Year = arrayDateComponents(0)
            dekadDate.Month = arrayDateComponents(1)
            dekadDate.Dekad = arrayDateComponents(2)


            output = ListOfFiles(ListIndex)
            ' As in the monthly routine, missing grids are skipped without output or message.
            If Not System.IO.File.Exists(output) Then Continue For


            Dim CFdate As String
            ' This is the native resolution between rows and columns in degrees.
            Dim XDimSize As Double

            Dim YDimSize As Double

            ' Naming uses only the date and the fixed text, so repeated dekads in the list
            ' overwrite each other's output.
            outputFull = outputFolder & MakeDekadDateFileName(dateformat, dekadDate, txtOutputPrefix.Text, Me.txtOutputSuffix.Text)
            ReDim Preserve ListofBils(bilCount)
            ListofBils(bilCount) = output
            bilCount = bilCount + 1


            fileheader = gisfunctions.MapIO.ReadBilOrFloat_Headerfile(output)


            ' nc_create replaces ancid with the new id. The call sits outside the Try, so a
            ' failure here exits without a close.
            ancid = 1
            err = NetCDF.nc_create(outputFull, NetCDF.nc_flag.NC_CLOBBER, ancid)
            If err <> 0 Then
                MsgBox("Error creating netcdf file")
                Exit Sub
            End If

            Try
            'Set up dimension ids
            err = NetCDF.nc_def_dim(ancid, "time", 1, timedim)
            If err <> 0 Then
                MsgBox("Error creating time dimension")
                Exit Sub
            End If

            err = NetCDF.nc_def_dim(ancid, "lat", fileheader.nrows, latdim)
            If err <> 0 Then
                MsgBox("Error creating latitude dimension")
                Exit Sub
            End If

            err = NetCDF.nc_def_dim(ancid, "lon", fileheader.ncols, londim)
            If err <> 0 Then
                MsgBox("Error creating longitude dimension")
                Exit Sub
            End If

            err = NetCDF.nc_def_dim(ancid, "nbnds", 2, nbnds)
            If err <> 0 Then
                MsgBox("Error creating nbnds dimension")
                Exit Sub
            End If

            'Set up large variables
            ReDim dimids(2)
            ' These copies must be taken before the nc_def_var calls below reuse timedim, latdim
            ' and londim as variable ids.
            dimids(0) = timedim  'as defined before
            dimids(1) = latdim
            dimids(2) = londim

            Dim dimstime_bndsids(1) As Integer
            dimstime_bndsids(0) = timedim  'as defined before
            dimstime_bndsids(1) = nbnds

            'Set up small variables
            Dim dimslatids(0) As Integer
            Dim dimslonids(0) As Integer
            Dim dimstimeids(0) As Integer
            dimslatids(0) = latdim
            dimslonids(0) = londim
            dimstimeids(0) = timedim  'as defined before


            ' From here on timedim, latdim and londim hold variable ids, not dimension ids. All
            ' later attribute and put calls on them address the time, lat and lon variables.
            err = NetCDF.nc_def_var(ancid, "time", NetCDF.nc_type.NC_INT, 1, dimstimeids, timedim)
            If err <> 0 Then
                MsgBox("Error defining var")
                Exit Sub
            End If

            err = NetCDF.nc_def_var(ancid, "lat", NetCDF.nc_type.NC_FLOAT, 1, dimslatids, latdim)
            If err <> 0 Then
                MsgBox("Error defining var")
                Exit Sub
            End If

            err = NetCDF.nc_def_var(ancid, "lon", NetCDF.nc_type.NC_FLOAT, 1, dimslonids, londim)
            If err <> 0 Then
                MsgBox("Error defining var")
                Exit Sub
            End If

            err = NetCDF.nc_def_var(ancid, "time_bnds", NetCDF.nc_type.NC_INT, 2, dimstime_bndsids, bndsvar)
            If err <> 0 Then
                MsgBox("Error defining var")
                Exit Sub
            End If

            ' Same mapping as the monthly routine, except that precipitation is in mm/dekad.
            Select Case Me.globalattribs.cmbDataType.Text
                Case "Precipitation"
                    var = "precip"
                    units = "mm/dekad"
                Case "Minimum_Temperature"
                    var = "mintemp"
                    units = "degrees_celcius"
                Case "Maximum_Temperature"
                    var = "maxtemp"
                    units = "degrees_celcius"
                Case "Average_Temperature"
                    var = "avtemp"
                    units = "degrees_celcius"
            End Select

            err = NetCDF.nc_def_var(ancid, var, NetCDF.nc_type.NC_SHORT, 3, dimids, varid)
            If err <> 0 Then
                MsgBox("Error defining var")
                Exit Sub
            End If

            err = PutVarTextAttribs(ancid, -1, "title", globalattribs.txtTitle.Text)
            If err <> 0 Then Exit Sub

            err = PutVarTextAttribs(ancid, -1, "history", "created by GeoCLIM using netcdf.dll. " & MM2MMM(Now.Month) & " " & Now.Year)
            If err <> 0 Then Exit Sub

            If Me.globalattribs.rtxtComments.Text <> "" Then
                err = PutVarTextAttribs(ancid, -1, "comments", globalattribs.rtxtComments.Text)
                If err <> 0 Then Exit Sub
            End If

            'platform
            If Me.globalattribs.txtPlatform.Text <> "" Then
                err = PutVarTextAttribs(ancid, -1, "platform", globalattribs.txtPlatform.Text)
                If err <> 0 Then Exit Sub
            End If

            ' source
            If Me.globalattribs.txtSource.Text <> "" Then
                err = PutVarTextAttribs(ancid, -1, "source", globalattribs.txtSource.Text)
                If err <> 0 Then Exit Sub
            End If

            'institution
            If Me.globalattribs.txtInstitution.Text <> "" Then
                err = PutVarTextAttribs(ancid, -1, "institution", globalattribs.txtInstitution.Text)
                If err <> 0 Then Exit Sub
            End If

            'references
            If Me.globalattribs.txtReferences.Text <> "" Then
                err = PutVarTextAttribs(ancid, -1, "references", globalattribs.txtReferences.Text)
                If err <> 0 Then Exit Sub
            End If
            'citation
            If Me.globalattribs.txtCitation.Text <> "" Then
                err = PutVarTextAttribs(ancid, -1, "citation", globalattribs.txtCitation.Text)
                If err <> 0 Then Exit Sub
            End If

            'var_desc
            err = PutVarTextAttribs(ancid, varid, "var_desc", globalattribs.cmbDataType.Text)
            If err <> 0 Then Exit Sub

            'dataset - custom attribute   
            err = PutVarTextAttribs(ancid, varid, "dataset", globalattribs.txtTitle.Text)
            If err <> 0 Then Exit Sub


            'level_desc
            err = PutVarTextAttribs(ancid, varid, "level_desc", "Surface")
            If err <> 0 Then Exit Sub

            'statistic
            err = PutVarTextAttribs(ancid, varid, "statistic", "Mean")
            If err <> 0 Then Exit Sub

            'parent_stat
            err = PutVarTextAttribs(ancid, varid, "parent_stat", "Individual Ob")
            If err <> 0 Then Exit Sub


            'standard_name
            err = PutVarTextAttribs(ancid, varid, "standard_name", globalattribs.cmbDataType.Text.ToLower)
            If err <> 0 Then Exit Sub


            err = PutVarTextAttribs(ancid, latdim, "units", "degreesN")  'Latitude has degrees units.
            If err <> 0 Then Exit Sub

            err = PutVarTextAttribs(ancid, latdim, "long_name", "latitude")
            If err <> 0 Then Exit Sub

            spvar = "actual_range"
            ReDim numAttValue(1)
            numAttValue(0) = fileheader.ulymap - fileheader.ydim * (fileheader.nrows - 1)
            numAttValue(1) = fileheader.ulymap
            nr = numAttValue.GetUpperBound(0) + 1
            err = NetCDF.nc_put_att_float(ancid, latdim, spvar, NetCDF.nc_type.NC_FLOAT, nr, numAttValue)
            If err <> 0 Then Exit Sub

            err = PutVarTextAttribs(ancid, latdim, "standard_name", "latitude_north")
            If err <> 0 Then Exit Sub

            'axis
            err = PutVarTextAttribs(ancid, latdim, "axis", "Y")
            If err <> 0 Then Exit Sub

            'coordinate_defines
            err = PutVarTextAttribs(ancid, latdim, "coordinate_defines", "center")
            If err <> 0 Then Exit Sub

            'longitude       
            err = PutVarTextAttribs(ancid, londim, "units", "degreeE")
            If err <> 0 Then Exit Sub

            err = PutVarTextAttribs(ancid, londim, "long_name", "Longitude")
            If err <> 0 Then Exit Sub

            spvar = "actual_range"
            ReDim numAttValue(1)
            numAttValue(0) = fileheader.ulxmap
            numAttValue(1) = fileheader.ulxmap + fileheader.xdim * (fileheader.ncols - 1)
            nr = numAttValue.GetUpperBound(0) + 1
            err = NetCDF.nc_put_att_float(ancid, londim, spvar, NetCDF.nc_type.NC_FLOAT, nr, numAttValue)
            If err <> 0 Then Exit Sub

            err = PutVarTextAttribs(ancid, londim, "standard_name", "longitude_east")
            If err <> 0 Then Exit Sub

            'axis
            err = PutVarTextAttribs(ancid, londim, "axis", "X")
            If err <> 0 Then Exit Sub

            'coordinate_defines
            err = PutVarTextAttribs(ancid, londim, "coordinate_defines", "center")
            If err <> 0 Then Exit Sub



            'time
            GetDekadStartAndEndDays(dekadDate, dday1, dday2)
            ' For example, a first day of 11 in May 2010 gives "days since 2010-5-11 00:00:00",
            ' and the stored time value of 0 means that day.
            timeStr = "days since " & dekadDate.Year & "-" & dekadDate.Month & "-" & dday1.Day & " 00:00:00"

            err = PutVarTextAttribs(ancid, timedim, "units", timeStr)
            If err <> 0 Then Exit Sub

            err = PutVarTextAttribs(ancid, timedim, "long_name", "Time")
            If err <> 0 Then Exit Sub

            'reference date
            datearray.Day = 1
            datearray.Month = 1
            datearray.Year = 1800

            'days since start date
            Dim numOfDaysInDekad As Integer

            ' Dekads are numbered 1-36 through the year, three per month, so the case only decides
            ' first, second or third dekad of the month. The range is then 0-9, 10-19, or 20 to
            ' the month's last day minus one, counted from day 1 of the month, before it is stored
            ' relative to the dekad's first day. For example, dekad
            ' 14 is the second dekad of May, giving 10-19, and the third dekad of January gives
            ' 20-30. A dekad outside 1-36 matches no case.
            Select Case dekadDate.Dekad

                Case 1, 4, 7, 10, 13, 16, 19, 22, 25, 28, 31, 34
                    fileInterval = 0
                    numOfDaysInDekad = 9

                Case 2, 5, 8, 11, 14, 17, 20, 23, 26, 29, 32, 35
                    fileInterval = 10
                    numOfDaysInDekad = 19

                Case 3, 6, 9, 12, 15, 18, 21, 24, 27, 30, 33, 36
                    fileInterval = 20
                    ' Only the third dekad depends on month length, and February checks IsLeapYear
                    ' on the year taken from the list.
                    Select Case dekadDate.Month
                        Case 1, 3, 5, 7, 8, 10, 12
                            numOfDaysInDekad = 30
                        Case 4, 6, 9, 11
                            numOfDaysInDekad = 29
                        Case 2
                            If IsLeapYear(dekadDate.Year) Then
                                numOfDaysInDekad = 28
                            Else
                                numOfDaysInDekad = 27
                            End If
                    End Select

            End Select


            spvar = "actual_range"
            ReDim numAttValue(1)
            numAttValue(0) = 0
            ' The upper bound is measured from the dekad's first day. Dekad 14 gives 19-10 = 9,
            ' the third dekad of January gives 30-20 = 10, and the third dekad of a non-leap
            ' February gives 27-20 = 7.
            numAttValue(1) = numOfDaysInDekad - fileInterval
            nr = numAttValue.GetUpperBound(0) + 1
            err = NetCDF.nc_put_att_float(ancid, timedim, spvar, NetCDF.nc_type.NC_FLOAT, nr, numAttValue)
            If err <> 0 Then Exit Sub

            'delta_t
            err = PutVarTextAttribs(ancid, timedim, "delta_t", "0000-00-10 00:00:00")
            If err <> 0 Then Exit Sub

            'avg_period
            err = PutVarTextAttribs(ancid, timedim, "avg_period", "0000-00-10 00:00:00")
            If err <> 0 Then Exit Sub

            'prev_avg_period
            err = PutVarTextAttribs(ancid, timedim, "prev_avg_period", "0000-00-10 00:00:00")
            If err <> 0 Then Exit Sub

            'standard_name time
            err = PutVarTextAttribs(ancid, timedim, "standard_name", "time")
            If err <> 0 Then Exit Sub

            'axis
            err = PutVarTextAttribs(ancid, timedim, "axis", "T")
            If err <> 0 Then Exit Sub

            If err <> 0 Then Exit Sub

            err = PutVarTextAttribs(ancid, varid, "long_name", Me.globalattribs.txtTitle.Text)
            If err <> 0 Then Exit Sub

            'valid_range, attribute may be deleted
            spvar = "valid_range"
            ReDim numAttField(1)
            numAttField(0) = 0
            numAttField(1) = 1000
            nr = numAttField.GetUpperBound(0) + 1
            err = NetCDF.nc_put_att_short(ancid, varid, spvar, NetCDF.nc_type.NC_SHORT, nr, numAttField)
            If err <> 0 Then Exit Sub

            'missing_value
            spvar = "missing_value"
            ReDim numAttField(0)

            ' Same rule as the monthly routine: empty gives -9999, and text outside the Short
            ' range or not numeric throws.
            If Me.txtGridMissingValFrom.Text <> "" Then
                numAttField(0) = CInt(txtGridMissingValFrom.Text)
            Else
                numAttField(0) = -9999
            End If


            nr = numAttField.GetUpperBound(0) + 1
            err = NetCDF.nc_put_att_short(ancid, varid, spvar, NetCDF.nc_type.NC_SHORT, nr, numAttField)
            If err <> 0 Then Exit Sub

            'units
            err = PutVarTextAttribs(ancid, varid, "units", units)

            If err <> 0 Then Exit Sub

            'precision
            spvar = "precision"
            ReDim numAttField(0)
            numAttField(0) = 0   'Must also be used for the no data values
            nr = numAttField.GetUpperBound(0) + 1
            err = NetCDF.nc_put_att_short(ancid, varid, spvar, NetCDF.nc_type.NC_SHORT, nr, numAttField)
            If err <> 0 Then Exit Sub

            'least_significant_digit
            spvar = "least_significant_digit"
            ReDim numAttField(0)
            numAttField(0) = 0  'Zero_based least significant digit.
            nr = numAttField.GetUpperBound(0) + 1
            err = NetCDF.nc_put_att_short(ancid, varid, spvar, NetCDF.nc_type.NC_SHORT, nr, numAttField)
            If err <> 0 Then Exit Sub



            'var_desc
            err = PutVarTextAttribs(ancid, varid, "var_desc", globalattribs.cmbDataType.Text)
            If err <> 0 Then Exit Sub

            'dataset - custom attribute   
            err = PutVarTextAttribs(ancid, varid, "dataset", globalattribs.txtTitle.Text)
            If err <> 0 Then Exit Sub

            'level_desc
            err = PutVarTextAttribs(ancid, varid, "level_desc", "Surface")
            If err <> 0 Then Exit Sub

            'statistic
            err = PutVarTextAttribs(ancid, varid, "statistic", "Mean")
            If err <> 0 Then Exit Sub

            'parent_stat
            err = PutVarTextAttribs(ancid, varid, "parent_stat", "Individual Ob")
            If err <> 0 Then Exit Sub

            'standard_name
            err = PutVarTextAttribs(ancid, varid, "standard_name", globalattribs.cmbDataType.Text.ToLower)
            If err <> 0 Then Exit Sub


            'End definitions
            err = NetCDF.nc_enddef(ancid)
            If err <> 0 Then
                MsgBox("Error ending definition")
                Exit Sub
            End If
            'Writing to file...

            ReDim Lon(0 To fileheader.ncols - 1)
            ' Longitude centres step by xdim from ulxmap, one per column.
            For j = 0 To fileheader.ncols - 1
                Lon(j) = fileheader.ulxmap + fileheader.xdim * j
            Next

            err = NetCDF.nc_put_var_float(ancid, londim, Lon)
            If err <> 0 Then
                MsgBox("Error inputting longitudes data")
                Exit Sub
            End If


            ReDim Lat(0 To fileheader.nrows - 1)

            For i = 0 To fileheader.nrows - 1
                Lat(i) = fileheader.ulymap - fileheader.ydim * i
            Next


            err = NetCDF.nc_put_var_float(ancid, latdim, Lat)
            If err <> 0 Then
                MsgBox("Error inputting latitudes data")
                Exit Sub

            End If


            ReDim Ttime(0)
            Ttime(0) = 0

            ' Time value 0 is the dekad's first day in the units string.
            err = NetCDF.nc_put_var_int(ancid, timedim, Ttime)
            If err <> 0 Then
                MsgBox("Error inputting time data")
                Exit Sub
            End If


            ReDim startset(2)
            ReDim countset(2)

            ' One time step by the full grid, written from the origin in a single call.
            countset(0) = 1
            countset(1) = fileheader.nrows
            countset(2) = fileheader.ncols

            ' Must yield nrows*ncols shorts in top-row-first order, because that is how the slab
            ' write lays them out.
            gisfunctions.MapIO.ReadAnyBilImageTo1D_ShortArray(output, oneDimArray)
            startset(0) = 0

            err = NetCDF.nc_put_vara_short(ancid, varid, startset, countset, oneDimArray)
            If err <> 0 Then
                MsgBox("Error inputting " & globalattribs.cmbDataType.Text & " data")
                Exit Sub
            End If

            ' Closing writes the file out, also when a failure above ends the batch; the same
            ' handle name is reused for the next grid.
            Finally
                NetCDF.nc_close(ancid)
            End Try

        Next

        ' Reached only when no netCDF error ended the loop; skipped missing files are not
        ' reported.
        MsgBox("NetCDF files successfully made!", MsgBoxStyle.Information, "NetCDF Conversion")

    End Sub

    ''' <summary>
    ''' Writes one text attribute of Len(varattrib) characters on the variable varid, or on the file
    ''' when varid is -1, and returns the netCDF status, 0 on success. It shows its own message on
    ''' failure, so callers only check the result and exit.
    ''' </summary>
    Public Function PutVarTextAttribs(ByVal ancid As Integer, ByVal varid As Integer, ByVal varname As String, ByVal varattrib As String)
        Dim err As Integer
        err = NetCDF.nc_put_att_text(ancid, varid, varname, Len(varattrib), varattrib)
        If err <> 0 Then
            MsgBox("Error putting attribute: " & varname)
        End If
        PutVarTextAttribs = err
    End Function

    ''' <summary>
    ''' Must complete before OK is pressed: it fills the date format table, loads the file list and
    ''' picks a default output format.
    ''' </summary>
    Private Sub netCDFfromBil_GeoCLIM_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The order of this table is the index contract with cmbOutputDateFormat; the defaults
        ' below pick index 1 for dekads and index 7 for months.
        ReDim dateformats(9)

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


        ' populate the list of files to be converted
        Dim reader As New StreamReader(FileWithListOfFiles)
        Dim entry As String
        Dim dateAndFile() As String
        Dim listIndex As Integer


        Try
        While Not reader.EndOfStream

            entry = reader.ReadLine()
            ' Each line must be "date|path". A line without "|", including a blank line, makes
            ' dateAndFile(1) throw, and the Finally still closes the reader. Any fields after a
            ' second "|" are ignored.
            dateAndFile = entry.Split("|"c)
            ' Both arrays grow by one element per line through ReDim Preserve, which keeps them
            ' the same length and aligned by index.
            ReDim Preserve ListOfDates(listIndex)
            ReDim Preserve ListOfFiles(listIndex)
            ListOfDates(listIndex) = dateAndFile(0)
            ListOfFiles(listIndex) = dateAndFile(1)
            listIndex = listIndex + 1

        End While
        Finally
            reader.Close()
        End Try

        ' The default output folder comes from ReadGeoCLIMoutputFolder, and the OK handler rejects
        ' it if the folder does not exist.
        txtOutput.Text = ReadGeoCLIMoutputFolder()

        ' Sets the default format for the interval; the user can change it before pressing OK.
        If TimeInterval.ToLower = "dekad" Then
            cmbOutputDateFormat.SelectedIndex = 1 'yyyyek

        ElseIf TimeInterval.ToLower = "month" Then
            cmbOutputDateFormat.SelectedIndex = 7 'yyyymm
        End If
    End Sub

    ''' <summary>
    ''' Starts the picker at the current folder when that folder exists, and changes the text box
    ''' only when the user confirms.
    ''' </summary>
    Private Sub btnBrowseOutput_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseOutput.Click
        If IO.Directory.Exists(txtOutput.Text) Then
            FolderBrowserDialog1.SelectedPath = txtOutput.Text
        End If
        If FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtOutput.Text = FolderBrowserDialog1.SelectedPath
        End If
    End Sub
End Class
