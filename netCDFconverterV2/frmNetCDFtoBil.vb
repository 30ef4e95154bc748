' Converts netCDF grids into one-band BIL raster files, one per time step, from a Windows form.
' ReadHeader walks a file's dimensions, attributes and variables, and as it goes it fills the
' shared ImgHdr, TimeName, DataTimeUnit and StartDateTime that every later step reads, so it must
' run on a file before that file's time list or export is built. The time list handler and
' UpdateInternalTimeSet then read the time variable with ReadVar and turn each value into a
' calendar date in sstdates or ssthourdates, indexed by time step. ProcessManyFiles loops over the
' chosen files and selected variables, reads one time slice at a time, replaces a type-specific
' fill value and writes each slice under a date-based name. Library errors are shown in a message
' box as nc_strerror text.
Imports System.IO
Imports System.Text


Public Class frmNetCDFtoBil


    ''' <summary>
    ''' Grid geometry and sample type gathered by ReadHeader and copied into the BIL header at
    ''' export. nrows and ncols come from the latitude and longitude dimension lengths, and ulxmap,
    ''' ulymap, xdim and ydim come from those coordinate variables' range or pointwidth attributes.
    ''' </summary>
    Structure HeaderInfo
        Public longitude_name As String
        Public latitude_name As String
        Public nrows As Integer
        Public ncols As Integer
        Public xdim As Double
        Public ydim As Double
        Public ulxmap As Double
        ''' <summary>
        ''' A type code rather than a plain bit count: 8, 16 and 32 for byte, short and int, 33 for
        ''' float so that it differs from int, and 65 for double. ProcessManyFiles chooses its read
        ''' buffer by this code.
        ''' </summary>
        Public ulymap As Double
        Public nbits As Integer
    End Structure

    ''' <summary>
    ''' Units a time axis can be in. Numbering starts at 1, so a field still at its default of 0
    ''' matches no member. ReadHeader sets only Day, Hour and Month, from "days since", "hours
    ''' since" and "months since" units text.
    ''' </summary>
    Enum TimeUnitType
        Second = 1
        Minute
        Hour
        Day
        Pentad
        Week
        Dekad
        Month
        Year
        Decade
        Century
        Millenium
    End Enum

    ''' <summary>
    ''' Date pattern strings filled in a fixed order when the form loads.
    ''' </summary>
    Dim dateformats() As String
    ''' <summary>
    ''' Name of the variable being exported; ProcessManyFiles sets it for each selected list entry
    ''' before looking up its id.
    ''' </summary>
    Public SelectedVariable As String
    ''' <summary>
    ''' Text of the value written in place of fill cells. It is taken from txtMissing for each file
    ''' and, when that is empty, set to the largest value of the output type.
    ''' </summary>
    Dim missingvalue As String
    ''' <summary>
    ''' Path that the time list acts on; it follows the browse dialog's first file or a typed path
    ''' that names an existing file.
    ''' </summary>
    Dim SelectedNetCDFfile As String
    ''' <summary>
    ''' One calendar date per time step, with indices matching the time dimension; filled for Day
    ''' and Month output and for month-based files, and read by the Month export branch.
    ''' </summary>
    Dim sstdates() As ADate
    ''' <summary>
    ''' One hour date per time step, filled only when Hour output is chosen and the file's time is
    ''' in days or hours; read by the Hour export branch.
    ''' </summary>
    Dim ssthourdates() As HourDate
    ''' <summary>
    ''' Unit of the current file's time variable, set by ReadHeader from a units attribute; it
    ''' decides how raw time values become dates.
    ''' </summary>
    Dim DataTimeUnit As TimeUnitType

    ''' <summary>
    ''' Set by the Browse button, or to the one file when an existing file's path is typed into
    ''' txtNetCDF.
    ''' </summary>
    Dim NetCDFfilesForConversion() As String
    ''' <summary>
    ''' Reference date and time parsed from the "&lt;unit&gt; since ..." attribute. For "months
    ''' since" only year, month and day are set, and the other parts keep their earlier values.
    ''' </summary>
    Public StartDateTime As DateHrMinSec
    ''' <summary>
    ''' Geometry shared by all methods for the current file. Each ReadHeader call overwrites the
    ''' fields it finds a source for, while fields whose source is absent keep the previous file's
    ''' values.
    ''' </summary>
    Public ImgHdr As HeaderInfo
    ''' <summary>
    ''' Name of the time dimension (matched as "time" or "t" in any case), later looked up as the
    ''' time variable's name with nc_inq_varid.
    ''' </summary>
    Public TimeName As String

    ''' <summary>
    ''' Lets the user pick one or more .nc files. Setting txtNetCDF.Text fires
    ''' txtNetCDF_TextChanged, which resets NetCDFfilesForConversion to that single file, so the
    ''' full selection has to be stored afterwards.
    ''' </summary>
    Private Sub btnBowseNetCDF_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBowseNetCDF.Click
        OpenFileDialog1.CheckFileExists = True
        OpenFileDialog1.Title = "Please Select a netCDF file containing SST data"
        OpenFileDialog1.Filter = "netCDF (*.nc)|*.nc|All files (*.*)|*.*"
        OpenFileDialog1.Multiselect = True 'allow multiple selection
        OpenFileDialog1.FileName = ""
        If OpenFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            ' FileName holds only the first selected file; that one drives the header view and the
            ' time list.
            txtNetCDF.Text = OpenFileDialog1.FileName
            SelectedNetCDFfile = txtNetCDF.Text
            ' Must follow the text assignment above, or the TextChanged handler would leave only
            ' one file to convert. Clone gives the form its own copy of the path list.
            NetCDFfilesForConversion = CType(OpenFileDialog1.FileNames.Clone, String())
        End If
    End Sub

    ''' <summary>
    ''' Lets the user choose where the BIL files go, starting in the input file's folder when a path
    ''' has been entered.
    ''' </summary>
    Private Sub btnBrowseOutputFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseOutputFolder.Click
        Dim theResult As DialogResult
        FolderBrowserDialog1.Description = "Select output folder"

        If txtNetCDF.Text <> "" Then
            FolderBrowserDialog1.SelectedPath = System.IO.Path.GetDirectoryName(txtNetCDF.Text)
        End If
        theResult = FolderBrowserDialog1.ShowDialog()
        If theResult = Windows.Forms.DialogResult.OK Then
            txtOutputFolder.Text = FolderBrowserDialog1.SelectedPath

        End If
    End Sub

    ''' <summary>
    ''' Shows the text log that ReadHeader builds; nothing happens if the path names no existing
    ''' file. ReadHeader also updates ImgHdr, TimeName and the time settings, so viewing a header
    ''' changes what a later export uses.
    ''' </summary>
    Private Sub btnViewHeader_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnViewHeader.Click
        If System.IO.File.Exists(txtNetCDF.Text) Then
            Dim theheader As String = ReadHeader(txtNetCDF.Text)
            Dim newform As New frmNetCDFHeaderData
            newform.rctxtHeaderData.Text = theheader
            newform.ShowDialog()
        End If
    End Sub


    ''' <summary>
    ''' Opens the file read-only and returns its variable names in id order, or Nothing after
    ''' showing an error. Along the way it records the latitude and longitude dimension names and
    ''' lengths in ImgHdr. The log text it builds is discarded.
    ''' </summary>
    Private Function GetVariableNames(ByVal netCDFfile As String) As String()

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Function Name:     GetVariableNames
        '
        ' Purpose: Read the file's header and return the names of its variables.
        '
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim ErrString As String = Nothing

        ' Open the file.
        Dim ncid_test As Integer
        Dim retval As Integer
        Dim ndims As Integer
        Dim nvars As Integer
        Dim ngatts As Integer
        Dim xtype As NetCDF.nc_type  ' variable type
        Dim unlimdimid As Integer
        Dim attname() As String
        Dim atttext() As String
        Dim vardims(1) As Integer
        Dim dimsb As New StringBuilder(128)
        Dim dimname As String = dimsb.ToString
        ' When nc_open fails, the empty branch falls through to ErrOut, so the caller receives
        ' Nothing.
        retval = NetCDF.nc_open(netCDFfile, NetCDF.NC_NOWRITE, ncid_test)
        If retval <> 0 Then
        Else

            ' Determine the extent of the file.
            retval = NetCDF.nc_inq(ncid_test, ndims, nvars, ngatts, unlimdimid)
            If retval <> 0 Then
                GoTo ErrOut
            End If

            ' Write overall info about the file.
            LogText(ErrString, "Read " & Str(ndims) & " dims, " & Str(nvars) & _
                    " vars, " & Str(ngatts) & " global atts, and an unlimited " & _
                    "dimension of " & Str(unlimdimid) & ".")
            LogText(ErrString, "")

            ' Print the dimension names.
            Dim dimlen As Integer
            LogText(ErrString, "dimensions:")
            Dim dimloop As Integer
            For dimloop = 0 To ndims - 1
                retval = NetCDF.nc_inq_dim(ncid_test, dimloop, dimsb, dimlen)
                dimname = dimsb.ToString
                If retval <> 0 Then
                    GoTo ErrOut
                End If
                LogText(ErrString, Str(dimloop) & " " & dimname & " = " & Str(dimlen) & " ;")
                ' Dimension names are matched without regard to case. A file whose axes use other
                ' names leaves the earlier ImgHdr values in place.
                Select Case dimname.ToLower
                    Case "lon", "long", "longitude", "x"
                        ImgHdr.ncols = dimlen
                        ImgHdr.longitude_name = dimname
                    Case "lat", "lati", "latitude", "y"
                        ImgHdr.nrows = dimlen
                        ImgHdr.latitude_name = dimname
                End Select
            Next dimloop
            LogText(ErrString, "")

            ' Get global attributes.
            ReDim attname(ngatts - 1)
            ReDim atttext(ngatts - 1)
            Dim attid As Integer
            LogText(ErrString, "global attributes")
            For attid = 0 To ngatts - 1
                ' A varid of -1 addresses the file's global attributes in the netCDF API.
                ReadAttReturn(ncid_test, -1, ErrString, attid, attname(attid), atttext(attid), xtype)
            Next attid

            ' Get each variable in the file.
            Dim varsb As New StringBuilder(128)
            LogText(ErrString, "")
            LogText(ErrString, "variables:")

            Dim varnames() As String
            ' One slot per variable id from 0 to nvars - 1, so the array order matches variable
            ' ids.
            ReDim varnames(nvars - 1)
            For varloop As Integer = 0 To nvars - 1
                ' nc_inq_var overwrites ndims and ngatts with this variable's values; only the
                ' name is kept here.
                retval = NetCDF.nc_inq_var(ncid_test, varloop, varsb, xtype, _
                        ndims, vardims, ngatts)

                varnames(varloop) = varsb.ToString
            Next
            ' If the close fails, the names already read are discarded and the error is shown.
            retval = NetCDF.nc_close(ncid_test)

            If retval <> 0 Then
                GoTo ErrOut
            End If

            Return varnames
        End If

