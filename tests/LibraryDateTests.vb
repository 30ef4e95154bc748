''' <summary>
''' DateFunctions of the library: dekads (three per month: 1-10, 11-20, 21-end), days, months and
''' dates in file and path names. The library has no pentad functions.
''' </summary>
Public Class LibraryDateTests

    ''' <summary>
    ''' Builds a DekDate from dekad, month and year in that order; it is used for both inputs and
    ''' expected values, so MakeDekDate's own checks apply to both.
    ''' </summary>
    Private Shared Function K(ByVal dek As Integer, ByVal mon As Integer, ByVal yr As Integer) As gisTypes.DekDate
        Return DateFunctions.MakeDekDate(dek, mon, yr)
    End Function

    ''' <summary>
    ''' Builds a day date from day, month and year, in the same argument order as K.
    ''' </summary>
    Private Shared Function D(ByVal day As Integer, ByVal mon As Integer, ByVal yr As Integer) As gisTypes.ADate
        Return DateFunctions.MakeDayDate(day, mon, yr)
    End Function

    ''' <summary>
    ''' Each dekad step moves 1, 2, 3 within a month and then rolls to dekad 1 of the next month.
    ''' For example, dekad 3 of November 2020 plus 1 is dekad 1 of December, and plus 2 is dekad 2
    ''' of December.
    ''' </summary>
    <Theory>
    <InlineData(3, 11, 2020, 2, 2, 12, 2020)>
    <InlineData(3, 12, 2020, 1, 1, 1, 2021)>
    <InlineData(1, 1, 2020, 40, 2, 2, 2021)>   ' 36 dekads are a year, then 4 more
    Public Sub AddDekadsCarriesIntoMonthsAndYears(ByVal dk As Integer, ByVal m As Integer, ByVal y As Integer, ByVal n As Integer, ByVal ek As Integer, ByVal em As Integer, ByVal ey As Integer)
        Assert.Equal(K(ek, em, ey), DateFunctions.AddDekads(K(dk, m, y), n))
        ' Subtract2Dekads takes the later date first and gives the positive count, which undoes
        ' AddDekads.
        Assert.Equal(n, DateFunctions.Subtract2Dekads(K(ek, em, ey), K(dk, m, y)))
    End Sub

    ''' <summary>
    ''' Borrowing runs backwards through 3, 2, 1 of each month. Dekad 2 of March 2021 minus 5 goes
    ''' to dekad 1 of March, then dekads 3, 2 and 1 of February, and ends at dekad 3 of January.
    ''' </summary>
    <Theory>
    <InlineData(1, 1, 2020, 2, 2, 12, 2019)>
    <InlineData(2, 3, 2021, 5, 3, 1, 2021)>
    Public Sub SubtractDekadsBorrowsFromMonthsAndYears(ByVal dk As Integer, ByVal m As Integer, ByVal y As Integer, ByVal n As Integer, ByVal ek As Integer, ByVal em As Integer, ByVal ey As Integer)
        Assert.Equal(K(ek, em, ey), DateFunctions.SubtractDekads(K(dk, m, y), n))
    End Sub

    ''' <summary>
    ''' The dekad of the year is (month - 1) * 3 + dekad. For 15 February that is 3 + 2 = 5, and for
    ''' 31 December it is 33 + 3 = 36.
    ''' </summary>
    <Theory>
    <InlineData(15, 2, 2021, 2, 2, 5)>
    <InlineData(21, 2, 2023, 3, 2, 6)>
    <InlineData(29, 2, 2024, 3, 2, 6)>
    <InlineData(1, 3, 2024, 1, 3, 7)>
    <InlineData(31, 12, 2023, 3, 12, 36)>
    Public Sub DayFallsInItsDekadOfMonthAndYear(ByVal day As Integer, ByVal m As Integer, ByVal y As Integer, ByVal ek As Integer, ByVal em As Integer, ByVal ofYear As Integer)
        Assert.Equal(K(ek, em, y), DateFunctions.YMD2YMK(D(day, m, y)))
        ' YMK2EK and EK2YMK are checked as inverses on the same dekad, and the year is passed in
        ' separately.
        Assert.Equal(ofYear, DateFunctions.YMK2EK(K(ek, em, y)))
        Assert.Equal(K(ek, em, y), DateFunctions.EK2YMK(ofYear, y))
    End Sub

    ' The average count gives February's third dekad 8 days in every year.
    <Theory>
    <InlineData(3, 2, 2024, 21, 29, 9, 8)>
    <InlineData(3, 2, 2023, 21, 28, 8, 8)>
    <InlineData(3, 4, 2021, 21, 30, 10, 10)>
    <InlineData(3, 1, 2021, 21, 31, 11, 11)>
    <InlineData(2, 1, 2021, 11, 20, 10, 10)>
    Public Sub DekadStartEndAndLength(ByVal dk As Integer, ByVal m As Integer, ByVal y As Integer, ByVal first As Integer, ByVal last As Integer, ByVal days As Integer, ByVal avg As Integer)
        Dim s, e As gisTypes.ADate
        ' Start and end come back through the ByRef arguments s and e. The third dekad ends on the
        ' month's last day, so leap years move its end date.
        DateFunctions.GetDekadStartAndEndDays(K(dk, m, y), s, e)
        Assert.Equal(D(first, m, y), s)
        Assert.Equal(D(last, m, y), e)
        ' The real length is end - start + 1. For example, 29 - 21 + 1 = 9 for February 2024,
        ' while the average length on the next line stays 8.
        Assert.Equal(days, DateFunctions.GetNumDaysInDekad(K(dk, m, y)))
        Assert.Equal(avg, DateFunctions.GetAvgNumDaysInDekad(K(dk, m, y)))
    End Sub

    <Theory>
    <InlineData(28, 2, 2023, 1, 1, 3, 2023)>
    <InlineData(28, 2, 2024, 1, 29, 2, 2024)>
    <InlineData(31, 12, 2020, 1, 1, 1, 2021)>
    <InlineData(20, 1, 2021, 45, 6, 3, 2021)>
    Public Sub AddDaysAndBack(ByVal day As Integer, ByVal m As Integer, ByVal y As Integer, ByVal n As Integer, ByVal ed As Integer, ByVal em As Integer, ByVal ey As Integer)
        ' Adding days crosses month ends with the real month lengths. 20 January plus 11 days is
        ' 31 January, plus 28 more is 28 February, and plus 6 more is 6 March, 45 days in all.
        Assert.Equal(D(ed, em, ey), DateFunctions.AddDays(D(day, m, y), n))
        Assert.Equal(D(day, m, y), DateFunctions.SubtractDays(D(ed, em, ey), n))
        Assert.Equal(n, DateFunctions.Subtract2Days(D(ed, em, ey), D(day, m, y)))
        ' Subtract2Days is signed: with the earlier date first, the result is negative.
        Assert.Equal(-n, DateFunctions.Subtract2Days(D(day, m, y), D(ed, em, ey)))
    End Sub

    <Fact>
    Public Sub DayOfYearAndLeapYears()
        ' DMY2JulianDate is the day of the year. For 1 March 2024 that is 31 + 29 + 1 = 61, one
        ' more than in 2023.
        Assert.Equal(New Integer() {61, 60, 366}, New Integer() {DateFunctions.DMY2JulianDate(D(1, 3, 2024)), DateFunctions.DMY2JulianDate(D(1, 3, 2023)), DateFunctions.DMY2JulianDate(D(31, 12, 2024))})
        ' JdaytoDMY takes the leap flag as its own argument, separate from the year, so day 60 is
        ' 29 February only when the flag is True.
        Assert.Equal(D(29, 2, 2024), DateFunctions.JdaytoDMY(60, True, 2024))
        Assert.Equal(D(1, 3, 2023), DateFunctions.JdaytoDMY(60, False, 2023))
        ' Century years are leap years only when divisible by 400, so 1900 is not a leap year and
        ' 2000 is.
        Assert.Equal(New Boolean() {False, True, True, False}, {1900, 2000, 2024, 2023}.Select(Function(yr) DateFunctions.IsLeapYear(yr)).ToArray())
    End Sub

    <Fact>
    Public Sub MonthArithmetic()
        Dim nov2020 As New gisTypes.MonthDate With {.Month = 11, .Year = 2020}
        Dim feb2021 As New gisTypes.MonthDate With {.Month = 2, .Year = 2021}
        Assert.Equal(feb2021, DateFunctions.AddMonths(nov2020, 3))
        Assert.Equal(nov2020, DateFunctions.SubtractMonths(feb2021, 3))
        ' Going back 27 months from March 2021, 24 months reaches March 2019 and 3 more reach
        ' December 2018.
        Assert.Equal(New gisTypes.MonthDate With {.Month = 12, .Year = 2018}, DateFunctions.SubtractMonths(New gisTypes.MonthDate With {.Month = 3, .Year = 2021}, 27))
        ' Dekad 1 of March against dekad 3 of November still gives 4 whole months, so here the
        ' dekads do not change the count.
        Assert.Equal(4, DateFunctions.Subtract2Months(K(1, 3, 2021), K(3, 11, 2020)))
    End Sub

    <Theory>
    <InlineData("d:\data\*yyyy*\rain", "d:\data\2021\rain")>
    <InlineData("d:\data\*YY*\rain", "d:\data\21\rain")>
    <InlineData("d:\data\*xx*\rain", "d:\data\\rain")>    ' unknown tag: dropped
    <InlineData("d:\data\rain", "d:\data\rain")>
    Public Sub YearGoesIntoPath(ByVal pattern As String, ByVal expected As String)
        ' The tag between asterisks is swapped for the year in a form that follows its letters:
        ' four digits for yyyy and two for YY. A path with no tag comes back unchanged.
        Assert.Equal(expected, DateFunctions.PutYearInPathDateFormat(pattern, 2021))
    End Sub

    ' Dekad 2 of March 2021 is dekad 8 of the year.
    <Theory>
    <InlineData("YYYYMMK", "r2021032.bil")>
    <InlineData("yyyymk", "r202132.bil")>
    <InlineData("YYYYEK", "r202108.bil")>
    <InlineData("YYYYE", "r20218.bil")>
    <InlineData("YYMMK", "r21032.bil")>
    <InlineData("EK", "r08.bil")>
    <InlineData("K", "r8.bil")>
    <InlineData("N/A", "r.bil")>
    Public Sub DekadFileNames(ByVal format As String, ByVal expected As String)
        ' The format letters set both the fields and their padding. MM and EK pad to two digits,
        ' while m, K and E do not, so dekad 8 of the year is written as 08 or as 8. A format that
        ' is not recognised gives an empty date part between the prefix and the suffix.
        Assert.Equal(expected, DateFunctions.MakeDekadDateFileName(format, K(2, 3, 2021), "r", ".bil"))
    End Sub

    <Fact>
    Public Sub MonthAndDayFileNames()
        Dim mar2021 As New gisTypes.MonthDate With {.Month = 3, .Year = 2021}
        ' YYM writes the two-digit year followed by an unpadded month, so March 2021 becomes 213.
        Assert.Equal(New String() {"r202103.bil", "r213.bil", "r03.bil"},
                     {"YYYYMM", "YYM", "MM"}.Select(Function(f) DateFunctions.MakeMonthDateFileName(f, mar2021, "r", ".bil")).ToArray())
        ' J is the unpadded day of the year and JJJ the padded one; for 5 February this is 31 + 5
        ' = 36. M and D are unpadded month and day.
        Assert.Equal(New String() {"r202136.bil", "r2021036.bil", "r210205.bil", "r202125.bil", "r.bil"},
                     {"YYYYJ", "YYYYJJJ", "YYMMDD", "YYYYMD", "other"}.Select(Function(f) DateFunctions.MakeDateFileName(f, D(5, 2, 2021), "r", ".bil")).ToArray())
    End Sub

    <Theory>
    <InlineData("/data/r2021032.bil", "YYYYMMK", 2, 3, 2021)>
    <InlineData("r21032.bil", "YYMMK", 2, 3, 2021)>
    <InlineData("r202108.bil", "YYYYEK", 2, 3, 2021)>
    <InlineData("r9836.bil", "YYEK", 3, 12, 1998)>   ' two-digit years from 30 up are 19xx
    Public Sub DekadReadBackFromFileName(ByVal name As String, ByVal format As String, ByVal ek As Integer, ByVal em As Integer, ByVal ey As Integer)
        ' The directory is stripped from the name, and the date is read after the prefix "r"
        ' according to the format. In YYEK the value 36 is the dekad of the year, which is dekad 3
        ' of December.
        Assert.Equal(K(ek, em, ey), DateFunctions.GetDekadFromFileName(name, format, "r"))
    End Sub

    <Fact>
    Public Sub FileNameTooShortForItsFormatShowsAMessage()
        ' "r20.bil" has fewer characters than YYYYMMK needs, and the call opens exactly one form
        ' for it.
        Dim forms = RunClosingForms(Sub() DateFunctions.GetDekadFromFileName("r20.bil", "YYYYMMK", "r"))
        Assert.Single(forms)
    End Sub

