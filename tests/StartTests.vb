''' <summary>
''' Checks how MainModule.Main picks its first window from its arguments, by running it through
''' RunClosingForms and inspecting the forms that come back, with a callback that collects each
''' form's button captions. No argument opens the main window with six buttons, and bil2netcdf and
''' netcdf2bil open their own forms first. An export command with too few arguments, or with a list
''' file that does not exist, yields one form that is not the GeoCLIM export form.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub MainWithNoArgumentOpensMainWindowWithItsButtons()
        Dim texts As New List(Of String)
        Dim forms = RunClosingForms(Sub() MainModule.Main(New String() {}),
                                    Sub(f) texts.AddRange(f.Controls.Cast(Of Control).OfType(Of Button).Select(Function(b) b.Text)))
        Assert.Equal("frmMainAll", forms.Single().Name)
        Assert.Contains("netCDF --> Bil (1 to many)", texts)
        Assert.Contains("Bil --> netCDF (many to 1)", texts)
        Assert.Equal(6, texts.Count)
    End Sub

    <Theory>
    <InlineData("bil2netcdf", "frmNetCDFfromBil_ManyNetCDF")>
    <InlineData("netcdf2bil", "frmNetCDFtoBil_ManyNetCDF")>
    Public Sub EachModeOpensItsForm(ByVal mode As String, ByVal formName As String)
        Dim forms = RunClosingForms(Sub() MainModule.Main(New String() {mode}))
        Assert.Equal(formName, forms.First().Name)
    End Sub

    <Fact>
    Public Sub ExportWithTooFewArgumentsOrNoListFileShowsErrorAndEnds()
        Dim forms = RunClosingForms(Sub() MainModule.Main(New String() {"exportfromgeoclim", "dekad"}))
        Assert.Single(forms)
        Assert.NotEqual("frmNetCDFfromBil_GeoCLIM", forms(0).Name)
        forms = RunClosingForms(Sub() MainModule.Main(New String() {"exportfromgeoclim", "month", "/nonexistent/list.txt"}))
        Assert.Single(forms)
        Assert.NotEqual("frmNetCDFfromBil_GeoCLIM", forms(0).Name)
    End Sub

End Class