ErrOut:
        MsgBox("error:" + NetCDF.nc_strerror(retval))
        Return Nothing
    End Function
    ''' <summary>
    ''' Opens the file read-only and returns a readable dump of its dimensions, attributes and
    ''' variables, or Nothing after an error message. It is the only method shown here that sets the
    ''' ImgHdr geometry and nbits, TimeName, DataTimeUnit and StartDateTime. The time list,
    ''' UpdateInternalTimeSet and the export therefore call it first and rely on these side effects
    ''' rather than on its return value.
    ''' </summary>
    Private Function ReadHeader(ByVal netCDFfile As String) As String


        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Function Name:     ReadHeader
        '
        ' Purpose: Read and write the file's header.
        '
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim ErrString As String = Nothing

        ' Open the file.
        Dim ncid_test As Integer
        Dim retval As Integer
        Dim ndims As Integer
        Dim nvars As Integer
        Dim ngatts As Integer
        Dim xtype As NetCDF.nc_type  ' variable type
        Dim unlimdimid As Integer
        Dim attname() As String
        Dim atttext() As String
        Dim vardims(1) As Integer
        Dim dimsb As New StringBuilder(128)
        Dim dimname As String = dimsb.ToString

        retval = NetCDF.nc_open(netCDFfile, NetCDF.NC_NOWRITE, ncid_test)
        If retval <> 0 Then
        Else

            ' Determine the extent of the file.
            retval = NetCDF.nc_inq(ncid_test, ndims, nvars, ngatts, unlimdimid)
            If retval <> 0 Then
                GoTo ErrOut
            End If

            ' Write overall info about the file.
            LogText(ErrString, "Read " & Str(ndims) & " dims, " & Str(nvars) & _
                    " vars, " & Str(ngatts) & " global atts, and an unlimited " & _
                    "dimension of " & Str(unlimdimid) & ".")
            LogText(ErrString, "")

            ' Print the dimension names.
            Dim dimlen As Integer
            LogText(ErrString, "dimensions:")
            Dim dimloop As Integer
            For dimloop = 0 To ndims - 1
                retval = NetCDF.nc_inq_dim(ncid_test, dimloop, dimsb, dimlen)
                dimname = dimsb.ToString
                If retval <> 0 Then
                    GoTo ErrOut
                End If
                LogText(ErrString, Str(dimloop) & " " & dimname & " = " & Str(dimlen) & " ;")
                ' Dimensions are matched before any variable is read, so ncols and nrows are
                ' already known when the range attributes below divide by them.
                Select Case dimname.ToLower
                    Case "lon", "long", "longitude", "x"
                        ImgHdr.ncols = dimlen
                        ImgHdr.longitude_name = dimname
                    Case "lat", "lati", "latitude", "y"
                        ImgHdr.nrows = dimlen
                        ImgHdr.latitude_name = dimname
                    ' TimeName is later used as a variable name, so the time variable has to share
                    ' its dimension's name.
                    Case "time", "t"
                        TimeName = dimname
                End Select
            Next dimloop
            LogText(ErrString, "")

            ' Get global attributes.
            ReDim attname(ngatts - 1)
            ReDim atttext(ngatts - 1)
            Dim attid As Integer
            LogText(ErrString, "global attributes")
            For attid = 0 To ngatts - 1
                ReadAttReturn(ncid_test, -1, ErrString, attid, attname(attid), atttext(attid), xtype)
            Next attid

            ' Get each variable in the file.
            Dim varname As String = ""
            Dim prevatttext() As String = Nothing
            Dim prevattname() As String = Nothing
            Dim varnum As Integer
            Dim varsb As New StringBuilder(128)
            LogText(ErrString, "")
            LogText(ErrString, "variables:")
            ' Any exception inside the variable loop, such as a units date that CInt cannot parse,
            ' closes the file before it is rethrown to the caller.
            Try
            For varnum = 0 To nvars - 1
                ' Besides the name and type, this call stores the variable's attribute count in
                ' ngatts, which bounds the attribute loop below.
                retval = NetCDF.nc_inq_var(ncid_test, varnum, varsb, xtype, _
                        ndims, vardims, ngatts)
                varname = varsb.ToString
                ' Get the variable dimensions.
                Dim varndims As Integer
                Dim dimidcount As Integer
                Dim vardimsNew() As Integer
                retval = NetCDF.nc_inq_varndims(ncid_test, varnum, varndims)
                ' A scalar variable has 0 dimensions, which gives an empty id array and an empty
                ' dimension list in the log.
                ReDim vardimsNew(varndims - 1)
                retval = NetCDF.nc_inq_vardimid(ncid_test, varnum, vardimsNew, dimidcount)

                Dim dimstr As String = Nothing
                Dim dimnamesb As New StringBuilder(128)
                Dim dimindex As Integer
                For dimindex = 0 To varndims - 1
                    retval = NetCDF.nc_inq_dim(ncid_test, vardimsNew(dimindex), dimnamesb, dimlen)
                    ' The last name gets no separator. Example: dimensions time, lat and lon are
                    ' logged as "time, lat, lon".
                    If dimindex = varndims - 1 Then
                        dimstr &= dimnamesb.ToString
                    Else
                        dimstr &= dimnamesb.ToString & ", "
                    End If
                Next dimindex
                LogText(ErrString, varname & " (" & xtype.ToString & "): " & dimstr)
                ' Only the result of the last nc_inq_dim call is checked here.
                If retval <> 0 Then
                    GoTo ErrOut
                End If

                ' Get attributes of the variable.
                ReDim prevatttext(ngatts - 1)
                ReDim prevattname(ngatts - 1)
                Dim varattnum As Integer
                For varattnum = 0 To ngatts - 1
                    ReadAttReturn(ncid_test, varnum, ErrString, varattnum, prevattname(varattnum), prevatttext(varattnum), xtype)
                    ' A longitude range attribute gives the west edge and the cell width. Example:
                    ' actual_range 0, 358 with 180 columns gives ulxmap 0 and xdim 358 / 179 = 2.
                    ' A pointwidth attribute read later sets xdim directly, so attribute order
                    ' decides which value wins.
                    If varname = ImgHdr.longitude_name Then
                        Dim tempArr() As Single
                        If prevattname(varattnum).ToLower = "actual_range" Or prevattname(varattnum).ToLower = "valid_range" Then
                            GetNumericAttributes(ncid_test, varnum, ErrString, tempArr, varattnum, prevattname(varattnum), prevatttext(varattnum), xtype)
                            ImgHdr.ulxmap = CDbl(tempArr(0))
                            Dim lrx As Double = CDbl(tempArr(1))
                            ImgHdr.xdim = (lrx - ImgHdr.ulxmap) / (ImgHdr.ncols - 1)
                        End If

                        If prevattname(varattnum).ToLower = "pointwidth" Then
                            GetNumericAttributes(ncid_test, varnum, ErrString, tempArr, varattnum, prevattname(varattnum), prevatttext(varattnum), xtype)
                            ImgHdr.xdim = CDbl(tempArr(0))
                        End If

                    End If

                    ' For latitude, element 1 of the range is taken as the top edge and element 0
                    ' as the bottom. Example: actual_range -88, 88 with 89 rows gives ulymap 88
                    ' and ydim (88 - -88) / 88 = 2.
                    If varname = ImgHdr.latitude_name Then
                        Dim tempArr() As Single
                        If prevattname(varattnum).ToLower = "actual_range" Or prevattname(varattnum).ToLower = "valid_range" Then
                            GetNumericAttributes(ncid_test, varnum, ErrString, tempArr, varattnum, prevattname(varattnum), prevatttext(varattnum), xtype)
                            ImgHdr.ulymap = CDbl(tempArr(1))
                            Dim lry As Double = CDbl(tempArr(0))
                            ImgHdr.ydim = (ImgHdr.ulymap - lry) / (ImgHdr.nrows - 1)
                        End If

                        If prevattname(varattnum).ToLower = "pointwidth" Then
                            GetNumericAttributes(ncid_test, varnum, ErrString, tempArr, varattnum, prevattname(varattnum), prevatttext(varattnum), xtype)
                            ImgHdr.ydim = CDbl(tempArr(0))
                        End If
                    End If

                    ' Every variable that is not a coordinate, time or time_bnds sets nbits, so
                    ' with several data variables the last one read decides it for all of them,
                    ' whichever one is later exported.
                    If varname <> ImgHdr.longitude_name And varname <> ImgHdr.latitude_name And _
                                      varname <> TimeName And varname <> "time_bnds" Then
                        ' ReadAttReturn has just overwritten xtype with the attribute's type, so
                        ' the variable's own type is fetched again before it is mapped to a bit
                        ' code.
                        retval = NetCDF.nc_inq_var(ncid_test, varnum, varsb, xtype, _
                   ndims, vardims, ngatts)
                        'now determine the number of bits/byte of the array to be converted
                        '  1 signed 8 bit integer CODE: NC_BYTE
                        '32 bit signed integer CODE: NC_INT
                        ' 64 bit signed float CODE: NC_DOUBLE
                        '32 bit signed float CODE: NC_FLOAT
                        '16 bit signed integer CODE: NC_SHORT
                        Select Case xtype
                            Case NetCDF.nc_type.NC_BYTE
                                ImgHdr.nbits = 8
                            Case NetCDF.nc_type.NC_DOUBLE
                                ImgHdr.nbits = 65
                            Case NetCDF.nc_type.NC_SHORT
                                ImgHdr.nbits = 16
                            Case NetCDF.nc_type.NC_INT
                                ImgHdr.nbits = 32
                            Case NetCDF.nc_type.NC_FLOAT
                                ImgHdr.nbits = 33
                        End Select
                    End If
                    ' Only text attributes have prevatttext set. Any text attribute of any
                    ' variable that starts with a "since" unit sets the time settings, and the
                    ' last one found wins.
                    If IsNothing(prevatttext(varattnum)) = False Then
                        If prevatttext(varattnum).ToLower.StartsWith("days since") Then
                            DataTimeUnit = TimeUnitType.Day
                            ' Example: "days since 1800-01-01 00:00:00" gives year 1800, month 1,
                            ' day 1 and time 0:0:0. "days since 1800-1-1" on its own parses too,
                            ' with the time taken as midnight.
                            Dim tempdatestring As String = prevatttext(varattnum).Substring("days since".Length).TrimStart()
                            If IsNothing(tempdatestring) Then
                                tempdatestring = prevatttext(varattnum).Replace("days since", "")
                            End If
                            ' The units text is "<date> <time>" with a space between, a date of the
                            ' form Y-M-D and a time of the form H:M:S. A date alone means midnight.
                            Dim splittext1() As String = tempdatestring.Split(" "c)
                            Dim datestringSplit() As String = splittext1(0).Split("-"c)
                            StartDateTime.Year = CInt(datestringSplit(0))
                            StartDateTime.Month = CInt(datestringSplit(1))
                            StartDateTime.Day = CInt(datestringSplit(2))
                            Dim timeSplit() As String = If(splittext1.Length > 1, splittext1(1), "0:0:0").Split(":"c)
                            StartDateTime.Hour = CInt(timeSplit(0))
                            StartDateTime.Minute = CInt(timeSplit(1))
                            ' Parsed with CDbl so that a fractional second such as 30.5 is
                            ' accepted.
                            StartDateTime.Second = CDbl(timeSplit(2))
                        ElseIf prevatttext(varattnum).ToLower.StartsWith("hours since") Then
                            ' Hour units are parsed exactly as day units. Only DataTimeUnit
                            ' differs, and it later decides whether time values are divided by 24.
                            DataTimeUnit = TimeUnitType.Hour
                            Dim tempdatestring As String = prevatttext(varattnum).Substring("hours since".Length).TrimStart()
                            If IsNothing(tempdatestring) Then
                                tempdatestring = prevatttext(varattnum).Replace("hours since", "")
                            End If
                            Dim splittext1() As String = tempdatestring.Split(" "c)
                            Dim datestringSplit() As String = splittext1(0).Split("-"c)
                            StartDateTime.Year = CInt(datestringSplit(0))
                            StartDateTime.Month = CInt(datestringSplit(1))
                            StartDateTime.Day = CInt(datestringSplit(2))
                            Dim timeSplit() As String = If(splittext1.Length > 1, splittext1(1), "0:0:0").Split(":"c)
                            StartDateTime.Hour = CInt(timeSplit(0))
                            StartDateTime.Minute = CInt(timeSplit(1))
                            StartDateTime.Second = CDbl(timeSplit(2))
                        ElseIf prevatttext(varattnum).ToLower.StartsWith("months since") Then
                            ' Month units carry no time of day. Hour, minute and second keep
                            ' whatever an earlier attribute or file left in StartDateTime.
                            DataTimeUnit = TimeUnitType.Month
                            Dim tempdatestring As String = prevatttext(varattnum).Substring("months since".Length).TrimStart()
                            If IsNothing(tempdatestring) Then
                                tempdatestring = prevatttext(varattnum).Replace("months since", "")
                            End If
                            Dim splittext1() As String = tempdatestring.Split(" "c)
                            Dim datestringSplit() As String = splittext1(0).Split("-"c)
                            StartDateTime.Year = CInt(datestringSplit(0))
                            StartDateTime.Month = CInt(datestringSplit(1))
                            StartDateTime.Day = CInt(datestringSplit(2))
                        End If
                    End If
                Next varattnum
            Next
            Catch
                NetCDF.nc_close(ncid_test)
                Throw
            End Try
            ' Normal-path close, reached only after every variable and attribute has been
            ' processed without an exception.
            retval = NetCDF.nc_close(ncid_test)

            If retval <> 0 Then
                GoTo ErrOut
            End If

            ' The returned log has a CR LF after each line, ready for a multi-line text box.
            Return ErrString
        End If
' Reached when nc_open or a checked call fails; the close is attempted in either case.
ErrOut:
        MsgBox("error:" + NetCDF.nc_strerror(retval))
        NetCDF.nc_close(ncid_test)
        Return Nothing
    End Function

    ''' <summary>
    ''' Appends one line ending in CR LF. mainstring starts as Nothing, which VB string
    ''' concatenation treats as empty.
    ''' </summary>
    Private Sub LogText(ByRef mainstring As String, ByVal appendedstring As String)
        mainstring &= appendedstring & Chr(13) & Chr(10)
    End Sub
    ''' <summary>
    ''' Reads one attribute by index and returns its name and, for text attributes, its text, then
    ''' appends a log line and, for numeric types, one line per value. xtype is passed back as the
    ''' attribute's type, which overwrites the caller's variable. Errors are shown in a message box
    ''' and the caller carries on.
    ''' </summary>
    Private Sub ReadAttReturn(ByVal ncid_test As Integer, ByVal varid As Integer, _
      ByRef mainstring As String, _
      ByVal attnum As Integer, _
      ByRef attnamestr As String, _
      ByRef atttextstr As String, _
      ByRef xtype As NetCDF.nc_type)
        ' Process an attribute.

        Dim attstring As Byte()
        Dim attdoub() As Double
        Dim attfloat() As Single
        Dim attint() As Integer
        Dim attlen As Integer
        Dim retval As Integer
        Dim varsb As New StringBuilder(128)
        Dim attshort() As Short
        Dim TextBuffer As System.Text.StringBuilder

        ' Get the attribute name.
        retval = NetCDF.nc_inq_attname(ncid_test, varid, attnum, varsb)
        attnamestr = varsb.ToString

        ' If the name lookup fails, the empty branch skips to ErrOut.
        If retval <> 0 Then
        Else

            ' Get the attribute data.
            retval = NetCDF.nc_inq_att(ncid_test, varid, varsb.ToString, xtype, attlen)

            If retval <> 0 Then
                GoTo ErrOut
            End If

            ' The netCDF library supports six basic data types.  See NetCDF_Types.f95
            ' for more info.
            Select Case xtype
                Case NetCDF.nc_type.NC_CHAR
                    ' The buffer is given the attribute length as its starting capacity.
                    TextBuffer = New StringBuilder(attlen)
                    retval = NetCDF.nc_get_att_text(ncid_test, varid, varsb.ToString, TextBuffer)
                    atttextstr = TextBuffer.ToString
                    If retval <> 0 Then
                        GoTo ErrOut
                    End If
                    LogText(mainstring, "     " & Str(varid) & ":" & Str(attnum) & " " & varsb.ToString & "(" & Str(attlen) & "): " & atttextstr)
                Case NetCDF.nc_type.NC_BYTE
                    ' An attlen of 0 makes an empty array, so only the header line is logged.
                    ReDim attstring(attlen - 1)
                    ' Byte attributes are fetched as unsigned chars, so their values are logged in
                    ' the range 0 to 255.
                    retval = NetCDF.nc_get_att_uchar(ncid_test, varid, varsb.ToString, attstring)
                    If retval <> 0 Then
                        GoTo ErrOut
                    End If
                    LogText(mainstring, "     " & Str(varid) & ":" & Str(attnum) & " " & varsb.ToString & "(" & Str(attlen) & "): ")
                    For textindex As Integer = 0 To attlen - 1
                        LogText(mainstring, "      " & Str(textindex) & ": " & Str(attstring(textindex)))
                    Next textindex
                Case NetCDF.nc_type.NC_INT
                    ReDim attint(attlen - 1)
                    retval = NetCDF.nc_get_att_int(ncid_test, varid, varsb.ToString, attint)
                    If retval <> 0 Then
                        GoTo ErrOut
                    End If
                    LogText(mainstring, "     " & Str(varid) & ":" & Str(attnum) & " " & varsb.ToString & "(" & Str(attlen) & "): ")
                    For textindex As Integer = 0 To attlen - 1
                        LogText(mainstring, "      " & Str(textindex) & ": " & Str(attint(textindex)))
                    Next textindex
                Case NetCDF.nc_type.NC_DOUBLE
                    ReDim attdoub(attlen - 1)
                    retval = NetCDF.nc_get_att_double(ncid_test, varid, varsb.ToString, attdoub)
                    If retval <> 0 Then
                        GoTo ErrOut
                    End If
                    LogText(mainstring, "     " & Str(varid) & ":" & Str(attnum) & " " & varsb.ToString & "(" & Str(attlen) & "): ")
                    For textindex As Integer = 0 To attlen - 1
                        LogText(mainstring, "      " & Str(textindex) & ": " & Str(attdoub(textindex)))
                    Next textindex
                Case NetCDF.nc_type.NC_FLOAT
                    ReDim attfloat(attlen - 1)
                    retval = NetCDF.nc_get_att_float(ncid_test, varid, varsb.ToString, attfloat)
                    If retval <> 0 Then
                        GoTo ErrOut
                    End If
                    LogText(mainstring, "     " & Str(varid) & ":" & Str(attnum) & " " & varsb.ToString & "(" & Str(attlen) & "): ")
                    For textindex As Integer = 0 To attlen - 1
                        LogText(mainstring, "      " & Str(textindex) & ": " & Str(attfloat(textindex)))
                    Next textindex
                Case NetCDF.nc_type.NC_SHORT
                    ReDim attshort(attlen - 1)
                    retval = NetCDF.nc_get_att_short(ncid_test, varid, varsb.ToString, attshort)
                    If retval <> 0 Then
                        GoTo ErrOut
                    End If
                    LogText(mainstring, "     " & Str(varid) & ":" & Str(attnum) & " " & varsb.ToString & "(" & Str(attlen) & "): ")
                    For textindex As Integer = 0 To attlen - 1
                        LogText(mainstring, "      " & Str(textindex) & ": " & Str(attshort(textindex)))
                    Next textindex
            End Select

            ' Exit Sub keeps the success path out of the error message below.
            Exit Sub
        End If
ErrOut:
        MsgBox("error:" + NetCDF.nc_strerror(retval))
    End Sub

    ''' <summary>
    ''' Works like ReadAttReturn, but for numeric attributes it returns the values as Single in
    ''' numericattrib, one element per value, and does not log them. Text attributes are returned
    ''' with their last character removed and logged, and numericattrib is not touched for them.
    ''' ReadHeader uses it for range and pointwidth attributes.
    ''' </summary>
    Private Sub GetNumericAttributes(ByVal ncid_test As Integer, ByVal varid As Integer, _
     ByRef mainstring As String, ByRef numericattrib() As Single, ByVal attnum As Integer, _
      ByRef attnamestr As String, _
      ByRef atttextstr As String, _
      ByRef xtype As NetCDF.nc_type)
        ' Process an attribute and return its numeric values.

        Dim attstring As Byte()
        Dim attdoub() As Double
        Dim attfloat() As Single
        Dim attint() As Integer
        Dim attlen As Integer
        Dim retval As Integer
        Dim varsb As New StringBuilder(128)
        Dim attshort() As Short
        Dim TextBuffer As System.Text.StringBuilder

        ' Get the attribute name.
        retval = NetCDF.nc_inq_attname(ncid_test, varid, attnum, varsb)
        attnamestr = varsb.ToString

        If retval <> 0 Then
        Else

            ' Get the attribute data.
            retval = NetCDF.nc_inq_att(ncid_test, varid, varsb.ToString, xtype, attlen)

            If retval <> 0 Then
                GoTo ErrOut
            End If

            ' The netCDF library supports six basic data types.  See NetCDF_Types.f95
            ' for more info.
            Select Case xtype
                Case NetCDF.nc_type.NC_CHAR
                    TextBuffer = New StringBuilder(attlen)
                    retval = NetCDF.nc_get_att_text(ncid_test, varid, varsb.ToString, TextBuffer)
                    atttextstr = TextBuffer.ToString
                    ' Drops the final character of the returned text, so an 8-character text comes
                    ' back with 7.
                    atttextstr = Strings.Left(atttextstr, Len(atttextstr) - 1)
                    If retval <> 0 Then
                        GoTo ErrOut
                    End If
                    LogText(mainstring, "     " & Str(varid) & ":" & Str(attnum) & " " & varsb.ToString & "(" & Str(attlen) & "): " & atttextstr)
                Case NetCDF.nc_type.NC_BYTE
                    ReDim attstring(attlen - 1)
                    retval = NetCDF.nc_get_att_uchar(ncid_test, varid, varsb.ToString, attstring)
                    If retval <> 0 Then
                        GoTo ErrOut
                    End If
                    ' The source array's upper bound sizes the result, so numericattrib has
                    ' exactly attlen elements. An attlen of 2 gives indices 0 and 1, which
                    ' ReadHeader reads as a range.
                    ReDim numericattrib(CInt(attstring.GetUpperBound(0)))
                    For textindex As Integer = 0 To CInt(numericattrib.GetUpperBound(0))
                        numericattrib(textindex) = CSng(attstring(textindex))

                    Next textindex
                Case NetCDF.nc_type.NC_INT
                    ReDim attint(attlen - 1)
                    retval = NetCDF.nc_get_att_int(ncid_test, varid, varsb.ToString, attint)
                    If retval <> 0 Then
                        GoTo ErrOut
                    End If
                    ReDim numericattrib(CInt(attint.GetUpperBound(0)))
                    For textindex As Integer = 0 To CInt(numericattrib.GetUpperBound(0))
                        numericattrib(textindex) = CSng(attint(textindex))

                    Next textindex
                Case NetCDF.nc_type.NC_DOUBLE
                    ReDim attdoub(attlen - 1)
                    retval = NetCDF.nc_get_att_double(ncid_test, varid, varsb.ToString, attdoub)
                    If retval <> 0 Then
                        GoTo ErrOut
                    End If
                    ReDim numericattrib(CInt(attdoub.GetUpperBound(0)))
                    For textindex As Integer = 0 To CInt(numericattrib.GetUpperBound(0))
                        ' Doubles are narrowed to Single here, so a range keeps about seven
                        ' significant digits. ReadHeader widens the values back with CDbl.
                        numericattrib(textindex) = CSng(attdoub(textindex))

                    Next textindex
                Case NetCDF.nc_type.NC_FLOAT
                    ReDim attfloat(attlen - 1)
                    retval = NetCDF.nc_get_att_float(ncid_test, varid, varsb.ToString, attfloat)
                    If retval <> 0 Then
                        GoTo ErrOut
                    End If
                    ReDim numericattrib(CInt(attfloat.GetUpperBound(0)))
                    For textindex As Integer = 0 To CInt(numericattrib.GetUpperBound(0))
                        numericattrib(textindex) = CSng(attfloat(textindex))

                    Next textindex
                Case NetCDF.nc_type.NC_SHORT
                    ReDim attshort(attlen - 1)
                    retval = NetCDF.nc_get_att_short(ncid_test, varid, varsb.ToString, attshort)
                    If retval <> 0 Then
                        GoTo ErrOut
                    End If
                    ReDim numericattrib(CInt(attshort.GetUpperBound(0)))
                    For textindex As Integer = 0 To CInt(numericattrib.GetUpperBound(0))
                        numericattrib(textindex) = CSng(attshort(textindex))

                    Next textindex
            End Select

            ' Exit Sub keeps the success path out of the error message below.
            Exit Sub
        End If
ErrOut:
        MsgBox("error:" + NetCDF.nc_strerror(retval))
    End Sub

    ''' <summary>
    ''' Rebuilds the variable and date lists for SelectedNetCDFfile. ReadHeader runs first for its
    ''' side effects, then the variable list is filled and a data variable is selected and copied to
    ''' txtPrefix. The time variable is then read, and each value becomes a date in ssthourdates or
    ''' sstdates, shown in lstDates, according to the file's unit and the output unit chosen in
    ''' cmbTimeType.
    ''' </summary>
    Private Sub btnUpdateTimeList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdateTimeList.Click
        Dim retval As Integer
        lstVars.Items.Clear()
        lstDates.Items.Clear()

        If System.IO.File.Exists(SelectedNetCDFfile) Then
            ' The returned log is not used; the call is made for the settings it stores, which the
            ' lines below need.
            Dim theheader As String = ReadHeader(SelectedNetCDFfile)
            ' varnames is Nothing if the file could not be read, which GetVariableNames has
            ' already reported.
            Dim varnames() As String = GetVariableNames(SelectedNetCDFfile)
            If IsNothing(varnames) Then Exit Sub
            For varindex As Integer = 0 To varnames.GetUpperBound(0)
                lstVars.Items.Add(varnames(varindex))
            Next varindex
            ' Each match overwrites the selection and the prefix, so the last variable that is not
            ' a coordinate, time or time_bnds ends up chosen.
            For varindex As Integer = 0 To varnames.GetUpperBound(0)
                If lstVars.Items(varindex) <> TimeName And lstVars.Items(varindex) <> "time_bnds" And lstVars.Items(varindex) <> ImgHdr.latitude_name And lstVars.Items(varindex) <> ImgHdr.longitude_name Then
                    lstVars.SelectedItem = lstVars.Items(varindex)
                    txtPrefix.Text = CStr(lstVars.Items(varindex)) 'update the prefix to include the variable name
                End If
            Next varindex

            Dim ncid_test As Integer
            retval = NetCDF.nc_open(SelectedNetCDFfile, NetCDF.NC_NOWRITE, ncid_test)

            If retval <> 0 Then
                GoTo ErrOut
            Else
                Dim ndims, nvars, ngatts, unlimdimid As Integer
                retval = NetCDF.nc_inq(ncid_test, ndims, nvars, ngatts, unlimdimid)
                If retval <> 0 Then
                    GoTo ErrOut
                End If


                'Inquire about and read the time variable
                Dim timeid As Integer
                ' TimeName comes from the ReadHeader call above.
                retval = NetCDF.nc_inq_varid(ncid_test, TimeName, timeid)
                Dim timevar() As Double = Nothing
                ReadVar(ncid_test, timeid, timevar)

                ' The file is closed before the unit check, so the early exit leaves nothing open.
                retval = NetCDF.nc_close(ncid_test)

                If cmbTimeType.SelectedIndex = -1 Then
                    MsgBox("Please select output time units", MsgBoxStyle.Information)
                    cmbTimeType.DroppedDown = True
                    Exit Sub
                Else

                    ' For "days since" and "hours since" files, the chosen output unit picks how
                    ' values become dates.
                    If DataTimeUnit = TimeUnitType.Day Or DataTimeUnit = TimeUnitType.Hour Then
                        Select Case cmbTimeType.Text
                            Case "Hour"
                                Dim hourstarttime As HourDate
                                hourstarttime.Hour = StartDateTime.Hour
                                hourstarttime.Day = StartDateTime.Day
                                hourstarttime.Month = StartDateTime.Month
                                hourstarttime.Year = StartDateTime.Year
                                ' One hour date per time value, indexed like the time dimension.
                                ReDim ssthourdates(timevar.GetUpperBound(0))

                                For i As Integer = 0 To timevar.GetUpperBound(0)
                                    ssthourdates(i) = AddTimeValueAsHours(hourstarttime, timevar(i))
                                    ' Listed as YYYY/MM/DD:HH, with each part passed through
                                    ' justify2digitstr.
                                    lstDates.Items.Add(DateFunctions.justify2digitstr(ssthourdates(i).Year) & "/" & DateFunctions.justify2digitstr(ssthourdates(i).Month) & "/" & DateFunctions.justify2digitstr(ssthourdates(i).Day) & ":" & DateFunctions.justify2digitstr(ssthourdates(i).Hour))
                                Next i
                                Exit Sub

                            Case "Day"
                                Dim daystarttime As ADate
                                daystarttime.Day = StartDateTime.Day
                                daystarttime.Month = StartDateTime.Month
                                daystarttime.Year = StartDateTime.Year

                                ReDim sstdates(timevar.GetUpperBound(0))
                                ' Day values are shifted 15 days forward, and hour values are
                                ' first turned into days. Example: 48 hours becomes 48 / 24 + 15 =
                                ' 17, and AddDays receives CInt(17 - 1) = 16.
                                If DataTimeUnit = TimeUnitType.Day Then
                                    For j As Integer = 0 To timevar.GetUpperBound(0)
                                        timevar(j) = timevar(j) + 15
                                    Next j
                                ElseIf DataTimeUnit = TimeUnitType.Hour Then
                                    For j As Integer = 0 To timevar.GetUpperBound(0)
                                        timevar(j) = (timevar(j) / 24) + 15
                                    Next j
                                End If
                                For i As Integer = 0 To timevar.GetUpperBound(0)
                                    ' CInt rounds to the nearest whole number with ties going to
                                    ' even; 14.5 becomes 14.
                                    sstdates(i) = DateFunctions.AddDays(daystarttime, CInt(timevar(i) - 1))
                                    ' Day output lists only month and year.
                                    lstDates.Items.Add(DateFunctions.justify2digitstr(sstdates(i).Month) & "/" & sstdates(i).Year)
                                Next i
                                Exit Sub
                            ' Uses the same offset and rounding as the Day case; only the list
                            ' entries are named differently.
                            Case "Month"
                                Dim Monthstarttime As ADate
                                Monthstarttime.Day = StartDateTime.Day
                                Monthstarttime.Month = StartDateTime.Month
                                Monthstarttime.Year = StartDateTime.Year

                                ReDim sstdates(timevar.GetUpperBound(0))
                                If DataTimeUnit = TimeUnitType.Day Then
                                    For j As Integer = 0 To timevar.GetUpperBound(0)
                                        timevar(j) = timevar(j) + 15
                                    Next j
                                ElseIf DataTimeUnit = TimeUnitType.Hour Then
                                    For j As Integer = 0 To timevar.GetUpperBound(0)
                                        timevar(j) = (timevar(j) / 24) + 15
                                    Next j
                                End If

                                For i As Integer = 0 To timevar.GetUpperBound(0)
                                    sstdates(i) = DateFunctions.AddDays(Monthstarttime, CInt(timevar(i) - 1))
                                    lstDates.Items.Add(DateFunctions.justify2digitstr(sstdates(i).Month) & "/" & sstdates(i).Year)
                                Next i
                                Exit Sub
                        End Select


                    ElseIf DataTimeUnit = TimeUnitType.Month Then
                        ' Month-based files need no output unit choice. Each value is floored and
                        ' passed to AddMonths from the start month and year, and the day is fixed
                        ' at 15. Example: 13.7 passes 13.
                        Dim Monthstarttime As MonthDate
                        Monthstarttime.Month = StartDateTime.Month
                        Monthstarttime.Year = StartDateTime.Year
                        ReDim sstdates(timevar.GetUpperBound(0))
                        Dim MonthBasedDates(timevar.GetUpperBound(0)) As MonthDate
                        For i As Integer = 0 To timevar.GetUpperBound(0)
                            MonthBasedDates(i) = DateFunctions.AddMonths(Monthstarttime, CInt(Math.Floor(timevar(i))))
                            sstdates(i).Day = 15
                            sstdates(i).Month = MonthBasedDates(i).Month
                            sstdates(i).Year = MonthBasedDates(i).Year
                            lstDates.Items.Add(DateFunctions.justify2digitstr(sstdates(i).Month) & "/" & sstdates(i).Year)
                        Next i
                        Exit Sub
                    End If

                End If
            End If
        End If
