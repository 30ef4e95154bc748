''' <summary>
''' The netCDF --> BIL jobs (1 to many, many to many, and the header readers), each started from
''' the main window and run through the forms' own buttons on netCDF files made here with ncgen.
''' </summary>
Public Class NetCDFToBilTests
    Inherits TempDirTest

    ' One float grid, 3 days-based time steps, 2 rows (lat 11, 10) by 3 columns (lon 20 to 21).
    ' The units text "0:0:0" and the empty comment are read as the file gives them.
    Private Const FloatCdl As String = "netcdf a {
dimensions: time = UNLIMITED ; lat = 2 ; lon = 3 ;
variables:
  double time(time) ; time:units = ""days since 2001-01-01 0:0:0"" ;
  float lat(lat) ; lat:units = ""degrees_north"" ; lat:actual_range = 10.f, 11.f ;
  float lon(lon) ; lon:units = ""degrees_east"" ; lon:actual_range = 20.f, 21.f ;
  float tmp(time, lat, lon) ; tmp:comment = """" ; tmp:missing_value = 3.4028235e+38f ;
  :title = ""made by the test"" ;
data:
  time = 0, 31, 59 ; lat = 11, 10 ; lon = 20, 20.5, 21 ;
  tmp = 1, 2, 3, 4, 5, 6,  11, 12, 13, 14, 15, 3.4028235e+38,  21.5, 22, 23, 24, 25, 26 ;
}"

    ' ---- helpers ----

    Private Function MakeNc(name As String, cdl As String) As String
        ' The CDL text is written next to the output so that ncgen, started in dir, finds both
        ' files by their bare relative names.
        File.WriteAllText(Path.Combine(dir, name & ".cdl"), cdl)
        Dim p = Process.Start(New ProcessStartInfo("ncgen", "-o " & name & " " & name & ".cdl") With {.WorkingDirectory = dir, .UseShellExecute = False})
        ' ExitCode can only be read once the process has ended. A CDL syntax error then fails
        ' here, not later as a missing file.
        p.WaitForExit()
        Assert.Equal(0, p.ExitCode)
        Return Path.Combine(dir, name)
    End Function

    ' A 1-step grid of the many-to-many jobs: lat 1, 0 (actual_range 0..1), lon 30, 32, 34.
    Private Shared Function OneStepCdl(type As String, missing As String, values As String) As String
        ' The type must match the missing literal's CDL suffix, such as short with "32767s" or
        ' float with "3.4028235e+38f". The six values fill the rows north first: "1, 2, 3, 4, 5,
        ' 32767" gives lat 1 = 1 2 3 and lat 0 = 4 5 missing.
        Return "netcdf b { dimensions: time = 1 ; lat = 2 ; lon = 3 ;
variables: double time(time) ; time:units = ""days since 2001-01-01 00:00:00"" ;
  float lat(lat) ; lat:actual_range = 0.f, 1.f ; float lon(lon) ; lon:actual_range = 30.f, 34.f ;
  " & type & " rfe(time, lat, lon) ; rfe:scale_factor = 0.1f ; rfe:add_offset = 5.f ; rfe:missing_value = " & missing & " ;
data: time = 0 ; lat = 1, 0 ; lon = 30, 32, 34 ; rfe = " & values & " ; }"
    End Function

    ''' <summary>
    ''' The search goes into nested containers. Index 0 throws if no control has that name, so a
    ''' renamed control fails the test at once. The result is Object, so callers set Text,
    ''' SelectedItem and similar through late binding.
    ''' </summary>
    Private Shared Function Ctl(f As Control, name As String) As Object
        Return f.Controls.Find(name, True)(0)
    End Function

    ' Runs work with f kept open: the helper's timers close every form they see, and a nested
    ' RunClosingForms would otherwise close the form that is being worked on.
    Private Shared Sub KeepOpen(f As Form, work As Action)
        ' Refusing every close request on f keeps it alive until work returns.
        Dim keep As FormClosingEventHandler = Sub(s, e) e.Cancel = True
        AddHandler f.FormClosing, keep
        Try
            work()
        Finally
            RemoveHandler f.FormClosing, keep
        End Try
    End Sub

    ' Shows the main window, clicks one of its buttons and runs work on the form that opens.
    Private Shared Sub FromMainWindow(button As String, work As Action(Of Form))
        ' Holds the first form the button opened, and is checked after the dialogs end.
        Dim opened As Form = Nothing
        Dim main As New frmMainAll
        Dim before = Application.OpenForms.Cast(Of Form).ToList()    ' left open by a failed test
        ' The outer run shows main modally. Its callback keeps main open and, inside, clicks the
        ' button in a second run whose callback receives the forms that appear.
        RunClosingForms(Sub() main.ShowDialog(),
                        Sub(m) KeepOpen(main, Sub() RunClosingForms(
                            Sub() CType(Ctl(main, button), Button).PerformClick(),
                            Sub(f)
                                ' Main, forms from before, and any form after the first are
                                ' skipped. Work therefore runs once, on the form the button
                                ' opened, and not on message boxes that work itself brings up.
                                If f Is main OrElse before.Contains(f) OrElse opened IsNot Nothing Then Return
                                opened = f
                                KeepOpen(f, Sub() work(f))
                            End Sub)))
        ' Fails when clicking the button opened no new form.
        Assert.NotNull(opened)
        ' Disposed here, as the finalizer of an undisposed dialog can fail when Mono unloads.
        opened.Dispose()
        ' Main is disposed too, for the same reason as the opened dialog.
        main.Dispose()
    End Sub

    ' Clicks a button; returns the texts of the message boxes and other forms that open meanwhile
    ' (a message box gives its message, another form its Name, the header viewer its text).
    Private Shared Function Click(f As Form, button As String) As List(Of String)
        Dim texts As New List(Of String)
        ' Forms already open, including f itself, are excluded both from the returned texts and
        ' from disposal.
        Dim before = Application.OpenForms.Cast(Of Form).ToList()
        ' Texts are added in the order the new forms are handed to the callback. The forms that
        ' the helper returns, minus the earlier ones, are disposed below.
        For Each o In RunClosingForms(Sub() CType(Ctl(f, button), Button).PerformClick(),
                                      Sub(n) If Not before.Contains(n) Then texts.Add(Describe(n))).Except(before)
            o.Dispose()
        Next
        Return texts
    End Function

    ''' <summary>
    ''' Three kinds of form are told apart, in this order: a form with a non-public instance field
    ''' msgbox_text, the header viewer, then anything else.
    ''' </summary>
    Private Shared Function Describe(o As Form) As String
        ' The field is looked up by reflection on the form's runtime type. Any form that declares
        ' it is treated as a message box.
        Dim msg = o.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        If msg IsNot Nothing Then Return CStr(msg.GetValue(o))
        ' The "header:" prefix makes an empty header show as exactly "header:", as the bad-file
        ' test expects.
        If TypeOf o Is frmNetCDFHeaderData Then Return "header:" & Ctl(o, "rctxtHeaderData").Text
        Return o.Name
    End Function

    ' Picks a file in the open-file dialog that the Browse button shows, as a user would.
    Private Shared Sub Browse(f As Form, button As String, file As String)
        ' Each form that appears while the button runs is passed to ChooseInFileDialog with the
        ' path to pick.
        RunClosingForms(Sub() CType(Ctl(f, button), Button).PerformClick(),
                        Sub(d) ChooseInFileDialog(d, file))
    End Sub

    Private Shared Sub AssertHdr(bil As String, nbits As String, nrows As String, ncols As String, xdim As String, ydim As String, ulx As String, uly As String)
        ' The .hdr is taken beside the bil file. Each line is split at single spaces into key and
        ' value, so a line without a space throws, and a repeated key makes ToDictionary throw.
        Dim h = File.ReadAllLines(Path.ChangeExtension(bil, ".hdr")).Select(Function(l) l.Split(" "c)).ToDictionary(Function(p) p(0), Function(p) p(1))
        ' Comparing all seven values as one array shows every mismatch in a single failure
        ' message.
        Assert.Equal({nbits, nrows, ncols, xdim, ydim, ulx, uly}, {h("nbits"), h("nrows"), h("ncols"), h("xdim"), h("ydim"), h("ulxmap"), h("ulymap")})
    End Sub

    Private Shared Function Singles(bil As String) As Single()
        Dim b = File.ReadAllBytes(bil)
        ' The bytes are read as 4-byte floats in the machine's byte order. The integer division
        ' drops a trailing partial value, so a 24-byte file gives 6 values.
        Return Enumerable.Range(0, b.Length \ 4).Select(Function(i) BitConverter.ToSingle(b, i * 4)).ToArray()
    End Function

    Private Shared Function Shorts(bil As String) As Short()
        Dim b = File.ReadAllBytes(bil)
        ' The same reading as Singles, with 2-byte values: an 8-byte file gives 4 shorts.
        Return Enumerable.Range(0, b.Length \ 2).Select(Function(i) BitConverter.ToInt16(b, i * 2)).ToArray()
    End Function

    Private Shared Function FileNames(folder As String) As String()
        ' An ordinal sort keeps the order independent of culture, so .bil comes before .hdr for
        ' each name.
        Return Directory.GetFiles(folder).Select(Function(p) Path.GetFileName(p)).OrderBy(Function(n) n, StringComparer.Ordinal).ToArray()
    End Function

    Private Shared Function Items(l As IEnumerable) As String()
        ' ListBox item and selected-item collections are non-generic, so they are cast to Object
        ' and converted with CStr.
        Return l.Cast(Of Object).Select(Function(o) CStr(o)).ToArray()
    End Function

    ' ---- the jobs ----

    <Fact>
    Public Sub OneToManyShowsHeaderListsAndWritesAMonthlyBilPerTimeStep()
        Dim nc = MakeNc("a.nc", FloatCdl)
        Dim outdir = Directory.CreateDirectory(Path.Combine(dir, "out")).FullName
        Dim shown As New List(Of String)
        FromMainWindow("btnnetcdf2bil",
            Sub(f)
                Assert.IsType(Of frmNetCDFtoBil)(f)
                Browse(f, "btnBowseNetCDF", nc)
                Assert.Equal(nc, Ctl(f, "txtNetCDF").Text)
                ' The header viewer opens first, so its text becomes shown(0).
                shown.AddRange(Click(f, "btnViewHeader"))
                ' The time unit has to be chosen before the lists are updated; otherwise the form
                ' asks for it.
                Ctl(f, "cmbTimeType").SelectedItem = "Month"
                shown.AddRange(Click(f, "btnUpdateTimeList"))
                Assert.Equal({"time", "lat", "lon", "tmp"}, Items(Ctl(f, "lstVars").Items))
                ' Only tmp, the gridded variable, comes preselected. The coordinate variables are
                ' listed but not selected.
                Assert.Equal({"tmp"}, Items(Ctl(f, "lstVars").SelectedItems))
                ' days 0, 31, 59 (+14) fall on 15 January, 15 February and 15 March
                Assert.Equal({"01/2001", "02/2001", "03/2001"}, Items(Ctl(f, "lstDates").Items))
                Ctl(f, "txtOutputFolder").Text = outdir
                Ctl(f, "txtMissing").Text = "-9999"
                shown.AddRange(Click(f, "btnOK"))
            End Sub)
        Dim header = shown(0)
        Assert.StartsWith("header:Read  3 dims,  4 vars,  1 global atts", header)
        ' 13 is the length of "degrees_north".
        Assert.Contains("units( 13): degrees_north", header)
        Assert.Contains("tmp (NC_FLOAT): time, lat, lon", header)
        ' 16 is the length of "made by the test".
        Assert.Contains("title( 16): made by the test", header)
        Assert.Equal("NetCDF data successfully exported to bils!", shown.Last())
        ' Two texts means updating the lists raised no message, only the header and the success
        ' box.
        Assert.Equal(2, shown.Count)
        Assert.Equal({"tmp200101.bil", "tmp200101.hdr", "tmp200102.bil", "tmp200102.hdr", "tmp200103.bil", "tmp200103.hdr"}, FileNames(outdir))
        ' The expected steps match range over gaps: xdim (21 - 20) / (3 - 1) = 0.5 and ydim (11 -
        ' 10) / (2 - 1) = 1. The upper-left corner is lon 20 and the northern lat 11.
        AssertHdr(Path.Combine(outdir, "tmp200102.bil"), "33", "2", "3", "0.5", "1", "20", "11")
        Assert.Equal(New Single() {1, 2, 3, 4, 5, 6}, Singles(Path.Combine(outdir, "tmp200101.bil")))
        ' The sixth value, the file's missing_value 3.4028235e+38, is written as the -9999 typed
        ' into txtMissing.
        Assert.Equal(New Single() {11, 12, 13, 14, 15, -9999}, Singles(Path.Combine(outdir, "tmp200102.bil")))
        Assert.Equal(New Single() {21.5, 22, 23, 24, 25, 26}, Singles(Path.Combine(outdir, "tmp200103.bil")))
    End Sub

    ' Sets the grid and output boxes of the many-to-many form; the date combos are set by the caller.
    Private Shared Sub SetManyToMany(f As Form, gridPrefix As String, gridFormat As Integer, outdir As String, outFormat As Integer)
        ' The grids are looked for in the parent of outdir, which is dir, where MakeNc wrote them.
        ' Callers therefore pass dir\out.
        Ctl(f, "txtGridFolder").Text = Path.GetDirectoryName(outdir)
        Ctl(f, "txtGridPrefix").Text = gridPrefix
        Ctl(f, "txtGridSuffix").Text = ".nc"
        ' The index selects an entry of the combo's date-format list; callers give its meaning in
        ' their own comments.
        Ctl(f, "cmbGridDateFormat").SelectedIndex = gridFormat
        Ctl(f, "txtOutputFolder").Text = outdir
        Ctl(f, "txtOutputPrefix").Text = "out"
        Ctl(f, "txtOutputSuffix").Text = ".bil"
        Ctl(f, "cmbOutputDateFormat").SelectedIndex = outFormat
        Ctl(f, "txtOutputMissing").Text = "-9999"
    End Sub

    <Fact>
    Public Sub ManyToManyMonthlyWritesOneBilPerMonthFileFound()
        ' Only January and March exist, so February in the requested range is skipped and the
        ' count is 2.
        MakeNc("rfe200101.nc", OneStepCdl("short", "32767s", "1, 2, 3, 4, 5, 32767"))
        MakeNc("rfe200103.nc", OneStepCdl("short", "32767s", "10, 20, 30, 40, 50, 60"))
        Dim outdir = Directory.CreateDirectory(Path.Combine(dir, "out")).FullName
        Dim shown As List(Of String) = Nothing
        FromMainWindow("btnManyNetCDF2Bil",
            Sub(f)
                Assert.IsType(Of frmNetCDFtoBil_ManyNetCDF)(f)
                SetManyToMany(f, "rfe", 7, outdir, 8)    ' grids YYYYMM, output YYMM
                Ctl(f, "cmbMonthFrom").Text = "01" : Ctl(f, "cmbYearFrom").Text = "2001"
                Ctl(f, "cmbMonthTo").Text = "03" : Ctl(f, "cmbYearTo").Text = "2001"
                shown = Click(f, "bntOK")
            End Sub)
        Assert.Equal({"2 bil files successfully generated from netCDF files!"}, shown)
        ' Under the YYMM format, 2001 and month 01 give "0101".
        Assert.Equal({"out0101.bil", "out0101.hdr", "out0103.bil", "out0103.hdr"}, FileNames(outdir))
        ' For the one-step grid, lon 30 to 34 over 3 columns gives xdim 2, and lat 0 to 1 over 2
        ' rows gives ydim 1 with the upper edge at 1.
        AssertHdr(Path.Combine(outdir, "out0101.bil"), "16", "2", "3", "2", "1", "30", "1")
        ' the packed values as stored (scale_factor and add_offset are not applied); 32767 is missing
        Assert.Equal(New Short() {1, 2, 3, 4, 5, -9999}, Shorts(Path.Combine(outdir, "out0101.bil")))
        ' With scale 0.1 and offset 5 the first value would be 6, but the stored 10 is expected.
        Assert.Equal(New Short() {10, 20, 30, 40, 50, 60}, Shorts(Path.Combine(outdir, "out0103.bil")))
    End Sub

    <Fact>
    Public Sub Netcdf2bilModeConvertsDekadalFloatFiles()
        MakeNc("dek2001011.nc", OneStepCdl("float", "3.4028235e+38f", "1.5, 2, 3, 4, 5, 6"))
        MakeNc("dek2001012.nc", OneStepCdl("float", "3.4028235e+38f", "-7.25, 8, 3.4028235e+38, 10, 11, 12"))
        Dim outdir = Directory.CreateDirectory(Path.Combine(dir, "out")).FullName
        Dim shown As New List(Of String)
        ' Forms open before Main is called are ignored by the callback below.
        Dim before = Application.OpenForms.Cast(Of Form).ToList()
        ' The "netcdf2bil" argument opens the many-to-many form straight away, without the main
        ' window.
        RunClosingForms(Sub() MainModule.Main({"netcdf2bil"}),
            Sub(f)
                ' Only the new many-to-many form is worked on; any other form is left to the
                ' helper.
                If Not TypeOf f Is frmNetCDFtoBil_ManyNetCDF OrElse before.Contains(f) Then Return
                KeepOpen(f, Sub()
                                SetManyToMany(f, "dek", 0, outdir, 1)    ' grids YYYYMMK, output YYYYEK
                                ' Dekads 1 and 2 of January 2001 match the files dek2001011.nc and
                                ' dek2001012.nc.
                                Ctl(f, "cmbDekadFrom").Text = "1" : Ctl(f, "cmbMonthFrom").Text = "01" : Ctl(f, "cmbYearFrom").Text = "2001"
                                Ctl(f, "cmbDekadTo").Text = "2" : Ctl(f, "cmbMonthTo").Text = "01" : Ctl(f, "cmbYearTo").Text = "2001"
                                shown.AddRange(Click(f, "bntOK"))
                            End Sub)
            End Sub)
        Assert.Equal({"2 bil files successfully generated from netCDF files!"}, shown)
        ' The output names end in 01 and 02, the two dekads converted.
        Assert.Equal({"out200101.bil", "out200101.hdr", "out200102.bil", "out200102.hdr"}, FileNames(outdir))
        AssertHdr(Path.Combine(outdir, "out200102.bil"), "33", "2", "3", "2", "1", "30", "1")
        Assert.Equal(New Single() {1.5, 2, 3, 4, 5, 6}, Singles(Path.Combine(outdir, "out200101.bil")))
        ' The negative -7.25 is kept, and only the float missing value becomes -9999.
        Assert.Equal(New Single() {-7.25, 8, -9999, 10, 11, 12}, Singles(Path.Combine(outdir, "out200102.bil")))
    End Sub

    <Fact>
    Public Sub ReadHeaderShowsDimensionsAttributesAndVariables()
        Dim nc = MakeNc("a.nc", FloatCdl)
        Dim shown As List(Of String) = Nothing
        FromMainWindow("btnReadNetCDFheader",
            Sub(f)
                Assert.IsType(Of frmReadNetCDFheader)(f)
                Browse(f, "btnBowseNetCDF", nc)
                shown = Click(f, "btnViewHeader")
            End Sub)
        ' Single also asserts that clicking opened exactly one form.
        Dim header = shown.Single()
        Assert.StartsWith("header:Read  3 dims,  4 vars,  1 global atts, and an unlimited dimension of  0.", header)
        ' time is declared UNLIMITED, yet its length is 3, the number of records written.
        Assert.Contains(" 0 time =  3 ;" & vbCrLf & " 1 lat =  2 ;" & vbCrLf & " 2 lon =  3 ;", header)
        Assert.Contains("units( 13): degrees_north", header)
        ' 27 is the length of "days since 2001-01-01 0:0:0", taken as stored.
        Assert.Contains("units( 27): days since 2001-01-01 0:0:0", header)
        ' Each element of the attribute is listed with its index: 10 at 0 and 11 at 1.
        Assert.Contains("actual_range( 2): " & vbCrLf & "       0:  10" & vbCrLf & "       1:  11", header)
        Assert.Contains("tmp (NC_FLOAT): time, lat, lon", header)
    End Sub

    <Fact>
    Public Sub ReadHeaderTakesCapitalisedTimeUnits()
        ' Only the case of the unit changes, so the text keeps the same length of 27.
        Dim nc = MakeNc("a.nc", FloatCdl.Replace("days since", "Days since"))
        Dim shown As List(Of String) = Nothing
        FromMainWindow("btnReadNetCDFheader",
            Sub(f)
                ' The path is typed into the box instead of browsed, which the header form also
                ' accepts.
                Ctl(f, "txtNetCDF").Text = nc
                shown = Click(f, "btnViewHeader")
            End Sub)
        Assert.Contains("units( 27): Days since 2001-01-01 0:0:0", shown.Single())
    End Sub

    <Fact>
    Public Sub OneToManyHourlyShortGridsAreNamedByHourAndKeepPackedValues()
        ' The time values are hours: 30 hours after midnight of 2001-01-01 is 06:00 on 2 January.
        Dim nc = MakeNc("h.nc", "netcdf h { dimensions: time = 2 ; lat = 2 ; lon = 2 ;
variables: double time(time) ; time:units = ""hours since 2001-01-01 00:00:00"" ;
  float lat(lat) ; lat:actual_range = 0.f, 1.f ; float lon(lon) ; lon:actual_range = 30.f, 32.f ;
  short rain(time, lat, lon) ; rain:scale_factor = 0.1f ; rain:add_offset = 0.f ; rain:_FillValue = 32767s ;
data: time = 0, 30 ; lat = 1, 0 ; lon = 30, 32 ; rain = 1, 2, 3, 4, 5, 32767, -3, 200 ; }")
        Dim outdir = Directory.CreateDirectory(Path.Combine(dir, "out")).FullName
        FromMainWindow("btnnetcdf2bil",
            Sub(f)
                Browse(f, "btnBowseNetCDF", nc)
                Ctl(f, "cmbTimeType").SelectedItem = "Hour"
                ' An empty result means updating the lists raised no message box.
                Assert.Empty(Click(f, "btnUpdateTimeList"))
                Assert.Equal({"2001/01/01:00", "2001/01/02:06"}, Items(Ctl(f, "lstDates").Items))
                Ctl(f, "txtOutputFolder").Text = outdir
                Ctl(f, "txtMissing").Text = "-9999"
                Click(f, "btnOK")
            End Sub)
        ' The hourly names are the variable plus YYYYMMDDHH of each step.
        Assert.Equal({"rain2001010100.bil", "rain2001010100.hdr", "rain2001010206.bil", "rain2001010206.hdr"}, FileNames(outdir))
        ' lon 30 to 32 over 2 columns gives xdim 2; lat 0 to 1 gives ydim 1 with the upper edge at
        ' 1.
        AssertHdr(Path.Combine(outdir, "rain2001010206.bil"), "16", "2", "2", "2", "1", "30", "1")
        Assert.Equal(New Short() {1, 2, 3, 4}, Shorts(Path.Combine(outdir, "rain2001010100.bil")))
        ' The _FillValue 32767 becomes -9999, while -3 and 200 stay as stored, unscaled.
        Assert.Equal(New Short() {5, -9999, -3, 200}, Shorts(Path.Combine(outdir, "rain2001010206.bil")))
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub OneToManyConvertsATypedFileNameAsABrowsedOne(browseFirst As Boolean)
        Dim browsed = MakeNc("a.nc", FloatCdl)
        ' The typed file differs in its 1990 epoch and in a first value of 7 in the third step, so
        ' its output can be told apart from the browsed file's.
        Dim typed = MakeNc("b.nc", FloatCdl.Replace("2001-01-01", "1990-01-01").Replace("21.5", "7"))
        Dim outdir = Directory.CreateDirectory(Path.Combine(dir, "out")).FullName
        Dim shown As List(Of String) = Nothing
        FromMainWindow("btnnetcdf2bil",
            Sub(f)
                If browseFirst Then Browse(f, "btnBowseNetCDF", browsed)
                ' Typing replaces any browsed path, and the lists and output must follow the typed
                ' file.
                Ctl(f, "txtNetCDF").Text = typed
                Ctl(f, "cmbTimeType").SelectedItem = "Month"
                Click(f, "btnUpdateTimeList")
                Assert.Equal({"01/1990", "02/1990", "03/1990"}, Items(Ctl(f, "lstDates").Items))
                Ctl(f, "txtOutputFolder").Text = outdir
                Ctl(f, "txtMissing").Text = "-9999"
                shown = Click(f, "btnOK")
            End Sub)
        Assert.Equal({"NetCDF data successfully exported to bils!"}, shown)
        Assert.Equal({"tmp199001.bil", "tmp199001.hdr", "tmp199002.bil", "tmp199002.hdr", "tmp199003.bil", "tmp199003.hdr"}, FileNames(outdir))
        ' A first value of 7 instead of 21.5 proves the data came from the typed file.
        Assert.Equal(New Single() {7, 22, 23, 24, 25, 26}, Singles(Path.Combine(outdir, "tmp199003.bil")))
    End Sub

    ' A file that isn't netCDF is reported when the lists are updated, and they stay empty.
    <Fact>
    Public Sub OneToManyReportsAFileThatIsNotNetCDF()
        File.WriteAllText(Path.Combine(dir, "x.nc"), "not netCDF")
        FromMainWindow("btnnetcdf2bil",
            Sub(f)
                Ctl(f, "txtNetCDF").Text = Path.Combine(dir, "x.nc")
                Ctl(f, "cmbTimeType").SelectedItem = "Month"
                ' Only the fact that a message appears is checked, not its text.
                Assert.NotEmpty(Click(f, "btnUpdateTimeList"))
                Assert.Empty(Items(Ctl(f, "lstVars").Items))
            End Sub)
    End Sub

    <Fact>
    Public Sub OneToManyHourOutputAddsDaysSinceValuesAsDays()
        Dim nc = MakeNc("a.nc", FloatCdl)
        Dim outdir = Directory.CreateDirectory(Path.Combine(dir, "out")).FullName
        FromMainWindow("btnnetcdf2bil",
            Sub(f)
                Browse(f, "btnBowseNetCDF", nc)
                Ctl(f, "cmbTimeType").SelectedItem = "Hour"
                Click(f, "btnUpdateTimeList")
                ' days 0, 31, 59 since 2001-01-01
                Assert.Equal({"2001/01/01:00", "2001/02/01:00", "2001/03/01:00"}, Items(Ctl(f, "lstDates").Items))
                Ctl(f, "txtOutputFolder").Text = outdir
                Ctl(f, "txtMissing").Text = "-9999"
                Click(f, "btnOK")
            End Sub)
        Assert.Equal({"tmp2001010100.bil", "tmp2001010100.hdr", "tmp2001020100.bil", "tmp2001020100.hdr", "tmp2001030100.bil", "tmp2001030100.hdr"}, FileNames(outdir))
        ' The second step, day 31, is named 2001020100 and keeps the missing cell as -9999.
        Assert.Equal(New Single() {11, 12, 13, 14, 15, -9999}, Singles(Path.Combine(outdir, "tmp2001020100.bil")))
    End Sub

    ' Time units that give a date alone mean midnight of that date, in both netCDF --> Bil forms.
    <Fact>
    Public Sub TimeUnitsWithADateAloneStartAtMidnight()
        ' Removing " 0:0:0" leaves the units "days since 2001-01-01", with no time of day.
        Dim nc = MakeNc("a.nc", FloatCdl.Replace(" 0:0:0", ""))
        FromMainWindow("btnnetcdf2bil",
            Sub(f)
                Browse(f, "btnBowseNetCDF", nc)
                Ctl(f, "cmbTimeType").SelectedItem = "Hour"
                Assert.Empty(Click(f, "btnUpdateTimeList"))
                Assert.Equal({"2001/01/01:00", "2001/02/01:00", "2001/03/01:00"}, Items(Ctl(f, "lstDates").Items))
            End Sub)
        ' The many-to-many grid is also given time units with the date alone.
        MakeNc("rfe200101.nc", OneStepCdl("short", "32767s", "1, 2, 3, 4, 5, 6").Replace(" 00:00:00", ""))
        Dim outdir = Directory.CreateDirectory(Path.Combine(dir, "out")).FullName
        Dim shown As List(Of String) = Nothing
        FromMainWindow("btnManyNetCDF2Bil",
            Sub(f)
                SetManyToMany(f, "rfe", 7, outdir, 8)
                Ctl(f, "cmbMonthFrom").Text = "01" : Ctl(f, "cmbYearFrom").Text = "2001"
                Ctl(f, "cmbMonthTo").Text = "01" : Ctl(f, "cmbYearTo").Text = "2001"
                shown = Click(f, "bntOK")
            End Sub)
        ' Only the January file exists, so one bil is made.
        Assert.Equal({"1 bil files successfully generated from netCDF files!"}, shown)
    End Sub

    ' ---- the error paths the forms check ----

    <Fact>
    Public Sub AFileThatIsNotNetCDFGivesTheLibraryErrorAndAnEmptyHeader()
        Dim bad = Path.Combine(dir, "bad.nc")
        File.WriteAllText(bad, "this is not a netCDF file")
        ' Both forms use the same control names for the file box and the header button.
        For Each button In {"btnnetcdf2bil", "btnReadNetCDFheader"}
            Dim shown As List(Of String) = Nothing
            FromMainWindow(button, Sub(f)
                                       Ctl(f, "txtNetCDF").Text = bad
                                       shown = Click(f, "btnViewHeader")
                                   End Sub)
            ' The netCDF library's error comes first, then an empty header viewer.
            Assert.Equal({"error:NetCDF: Unknown file format", "header:"}, shown)
        Next
    End Sub

    <Fact>
    Public Sub OneToManyAsksForTheTimeUnitAndForAVariable()
        Dim nc = MakeNc("a.nc", FloatCdl)
        Dim outdir = Directory.CreateDirectory(Path.Combine(dir, "out")).FullName
        FromMainWindow("btnnetcdf2bil",
            Sub(f)
                Browse(f, "btnBowseNetCDF", nc)
                ' With no time unit selected, the date list stays empty.
                Assert.Equal({"Please select output time units"}, Click(f, "btnUpdateTimeList"))
                Assert.Empty(Items(Ctl(f, "lstDates").Items))
                Ctl(f, "cmbTimeType").SelectedItem = "Month"
                Click(f, "btnUpdateTimeList")
                ' Clearing the preselected tmp leaves no variable to export.
                Ctl(f, "lstVars").ClearSelected()
                Ctl(f, "txtOutputFolder").Text = outdir
                Assert.Equal({"Please select a variable to export"}, Click(f, "btnOK"))
            End Sub)
        ' Neither refusal wrote any file.
        Assert.Empty(Directory.GetFiles(outdir))
    End Sub

    <Fact>
    Public Sub ManyToManyAsksForDatesAndReportsWhenNoFileHoldsThem()
        MakeNc("rfe200101.nc", OneStepCdl("short", "32767s", "1, 2, 3, 4, 5, 6"))
        Dim outdir = Directory.CreateDirectory(Path.Combine(dir, "out")).FullName
        FromMainWindow("btnManyNetCDF2Bil",
            Sub(f)
                ' Output format 7 is the same as the grid format here; only the dates matter in
                ' this test.
                SetManyToMany(f, "rfe", 7, outdir, 7)
                ' The date combos are still blank, so the form asks for them.
                Assert.Equal({"Please specify the dates to convert."}, Click(f, "bntOK"))
                Ctl(f, "cmbMonthFrom").Text = "05" : Ctl(f, "cmbYearFrom").Text = "2001"
                Ctl(f, "cmbMonthTo").Text = "06" : Ctl(f, "cmbYearTo").Text = "2001"
                ' May and June 2001 have no matching file, so the count is 0.
                Assert.Equal({"0 netCDF files matching the specifications were found. No bil files successfully made"}, Click(f, "bntOK"))
            End Sub)
        Assert.Empty(Directory.GetFiles(outdir))
    End Sub

End Class
