''' <summary>
''' BIL grids to netCDF: many to 1 (frmNetCDFfromBil and frmListBuilder), many to many
''' (frmNetCDFfromBil_ManyNetCDF) and the GeoCLIM export (frmNetCDFfromBil_GeoCLIM). The grids are
''' 2 rows by 3 columns of 16-bit values, upper-left cell centre at 30E 10S, 0.5 degree cells, so
''' latitudes are -10, -10.5 and longitudes 30, 30.5, 31.
''' </summary>
Public Class BilToNetCDFTests
    Inherits TempDirTest

    ' Writes name.bil (little-endian shorts) and its .hdr; returns the .bil path.
    Private Function Grid(ByVal folder As String, ByVal name As String, ByVal first As Short) As String
        Dim bil As String = Path.Combine(folder, name & ".bil")
        Using w As New BinaryWriter(File.Create(bil))
            For k As Short = 0 To 5 : w.Write(CShort(first + k)) : Next
        End Using
        File.WriteAllText(Path.ChangeExtension(bil, ".hdr"), "byteorder I" & vbLf & "layout bil" & vbLf & "nrows 2" & vbLf & "ncols 3" & vbLf &
                          "nbands 1" & vbLf & "nbits 16" & vbLf & "ulxmap 30" & vbLf & "ulymap -10" & vbLf & "xdim 0.5" & vbLf & "ydim 0.5" & vbLf)
        Return bil
    End Function

    ''' <summary>
    ''' As RunClosingForms, but each form's inspect runs as a posted message rather than inside the
    ''' timer's tick (which Mono does not re-enter), so inspect may click a button that opens more
    ''' modal forms; those are inspected and closed in turn, and the form is closed after its inspect.
    ''' A form shown again (Mono reuses a file dialog's form) is inspected again. What inspect
    ''' throws is thrown at the end.
    ''' </summary>
    Private Shared Function RunNestedForms(ByVal action As Action, ByVal inspect As Action(Of Form)) As List(Of Form)
        Dim seen As New List(Of Form), busy As New List(Of Form), errors As New List(Of Exception)
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                   If f.Visible AndAlso Not busy.Contains(f) Then
                                       seen.Add(f)
                                       busy.Add(f)
                                       f.BeginInvoke(New Action(Sub()
                                                                    Try
                                                                        inspect(f)
                                                                    Catch ex As Exception
                                                                        errors.Add(ex)
                                                                    End Try
                                                                    f.Close()
                                                                    busy.Remove(f)
                                                                End Sub))
                                   End If
                               Next
                           End Sub
        t.Start()
        Try
            action()
        Finally
            t.Stop()
            t.Dispose()
        End Try
        If errors.Count > 0 Then Throw New AggregateException(errors)
        Return seen
    End Function

    ' The text of a message box (Mono's MessageBoxForm keeps it in msgbox_text), else the form's title.
    Private Shared Function MsgText(ByVal f As Form) As String
        Dim fld = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Return If(fld Is Nothing, f.Text, CStr(fld.GetValue(f)))
    End Function

    Private Shared Function Ctl(Of T As Control)(ByVal f As Form, ByVal name As String) As T
        Return DirectCast(f.Controls.Find(name, True)(0), T)
    End Function

    ' Fills frmNetCDFglobalInfo and clicks its OK.
    Private Shared Sub FillGlobalInfo(ByVal f As Form, ByVal dataType As String)
        Ctl(Of TextBox)(f, "txtTitle").Text = "Test rain"
        Ctl(Of TextBox)(f, "txtInstitution").Text = "Met"
        Ctl(Of ComboBox)(f, "cmbDataType").SelectedItem = dataType
        Ctl(Of Button)(f, "btnOK").PerformClick()
    End Sub

    ''' <summary>
    ''' Runs action with the GeoCLIM settings folder that Module1 reads (Documents, which is $HOME
    ''' under Mono, \GeoCLIM\ProgramSettings) holding only the given files; a folder already there is
    ''' set aside and put back. The datasets read by an earlier form are cleared first.
    ''' </summary>
    Private Shared Sub WithGeoCLIMSettings(ByVal files As Dictionary(Of String, String), ByVal action As Action)
        Dim root = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "GeoCLIM")
        Dim settings = Path.Combine(root, "ProgramSettings"), aside = settings & ".bil2nc_aside"
        Dim hadRoot = Directory.Exists(root)
        If Directory.Exists(settings) Then Directory.Move(settings, aside)
        GetType(MainModule).Assembly.GetType("netCDFconverterV2.Module1").GetField("ClimateParamDatasetOptions").SetValue(Nothing, Nothing)
        Try
            Directory.CreateDirectory(settings)
            For Each kv In files : File.WriteAllText(Path.Combine(settings, kv.Key), kv.Value) : Next
            action()
        Finally
            Directory.Delete(settings, True)
            If Directory.Exists(aside) Then Directory.Move(aside, settings)
            If Not hadRoot Then Directory.Delete(root, True)
        End Try
    End Sub

    ' ---- reading the netCDF back ----

    Private Shared Function Values(Of T)(ByVal file As String, ByVal var As String) As T()
        Dim nc, varid, nd As Integer
        Assert.Equal(0, NetCDF.nc_open(file, NetCDF.NC_NOWRITE, nc))
        Try
            Assert.Equal(0, NetCDF.nc_inq_varid(nc, var, varid))
            NetCDF.nc_inq_varndims(nc, varid, nd)
            Dim dimids(nd - 1) As Integer
            NetCDF.nc_inq_vardimid(nc, varid, dimids)
            Dim count(nd - 1) As Integer, start(nd - 1) As Integer, n As Integer = 1
            For d As Integer = 0 To nd - 1
                NetCDF.nc_inq_dimlen(nc, dimids(d), count(d))
                n *= count(d)
            Next
            Dim buf(n - 1) As T
            Dim st As Integer
            If GetType(T) Is GetType(Short) Then
                st = NetCDF.nc_get_vars_short(nc, varid, start, count, Nothing, CType(CObj(buf), Short()))
            ElseIf GetType(T) Is GetType(Integer) Then
                st = NetCDF.nc_get_vars_int(nc, varid, start, count, Nothing, CType(CObj(buf), Integer()))
            Else
                st = NetCDF.nc_get_vars_float(nc, varid, start, count, Nothing, CType(CObj(buf), Single()))
            End If
            Assert.Equal(0, st)
            Return buf
        Finally
            NetCDF.nc_close(nc)
        End Try
    End Function

    ' Text attribute of var ("" for a global one); Nothing when it is not there.
    Private Shared Function Att(ByVal file As String, ByVal var As String, ByVal name As String) As String
        Dim nc, varid As Integer
        Dim s As String = Nothing
        Assert.Equal(0, NetCDF.nc_open(file, NetCDF.NC_NOWRITE, nc))
        varid = -1
        If var <> "" Then NetCDF.nc_inq_varid(nc, var, varid)
        NetCDF.nc_get_att_text(nc, varid, name, s)
        NetCDF.nc_close(nc)
        Return s
    End Function

    Private Shared Function AttF(ByVal file As String, ByVal var As String, ByVal name As String) As Single()
        Dim nc, varid As Integer
        Dim v(1) As Single
        Assert.Equal(0, NetCDF.nc_open(file, NetCDF.NC_NOWRITE, nc))
        NetCDF.nc_inq_varid(nc, var, varid)
        Assert.Equal(0, NetCDF.nc_get_att_float(nc, varid, name, v))
        NetCDF.nc_close(nc)
        Return v
    End Function

    Private Sub AssertAxes(ByVal file As String)
        Assert.Equal(New Single() {-10.0F, -10.5F}, Values(Of Single)(file, "lat"))
        Assert.Equal(New Single() {30.0F, 30.5F, 31.0F}, Values(Of Single)(file, "lon"))
        Assert.Equal(New Single() {-10.5F, -10.0F}, AttF(file, "lat", "actual_range"))
        Assert.Equal(New Single() {30.0F, 31.0F}, AttF(file, "lon", "actual_range"))
    End Sub

    ' ---- many to 1 ----

    ''' <summary>
    ''' Main window, "Bil --> netCDF (many to 1)": two monthly grids in a list file written as
    ''' frmListBuilder saves it (label,path) become time steps 0 and 1 of one file from the chosen
    ''' January 1988: January and February 1988 as days since 1800-1-1 (68665 and 68696).
    ''' </summary>
    <Fact>
    Public Sub ManyToOneMonthlyFromMainWindow()
        Dim a = Grid(dir, "rain_198801", 1), b = Grid(dir, "rain_198802", 11)
        Dim lst = Path.Combine(dir, "grids.lst"), nc = Path.Combine(dir, "out.nc")
        File.WriteAllLines(lst, {"rain_198801," & a, "rain_198802," & b})
        Dim msgs As New List(Of String)
        RunNestedForms(Sub() MainModule.Main(New String() {}),
                        Sub(f)
                            If f.Name = "frmMainAll" Then
                                Ctl(Of Button)(f, "btnbil2netcdf").PerformClick()
                            ElseIf f.Name = "frmNetCDFfromBil" Then
                                Ctl(Of TextBox)(f, "txtListFile").Text = lst
                                Ctl(Of TextBox)(f, "txtOutputFile").Text = nc
                                Ctl(Of ComboBox)(f, "cmbMonthFrom").Text = "01" : Ctl(Of ComboBox)(f, "cmbYearFrom").Text = "1988"
                                Ctl(Of Button)(f, "btnConvert").PerformClick()
                            Else
                                msgs.Add(MsgText(f))
                            End If
                        End Sub)
        Assert.Equal({"NetCDF file successfully made!"}, msgs)
        Assert.Equal(New Short() {1, 2, 3, 4, 5, 6, 11, 12, 13, 14, 15, 16}, Values(Of Short)(nc, "precip"))
        Assert.Equal(New Integer() {68665, 68696}, Values(Of Integer)(nc, "time"))
        AssertAxes(nc)
        Assert.Equal("days since 1800-1-1 00:00:00", Att(nc, "time", "units"))
        Assert.Equal("mm/month", Att(nc, "precip", "units"))
    End Sub

    ''' <summary>
    ''' frmListBuilder opened from the many-to-1 form's Make List: four dekadal grids are added one by
    ''' one through the file dialog, the third moved up, the fourth removed, the list saved and loaded
    ''' again; the dekadal conversion of that list from the chosen dekad 1 of January 1988 gives
    ''' dekads 1 to 3 (days 68665, 68675, 68685 since 1800-1-1), in the order of the list.
    ''' </summary>
    <Fact>
    Public Sub ListBuilderListConvertedDekadal()
        Dim g = {Grid(dir, "rain_1988011", 1), Grid(dir, "rain_1988013", 21), Grid(dir, "rain_1988012", 11), Grid(dir, "other", 99)}
        Dim lst = Path.Combine(dir, "dekads.lst"), nc = Path.Combine(dir, "dek.nc")
        Dim typed As New Queue(Of String)(g.Concat({lst, lst}))
        Dim reloaded As New List(Of String)
        RunNestedForms(Sub() MainModule.Main(New String() {}),
                       Sub(f)
                           Select Case f.Name
                               Case "frmMainAll"
                                   Ctl(Of Button)(f, "btnbil2netcdf").PerformClick()
                               Case "frmNetCDFfromBil"
                                   Ctl(Of Button)(f, "btnMakeList").PerformClick()
                                   Ctl(Of TextBox)(f, "txtListFile").Text = lst
                                   Ctl(Of TextBox)(f, "txtOutputFile").Text = nc
                                   Ctl(Of RadioButton)(f, "rbDekadal").Checked = True
                                   Ctl(Of ComboBox)(f, "cmbDekadFrom").Text = "1" : Ctl(Of ComboBox)(f, "cmbMonthFrom").Text = "01" : Ctl(Of ComboBox)(f, "cmbYearFrom").Text = "1988"
                                   Ctl(Of Button)(f, "btnConvert").PerformClick()
                               Case "frmListBuilder"
                                   Dim lv = Ctl(Of ListView)(f, "ListView1")
                                   For i = 1 To 4 : Ctl(Of Button)(f, "btnbrowseRaster").PerformClick() : Next
                                   lv.Items(2).Selected = True
                                   Ctl(Of Button)(f, "cmdListItemUp").PerformClick()
                                   lv.SelectedItems.Cast(Of ListViewItem).ToList().ForEach(Sub(it) it.Selected = False)
                                   lv.Items(3).Selected = True
                                   Ctl(Of Button)(f, "cmdDeleteFiles").PerformClick()
                                   Ctl(Of Button)(f, "cmdSaveImageListFile").PerformClick()
                                   lv.Items.Clear()
                                   Ctl(Of Button)(f, "cmdLoadImageListFile").PerformClick()
                                   reloaded.AddRange(lv.Items.Cast(Of ListViewItem).Select(Function(it) it.Text & "," & it.SubItems(1).Text))
                                   Ctl(Of Button)(f, "btnOK").PerformClick()
                               Case ""
                                   ChooseInFileDialog(f, typed.Dequeue())
                           End Select
                       End Sub)
        Assert.Equal({"rain_1988011," & g(0), "rain_1988012," & g(2), "rain_1988013," & g(1)}, reloaded)
        Assert.Equal(reloaded, File.ReadAllLines(lst))
        Assert.Equal(Enumerable.Range(1, 6).Concat(Enumerable.Range(11, 6)).Concat(Enumerable.Range(21, 6)).Select(Function(v) CShort(v)), Values(Of Short)(nc, "precip"))
        Assert.Equal(New Integer() {68665, 68675, 68685}, Values(Of Integer)(nc, "time"))
        AssertAxes(nc)
        Assert.Equal("mm/dekad", Att(nc, "precip", "units"))
        Assert.Equal("0000-00-10 00:00:00", Att(nc, "time", "delta_t"))
    End Sub

    ''' <summary>
    ''' Many to 1 with the first date chosen on the form: three grids become the months from November
    ''' 2003 or the dekads from dekad 3 of January 2003 (days since 1800-1-1), and time's actual_range
    ''' runs from the first step to the last.
    ''' </summary>
    <Theory>
    <InlineData(False, "1", "11", 74448, 74478, 74509)>
    <InlineData(True, "3", "01", 74164, 74175, 74185)>
    Public Sub ManyToOneTimeStartsAtChosenDate(ByVal dekadal As Boolean, ByVal dekad As String, ByVal month As String, ByVal t0 As Integer, ByVal t1 As Integer, ByVal t2 As Integer)
        Dim lst = Path.Combine(dir, "grids.lst"), nc = Path.Combine(dir, "out.nc")
        File.WriteAllLines(lst, {Grid(dir, "a", 1), Grid(dir, "b", 11), Grid(dir, "c", 21)})
        RunNestedForms(Sub() Call New frmNetCDFfromBil().ShowDialog(),
            Sub(f)
                If f.Name = "frmNetCDFfromBil" Then
                    Ctl(Of TextBox)(f, "txtListFile").Text = lst
                    Ctl(Of TextBox)(f, "txtOutputFile").Text = nc
                    Ctl(Of RadioButton)(f, "rbDekadal").Checked = dekadal
                    Ctl(Of ComboBox)(f, "cmbDekadFrom").Text = dekad : Ctl(Of ComboBox)(f, "cmbMonthFrom").Text = month : Ctl(Of ComboBox)(f, "cmbYearFrom").Text = "2003"
                    Ctl(Of Button)(f, "btnConvert").PerformClick()
                End If
            End Sub)
        Assert.Equal(New Integer() {t0, t1, t2}, Values(Of Integer)(nc, "time"))
        Assert.Equal(New Single() {t0, t2}, AttF(nc, "time", "actual_range"))
    End Sub

    ''' <summary>
    ''' Make List on the many-to-1 form: closing frmListBuilder with Cancel leaves the List file field as
    ''' it was; adding a grid, saving the list and closing with OK puts the saved list in the field.
    ''' </summary>
    <Fact>
    Public Sub MakeListPutsSavedListInListField()
        Dim lst = Path.Combine(dir, "made.lst"), typed As New Queue(Of String)({Grid(dir, "a", 1), lst})
        Dim shown As New List(Of String), builds As Integer
        RunNestedForms(Sub() Call New frmNetCDFfromBil().ShowDialog(),
            Sub(f)
                Select Case f.Name
                    Case "frmNetCDFfromBil"
                        Dim field = Ctl(Of TextBox)(f, "txtListFile")
                        field.Text = "old.lst"
                        Ctl(Of Button)(f, "btnMakeList").PerformClick() : shown.Add(field.Text)
                        Ctl(Of Button)(f, "btnMakeList").PerformClick() : shown.Add(field.Text)
                    Case "frmListBuilder"
                        builds += 1
                        If builds = 1 Then Ctl(Of Button)(f, "btnCancel").PerformClick() : Exit Sub
                        Ctl(Of Button)(f, "btnbrowseRaster").PerformClick()
                        Ctl(Of Button)(f, "cmdSaveImageListFile").PerformClick()
                        Ctl(Of Button)(f, "btnOK").PerformClick()
                    Case ""
                        ChooseInFileDialog(f, typed.Dequeue())
                End Select
            End Sub)
        Assert.Equal({"old.lst", lst}, shown)
    End Sub

    ' ---- many to many ----

    ''' <summary>
    ''' "bil2netcdf" with GeoCLIM settings present: the default Rainfall dataset fills the grid folder,
    ''' prefix, suffix and date format (YYYYMM), the output folder comes from GeoCLIM_WhatToSave.txt,
    ''' and the data type is carried into frmNetCDFglobalInfo. January to March 2020 has no February
    ''' grid, so two files are made, each one month at time 0 of "days since 2020-M-1".
    ''' </summary>
    <Fact>
    Public Sub ManyToManyMonthlyWithGeoCLIMDatasets()
        Dim grids = Directory.CreateDirectory(Path.Combine(dir, "grids")).FullName, outdir = Directory.CreateDirectory(Path.Combine(dir, "out")).FullName
        Grid(grids, "rain_202001", 1) : Grid(grids, "rain_202003", 31)
        Dim settings As New Dictionary(Of String, String) From {
            {"climatedatasetdefinitions.txt", String.Join(vbLf, "begin dataset", "datasetname ""Test Tmax""", "datatype tmx", "end dataset",
                                                          "begin dataset default", "datasetname ""Test Rain""", "datatype ppt", "datafolder " & grids,
                                                          "dataprefix rain_", "datadateformat YYYYMM", "datasuffix .bil", "datamissingfrom -99", "end dataset")},
            {"GeoCLIM_WhatToSave.txt", "outputfolder, folder, " & outdir}}
        Dim offered As New List(Of String), msgs As New List(Of String), presetType As String = Nothing
        WithGeoCLIMSettings(settings, Sub() RunNestedForms(Sub() MainModule.Main(New String() {"bil2netcdf"}),
            Sub(f)
                If f.Name = "frmNetCDFfromBil_ManyNetCDF" Then
                    offered.AddRange(Ctl(Of ComboBox)(f, "cmbGeoCLIMdataset").Items.Cast(Of String))
                    Assert.Equal(grids, Ctl(Of TextBox)(f, "txtDataFolder").Text)
                    Assert.Equal(outdir, Ctl(Of TextBox)(f, "txtOutput").Text)
                    Ctl(Of ComboBox)(f, "cmbMonthFrom").Text = "01" : Ctl(Of ComboBox)(f, "cmbYearFrom").Text = "2020"
                    Ctl(Of ComboBox)(f, "cmbMonthTo").Text = "03" : Ctl(Of ComboBox)(f, "cmbYearTo").Text = "2020"
                    Ctl(Of Button)(f, "bntOK").PerformClick()
                ElseIf f.Name = "frmNetCDFglobalInfo" Then
                    presetType = Ctl(Of ComboBox)(f, "cmbDataType").Text
                    FillGlobalInfo(f, presetType)
                Else
                    msgs.Add(MsgText(f))
                End If
            End Sub))
        Assert.Equal({"Test Rain"}, offered)
        Assert.Equal("Precipitation", presetType)
        Assert.Equal({"2 NetCDF files successfully made!"}, msgs)
        Assert.Equal({"rfe_mrg_202001.nc", "rfe_mrg_202003.nc"}, Directory.GetFiles(outdir).Select(Function(p) Path.GetFileName(p)).OrderBy(Function(n) n))
        Dim mar = Path.Combine(outdir, "rfe_mrg_202003.nc")
        Assert.Equal(Enumerable.Range(31, 6).Select(Function(v) CShort(v)), Values(Of Short)(mar, "precip"))
        Assert.Equal(New Integer() {0}, Values(Of Integer)(mar, "time"))
        Assert.Equal("days since 2020-3-1 00:00:00", Att(mar, "time", "units"))
        Assert.Equal(New Single() {0, 30}, AttF(mar, "time", "actual_range"))
        AssertAxes(mar)
        Assert.Equal("Test rain", Att(mar, "", "title"))
        Assert.Equal("Met", Att(mar, "", "institution"))
        Assert.Null(Att(mar, "", "platform"))
        Assert.Equal("mm/month", Att(mar, "precip", "units"))
    End Sub

    ''' <summary>
    ''' Main window, "Bil --> netCDF (many to many)" with no GeoCLIM settings: the dataset choices are
    ''' hidden and the grid folder, prefix, suffix and date format (YYYYMMK) are entered by hand.
    ''' Dekads 1 to 3 of February 2020 have grids for dekads 2 and 3; dekad 3 of a leap February spans
    ''' days 0 to 8 since 2020-2-21, and its time is 0.
    ''' </summary>
    <Fact>
    Public Sub ManyToManyDekadalWithoutGeoCLIMSettings()
        Dim outdir = Directory.CreateDirectory(Path.Combine(dir, "out")).FullName
        Grid(dir, "dek_2020022", 1) : Grid(dir, "dek_2020023", 21)
        Dim hidden As Boolean, msgs As New List(Of String)
        WithGeoCLIMSettings(New Dictionary(Of String, String), Sub() RunNestedForms(Sub() MainModule.Main(New String() {}),
            Sub(f)
                Select Case f.Name
                    Case "frmMainAll"
                        Ctl(Of Button)(f, "btnManyBilToNetCDF").PerformClick()
                    Case "frmNetCDFfromBil_ManyNetCDF"
                        hidden = Not Ctl(Of ComboBox)(f, "cmbGeoCLIMdataset").Visible
                        Ctl(Of TextBox)(f, "txtDataFolder").Text = dir
                        Ctl(Of TextBox)(f, "txtGridPrefix").Text = "dek_"
                        Ctl(Of TextBox)(f, "txtGridSuffix").Text = ".bil"
                        Ctl(Of TextBox)(f, "txtMissingFrom").Text = "-1"
                        Ctl(Of ComboBox)(f, "cmbGridDateFormat").SelectedIndex = 0
                        Ctl(Of TextBox)(f, "txtOutput").Text = outdir
                        Ctl(Of ComboBox)(f, "cmbDekadFrom").Text = "1" : Ctl(Of ComboBox)(f, "cmbMonthFrom").Text = "02" : Ctl(Of ComboBox)(f, "cmbYearFrom").Text = "2020"
                        Ctl(Of ComboBox)(f, "cmbDekadTo").Text = "3" : Ctl(Of ComboBox)(f, "cmbMonthTo").Text = "02" : Ctl(Of ComboBox)(f, "cmbYearTo").Text = "2020"
                        Ctl(Of Button)(f, "bntOK").PerformClick()
                    Case "frmNetCDFglobalInfo"
                        FillGlobalInfo(f, "Maximum_Temperature")
                    Case Else
                        msgs.Add(MsgText(f))
                End Select
            End Sub))
        Assert.True(hidden)
        Assert.Equal({"2 NetCDF files successfully made!"}, msgs)
        Assert.Equal({"rfe_mrg_2020022.nc", "rfe_mrg_2020023.nc"}, Directory.GetFiles(outdir).Select(Function(p) Path.GetFileName(p)).OrderBy(Function(n) n))
        Dim d3 = Path.Combine(outdir, "rfe_mrg_2020023.nc")
        Assert.Equal(Enumerable.Range(21, 6).Select(Function(v) CShort(v)), Values(Of Short)(d3, "maxtemp"))
        Assert.Equal(New Integer() {0}, Values(Of Integer)(d3, "time"))
        Assert.Equal("days since 2020-2-21 00:00:00", Att(d3, "time", "units"))
        Assert.Equal(New Single() {0, 8}, AttF(d3, "time", "actual_range"))
        AssertAxes(d3)
        Assert.Equal("degrees_celcius", Att(d3, "maxtemp", "units"))
        Assert.Equal("maximum_temperature", Att(d3, "maxtemp", "standard_name"))
        Dim nc, varid As Integer, missing(0) As Short
        NetCDF.nc_open(d3, NetCDF.NC_NOWRITE, nc) : NetCDF.nc_inq_varid(nc, "maxtemp", varid)
        NetCDF.nc_get_att_short(nc, varid, "missing_value", missing) : NetCDF.nc_close(nc)
        Assert.Equal(-1S, missing(0))
    End Sub

    ''' <summary>
    ''' "bil2netcdf" with a dataset definition that gives an empty prefix as "": the default dataset
    ''' fills the grid folder, an empty prefix and the suffix.
    ''' </summary>
    <Fact>
    Public Sub ManyToManyDatasetWithEmptyQuotedPrefix()
        Dim settings As New Dictionary(Of String, String) From {
            {"climatedatasetdefinitions.txt", String.Join(vbLf, "begin dataset default", "datasetname ""Test Rain""", "datatype ppt", "datafolder " & dir,
                                                          "dataprefix """"", "datasuffix .bil", "datadateformat YYYYMM", "end dataset")}}
        Dim fields As String() = Nothing
        WithGeoCLIMSettings(settings, Sub() RunNestedForms(Sub() MainModule.Main(New String() {"bil2netcdf"}),
            Sub(f) fields = {Ctl(Of TextBox)(f, "txtDataFolder").Text, Ctl(Of TextBox)(f, "txtGridPrefix").Text, Ctl(Of TextBox)(f, "txtGridSuffix").Text}))
        Assert.Equal({dir, "", ".bil"}, fields)
    End Sub

    ''' <summary>
    ''' Choosing a dataset whose date format is a pentad one (YYYYPT), which the grid date format
    ''' list does not hold, fills the folder and prefix and keeps the grid date format chosen before.
    ''' </summary>
    <Fact>
    Public Sub ManyToManyDatasetWithPentadFormatKeepsGridFormat()
        Dim settings As New Dictionary(Of String, String) From {
            {"climatedatasetdefinitions.txt", String.Join(vbLf, "begin dataset default", "datasetname ""Test Rain""", "datatype ppt", "datadateformat YYYYMM", "end dataset",
                                                          "begin dataset", "datasetname ""Test Pentads""", "datatype ppt", "datafolder " & dir, "dataprefix p_", "datadateformat YYYYPT", "end dataset")}}
        Dim prefix As String = Nothing, format As Integer
        WithGeoCLIMSettings(settings, Sub() RunNestedForms(Sub() MainModule.Main(New String() {"bil2netcdf"}),
            Sub(f)
                Ctl(Of ComboBox)(f, "cmbGeoCLIMdataset").SelectedItem = "Test Pentads"
                prefix = Ctl(Of TextBox)(f, "txtGridPrefix").Text
                format = Ctl(Of ComboBox)(f, "cmbGridDateFormat").SelectedIndex
            End Sub))
        Assert.Equal("p_", prefix)
        Assert.Equal(7, format)
    End Sub

    ' ---- GeoCLIM export ----

    ''' <summary>
    ''' "exportfromgeoclim month|dekad LISTFILE": each "date|grid" line of the list whose grid exists
    ''' becomes one file, named YYYYMM for months and YYYYEK (dekad of the year) for dekads; a line
    ''' naming a missing grid is skipped.
    ''' </summary>
    <Theory>
    <InlineData("month", "2020/1", "2020/3", "rfe_mrg_202001.nc", "rfe_mrg_202003.nc", "days since 2020-3-1 00:00:00", 0, 30, "mm/month")>
    <InlineData("dekad", "2020/2/2", "2020/2/3", "rfe_mrg_202005.nc", "rfe_mrg_202006.nc", "days since 2020-2-21 00:00:00", 0, 8, "mm/dekad")>
    Public Sub GeoCLIMExportFromCommandLine(ByVal interval As String, ByVal date1 As String, ByVal date2 As String, ByVal name1 As String, ByVal name2 As String,
                                            ByVal units As String, ByVal rangeFrom As Single, ByVal rangeTo As Single, ByVal precipUnits As String)
        Dim outdir = Directory.CreateDirectory(Path.Combine(dir, "out")).FullName, lst = Path.Combine(dir, "geoclim.txt")
        File.WriteAllLines(lst, {date1 & "|" & Grid(dir, "a", 1), date1 & "|" & Path.Combine(dir, "gone.bil"), date2 & "|" & Grid(dir, "b", 21)})
        Dim msgs As New List(Of String)
        RunNestedForms(Sub() MainModule.Main(New String() {"exportfromgeoclim", interval, lst}),
            Sub(f)
                If f.Name = "frmNetCDFfromBil_GeoCLIM" Then
                    Ctl(Of TextBox)(f, "txtOutput").Text = outdir
                    Ctl(Of TextBox)(f, "txtGridMissingValFrom").Text = "-5"
                    Ctl(Of Button)(f, "bntOK").PerformClick()
                ElseIf f.Name = "frmNetCDFglobalInfo" Then
                    FillGlobalInfo(f, "Precipitation")
                Else
                    msgs.Add(MsgText(f))
                End If
            End Sub)
        Assert.Equal({"NetCDF files successfully made!"}, msgs)
        Assert.Equal({name1, name2}, Directory.GetFiles(outdir).Select(Function(p) Path.GetFileName(p)).OrderBy(Function(n) n))
        Dim second = Path.Combine(outdir, name2)
        Assert.Equal(Enumerable.Range(21, 6).Select(Function(v) CShort(v)), Values(Of Short)(second, "precip"))
        Assert.Equal(New Integer() {0}, Values(Of Integer)(second, "time"))
        Assert.Equal(units, Att(second, "time", "units"))
        Assert.Equal(New Single() {rangeFrom, rangeTo}, AttF(second, "time", "actual_range"))
        AssertAxes(second)
        Assert.Equal(precipUnits, Att(second, "precip", "units"))
        Assert.Equal("Test rain", Att(second, "", "title"))
    End Sub

    ' ---- the checks ----

    ''' <summary>
    ''' Many to 1: a list naming only a missing file and a .bil without a header is refused with a
    ''' message; a good list with the output in a folder that does not exist stops at "Error creating
    ''' netcdf file". Neither writes anything.
    ''' </summary>
    <Fact>
    Public Sub ManyToOneRefusesListWithoutGridAndMissingOutputFolder()
        Dim bad = Path.Combine(dir, "bad.lst"), good = Path.Combine(dir, "good.lst")
        File.WriteAllBytes(Path.Combine(dir, "nohdr.bil"), New Byte(11) {})
        File.WriteAllLines(bad, {Path.Combine(dir, "gone.bil") & "," & Path.Combine(dir, "nohdr.bil")})
        File.WriteAllLines(good, {Grid(dir, "g", 1)})
        Dim msgs As New List(Of String)
        For Each run In {({bad, Path.Combine(dir, "out.nc")}), ({good, Path.Combine(dir, "nofolder", "out.nc")})}
            RunNestedForms(Sub() Call New frmNetCDFfromBil().ShowDialog(),
                Sub(f)
                    If f.Name = "frmNetCDFfromBil" Then
                        Ctl(Of TextBox)(f, "txtListFile").Text = run(0)
                        Ctl(Of TextBox)(f, "txtOutputFile").Text = run(1)
                        Ctl(Of Button)(f, "btnConvert").PerformClick()
                    Else
                        msgs.Add(MsgText(f))
                    End If
                End Sub)
        Next
        Assert.Equal({"The list file did not contain a valid raster bil file in the first 2 rows. Exporting routine cannot continue", "Error creating netcdf file"}, msgs)
        Assert.Empty(Directory.GetFiles(dir, "*.nc", SearchOption.AllDirectories))
    End Sub

    ''' <summary>
    ''' Many to many and GeoCLIM export with an output folder that does not exist: the user is told and
    ''' the folder browser opens (closed here), and no file is made. Many to many checks the folder
    ''' before asking for the attributes, the export after.
    ''' </summary>
    <Fact>
    Public Sub MissingOutputFolderIsAskedForAndNothingWritten()
        Grid(dir, "rain_202001", 1)
        Dim lst = Path.Combine(dir, "geoclim.txt"), nofolder = Path.Combine(dir, "nofolder")
        File.WriteAllLines(lst, {"2020/1|" & Path.Combine(dir, "rain_202001.bil")})
        Dim seen As New List(Of String)
        Dim inspect = Sub(f As Form)
                          Select Case f.Name
                              Case "frmNetCDFfromBil_ManyNetCDF"
                                  Ctl(Of TextBox)(f, "txtDataFolder").Text = dir
                                  Ctl(Of TextBox)(f, "txtGridPrefix").Text = "rain_"
                                  Ctl(Of TextBox)(f, "txtGridSuffix").Text = ".bil"
                                  Ctl(Of ComboBox)(f, "cmbGridDateFormat").SelectedIndex = 7
                                  Ctl(Of ComboBox)(f, "cmbMonthFrom").Text = "01" : Ctl(Of ComboBox)(f, "cmbYearFrom").Text = "2020"
                                  Ctl(Of ComboBox)(f, "cmbMonthTo").Text = "01" : Ctl(Of ComboBox)(f, "cmbYearTo").Text = "2020"
                                  Ctl(Of TextBox)(f, "txtOutput").Text = nofolder
                                  Ctl(Of Button)(f, "bntOK").PerformClick()
                              Case "frmNetCDFfromBil_GeoCLIM"
                                  Ctl(Of TextBox)(f, "txtOutput").Text = nofolder
                                  Ctl(Of Button)(f, "bntOK").PerformClick()
                              Case "frmNetCDFglobalInfo"
                                  seen.Add(f.Name)
                                  FillGlobalInfo(f, "Precipitation")
                              Case Else
                                  seen.Add(MsgText(f))
                          End Select
                      End Sub
        WithGeoCLIMSettings(New Dictionary(Of String, String), Sub() RunNestedForms(Sub() MainModule.Main(New String() {"bil2netcdf"}), inspect))
        RunNestedForms(Sub() MainModule.Main(New String() {"exportfromgeoclim", "month", lst}), inspect)
        Dim asked = {"Please specify a valid output folder.", "Browse For Folder"}
        Assert.Equal(asked.Concat({"frmNetCDFglobalInfo"}).Concat(asked), seen)
        Assert.False(Directory.Exists(nofolder))
        Assert.Empty(Directory.GetFiles(dir, "*.nc", SearchOption.AllDirectories))
    End Sub

End Class
