''' <summary>
''' Converts between the calendar forms used for time-stepped data files: day-month-year dates, hour
''' dates, dekads (three per month, running from days 1 to 10, 11 to 20 and 21 to month end),
''' months, year-dekad numbers 1 to 36, and day-of-year numbers. Format codes such as YYYYMMDD or
''' YYYYEK are sorted into daily, dekadal, pentadal and monthly groups. The same codes drive the
''' builders that turn a date into prefix &amp; date text &amp; suffix file names, and the parser
''' that reads a dekad back out of a file name. Add and subtract helpers carry across month and year
''' boundaries in loops, and difference helpers count whole months, dekads or days between two
''' dates. IsLeapYear and DMY2JulianDate underlie the day-level calculations, while YMK2EK and
''' EK2YMK link month-dekad and year-dekad numbering; the module keeps no shared state.
''' </summary>
Module DateFunctions


    ''' <summary>
    ''' Replaces a year token between two asterisks in a path with the given year. Example:
    ''' "C:\data\*yyyy*\rain.nc" with 2021 gives stIndex 8, enIndex 12 and token "yyyy", so the
    ''' result is "C:\data\2021\rain.nc". Only the first pair of asterisks is handled. The function
    ''' has no As clause, so it returns Object.
    ''' </summary>
    Function PutYearInPathDateFormat(ByVal thepath As String, ByVal ayear As Integer)
        Dim toret, enDate, DateFormatStr As String
        Dim stIndex, enIndex As Integer
        If thepath.Contains("*") Then
            stIndex = thepath.IndexOf("*")
            thepath = thepath.Remove(stIndex, 1)
            ' The second IndexOf runs on the already shortened string, so it gives the token's end
            ' directly. With only one asterisk it returns -1, and the Remove that follows throws.
            enIndex = thepath.IndexOf("*")
            thepath = thepath.Remove(enIndex, 1)
            ' Mid is 1-based while the indices are 0-based, hence stIndex + 1. The length enIndex
            ' - stIndex is exactly the text between the two asterisks.
            DateFormatStr = Mid(thepath, stIndex + 1, enIndex - stIndex)
            ' The comparison ignores case. Any other token leaves enDate as Nothing, which &
            ' treats as an empty string, so the token just disappears from the path.
            If DateFormatStr.ToLower = "yy" Then
                ' The two-digit form keeps the last two characters of the year, e.g. 2021 gives
                ' "21".
                enDate = Microsoft.VisualBasic.Right(CStr(ayear), 2)
            ElseIf DateFormatStr.ToLower = "yyyy" Then
                enDate = CStr(ayear)
            End If
            ' Left keeps everything before the token. Right keeps everything after it, since
            ' Len(thepath) - enIndex counts the characters from enIndex to the end.
            toret = Microsoft.VisualBasic.Left(thepath, stIndex) & enDate & Microsoft.VisualBasic.Right(thepath, Len(thepath) - enIndex)
        Else
            ' A path with no asterisk is returned unchanged.
            toret = thepath
        End If
        Return toret
    End Function

    ''' <summary>
    ''' Maps 1 to 12 to three-letter English month abbreviations. Any other number matches no case
    ''' and the function returns Nothing.
    ''' </summary>
    Function MM2MMM(ByVal month_number As Integer) As String
        Dim toret As String
        Select Case month_number
            Case 1
                toret = "Jan"
            Case 2
                toret = "Feb"
            Case 3
                toret = "Mar"
            Case 4
                toret = "Apr"
            Case 5
                toret = "May"
            Case 6
                toret = "Jun"
            Case 7
                toret = "Jul"
            Case 8
                toret = "Aug"
            Case 9
                toret = "Sep"
            Case 10
                toret = "Oct"
            Case 11
                toret = "Nov"
            Case 12
                toret = "Dec"
        End Select
        Return toret
    End Function

    ''' <summary>
    ''' Same mapping as MM2MMM but with full month names; numbers outside 1 to 12 return Nothing.
    ''' </summary>
    Function MM2MMMMM(ByVal month_number As Integer) As String
        Dim toret As String
        Select Case month_number
            Case 1
                toret = "January"
            Case 2
                toret = "February"
            Case 3
                toret = "March"
            Case 4
                toret = "April"
            Case 5
                toret = "May"
            Case 6
                toret = "June"
            Case 7
                toret = "July"
            Case 8
                toret = "August"
            Case 9
                toret = "September"
            Case 10
                toret = "October"
            Case 11
                toret = "November"
            Case 12
                toret = "December"
        End Select
        Return toret
    End Function
    ''' <summary>
    ''' function to convert Month as MMM to Month as MM as integer type
    ''' <param name="month_string">string capital MMM of the month </param>
    ''' </summary>
    Function MMM2MM(ByVal month_string As String) As Integer
        Dim toret As Integer
        ' Lower-casing makes the match case-insensitive, so "JAN", "Jan" and "jan" all give 1.
        ' Unrecognised text leaves toret at its default of 0.
        Select Case month_string.ToLower
            Case "jan"
                toret = 1
            Case "feb"
                toret = 2
            Case "mar"
                toret = 3
            Case "apr"
                toret = 4
            Case "may"
                toret = 5
            Case "jun"
                toret = 6
            Case "jul"
                toret = 7
            Case "aug"
                toret = 8
            Case "sep"
                toret = 9
            Case "oct"
                toret = 10
            Case "nov"
                toret = 11
            Case "dec"
                toret = 12
        End Select
        Return toret
    End Function

    ''' <summary>
    ''' function to convert Month as MMMMM to Month as MM as integer type
    ''' <param name="month_string">string capital MMMMM of the month </param>
    ''' </summary>
    Function MMMMM2MM(ByVal month_string As String) As Integer
        Dim toret As Integer
        ' Matches full names only, ignoring case. Abbreviations or misspellings fall through every
        ' case and return 0.
        Select Case month_string.ToLower
            Case "january"
                toret = 1
            Case "february"
                toret = 2
            Case "march"
                toret = 3
            Case "april"
                toret = 4
            Case "may"
                toret = 5
            Case "june"
                toret = 6
            Case "july"
                toret = 7
            Case "august"
                toret = 8
            Case "september"
                toret = 9
            Case "october"
                toret = 10
            Case "november"
                toret = 11
            Case "december"
                toret = 12
        End Select
        Return toret
    End Function

    ''' <summary>
    ''' Packs the three parts into a DekDate without checking any range.
    ''' </summary>
    Function MakeDekDate(ByVal aDekad As Integer, ByVal aMonth As Integer, ByVal aYear As Integer) As DekDate
        Dim retdek As DekDate
        retdek.Dekad = aDekad
        retdek.Month = aMonth
        retdek.Year = aYear
        Return retdek
    End Function

    ''' <summary>
    ''' Builds a MonthDate from month and year with no range checks.
    ''' </summary>
    Function MakeMonthDate(ByVal aMonth As Integer, ByVal aYear As Integer) As MonthDate
        Dim retmonth As MonthDate
        retmonth.Month = aMonth
        retmonth.Year = aYear
        Return retmonth
    End Function

    ''' <summary>
    ''' Builds an ADate. As with the other Make functions, an impossible combination such as 31
    ''' February is stored exactly as given.
    ''' </summary>
    Function MakeDayDate(ByVal aDay As Integer, ByVal aMonth As Integer, ByVal aYear As Integer) As ADate
        Dim retadate As ADate
        retadate.Day = aDay
        retadate.Month = aMonth
        retadate.Year = aYear
        Return retadate
    End Function

    ''' <summary>
    ''' Daily codes are recognised by an exact, upper-cased match. As MakeDateFileName shows, J is
    ''' the day of year, and M/MM and D/DD are month and day with or without zero padding, after a
    ''' YY or YYYY year.
    ''' </summary>
    Function IsDateFormatDaily(ByVal adateformat As String) As Boolean
        Dim datefmt As String
        datefmt = adateformat.ToUpper
        If datefmt = "YYYYJ" OrElse datefmt = "YYYYJJJ" _
            OrElse datefmt = "YYYYMD" OrElse datefmt = "YYYYMMD" OrElse datefmt = "YYYYMMDD" _
            OrElse datefmt = "YYJ" OrElse datefmt = "YYJJJ" _
            OrElse datefmt = "YYMD" OrElse datefmt = "YYMMD" OrElse datefmt = "YYMMDD" Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' In MakeDekadDateFileName, MMK and MK append the dekad within the month and EK appends the
    ''' year-dekad number padded to two digits. E, or a lone K, appends that number unpadded.
    ''' </summary>
    Function IsDateFormatDekadal(ByVal adateformat As String) As Boolean
        Dim datefmt As String
        datefmt = adateformat.ToUpper
        If datefmt = "YYYYMMK" OrElse datefmt = "YYYYMK" _
            OrElse datefmt = "YYYYEK" OrElse datefmt = "YYYYE" _
            OrElse datefmt = "YYMMK" OrElse datefmt = "YYMK" _
            OrElse datefmt = "YYEK" OrElse datefmt = "YYE" _
            OrElse datefmt = "MMK" OrElse datefmt = "EK" _
            OrElse datefmt = "K" Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Within this module these codes are only classified: no builder here formats them, and
    ''' GetDataDuration does not test for them.
    ''' </summary>
    Function IsDateFormatPentadal(ByVal adateformat As String) As Boolean
        Dim datefmt As String
        datefmt = adateformat.ToUpper
        If datefmt = "YYYYMMP" OrElse datefmt = "YYYYMP" _
            OrElse datefmt = "YYYYPT" OrElse datefmt = "YYYYP" _
            OrElse datefmt = "YYMMP" OrElse datefmt = "YYMP" _
            OrElse datefmt = "YYPT" OrElse datefmt = "YYP" _
            OrElse datefmt = "MMP" OrElse datefmt = "PT" _
            OrElse datefmt = "P" Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' The match is exact, so "MM" is monthly while "MMK" is dekadal and "YYYYMMDD" is daily.
    ''' </summary>
    Function IsDateFormatMonthly(ByVal adateformat As String) As Boolean
        Dim datefmt As String
        datefmt = adateformat.ToUpper
        If datefmt = "YYYYMM" OrElse datefmt = "YYYYM" _
            OrElse datefmt = "YYMM" OrElse datefmt = "YYM" _
            OrElse datefmt = "MM" OrElse datefmt = "M" Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Builds prefix &amp; date text &amp; suffix for a dekad. Example: dekad 2 of March 2021 gives
    ''' "2021032" for YYYYMMK, "202108" for YYYYEK and "20218" for YYYYE. An unlisted format leaves
    ''' adatestr as Nothing, which &amp; treats as empty, so the result is the same as for N/A:
    ''' prefix followed directly by suffix.
    ''' </summary>
    Public Function MakeDekadDateFileName(ByVal aformat As String, ByVal adekdate As DekDate, ByVal fpref As String, ByVal fsuff As String) As String
        Dim afname, adatestr As String
        Dim datefmt As String
        datefmt = aformat.ToUpper
        If datefmt = "YYYYMMK" Then
            ' The month is padded to two digits and the dekad is a single digit, so every YYYYMMK
            ' name has a fixed length. GetDekadFromFileName relies on that to read the parts back
            ' by position.
            adatestr = adekdate.Year & justify2digitstr(adekdate.Month) & adekdate.Dekad
        ElseIf datefmt = "YYYYMK" Then
            adatestr = adekdate.Year & adekdate.Month & adekdate.Dekad
        ElseIf datefmt = "YYYYEK" Then
            adatestr = adekdate.Year & justify2digitstr(YMK2EK(adekdate))
        ElseIf datefmt = "YYYYE" Then
            adatestr = adekdate.Year & YMK2EK(adekdate)
        ElseIf datefmt = "YYMMK" Then
            ' YY forms keep the last two characters of the year text, so 2005 becomes "05".
            adatestr = Microsoft.VisualBasic.Right(CStr(adekdate.Year), 2) & justify2digitstr(adekdate.Month) & adekdate.Dekad
        ElseIf datefmt = "YYMK" Then
            adatestr = Microsoft.VisualBasic.Right(CStr(adekdate.Year), 2) & adekdate.Month & adekdate.Dekad
        ElseIf datefmt = "YYEK" Then
            adatestr = Microsoft.VisualBasic.Right(CStr(adekdate.Year), 2) & justify2digitstr(YMK2EK(adekdate))
        ElseIf datefmt = "YYE" Then
            adatestr = Microsoft.VisualBasic.Right(CStr(adekdate.Year), 2) & YMK2EK(adekdate)
        ElseIf datefmt = "MMK" Then
            ' Formats without a year give names that repeat every year. GetDekadFromFileName can
            ' read back only YYYYEK, YYEK, YYYYMMK and YYMMK.
            adatestr = justify2digitstr(adekdate.Month) & adekdate.Dekad
        ElseIf datefmt = "EK" Then
            adatestr = justify2digitstr(YMK2EK(adekdate))
        ElseIf datefmt = "K" Then
            ' A lone K writes the year-dekad number (1 to 36) unpadded, not the dekad within the
            ' month.
            adatestr = YMK2EK(adekdate)
        ElseIf datefmt = "N/A" Then
            adatestr = ""
        End If
        afname = fpref & adatestr & fsuff
        Return afname
    End Function

    ''' <summary>
    ''' Month counterpart of MakeDekadDateFileName. Example: March 2021 gives "202103" for YYYYMM,
    ''' "20213" for YYYYM and "03" for MM. An unknown format, like N/A, contributes no date text.
    ''' </summary>
    Public Function MakeMonthDateFileName(ByVal aformat As String, ByVal adekdate As MonthDate, ByVal fpref As String, ByVal fsuff As String) As String
        Dim afname, adatestr As String
        Dim datefmt As String
        datefmt = aformat.ToUpper
        If datefmt = "YYYYMM" Then
            adatestr = adekdate.Year & justify2digitstr(adekdate.Month)
        ElseIf datefmt = "YYYYM" Then
            adatestr = adekdate.Year & adekdate.Month
        ElseIf datefmt = "YYMM" Then
            adatestr = Microsoft.VisualBasic.Right(CStr(adekdate.Year), 2) & justify2digitstr(adekdate.Month)
        ElseIf datefmt = "YYM" Then
            adatestr = Microsoft.VisualBasic.Right(CStr(adekdate.Year), 2) & adekdate.Month
        ElseIf datefmt = "MM" Then
            adatestr = justify2digitstr(adekdate.Month)
        ElseIf datefmt = "M" Then
            ' The Integer month is converted to text implicitly on assignment.
            adatestr = adekdate.Month
        ElseIf datefmt = "N/A" Then
            adatestr = ""
        End If
        afname = fpref & adatestr & fsuff
        Return afname
    End Function

    ''' <summary>
    ''' Fills startday and endday, both passed ByRef, with the first and last calendar day of a
    ''' dekad. Year and month are copied and only Day depends on the dekad. Dekad 3 runs from 21 to
    ''' month end: February 2024 gives 21 to 29 and February 2023 gives 21 to 28. With no return
    ''' type and no Return, the function value is Nothing, and results arrive only through the ByRef
    ''' arguments.
    ''' </summary>
    Public Function GetDekadStartAndEndDays(ByVal adekad As DekDate, ByRef startday As ADate, ByRef endday As ADate)
        Dim mnth As Integer = adekad.Month
        Dim yr As Integer = adekad.Year
        startday.Month = adekad.Month
        endday.Month = adekad.Month
        startday.Year = adekad.Year
        endday.Year = adekad.Year

        ' A dekad outside 1 to 3, or a month outside 1 to 12 for dekad 3, leaves the matching Day
        ' fields as the caller passed them.
        If adekad.Dekad = 1 Then
            startday.Day = 1
            endday.Day = 10
        ElseIf adekad.Dekad = 2 Then
            startday.Day = 11
            endday.Day = 20
        ElseIf adekad.Dekad = 3 Then
            startday.Day = 21
            Select Case mnth
                Case 1, 3, 5, 7, 8, 10, 12
                    endday.Day = 31
                Case 4, 6, 9, 11
                    endday.Day = 30
                Case 2
                    If IsLeapYear(yr) Then
                        endday.Day = 29
                    Else
                        endday.Day = 28
                    End If
            End Select
        End If

    End Function

    ''' <summary>
    ''' Builds file names at hour resolution. jdate first holds the day of year as text and is then
    ''' padded to three digits. Example: 1 March 2021 at hour 6 gives "202106006" for YYYYJJJHH and
    ''' "21030106" for YYMMDDHH. Any other format adds no date text.
    ''' </summary>
    Public Function MakeHourDateFileName(ByVal aformat As String, ByVal aadate As HourDate, ByVal fpref As String, ByVal fsuff As String) As String
        Dim afname, adatestr As String
        Dim adate, amonth, ayear, jdate As String
        jdate = DMY2JulianDate(aadate)
        adate = justify2digitstr(aadate.Day)
        amonth = justify2digitstr(aadate.Month)
        ' jdate is text at this point and is converted back to Integer for the padding call.
        jdate = justify3digitstr(jdate)
        ayear = Microsoft.VisualBasic.Right(CStr(aadate.Year), 2)
        Select Case UCase(aformat)
            Case "YYYYJJJHH"
                adatestr = aadate.Year & jdate & justify2digitstr(aadate.Hour)
            Case "YYYYMMDDHH"
                adatestr = aadate.Year & amonth & adate & justify2digitstr(aadate.Hour)
            Case "YYJJJHH"
                adatestr = ayear & jdate & justify2digitstr(aadate.Hour)
            Case "YYMMDDHH"
                adatestr = ayear & amonth & adate & justify2digitstr(aadate.Hour)
            Case "N/A"
                adatestr = ""
        End Select
        afname = fpref & adatestr & fsuff
        Return afname
    End Function

    ''' <summary>
    ''' Builds file names at day resolution. jday is the unpadded day of year and jdate is its
    ''' three-digit form, while the single D and M codes use the raw numbers. Example for 5 March
    ''' 2021 (day 64): YYYYMMDD gives "20210305", YYYYJJJ gives "2021064" and YYMD gives "2135".
    ''' </summary>
    Public Function MakeDateFileName(ByVal aformat As String, ByVal aadate As ADate, ByVal fpref As String, ByVal fsuff As String) As String
        Dim afname, adatestr As String
        Dim adate, amonth, ayear, jdate As String
        Dim jday As Integer
        jday = DMY2JulianDate(aadate)
        adate = justify2digitstr(aadate.Day)
        amonth = justify2digitstr(aadate.Month)
        jdate = justify3digitstr(jday)
        ayear = Microsoft.VisualBasic.Right(CStr(aadate.Year), 2)
        Select Case UCase(aformat)
            Case "YYYYJ"
                ' Because the day of year is unpadded, names for different days can differ in
                ' length: day 5 gives "20215" and day 64 gives "202164".
                adatestr = aadate.Year & jday
            Case "YYYYJJJ"
                adatestr = aadate.Year & jdate
            Case "YYYYMD"
                adatestr = aadate.Year & aadate.Month & aadate.Day
            Case "YYYYMMD"
                adatestr = aadate.Year & amonth & aadate.Day
            Case "YYYYMMDD"
                adatestr = aadate.Year & amonth & adate
            Case "YYJ"
                adatestr = ayear & jday
            Case "YYJJJ"
                adatestr = ayear & jdate
            Case "YYMD"
                adatestr = ayear & aadate.Month & aadate.Day
            Case "YYMMD"
                adatestr = ayear & amonth & aadate.Day
            Case "YYMMDD"
                adatestr = ayear & amonth & adate
            Case "N/A"
                adatestr = ""
        End Select
        afname = fpref & adatestr & fsuff
        Return afname
    End Function

    ''' <summary>
    ''' Reads a dekad back from a file name by fixed character positions after the prefix. Only the
    ''' file-name part of the path is used, and the prefix is skipped by its length without being
    ''' compared. Example: "rain2020123.tif" with prefix "rain" and YYYYMMK gives year 2020, month
    ''' 12, dekad 3.
    ''' </summary>
    Public Function GetDekadFromFileName(ByVal afname As String, ByVal aformat As String, ByVal fpref As String) As DekDate
        Dim bfname As String
        bfname = System.IO.Path.GetFileName(afname)
        Dim adekdate As DekDate
        Try
            Select Case UCase(aformat)
                Case "YYYYEK"
                    ' Substrings are assigned to Integer fields by implicit conversion.
                    ' Non-numeric text, or a name too short for these positions, raises an
                    ' exception that is caught below.
                    adekdate.Year = bfname.Substring(Len(fpref), 4)
                    ' EK2YMK returns a whole new DekDate, so the year read just above is passed in
                    ' and carried into it.
                    adekdate = EK2YMK(bfname.Substring(Len(fpref) + 4, 2), adekdate.Year)
                Case "YYEK"
                    adekdate.Year = bfname.Substring(Len(fpref), 2)
                    ' Two-digit years below 30 are read as 20xx and the rest as 19xx: "05" gives
                    ' 2005 and "95" gives 1995.
                    If adekdate.Year < 30 Then
                        adekdate.Year += 2000
                    Else
                        adekdate.Year += 1900
                    End If
                    adekdate = EK2YMK(bfname.Substring(Len(fpref) + 2, 2), adekdate.Year)
                Case "YYYYMMK"
                    adekdate.Year = bfname.Substring(Len(fpref), 4)
                    adekdate.Month = bfname.Substring(Len(fpref) + 4, 2)
                    adekdate.Dekad = bfname.Substring(Len(fpref) + 4 + 2, 1)
                Case "YYMMK"
                    adekdate.Year = bfname.Substring(Len(fpref), 2)
                    If adekdate.Year < 30 Then
                        adekdate.Year += 2000
                    Else
                        adekdate.Year += 1900
                    End If
                    adekdate.Month = bfname.Substring(Len(fpref) + 2, 2)
                    adekdate.Dekad = bfname.Substring(Len(fpref) + 2 + 2, 1)
            End Select
        Catch ex As Exception
            ' After this message the function still returns, with any fields set before the
            ' failure and zero in the rest; the caller gets no other signal. A format not listed
            ' also returns zero in every field, without a message.
            MsgBox("The file " & bfname & " is not in the correct filenaming format. Please check if this is the correct file.")
        End Try
        Return adekdate
    End Function


    ''' <summary>
    ''' Steps back numdays days, borrowing one month per pass through the loop. Example: 3 March
    ''' 2021 minus 5 gives -2; adding February 2021's 28 days gives 26 February 2021.
    ''' </summary>
    Public Function SubtractDays(ByVal aadate As ADate, ByVal numdays As Integer) As ADate
        Dim adate, amonth, ayear As Integer
        adate = aadate.Day - numdays
        amonth = aadate.Month
        ayear = aadate.Year
        Dim retnewdate As ADate
        Do
            If adate <= 0 Then
                ' Each case adds the length of the month before amonth. Case 1 adds December's 31,
                ' and case 3 adds February's 28 or 29 for the same year.
                Select Case amonth
                    Case 1
                        adate = 31 + adate
                    Case 2
                        adate = 31 + adate
                    Case 3
                        If IsLeapYear(ayear) Then
                            adate = 29 + adate
                        Else
                            adate = 28 + adate
                        End If
                    Case 4
                        adate = 31 + adate
                    Case 5
                        adate = 30 + adate
                    Case 6
                        adate = 31 + adate
                    Case 7
                        adate = 30 + adate
                    Case 8
                        adate = 31 + adate
                    Case 9
                        adate = 31 + adate
                    Case 10
                        adate = 30 + adate
                    Case 11
                        adate = 31 + adate
                    Case 12
                        adate = 30 + adate
                End Select
                amonth -= 1
            End If
            ' Month 0 becomes December of the previous year. For case 1 this happens in the same
            ' pass as the 31-day borrow.
            If amonth <= 0 Then
                amonth = amonth + 12
                ayear = ayear - 1
            End If
            ' The loop repeats while the day is still zero or less, so a large numdays borrows
            ' month by month. A negative numdays only makes the day larger and never carries into
            ' the next month; AddDays goes forward.
            If adate > 0 And amonth > 0 And ayear > 0 Then
            Else
                Continue Do
            End If
            Exit Do
        Loop
        retnewdate.Day = adate
        retnewdate.Month = amonth
        retnewdate.Year = ayear
        Return retnewdate
    End Function

    ''' <summary>
    ''' Adds hours and carries overflow into day, month and year, one step of each per pass. Hours
    ''' up to 24 are kept as they are, so hour 23 plus 1 stays hour 24 of the same day, while 23
    ''' plus 3 becomes hour 2 of the next day. Carrying only goes forward: a total of zero or below
    ''' ends the loop unchanged.
    ''' </summary>
    Function AddHours(ByVal aadate As HourDate, ByVal numhours As Integer) As HourDate
        Dim aday, amonth, ayear, ahour, daysinmonth As Integer
        Dim flag2, flag3, flag4, flag6 As Boolean
        flag2 = False
        flag3 = False
        flag4 = False
        flag6 = False
        ahour = aadate.Hour + numhours
        aday = aadate.Day
        amonth = aadate.Month
        ayear = aadate.Year
        Do
            Select Case amonth
                Case 1
                    daysinmonth = 31
                Case 2
                    If IsLeapYear(ayear) Then
                        daysinmonth = 29
                    Else
                        daysinmonth = 28
                    End If
                Case 3
                    daysinmonth = 31
                Case 4
                    daysinmonth = 30
                Case 5
                    daysinmonth = 31
                Case 6
                    daysinmonth = 30
                Case 7
                    daysinmonth = 31
                Case 8
                    daysinmonth = 31
                Case 9
                    daysinmonth = 30
                Case 10
                    daysinmonth = 31
                Case 11
                    daysinmonth = 30
                Case 12
                    daysinmonth = 31
            End Select
            ' The loop ends only when day, hour and month all fit. flag3, set here, is the exit
            ' test below.
            If aday <= daysinmonth And ahour <= 24 And amonth <= 12 Then
                flag2 = True
                flag3 = True
                flag4 = True
                flag6 = True
            Else
                ' Each pass removes at most 24 hours and moves at most one day and one month, and
                ' daysinmonth is recomputed for the new month at the top of the next pass.
                ' Example: 31 December 2020 at hour 20 plus 10 gives 30, then hour 6, day 32, then
                ' day 1 of month 13, then 1 January 2021.
                If ahour > 24 Then
                    ahour = ahour - 24
                    aday = aday + 1
                End If
                If aday > daysinmonth Then
                    aday = aday - daysinmonth
                    amonth = amonth + 1
                End If
                If amonth > 12 Then
                    amonth = 1
                    ayear = ayear + 1
                End If
            End If
            If Not flag3 Then Continue Do Else Exit Do
        Loop
        Dim toret As HourDate
        toret.Hour = ahour
        toret.Day = aday
        toret.Month = amonth
        toret.Year = ayear
        Return toret
    End Function

    ''' <summary>
    ''' Same carrying as the HourDate overload. Only Hour, Day, Month and Year are changed; the
    ''' other fields keep the values passed in.
    ''' </summary>
    Function AddHours(ByVal aadate As DateHrMinSec, ByVal numhours As Integer) As DateHrMinSec
        Dim aday, amonth, ayear, ahour, daysinmonth As Integer
        Dim flag2, flag3, flag4, flag6 As Boolean
        flag2 = False
        flag3 = False
        flag4 = False
        flag6 = False
        ahour = aadate.Hour + numhours
        aday = aadate.Day
        amonth = aadate.Month
        ayear = aadate.Year
        Do
            Select Case amonth
                Case 1
                    daysinmonth = 31
                Case 2
                    If IsLeapYear(ayear) Then
                        daysinmonth = 29
                    Else
                        daysinmonth = 28
                    End If
                Case 3
                    daysinmonth = 31
                Case 4
                    daysinmonth = 30
                Case 5
                    daysinmonth = 31
                Case 6
                    daysinmonth = 30
                Case 7
                    daysinmonth = 31
                Case 8
                    daysinmonth = 31
                Case 9
                    daysinmonth = 30
                Case 10
                    daysinmonth = 31
                Case 11
                    daysinmonth = 30
                Case 12
                    daysinmonth = 31
            End Select
            ' Unlike the HourDate overload, the exit test leaves out the month. The month wrap
            ' below runs in the same pass as the day carry that pushes the month past 12.
            If aday <= daysinmonth And ahour <= 24 Then
                flag2 = True
                flag3 = True
                flag4 = True
                flag6 = True
            Else
                If ahour > 24 Then
                    ahour = ahour - 24
                    aday = aday + 1
                End If
                If aday > daysinmonth Then
                    aday = aday - daysinmonth
                    amonth = amonth + 1
                End If
                If amonth > 12 Then
                    amonth = 1
                    ayear = ayear + 1
                End If
            End If
            If Not flag3 Then Continue Do Else Exit Do
        Loop
        Dim toret As DateHrMinSec = aadate
        toret.Hour = ahour
        toret.Day = aday
        toret.Month = amonth
        toret.Year = ayear
        Return toret
    End Function

    ''' <summary>
    ''' Adds days by subtracting whole month lengths until the day fits the current month, advancing
    ''' month and year each pass. Example: 28 February 2020 plus 3 gives 31, which exceeds February
    ''' 2020's 29 days, so the result is 2 March 2020. A negative numdays returns a day of zero or
    ''' less unchanged; SubtractDays goes backward.
    ''' </summary>
    Public Function AddDays(ByVal aadate As ADate, ByVal numdays As Integer) As ADate
        Dim adate, amonth, ayear, daysinmonth As Integer
        adate = aadate.Day + numdays
        amonth = aadate.Month
        ayear = aadate.Year
        Dim flag1, flag2 As Boolean

        flag1 = False
        flag2 = False
        Do
            Select Case amonth
                Case 1
                    daysinmonth = 31
                Case 2
                    If IsLeapYear(ayear) Then
                        daysinmonth = 29
                    Else
                        daysinmonth = 28
                    End If
                Case 3
                    daysinmonth = 31
                Case 4
                    daysinmonth = 30
                Case 5
                    daysinmonth = 31
                Case 6
                    daysinmonth = 30
                Case 7
                    daysinmonth = 31
                Case 8
                    daysinmonth = 31
                Case 9
                    daysinmonth = 30
                Case 10
                    daysinmonth = 31
                Case 11
                    daysinmonth = 30
                Case 12
                    daysinmonth = 31
            End Select
            ' A day equal to the month length is kept, so 31 January stays in January.
            If adate <= daysinmonth Then
                flag1 = True
                flag2 = True
            Else
                adate = adate - daysinmonth
                amonth = amonth + 1
                ' The year rolls over inside the carry, so the next pass already uses the new year
                ' when checking February's length.
                If amonth > 12 Then
                    amonth = 1
                    ayear = ayear + 1
                End If
            End If
            If Not flag1 Then Continue Do Else Exit Do
        Loop
        Dim retnewdate As ADate
        retnewdate.Day = adate
        retnewdate.Month = amonth
        retnewdate.Year = ayear
        Return retnewdate
    End Function

    ''' <summary>
    ''' Steps back numdeks dekads, borrowing three dekads per month until the dekad is positive.
    ''' Example: dekad 1 of January 2021 minus 2 gives -1, then dekad 2 of month 0, which wraps to
    ''' dekad 2 of December 2020. A negative numdeks can leave the dekad above 3, since there is no
    ''' forward carry; AddDekads handles both directions.
    ''' </summary>
    Public Function SubtractDekads(ByVal aadate As DekDate, ByVal numdeks As Integer) As DekDate
        Dim adek, amonth, ayear As Integer
        adek = aadate.Dekad - numdeks
        amonth = aadate.Month
        ayear = aadate.Year
        Dim retnewdate As DekDate
        Do
            If adek <= 0 Then
                adek = adek + 3
                amonth = amonth - 1
            End If
            If amonth <= 0 Then
                amonth = amonth + 12
                ayear = ayear - 1
            End If
            If adek > 0 And amonth > 0 And ayear > 0 Then
            Else
                Continue Do
            End If
            Exit Do
        Loop
        retnewdate.Dekad = adek
        retnewdate.Month = amonth
        retnewdate.Year = ayear
        Return retnewdate
    End Function

    ''' <summary>
    ''' Moves numdeks dekads in either direction. Each pass carries or borrows at most one month, so
    ''' the loop repeats until both dekad and month are in range. Example: dekad 3 of December 2020
    ''' plus 2 gives 5, then dekad 2 of month 13, which wraps to January 2021. The year is not
    ''' range-checked.
    ''' </summary>
    Public Function AddDekads(ByVal aadate As DekDate, ByVal numdeks As Integer) As DekDate
        Dim adek, amonth, ayear As Integer
        adek = aadate.Dekad + numdeks
        amonth = aadate.Month
        ayear = aadate.Year
        Dim retnewdate As DekDate
        Do
            If adek > 3 Then
                adek = adek - 3
                amonth = amonth + 1
            End If
            If amonth > 12 Then
                amonth = amonth - 12
                ayear = ayear + 1
            End If
            If adek <= 0 Then
                adek = adek + 3
                amonth = amonth - 1
            End If
            If amonth <= 0 Then
                amonth = amonth + 12
                ayear = ayear - 1
            End If
            If adek <= 3 And amonth <= 12 And adek > 0 And amonth > 0 Then
            Else
                Continue Do
            End If
            Exit Do
        Loop
        retnewdate.Dekad = adek
        retnewdate.Month = amonth
        retnewdate.Year = ayear
        Return retnewdate
    End Function

    ''' <summary>
    ''' Reuses AddDekads, moving three dekads per month from the first dekad of the given month.
    ''' Example: November 2020 plus 3 months is 9 dekads, ending at dekad 1 of February 2021.
    ''' Negative counts go backward the same way.
    ''' </summary>
    Public Function AddMonths(ByVal amonthdate As MonthDate, ByVal nummonths As Integer) As MonthDate
        Dim adekdate As DekDate
        Dim adekdate2 As DekDate
        Dim retdum As MonthDate
        Dim numdeks As Integer
        numdeks = nummonths * 3
        adekdate.Dekad = 1
        adekdate.Month = amonthdate.Month
        adekdate.Year = amonthdate.Year
        adekdate2 = AddDekads(adekdate, numdeks)
        retdum.Month = adekdate2.Month
        retdum.Year = adekdate2.Year
        Return retdum
    End Function

    ''' <summary>
    ''' Whole-month difference date2 minus date1 that ignores the dekad fields. Example: dekad 1 of
    ''' January 2021 minus dekad 3 of November 2020 gives 12 + (1 - 11) = 2.
    ''' </summary>
    Public Function Subtract2Months(ByVal aadate2 As DekDate, ByVal aadate1 As DekDate) As Integer
        Return ((aadate2.Year - aadate1.Year) * 12) + (aadate2.Month - aadate1.Month)
    End Function
    ''' <summary>
    ''' function to find the difference between two months 
    ''' </summary>
    ''' <param name="aadate2">month date and year as a MonthDate structure of date2 - as in (date2 - date1)</param>
    ''' <param name="aadate1">month date and year as a MonthDate structure of date1 - as in (date2 - date1)</param>
    ''' <returns>the difference between date2 and date1 in months (date2 - date1)</returns>
    Public Function Subtract2Months(ByVal aadate2 As MonthDate, ByVal aadate1 As MonthDate) As Integer
        Return ((aadate2.Year - aadate1.Year) * 12) + (aadate2.Month - aadate1.Month)
    End Function

    ''' <summary>
    ''' Counts 36 dekads per year of difference, plus the difference of the year-dekad numbers.
    ''' Example: dekad 1 of January 2021 minus dekad 3 of December 2020 gives 36 + (1 - 36) = 1.
    ''' </summary>
    Public Function Subtract2Dekads(ByVal aadate2 As DekDate, ByVal aadate1 As DekDate) As Integer
        Dim ek1 As Integer
        Dim ek2 As Integer
        ek1 = YMK2EK(aadate1)
        ek2 = YMK2EK(aadate2)
        Return ((aadate2.Year - aadate1.Year) * 36) + (ek2 - ek1)
    End Function

    ''' <summary>
    ''' Day difference date2 minus date1. Within one year it is the difference of the day-of-year
    ''' values. Across years it adds the days left in the earlier year, every full year between, and
    ''' the day of year in the later year, negating when date2 is earlier. Example: 2 January 2021
    ''' minus 30 December 2020 (day 365 of a leap year) gives 2 + (366 - 365) = 3.
    ''' </summary>
    Public Function Subtract2Days(ByVal aadate2 As ADate, ByVal aadate1 As ADate) As Integer
        Dim jd1, jd2, theyear, diffdate As Integer
        Dim firstdoneflag As Boolean = False
        jd1 = DMY2JulianDate(aadate1)
        jd2 = DMY2JulianDate(aadate2)

        If aadate2.Year = aadate1.Year Then
            diffdate = jd2 - jd1
        Else
            If aadate1.Year < aadate2.Year Then
                diffdate = jd2
                For theyear = aadate1.Year + 1 To aadate2.Year - 1
                    If IsLeapYear(theyear) Then
                        diffdate = diffdate + 366
                    Else
                        diffdate = diffdate + 365
                    End If
                Next
                ' 366 or 365 minus jd1 counts the days after date1 up to the end of its year, so
                ' date1 itself is not counted.
                If IsLeapYear(aadate1.Year) Then
                    diffdate = diffdate + (366 - jd1)
                Else
                    diffdate = diffdate + (365 - jd1)
                End If

            Else
                diffdate = jd1
                For theyear = aadate2.Year + 1 To aadate1.Year - 1
                    If IsLeapYear(theyear) Then
                        diffdate = diffdate + 366
                    Else
                        diffdate = diffdate + 365
                    End If
                Next
                If IsLeapYear(aadate2.Year) Then
                    diffdate = diffdate + (366 - jd2)
                Else
                    diffdate = diffdate + (365 - jd2)
                End If
                ' The mirrored sum measures date1 minus date2, so the sign is flipped to keep the
                ' result as date2 minus date1.
                diffdate = diffdate * -1
            End If
        End If
        Return diffdate
    End Function

    ''' <summary>
    ''' Steps a month back, wrapping into earlier years 12 months at a time. Example: February 2021
    ''' minus 3 gives -1, then November 2020. A negative nummonths can give a month above 12, since
    ''' there is no forward wrap; AddMonths goes forward.
    ''' </summary>
    Public Function SubtractMonths(ByVal aadate As MonthDate, ByVal nummonths As Integer) As MonthDate
        Dim adek, ayear As Integer
        adek = aadate.Month - nummonths
        ayear = aadate.Year
        Dim retnewdate As MonthDate
        Do
            If adek <= 0 Then
                adek = adek + 12
                ayear = ayear - 1
            End If
            If adek > 0 And adek > 0 And ayear > 0 Then
            Else
                Continue Do
            End If
            Exit Do
        Loop
        retnewdate.Month = adek
        retnewdate.Year = ayear
        Return retnewdate
    End Function

    ''' <summary>
    ''' Day of year from day and month. The constants are the days before each month, one larger
    ''' from March onward in leap years. Example: 1 March is day 61 in 2020 and day 60 in 2021. A
    ''' month outside 1 to 12 returns 0, and the day is not checked against the month length.
    ''' </summary>
    Public Function DMY2JulianDate(ByVal aadate As ADate) As Integer
        Dim theyear, amonth, adate As Integer
        Dim leapyear As Boolean
        adate = aadate.Day
        amonth = aadate.Month
        theyear = aadate.Year
        Dim retjday As Integer

        If IsLeapYear(theyear) Then
            Select Case amonth
                Case 1
                    retjday = adate
                Case 2
                    retjday = 31 + adate
                Case 3
                    retjday = 60 + adate
                Case 4
                    retjday = 91 + adate
                Case 5
                    retjday = 121 + adate
                Case 6
                    retjday = 152 + adate
                Case 7
                    retjday = 182 + adate
                Case 8
                    retjday = 213 + adate
                Case 9
                    retjday = 244 + adate
                Case 10
                    retjday = 274 + adate
                Case 11
                    retjday = 305 + adate
                Case 12
                    retjday = 335 + adate
            End Select
        Else
            Select Case amonth
                Case 1
                    retjday = adate
                Case 2
                    retjday = 31 + adate
                Case 3
                    retjday = 59 + adate
                Case 4
                    retjday = 90 + adate
                Case 5
                    retjday = 120 + adate
                Case 6
                    retjday = 151 + adate
                Case 7
                    retjday = 181 + adate
                Case 8
                    retjday = 212 + adate
                Case 9
                    retjday = 243 + adate
                Case 10
                    retjday = 273 + adate
                Case 11
                    retjday = 304 + adate
                Case 12
                    retjday = 334 + adate
            End Select
        End If
        Return retjday
    End Function

    ''' <summary>
    ''' Same table for an HourDate; the hour does not affect the result.
    ''' </summary>
    Public Function DMY2JulianDate(ByVal aadate As HourDate) As Integer
        Dim theyear, amonth, adate As Integer
        Dim leapyear As Boolean
        adate = aadate.Day
        amonth = aadate.Month
        theyear = aadate.Year
        Dim retjday As Integer

        If IsLeapYear(theyear) Then
            Select Case amonth
                Case 1
                    retjday = adate
                Case 2
                    retjday = 31 + adate
                Case 3
                    retjday = 60 + adate
                Case 4
                    retjday = 91 + adate
                Case 5
                    retjday = 121 + adate
                Case 6
                    retjday = 152 + adate
                Case 7
                    retjday = 182 + adate
                Case 8
                    retjday = 213 + adate
                Case 9
                    retjday = 244 + adate
                Case 10
                    retjday = 274 + adate
                Case 11
                    retjday = 305 + adate
                Case 12
                    retjday = 335 + adate
            End Select
        Else
            Select Case amonth
                Case 1
                    retjday = adate
                Case 2
                    retjday = 31 + adate
                Case 3
                    retjday = 59 + adate
                Case 4
                    retjday = 90 + adate
                Case 5
                    retjday = 120 + adate
                Case 6
                    retjday = 151 + adate
                Case 7
                    retjday = 181 + adate
                Case 8
                    retjday = 212 + adate
                Case 9
                    retjday = 243 + adate
                Case 10
                    retjday = 273 + adate
                Case 11
                    retjday = 304 + adate
                Case 12
                    retjday = 334 + adate
            End Select
        End If
        Return retjday
    End Function

    ''' <summary>
    ''' Gregorian rule: a year divisible by 4 is a leap year unless it is a century not divisible by
    ''' 400, so 2000 is a leap year and 1900 is not. IEEERemainder can return a negative remainder,
    ''' but only the test against zero is used, and that still means exact divisibility.
    ''' </summary>
    Public Function IsLeapYear(ByVal ayear As Integer) As Boolean
        If Math.IEEERemainder(ayear, 4) = 0 Then
            If Math.IEEERemainder(ayear, 100) = 0 Then
                If Math.IEEERemainder(ayear, 400) = 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Maps a day of year to the year-dekad number 1 to 36, using the month boundaries from
    ''' DMY2JulianDate, with days 1 to 10, 11 to 20 and the rest of each month as its three dekads.
    ''' Example: day 60 is dekad 6 (29 February) in a leap year but dekad 7 (1 March) otherwise.
    ''' Days outside the table return 0.
    ''' </summary>
    Function Jdaytodekad(ByVal ajday As Integer, ByVal leapyear As Boolean) As Integer
        Dim adek As Integer
        If leapyear Then
            Select Case ajday
                Case 1 To 10
                    adek = 1
                Case 11 To 20
                    adek = 2
                Case 21 To 31
                    adek = 3
                Case 32 To 41
                    adek = 4
                Case 42 To 51
                    adek = 5
                Case 52 To 60
                    adek = 6
                Case 61 To 70
                    adek = 7
                Case 71 To 80
                    adek = 8
                Case 81 To 91
                    adek = 9
                Case 92 To 101
                    adek = 10
                Case 102 To 111
                    adek = 11
                Case 112 To 121
                    adek = 12
                Case 122 To 131
                    adek = 13
                Case 132 To 141
                    adek = 14
                Case 142 To 152
                    adek = 15
                Case 153 To 162
                    adek = 16
                Case 163 To 172
                    adek = 17
                Case 173 To 182
                    adek = 18
                Case 183 To 192
                    adek = 19
                Case 193 To 202
                    adek = 20
                Case 203 To 213
                    adek = 21
                Case 214 To 223
                    adek = 22
                Case 224 To 233
                    adek = 23
                Case 234 To 244
                    adek = 24
                Case 245 To 254
                    adek = 25
                Case 255 To 264
                    adek = 26
                Case 265 To 274
                    adek = 27
                Case 275 To 284
                    adek = 28
                Case 285 To 294
                    adek = 29
                Case 295 To 305
                    adek = 30
                Case 306 To 315
                    adek = 31
                Case 316 To 325
                    adek = 32
                Case 326 To 335
                    adek = 33
                Case 336 To 345
                    adek = 34
                Case 346 To 355
                    adek = 35
                Case 356 To 366
                    adek = 36
            End Select
        Else
            Select Case ajday
                Case 1 To 10
                    adek = 1
                Case 11 To 20
                    adek = 2
                Case 21 To 31
                    adek = 3
                Case 32 To 41
                    adek = 4
                Case 42 To 51
                    adek = 5
                Case 52 To 59
                    adek = 6
                Case 60 To 69
                    adek = 7
                Case 70 To 79
                    adek = 8
                Case 80 To 90
                    adek = 9
                Case 91 To 100
                    adek = 10
                Case 101 To 110
                    adek = 11
                Case 111 To 120
                    adek = 12
                Case 121 To 130
                    adek = 13
                Case 131 To 140
                    adek = 14
                Case 141 To 151
                    adek = 15
                Case 152 To 161
                    adek = 16
                Case 162 To 171
                    adek = 17
                Case 172 To 181
                    adek = 18
                Case 182 To 191
                    adek = 19
                Case 192 To 201
                    adek = 20
                Case 202 To 212
                    adek = 21
                Case 213 To 222
                    adek = 22
                Case 223 To 232
                    adek = 23
                Case 233 To 243
                    adek = 24
                Case 244 To 253
                    adek = 25
                Case 254 To 263
                    adek = 26
                Case 264 To 273
                    adek = 27
                Case 274 To 283
                    adek = 28
                Case 284 To 293
                    adek = 29
                Case 294 To 304
                    adek = 30
                Case 305 To 314
                    adek = 31
                Case 315 To 324
                    adek = 32
                Case 325 To 334
                    adek = 33
                Case 335 To 344
                    adek = 34
                Case 345 To 354
                    adek = 35
                Case 355 To 365
                    adek = 36
            End Select
        End If
        Return adek
    End Function

    ''' <summary>
    ''' Year-dekad number from month and dekad, computed as month * 3 - 3 + dekad. Dekad 2 of March
    ''' is 9 - 3 + 2 = 8, and dekad 3 of December is 36. The year is ignored and nothing is
    ''' range-checked.
    ''' </summary>
    Public Function YMK2EK(ByVal ayrmondek As DekDate) As Integer
        Dim theek As Integer
        theek = (((ayrmondek.Month * 3))) - 3 + ayrmondek.Dekad
        Return theek
    End Function

    ''' <summary>
    ''' Inverse of YMK2EK. A remainder of 0 means the third dekad of month anEK \ 3; otherwise the
    ''' remainder is the dekad and the month is the quotient plus one. Example: 8 gives remainder 2
    ''' and quotient 2, so dekad 2 of March, and 36 gives dekad 3 of December. An input of 0 gives
    ''' dekad 3 of month 0.
    ''' </summary>
    Public Function EK2YMK(ByVal anEK As Integer, ByVal aYear As Integer) As DekDate
        Dim adek, amonth As Integer
        Dim kmod As Integer
        kmod = anEK Mod 3
        amonth = anEK \ 3
        If kmod = 0 Then
            adek = 3
        Else
            adek = kmod
            amonth = amonth + 1
        End If
        Dim retYrMonDek As DekDate
        retYrMonDek.Dekad = adek
        retYrMonDek.Month = amonth
        retYrMonDek.Year = aYear
        Return retYrMonDek
    End Function

    ''' <summary>
    ''' Month from day of year, using the same boundaries as DMY2JulianDate. Day 60 is February in a
    ''' leap year and March otherwise, and out-of-range days give 0.
    ''' </summary>
    Function Jdaytomonth(ByVal ajday As Integer, ByVal leapyear As Boolean) As Integer
        Dim amonth As Integer
        If leapyear Then
            Select Case ajday
                Case 1 To 31
                    amonth = 1
                Case 32 To 60
                    amonth = 2
                Case 61 To 91
                    amonth = 3
                Case 92 To 121
                    amonth = 4
                Case 122 To 152
                    amonth = 5
                Case 153 To 182
                    amonth = 6
                Case 183 To 213
                    amonth = 7
                Case 214 To 244
                    amonth = 8
                Case 245 To 274
                    amonth = 9
                Case 275 To 305
                    amonth = 10
                Case 306 To 335
                    amonth = 11
                Case 336 To 366
                    amonth = 12
            End Select
        Else
            Select Case ajday
                Case 1 To 31
                    amonth = 1
                Case 32 To 59
                    amonth = 2
                Case 60 To 90
                    amonth = 3
                Case 91 To 120
                    amonth = 4
                Case 121 To 151
                    amonth = 5
                Case 152 To 181
                    amonth = 6
                Case 182 To 212
                    amonth = 7
                Case 213 To 243
                    amonth = 8
                Case 244 To 273
                    amonth = 9
                Case 274 To 304
                    amonth = 10
                Case 305 To 334
                    amonth = 11
                Case 335 To 365
                    amonth = 12
            End Select
        End If
        Return amonth
    End Function
    ''' <summary>
    ''' a function to convert a julian day to its equivalent date. 
    ''' </summary>
    ''' <param name="ayear">default = 0, the year should be specified if day of the month is needed</param>
    ''' <remarks>The function does not take in the month as it cannot give the day of the month
    ''' in that case (since it does not know to which month the day belongs),  if the year is not given
    ''' the function returns year=0. If it is a leapyear pass True, if not pass False</remarks>
    Function JdaytoDMY(ByVal ajday As Integer, ByVal leapyear As Boolean, Optional ByVal ayear As Integer = 0) As ADate
        ' Splits a day of year into month and day of month by subtracting the days before that
        ' month. Example: day 60 gives 29 February in a leap year and 1 March otherwise. Days
        ' outside 1 to 365, or 1 to 366 in a leap year, leave both month and day at 0.
        Dim amonth, aday As Integer
        If leapyear Then
            Select Case ajday
                Case 1 To 31
                    amonth = 1
                    aday = ajday - 0
                Case 32 To 60
                    amonth = 2
                    aday = ajday - 31
                Case 61 To 91
                    amonth = 3
                    aday = ajday - 60
                Case 92 To 121
                    amonth = 4
                    aday = ajday - 91
                Case 122 To 152
                    amonth = 5
                    aday = ajday - 121
                Case 153 To 182
                    amonth = 6
                    aday = ajday - 152
                Case 183 To 213
                    amonth = 7
                    aday = ajday - 182
                Case 214 To 244
                    amonth = 8
                    aday = ajday - 213
                Case 245 To 274
                    amonth = 9
                    aday = ajday - 244
                Case 275 To 305
                    amonth = 10
                    aday = ajday - 274
                Case 306 To 335
                    amonth = 11
                    aday = ajday - 305
                Case 336 To 366
                    amonth = 12
                    aday = ajday - 335
            End Select
        Else
            Select Case ajday
                Case 1 To 31
                    amonth = 1
                    aday = ajday - 0
                Case 32 To 59
                    amonth = 2
                    aday = ajday - 31
                Case 60 To 90
                    amonth = 3
                    aday = ajday - 59
                Case 91 To 120
                    amonth = 4
                    aday = ajday - 90
                Case 121 To 151
                    amonth = 5
                    aday = ajday - 120
                Case 152 To 181
                    amonth = 6
                    aday = ajday - 151
                Case 182 To 212
                    amonth = 7
                    aday = ajday - 181
                Case 213 To 243
                    amonth = 8
                    aday = ajday - 212
                Case 244 To 273
                    amonth = 9
                    aday = ajday - 243
                Case 274 To 304
                    amonth = 10
                    aday = ajday - 273
                Case 305 To 334
                    amonth = 11
                    aday = ajday - 304
                Case 335 To 365
                    amonth = 12
                    aday = ajday - 334
            End Select
        End If
        Dim retdum As ADate
        retdum.Day = aday
        retdum.Month = amonth
        retdum.Year = ayear
        Return retdum
    End Function
    ''' <summary>
    ''' converts the name of a month to its equivalent numeric month value (first m 1) 
    ''' Possible values are January - 1, February - 2, March - 3 ....December - 12. 
    ''' </summary>
    ''' <returns>1 to 12</returns>
    ''' <remarks>Accepts the month name either written completely or with the first 3 chars
    ''' it is an all lower case or all uppper case month name e.g "JAN" or "jan" or "Jan" are all possible
    ''' If string is unrecognised as a month name then value 0 is returned</remarks>
    Function MonthStringToNumeric(ByVal amonth As String) As Integer
        Dim Mon As Integer
        Dim pf3 As String
        pf3 = amonth.ToLower
        ' Only the exact full name or the three-letter form matches, so "Sept" or text with
        ' surrounding spaces returns 0. May has a single spelling that serves as both forms.
        If pf3 = "january" OrElse pf3 = "jan" Then
            Mon = 1
        ElseIf pf3 = "february" OrElse pf3 = "feb" Then
            Mon = 2
        ElseIf pf3 = "march" OrElse pf3 = "mar" Then
            Mon = 3
        ElseIf pf3 = "april" OrElse pf3 = "apr" Then
            Mon = 4
        ElseIf pf3 = "may" Then
            Mon = 5
        ElseIf pf3 = "june" OrElse pf3 = "jun" Then
            Mon = 6
        ElseIf pf3 = "july" OrElse pf3 = "jul" Then
            Mon = 7
        ElseIf pf3 = "august" OrElse pf3 = "aug" Then
            Mon = 8
        ElseIf pf3 = "september" OrElse pf3 = "sep" Then
            Mon = 9
        ElseIf pf3 = "october" OrElse pf3 = "oct" Then
            Mon = 10
        ElseIf pf3 = "november" OrElse pf3 = "nov" Then
            Mon = 11
        ElseIf pf3 = "december" OrElse pf3 = "dec" Then
            Mon = 12
        End If
        Return Mon
    End Function

    ''' <summary>
    ''' Pads 0 to 9 with one leading zero and writes 10 and above as they are, so 123 stays "123".
    ''' Negative input returns a fixed message text instead of digits.
    ''' </summary>
    Public Function justify2digitstr(ByVal adigit As Integer) As String
        Dim retstr As String
        If adigit < 0 Then
            Return "negative digit won't work"
        End If
        If adigit < 10 Then
            retstr = "0" & adigit
        Else
            retstr = adigit
        End If
        Return retstr
    End Function

    ''' <summary>
    ''' Pads to three digits for day-of-year codes: 5 gives "005", 64 gives "064" and 300 stays
    ''' "300". Negative input returns the same message text as justify2digitstr.
    ''' </summary>
    Function justify3digitstr(ByVal adigit As Integer) As String
        Dim retstr As String
        If adigit < 0 Then
            Return "negative digit won't work"
        End If
        If adigit < 10 Then
            retstr = "00" & adigit
        ElseIf adigit < 100 Then
            retstr = "0" & adigit
        Else
            retstr = adigit
        End If
        Return retstr
    End Function

    ''' <summary>
    ''' Tests the daily, dekadal and monthly groups in turn. The groups are disjoint exact strings,
    ''' so the order does not change the outcome. A pentadal or unknown code reaches the end of the
    ''' function, which then returns the default (zero) value of MainModule.dataduration.
    ''' </summary>
    Function GetDataDuration(ByVal adateformat As String) As MainModule.dataduration
        If IsDateFormatDaily(adateformat) Then
            Return MainModule.dataduration.day
        ElseIf IsDateFormatDekadal(adateformat) Then
            Return MainModule.dataduration.dekad
        ElseIf IsDateFormatMonthly(adateformat) Then
            Return MainModule.dataduration.month
        End If
    End Function

    ''' <summary>
    ''' Nominal dekad length: 10 for the first two dekads and for dekad 3 of 30-day months, 11 for
    ''' dekad 3 of 31-day months, and 8 for February whatever the year. An unknown dekad or month
    ''' gives 0.
    ''' </summary>
    Function GetAvgNumDaysInDekad(ByVal adekdate As DekDate) As Integer
        Dim theNumDays As Integer
        Select Case adekdate.Dekad
            Case 1, 2
                theNumDays = 10
            Case 3
                Select Case adekdate.Month
                    Case 1, 3, 5, 7, 8, 10, 12
                        theNumDays = 11
                    Case 2
                        theNumDays = 8
                    Case 4, 6, 9, 11
                        theNumDays = 10
                End Select
        End Select
        Return theNumDays
    End Function

    ''' <summary>
    ''' Same as GetAvgNumDaysInDekad, except that February's third dekad has 9 days in leap years.
    ''' The result therefore matches the span from GetDekadStartAndEndDays: dekad 3 of February 2024
    ''' gives 9 (days 21 to 29).
    ''' </summary>
    Function GetNumDaysInDekad(ByVal adekdate As DekDate) As Integer
        Dim theNumDays As Integer
        Select Case adekdate.Dekad
            Case 1, 2
                theNumDays = 10
            Case 3
                Select Case adekdate.Month
                    Case 1, 3, 5, 7, 8, 10, 12
                        theNumDays = 11
                    Case 2
                        If IsLeapYear(adekdate.Year) Then
                            theNumDays = 9
                        Else
                            theNumDays = 8
                        End If
                    Case 4, 6, 9, 11
                        theNumDays = 10
                End Select
        End Select
        Return theNumDays
    End Function

End Module
