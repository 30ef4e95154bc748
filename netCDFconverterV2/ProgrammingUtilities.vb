' Provides helpers for a line-based command parser, plus a few file-system and number-formatting
' checks. A line read from a StreamReader goes through FixLineArguments, which substitutes
' KEYWORDS entries, protects quoted text and splits the line into tokens. GetParamValue,
' Get2ndParamValue and IsCorrectNumParams then look up option values in that token array. Failures
' are reported through the shared ErrorMessage string rather than exceptions: FixLineArguments
' clears it at the start of each call, while the lookup helpers append to it, so callers read it
' after a sequence of checks. KEYWORDS is built by InitializeKeywords on the first parse.
Imports gisfunctions

Module ProgrammingUtilities

    ''' <summary>
    ''' Sums the byte length of every file in the directory and, recursively, in all its
    ''' subdirectories; an empty tree gives 0.
    ''' </summary>
    Public Function DirectorySize(aDirectory As String) As Long
        Dim di As New IO.DirectoryInfo(aDirectory)
        Dim dri As IO.DirectoryInfo
        Dim dris() As IO.DirectoryInfo
        Dim fi As IO.FileInfo
        Dim fis() As IO.FileInfo
        Dim lngSize As Long = 0

        fis = di.GetFiles

        For Each fi In fis
            lngSize += fi.Length
        Next

        dris = di.GetDirectories

        For Each dri In dris
            lngSize += DirectorySize(dri.FullName)
        Next

        Return lngSize
    End Function

    ''' <summary>
    ''' Converts DirectorySize to decimal megabytes (divided by 1,000,000, not 1,048,576); for
    ''' example 2,500,000 bytes gives 2.5.
    ''' </summary>
    Public Function DirectorySizeInMB(aDirectory As String) As Double
        Dim dirsize As Long = DirectorySize(aDirectory)
        Dim dirsizeInDoubleHolder As Double = dirsize
        Dim dirMB As Double = dirsizeInDoubleHolder / (1000 * 1000)
        Return dirMB
    End Function


    ''' <summary>
    ''' Left-pads a non-negative number to two digits, e.g. 7 gives "07" and 42 gives "42"; values
    ''' of 100 or more come back unpadded and longer, and negatives return an error text instead of
    ''' digits, so callers must pass 0 or more.
    ''' </summary>
    Public Function justify2digitstr(adigit As Integer) As String
        Dim thestring As String

        If adigit < 0 Then
            Return "negative digit won't work"
        End If

        If adigit < 10 Then
            thestring = "0" & adigit
        Else
            thestring = adigit
        End If
        Return thestring
    End Function
    ''' <summary>
    ''' Three-digit form of the same padding: 5 gives "005", 42 gives "042", and 123 stays "123";
    ''' negatives return the same error text.
    ''' </summary>
    Public Function justify3digitstr(adigit As Integer) As String
        Dim thestring As String
        If adigit < 0 Then
            Return "negative digit won't work"
        End If

        If adigit < 10 Then
            thestring = "00" & adigit
        Else
            If adigit < 100 Then
                thestring = "0" & adigit
            Else
                thestring = adigit
            End If
        End If
        Return thestring
    End Function

    ''' <summary>
    ''' Reads one line, tokenises it through FixLineArguments with keyword substitution on, and
    ''' returns a lowercased copy of the tokens. If parsing set ErrorMessage, the message is shown
    ''' in a dialog and the function returns Nothing, so callers must check for Nothing before using
    ''' the array.
    ''' </summary>
    Public Function GetSplitInputLoweredArray(ByRef aSR As IO.StreamReader) As String()
        Dim aline As String = aSR.ReadLine
        Dim temparray() As String = FixLineArguments(aline)
        If ErrorMessage <> "" Then
            MsgBox(ErrorMessage, MsgBoxStyle.Critical)
            Exit Function
        End If
        ' Lowercasing happens after the split, so quoted text restored by FixLineArguments is
        ' lowercased too.
        Dim aLoweredStringArray(temparray.GetUpperBound(0)) As String
        For i = 0 To temparray.GetUpperBound(0)
            aLoweredStringArray(i) = temparray(i).ToLower
        Next
        GetSplitInputLoweredArray = aLoweredStringArray
    End Function


    ''' <summary>
    ''' Same steps as GetSplitInputLoweredArray, but each token keeps its original case.
    ''' </summary>
    Public Function GetSplitInputArray(ByRef aSR As IO.StreamReader) As String()
        Dim aline As String = aSR.ReadLine
        Dim temparray() As String = FixLineArguments(aline)
        If ErrorMessage <> "" Then
            MsgBox(ErrorMessage, MsgBoxStyle.Critical)
            Exit Function
        End If
        GetSplitInputArray = temparray
    End Function
    ''' <summary>
    ''' Returns a new lowercased array of the same length; the passed array is left unchanged even
    ''' though it is ByRef.
    ''' </summary>
    Public Function GetLoweredInputArray(ByRef ParamsLineArray() As String) As String()
        Dim aLoweredStringArray(ParamsLineArray.GetUpperBound(0)) As String
        For i = 0 To ParamsLineArray.GetUpperBound(0)
            aLoweredStringArray(i) = ParamsLineArray(i).ToLower
        Next
        GetLoweredInputArray = aLoweredStringArray
    End Function
    ''' <summary>
    ''' Splits a line into tokens on the given delimiter while keeping double-quoted text as one
    ''' token with its quotes removed. Each quoted run is cut out and replaced by a numbered
    ''' placeholder before splitting, and the placeholders are swapped back afterwards. Trace for
    ''' copy "a b" c: the text a b becomes CodeQuotationStringReplacement15521_1_, the line splits
    ''' into three tokens, and the middle one is restored to a b. An unmatched quote adds to
    ''' ErrorMessage and returns Nothing.
    ''' </summary>
    Public Function FixLineArguments(aholder As String, delimiter As String) As String()
        ErrorMessage = ""
        Dim originaline As String = aholder
        ' Both arrays are indexed from 1 by the quote count; row 1 of indexes holds the opening
        ' position and row 2 the closing position, and index 0 is never used.
        Dim indexes(,) As Integer
        Dim mystrings() As String
        Dim thecount As Integer = 0
        Do While aholder.Contains(ChrW(34))
            thecount += 1
            ReDim Preserve indexes(2, thecount)
            ReDim Preserve mystrings(thecount)
            indexes(1, thecount) = aholder.IndexOf(ChrW(34))
            ' The opening quote is removed first, so the next IndexOf finds the closing quote at a
            ' position already shifted left by one. The two positions therefore bound exactly the
            ' quoted text.
            aholder = aholder.Remove(indexes(1, thecount), 1)
            indexes(2, thecount) = aholder.IndexOf(ChrW(34))
            If indexes(2, thecount) = -1 Then
                ErrorMessage += "The command " & originaline & _
                    "has an error. Cannot complete processing command." & vbCrLf
                Return Nothing
            End If
            aholder = aholder.Remove(indexes(2, thecount), 1)
            mystrings(thecount) = aholder.Substring(indexes(1, thecount), indexes(2, thecount) - indexes(1, thecount))
            ' The trailing underscore in the placeholder keeps the numbers distinct, so _1_ never
            ' matches inside _10_ or _11_ during restoration.
            aholder = aholder.Remove(indexes(1, thecount), mystrings(thecount).Length).Insert(indexes(1, thecount), "CodeQuotationStringReplacement15521_" & thecount & "_")

        Loop

        ' Runs of spaces are collapsed only after quoted text has been hidden, so spacing inside
        ' quotes survives while repeated spaces elsewhere cannot produce empty tokens.
        Do While aholder.Contains("  ")
            aholder = aholder.Replace("  ", " ")
        Loop


        FixLineArguments = aholder.Trim.Split(delimiter)


        If thecount > 0 Then
            Dim theindex As Integer
            For i = 1 To thecount
                For theindex = 0 To FixLineArguments.GetUpperBound(0)
                    ' Each placeholder is searched for in every token, so a placeholder joined to
                    ' other characters, as in x"a b"y, is still replaced inside that token.
                    FixLineArguments.SetValue(FixLineArguments.GetValue(theindex).ToString.Replace("CodeQuotationStringReplacement15521_" & i & "_", mystrings(i)), theindex)
                Next
            Next
        End If
        Return FixLineArguments

    End Function
    ''' <summary>
    ''' Overload used for command lines. It first optionally replaces keyword markers, then applies
    ''' the same quote protection as the delimiter overload, but always splits on a single space. A
    ''' marker is a KEYWORDS key followed by $ and is matched regardless of case; for example,
    ''' NowYear$ is replaced with the Value of the nowyear entry.
    ''' </summary>
    Public Function FixLineArguments(aholder As String, Optional interpretkeywords As Boolean = True) As String()
        ' KEYWORDS is filled on first use, so callers need not initialise it.
        If IsNothing(KEYWORDS) Then InitializeKeywords()
        ErrorMessage = ""
        Dim lowerholder As String = aholder.ToLower
        If interpretkeywords Then
            ' Starts at 1 because InitializeKeywords leaves slot 0 unfilled.
            For i = 1 To KEYWORDS.GetUpperBound(0)
                ' The $ suffix stops a shorter key from matching the front of a longer one, so
                ' nowdekad$ is not found inside nowdekadminus1$.
                Dim akeyword As String = KEYWORDS(i).Key.ToString.ToLower & "$"
                If lowerholder.Contains(akeyword) Then
                    Dim Indexofword As Integer
                    Do While lowerholder.Contains(akeyword)
                        Indexofword = lowerholder.IndexOf(akeyword)
                        aholder = aholder.Substring(0, Indexofword) & KEYWORDS(i).Value.ToString & aholder.Substring(Indexofword + akeyword.Length, aholder.Length - (Indexofword + akeyword.Length))
                        ' The lowered copy is edited in step with aholder so that indexes found in
                        ' it stay valid for the original-case string.
                        lowerholder = lowerholder.Substring(0, Indexofword) & KEYWORDS(i).Value.ToString & lowerholder.Substring(Indexofword + akeyword.Length, lowerholder.Length - (Indexofword + akeyword.Length))
                    Loop
                End If
            Next
        End If

        Dim originaline As String = aholder
        Dim indexes(,) As Integer
        Dim mystrings() As String
        Dim thecount As Integer = 0
        Do While aholder.Contains(ChrW(34))
            thecount += 1
            ReDim Preserve indexes(2, thecount)
            ReDim Preserve mystrings(thecount)
            indexes(1, thecount) = aholder.IndexOf(ChrW(34))
            aholder = aholder.Remove(indexes(1, thecount), 1)
            indexes(2, thecount) = aholder.IndexOf(ChrW(34))
            If indexes(2, thecount) = -1 Then
                ErrorMessage += "The command " & originaline & _
                    "has an error. Cannot complete processing command." & vbCrLf
                Return Nothing
            End If
            aholder = aholder.Remove(indexes(2, thecount), 1)
            mystrings(thecount) = aholder.Substring(indexes(1, thecount), indexes(2, thecount) - indexes(1, thecount))
            aholder = aholder.Remove(indexes(1, thecount), mystrings(thecount).Length).Insert(indexes(1, thecount), "CodeQuotationStringReplacement15521_" & thecount & "_")

        Loop

        Do While aholder.Contains("  ")
            aholder = aholder.Replace("  ", " ")
        Loop


        FixLineArguments = aholder.Trim.Split(" ")


        If thecount > 0 Then
            Dim theindex As Integer
            For i = 1 To thecount
                For theindex = 0 To FixLineArguments.GetUpperBound(0)
                    FixLineArguments.SetValue(FixLineArguments.GetValue(theindex).ToString.Replace("CodeQuotationStringReplacement15521_" & i & "_", mystrings(i)), theindex)
                Next
            Next
        End If
        Return FixLineArguments

    End Function


    ''' <summary>
    ''' Checks how many tokens follow an option. With theArray = {convert, -in, x, y}, "-in" sits at
    ''' index 1 and the upper bound is 3, so min 1 and max 2 pass, while max 1 fails because 3 &gt;
    ''' 1 + 1. Every token after the option is counted, including any later options. Problems are
    ''' appended to ErrorMessage and give False.
    ''' </summary>
    Public Function IsCorrectNumParams(parentparamname As String, mainparamname As String, ByVal theArray() As String, minnumparams As Integer, maxnumparams As Integer) As Boolean
        Dim tempindex As Integer = Array.IndexOf(theArray, mainparamname)
        If tempindex > 0 Then
            If theArray.GetUpperBound(0) > tempindex + maxnumparams Then
                ErrorMessage += parentparamname & " Error" & vbCrLf
                ErrorMessage += "Too many parameters after '" & mainparamname & "'" & vbCrLf
                Return False
            ElseIf theArray.GetUpperBound(0) < tempindex + minnumparams Then
                ErrorMessage += parentparamname & " Error" & vbCrLf
                ErrorMessage += "Not enough parameters after '" & mainparamname & "'" & vbCrLf
                Return False
            End If
            Return True
        Else
            ' Returns Nothing, which converts to False, when the option is absent or is the first
            ' token; ErrorMessage is not changed in this case.
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the token straight after the first occurrence of the option, e.g. {-in, a.nc} gives
    ''' a.nc for -in. An absent option returns Nothing silently. An option with nothing after it
    ''' also returns Nothing but records an error, so callers tell the two cases apart through
    ''' ErrorMessage.
    ''' </summary>
    Public Function GetParamValue(mainparamname As String, ByVal theArray() As String, parentparam As String) As String
        If Array.IndexOf(theArray, mainparamname) >= 0 Then
            Dim tempindex As Integer = Array.IndexOf(theArray, mainparamname)
            If theArray.GetUpperBound(0) >= tempindex + 1 Then
                Return theArray(tempindex + 1)
            Else
                ErrorMessage += parentparam & " Error" & vbCrLf
                ErrorMessage += "Too few parameters have been specified for the " & mainparamname & " option." & vbCrLf
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Same lookup as GetParamValue, but returns the token two places after the option.
    ''' </summary>
    Public Function Get2ndParamValue(mainparamname As String, ByVal theArray() As String, parentparam As String) As String
        If Array.IndexOf(theArray, mainparamname) >= 0 Then
            Dim tempindex As Integer = Array.IndexOf(theArray, mainparamname)
            If theArray.GetUpperBound(0) >= tempindex + 2 Then
                Return theArray(tempindex + 2)
            Else
                ErrorMessage += parentparam & " Error" & vbCrLf
                ErrorMessage += "Too few parameters have been specified for the " & mainparamname & " option." & vbCrLf
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Treats the argument as a directory path and creates it when missing, so True means the
    ''' directory exists afterwards. Nothing or an empty string equals Nothing in a Visual Basic
    ''' string comparison and gives False. Any failure to create the directory is caught and gives
    ''' False.
    ''' </summary>
    Public Function IsValidDirectory(testoutputfile As String) As Boolean
        If Not testoutputfile = Nothing Then
            If Not testoutputfile.EndsWith("\") Then testoutputfile += "\"
            If IO.Directory.Exists(testoutputfile) Then
                Return True
            Else
                Try
                    IO.Directory.CreateDirectory(testoutputfile)
                    Return True
                Catch ex As Exception
                    Return False
                End Try
            End If
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Accepts an existing file, or a path whose parent directory exists or can be created; the
    ''' file itself is never created. Nothing or an empty string gives False.
    ''' </summary>
    Public Function IsValidOutputFile(testoutputfile As String) As Boolean
        If Not testoutputfile = Nothing Then
            If System.IO.File.Exists(testoutputfile) Then Return True
            If Not System.IO.File.Exists(testoutputfile) Then
                Dim directoryname As String = IO.Path.GetDirectoryName(testoutputfile)
                If System.IO.Directory.Exists(directoryname) Then
                    Return True
                Else
                    Try
                        System.IO.Directory.CreateDirectory(directoryname)
                        Return True
                    Catch ex As Exception
                        Return False
                    End Try
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Fills keyword slots 1 to 15 with their lookup names and empty values. FixLineArguments
    ''' replaces key$ markers with whatever Value holds at the time of the call.
    ''' </summary>
    Public Function InitializeKeywords() As Object
        ReDim KEYWORDS(15)
        KEYWORDS(1).Key = "geoclimdatadir"
        KEYWORDS(1).Value = ""
        KEYWORDS(2).Key = "nowdekad"
        KEYWORDS(2).Value = ""
        KEYWORDS(3).Key = "nowdekadminus1"
        KEYWORDS(3).Value = ""
        KEYWORDS(4).Key = "nowdekadminus2"
        KEYWORDS(4).Value = ""
        KEYWORDS(5).Key = "nowdekadminus3"
        KEYWORDS(5).Value = ""
        KEYWORDS(6).Key = "nowday"
        KEYWORDS(6).Value = ""
        KEYWORDS(7).Key = "nowdayminus1"
        KEYWORDS(7).Value = ""
        KEYWORDS(8).Key = "nowdayminus2"
        KEYWORDS(8).Value = ""
        KEYWORDS(9).Key = "nowdayminus3"
        KEYWORDS(9).Value = ""
        KEYWORDS(10).Key = "nowdayminus4"
        KEYWORDS(10).Value = ""
        KEYWORDS(11).Key = "nowdayminus5"
        KEYWORDS(11).Value = ""
        KEYWORDS(12).Key = "nowyear"
        KEYWORDS(12).Value = ""
        KEYWORDS(13).Key = "nowyear4digits"
        KEYWORDS(13).Value = ""
        KEYWORDS(14).Key = "nowyear2digits"
        KEYWORDS(14).Value = ""
        KEYWORDS(15).Key = "nowmonth"
        KEYWORDS(15).Value = ""
    End Function

End Module