' Every path above that does not end in Exit Sub reaches this message, including the one taken
' when SelectedNetCDFfile does not exist.
ErrOut:
        MsgBox("error:" + NetCDF.nc_strerror(retval))
    End Sub

    ''' <summary>
    ''' Performs the same date computation as the time-list handler, for the given file and without
    ''' touching any list, so that ProcessManyFiles can fill sstdates or ssthourdates for each file
    ''' in turn. It re-runs ReadHeader, so the shared settings follow this file. The parameter hides
    ''' the field of the same name, which is left unchanged. If cmbTimeType is unset, it prompts and
    ''' leaves the date arrays as they were.
    ''' </summary>
    Private Sub UpdateInternalTimeSet(ByVal SelectedNetCDFfile As String)
        Dim retval As Integer

        If System.IO.File.Exists(SelectedNetCDFfile) Then
            ' Called for its side effects on TimeName, DataTimeUnit and StartDateTime, which the
            ' steps below read.
            Dim theheader As String = ReadHeader(SelectedNetCDFfile)

            Dim ncid_test As Integer
            retval = NetCDF.nc_open(SelectedNetCDFfile, NetCDF.NC_NOWRITE, ncid_test)

            If retval <> 0 Then
                GoTo ErrOut
            Else
                Dim ndims, nvars, ngatts, unlimdimid As Integer
                retval = NetCDF.nc_inq(ncid_test, ndims, nvars, ngatts, unlimdimid)
                If retval <> 0 Then
                    GoTo ErrOut
                End If


                'Inquire about and read the time variable
                Dim timeid As Integer
                ' The time variable is found by the dimension name that ReadHeader stored.
                retval = NetCDF.nc_inq_varid(ncid_test, TimeName, timeid)
                Dim timevar() As Double = Nothing
                ReadVar(ncid_test, timeid, timevar)

                retval = NetCDF.nc_close(ncid_test)

                If cmbTimeType.SelectedIndex = -1 Then
                    MsgBox("Please select output time units", MsgBoxStyle.Information)
                    cmbTimeType.DroppedDown = True
                    Exit Sub
                Else

                    ' Same branching as the time list: day and hour files depend on the output
                    ' unit, while month files ignore it.
                    If DataTimeUnit = TimeUnitType.Day Or DataTimeUnit = TimeUnitType.Hour Then
                        Select Case cmbTimeType.Text
                            Case "Hour"
                                Dim hourstarttime As HourDate
                                hourstarttime.Hour = StartDateTime.Hour
                                hourstarttime.Day = StartDateTime.Day
                                hourstarttime.Month = StartDateTime.Month
                                hourstarttime.Year = StartDateTime.Year
                                ReDim ssthourdates(timevar.GetUpperBound(0))

                                For i As Integer = 0 To timevar.GetUpperBound(0)
                                    ssthourdates(i) = AddTimeValueAsHours(hourstarttime, timevar(i))
                                Next i
                                Exit Sub

                            Case "Day"
                                Dim daystarttime As ADate
                                daystarttime.Day = StartDateTime.Day
                                daystarttime.Month = StartDateTime.Month
                                daystarttime.Year = StartDateTime.Year

                                ReDim sstdates(timevar.GetUpperBound(0))
                                ' Example: a day value of 30 becomes 45, and AddDays receives 44
                                ' days from the start date.
                                If DataTimeUnit = TimeUnitType.Day Then
                                    For j As Integer = 0 To timevar.GetUpperBound(0)
                                        timevar(j) = timevar(j) + 15
                                    Next j
                                ElseIf DataTimeUnit = TimeUnitType.Hour Then
                                    For j As Integer = 0 To timevar.GetUpperBound(0)
                                        timevar(j) = (timevar(j) / 24) + 15
                                    Next j
                                End If
                                For i As Integer = 0 To timevar.GetUpperBound(0)
                                    sstdates(i) = DateFunctions.AddDays(daystarttime, CInt(timevar(i) - 1))

                                Next i
                                Exit Sub
                            Case "Month"
                                Dim Monthstarttime As ADate
                                Monthstarttime.Day = StartDateTime.Day
                                Monthstarttime.Month = StartDateTime.Month
                                Monthstarttime.Year = StartDateTime.Year

                                ReDim sstdates(timevar.GetUpperBound(0))
                                If DataTimeUnit = TimeUnitType.Day Then
                                    For j As Integer = 0 To timevar.GetUpperBound(0)
                                        timevar(j) = timevar(j) + 15
                                    Next j
                                ElseIf DataTimeUnit = TimeUnitType.Hour Then
                                    For j As Integer = 0 To timevar.GetUpperBound(0)
                                        timevar(j) = (timevar(j) / 24) + 15
                                    Next j
                                End If

                                For i As Integer = 0 To timevar.GetUpperBound(0)
                                    sstdates(i) = DateFunctions.AddDays(Monthstarttime, CInt(timevar(i) - 1))

                                Next i
                                Exit Sub
                        End Select


                    ElseIf DataTimeUnit = TimeUnitType.Month Then
                        ' Example: "months since 1950-01-01" with a value of 2.9 passes 2 to
                        ' AddMonths, and the resulting date gets day 15.
                        Dim Monthstarttime As MonthDate
                        Monthstarttime.Month = StartDateTime.Month
                        Monthstarttime.Year = StartDateTime.Year
                        ReDim sstdates(timevar.GetUpperBound(0))
                        Dim MonthBasedDates(timevar.GetUpperBound(0)) As MonthDate
                        For i As Integer = 0 To timevar.GetUpperBound(0)
                            MonthBasedDates(i) = DateFunctions.AddMonths(Monthstarttime, CInt(Math.Floor(timevar(i))))
                            sstdates(i).Day = 15
                            sstdates(i).Month = MonthBasedDates(i).Month
                            sstdates(i).Year = MonthBasedDates(i).Year

                        Next i
                        Exit Sub
                    End If

                End If
            End If
        End If
ErrOut:
        MsgBox("error:" + NetCDF.nc_strerror(retval))
    End Sub

    ''' <summary>
    ''' Reads a whole variable as doubles into thevar, sized to the product of its dimension
    ''' lengths. Example: a time variable over one dimension of length 120 gives 120 values, and a 3
    ''' by 4 grid gives 12. nc_get_var_double converts from the stored type. On failure the error is
    ''' shown and thevar stays allocated.
    ''' </summary>
    Private Sub ReadVar(ByVal ncid_test As Integer, ByVal varid As Integer, ByRef thevar() As Double)

        Dim totallength As Integer
        Dim thelength As Integer
        Dim retval As Integer
        ' Determine the size of the input variable.
        Dim theVarDims() As Integer

        Dim ndims As Integer
        Dim dimidcount As Integer
        Dim dimloop As Integer
        retval = NetCDF.nc_inq_varndims(ncid_test, varid, ndims)
        ReDim theVarDims(CInt(ndims - 1))

        retval = NetCDF.nc_inq_vardimid(ncid_test, varid, theVarDims, dimidcount)

        totallength = 0
        For dimloop = 0 To ndims - 1
            retval = NetCDF.nc_inq_dimlen(ncid_test, theVarDims(dimloop), thelength)
            ' The first dimension seeds the product. A variable with no dimensions leaves
            ' totallength at 0, so thevar becomes an empty array.
            If dimloop = 0 Then
                totallength = thelength
            Else
                totallength *= thelength
            End If
        Next dimloop

        ReDim thevar(totallength - 1)
        retval = NetCDF.nc_get_var_double(ncid_test, varid, thevar)
        If retval <> 0 Then
            GoTo ErrOut
        End If
        Exit Sub

ErrOut:
        MsgBox("error:" + NetCDF.nc_strerror(retval))
    End Sub

    ''' <summary>
    ''' The hour date of time value t from hourstarttime: a "days since" file's whole days are added
    ''' as days, the rest of t as hours. CInt rounds fractional hours to the nearest whole hour.
    ''' </summary>
    Private Function AddTimeValueAsHours(ByVal hourstarttime As HourDate, ByVal t As Double) As HourDate
        If DataTimeUnit = TimeUnitType.Day Then
            ' Example: t = 2.25 days moves the date 2 days forward and leaves 0.25 * 24 = 6 hours
            ' to add. Files in hours skip this block and add t directly as hours.
            Dim hourday As ADate = DateFunctions.AddDays(DateFunctions.MakeDayDate(hourstarttime.Day, hourstarttime.Month, hourstarttime.Year), CInt(Math.Floor(t)))
            hourstarttime.Day = hourday.Day
            hourstarttime.Month = hourday.Month
            hourstarttime.Year = hourday.Year
            t = (t - Math.Floor(t)) * 24
        End If
        Return DateFunctions.AddHours(hourstarttime, CInt(t))
    End Function

    ''' <summary>
    ''' SelectedNetCDFfile and the file to convert follow the text only while it names an existing
    ''' file. A partial path leaves the last valid one.
    ''' </summary>
    Private Sub txtNetCDF_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtNetCDF.TextChanged
        If System.IO.File.Exists(txtNetCDF.Text) Then
            SelectedNetCDFfile = txtNetCDF.Text
            NetCDFfilesForConversion = New String() {txtNetCDF.Text}
        End If
    End Sub

    ''' <summary>
    ''' Exports every time step of each chosen variable, for each browsed file, as one BIL per step.
    ''' Does nothing if no file was browsed or typed.
    ''' </summary>
    Private Sub ProcessManyFiles()
        ' Holds the last library result; the ErrOut message reports it.
        Dim retval As Integer
        If IsNothing(NetCDFfilesForConversion) = False Then
            For Each netcdffile As String In NetCDFfilesForConversion
                ' Fills the date arrays for this file and re-runs ReadHeader before any slice is
                ' written, because output names are taken from those arrays by time index.
                UpdateInternalTimeSet(netcdffile)

                'get normal variables, get missing 
                missingvalue = txtMissing.Text

                Dim timeunit As String = cmbTimeType.Text
                ' Checked for each file. If nothing is selected the whole run stops, and files
                ' already written for earlier inputs stay.
                If lstVars.SelectedIndex = -1 Then
                    MsgBox("Please select a variable to export")
                    Exit Sub
                End If
                For Each var As String In lstVars.SelectedItems
                    SelectedVariable = var
                    ' Month outputs are always named with this fixed pattern.
                    Dim fnameformat As String = "YYYYMM"
                    If System.IO.File.Exists(netcdffile) Then
                        ' Called again for each variable; it resets ImgHdr, nbits and TimeName
                        ' from this file before the slices are read.
                        Dim theheader As String = ReadHeader(netcdffile)

                        Dim ncid_test As Integer
                        retval = NetCDF.nc_open(netcdffile, NetCDF.NC_NOWRITE, ncid_test)

                        If retval <> 0 Then
                            GoTo ErrOut
                        Else

                            'Inquire about and read the time variable
                            Dim timeid As Integer
                            retval = NetCDF.nc_inq_varid(ncid_test, TimeName, timeid)
                            Dim timevar() As Double = Nothing
                            ReadVar(ncid_test, timeid, timevar)

                            ' This check follows ReadVar, so it tests the nc_inq_varid result for
                            ' the time variable.
                            If retval <> 0 Then
                                GoTo ErrOut
                            End If
                            Dim ndims, nvars, ngatts, unlimdimid As Integer
                            retval = NetCDF.nc_inq(ncid_test, ndims, nvars, ngatts, unlimdimid)
                            If retval <> 0 Then
                                GoTo ErrOut
                            End If

                            'inquire about the id of the variable to export
                            retval = NetCDF.nc_inq_varid(ncid_test, SelectedVariable, timeid)
                            Dim latDimId As Integer = 0

                            Dim longDimId As Integer
                            Dim nrows As Integer = 0
                            ' The read size comes from the dimensions named in ImgHdr. The BIL
                            ' header uses ImgHdr's own counts, which ReadHeader took from the same
                            ' dimensions.
                            retval = NetCDF.nc_inq_dimid(ncid_test, ImgHdr.latitude_name, latDimId)
                            retval = NetCDF.nc_inq_dimlen(ncid_test, latDimId, nrows)
                            Dim ncols As Integer = 0
                            retval = NetCDF.nc_inq_dimid(ncid_test, ImgHdr.longitude_name, longDimId)
                            retval = NetCDF.nc_inq_dimlen(ncid_test, longDimId, ncols)
                            Dim ArrDims() As Integer
                            Dim Arrcount() As Integer
                            Dim hasZdimension As Boolean = chkHasZdimension.Checked
                            ' Start and count describe a hyperslab: one time step, one level at
                            ' index 0 when the z option is on, and the full latitude by longitude
                            ' plane. Example: 89 rows by 180 columns reads 16020 values per step.
                            If hasZdimension = True Then
                                ReDim ArrDims(3)
                                ArrDims(0) = 0 'first dimension is time and only has one time
                                ArrDims(1) = 0
                                ArrDims(2) = 0
                                ArrDims(3) = 0
                                ReDim Arrcount(3)
                                Arrcount(0) = 1 'first dimension is time and only has one time
                                Arrcount(1) = 1
                                Arrcount(2) = nrows
                                Arrcount(3) = ncols
                            Else

                                ReDim ArrDims(2)
                                ArrDims(0) = 0 'first dimension is time and only has one time

                                ArrDims(1) = 0
                                ArrDims(2) = 0

                                ReDim Arrcount(2)
                                Arrcount(0) = 1 'first dimension is time and only has one time

                                Arrcount(1) = nrows
                                Arrcount(2) = ncols
                            End If
                            Dim bilout As gisfunctions.gisTypes.BilHeader
                            ' "I" marks Intel (little-endian) byte order in the BIL header. There
                            ' is one band, and the geometry is copied from ImgHdr.
                            bilout.byteorder = "I"
                            bilout.layout = "BIL"
                            bilout.nbands = 1
                            bilout.nbits = ImgHdr.nbits
                            bilout.ulxmap = ImgHdr.ulxmap
                            bilout.ulymap = ImgHdr.ulymap
                            bilout.ncols = ImgHdr.ncols
                            bilout.nrows = ImgHdr.nrows
                            bilout.xdim = ImgHdr.xdim
                            bilout.ydim = ImgHdr.ydim

                            Dim pathstring As String = txtOutputFolder.Text
                            ' Adds a trailing separator so that appending the variable name places
                            ' the file inside the chosen folder.
                            If pathstring.EndsWith("\") = False Then
                                pathstring &= "\"
                            End If
                            Dim NameBodystr As String = SelectedVariable
                            Dim Nameextstr As String = ".bil"
                            ' Each branch matches one nbits code and reads with a buffer of the
                            ' matching type, sized to one plane.
                            If ImgHdr.nbits = 8 Then

                                Dim tempBytes(nrows * ncols - 1) As Byte
                                Dim tempBytesOut(nrows * ncols - 1) As Byte

                                ' An empty missing text defaults to 255, the same value tested
                                ' below, so fill cells then stay unchanged. Text outside 0 to 255
                                ' makes the CByte conversion throw.
                                If missingvalue = "" Then missingvalue = CStr(255)
                                For dimsforData As Integer = 0 To timevar.GetUpperBound(0)
                                    ArrDims(0) = dimsforData 'first dimension is time and only has one time
                                    ' A stride of Nothing reads contiguous values. Only the time
                                    ' index in ArrDims(0) changes between steps.
                                    retval = NetCDF.nc_get_vars_schar(ncid_test, timeid, ArrDims, Arrcount, _
                                                                 Nothing, tempBytes)
                                    'convert any missing numbers to the missing value as needed
                                    For rowcol As Integer = 0 To tempBytes.GetUpperBound(0)

                                        ' Values are copied to a separate buffer, so every cell
                                        ' equal to 255 is replaced and every other cell passes
                                        ' through.
                                        tempBytesOut(rowcol) = tempBytes(rowcol)
                                        If tempBytesOut(rowcol) = CByte(255) Then
                                            tempBytesOut(rowcol) = CByte(missingvalue)
                                        End If
                                    Next rowcol

                                    'export the band using a date from the actual date (or the sequence?)
                                    Select Case timeunit
                                        Case "Hour"
                                            Dim outHourDate As HourDate
                                            outHourDate.Hour = ssthourdates(dimsforData).Hour
                                            outHourDate.Day = ssthourdates(dimsforData).Day
                                            outHourDate.Month = ssthourdates(dimsforData).Month
                                            outHourDate.Year = ssthourdates(dimsforData).Year

                                            ' The name is built from the folder, the variable
                                            ' name, the hour date in YYYYMMDDHH form and .bil,
                                            ' using ssthourdates as filled by
                                            ' UpdateInternalTimeSet.
                                            Dim Filename As String = DateFunctions.MakeHourDateFileName("YYYYMMDDHH", outHourDate, pathstring & NameBodystr, Nameextstr)

                                            gisfunctions.MapIO.writeArrayToBilFile(Filename, tempBytesOut, bilout)

                                        Case "Month"
                                            Dim outMonthDate As MonthDate
                                            outMonthDate.Month = sstdates(dimsforData).Month
                                            outMonthDate.Year = sstdates(dimsforData).Year

                                            ' The name is built from the month date in sstdates,
                                            ' so two time steps in the same month produce the same
                                            ' file name.
                                            Dim Filename As String = DateFunctions.MakeMonthDateFileName(fnameformat, outMonthDate, pathstring & NameBodystr, Nameextstr)
                                            gisfunctions.MapIO.writeArrayToBilFile(Filename, tempBytesOut, bilout)

                                    End Select


                                Next dimsforData
                            ElseIf ImgHdr.nbits = 16 Then
                                Dim oneDimBytes(nrows * ncols - 1) As Short
                                Dim oneDimBytesOut(nrows * ncols - 1) As Short
                                ' 32767 is the largest Short, the value treated as fill below.
                                ' Missing text outside the Short range makes CShort throw.
                                If missingvalue = "" Then missingvalue = CStr(32767)
                                For dimsforData As Integer = 0 To timevar.GetUpperBound(0)
                                    ArrDims(0) = dimsforData 'first dimension is time and only has one time
                                    ' Reads one time step of 16-bit integers into the buffer,
                                    ' through the same start and count as the other branches.
                                    retval = NetCDF.nc_get_vars_short(ncid_test, timeid, ArrDims, Arrcount, _
                                                                 Nothing, oneDimBytes)

                                    For rowcol As Integer = 0 To oneDimBytes.GetUpperBound(0)

                                        oneDimBytesOut(rowcol) = oneDimBytes(rowcol)
                                        If oneDimBytesOut(rowcol) = 32767 Then
                                            oneDimBytesOut(rowcol) = CShort(missingvalue)

                                        End If

                                    Next rowcol

                                    'export the band using a date from the actual date (or the sequence?)
                                    Select Case timeunit
                                        Case "Hour"
                                            Dim outHourDate As HourDate
                                            outHourDate.Hour = ssthourdates(dimsforData).Hour
                                            outHourDate.Day = ssthourdates(dimsforData).Day
                                            outHourDate.Month = ssthourdates(dimsforData).Month
                                            outHourDate.Year = ssthourdates(dimsforData).Year

                                            Dim Filename As String = DateFunctions.MakeHourDateFileName("YYYYMMDDHH", outHourDate, pathstring & NameBodystr, Nameextstr)

                                            gisfunctions.MapIO.writeArrayToBilFile(Filename, oneDimBytesOut, bilout)

                                        Case "Month"
                                            Dim outMonthDate As MonthDate
                                            outMonthDate.Month = sstdates(dimsforData).Month
                                            outMonthDate.Year = sstdates(dimsforData).Year

                                            Dim Filename As String = DateFunctions.MakeMonthDateFileName(fnameformat, outMonthDate, pathstring & NameBodystr, Nameextstr)
                                            gisfunctions.MapIO.writeArrayToBilFile(Filename, oneDimBytesOut, bilout)

                                    End Select

                                Next dimsforData
                            ElseIf ImgHdr.nbits = 32 Then
                                Dim oneDimBytes(nrows * ncols - 1) As Integer
                                Dim oneDimBytesOut(nrows * ncols - 1) As Integer
                                ' Int32.MaxValue is both the default missing text and the fill
                                ' value tested below.
                                If missingvalue = "" Then missingvalue = CStr(Int32.MaxValue)
                                For dimsforData As Integer = 0 To timevar.GetUpperBound(0)
                                    ArrDims(0) = dimsforData 'first dimension is time and only has one time
                                    ' Reads one time step of 32-bit integers.
                                    retval = NetCDF.nc_get_vars_int(ncid_test, timeid, ArrDims, Arrcount, _
                                                                 Nothing, oneDimBytes)

                                    For rowcol As Integer = 0 To oneDimBytes.GetUpperBound(0)

                                        oneDimBytesOut(rowcol) = oneDimBytes(rowcol)
                                        If oneDimBytesOut(rowcol) = Int32.MaxValue Then
                                            oneDimBytesOut(rowcol) = CInt(missingvalue)

                                        End If

                                    Next rowcol

                                    'export the band using a date from the actual date (or the sequence?)
                                    Select Case timeunit
                                        Case "Hour"
                                            Dim outHourDate As HourDate
                                            outHourDate.Hour = ssthourdates(dimsforData).Hour
                                            outHourDate.Day = ssthourdates(dimsforData).Day
                                            outHourDate.Month = ssthourdates(dimsforData).Month
                                            outHourDate.Year = ssthourdates(dimsforData).Year

                                            Dim Filename As String = DateFunctions.MakeHourDateFileName("YYYYMMDDHH", outHourDate, pathstring & NameBodystr, Nameextstr)

                                            gisfunctions.MapIO.writeArrayToBilFile(Filename, oneDimBytesOut, bilout)

                                        Case "Month"
                                            Dim outMonthDate As MonthDate
                                            outMonthDate.Month = sstdates(dimsforData).Month
                                            outMonthDate.Year = sstdates(dimsforData).Year

                                            Dim Filename As String = DateFunctions.MakeMonthDateFileName(fnameformat, outMonthDate, pathstring & NameBodystr, Nameextstr)
                                            gisfunctions.MapIO.writeArrayToBilFile(Filename, oneDimBytesOut, bilout)

                                    End Select

                                Next dimsforData
                            ElseIf ImgHdr.nbits = 33 Then

                                Dim oneDimBytes(nrows * ncols - 1) As Single 'single precision floats
                                Dim oneDimBytesOut(nrows * ncols - 1) As Single 'single precision floats
                                ' Single.MaxValue is both the default and the fill value tested
                                ' below; CStr and CSng round-trip it for the comparison.
                                If missingvalue = "" Then missingvalue = CStr(Single.MaxValue)
                                For dimsforData As Integer = 0 To timevar.GetUpperBound(0)
                                    ArrDims(0) = dimsforData 'first dimension is time and only has one time
                                    ' Reads one time step of single-precision floats.
                                    retval = NetCDF.nc_get_vars_float(ncid_test, timeid, ArrDims, Arrcount, _
                                                                 Nothing, oneDimBytes)

                                    For rowcol As Integer = 0 To oneDimBytes.GetUpperBound(0)

                                        oneDimBytesOut(rowcol) = oneDimBytes(rowcol)
                                        ' Only cells exactly equal to Single.MaxValue count as
                                        ' fill; other values pass through unchanged.
                                        If oneDimBytesOut(rowcol) = Single.MaxValue Then
                                            oneDimBytesOut(rowcol) = CSng(missingvalue)

                                        End If

                                    Next rowcol

                                    'export the band using a date from the actual date (or the sequence?)
                                    Select Case timeunit
                                        Case "Hour"
                                            Dim outHourDate As HourDate
                                            outHourDate.Hour = ssthourdates(dimsforData).Hour
                                            outHourDate.Day = ssthourdates(dimsforData).Day
                                            outHourDate.Month = ssthourdates(dimsforData).Month
                                            outHourDate.Year = ssthourdates(dimsforData).Year

                                            Dim Filename As String = DateFunctions.MakeHourDateFileName("YYYYMMDDHH", outHourDate, pathstring & NameBodystr, Nameextstr)

                                            gisfunctions.MapIO.writeArrayToBilFile(Filename, oneDimBytesOut, bilout)

                                        Case "Month"
                                            Dim outMonthDate As MonthDate
                                            outMonthDate.Month = sstdates(dimsforData).Month
                                            outMonthDate.Year = sstdates(dimsforData).Year

                                            Dim Filename As String = DateFunctions.MakeMonthDateFileName(fnameformat, outMonthDate, pathstring & NameBodystr, Nameextstr)
                                            gisfunctions.MapIO.writeArrayToBilFile(Filename, oneDimBytesOut, bilout)

                                    End Select

                                Next dimsforData
                            End If
                        End If
                        'NOW CLOSE THE NETCDF FILE
                        retval = NetCDF.nc_close(ncid_test)
                    End If
                Next var
            Next netcdffile
            ' Shown once, after every file and selected variable has been processed.
            MsgBox("NetCDF data successfully exported to bils!", MsgBoxStyle.Information, "NetCDF Conversion")
            Exit Sub
ErrOut:
            ' Reached by GoTo from a failed open or inquiry, which ends the run for all remaining
            ' files.
            MsgBox("error:" + NetCDF.nc_strerror(retval))
        End If

    End Sub
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' All export work, including prompts for a missing variable or time unit, happens in
        ' ProcessManyFiles.
        ProcessManyFiles()
    End Sub


    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Fills the date pattern list and selects entry 7 of the output format box. Entry 7 of the
    ''' pattern list is "YYYYMM", the same pattern ProcessManyFiles uses for month file names.
    ''' </summary>
    Private Sub frmNetCDFtoBil_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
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

        cmbOutDateFormat.SelectedIndex = 7
    End Sub
End Class
