' Converts between calendar dates, dekads and months, does date arithmetic on them, and builds or
' parses date-stamped file names. A dekad here is a ten-day block: days 1–10, days 11–20, and day
' 21 to the end of the month, so a year has 36 of them. Dates travel as the ADate, DekDate and
' MonthDate types. Most conversions meet at the day-of-year number from DMY2JulianDate, which
' Jdaytodekad, Jdaytomonth and JdaytoDMY map back, while YMK2EK and EK2YMK switch a dekad between
' month/dekad form and its 1–36 rank in the year. Every member is Shared and no fields exist, so
' the methods keep no state and can be called in any order.
Imports gisfunctions.gisTypes
Imports gisfunctions.constants
Public Class DateFunctions

    '****************************************************************************
    '     
    'This functions also exists in gisdefinitions.dll. 
    'In this module it is used for historical foreign
    'pathnames (defined in gisdefinitions). The functions is copied here to 
    'prevent circular references between gisfunctions and gisdefinitions.
    '
    '****************************************************************************
    Public Shared Function PutYearInPathDateFormat(ByVal thepath As String, ByVal ayear As Integer)
        ' Replaces a tag wrapped in two asterisks with the year. For example, "data*yyyy*.tif"
        ' with 2015 gives "data2015.tif", and "data*yy*.tif" gives "data15.tif". A path without
        ' any asterisk is returned unchanged.
        Dim newpath As String
        Dim yy As String
        If thepath.Contains("*") Then
            ' Both asterisks are removed before the tag is cut out, so yposb and ypose end up as
            ' the 0-based start and end of the tag in the shortened string. With "data*yyyy*.tif",
            ' yposb is 4 and the string becomes "datayyyy*.tif". The second IndexOf then gives 8,
            ' and removing that asterisk leaves "datayyyy.tif".
            Dim yposb As Integer = thepath.IndexOf("*")
            thepath = thepath.Remove(yposb, 1)
            ' If the path has only one asterisk, IndexOf returns -1 here and the Remove on the
            ' next line throws ArgumentOutOfRangeException.
            Dim ypose As Integer = thepath.IndexOf("*")
            thepath = thepath.Remove(ypose, 1)
            ' Mid is 1-based, hence yposb + 1; the tag length is ypose - yposb, which is 4 for
            ' "yyyy".
            Dim atag As String = Mid(thepath, yposb + 1, ypose - yposb)
            ' The tag is compared case-insensitively. Any tag other than yy or yyyy leaves yy as
            ' Nothing, so the concatenation below simply drops the tag: "a*xx*b" becomes "ab".
            Select Case atag.ToLower
                Case "yy"
                    yy = Right(ayear, 2)
                Case "yyyy"
                    yy = ayear
            End Select
            ' Left keeps the yposb characters before the tag and Right keeps everything after
            ' position ypose, so only the tag itself is replaced.
            newpath = Left(thepath, yposb) & yy & Right(thepath, Len(thepath) - ypose)
        Else
            newpath = thepath
        End If

        Return newpath

    End Function
    ''' <summary>
    ''' Builds prefix + date code + suffix for a dekad. With year 2015, month 3 and dekad 2, YYYYMMK
    ''' gives "2015032", YYYYMK gives "201532", and YYYYEK gives "201508" because the dekad-of-year
    ''' is 8. The format is matched case-insensitively. An unknown format leaves shortfn as Nothing,
    ''' so the result is just prefix + suffix, the same as N/A.
    ''' </summary>
    Public Shared Function MakeDekadDateFileName(ByVal aformat As String, ByVal aDekDate As DekDate, _
                                                 ByVal fpref As String, ByVal fsuff As String) As String
        Dim shortfn As String

        Select Case aformat.ToUpper
            Case "YYYYMMK"
                ' Only the month is zero-padded; the dekad is always one digit.
                shortfn = aDekDate.Year & justify2digitstr(aDekDate.Month) & aDekDate.Dekad
            Case "YYYYMK"
                ' The unpadded month makes these names ambiguous in length: month 3 gives 7
                ' characters but month 11 gives 8, so GetDekadFromFileName cannot read this layout
                ' and has no case for it.
                shortfn = aDekDate.Year & aDekDate.Month & aDekDate.Dekad
            Case "YYYYEK"
                shortfn = aDekDate.Year & justify2digitstr(YMK2EK(aDekDate))
            Case "YYYYE"
                shortfn = aDekDate.Year & CStr(YMK2EK(aDekDate))
            Case "YYMMK"
                ' Right on the integer year takes its last two digits as a string, so 2005 gives
                ' "05".
                shortfn = Right(aDekDate.Year, 2) & justify2digitstr(aDekDate.Month) & aDekDate.Dekad
            Case "YYMK"
                shortfn = Right(aDekDate.Year, 2) & aDekDate.Month & aDekDate.Dekad
            Case "YYEK"
                shortfn = Right(aDekDate.Year, 2) & justify2digitstr(YMK2EK(aDekDate))
            Case "YYE"
                shortfn = Right(aDekDate.Year, 2) & CStr(YMK2EK(aDekDate))
            Case "MMK"
                shortfn = justify2digitstr(aDekDate.Month) & aDekDate.Dekad
            Case "EK"
                shortfn = justify2digitstr(YMK2EK(aDekDate))
            Case "K"
                ' The K format yields the unpadded dekad-of-year from YMK2EK (1–36), not the dekad
                ' within the month.
                shortfn = YMK2EK(aDekDate)
            Case "N/A"
                shortfn = ""
        End Select

        Return fpref & shortfn & fsuff

    End Function
    ''' <summary>
    ''' Month counterpart of MakeDekadDateFileName. With year 2015 and month 3, YYYYMM gives
    ''' "201503" and YYM gives "153". An unknown format again returns prefix + suffix only.
    ''' </summary>
    Public Shared Function MakeMonthDateFileName(ByVal aformat As String, ByVal aDekDate As MonthDate, _
                                                 ByVal fpref As String, ByVal fsuff As String) As String
        Dim shortfn As String

        Select Case aformat.ToUpper
            Case "YYYYMM"
                shortfn = aDekDate.Year & justify2digitstr(aDekDate.Month)
            Case "YYYYM"
                shortfn = aDekDate.Year & aDekDate.Month
            Case "YYMM"
                shortfn = Right(aDekDate.Year, 2) & justify2digitstr(aDekDate.Month)
            Case "YYM"
                shortfn = Right(aDekDate.Year, 2) & aDekDate.Month
            Case "MM"
                shortfn = justify2digitstr(aDekDate.Month)
            Case "M"
                shortfn = aDekDate.Month
            Case "N/A"
                shortfn = ""
        End Select

        Return fpref & shortfn & fsuff

    End Function

    ''' <summary>
    ''' Returns the three-letter English month abbreviation for 1–12. Any other number returns an
    ''' empty string.
    ''' </summary>
    Public Shared Function MM2MMM(ByVal month_number As Integer) As String
        Dim monthstring As String = ""
        Select Case month_number
            Case 1
                monthstring = "Jan"
            Case 2
                monthstring = "Feb"
            Case 3
                monthstring = "Mar"
            Case 4
                monthstring = "Apr"
            Case 5
                monthstring = "May"
            Case 6
                monthstring = "Jun"
            Case 7
                monthstring = "Jul"
            Case 8
                monthstring = "Aug"
            Case 9
                monthstring = "Sep"
            Case 10
                monthstring = "Oct"
            Case 11
                monthstring = "Nov"
            Case 12
                monthstring = "Dec"
        End Select
        Return monthstring
    End Function
    ''' <summary>
    ''' Returns the full English month name for 1–12. Any other number returns an empty string.
    ''' </summary>
    Public Shared Function MM2MMMMM(ByVal month_number As Integer) As String
        Dim monthstring As String = ""
        Select Case month_number
            Case 1
                monthstring = "January"
            Case 2
                monthstring = "February"
            Case 3
                monthstring = "March"
            Case 4
                monthstring = "April"
            Case 5
                monthstring = "May"
            Case 6
                monthstring = "June"
            Case 7
                monthstring = "July"
            Case 8
                monthstring = "August"
            Case 9
                monthstring = "September"
            Case 10
                monthstring = "October"
            Case 11
                monthstring = "November"
            Case 12
                monthstring = "December"
        End Select
        Return monthstring
    End Function
    ''' <summary>
    ''' Case-insensitive inverse of MM2MMM. An unrecognised string returns 0, the Integer default,
    ''' so callers can test for 0.
    ''' </summary>
    Public Shared Function MMM2MM(ByVal month_string As String) As Integer
        Dim month_number As Integer
        Select Case month_string.ToLower
            Case "jan"
                month_number = 1
            Case "feb"
                month_number = 2
            Case "mar"
                month_number = 3
            Case "apr"
                month_number = 4
            Case "may"
                month_number = 5
            Case "jun"
                month_number = 6
            Case "jul"
                month_number = 7
            Case "aug"
                month_number = 8
            Case "sep"
                month_number = 9
            Case "oct"
                month_number = 10
            Case "nov"
                month_number = 11
            Case "dec"
                month_number = 12
        End Select
        Return month_number
    End Function
    ''' <summary>
    ''' Case-insensitive inverse of MM2MMMMM. Unknown names return 0.
    ''' </summary>
    Public Shared Function MMMMM2MM(ByVal month_string As String) As Integer
        Dim month_number As Integer
        Select Case month_string.ToLower
            Case "january"
                month_number = 1
            Case "february"
                month_number = 2
            Case "march"
                month_number = 3
            Case "april"
                month_number = 4
            Case "may"
                month_number = 5
            Case "june"
                month_number = 6
            Case "july"
                month_number = 7
            Case "august"
                month_number = 8
            Case "september"
                month_number = 9
            Case "october"
                month_number = 10
            Case "november"
                month_number = 11
            Case "december"
                month_number = 12
        End Select
        Return month_number
    End Function
    ''' <summary>
    ''' Fills a DekDate from its parts without range checks, so a dekad of 4 or a month of 13 is
    ''' stored as given.
    ''' </summary>
    Public Shared Function MakeDekDate(ByVal aDekad As Integer, ByVal aMonth As Integer, ByVal aYear As Integer) As DekDate
        MakeDekDate.Dekad = aDekad
        MakeDekDate.Month = aMonth
        MakeDekDate.Year = aYear
    End Function
    ''' <summary>
    ''' Fills an ADate from its parts without checking that the day exists in that month.
    ''' </summary>
    Public Shared Function MakeDayDate(ByVal aDay As Integer, ByVal aMonth As Integer, ByVal aYear As Integer) As ADate
        MakeDayDate.Day = aDay
        MakeDayDate.Month = aMonth
        MakeDayDate.Year = aYear
    End Function
    Public Shared Function YMD2YMK(ByVal aday As ADate) As DekDate
        ' Chains three steps: day-of-year, then dekad-of-year, then month and dekad. For 15 March
        ' 2021 (not a leap year), the day-of-year is 59 + 15 = 74. Jdaytodekad maps that to 8, and
        ' EK2YMK(8) gives dekad 2 of month 3.
        YMD2YMK = EK2YMK(Jdaytodekad(DMY2JulianDate(aday), IsLeapYear(aday.Year)), aday.Year)
    End Function
    ''' <summary>
    ''' Writes the first and last calendar day of a dekad into the two ByRef dates; it returns no
    ''' useful value. Only the third dekad varies in length: it ends on 28 or 29 in February and on
    ''' 30 or 31 in other months. A dekad number outside 1–3 sets month and year but leaves both Day
    ''' fields as they were passed in.
    ''' </summary>
    Public Shared Function GetDekadStartAndEndDays(ByVal adekad As DekDate, ByRef startday As ADate, ByRef endday As ADate)

        Dim amonth As Integer = adekad.Month
        Dim ayr As Integer = adekad.Year
        startday.Month = adekad.Month
        endday.Month = adekad.Month
        startday.Year = adekad.Year
        endday.Year = adekad.Year

        If adekad.Dekad = 1 Then
            startday.Day = 1
            endday.Day = 10
        ElseIf adekad.Dekad = 2 Then
            startday.Day = 11
            endday.Day = 20
        ElseIf adekad.Dekad = 3 Then
            startday.Day = 21
            Select Case amonth
                Case 1, 3, 5, 7, 8, 10, 12
                    endday.Day = 31
                Case 2
                    ' February's third dekad ends on the 29th only when IsLeapYear says the
                    ' dekad's year is leap.
                    If IsLeapYear(ayr) = True Then
                        endday.Day = 29
                    Else
                        endday.Day = 28
                    End If
                Case 4, 6, 9, 11
                    endday.Day = 30
            End Select
        End If

    End Function
    ''' <summary>
    ''' Builds prefix + date code + suffix for a single day. For 5 February 2021, the day-of-year is
    ''' 36, so YYYYJ gives "202136", YYYYJJJ gives "2021036", YYYYMMDD gives "20210205" and YYMD
    ''' gives "2125". Only the forms with JJJ, MM and DD are fixed-width. An unknown format returns
    ''' prefix + suffix.
    ''' </summary>
    Public Shared Function MakeDateFileName(ByVal aformat As String, ByVal aADate As ADate, _
                                            ByVal fpref As String, ByVal fsuff As String) As String
        Dim shortfn As String
        ' All padded variants are computed up front so that each Select branch only concatenates.
        Dim julianD As Integer = DMY2JulianDate(aADate)
        Dim skeys As String = justify2digitstr(aADate.Day)
        Dim smkeys As String = justify2digitstr(aADate.Month)
        Dim sjjj As String = justify3digitstr(julianD)
        Dim syy As String = Right(aADate.Year, 2)

        Select Case UCase(aformat)
            Case "YYYYJ"
                shortfn = aADate.Year & julianD
            Case "YYYYJJJ"
                shortfn = aADate.Year & sjjj
            Case "YYYYMD"
                shortfn = aADate.Year & aADate.Month & aADate.Day
            Case "YYYYMMD"
                shortfn = aADate.Year & smkeys & aADate.Day
            Case "YYYYMMDD"
                shortfn = aADate.Year & smkeys & skeys
            Case "YYJ"
                shortfn = syy & julianD
            Case "YYJJJ"
                shortfn = syy & sjjj
            Case "YYMD"
                shortfn = syy & aADate.Month & aADate.Day
            Case "YYMMD"
                shortfn = syy & smkeys & aADate.Day
            Case "YYMMDD"
                shortfn = syy & smkeys & skeys
            Case "N/A"
                shortfn = ""
        End Select

        Return fpref & shortfn & fsuff

    End Function
    ''' <summary>
    ''' Parses a dekad back from a file name written by MakeDekadDateFileName, for the YYYYEK, YYEK,
    ''' YYYYMMK and YYMMK layouts only. The date digits must start right after fpref; only the
    ''' length of fpref is used, not its text. Any other format returns the result without assigning
    ''' any of its fields.
    ''' </summary>
    Public Shared Function GetDekadFromFileName(ByVal afname As String, ByVal aformat As String, ByVal fpref As String) As DekDate
        ' Directory parts are stripped so that the character offsets count from the start of the
        ' bare file name.
        Dim afill As String = System.IO.Path.GetFileName(afname)
        Try
            Select Case UCase(aformat)
                Case "YYYYEK"
                    With GetDekadFromFileName
                        .Year = CInt(afill.Substring(Len(fpref), 4))
                        ' The whole result is replaced by EK2YMK, which also fills Month and
                        ' Dekad; the year set just above is passed back in. For example,
                        ' "pre201508" with prefix "pre" gives year 2015, dekad-of-year 8, which is
                        ' dekad 2 of March.
                        GetDekadFromFileName = EK2YMK(CInt(afill.Substring(Len(fpref) + 4, 2)), .Year)
                    End With
                Case "YYEK"
                    With GetDekadFromFileName
                        .Year = CInt(afill.Substring(Len(fpref), 2))
                        ' Two-digit years pivot at 30: "05" becomes 2005 and "95" becomes 1995.
                        If .Year < 30 Then
                            .Year += 2000
                        Else
                            .Year += 1900
                        End If
                        GetDekadFromFileName = EK2YMK(CInt(afill.Substring(Len(fpref) + 2, 2)), .Year)
                    End With
                Case "YYYYMMK"
                    With GetDekadFromFileName
                        .Year = CInt(afill.Substring(Len(fpref), 4))
                        .Month = CInt(afill.Substring(Len(fpref) + 4, 2))
                        .Dekad = CInt(afill.Substring(Len(fpref) + 4 + 2, 1))
                    End With
                Case "YYMMK"
                    With GetDekadFromFileName
                        .Year = CInt(afill.Substring(Len(fpref), 2))
                        If .Year < 30 Then
                            .Year += 2000
                        Else
                            .Year += 1900
                        End If
                        .Month = CInt(afill.Substring(Len(fpref) + 2, 2))
                        .Dekad = CInt(afill.Substring(Len(fpref) + 2 + 2, 1))
                    End With
            End Select
        Catch ex As Exception
            MsgBox("The file " & afill & " is not in the correct filenaming format. Please check if this is the correct file.")
        End Try

    End Function
    ''' <summary>
    ''' Steps a day back by numdays, one month per loop pass. Whenever the day drops to zero or
    ''' below, it adds the length of the previous month and moves the month back. For example, 3
    ''' March 2020 minus 5 gives a working day of -2, plus 29 for the leap February, which is 27
    ''' February 2020.
    ''' </summary>
    Public Shared Function SubtractDays(ByVal aADate As ADate, ByVal numdays As Integer) As ADate
        Dim dw As Integer = aADate.Day - numdays
        Dim mw As Integer = aADate.Month
        Dim yw As Integer = aADate.Year

        Do
            If dw <= 0 Then

                ' Each case adds the length of the month before mw, not of mw itself. Case 1 adds
                ' December's 31, and case 3 adds February's length in year yw.
                Select Case mw

                    Case 1
                        dw = 31 + dw
                    Case 2
                        dw = 31 + dw
                    Case 3
                        If IsLeapYear(yw) = True Then
                            dw = 29 + dw
                        Else
                            dw = 28 + dw
                        End If
                    Case 4
                        dw = 31 + dw
                    Case 5
                        dw = 30 + dw
                    Case 6
                        dw = 31 + dw
                    Case 7
                        dw = 30 + dw
                    Case 8
                        dw = 31 + dw
                    Case 9
                        dw = 31 + dw
                    Case 10
                        dw = 30 + dw
                    Case 11
                        dw = 31 + dw
                    Case 12
                        dw = 30 + dw

                End Select
                mw = mw - 1
            End If
            ' The month wraps from 0 to 12 with a year borrow. This is checked on every pass, so a
            ' long subtraction can cross several years.
            If mw <= 0 Then
                mw = mw + 12
                yw = yw - 1
            End If
        Loop Until dw > 0 And mw > 0 And yw > 0

        With SubtractDays
            .Day = dw
            .Month = mw
            .Year = yw
        End With

    End Function
    ''' <summary>
    ''' Moves a day forward by numdays, peeling off the length of the current month until the day
    ''' fits. For example, 28 February 2021 plus 3 gives a working day of 31. February has 28 days,
    ''' so that becomes 3 March 2021. It only handles forward movement: a negative numdays that
    ''' takes the day below 1 is returned unchanged, as zero or negative.
    ''' </summary>
    Public Shared Function AddDays(ByVal aADate As ADate, ByVal numdays As Integer) As ADate
        Dim dw As Integer = aADate.Day + numdays
        Dim mw As Integer = aADate.Month
        Dim yw As Integer = aADate.Year
        Dim lastday As Integer
        Dim notdone As Boolean = False
        ' yes and no are both False and are never changed. They exist only so that yes = no below
        ' evaluates to True.
        Dim yes As Boolean = False
        Dim no As Boolean = False

        Do
            Select Case mw

                Case 1
                    lastday = 31
                Case 2
                    If IsLeapYear(yw) = True Then
                        lastday = 29
                    Else
                        lastday = 28
                    End If
                Case 3
                    lastday = 31
                Case 4
                    lastday = 30
                Case 5
                    lastday = 31
                Case 6
                    lastday = 30
                Case 7
                    lastday = 31
                Case 8
                    lastday = 31
                Case 9
                    lastday = 30
                Case 10
                    lastday = 31
                Case 11
                    lastday = 30
                Case 12
                    lastday = 31

            End Select

            ' This sets notdone to True once the working day fits inside month mw, which ends the
            ' loop.
            If dw <= lastday Then notdone = (yes = no)

            If dw > lastday Then
                dw = dw - lastday
                mw = mw + 1
                ' Crossing December rolls the month to January of the next year. February's length
                ' is then taken from the new year on the next pass.
                If mw > 12 Then
                    mw = 1
                    yw = yw + 1
                End If
            End If

        Loop Until notdone = True

        With AddDays
            .Day = dw
            .Month = mw
            .Year = yw
        End With

    End Function
    ''' <summary>
    ''' Steps a dekad back by numdeks, borrowing three dekads per month and twelve months per year.
    ''' For example, dekad 1 of January 2020 minus 2 gives a working dekad of -1. That becomes dekad
    ''' 2 of month 0, which wraps to dekad 2 of December 2019.
    ''' </summary>
    Public Shared Function SubtractDekads(ByVal aADate As DekDate, ByVal numdeks As Integer) As DekDate
        Dim kw As Integer = aADate.Dekad - numdeks
        Dim mw As Integer = aADate.Month
        Dim yw As Integer = aADate.Year

        Do
            If kw <= 0 Then
                kw = kw + 3
                mw = mw - 1
            End If
            If mw <= 0 Then
                mw = mw + 12
                yw = yw - 1
            End If
        Loop Until kw > 0 And mw > 0 And yw > 0

        With SubtractDekads
            .Dekad = kw
            .Month = mw
            .Year = yw
        End With

    End Function
    ''' <summary>
    ''' Steps a dekad forward, carrying three dekads per month and one month per loop pass. For
    ''' example, dekad 3 of December 2020 plus 2 gives a working dekad of 5. That becomes dekad 2 of
    ''' month 13, which is dekad 2 of January 2021.
    ''' </summary>
    Public Shared Function AddDekads(ByVal aADate As DekDate, ByVal numdeks As Integer) As DekDate
        Dim kw As Integer = aADate.Dekad + numdeks
        Dim mw As Integer = aADate.Month
        Dim yw As Integer = aADate.Year

        Do
            If kw > 3 Then
                kw = kw - 3
                mw = mw + 1
            End If
            If mw > 12 Then
                mw = mw - 12
                yw = yw + 1
            End If
        Loop Until kw <= 3 And mw <= 12

        With AddDekads
            .Dekad = kw
            .Month = mw
            .Year = yw
        End With

    End Function
    ''' <summary>
    ''' Reuses AddDekads by treating the month as its first dekad and adding three dekads per month.
    ''' Adding 3n dekads to dekad 1 always lands on dekad 1, so only the month and year are copied
    ''' back. For example, November 2020 plus 3 months gives February 2021.
    ''' </summary>
    Public Shared Function AddMonths(ByVal aMonthDate As MonthDate, ByVal nummonths As Integer) As MonthDate
        Dim emp As Integer = nummonths * 3      'convert months to dekads
        Dim emp2 As New DekDate
        emp2.Dekad = 1
        emp2.Month = aMonthDate.Month
        emp2.Year = aMonthDate.Year
        Dim ans As DekDate = AddDekads(emp2, emp)
        With AddMonths
            .Month = ans.Month
            .Year = ans.Year
        End With
    End Function
    ''' <summary>
    ''' Month difference that ignores the dekad field. For example, March 2021 minus November 2020
    ''' is 12 + (3 - 11) = 4. The result is negative when the second date comes after the first.
    ''' </summary>
    Public Shared Function Subtract2Months(ByVal aADate2 As DekDate, ByVal aADate1 As DekDate) As Integer
        Subtract2Months = (aADate2.Year - aADate1.Year) * 12 + (aADate2.Month - aADate1.Month)
    End Function
    ''' <summary>
    ''' Dekad difference counted as 36 dekads per year plus the difference of the dekad-of-year
    ''' ranks. For example, dekad 1 of January 2021 minus dekad 3 of December 2020 gives 36 + (1 -
    ''' 36) = 1.
    ''' </summary>
    Public Shared Function Subtract2Dekads(ByVal aADate2 As DekDate, ByVal aADate1 As DekDate) As Integer
        Dim revek1 As Integer = YMK2EK(aADate1)
        Dim revek2 As Integer = YMK2EK(aADate2)
        Subtract2Dekads = (aADate2.Year - aADate1.Year) * 36 + (revek2 - revek1)
    End Function
    ''' <summary>
    ''' Day difference, aADate2 minus aADate1. Within one year it is the gap between the two
    ''' day-of-year numbers. Across years it adds three parts: the days left in the earlier year,
    ''' each full year between, and the day-of-year in the later year. For example, 30 December 2019
    ''' to 2 January 2020 gives 2 + (365 - 364) = 3. When aADate2 is earlier, the same sum is built
    ''' with the roles swapped and then negated.
    ''' </summary>
    Public Shared Function Subtract2Days(ByVal aADate2 As ADate, ByVal aADate1 As ADate) As Integer
        Dim ajdate1 As Integer = DMY2JulianDate(aADate1)
        Dim ajdate2 As Integer = DMY2JulianDate(aADate2)
        Dim i As Integer
        If aADate2.Year = aADate1.Year Then
            Subtract2Days = ajdate2 - ajdate1
        Else
            If aADate1.Year < aADate2.Year Then
                Subtract2Days = ajdate2
                For i = aADate1.Year + 1 To aADate2.Year - 1
                    If IsLeapYear(i) Then
                        Subtract2Days += 366
                    Else
                        Subtract2Days += 365
                    End If
                Next
                If IsLeapYear(aADate1.Year) Then
                    Subtract2Days += 366 - ajdate1
                Else
                    Subtract2Days += 365 - ajdate1
                End If
            Else
                Subtract2Days = ajdate1
                For i = aADate2.Year + 1 To aADate1.Year - 1
                    If IsLeapYear(i) Then
                        Subtract2Days += 366
                    Else
                        Subtract2Days += 365
                    End If
                Next
                If IsLeapYear(aADate2.Year) Then
                    Subtract2Days += 366 - ajdate2
                Else
                    Subtract2Days += 365 - ajdate2
                End If
                Subtract2Days = Subtract2Days * -1
            End If
        End If
    End Function
    ''' <summary>
    ''' Steps a month back, adding 12 months and borrowing a year each pass until the month is
    ''' positive. For example, February 2021 minus 3 gives month -1, which becomes November 2020.
    ''' </summary>
    Public Shared Function SubtractMonths(ByVal aADate As MonthDate, ByVal nummonths As Integer) As MonthDate
        Dim mw As Integer = aADate.Month - nummonths
        Dim yw As Integer = aADate.Year

        Do
            If mw <= 0 Then
                mw = mw + 12
                yw = yw - 1
            End If
        Loop Until mw > 0 And mw > 0 And yw > 0

        With SubtractMonths
            .Month = mw
            .Year = yw
        End With

    End Function

    ''' <summary>
    ''' Returns the day of the year (1–366), not an astronomical Julian date. Each case adds the
    ''' days in all earlier months, and leap-year offsets are one higher from March on. A month
    ''' outside 1–12 returns 0, and the day itself is not range-checked.
    ''' </summary>
    Public Shared Function DMY2JulianDate(ByVal aADate As ADate) As Integer
        Dim aday As Integer = aADate.Day
        Dim amonth As Integer = aADate.Month
        If IsLeapYear(aADate.Year) Then

            Select Case amonth
                Case 1
                    DMY2JulianDate = aday
                Case 2
                    DMY2JulianDate = 31 + aday
                Case 3
                    DMY2JulianDate = 60 + aday
                Case 4
                    DMY2JulianDate = 91 + aday
                Case 5
                    DMY2JulianDate = 121 + aday
                Case 6
                    DMY2JulianDate = 152 + aday
                Case 7
                    DMY2JulianDate = 182 + aday
                Case 8
                    DMY2JulianDate = 213 + aday
                Case 9
                    DMY2JulianDate = 244 + aday
                Case 10
                    DMY2JulianDate = 274 + aday
                Case 11
                    DMY2JulianDate = 305 + aday
                Case 12
                    DMY2JulianDate = 335 + aday
            End Select
        Else
            Select Case amonth
                Case 1
                    DMY2JulianDate = aday
                Case 2
                    DMY2JulianDate = 31 + aday
                Case 3
                    DMY2JulianDate = 59 + aday
                Case 4
                    DMY2JulianDate = 90 + aday
                Case 5
                    DMY2JulianDate = 120 + aday
                Case 6
                    DMY2JulianDate = 151 + aday
                Case 7
                    DMY2JulianDate = 181 + aday
                Case 8
                    DMY2JulianDate = 212 + aday
                Case 9
                    DMY2JulianDate = 243 + aday
                Case 10
                    DMY2JulianDate = 273 + aday
                Case 11
                    DMY2JulianDate = 304 + aday
                Case 12
                    DMY2JulianDate = 334 + aday
            End Select
        End If
    End Function
    Public Shared Function IsLeapYear(ByVal ayear As Integer) As Boolean

        ' Gregorian leap rule, tested in order: divisible by 400 is leap, otherwise divisible by
        ' 100 is not, otherwise divisible by 4 is. So 2000 is leap and 1900 is not. For whole
        ' numbers, IEEERemainder returns zero exactly when the division is exact, so it serves as
        ' a divisibility test here.
        If Math.IEEERemainder(ayear, 400) = 0 Then
            IsLeapYear = True
        ElseIf Math.IEEERemainder(ayear, 100) = 0 Then
            IsLeapYear = False
        ElseIf Math.IEEERemainder(ayear, 4) = 0 Then
            IsLeapYear = True
        Else
            IsLeapYear = False
        End If

    End Function
    ''' <summary>
    ''' Maps a day of the year to its dekad of the year, 1–36. Each month has ranges for days 1–10,
    ''' days 11–20 and the rest of the month, which is why the third ranges vary in width. In a leap
    ''' year, every range from March on starts one day later. A day outside 1–366 (or 1–365 in a
    ''' common year) returns 0.
    ''' </summary>
    Public Shared Function Jdaytodekad(ByVal ajday As Integer, ByVal leapyear As Boolean) As Integer
        If leapyear Then

            Select Case ajday
                Case 1 To 10
                    Jdaytodekad = 1
                Case 11 To 20
                    Jdaytodekad = 2
                Case 21 To 31
                    Jdaytodekad = 3
                Case 32 To 41
                    Jdaytodekad = 4
                Case 42 To 51
                    Jdaytodekad = 5
                Case 52 To 60
                    Jdaytodekad = 6
                Case 61 To 70
                    Jdaytodekad = 7
                Case 71 To 80
                    Jdaytodekad = 8
                Case 81 To 91
                    Jdaytodekad = 9
                Case 92 To 101
                    Jdaytodekad = 10
                Case 102 To 111
                    Jdaytodekad = 11
                Case 112 To 121
                    Jdaytodekad = 12
                Case 122 To 131
                    Jdaytodekad = 13
                Case 132 To 141
                    Jdaytodekad = 14
                Case 142 To 152
                    Jdaytodekad = 15
                Case 153 To 162
                    Jdaytodekad = 16
                Case 163 To 172
                    Jdaytodekad = 17
                Case 173 To 182
                    Jdaytodekad = 18
                Case 183 To 192
                    Jdaytodekad = 19
                Case 193 To 202
                    Jdaytodekad = 20
                Case 203 To 213
                    Jdaytodekad = 21
                Case 214 To 223
                    Jdaytodekad = 22
                Case 224 To 233
                    Jdaytodekad = 23
                Case 234 To 244
                    Jdaytodekad = 24
                Case 245 To 254
                    Jdaytodekad = 25
                Case 255 To 264
                    Jdaytodekad = 26
                Case 265 To 274
                    Jdaytodekad = 27
                Case 275 To 284
                    Jdaytodekad = 28
                Case 285 To 294
                    Jdaytodekad = 29
                Case 295 To 305
                    Jdaytodekad = 30
                Case 306 To 315
                    Jdaytodekad = 31
                Case 316 To 325
                    Jdaytodekad = 32
                Case 326 To 335
                    Jdaytodekad = 33
                Case 336 To 345
                    Jdaytodekad = 34
                Case 346 To 355
                    Jdaytodekad = 35
                Case 356 To 366
                    Jdaytodekad = 36
            End Select
        Else

            Select Case ajday
                Case 1 To 10
                    Jdaytodekad = 1
                Case 11 To 20
                    Jdaytodekad = 2
                Case 21 To 31
                    Jdaytodekad = 3
                Case 32 To 41
                    Jdaytodekad = 4
                Case 42 To 51
                    Jdaytodekad = 5
                Case 52 To 59
                    Jdaytodekad = 6
                Case 60 To 69
                    Jdaytodekad = 7
                Case 70 To 79
                    Jdaytodekad = 8
                Case 80 To 90
                    Jdaytodekad = 9
                Case 91 To 100
                    Jdaytodekad = 10
                Case 101 To 110
                    Jdaytodekad = 11
                Case 111 To 120
                    Jdaytodekad = 12
                Case 121 To 130
                    Jdaytodekad = 13
                Case 131 To 140
                    Jdaytodekad = 14
                Case 141 To 151
                    Jdaytodekad = 15
                Case 152 To 161
                    Jdaytodekad = 16
                Case 162 To 171
                    Jdaytodekad = 17
                Case 172 To 181
                    Jdaytodekad = 18
                Case 182 To 191
                    Jdaytodekad = 19
                Case 192 To 201
                    Jdaytodekad = 20
                Case 202 To 212
                    Jdaytodekad = 21
                Case 213 To 222
                    Jdaytodekad = 22
                Case 223 To 232
                    Jdaytodekad = 23
                Case 233 To 243
                    Jdaytodekad = 24
                Case 244 To 253
                    Jdaytodekad = 25
                Case 254 To 263
                    Jdaytodekad = 26
                Case 264 To 273
                    Jdaytodekad = 27
                Case 274 To 283
                    Jdaytodekad = 28
                Case 284 To 293
                    Jdaytodekad = 29
                Case 294 To 304
                    Jdaytodekad = 30
                Case 305 To 314
                    Jdaytodekad = 31
                Case 315 To 324
                    Jdaytodekad = 32
                Case 325 To 334
                    Jdaytodekad = 33
                Case 335 To 344
                    Jdaytodekad = 34
                Case 345 To 354
                    Jdaytodekad = 35
                Case 355 To 365
                    Jdaytodekad = 36
            End Select
        End If

    End Function
    Public Shared Function YMK2EK(ByVal ayrmondek As DekDate) As Integer
        ' Dekad-of-year rank: (month - 1) * 3 + dekad. For example, dekad 2 of March is 8 and
        ' dekad 3 of December is 36.
        YMK2EK = ayrmondek.Month * 3 - 3 + ayrmondek.Dekad
    End Function
    ''' <summary>
    ''' Inverse of YMK2EK. The remainder modulo 3 gives the dekad, where a remainder of 0 means
    ''' dekad 3 of month anEK \ 3. Otherwise the dekad is the remainder and the month is one more
    ''' than the quotient. For example, 8 gives remainder 2 and quotient 2, so dekad 2 of month 3;
    ''' 36 gives dekad 3 of month 12. Values above 36 give months above 12, without any year carry.
    ''' </summary>
    Public Shared Function EK2YMK(ByVal anEK As Integer, ByVal aYear As Integer) As DekDate
        Dim remainder As Integer = anEK Mod 3
        Dim tmp As Integer = anEK \ 3
        Dim resek As Integer
        Dim remonth As Integer
        If remainder = 0 Then
            resek = 3
        Else
            resek = remainder
            tmp += 1
        End If
        remonth = tmp
        EK2YMK.Dekad = resek
        EK2YMK.Month = remonth
        EK2YMK.Year = aYear
    End Function

    ''' <summary>
    ''' Maps a day of the year to its month using the same cumulative boundaries as DMY2JulianDate,
    ''' shifted by one from March in leap years. A day out of range returns 0.
    ''' </summary>
    Public Shared Function Jdaytomonth(ByVal ajday As Integer, ByVal leapyear As Boolean) As Integer
        If leapyear Then

            Select Case ajday
                Case 1 To 31
                    Jdaytomonth = 1
                Case 32 To 60
                    Jdaytomonth = 2
                Case 61 To 91
                    Jdaytomonth = 3
                Case 92 To 121
                    Jdaytomonth = 4
                Case 122 To 152
                    Jdaytomonth = 5
                Case 153 To 182
                    Jdaytomonth = 6
                Case 183 To 213
                    Jdaytomonth = 7
                Case 214 To 244
                    Jdaytomonth = 8
                Case 245 To 274
                    Jdaytomonth = 9
                Case 275 To 305
                    Jdaytomonth = 10
                Case 306 To 335
                    Jdaytomonth = 11
                Case 336 To 366
                    Jdaytomonth = 12
            End Select
        Else

            Select Case ajday
                Case 1 To 31
                    Jdaytomonth = 1
                Case 32 To 59
                    Jdaytomonth = 2
                Case 60 To 90
                    Jdaytomonth = 3
                Case 91 To 120
                    Jdaytomonth = 4
                Case 121 To 151
                    Jdaytomonth = 5
                Case 152 To 181
                    Jdaytomonth = 6
                Case 182 To 212
                    Jdaytomonth = 7
                Case 213 To 243
                    Jdaytomonth = 8
                Case 244 To 273
                    Jdaytomonth = 9
                Case 274 To 304
                    Jdaytomonth = 10
                Case 305 To 334
                    Jdaytomonth = 11
                Case 335 To 365
                    Jdaytomonth = 12
            End Select
        End If
    End Function
    ''' <summary>
    ''' Splits a day of the year into month and day of month by subtracting the days in earlier
    ''' months. For example, day 74 in a common year falls in 60–90, which is March, and 74 - 59
    ''' gives the 15th. ayear is only copied into the result, so it stays 0 unless the caller passes
    ''' it. A day out of range gives day and month 0.
    ''' </summary>
    Public Shared Function JdaytoDMY(ByVal ajday As Integer, ByVal leapyear As Boolean, Optional ayear As Integer = 0) As ADate
        Dim amonth As Integer
        Dim aday As Integer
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
        JdaytoDMY.Day = aday
        JdaytoDMY.Month = amonth
        JdaytoDMY.Year = ayear
    End Function
    ''' <summary>
    ''' Accepts either a full English month name or a three-letter abbreviation, ignoring case.
    ''' Anything else returns 0.
    ''' </summary>
    Public Shared Function MonthStringToNumeric(ByVal amonth As String) As Integer
        Select Case amonth.ToLower
            Case "january", "jan"
                MonthStringToNumeric = 1
            Case "february", "feb"
                MonthStringToNumeric = 2
            Case "march", "mar"
                MonthStringToNumeric = 3
            Case "april", "apr"
                MonthStringToNumeric = 4
            Case "may"
                MonthStringToNumeric = 5
            Case "june", "jun"
                MonthStringToNumeric = 6
            Case "july", "jul"
                MonthStringToNumeric = 7
            Case "august", "aug"
                MonthStringToNumeric = 8
            Case "september", "sep"
                MonthStringToNumeric = 9
            Case "october", "oct"
                MonthStringToNumeric = 10
            Case "november", "nov"
                MonthStringToNumeric = 11
            Case "december", "dec"
                MonthStringToNumeric = 12
        End Select
    End Function
    ''' <summary>
    ''' Zero-pads 0–9 to two characters; 10 and above are returned as plain digits, so 123 stays
    ''' "123". A negative input returns an English message string instead of digits, and that text
    ''' would end up inside any file name built from it.
    ''' </summary>
    Public Shared Function justify2digitstr(ByVal adigit As Integer) As String

        If adigit < 0 Then
            justify2digitstr = "negative digit won't work"
        ElseIf adigit < 10 Then
            justify2digitstr = "0" & adigit
        Else
            justify2digitstr = CStr(adigit)
        End If

    End Function
    ''' <summary>
    ''' Three-character counterpart of justify2digitstr, used for day-of-year codes: 5 gives "005"
    ''' and 36 gives "036". Values of 100 and above are returned unpadded, and a negative input
    ''' returns the same message string.
    ''' </summary>
    Public Shared Function justify3digitstr(ByVal adigit As Integer) As String

        If adigit < 0 Then
            justify3digitstr = "negative digit won't work"
        ElseIf adigit < 10 Then
            justify3digitstr = "00" & adigit
        ElseIf adigit < 100 Then
            justify3digitstr = "0" & adigit
        Else
            justify3digitstr = CStr(adigit)
        End If

    End Function

    ''' <summary>
    ''' Day count of a dekad that ignores leap years. The third dekad of February is always 8 days
    ''' here, whereas GetNumDaysInDekad gives 9 in leap years. A dekad outside 1–3 returns 0.
    ''' </summary>
    Public Shared Function GetAvgNumDaysInDekad(ByVal aDekDate As DekDate) As Integer
        Select Case aDekDate.Dekad
            Case 1, 2
                GetAvgNumDaysInDekad = 10
            Case 3
                Select Case aDekDate.Month
                    Case 1, 3, 5, 7, 8, 10, 12
                        GetAvgNumDaysInDekad = 11
                    Case 2
                        GetAvgNumDaysInDekad = 8
                    Case 4, 6, 9, 11
                        GetAvgNumDaysInDekad = 10
                End Select
        End Select
    End Function
    ''' <summary>
    ''' Exact day count of a dekad, matching GetDekadStartAndEndDays: 10 days for the first two
    ''' dekads, and 8 to 11 days for the third, depending on the month and on IsLeapYear. A dekad or
    ''' month out of range returns 0.
    ''' </summary>
    Public Shared Function GetNumDaysInDekad(ByVal aDekDate As DekDate) As Integer
        Select Case aDekDate.Dekad
            Case 1, 2
                GetNumDaysInDekad = 10
            Case 3
                Select Case aDekDate.Month
                    Case 1, 3, 5, 7, 8, 10, 12
                        GetNumDaysInDekad = 11
                    Case 2
                        If IsLeapYear(aDekDate.Year) Then
                            GetNumDaysInDekad = 9
                        Else
                            GetNumDaysInDekad = 8
                        End If
                    Case 4, 6, 9, 11
                        GetNumDaysInDekad = 10
                End Select
        End Select
    End Function
End Class
