''' <summary>
''' Evaluates plain-text arithmetic on scalar values. ReadAlgebraInfo reads lines of "name =
''' expression" assignments and "show name" requests, stores each result in UsedVariables, and
''' returns the shown values as text. Each expression goes to ProcessAlgebraExpr, which resolves the
''' innermost bracket pair again and again. When a name comes before a bracket it calls
''' ProcessFunction, and it splices a generated sub-variable name in place of the bracket.
''' ProcessSimpleAlgebraExpr then reduces the bracket-free text one binary operator at a time
''' through Process2AlgebraVars, replacing each result with a generated name until one value is
''' left. Operator precedence comes from the order of algebraoperatorslist, which ProcessAlgebraExpr
''' fills, so that method must run before the simple evaluators. The variable arrays are read from
''' index 1; index 0 is left unused.
''' </summary>
Public Class ScalarAlgebra

    ''' <summary>
    ''' A name/value pair used for user variables, bracket results and intermediate results alike.
    ''' Lookups compare VarName with the operand text exactly, so names must contain no operator or
    ''' bracket characters.
    ''' </summary>
    Public Structure TaggedDoubleVar

        Public VarName As String
        Public VarValue As Double

    End Structure
    Public ErrorMessage As String
    ''' <summary>
    ''' Holds the variables assigned by ReadAlgebraInfo. Slot 0 is never filled, and every lookup
    ''' loop starts at 1.
    ''' </summary>
    Public UsedVariables() As TaggedDoubleVar
    ''' <summary>
    ''' Holds the four operator characters. Their order is the evaluation precedence used by
    ''' ProcessSimpleAlgebraExpr, and ProcessAlgebraExpr fills them in.
    ''' </summary>
    Public algebraoperatorslist(3) As Char

    ''' <summary>
    ''' Reduces a bracket-free expression to a number. It finds the highest-precedence operator,
    ''' evaluates it with its two neighbouring operands, splices a temporary variable name in place
    ''' of that sub-expression, re-indexes the operators and repeats. Operand names are looked up in
    ''' TaggedVars, then in the temporaries; anything unknown is parsed as a number and becomes 0 if
    ''' parsing fails.
    ''' </summary>
    Public Function ProcessSimpleAlgebraExpr(ByVal algexpr As String, ByRef TaggedVars() As TaggedDoubleVar) As Double
        ' Spaces are removed first so that operand substrings match variable names exactly and the
        ' operator positions refer to this compacted text.
        algexpr = algexpr.Replace(" ", "")
        Dim operation_index_list() As Integer
        Dim operation_list() As String

        Dim temp As String
        temp = algexpr

        Dim tempindex As Integer = temp.IndexOfAny(Me.algebraoperatorslist)
        Dim operationcounter As Integer = 0
        ReDim operation_index_list(operationcounter)
        ReDim operation_list(operationcounter)
        ' Each found operator is removed from the scan copy, so the next IndexOfAny always finds
        ' the next operator to the right. The arrays are 1-based and slot 0 stays empty.
        While tempindex <> -1
            operationcounter = operationcounter + 1
            ReDim Preserve operation_index_list(operationcounter)
            ReDim Preserve operation_list(operationcounter)
            operation_list(operationcounter) = temp.Substring(tempindex, 1)
            temp = temp.Remove(tempindex, 1)
            ' Converts the position in the shortened copy back to a position in algexpr by adding
            ' the operationcounter - 1 operators already removed before it. For "a+b*2", '+' gets
            ' 1 + 1 - 1 = 1 and '*' gets 2 + 2 - 1 = 3.
            operation_index_list(operationcounter) = tempindex + operationcounter - 1
            tempindex = temp.IndexOfAny(Me.algebraoperatorslist)
        End While
        temp = algexpr
        Dim temp2 As String = temp

        Dim process_result As Double
        Dim process_part1 As Double
        Dim process_part2 As Double

        Dim ol, oc, j As Integer
        Dim left_operand, right_operand As String
        Dim t3, t4 As Integer
        Dim leftfound As Boolean

        Dim tempvarcount As Integer
        Dim templatevardescription As TaggedDoubleVar()
        Dim col_variable_removed As Boolean
        ' With no operator, the whole text is a single token: either a variable name or a number.
        If operationcounter = 0 Then
            left_operand = algexpr
            ' There is no Exit For here, so if a name appears twice the last matching entry wins.
            For j = 1 To TaggedVars.GetUpperBound(0)
                If left_operand = TaggedVars(j).VarName Then
                    process_result = TaggedVars(j).VarValue
                    leftfound = True
                End If
            Next
            If Not leftfound Then
                Try
                    ' CDbl throws on text that is neither a number nor a known name (the empty
                    ' string included), and that case yields 0.
                    process_result = CDbl(left_operand)
                Catch ex As Exception
                    process_result = 0.0
                End Try
            End If
            Return process_result
        End If
        ' Each pass handles exactly one operator and rebuilds the operator list, so
        ' operationcounter drops by one per pass.
        While operationcounter > 0 ' more than one interpretation to do
            col_variable_removed = False
            ' Scans the operators in the order '/', '*', '-', '+', and within one operator takes
            ' its leftmost occurrence. For "8-2+1", "-" runs first to give 6, then 6+1 = 7.
            For ol = 0 To Me.algebraoperatorslist.GetUpperBound(0)
                For oc = 1 To operation_list.GetUpperBound(0)
                    If operation_list(oc) = Me.algebraoperatorslist(ol) Then
                        ' With a single operator, the operands are everything to its left and
                        ' everything to its right. t3 and t4 span the whole text.
                        If operationcounter = 1 Then
                            left_operand = temp.Substring(0, operation_index_list(oc))
                            right_operand = temp.Substring(operation_index_list(oc) + 1, Len(temp) - 1 - operation_index_list(oc))
                            t3 = 0
                            t4 = Len(temp) - 1
                        Else ' more than 1 operations - must process left and right operands separately for those other than simple values 
                            ' The left operand runs from the previous operator (or the start) up
                            ' to this one. t3 records the first character of the span that will be
                            ' replaced.
                            If oc = 1 Then
                                left_operand = temp.Substring(0, operation_index_list(oc))
                                t3 = 0
                            Else
                                ' Takes the text strictly between the previous operator and this
                                ' one.
                                left_operand = temp.Substring(operation_index_list(oc - 1) + 1, operation_index_list(oc) - operation_index_list(oc - 1) - 1)
                                t3 = operation_index_list(oc - 1) + 1
                            End If
                            ' The right operand runs up to the next operator, or to the end for
                            ' the last operator. t4 records the last character of the span.
                            If oc = operationcounter Then
                                right_operand = temp.Substring(operation_index_list(oc) + 1, Len(temp) - operation_index_list(oc) - 1)
                                t4 = Len(temp) - 1
                            Else
                                right_operand = temp.Substring(operation_index_list(oc) + 1, operation_index_list(oc + 1) - operation_index_list(oc) - 1)
                                t4 = operation_index_list(oc + 1) - 1
                            End If
                        End If

                        ' find process_part2
                        leftfound = False
                        ' Operands are looked up first in TaggedVars and then among the
                        ' temporaries, so a temporary with the same name overrides.
                        Dim rightfound As Boolean = False

                        ' There is no Exit For, so the last matching entry in TaggedVars supplies
                        ' the value.
                        For j = 1 To TaggedVars.GetUpperBound(0)
                            If left_operand = TaggedVars(j).VarName Then
                                process_part1 = TaggedVars(j).VarValue
                                leftfound = True
                            End If
                            If right_operand = TaggedVars(j).VarName Then
                                process_part2 = TaggedVars(j).VarValue
                                rightfound = True
                            End If
                        Next
                        ' The temporaries hold earlier partial results. They exist only after the
                        ' first reduction.
                        If Not (templatevardescription Is Nothing) Then
                            For j = 1 To templatevardescription.GetUpperBound(0)
                                If left_operand = templatevardescription(j).VarName Then
                                    process_part1 = templatevardescription(j).VarValue
                                    leftfound = True
                                End If
                                If right_operand = templatevardescription(j).VarName Then
                                    process_part2 = templatevardescription(j).VarValue
                                    rightfound = True
                                End If
                            Next
                        End If

                        ' An empty operand parses to 0, so a leading minus such as "-3" is
                        ' evaluated as 0 - 3 = -3.
                        If Not leftfound Then ' must check if this value is a variable, if not must be a constant and try to convert it and if invalid it is set to zero 
                            Try
                                process_part1 = CDbl(left_operand)
                            Catch ex As Exception
                                process_part1 = 0.0
                            End Try
                        End If
                        If Not rightfound Then
                            Try
                                process_part2 = CDbl(right_operand)
                            Catch ex As Exception
                                process_part2 = 0.0
                            End Try
                        End If
                        ' perform the operation - use the indexes to fill up the new char array
                        process_result = Me.Process2AlgebraVars(process_part1, process_part2, operation_list(oc))
                        ' check if more than one operation index remaining - if so must create a temp var to store the result and include this temp var in the temp equation with its value and then repeat the algorithm
                        If operationcounter > 0 Then
                            ' keep a temporary list of all variables and constants
                            tempvarcount += 1
                            ' The slot is grown by one for each reduction. Indices start at 1,
                            ' matching the lookup loop above.
                            ReDim Preserve templatevardescription(tempvarcount)
                            ' The generated name holds no operator characters, so once spliced in
                            ' it is read as one operand.
                            templatevardescription(tempvarcount).VarName = "tempvar9528470188837_" & tempvarcount
                            templatevardescription(tempvarcount).VarValue = process_result
                            ' Replaces the reduced span t3..t4 with the temporary's name. In
                            ' "a+b*2" with t3 = 2 and t4 = 4, this gives "a+" followed by the
                            ' name.
                            temp = temp.Substring(0, t3) & templatevardescription(tempvarcount).VarName & temp.Substring(t4 + 1, Len(temp) - t4 - 1)
                            ' The rescan below strips operators out of temp, so the spliced text
                            ' is saved here and restored afterwards.
                            temp2 = temp
                            tempindex = temp.IndexOfAny(Me.algebraoperatorslist)
                            ' The operator indices are rebuilt from scratch because the splice
                            ' shifted every later position. When the last operator has been
                            ' reduced, temp is just a temporary name and the count becomes 0,
                            ' which ends the outer loop.
                            operationcounter = 0
                            ReDim operation_index_list(operationcounter)
                            ReDim operation_list(operationcounter)
                            While tempindex <> -1
                                operationcounter = operationcounter + 1
                                ReDim Preserve operation_index_list(operationcounter)
                                ReDim Preserve operation_list(operationcounter)
                                operation_list(operationcounter) = temp.Substring(tempindex, 1)
                                temp = temp.Remove(tempindex, 1)
                                operation_index_list(operationcounter) = tempindex + operationcounter - 1
                                tempindex = temp.IndexOfAny(Me.algebraoperatorslist)
                            End While
                            temp = temp2
                        End If
                        col_variable_removed = True
                        ' Leaves both For loops so that the next pass starts again from the
                        ' highest-precedence operator, using the fresh indices.
                        Exit For
                    End If
                Next
                If col_variable_removed Then
                    Exit For
                End If
            Next
        End While

        ' After the last reduction, process_result holds the value of the whole expression.
        Return process_result
    End Function
    ''' <summary>
    ''' Works like the single-table overload but consults two variable tables. Each lookup stops at
    ''' the first match. The order is TaggedVars, then TaggedVars2 only for operands still
    ''' unresolved, then the temporaries, which override both. ProcessAlgebraExpr passes its bracket
    ''' sub-variables first and the user variables second.
    ''' </summary>
    Public Function ProcessSimpleAlgebraExpr(ByVal algexpr As String, ByRef TaggedVars() As TaggedDoubleVar, ByRef TaggedVars2() As TaggedDoubleVar) As Double
        algexpr = algexpr.Replace(" ", "")
        Dim operation_index_list() As Integer
        Dim operation_list() As String

        Dim temp As String
        temp = algexpr

        Dim tempindex As Integer = temp.IndexOfAny(Me.algebraoperatorslist)
        Dim operationcounter As Integer = 0
        ReDim operation_index_list(operationcounter)
        ReDim operation_list(operationcounter)
        While tempindex <> -1
            operationcounter = operationcounter + 1
            ReDim Preserve operation_index_list(operationcounter)
            ReDim Preserve operation_list(operationcounter)
            operation_list(operationcounter) = temp.Substring(tempindex, 1)
            temp = temp.Remove(tempindex, 1)
            operation_index_list(operationcounter) = tempindex + operationcounter - 1
            tempindex = temp.IndexOfAny(Me.algebraoperatorslist)
        End While
        temp = algexpr
        Dim temp2 As String = temp

        Dim process_result As Double
        Dim process_part1 As Double
        Dim process_part2 As Double

        Dim ol, oc, j As Integer
        Dim left_operand, right_operand As String
        Dim t3, t4 As Integer
        Dim leftfound As Boolean

        Dim tempvarcount As Integer
        Dim templatevardescription As TaggedDoubleVar()
        Dim col_variable_removed As Boolean
        If operationcounter = 0 Then
            left_operand = algexpr
            For j = 1 To TaggedVars.GetUpperBound(0)
                If left_operand = TaggedVars(j).VarName Then
                    process_result = TaggedVars(j).VarValue
                    leftfound = True
                    Exit For
                End If
            Next
            If Not leftfound Then
                ' TaggedVars2 is searched only when TaggedVars has no entry with this name.
                For j = 1 To TaggedVars2.GetUpperBound(0)
                    If left_operand = TaggedVars2(j).VarName Then
                        process_result = TaggedVars2(j).VarValue
                        leftfound = True
                        Exit For
                    End If
                Next
            End If
            If Not leftfound Then
                Try
                    process_result = CDbl(left_operand)
                Catch ex As Exception
                    process_result = 0.0
                End Try
            End If
            Return process_result
        End If
        While operationcounter > 0 ' more than one interpretation to do
            col_variable_removed = False
            For ol = 0 To Me.algebraoperatorslist.GetUpperBound(0)
                For oc = 1 To operation_list.GetUpperBound(0)
                    If operation_list(oc) = Me.algebraoperatorslist(ol) Then
                        If operationcounter = 1 Then
                            left_operand = temp.Substring(0, operation_index_list(oc))
                            right_operand = temp.Substring(operation_index_list(oc) + 1, Len(temp) - 1 - operation_index_list(oc))
                            t3 = 0
                            t4 = Len(temp) - 1
                        Else ' more than 1 operations - must process left and right operands separately for those other than simple values 
                            If oc = 1 Then
                                left_operand = temp.Substring(0, operation_index_list(oc))
                                t3 = 0
                            Else
                                left_operand = temp.Substring(operation_index_list(oc - 1) + 1, operation_index_list(oc) - operation_index_list(oc - 1) - 1)
                                t3 = operation_index_list(oc - 1) + 1
                            End If
                            If oc = operationcounter Then
                                right_operand = temp.Substring(operation_index_list(oc) + 1, Len(temp) - operation_index_list(oc) - 1)
                                t4 = Len(temp) - 1
                            Else
                                right_operand = temp.Substring(operation_index_list(oc) + 1, operation_index_list(oc + 1) - operation_index_list(oc) - 1)
                                t4 = operation_index_list(oc + 1) - 1
                            End If
                        End If

                        ' find process_part2
                        leftfound = False
                        Dim rightfound As Boolean = False

                        ' Unlike the other overload, the first match in each table is the one that
                        ' counts.
                        For j = 1 To TaggedVars.GetUpperBound(0)
                            If left_operand = TaggedVars(j).VarName Then
                                process_part1 = TaggedVars(j).VarValue
                                leftfound = True
                                Exit For
                            End If
                        Next
                        For j = 1 To TaggedVars.GetUpperBound(0)
                            If right_operand = TaggedVars(j).VarName Then
                                process_part2 = TaggedVars(j).VarValue
                                rightfound = True
                                Exit For
                            End If
                        Next
                        ' Falls back to the second table for each operand separately.
                        If Not leftfound Then
                            For j = 1 To TaggedVars2.GetUpperBound(0)
                                If left_operand = TaggedVars2(j).VarName Then
                                    process_part1 = TaggedVars2(j).VarValue
                                    leftfound = True
                                    Exit For
                                End If
                            Next
                        End If
                        If Not rightfound Then
                            For j = 1 To TaggedVars2.GetUpperBound(0)
                                If right_operand = TaggedVars2(j).VarName Then
                                    process_part2 = TaggedVars2(j).VarValue
                                    rightfound = True
                                    Exit For
                                End If
                            Next
                        End If

                        ' Runs regardless of the earlier matches, so a temporary with the same
                        ' name replaces a value found in either table.
                        If Not (templatevardescription Is Nothing) Then
                            For j = 1 To templatevardescription.GetUpperBound(0)
                                If left_operand = templatevardescription(j).VarName Then
                                    process_part1 = templatevardescription(j).VarValue
                                    leftfound = True
                                    Exit For
                                End If
                            Next
                            For j = 1 To templatevardescription.GetUpperBound(0)
                                If right_operand = templatevardescription(j).VarName Then
                                    process_part2 = templatevardescription(j).VarValue
                                    rightfound = True
                                    Exit For
                                End If
                            Next
                        End If

                        ' Unknown and unparsable operands become 0; an empty operand from a
                        ' leading minus gives 0 - x.
                        If Not leftfound Then ' must check if this value is a variable, if not must be a constant and try to convert it and if invalid it is set to zero 
                            Try
                                process_part1 = CDbl(left_operand)
                            Catch ex As Exception
                                process_part1 = 0.0
                            End Try
                        End If
                        If Not rightfound Then
                            Try
                                process_part2 = CDbl(right_operand)
                            Catch ex As Exception
                                process_part2 = 0.0
                            End Try
                        End If
                        ' perform the operation - use the indexes to fill up the new char array
                        process_result = Me.Process2AlgebraVars(process_part1, process_part2, operation_list(oc))
                        ' check if more than one operation index remaining - if so must create a temp var to store the result and include this temp var in the temp equation with its value and then repeat the algorithm
                        If operationcounter > 0 Then
                            ' keep a temporary list of all variables and constants
                            tempvarcount += 1
                            ReDim Preserve templatevardescription(tempvarcount)
                            templatevardescription(tempvarcount).VarName = "tempvar9528470188837_" & tempvarcount
                            templatevardescription(tempvarcount).VarValue = process_result
                            ' Splices the temporary over the span t3..t4. The operators are then
                            ' re-indexed exactly as at the start of the method.
                            temp = temp.Substring(0, t3) & templatevardescription(tempvarcount).VarName & temp.Substring(t4 + 1, Len(temp) - t4 - 1)
                            temp2 = temp
                            tempindex = temp.IndexOfAny(Me.algebraoperatorslist)
                            operationcounter = 0
                            ReDim operation_index_list(operationcounter)
                            ReDim operation_list(operationcounter)
                            While tempindex <> -1
                                operationcounter = operationcounter + 1
                                ReDim Preserve operation_index_list(operationcounter)
                                ReDim Preserve operation_list(operationcounter)
                                operation_list(operationcounter) = temp.Substring(tempindex, 1)
                                temp = temp.Remove(tempindex, 1)
                                operation_index_list(operationcounter) = tempindex + operationcounter - 1
                                tempindex = temp.IndexOfAny(Me.algebraoperatorslist)
                            End While
                            temp = temp2
                        End If
                        ' Restarts the precedence scan after each single reduction, because every
                        ' operator index has changed.
                        col_variable_removed = True
                        Exit For
                    End If
                Next
                If col_variable_removed Then
                    Exit For
                End If
            Next
        End While

        Return process_result
    End Function
    ' / * - +  
    Public Function Process2AlgebraVars(ByVal var1 As Double, ByVal var2 As Double, ByVal var_operator As String) As Double
        Select Case var_operator
            Case "/"
                Return var1 / var2
            Case "*"
                Return var1 * var2
            Case "+"
                Return var1 + var2
            Case "-"
                Return var1 - var2
        End Select
    End Function

    ''' <summary>
    ''' Returns the positions of every occurrence of achr in astring, in a 1-based array. For
    ''' "(a)+(b)" and "(", the result is elements 1 and 2 holding 0 and 4. With no match, the result
    ''' is a one-element array holding -1. Only one character is removed per match, so the position
    ''' arithmetic holds only for a single-character achr.
    ''' </summary>
    Public Function AllIndicesOf(ByVal astring As String, ByVal achr As String) As Integer()
        Dim temp As Integer = 0
        Dim indC As Integer
        Dim ind_out() As Integer
        indC = astring.IndexOf(achr)
        While (indC <> -1) ' finds an equal condition
            temp = temp + 1
            ReDim Preserve ind_out(temp)
            ' Adds back the temp - 1 characters already removed to the left, giving the position
            ' in the original text.
            ind_out(temp) = indC + temp - 1
            astring = astring.Remove(indC, 1)
            indC = astring.IndexOf(achr)
        End While
        ' With no match, ind_out is still unallocated, so a single -1 marks "none". When matches
        ' exist, element 0 is left at 0.
        If temp = 0 Then
            ReDim ind_out(0)
            ind_out(0) = -1
        End If
        Return ind_out
    End Function
    ''' <summary>
    ''' Does the same as AllIndicesOf, but for any character in aChrArray, with the same 1-based
    ''' layout and the same -1 result when nothing matches.
    ''' </summary>
    Public Function AllIndicesOfAny(ByVal astring As String, ByVal aChrArray() As Char) As Integer()
        Dim temp As Integer = 0
        Dim indC As Integer
        Dim ind_out() As Integer
        indC = astring.IndexOfAny(aChrArray)
        While (indC <> -1) ' finds an equal condition
            temp = temp + 1
            ReDim Preserve ind_out(temp)
            ind_out(temp) = indC + temp - 1
            astring = astring.Remove(indC, 1)
            indC = astring.IndexOfAny(aChrArray)
        End While
        If temp = 0 Then
            ReDim ind_out(0)
            ind_out(0) = -1
        End If
        Return ind_out
    End Function
    ' compilation of list of *functions* that return double values and get numeric arguments
    Public Function ProcessFunction(ByVal afunc As String, ByRef funcValues() As Double) As Double
        Dim compfuncname As String = afunc.ToLower
        Select Case compfuncname
            Case "atan2"
                Return Math.Atan2(funcValues(0), funcValues(1))
            Case "bigmul"
                Return Math.BigMul(CInt(funcValues(0)), CInt(funcValues(1)))
            Case "ieeeremainder"
                Return Math.IEEERemainder(funcValues(0), funcValues(1))
            Case "log"
                Return Math.Log(funcValues(0), funcValues(1))
            Case "max"
                Return Math.Max(funcValues(0), funcValues(1))
            Case "min"
                Return Math.Min(funcValues(0), funcValues(1))
            Case "pow"
                Return Math.Pow(funcValues(0), funcValues(1))
            Case "round"
                Return Math.Round(funcValues(0), CInt(funcValues(1)))
            Case "divrem"
                Dim tempress As Integer
                Dim dr As Double
                dr = Math.DivRem(CInt(funcValues(0)), CInt(funcValues(1)), tempress)
                Return tempress
        End Select
    End Function
    ''' <summary>
    ''' Evaluates a one-argument function named case-insensitively. A name not listed returns 0.
    ''' </summary>
    Public Function ProcessFunction(ByVal afunc As String, ByVal arg As Double) As Double
        Dim compfuncname As String = afunc.ToLower
        ' compilation of list of *functions* that return double values and get one numeric argument - the function is then expected to return its own return value
        ' will only take the string for processing and execute the numeric function - the function string is expected to have been extracted from the overall 
        ' arithmetic string 
        Select Case compfuncname
            Case "abs" ' returns absolute value of arg (an absolute value is always positive)
                Return Math.Abs(arg)
            Case "acos"
                Return Math.Acos(arg)
            Case "asin"
                Return Math.Asin(arg)
            Case "atan"
                Return Math.Atan(arg)
            Case "ceiling"
                Return Math.Ceiling(arg)
            Case "cos"
                Return Math.Cos(arg)
            Case "cosh"
                Return Math.Cosh(arg)
            Case "exp"
                Return Math.Exp(arg)
            Case "floor"
                Return Math.Floor(arg)
            Case "log"
                Return Math.Log(arg)
            Case "log10"
                Return Math.Log10(arg)
            Case "round"
                Return Math.Round(arg)
            Case "sign"
                Return Math.Sign(arg)
            Case "sin"
                Return Math.Sin(arg)
            Case "sinh"
                Return Math.Sinh(arg)
            Case "sqrt"
                Return Math.Sqrt(arg)
            Case "tan"
                Return Math.Tan(arg)
            Case "tanh"
                Return Math.Tanh(arg)
            Case "truncate"
                Return Math.Truncate(arg)
            Case "deg2rad"
                ' Converts degrees to radians: 180 gives PI.
                Return (Math.PI * arg) / 180.0
            Case "rad2deg"
                Return 180.0 * arg / Math.PI
        End Select

    End Function
    ''' <summary>
    ''' Evaluates an expression that may contain brackets and function calls. Each pass pairs the
    ''' first ")" with the nearest "(" before it, which is always an innermost pair. It evaluates
    ''' the contents, applies a function if a name directly precedes the "(", and splices a
    ''' sub-variable name over the whole call. If the counts of "(" and ")" differ, neither branch
    ''' returns a value, so the result is 0.
    ''' </summary>
    Public Function ProcessAlgebraExpr(ByVal algexpr As String) As Double

        ' This separator splits the arguments inside a function's brackets.
        Dim regionalist_sep As String = ProgrammingUtilities.GetRegionListSeparator
        ' The operator order set here is the precedence that ProcessSimpleAlgebraExpr applies, so
        ' it must be filled before any evaluation below.
        Me.algebraoperatorslist(0) = "/"
        Me.algebraoperatorslist(1) = "*"
        Me.algebraoperatorslist(2) = "-"
        Me.algebraoperatorslist(3) = "+"

        'check for algebra brackets
        ' start only when both (, ) are equal in number and if so find most nested

        Dim temp As String = algexpr
        Dim leftindices() As Integer
        Dim rightindices() As Integer
        Dim tc, matchL As Integer
        Dim tcounter As Integer = 0
        Dim temparray(28) As String
        ' Both arrays are 1-based, so their upper bounds equal the bracket counts. With no
        ' brackets, each holds a single -1 with upper bound 0.
        leftindices = Me.AllIndicesOf(algexpr, "(")
        rightindices = Me.AllIndicesOf(algexpr, ")")
        Dim rbi, lbi As Integer
        rbi = leftindices.GetUpperBound(0)
        lbi = rightindices.GetUpperBound(0)
        Dim subvariables() As TaggedDoubleVar
        If rbi = lbi Then ' contain the same number of opening and closing brackets  so we can start validly
            ' Element 0 is -1 only when no "(" exists. In that case the text goes straight to the
            ' simple evaluator.
            If leftindices(0) <> -1 Then
                tcounter = rbi
                ' UsedVariables must already be allocated here and in the calls below.
                ' ReadAlgebraInfo allocates it before it calls this method.
                Dim usedcount As Integer = Me.UsedVariables.GetUpperBound(0)
                ' One sub-variable is created per bracket pair, in slots 1..n. Their names contain
                ' no operator or bracket characters, so they survive later parsing as plain
                ' operands.
                ReDim Preserve subvariables(tcounter)
                For tc = 1 To tcounter
                    subvariables(tc).VarName = "temp1385940682__sub" & tc
                Next
                Dim linds() As Integer
                Dim rinds() As Integer
                Dim tempc As Integer = 0
                Dim matchR As Integer = 0
                Dim tbreak As Boolean
                Dim achrarray() As Char
                Dim startindex As Integer
                ' The search set is the operators plus "(". When looking back for a function name,
                ' this makes the search stop at an enclosing bracket as well as at an operator.
                ReDim achrarray(Me.algebraoperatorslist.GetUpperBound(0) + 1)
                For tc = 0 To Me.algebraoperatorslist.GetUpperBound(0)
                    achrarray(tc) = Me.algebraoperatorslist(tc)
                Next
                achrarray(achrarray.GetUpperBound(0)) = "("c
                ' Each pass removes one bracket pair from temp and then recounts, so the loop ends
                ' when no "(" is left.
                While tcounter > 0
                    ReDim linds(tcounter)
                    ReDim rinds(tcounter)
                    matchR = 0
                    tbreak = False
                    ' Takes the first ")" and scans the "(" positions from right to left for the
                    ' nearest one before it. The pair lands in linds(1) and rinds(1), and tbreak
                    ' stops after this single pair.
                    For tc = 1 To tcounter
                        If rightindices(tc) <> -1 Then
                            matchR = matchR + 1
                            rinds(matchR) = rightindices(tc)
                            For matchL = tcounter To 1 Step -1
                                If (leftindices(matchL) <> -1) Then
                                    If leftindices(matchL) < rightindices(tc) Then
                                        linds(matchR) = leftindices(matchL)
                                        leftindices(matchL) = -1
                                        rightindices(tc) = -1
                                        tbreak = True
                                        Exit For
                                    End If
                                End If
                            Next
                            If tbreak Then
                                Exit For
                            End If
                        End If
                    Next
                    tempc = tempc + 1

                    'must check if any algebraoperatorslists before the leftindice relied on by linds(1)
                    ' also need to determine whether the variable is either a simple algebraic expr. (i.e.. multipl. or adding or just a variable on its own) or it is a function, 
                    ' if it is the lindice(1) must be adjusted if there is a function name before the "(" (brackets)

                    Dim operatorindices() As Integer = Me.AllIndicesOfAny(temp, achrarray)
                    Dim uselastalgebraoperator As Boolean = False
                    ' The first operator-or-bracket is this "(" itself, and the bracket is not at
                    ' position 0. So the text before it is a function name starting at 0, as in
                    ' "sqrt(4)+1".
                    If operatorindices(1) >= linds(1) AndAlso linds(1) <> 0 Then
                        Dim brackpos() As Integer = Me.AllIndicesOf(temp, "(")
                        If brackpos(1) = linds(1) Then
                            uselastalgebraoperator = True
                            startindex = 0
                        End If
                        If brackpos.GetUpperBound(0) > 1 Then
                            ' Handles a name that begins right after an earlier "(", by starting
                            ' the name just past that bracket.
                            If brackpos(2) = linds(1) And temp.Substring(brackpos(1), 1) = "(" Then
                                uselastalgebraoperator = True
                                startindex = brackpos(1) + 1
                            End If
                        End If
                    End If
                    ' Walks back to the last operator or "(" before the bracket. If there is a
                    ' gap, the text in between is a function name: in "2*sqrt(9)", '*' at 1 and
                    ' "(" at 6 give startindex 2 and the name "sqrt".
                    If Not uselastalgebraoperator Then ' must find the last algebraoperatorslist in the temp that is right before linds(1)
                        For tc = operatorindices.GetUpperBound(0) To 1 Step -1
                            If operatorindices(tc) < linds(1) Then
                                ' An operator directly before "(", as in "2*(3+4)", means a plain
                                ' grouping with no function.
                                If linds(1) - operatorindices(tc) <> 1 Then
                                    uselastalgebraoperator = True
                                    startindex = operatorindices(tc) + 1
                                End If
                                Exit For
                            End If
                        Next
                    End If
                    ' The text strictly inside the innermost pair. It holds no brackets, so the
                    ' simple evaluator can take it.
                    Dim tempvar As String = temp.Substring(linds(1) + 1, rinds(1) - linds(1) - 1)

                    If uselastalgebraoperator Then
                        Dim tempvar2 As String
                        ' The function name runs from startindex up to the bracket.
                        tempvar2 = temp.Substring(startindex, linds(1) - startindex)
                        ' Without a separator the contents form one argument. With "sqrt(9)", the
                        ' argument is 9 and the sub-variable gets 3.
                        If tempvar.IndexOf(regionalist_sep) = -1 Then
                            Dim argvalue As Double = ProcessSimpleAlgebraExpr(tempvar, subvariables, Me.UsedVariables)
                            subvariables(tempc).VarValue = ProcessFunction(tempvar2, argvalue)
                        Else
                            ' Each separated argument is evaluated on its own, and the values are
                            ' passed to the two-argument ProcessFunction.
                            Dim variablearray() As String = tempvar.Split(regionalist_sep)
                            Dim valuearray(variablearray.GetUpperBound(0)) As Double ' temporary array for holding values of all variables in txt
                            For tc = 0 To variablearray.GetUpperBound(0)
                                valuearray(tc) = ProcessSimpleAlgebraExpr(variablearray(tc), subvariables, Me.UsedVariables)
                            Next
                            subvariables(tempc).VarValue = ProcessFunction(tempvar2, valuearray)
                        End If
                        ' The splice starts at startindex, so the function name is removed along
                        ' with its bracketed arguments. "2*sqrt(9)" becomes "2*" followed by the
                        ' sub-variable name.
                        temp = temp.Substring(0, startindex) & subvariables(tempc).VarName & temp.Substring(rinds(1) + 1, Len(temp) - rinds(1) - 1)

                    Else
                        subvariables(tempc).VarValue = ProcessSimpleAlgebraExpr(tempvar, subvariables, Me.UsedVariables)

                        ' For a plain grouping, only the brackets and their contents are replaced.
                        ' "(1+2)*3" becomes the sub-variable name followed by "*3", which
                        ' evaluates to 9.
                        temp = temp.Substring(0, linds(1)) & subvariables(tempc).VarName & temp.Substring(rinds(1) + 1, Len(temp) - rinds(1) - 1)
                    End If
                    ' The positions are recomputed because the splice changed the length of temp.
                    leftindices = Me.AllIndicesOf(temp, "(")
                    rightindices = Me.AllIndicesOf(temp, ")")
                    tcounter = leftindices.GetUpperBound(0)
                End While
                ' Evaluates the bracket-free result. Sub-variable names resolve from subvariables,
                ' and user names from UsedVariables.
                Return Me.ProcessSimpleAlgebraExpr(temp, subvariables, Me.UsedVariables)
            Else
                ' With no brackets at all, only the user variables are needed.
                Return Me.ProcessSimpleAlgebraExpr(algexpr, Me.UsedVariables)

            End If
        End If
    End Function
    ''' <summary>
    ''' Processes the text line by line. A line containing "=" assigns the evaluated right side to
    ''' the trimmed name on the left, adding the name to UsedVariables if it is new. A line
    ''' containing "show" appends "name = value" for its second word. Lines run in order, so an
    ''' expression can use any variable assigned on an earlier line. The returned text holds only
    ''' the shown values.
    ''' </summary>
    Public Function ReadAlgebraInfo(ByRef Algebra_SR As String) As String ' reads algebra expressions and assigns and retrieves the values for any corresponding variables
        ' The text is split on line feeds only. A trailing carriage return is removed by the Trim
        ' calls below.
        Dim linelist() As String = Algebra_SR.Split(Chr(10))
        Dim tC, ctC, varC As Integer
        Dim templist() As String
        Dim varChk As Boolean
        Dim varIndex As Integer
        Dim tempvarname As String
        Dim templist2() As String
        Dim tempstr As String = ""
        For tC = 0 To linelist.GetUpperBound(0)
            If linelist(tC).Contains("=") Then
                ' Only the text between the first and second "=" is used as the expression.
                templist = linelist(tC).Split("=")
                tempvarname = templist(0).Trim
                If Not (Me.UsedVariables Is Nothing) Then
                    'One check to determine if the variable exists in UsedVariables or not using its name and store it
                    varChk = False
                    ' No Exit For, so a duplicated name resolves to its last slot.
                    For varC = 1 To Me.UsedVariables.GetUpperBound(0)
                        If tempvarname = Me.UsedVariables(varC).VarName Then
                            varChk = True
                            varIndex = varC
                        End If
                    Next
                    If Not varChk Then ' Variable Does Not Exist in UsedVariables  has to be added to UsedVariables list
                        ctC = Me.UsedVariables.GetUpperBound(0)
                        ' Grows the array by one, keeping the existing entries. The new variable's
                        ' value is set below.
                        ReDim Preserve Me.UsedVariables(ctC + 1)
                        Me.UsedVariables(ctC + 1).VarName = tempvarname
                        varIndex = ctC + 1
                    End If
                Else ' no UsedVariables yet
                    ' The first variable goes into slot 1, keeping slot 0 unused as every lookup
                    ' loop expects.
                    ReDim Me.UsedVariables(1)
                    Me.UsedVariables(1).VarName = tempvarname
                    varIndex = 1
                    varChk = True
                End If

                ' The expression is evaluated against the variables stored so far. Reassigning an
                ' existing name overwrites its value in place.
                Me.UsedVariables(varIndex).VarValue = ProcessAlgebraExpr(templist(1).Trim)
            End If
            Dim tstring As String = linelist(tC).ToLower
            ' Any line containing "show" anywhere qualifies. The line is lowercased, so only names
            ' stored in lowercase can match.
            If tstring.Contains("show") Then
                While tstring.Contains("  ")
                    tstring = tstring.Replace("  ", " ")
                End While
                ' Runs of spaces are collapsed first so that the split yields "show" and then the
                ' variable name as the second element.
                templist2 = tstring.Trim.Split(" ")
                For varC = 1 To Me.UsedVariables.GetUpperBound(0)
                    If templist2(1) = Me.UsedVariables(varC).VarName Then
                        varChk = True
                        ' The value is converted to text with VB's default conversion and followed
                        ' by a new line.
                        tempstr = tempstr & templist2(1) & " = " & Me.UsedVariables(varC).VarValue & vbNewLine
                        Exit For
                    End If
                Next
            End If
        Next
        ' Returns the concatenated show output. If no line requested a value, the result is an
        ' empty string.
        Return tempstr
    End Function

End Class
