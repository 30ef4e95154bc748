Imports System.Text

Public Class frmReadNetCDFheader
    Private SelectedNetCDFfile As String

    ''' <summary>
    ''' ReadHeader writes into these fields without clearing them first. Values from an earlier file
    ''' stay when the next file lacks the matching dimension or attribute.
    ''' </summary>
    Public ImgHdr As HeaderInfo

    Private DataTimeUnit As TimeUnitType
    Public StartDateTime As DateTime

    ''' <summary>
    ''' Only Day and Hour are assigned by this form.
    ''' </summary>
    Public Enum TimeUnitType
        Second = 1
        Minute = 2
        Hour = 3
        Day = 4
        Week = 5
        Dekad = 6
        Month = 7
        Year = 8
    End Enum

    Public Structure HeaderInfo
        Public longitude_name As String  'name of longitude variable
        Public latitude_name As String   'name of latitude variable
        Public nrows As Integer  'number of rows
        Public ncols As Integer  'number of columns
        Public xdim As Double    'longitude pixel size in map units
        Public ydim As Double    'latitude pixel size in map units
        Public ulxmap As Double   'upper left longitude in degrees/meters
        Public ulymap As Double   'upper left latitude in degrees/meters
        Public nbits As Integer  'number of bits per cell
    End Structure

    ''' <summary>
    ''' Inside this class the name DateTime refers to this structure, not System.DateTime, so code
    ''' here that needs the framework type must qualify it.
    ''' </summary>
    Public Structure DateTime
        Public Year As Integer
        Public Month As Integer
        Public Day As Integer
        Public Hour As Integer
        Public Minute As Integer
        Public Second As Double
    End Structure

    Private Sub btnBowseNetCDF_Click(sender As System.Object, e As System.EventArgs) Handles btnBowseNetCDF.Click

        OpenFileDialog1.CheckFileExists = True
        OpenFileDialog1.Title = "Please Select a netCDF file containing SST data"
        OpenFileDialog1.Filter = "netCDF (*.nc)|*.nc|All files (*.*)|*.*"
        OpenFileDialog1.Multiselect = False
        OpenFileDialog1.FileName = ""

        If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            Me.txtNetCDF.Text = OpenFileDialog1.FileName
            Me.SelectedNetCDFfile = Me.txtNetCDF.Text
        End If

    End Sub

    Private Sub btnViewHeader_Click(sender As System.Object, e As System.EventArgs) Handles btnViewHeader.Click

        ' The path comes from the text box, not SelectedNetCDFfile, so a typed path also works. A
        ' path that does not exist does nothing and shows no message.
        If IO.File.Exists(Me.txtNetCDF.Text) = True Then

            Dim result As String = ReadHeader(Me.txtNetCDF.Text)
            Dim netCDFheaderInfo As New frmNetCDFHeaderData
            netCDFheaderInfo.rctxtHeaderData.Text = result
            netCDFheaderInfo.ShowDialog()
        End If

    End Sub

    Private Function ReadHeader(netCDFfile As String) As String

        Dim l As Integer
        Dim ierr As Integer
        Dim ncid As Integer
        Dim ndims As Integer
        Dim nvars As Integer
        Dim ngatts As Integer
        Dim recdim As Integer
        Dim atttype As NetCDF.nc_type
        Dim xdimid As Integer
        Dim varndims As Integer
        Dim varatttype As NetCDF.nc_type
        Dim lonrange() As Single
        Dim latrange() As Single
        Dim header As String = Nothing

        Dim dims(1) As Integer
        Dim sb As New StringBuilder(128)
        Dim v As Integer
        Dim dimname As String = sb.ToString
        Dim day As Integer
        Dim a As Integer

        'Open the file for reading.  The NF_NOWRITE mode tells netCDF we want read-only access to the file.
        'Identify the netCDF file to read from.
        ierr = NetCDF.nc_open(netCDFfile, NetCDF.NC_NOWRITE, ncid)
        ' netCDF calls return NC_NOERR on success, and any other code goes to the message at
        ' handle_err.
        If ierr <> NetCDF.NC_NOERR Then
            GoTo handle_err
        End If

        '    NF90_INQUIRE returns overall information about the netCDF file, such as the number of dimensions,
        '  the number of variables, and the number of global attributes. You could get this same information
        '  using separate function calls, but NF90_INQUIRE gives you everything in a single call.
        ierr = NetCDF.nc_inq(ncid, ndims, nvars, ngatts, recdim)
        If ierr <> NetCDF.NC_NOERR Then
            GoTo handle_err
        End If
        ' recdim is the id of the unlimited dimension, and the netCDF C library gives -1 when
        ' there is none.
        LogText(header, "Read " & Str(ndims) & " dims, " & Str(nvars) & " vars, " & Str(ngatts) & " global atts, and an unlimited dimension of " & Str(recdim) & ".")

        LogText(header, "")
        LogText(header, "dimensions:")
        ' Loop through each dimension in the file,
        For v = 0 To ndims - 1

            '    NF90_INQ_DIM returns the name and length of a dimension, given its ID.
            ierr = NetCDF.nc_inq_dim(ncid, v, sb, l)
            dimname = sb.ToString
            If ierr <> NetCDF.NC_NOERR Then
                GoTo handle_err
            End If
            LogText(header, Str(v) & " " & dimname & " = " & Str(l) & " ;")

            ' Dimension names match without regard to case. If more than one name matches, the
            ' last dimension read wins.
            Select Case dimname.ToLower
                Case "lon", "long", "longitude"
                    ImgHdr.ncols = l
                    ImgHdr.longitude_name = dimname
                Case "lat", "lati", "latitude"
                    ImgHdr.nrows = l
                    ImgHdr.latitude_name = dimname
            End Select

        Next v

        LogText(header, "")

        ' With no global attributes the upper bound is -1, which gives empty arrays and skips the
        ' loop.
        Dim attname(ngatts - 1) As String
        Dim atttext(ngatts - 1) As String
        ' The loop below passes varid -1, which the netCDF C library treats as NC_GLOBAL, the id
        ' for attributes of the file itself.
        LogText(header, "global attributes")
        ' Loop through each global attribute.
        For a = 0 To ngatts - 1
            '    NF90_INQ_ATTNAME returns the name of an attribute, given its variable ID and attribute number.
            '    This function is useful when you want to learn the names belonging to a variable whose attributes you 
            '  did not define and therefore do not know.
            ReadAttReturn(ncid, -1, header, a, attname(a), atttext(a), atttype)
        Next a

        Dim varname As String = ""
        Dim attvars() As String = Nothing
        Dim varattname() As String = Nothing
        Dim xtype As NetCDF.nc_type
        Dim sbb As New StringBuilder(128)
        LogText(header, "")
        LogText(header, "variables:")
        ' Loop through each variable.
        Try
        For v = 0 To nvars - 1
            '  NF90_INQ_VAR returns a slew of information about a variable, given its ID.
            ierr = NetCDF.nc_inq_var(ncid, v, sbb, xtype, ndims, dims, ngatts)
            varname = sbb.ToString
            day = v
            '  NF90_INQUIRE_VARIABLE returns the name and type of a variable, given its ID. It also returns the variable's shape, given as a vector of dimension IDs, and the number of attributes associated with the variable.
            ierr = NetCDF.nc_inq_varndims(ncid, day, varndims)
            ' A scalar variable has no dimensions, so this array is empty and the shape string
            ' stays Nothing, which prints as nothing.
            Dim vardimsday(varndims - 1) As Integer
            '    Create a list containing the dimension lengths so we can print out the variable's shape
            '    after we print out the variable's name and type.
            ierr = NetCDF.nc_inq_vardimid(ncid, day, vardimsday, xdimid)
            Dim vardimsdaystr As String = Nothing
            Dim sbdim As New StringBuilder(128)
            '    Loop through each dimension, getting the name and length of the corresponding dimension from the netCDF file.
            For dd As Integer = 0 To varndims - 1
                '    NF90_INQUIRE_DIMENSION returns the name and length of a dimension, given its ID.
                ierr = NetCDF.nc_inq_dim(ncid, vardimsday(dd), sbdim, l)
                If dd = varndims - 1 Then
                    vardimsdaystr += sbdim.ToString
                Else
                    vardimsdaystr += sbdim.ToString & ", "
                End If
            Next
            LogText(header, varname & " (" & xtype.ToString & "): " & vardimsdaystr)
            If ierr <> NetCDF.NC_NOERR Then
                GoTo handle_err
            End If


            ' nc_inq_var has returned this variable's attribute count in ngatts, replacing the
            ' global count, and has overwritten ndims and dims the same way.
            ReDim attvars(ngatts - 1)
            ReDim varattname(ngatts - 1)
            For w As Integer = 0 To ngatts - 1

                '    NF90_INQ_ATTNAME returns the name of an attribute, given its variable ID and attribute number.
                '    This function is useful when you want to learn the names belonging to a variable whose attributes you 
                '  did not define and therefore do not know.
                ReadAttReturn(ncid, v, header, w, varattname(w), attvars(w), varatttype)

                ' The longitude variable is found by an exact, case-sensitive comparison with the
                ' dimension name kept above, while the dimension match itself ignored case.
                If varname = ImgHdr.longitude_name Then
                    If varattname(w).ToLower = "actual_range" Then
                        GetNumericAttributes(ncid, v, header, lonrange, w, varattname(w), attvars(w), varatttype)
                        ImgHdr.ulxmap = lonrange(0)
                        Dim lastlon As Single = lonrange(1)
                        ' xdim is the spacing between the first and last longitude values over
                        ' ncols - 1 intervals, so ncols must already have been set by the
                        ' dimension loop above. For an actual_range of -179.5 to 179.5 with 360
                        ' columns, xdim = 359 / 359 = 1.0.
                        ImgHdr.xdim = (lastlon - ImgHdr.ulxmap) / (ImgHdr.ncols - 1)
                    End If
                End If

                If varname = ImgHdr.latitude_name Then
                    If varattname(w).ToLower = "actual_range" Then
                        GetNumericAttributes(ncid, v, header, latrange, w, varattname(w), attvars(w), varatttype)
                        ImgHdr.ulymap = latrange(1)
                        Dim firstlat As Single = latrange(0)
                        ' ulymap takes latrange(1) as the upper edge, so the range is read as
                        ' lowest value first. For -89.5 to 89.5 with 180 rows, ulymap = 89.5 and
                        ' ydim = 179 / 179 = 1.0, a positive step.
                        ImgHdr.ydim = (ImgHdr.ulymap - firstlat) / (ImgHdr.nrows - 1)
                    End If
                End If

                If (varname <> ImgHdr.longitude_name) And (varname <> ImgHdr.latitude_name) And
                    (varname <> "time") And (varname <> "time_bnds") Then
                    '    NF90_INQUIRE_VARIABLE returns the name and type of a variable, given its ID. It also returns the variable's shape, given as a vector of dimension IDs, and the number of attributes associated with the variable.
                    ierr = NetCDF.nc_inq_var(ncid, v, sbb, xtype, ndims, dims, ngatts)
                    ' nbits is set only while looping over the attributes of a variable that is
                    ' neither a coordinate nor a time variable. So the last such variable with at
                    ' least one attribute decides the value, and a type not listed here leaves the
                    ' earlier value in place.
                    Select Case xtype
                        Case NetCDF.nc_type.NC_BYTE
                            ImgHdr.nbits = 8
                        Case NetCDF.nc_type.NC_DOUBLE
                            ImgHdr.nbits = 65
                        Case NetCDF.nc_type.NC_FLOAT
                            ImgHdr.nbits = 33
                        Case NetCDF.nc_type.NC_INT
                            ImgHdr.nbits = 32
                        Case NetCDF.nc_type.NC_SHORT
                            ImgHdr.nbits = 16
                    End Select
                End If

                ' Only text attributes fill attvars, and numeric ones leave Nothing, which this
                ' check skips. Any text beginning with "days since" or "hours since" sets the time
                ' base, and a later match overwrites an earlier one. For "days since 1800-01-01
                ' 00:00:00" the unit is Day and the start is 1800, 1, 1, 0, 0, 0.
                If IsNothing(attvars(w)) = False Then
                    If attvars(w).ToLower.StartsWith("days since") = True Then
                        DataTimeUnit = TimeUnitType.Day
                        Dim doy As String = attvars(w).Substring("days since".Length).TrimStart()
                        If IsNothing(doy) = True Then
                            doy = attvars(w).Replace("days since", "")
                        End If
                        Dim doyb() As String = doy.Split(New Char() {" "})
                        Dim YMD() As String = doyb(0).Split(New Char() {"-"})
                        ' These string parts are converted implicitly to numbers, and a part that
                        ' is not numeric raises an exception that closes the file and passes on to the caller.
                        Me.StartDateTime.Year = YMD(0)
                        Me.StartDateTime.Month = YMD(1)
                        Me.StartDateTime.Day = YMD(2)

                        If doyb.Length > 1 Then
                            Dim HMS() As String = doyb(1).Split(New Char() {":"})
                            Me.StartDateTime.Hour = HMS(0)
                            Me.StartDateTime.Minute = HMS(1)
                            Me.StartDateTime.Second = HMS(2)
                        End If

                    ElseIf attvars(w).ToLower.StartsWith("hours since") = True Then
                        DataTimeUnit = TimeUnitType.Hour
                        Dim doy As String = attvars(w).Substring("hours since".Length).TrimStart()
                        If IsNothing(doy) = True Then
                            doy = attvars(w).Replace("hours since", "")
                        End If
                        Dim doyb() As String = doy.Split(New Char() {" "})
                        Dim YMD() As String = doyb(0).Split(New Char() {"-"})
                        Me.StartDateTime.Year = YMD(0)
                        Me.StartDateTime.Month = YMD(1)
                        Me.StartDateTime.Day = YMD(2)

                        If doyb.Length > 1 Then
                            Dim HMS() As String = doyb(1).Split(New Char() {":"})
                            Me.StartDateTime.Hour = HMS(0)
                            Me.StartDateTime.Minute = HMS(1)
                            Me.StartDateTime.Second = HMS(2)
                        End If
                    End If

                End If


            Next w
        Next v
        Catch
            NetCDF.nc_close(ncid)
            Throw
        End Try

        'Close the netCDF File
        ierr = NetCDF.nc_close(ncid)
        If ierr <> NetCDF.NC_NOERR Then
            GoTo handle_err
        End If

        Return header

handle_err:
        ' Every failed call in this function jumps here. After the message the function ends
        ' without Return, so the caller gets Nothing and shows empty text.
        MsgBox("error:" & NetCDF.nc_strerror(ierr))
        NetCDF.nc_close(ncid)

    End Function

    ''' <summary>Appends a given string to another string along with a line feed</summary>
    ''' <param name="mainstring">The primary string</param>
    ''' <param name="appendedstring">The string to be appended to the primary string</param>
    Private Sub LogText(ByRef mainstring As String, appendedstring As String)
        ' Concatenating onto Nothing yields just the appended text, so a log string that starts as
        ' Nothing needs no initial value.
        mainstring &= appendedstring & vbCrLf
    End Sub

    ''' <summary>Gather and append all the attribute data for a specific variable to a string</summary>
    Private Sub ReadAttReturn(ncid As Integer, varid As Integer, ByRef mainstring As String, attnum As Integer,
                                    ByRef attnamestr As String, ByRef atttextstr As String, ByRef xtype As NetCDF.nc_type)
        ' A failed call here shows a message and returns without raising, so ReadHeader carries on
        ' with the next attribute and whatever the ByRef arguments hold.
        Dim attlen As Integer
        Dim ierr As Integer
        Dim att_byte() As Byte
        Dim att_double() As Double
        Dim att_float() As Single
        Dim att_int() As Integer
        Dim sb As New StringBuilder(128)
        Dim att_short() As Short
        Dim atttext As StringBuilder
        Dim w As Integer

        '  NF90_INQ_ATTNAME returns the name of an attribute, given its variable ID and attribute number. This function is useful when you want to learn the names belonging to a variable whose attributes you did not define and therefore do not know.
        ierr = NetCDF.nc_inq_attname(ncid, varid, attnum, sb)
        attnamestr = sb.ToString
        If ierr <> NetCDF.NC_NOERR Then
            GoTo handle_err
        End If
        '  NF90_INQUIRE_ATTRIBUTE returns the type of an attribute and the number of data values belonging to the
        '  attribute, given its variable ID and its name.  In netCDF, a single attribute value is evaluated to be
        '  a one-dimensional array of values, so it is assigned a length, which is equal to the number of data
        '  values making up the attribute.
        ierr = NetCDF.nc_inq_att(ncid, varid, sb.ToString, xtype, attlen)
        If ierr <> NetCDF.NC_NOERR Then
            GoTo handle_err
        End If
        '  Read in the attribute values in the data type that they were originally created.  You can use
        '  NF90_INQUIRE_ATTRIBUTE or NFCDF_ATTTYPE to learn the type of the attribute, or you can use NF90_GET_ATT
        '  and NF90_PUT_ATT to temporarily read and write the attribute as you please.
        Select Case xtype
            Case NetCDF.nc_type.NC_CHAR
                atttext = New System.Text.StringBuilder(attlen)
                ierr = NetCDF.nc_get_att_text(ncid, varid, sb.ToString, atttext)
                atttextstr = atttext.ToString
                If ierr <> NetCDF.NC_NOERR Then
                    GoTo handle_err
                End If
                LogText(mainstring, "     " & Str(varid) & ":" & Str(attnum) & " " &
                          sb.ToString & "(" & Str(attlen) & "): " & atttextstr)
            Case NetCDF.nc_type.NC_BYTE
                ReDim att_byte(attlen - 1)
                ierr = NetCDF.nc_get_att_uchar(ncid, varid, sb.ToString, att_byte)
                If ierr <> NetCDF.NC_NOERR Then
                    GoTo handle_err
                End If
                LogText(mainstring, "     " & Str(varid) & ":" & Str(attnum) & " " &
                          sb.ToString & "(" & Str(attlen) & "): ")
                For w = 0 To attlen - 1
                    LogText(mainstring, "      " & Str(w) & ": " & Str(att_byte(w)))
                Next w

            Case NetCDF.nc_type.NC_INT
                ReDim att_int(attlen - 1)
                ierr = NetCDF.nc_get_att_int(ncid, varid, sb.ToString, att_int)
                If ierr <> NetCDF.NC_NOERR Then
                    GoTo handle_err
                End If
                LogText(mainstring, "     " & Str(varid) & ":" & Str(attnum) & " " &
                              sb.ToString & "(" & Str(attlen) & "): ")
                For w = 0 To attlen - 1
                    LogText(mainstring, "      " & Str(w) & ": " & Str(att_int(w)))
                Next w

            Case NetCDF.nc_type.NC_DOUBLE
                ReDim att_double(attlen - 1)
                ierr = NetCDF.nc_get_att_double(ncid, varid, sb.ToString, att_double)
                If ierr <> NetCDF.NC_NOERR Then
                    GoTo handle_err
                End If
                LogText(mainstring, "     " & Str(varid) & ":" & Str(attnum) & " " &
                              sb.ToString & "(" & Str(attlen) & "): ")
                For w = 0 To attlen - 1
                    LogText(mainstring, "      " & Str(w) & ": " & Str(att_double(w)))
                Next w

            Case NetCDF.nc_type.NC_FLOAT
                ReDim att_float(attlen - 1)
                ierr = NetCDF.nc_get_att_float(ncid, varid, sb.ToString, att_float)
                If ierr <> NetCDF.NC_NOERR Then
                    GoTo handle_err
                End If
                LogText(mainstring, "     " & Str(varid) & ":" & Str(attnum) & " " &
                              sb.ToString & "(" & Str(attlen) & "): ")
                For w = 0 To attlen - 1
                    LogText(mainstring, "      " & Str(w) & ": " & Str(att_float(w)))
                Next w

            Case NetCDF.nc_type.NC_SHORT
                ReDim att_short(attlen - 1)
                ierr = NetCDF.nc_get_att_short(ncid, varid, sb.ToString, att_short)
                If ierr <> NetCDF.NC_NOERR Then
                    GoTo handle_err
                End If
                LogText(mainstring, "     " & Str(varid) & ":" & Str(attnum) & " " &
                          sb.ToString & "(" & Str(attlen) & "): ")
                For w = 0 To attlen - 1
                    LogText(mainstring, "      " & Str(w) & ": " & Str(att_short(w)))
                Next w

        End Select


        Exit Sub

handle_err:
        MsgBox("error:" & NetCDF.nc_strerror(ierr))

    End Sub

    ''' <summary>Gather only the attributes that are numerical within a file for a specific variable</summary>
    Private Sub GetNumericAttributes(ncid As Integer, varid As Integer, ByRef mainstring As String, ByRef numericattrib() As Single, attnum As Integer,
                                ByRef attnamestr As String, ByRef atttextstr As String, ByRef xtype As NetCDF.nc_type)
        ' Every numeric type is converted to Single in numericattrib, so doubles and large
        ' integers keep only Single precision. Only text attributes are written to mainstring, and
        ' numeric values are returned without being logged.
        Dim attlen As Integer
        Dim ierr As Integer
        Dim att_byte() As Byte
        Dim att_double() As Double
        Dim att_float() As Single
        Dim att_int() As Integer
        Dim sb As New StringBuilder(128)
        Dim att_short() As Short
        Dim atttext As StringBuilder
        Dim w As Integer

        '  NF90_INQ_ATTNAME returns the name of an attribute, given its variable ID and attribute number. This function is useful when you want to learn the names belonging to a variable whose attributes you did not define and therefore do not know.
        ierr = NetCDF.nc_inq_attname(ncid, varid, attnum, sb)
        attnamestr = sb.ToString
        If ierr <> NetCDF.NC_NOERR Then
            GoTo handle_err
        End If
        '  NF90_INQUIRE_ATTRIBUTE returns the type of an attribute and the number of data values belonging to the
        '  attribute, given its variable ID and its name.  In netCDF, a single attribute value is evaluated to be
        '  a one-dimensional array of values, so it is assigned a length, which is equal to the number of data
        '  values making up the attribute.
        ierr = NetCDF.nc_inq_att(ncid, varid, sb.ToString, xtype, attlen)
        If ierr <> NetCDF.NC_NOERR Then
            GoTo handle_err
        End If
        '  Read in the attribute values in the data type that they were originally created.  You can use
        '  NF90_INQUIRE_ATTRIBUTE or NFCDF_ATTTYPE to learn the type of the attribute, or you can use NF90_GET_ATT
        '  and NF90_PUT_ATT to temporarily read and write the attribute as you please.
        Select Case xtype
            Case NetCDF.nc_type.NC_CHAR
                atttext = New System.Text.StringBuilder(attlen)
                ierr = NetCDF.nc_get_att_text(ncid, varid, sb.ToString, atttext)
                atttextstr = atttext.ToString
                atttextstr = Strings.Left(atttextstr, Len(atttextstr) - 1)
                If ierr <> NetCDF.NC_NOERR Then
                    GoTo handle_err
                End If
                LogText(mainstring, "     " & Str(varid) & ":" & Str(attnum) & " " &
                          sb.ToString & "(" & Str(attlen) & "): " & atttextstr)
            Case NetCDF.nc_type.NC_BYTE
                ReDim att_byte(attlen - 1)
                ierr = NetCDF.nc_get_att_uchar(ncid, varid, sb.ToString, att_byte)
                If ierr <> NetCDF.NC_NOERR Then
                    GoTo handle_err
                End If
                ReDim numericattrib(att_byte.GetUpperBound(0))
                For w = 0 To numericattrib.GetUpperBound(0)
                    numericattrib(w) = att_byte(w)
                Next

            Case NetCDF.nc_type.NC_INT
                ReDim att_int(attlen - 1)
                ierr = NetCDF.nc_get_att_int(ncid, varid, sb.ToString, att_int)
                If ierr <> NetCDF.NC_NOERR Then
                    GoTo handle_err
                End If
                ReDim numericattrib(att_int.GetUpperBound(0))
                For w = 0 To numericattrib.GetUpperBound(0)
                    numericattrib(w) = att_int(w)
                Next

            Case NetCDF.nc_type.NC_DOUBLE
                ReDim att_double(attlen - 1)
                ierr = NetCDF.nc_get_att_double(ncid, varid, sb.ToString, att_double)
                If ierr <> NetCDF.NC_NOERR Then
                    GoTo handle_err
                End If
                ReDim numericattrib(att_double.GetUpperBound(0))
                For w = 0 To numericattrib.GetUpperBound(0)
                    numericattrib(w) = att_double(w)
                Next

            Case NetCDF.nc_type.NC_FLOAT
                ReDim att_float(attlen - 1)
                ierr = NetCDF.nc_get_att_float(ncid, varid, sb.ToString, att_float)
                If ierr <> NetCDF.NC_NOERR Then
                    GoTo handle_err
                End If
                ReDim numericattrib(att_float.GetUpperBound(0))
                For w = 0 To numericattrib.GetUpperBound(0)
                    numericattrib(w) = att_float(w)
                Next

            Case NetCDF.nc_type.NC_SHORT
                ReDim att_short(attlen - 1)
                ierr = NetCDF.nc_get_att_short(ncid, varid, sb.ToString, att_short)
                If ierr <> NetCDF.NC_NOERR Then
                    GoTo handle_err
                End If
                ReDim numericattrib(att_short.GetUpperBound(0))
                For w = 0 To numericattrib.GetUpperBound(0)
                    numericattrib(w) = att_short(w)
                Next

        End Select


        Exit Sub

handle_err:
        MsgBox("error:" & NetCDF.nc_strerror(ierr))

    End Sub

End Class