End Class

''' <summary>
''' DataUtilities: joins of attribute tables held in memory, and a map column read through a join.
''' </summary>
Public Class LibraryDataTests

    ''' <summary>
    ''' Each column spec is "name:Type", and the type is looked up as a System type. The rows are
    ''' added in the order they are given.
    ''' </summary>
    Private Shared Function Table(ByVal cols As String, ByVal ParamArray rows()() As Object) As DataTable
        Dim t As New DataTable
        For Each c In cols.Split(","c)
            Dim nameType = c.Split(":"c)
            t.Columns.Add(nameType(0), Type.GetType("System." & nameType(1)))
        Next
        For Each r In rows
            t.Rows.Add(r)
        Next
        Return t
    End Function

    ''' <summary>
    ''' Rain below has ID 1 twice, no ID 2 and ID 3 once, which covers duplicate, missing and single
    ''' keys against these stations.
    ''' </summary>
    Private Shared Function Stations() As DataTable
        Return Table("ID:Int32,Name:String", {1, "A"}, {2, "B"}, {3, "C"})
    End Function

    Private Shared Function Rain() As DataTable
        Return Table("ID:Int32,Name:String,Rain:Double", {1, "x", 10.0}, {1, "y", 11.0}, {3, "z", 30.0})
    End Function

    ''' <summary>
    ''' Rows become plain value arrays so that whole tables can be compared by value.
    ''' </summary>
    Private Shared Function Rows(ByVal t As DataTable) As Object()()
        Return t.Rows.Cast(Of DataRow).Select(Function(r) r.ItemArray).ToArray()
    End Function

    <Fact>
    Public Sub InnerJoinGivesOneRowPerMatchingPair()
        Dim j = DataUtilities.InnerJoin(Stations(), Rain(), "ID", "ID")
        ' Second-table columns whose names clash get "_Second" added, while Rain keeps its name.
        Assert.Equal({"ID", "Name", "ID_Second", "Name_Second", "Rain"}, j.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        ' ID 1 matches twice and so gives two rows. ID 2 has no match and is dropped.
        Assert.Equal({New Object() {1, "A", 1, "x", 10.0}, New Object() {1, "A", 1, "y", 11.0}, New Object() {3, "C", 3, "z", 30.0}}, Rows(j))
    End Sub

    <Fact>
    Public Sub LeftJoinKeepsEveryFirstRowAndItsFirstMatch()
        Dim j = DataUtilities.LeftJoin(Stations(), Rain(), "ID", "ID")
        ' LeftJoin marks clashing names with "_" rather than "_Second".
        Assert.Equal({"ID", "Name", "ID_", "Name_", "Rain"}, j.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        ' Station B stays in the result with DBNull in every second-table column. ID 1 takes only
        ' row "x", so no first row is repeated.
        Assert.Equal({New Object() {1, "A", 1, "x", 10.0}, New Object() {2, "B", DBNull.Value, DBNull.Value, DBNull.Value}, New Object() {3, "C", 3, "z", 30.0}}, Rows(j))
    End Sub

    <Fact>
    Public Sub LeftJoinOnTwoKeysNeedsBothToMatch()
        Dim first = Table("Stn:Int32,Year:Int32", {1, 2020}, {1, 2021})
        Dim second = Table("S:Int32,Y:Int32,Rain:Double", {1, 2021, 5.0}, {2, 2020, 7.0})
        ' Stn pairs with S and Year with Y. The second table's rows (1, 2021) and (2, 2020) each
        ' match one key against (1, 2020) but never both.
        Dim j = DataUtilities.LeftJoin(first, second, "Stn", "S", "Year", "Y")
        Assert.Equal({New Object() {1, 2020, DBNull.Value, DBNull.Value, DBNull.Value}, New Object() {1, 2021, 1, 2021, 5.0}}, Rows(j))
    End Sub

    <Fact>
    Public Sub ColumnToOneBasedArrayWithMissingForEmptyAndText()
        Dim t As New DataTable
        t.Columns.Add("V", GetType(Object))
        t.Rows.Add(5.5) : t.Rows.Add(DBNull.Value) : t.Rows.Add("text") : t.Rows.Add(2)
        ' Index 0 is a zero placeholder. DBNull and non-numeric text both become the missing value
        ' -9.
        Assert.Equal(New Double() {0, 5.5, -9, -9, 2}, DataUtilities.ReadDataColumnToArray(t, "V", -9))
    End Sub

    <Fact>
    Public Sub MapColumnReadThroughAJoinedAttributeFile()
        ' A unique directory keeps parallel runs apart, and the Finally block deletes it even when
        ' an assert fails.
        Dim dir = Path.Combine(Path.GetTempPath(), "datajoin_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            Dim bna = Path.Combine(dir, "zones.bna")
            ' The key column is text because the last name is; every name counts in that choice.
            File.WriteAllText(bna, String.Join(vbLf, """11"",""a"",3", "0,0", "1,0", "0,1", """12"",""b"",3", "5,5", "6,5", "5,6", """Lake"",""c"",3", "9,9", "8,9", "9,8"))
            Dim csv = Path.Combine(dir, "rain.csv")
            File.WriteAllText(csv, "ID,Rain" & vbLf & "11,10.5" & vbLf & "Lake,30" & vbLf)
            ' Zone "12" has no row in rain.csv and so reads as -9. "Lake" matches because the key
            ' is compared as text.
            Assert.Equal(New Double() {0, 10.5, -9, 30}, DataUtilities.ReadMapDataColumnToArray(bna, "Primary", csv, "ID", "Rain", -9))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

End Class
