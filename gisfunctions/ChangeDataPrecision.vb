' Converts one-dimensional numeric grid arrays between integer and floating element types, and
' picks the smallest storage type that a grid's values fit. The two
' ConvertToSmallestPossibleDataType routines first sample VarArray for fractional values. If none
' turn up, they take the minimum and maximum from ImageGlobalStatistics.CalcImgMinMax, fill the
' byte, Int16 or Int32 array on the GridVariable through a ConvertTo8bit, ConvertTo16bit or
' ConvertTo32bit overload, and record the choice in Datatype; the overload that takes a file name
' also writes the result through MapIO. Every ConvertTo overload follows one shape: it reallocates
' the ByRef output to the input's length, then copies each cell, replacing values below or above
' the target range with that type's MinValue or MaxValue. Out-of-range input therefore saturates
' instead of throwing, and in-range floating input is rounded by the VB conversion functions,
' which round halves to the even integer.
Option Strict On

Imports gisTypes

''' <summary>
''' Holds only Shared routines and no fields, so callers use it without an instance. The overload
''' that runs is chosen at compile time from the declared element types of the two arrays passed.
''' </summary>
Public Class ChangeDataPrecision

    ''' <summary>
    ''' Picks the storage type for aVariable and writes it to disk. A fractional sample sends
    ''' VarArray, unconverted, to a file named from afilename with a flt extension. Otherwise the
    ''' byte, Int16 or Int32 copy is written to afilename itself with ahdr. aVariable is ByRef, so
    ''' field assignments reach the caller's variable even if GridVariable is a value type.
    ''' </summary>
    Public Shared Sub ConvertToSmallestPossibleDataType(ByRef aVariable As GridVariable, ByVal afilename As String, ByVal ahdr As BilHeader)
        'see if we can save as integer or singleFloat
        Dim i, X, ncell As Integer
        Dim minv As Double
        Dim maxv As Double
        ' X is the last valid index. For an empty VarArray it is -1, so the first probe reads
        ' index -1 and throws IndexOutOfRangeException; the grid must hold at least one cell.
        X = aVariable.VarArray.GetUpperBound(0)

        Dim realdatatypefound As Boolean = False

        ' Only the elements at the upper bound divided by 1 through 20, rounded, are tested.
        For i = 1 To 20
            ' X / i is a Double division and CInt rounds halves to even. With X = 99 the probes
            ' are 99, 50 (from 49.5), 33, 25 (from 24.75) and so on down to 5 (from 4.95). With X
            ' = 1 they are 1, then 0 from i = 2 on, so small grids test the same cell repeatedly.
            ' Index 0 is only reached when X is 10 or less.
            ncell = CInt(X / i)
            ' A cell counts as fractional when subtracting its nearest integer leaves a nonzero
            ' rest, e.g. 12.5 - 12 = 0.5. A sampled value outside the Int32 range makes CInt throw
            ' OverflowException before any file is written.
            If aVariable.VarArray(ncell) - CInt(aVariable.VarArray(ncell)) <> 0 Then
                realdatatypefound = True
                'this is a floating point datatype
                MapIO.writeArrayTofltFile(Microsoft.VisualBasic.Left(afilename, Len(afilename) - 3) & "flt", aVariable.VarArray, ahdr)
                ' One fractional sample is enough to decide, so the remaining probes are skipped.
                Exit For
            End If
        Next i

        ' Reached when all 20 probes hold whole numbers. Cells that were not sampled may still
        ' carry fractions, and the conversion below rounds those, e.g. 2.5 becomes 2 and 3.5
        ' becomes 4.
        If Not realdatatypefound Then
            'this is an integer datatype so let's find the appropriate precision {byte, short or int}
            ImageGlobalStatistics.CalcImgMinMax(aVariable.VarArray, minv, maxv, -9999, True, False)

            ' The ranges are tried narrowest first, so the smallest fitting type wins. Min 0 and
            ' max 200 gives byte; min -5 and max 200 fails the byte test and gives Int16; max
            ' 40000 gives Int32.
            If minv >= Byte.MinValue And maxv <= Byte.MaxValue Then
                ' VarByteArray receives a newly allocated array with VarArray's upper bound,
                ' replacing whatever it held before.
                ChangeDataPrecision.ConvertTo8bit(aVariable.VarArray, aVariable.VarByteArray)
                ' The byte copy, not VarArray, goes to afilename, under the caller's own name and
                ' extension with ahdr.
                MapIO.writeArrayToBilFile(afilename, aVariable.VarByteArray, ahdr)
                aVariable.VarFileName = afilename
                ' Datatype 1, 2 and 3 mark byte, Int16 and Int32 storage, matching which typed
                ' array was filled and written.
                aVariable.Datatype = 1
            ElseIf minv >= Short.MinValue And maxv <= Int16.MaxValue Then
                ChangeDataPrecision.ConvertTo16bit(aVariable.VarArray, aVariable.VarShortArray)
                MapIO.writeArrayToBilFile(afilename, aVariable.VarShortArray, ahdr)
                aVariable.VarFileName = afilename
                aVariable.Datatype = 2
            ElseIf minv >= Integer.MinValue And maxv <= Int32.MaxValue Then
                ' Values that miss the Int16 range but stay within -2147483648 to 2147483647 land
                ' here.
                ChangeDataPrecision.ConvertTo32bit(aVariable.VarArray, aVariable.VarIntArray)
                MapIO.writeArrayToBilFile(afilename, aVariable.VarIntArray, ahdr)
                aVariable.VarFileName = afilename
                aVariable.Datatype = 3
            Else
                ' A minimum or maximum beyond the Int32 range falls back to floating storage,
                ' using the same three-character extension swap as the fractional case; here
                ' VarFileName is pointed at the flt name.
                Dim afltfilename As String = Microsoft.VisualBasic.Left(afilename, Len(afilename) - 3) & "flt"
                aVariable.VarFileName = afltfilename
                MapIO.writeArrayTofltFile(afltfilename, aVariable.VarArray, ahdr)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Makes the same type choice as the writing overload but entirely in memory: it fills one
    ''' typed array and sets Datatype. When a fractional sample is found, or the range exceeds
    ''' Int32, it leaves aVariable unchanged.
    ''' </summary>
    Public Shared Sub ConvertToSmallestPossibleDataType(ByRef aVariable As GridVariable)
        'see if we can save as integer or singleFloat
        Dim i, X, ncell As Integer
        Dim minv As Double
        Dim maxv As Double
        ' Uses the same probe indices, X / 1 through X / 20 rounded, so an empty VarArray throws
        ' here as well.
        X = aVariable.VarArray.GetUpperBound(0)

        Dim realdatatypefound As Boolean = False

        For i = 1 To 20
            ncell = CInt(X / i)
            If aVariable.VarArray(ncell) - CInt(aVariable.VarArray(ncell)) <> 0 Then
                realdatatypefound = True
                Exit For
            End If
        Next i

        ' No branch matches when the minimum or maximum lies outside the Int32 range, and then
        ' Datatype keeps its previous value.
        If Not realdatatypefound Then
            'this is an integer datatype so let's find the appropriate precision {byte, short or int}
            ImageGlobalStatistics.CalcImgMinMax(aVariable.VarArray, minv, maxv, -9999, True, False)

            ' Narrowest range first, as in the writing overload, so byte is preferred over Int16
            ' and Int16 over Int32.
            If minv >= Byte.MinValue And maxv <= Byte.MaxValue Then
                ChangeDataPrecision.ConvertTo8bit(aVariable.VarArray, aVariable.VarByteArray)
                aVariable.Datatype = 1
            ElseIf minv >= Short.MinValue And maxv <= Int16.MaxValue Then
                ChangeDataPrecision.ConvertTo16bit(aVariable.VarArray, aVariable.VarShortArray)
                aVariable.Datatype = 2
            ElseIf minv >= Integer.MinValue And maxv <= Int32.MaxValue Then
                ChangeDataPrecision.ConvertTo32bit(aVariable.VarArray, aVariable.VarIntArray)
                aVariable.Datatype = 3
            End If
        End If
    End Sub

    ''' <summary>
    ''' outarray is ByRef because ReDim replaces it with a new zero-based array whose upper bound
    ''' equals inparray's, discarding what the caller passed. An empty inparray gives a zero-length
    ''' outarray and the loop never runs. A Nothing inparray throws NullReferenceException at
    ''' GetUpperBound. Each byte, 0 to 255, is copied with its value, e.g. 200 stays 200.
    ''' </summary>
    Public Shared Sub ConvertTo16bit(ByRef inparray() As Byte, ByRef outarray() As Int16)
        'from byte to Int16 => allways by value
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Int16.MinValue Then
                If inparray(fila) <= Int16.MaxValue Then
                    outarray(fila) = inparray(fila)
                Else
                    outarray(fila) = Int16.MaxValue
                End If
            Else
                outarray(fila) = Int16.MinValue
            End If
        Next
    End Sub


    ''' <summary>
    ''' Saturates to the Int16 range: 40000 becomes 32767 and -40000 becomes -32768, while 1234
    ''' passes through CShort unchanged. Because CShort only sees in-range values, no
    ''' OverflowException can occur.
    ''' </summary>
    Public Shared Sub ConvertTo16bit(ByRef inparray() As Int32, ByRef outarray() As Int16)
        'from int32 to int16
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Int16.MinValue Then
                If inparray(fila) <= Int16.MaxValue Then
                    outarray(fila) = CShort(inparray(fila))
                Else
                    outarray(fila) = Int16.MaxValue
                End If
            Else
                outarray(fila) = Int16.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same saturation from Int64, e.g. 5000000000 becomes 32767 and -5000000000 becomes -32768.
    ''' </summary>
    Public Shared Sub ConvertTo16bit(ByRef inparray() As Int64, ByRef outarray() As Int16)
        'from int64 to int16
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Int16.MinValue Then
                If inparray(fila) <= Int16.MaxValue Then
                    outarray(fila) = CShort(inparray(fila))
                Else
                    outarray(fila) = Int16.MaxValue
                End If
            Else
                outarray(fila) = Int16.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' CShort on a Single rounds halves to even, so 12.5 becomes 12, 13.5 becomes 14 and -0.6
    ''' becomes -1. 40000.7 saturates to 32767. A NaN cell fails every comparison and becomes
    ''' -32768, and positive infinity becomes 32767.
    ''' </summary>
    Public Shared Sub ConvertTo16bit(ByRef inparray() As Single, ByRef outarray() As Int16)
        'from single to int16
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Int16.MinValue Then
                If inparray(fila) <= Int16.MaxValue Then
                    outarray(fila) = CShort(inparray(fila))
                Else
                    outarray(fila) = Int16.MaxValue
                End If
            Else
                outarray(fila) = Int16.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same rules for Double: 32767.2 is above the bound and saturates to 32767, while 32766.5
    ''' rounds to the even 32766. NaN becomes -32768.
    ''' </summary>
    Public Shared Sub ConvertTo16bit(ByRef inparray() As Double, ByRef outarray() As Int16)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Int16.MinValue Then
                If inparray(fila) <= Int16.MaxValue Then
                    outarray(fila) = CShort(inparray(fila))
                Else
                    outarray(fila) = Int16.MaxValue
                End If
            Else
                outarray(fila) = Int16.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Unsigned input can only exceed the upper bound: 40000 becomes 32767, while 30000 stays
    ''' 30000.
    ''' </summary>
    Public Shared Sub ConvertTo16bit(ByRef inparray() As UInt16, ByRef outarray() As Int16)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Int16.MinValue Then
                If inparray(fila) <= Int16.MaxValue Then
                    outarray(fila) = CShort(inparray(fila))
                Else
                    outarray(fila) = Int16.MaxValue
                End If
            Else
                outarray(fila) = Int16.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' 3000000000 becomes 32767; values up to 32767 convert with their value.
    ''' </summary>
    Public Shared Sub ConvertTo16bit(ByRef inparray() As UInt32, ByRef outarray() As Int16)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Int16.MinValue Then
                If inparray(fila) <= Int16.MaxValue Then
                    outarray(fila) = CShort(inparray(fila))
                Else
                    outarray(fila) = Int16.MaxValue
                End If
            Else
                outarray(fila) = Int16.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Values above 32767 saturate, e.g. 18446744073709551615 becomes 32767.
    ''' </summary>
    Public Shared Sub ConvertTo16bit(ByRef inparray() As UInt64, ByRef outarray() As Int16)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Int16.MinValue Then
                If inparray(fila) <= Int16.MaxValue Then
                    outarray(fila) = CShort(inparray(fila))
                Else
                    outarray(fila) = Int16.MaxValue
                End If
            Else
                outarray(fila) = Int16.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Byte values copy with their value through CInt, e.g. 255 stays 255.
    ''' </summary>
    Public Shared Sub ConvertTo32bit(ByRef inparray() As Byte, ByRef outarray() As Int32)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Int32.MinValue Then
                If inparray(fila) <= Int32.MaxValue Then
                    outarray(fila) = CInt(inparray(fila))
                Else
                    outarray(fila) = Int32.MaxValue
                End If
            Else
                outarray(fila) = Int32.MinValue
            End If
        Next
    End Sub


    ''' <summary>
    ''' Each Int16 lies inside the Int32 range, so -32768 stays -32768 and 32767 stays 32767.
    ''' </summary>
    Public Shared Sub ConvertTo32bit(ByRef inparray() As Int16, ByRef outarray() As Int32)
        'from Int16 to Int32
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Int32.MinValue Then
                If inparray(fila) <= Int32.MaxValue Then
                    outarray(fila) = CInt(inparray(fila))
                Else
                    outarray(fila) = Int32.MaxValue
                End If
            Else
                outarray(fila) = Int32.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Values outside -2147483648 to 2147483647 saturate: 3000000000 becomes 2147483647 and
    ''' -3000000000 becomes -2147483648.
    ''' </summary>
    Public Shared Sub ConvertTo32bit(ByRef inparray() As Int64, ByRef outarray() As Int32)
        'from Int64 to int32
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Int32.MinValue Then
                If inparray(fila) <= Int32.MaxValue Then
                    outarray(fila) = CInt(inparray(fila))
                Else
                    outarray(fila) = Int32.MaxValue
                End If
            Else
                outarray(fila) = Int32.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' CInt on a Single rounds halves to even, so 2.5 becomes 2 and -3.5 becomes -4. NaN fails the
    ''' first test and becomes -2147483648.
    ''' </summary>
    Public Shared Sub ConvertTo32bit(ByRef inparray() As Single, ByRef outarray() As Int32)
        'from single to int32
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Int32.MinValue Then
                ' The test is strict because Int32.MaxValue converts to Single as 2147483648. With
                ' <=, a cell holding exactly that Single would pass and CInt would throw
                ' OverflowException; the strict test makes it saturate to 2147483647 instead.
                If inparray(fila) < Int32.MaxValue Then
                    outarray(fila) = CInt(inparray(fila))
                Else
                    outarray(fila) = Int32.MaxValue
                End If
            Else
                outarray(fila) = Int32.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Double holds 2147483647 exactly, so &lt;= is enough here: 2147483647.3 is larger and
    ''' saturates, while 2147483646.5 rounds to the even 2147483646.
    ''' </summary>
    Public Shared Sub ConvertTo32bit(ByRef inparray() As Double, ByRef outarray() As Int32)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Int32.MinValue Then
                If inparray(fila) <= Int32.MaxValue Then
                    outarray(fila) = CInt(inparray(fila))
                Else
                    outarray(fila) = Int32.MaxValue
                End If
            Else
                outarray(fila) = Int32.MinValue
            End If
        Next
    End Sub


    ''' <summary>
    ''' UInt16 values up to 65535 lie inside Int32, so 65535 stays 65535.
    ''' </summary>
    Public Shared Sub ConvertTo32bit(ByRef inparray() As UInt16, ByRef outarray() As Int32)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Int32.MinValue Then
                If inparray(fila) <= Int32.MaxValue Then
                    outarray(fila) = CInt(inparray(fila))
                Else
                    outarray(fila) = Int32.MaxValue
                End If
            Else
                outarray(fila) = Int32.MinValue
            End If
        Next
    End Sub


    ''' <summary>
    ''' Values above 2147483647 saturate, e.g. 4000000000 becomes 2147483647; smaller ones keep
    ''' their value.
    ''' </summary>
    Public Shared Sub ConvertTo32bit(ByRef inparray() As UInt32, ByRef outarray() As Int32)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Int32.MinValue Then
                If inparray(fila) <= Int32.MaxValue Then
                    outarray(fila) = CInt(inparray(fila))
                Else
                    outarray(fila) = Int32.MaxValue
                End If
            Else
                outarray(fila) = Int32.MinValue
            End If
        Next
    End Sub


    ''' <summary>
    ''' Values above 2147483647 saturate to it, e.g. 10000000000 becomes 2147483647.
    ''' </summary>
    Public Shared Sub ConvertTo32bit(ByRef inparray() As UInt64, ByRef outarray() As Int32)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Int32.MinValue Then
                If inparray(fila) <= Int32.MaxValue Then
                    outarray(fila) = CInt(inparray(fila))
                Else
                    outarray(fila) = Int32.MaxValue
                End If
            Else
                outarray(fila) = Int32.MinValue
            End If
        Next
    End Sub


    ''' <summary>
    ''' Widening assignment copies each byte with its value, e.g. 17 becomes 17L.
    ''' </summary>
    Public Shared Sub ConvertTo64bit(ByRef inparray() As Byte, ByRef outarray() As Int64)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Int64.MinValue Then
                If inparray(fila) <= Int64.MaxValue Then
                    outarray(fila) = inparray(fila)
                Else
                    outarray(fila) = Int64.MaxValue
                End If
            Else
                outarray(fila) = Int64.MinValue
            End If
        Next
    End Sub


    ''' <summary>
    ''' Each Int16 keeps its sign and value in Int64, e.g. -300 stays -300.
    ''' </summary>
    Public Shared Sub ConvertTo64bit(ByRef inparray() As Int16, ByRef outarray() As Int64)
        'from Int16 to Int64
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Int64.MinValue Then
                If inparray(fila) <= Int64.MaxValue Then
                    outarray(fila) = inparray(fila)
                Else
                    outarray(fila) = Int64.MaxValue
                End If
            Else
                outarray(fila) = Int64.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each Int32 keeps its value, e.g. -2147483648 stays -2147483648.
    ''' </summary>
    Public Shared Sub ConvertTo64bit(ByRef inparray() As Int32, ByRef outarray() As Int64)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Int64.MinValue Then
                If inparray(fila) <= Int64.MaxValue Then
                    outarray(fila) = inparray(fila)
                Else
                    outarray(fila) = Int64.MaxValue
                End If
            Else
                outarray(fila) = Int64.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' CLng on a Single rounds halves to even, so 7.5 becomes 8 and 6.5 becomes 6. NaN fails the
    ''' first test and becomes Int64.MinValue.
    ''' </summary>
    Public Shared Sub ConvertTo64bit(ByRef inparray() As Single, ByRef outarray() As Int64)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Int64.MinValue Then
                ' Int64.MaxValue compares as 9223372036854775808 once converted to Single. The
                ' strict test keeps a Single of exactly that size from reaching CLng, which would
                ' throw; the value saturates instead.
                If inparray(fila) < Int64.MaxValue Then
                    outarray(fila) = CLng(inparray(fila))
                Else
                    outarray(fila) = Int64.MaxValue
                End If
            Else
                outarray(fila) = Int64.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Double rounds halves to even through CLng, e.g. -2.5 becomes -2, and NaN becomes
    ''' Int64.MinValue.
    ''' </summary>
    Public Shared Sub ConvertTo64bit(ByRef inparray() As Double, ByRef outarray() As Int64)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Int64.MinValue Then
                ' Double cannot hold 9223372036854775807 either; it compares as
                ' 9223372036854775808, so the strict test avoids an OverflowException from CLng,
                ' as in the Single overload.
                If inparray(fila) < Int64.MaxValue Then
                    outarray(fila) = CLng(inparray(fila))
                Else
                    outarray(fila) = Int64.MaxValue
                End If
            Else
                outarray(fila) = Int64.MinValue
            End If
        Next
    End Sub


    ''' <summary>
    ''' Each UInt16 fits Int64, so 65535 stays 65535.
    ''' </summary>
    Public Shared Sub ConvertTo64bit(ByRef inparray() As UInt16, ByRef outarray() As Int64)
        'from unsigned 16bit to signed 64bit
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Int64.MinValue Then
                If inparray(fila) <= Int64.MaxValue Then
                    outarray(fila) = inparray(fila)
                Else
                    outarray(fila) = Int64.MaxValue
                End If
            Else
                outarray(fila) = Int64.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each UInt32 fits Int64, so 4294967295 stays 4294967295.
    ''' </summary>
    Public Shared Sub ConvertTo64bit(ByRef inparray() As UInt32, ByRef outarray() As Int64)
        'from unsigned 32bit to signed 64 bit
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Int64.MinValue Then
                If inparray(fila) <= Int64.MaxValue Then
                    outarray(fila) = inparray(fila)
                Else
                    outarray(fila) = Int64.MaxValue
                End If
            Else
                outarray(fila) = Int64.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Values above 9223372036854775807 saturate to it; smaller ones go through CLng unchanged.
    ''' </summary>
    Public Shared Sub ConvertTo64bit(ByRef inparray() As UInt64, ByRef outarray() As Int64)
        'from unsigned 64bit to signed 64 bit
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Int64.MinValue Then
                If inparray(fila) <= Int64.MaxValue Then
                    outarray(fila) = CLng(inparray(fila))
                Else
                    outarray(fila) = Int64.MaxValue
                End If
            Else
                outarray(fila) = Int64.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clamps to 0 through 255: -5 becomes 0, 300 becomes 255, and 100 stays 100.
    ''' </summary>
    Public Shared Sub ConvertTo8bit(ByRef inparray() As Int16, ByRef outarray() As Byte)
        'from 16 to byte
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Byte.MinValue Then
                If inparray(fila) <= Byte.MaxValue Then
                    outarray(fila) = CByte(inparray(fila))
                Else
                    outarray(fila) = Byte.MaxValue
                End If
            Else
                outarray(fila) = Byte.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same clamping from Int32, e.g. -2147483648 becomes 0 and 70000 becomes 255.
    ''' </summary>
    Public Shared Sub ConvertTo8bit(ByRef inparray() As Int32, ByRef outarray() As Byte)
        'from 32 to byte
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Byte.MinValue Then
                If inparray(fila) <= Byte.MaxValue Then
                    outarray(fila) = CByte(inparray(fila))
                Else
                    outarray(fila) = Byte.MaxValue
                End If
            Else
                outarray(fila) = Byte.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same clamping from Int64, e.g. 5000000000 becomes 255 and -1 becomes 0.
    ''' </summary>
    Public Shared Sub ConvertTo8bit(ByRef inparray() As Int64, ByRef outarray() As Byte)
        'from 64 to byte
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Byte.MinValue Then
                If inparray(fila) <= Byte.MaxValue Then
                    outarray(fila) = CByte(inparray(fila))
                Else
                    outarray(fila) = Byte.MaxValue
                End If
            Else
                outarray(fila) = Byte.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' CByte rounds halves to even, so 254.5 becomes 254 and 0.5 becomes 0. 255.2 is above 255 and
    ''' saturates to 255, -0.3 is below 0 and becomes 0, and NaN also becomes 0.
    ''' </summary>
    Public Shared Sub ConvertTo8bit(ByRef inparray() As Single, ByRef outarray() As Byte)
        'from Float to byte
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Byte.MinValue Then
                If inparray(fila) <= Byte.MaxValue Then
                    outarray(fila) = CByte(inparray(fila))
                Else
                    outarray(fila) = Byte.MaxValue
                End If
            Else
                outarray(fila) = Byte.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same rules for Double: 3.5 becomes 4, 1e10 becomes 255, and negative values or NaN become 0.
    ''' </summary>
    Public Shared Sub ConvertTo8bit(ByRef inparray() As Double, ByRef outarray() As Byte)
        'from double to byte
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Byte.MinValue Then
                If inparray(fila) <= Byte.MaxValue Then
                    outarray(fila) = CByte(inparray(fila))
                Else
                    outarray(fila) = Byte.MaxValue
                End If
            Else
                outarray(fila) = Byte.MinValue
            End If
        Next
    End Sub


    ''' <summary>
    ''' Unsigned input can only exceed the top, e.g. 1000 becomes 255 while 42 stays 42.
    ''' </summary>
    Public Shared Sub ConvertTo8bit(ByRef inparray() As UInt16, ByRef outarray() As Byte)
        'from unsigned int16 to byte
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Byte.MinValue Then
                If inparray(fila) <= Byte.MaxValue Then
                    outarray(fila) = CByte(inparray(fila))
                Else
                    outarray(fila) = Byte.MaxValue
                End If
            Else
                outarray(fila) = Byte.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Values above 255 saturate, e.g. 4294967295 becomes 255.
    ''' </summary>
    Public Shared Sub ConvertTo8bit(ByRef inparray() As UInt32, ByRef outarray() As Byte)
        'from unsigned int32 to byte
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Byte.MinValue Then
                If inparray(fila) <= Byte.MaxValue Then
                    outarray(fila) = CByte(inparray(fila))
                Else
                    outarray(fila) = Byte.MaxValue
                End If
            Else
                outarray(fila) = Byte.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Values above 255 saturate, e.g. 18446744073709551615 becomes 255.
    ''' </summary>
    Public Shared Sub ConvertTo8bit(ByRef inparray() As UInt64, ByRef outarray() As Byte)
        'from unsigned int64 to byte
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Byte.MinValue Then
                If inparray(fila) <= Byte.MaxValue Then
                    outarray(fila) = CByte(inparray(fila))
                Else
                    outarray(fila) = Byte.MaxValue
                End If
            Else
                outarray(fila) = Byte.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each byte becomes the Single with the same value, e.g. 255 becomes 255.0.
    ''' </summary>
    Public Shared Sub ConvertToFloat(ByRef inparray() As Byte, ByRef outarray() As Single)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Single.MinValue Then
                If inparray(fila) <= Single.MaxValue Then
                    outarray(fila) = inparray(fila)
                Else
                    outarray(fila) = Single.MaxValue
                End If
            Else
                outarray(fila) = Single.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each Int16 fits a Single's 24-bit significand, so -32768 becomes -32768.0 with no loss.
    ''' </summary>
    Public Shared Sub ConvertToFloat(ByRef inparray() As Int16, ByRef outarray() As Single)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Single.MinValue Then
                If inparray(fila) <= Single.MaxValue Then
                    outarray(fila) = inparray(fila)
                Else
                    outarray(fila) = Single.MaxValue
                End If
            Else
                outarray(fila) = Single.MinValue
            End If
        Next
    End Sub


    ''' <summary>
    ''' Assignment widens implicitly, but a Single carries 24 significant bits, so 16777217 is
    ''' stored as 16777216 and larger integers lose their low digits.
    ''' </summary>
    Public Shared Sub ConvertToFloat(ByRef inparray() As Int32, ByRef outarray() As Single)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Single.MinValue Then
                If inparray(fila) <= Single.MaxValue Then
                    outarray(fila) = inparray(fila)
                Else
                    outarray(fila) = Single.MaxValue
                End If
            Else
                outarray(fila) = Single.MinValue
            End If
        Next
    End Sub


    ''' <summary>
    ''' Same precision loss as from Int32, e.g. 9007199254740993 becomes the nearest Single,
    ''' 9007199254740992.
    ''' </summary>
    Public Shared Sub ConvertToFloat(ByRef inparray() As Int64, ByRef outarray() As Single)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Single.MinValue Then
                If inparray(fila) <= Single.MaxValue Then
                    outarray(fila) = inparray(fila)
                Else
                    outarray(fila) = Single.MaxValue
                End If
            Else
                outarray(fila) = Single.MinValue
            End If
        Next
    End Sub


    ''' <summary>
    ''' Values beyond Single.MaxValue in magnitude saturate to Single.MaxValue, or to
    ''' Single.MinValue (the most negative finite Single), instead of becoming infinity. In range,
    ''' CSng rounds to the nearest Single, so 0.1 keeps only about seven digits. NaN becomes
    ''' Single.MinValue.
    ''' </summary>
    Public Shared Sub ConvertToFloat(ByRef inparray() As Double, ByRef outarray() As Single)
        'from 64bit into single
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Single.MinValue Then
                If inparray(fila) <= Single.MaxValue Then
                    outarray(fila) = CSng(inparray(fila))
                Else
                    outarray(fila) = Single.MaxValue
                End If
            Else
                outarray(fila) = Single.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each UInt16 fits a Single's significand, so 65535 becomes 65535.0 with no loss.
    ''' </summary>
    Public Shared Sub ConvertToFloat(ByRef inparray() As UInt16, ByRef outarray() As Single)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Single.MinValue Then
                If inparray(fila) <= Single.MaxValue Then
                    outarray(fila) = inparray(fila)
                Else
                    outarray(fila) = Single.MaxValue
                End If
            Else
                outarray(fila) = Single.MinValue
            End If
        Next
    End Sub


    ''' <summary>
    ''' Values above 16777216 may round, e.g. 4294967295 becomes 4294967296.0.
    ''' </summary>
    Public Shared Sub ConvertToFloat(ByRef inparray() As UInt32, ByRef outarray() As Single)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Single.MinValue Then
                If inparray(fila) <= Single.MaxValue Then
                    outarray(fila) = inparray(fila)
                Else
                    outarray(fila) = Single.MaxValue
                End If
            Else
                outarray(fila) = Single.MinValue
            End If
        Next
    End Sub


    ''' <summary>
    ''' Large values round to the nearest Single, e.g. 18446744073709551615 becomes about
    ''' 1.8446744E19.
    ''' </summary>
    Public Shared Sub ConvertToFloat(ByRef inparray() As UInt64, ByRef outarray() As Single)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Single.MinValue Then
                If inparray(fila) <= Single.MaxValue Then
                    outarray(fila) = inparray(fila)
                Else
                    outarray(fila) = Single.MaxValue
                End If
            Else
                outarray(fila) = Single.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each byte becomes the Double with the same value.
    ''' </summary>
    Public Shared Sub ConvertToDouble(ByRef inparray() As Byte, ByRef outarray() As Double)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Double.MinValue Then
                If inparray(fila) <= Double.MaxValue Then
                    outarray(fila) = inparray(fila)
                Else
                    outarray(fila) = Double.MaxValue
                End If
            Else
                outarray(fila) = Double.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each Int16 becomes the Double with the same value, e.g. -32768 becomes -32768.0.
    ''' </summary>
    Public Shared Sub ConvertToDouble(ByRef inparray() As Int16, ByRef outarray() As Double)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Double.MinValue Then
                If inparray(fila) <= Double.MaxValue Then
                    outarray(fila) = inparray(fila)
                Else
                    outarray(fila) = Double.MaxValue
                End If
            Else
                outarray(fila) = Double.MinValue
            End If
        Next
    End Sub


    ''' <summary>
    ''' Each Int32 fits a Double's 53-bit significand, so the value is kept, e.g. 2147483647 becomes
    ''' 2147483647.0.
    ''' </summary>
    Public Shared Sub ConvertToDouble(ByRef inparray() As Int32, ByRef outarray() As Double)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Double.MinValue Then
                If inparray(fila) <= Double.MaxValue Then
                    outarray(fila) = inparray(fila)
                Else
                    outarray(fila) = Double.MaxValue
                End If
            Else
                outarray(fila) = Double.MinValue
            End If
        Next
    End Sub


    ''' <summary>
    ''' Int64 values beyond 2^53 may round, e.g. 9007199254740993 becomes 9007199254740992.0.
    ''' </summary>
    Public Shared Sub ConvertToDouble(ByRef inparray() As Int64, ByRef outarray() As Double)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Double.MinValue Then
                If inparray(fila) <= Double.MaxValue Then
                    outarray(fila) = inparray(fila)
                Else
                    outarray(fila) = Double.MaxValue
                End If
            Else
                outarray(fila) = Double.MinValue
            End If
        Next
    End Sub


    ''' <summary>
    ''' Each finite Single widens to the same Double value. NaN fails the first test and becomes
    ''' Double.MinValue; positive infinity becomes Double.MaxValue, and negative infinity becomes
    ''' Double.MinValue.
    ''' </summary>
    Public Shared Sub ConvertToDouble(ByRef inparray() As Single, ByRef outarray() As Double)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Double.MinValue Then
                If inparray(fila) <= Double.MaxValue Then
                    outarray(fila) = inparray(fila)
                Else
                    outarray(fila) = Double.MaxValue
                End If
            Else
                outarray(fila) = Double.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each UInt16 becomes the Double with the same value.
    ''' </summary>
    Public Shared Sub ConvertToDouble(ByRef inparray() As UInt16, ByRef outarray() As Double)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Double.MinValue Then
                If inparray(fila) <= Double.MaxValue Then
                    outarray(fila) = inparray(fila)
                Else
                    outarray(fila) = Double.MaxValue
                End If
            Else
                outarray(fila) = Double.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each UInt32 fits a Double, so 4294967295 becomes 4294967295.0.
    ''' </summary>
    Public Shared Sub ConvertToDouble(ByRef inparray() As UInt32, ByRef outarray() As Double)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Double.MinValue Then
                If inparray(fila) <= Double.MaxValue Then
                    outarray(fila) = inparray(fila)
                Else
                    outarray(fila) = Double.MaxValue
                End If
            Else
                outarray(fila) = Double.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Values beyond 2^53 may round, e.g. 18446744073709551615 becomes 18446744073709551616.0.
    ''' </summary>
    Public Shared Sub ConvertToDouble(ByRef inparray() As UInt64, ByRef outarray() As Double)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= Double.MinValue Then
                If inparray(fila) <= Double.MaxValue Then
                    outarray(fila) = inparray(fila)
                Else
                    outarray(fila) = Double.MaxValue
                End If
            Else
                outarray(fila) = Double.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each byte fits UInt16, so 255 stays 255.
    ''' </summary>
    Public Shared Sub ConvertToUShort(ByRef inparray() As Byte, ByRef outarray() As UInt16)
        'from byte to unsigned 16
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= UInt16.MinValue Then
                If inparray(fila) <= UInt16.MaxValue Then
                    outarray(fila) = inparray(fila)
                Else
                    outarray(fila) = UInt16.MaxValue
                End If
            Else
                outarray(fila) = UInt16.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Negative values clamp to 0, e.g. -1 becomes 0, while 32767 stays 32767 through CUShort.
    ''' </summary>
    Public Shared Sub ConvertToUShort(ByRef inparray() As Int16, ByRef outarray() As UInt16)
        'from int16 to unsigned 16
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= UInt16.MinValue Then
                If inparray(fila) <= UInt16.MaxValue Then
                    outarray(fila) = CUShort(inparray(fila))
                Else
                    outarray(fila) = UInt16.MaxValue
                End If
            Else
                outarray(fila) = UInt16.MinValue
            End If
        Next
    End Sub


    ''' <summary>
    ''' Clamps to 0 through 65535: 70000 becomes 65535 and -1 becomes 0.
    ''' </summary>
    Public Shared Sub ConvertToUShort(ByRef inparray() As Int32, ByRef outarray() As UInt16)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= UInt16.MinValue Then
                If inparray(fila) <= UInt16.MaxValue Then
                    outarray(fila) = CUShort(inparray(fila))
                Else
                    outarray(fila) = UInt16.MaxValue
                End If
            Else
                outarray(fila) = UInt16.MinValue
            End If
        Next
    End Sub


    ''' <summary>
    ''' Same clamping from Int64, e.g. 5000000000 becomes 65535.
    ''' </summary>
    Public Shared Sub ConvertToUShort(ByRef inparray() As Int64, ByRef outarray() As UInt16)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= UInt16.MinValue Then
                If inparray(fila) <= UInt16.MaxValue Then
                    outarray(fila) = CUShort(inparray(fila))
                Else
                    outarray(fila) = UInt16.MaxValue
                End If
            Else
                outarray(fila) = UInt16.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' CUShort rounds halves to even, so 10.5 becomes 10. 65535.4 is above 65535 and saturates,
    ''' while -0.4 is below 0 and becomes 0, as does NaN.
    ''' </summary>
    Public Shared Sub ConvertToUShort(ByRef inparray() As Single, ByRef outarray() As UInt16)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= UInt16.MinValue Then
                If inparray(fila) <= UInt16.MaxValue Then
                    outarray(fila) = CUShort(inparray(fila))
                Else
                    outarray(fila) = UInt16.MaxValue
                End If
            Else
                outarray(fila) = UInt16.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same rules for Double: 65534.5 becomes 65534, and 1e6 becomes 65535.
    ''' </summary>
    Public Shared Sub ConvertToUShort(ByRef inparray() As Double, ByRef outarray() As UInt16)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= UInt16.MinValue Then
                If inparray(fila) <= UInt16.MaxValue Then
                    outarray(fila) = CUShort(inparray(fila))
                Else
                    outarray(fila) = UInt16.MaxValue
                End If
            Else
                outarray(fila) = UInt16.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Values above 65535 saturate, e.g. 100000 becomes 65535.
    ''' </summary>
    Public Shared Sub ConvertToUShort(ByRef inparray() As UInt32, ByRef outarray() As UInt16)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= UInt16.MinValue Then
                If inparray(fila) <= UInt16.MaxValue Then
                    outarray(fila) = CUShort(inparray(fila))
                Else
                    outarray(fila) = UInt16.MaxValue
                End If
            Else
                outarray(fila) = UInt16.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Values above 65535 saturate, e.g. 18446744073709551615 becomes 65535.
    ''' </summary>
    Public Shared Sub ConvertToUShort(ByRef inparray() As UInt64, ByRef outarray() As UInt16)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= UInt16.MinValue Then
                If inparray(fila) <= UInt16.MaxValue Then
                    outarray(fila) = CUShort(inparray(fila))
                Else
                    outarray(fila) = UInt16.MaxValue
                End If
            Else
                outarray(fila) = UInt16.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each byte fits UInt32, so 200 stays 200.
    ''' </summary>
    Public Shared Sub ConvertToUInteger(ByRef inparray() As Byte, ByRef outarray() As UInt32)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= UInt32.MinValue Then
                If inparray(fila) <= UInt32.MaxValue Then
                    outarray(fila) = inparray(fila)
                Else
                    outarray(fila) = UInt32.MaxValue
                End If
            Else
                outarray(fila) = UInt32.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Negative values clamp to 0, e.g. -32768 becomes 0; non-negative values keep their value.
    ''' </summary>
    Public Shared Sub ConvertToUInteger(ByRef inparray() As Int16, ByRef outarray() As UInt32)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= UInt32.MinValue Then
                If inparray(fila) <= UInt32.MaxValue Then
                    outarray(fila) = CUInt(inparray(fila))
                Else
                    outarray(fila) = UInt32.MaxValue
                End If
            Else
                outarray(fila) = UInt32.MinValue
            End If
        Next
    End Sub


    ''' <summary>
    ''' Negative values clamp to 0, e.g. -7 becomes 0, and 2147483647 stays 2147483647.
    ''' </summary>
    Public Shared Sub ConvertToUInteger(ByRef inparray() As Int32, ByRef outarray() As UInt32)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= UInt32.MinValue Then
                If inparray(fila) <= UInt32.MaxValue Then
                    outarray(fila) = CUInt(inparray(fila))
                Else
                    outarray(fila) = UInt32.MaxValue
                End If
            Else
                outarray(fila) = UInt32.MinValue
            End If
        Next
    End Sub


    ''' <summary>
    ''' Clamps to 0 through 4294967295, e.g. 5000000000 becomes 4294967295.
    ''' </summary>
    Public Shared Sub ConvertToUInteger(ByRef inparray() As Int64, ByRef outarray() As UInt32)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= UInt32.MinValue Then
                If inparray(fila) <= UInt32.MaxValue Then
                    outarray(fila) = CUInt(inparray(fila))
                Else
                    outarray(fila) = UInt32.MaxValue
                End If
            Else
                outarray(fila) = UInt32.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' CUInt rounds halves to even, so 4.5 becomes 4. Negative values and NaN become 0.
    ''' </summary>
    Public Shared Sub ConvertToUInteger(ByRef inparray() As Single, ByRef outarray() As UInt32)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= UInt32.MinValue Then
                ' UInt32.MaxValue compares as 4294967296 once converted to Single. The strict test
                ' keeps exactly that value from reaching CUInt, which would throw; it saturates
                ' instead.
                If inparray(fila) < UInt32.MaxValue Then
                    outarray(fila) = CUInt(inparray(fila))
                Else
                    outarray(fila) = UInt32.MaxValue
                End If
            Else
                outarray(fila) = UInt32.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Double holds 4294967295 exactly, so &lt;= suffices: 4294967295.2 saturates, while
    ''' 4294967294.5 rounds to the even 4294967294.
    ''' </summary>
    Public Shared Sub ConvertToUInteger(ByRef inparray() As Double, ByRef outarray() As UInt32)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= UInt32.MinValue Then
                If inparray(fila) <= UInt32.MaxValue Then
                    outarray(fila) = CUInt(inparray(fila))
                Else
                    outarray(fila) = UInt32.MaxValue
                End If
            Else
                outarray(fila) = UInt32.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each UInt16 fits UInt32, so 65535 stays 65535.
    ''' </summary>
    Public Shared Sub ConvertToUInteger(ByRef inparray() As UInt16, ByRef outarray() As UInt32)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= UInt32.MinValue Then
                If inparray(fila) <= UInt32.MaxValue Then
                    outarray(fila) = inparray(fila)
                Else
                    outarray(fila) = UInt32.MaxValue
                End If
            Else
                outarray(fila) = UInt32.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Values above 4294967295 saturate to it, e.g. 10000000000 becomes 4294967295.
    ''' </summary>
    Public Shared Sub ConvertToUInteger(ByRef inparray() As UInt64, ByRef outarray() As UInt32)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= UInt32.MinValue Then
                If inparray(fila) <= UInt32.MaxValue Then
                    outarray(fila) = CUInt(inparray(fila))
                Else
                    outarray(fila) = UInt32.MaxValue
                End If
            Else
                outarray(fila) = UInt32.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each byte fits UInt64 and is copied through CULng with its value.
    ''' </summary>
    Public Shared Sub ConvertToULong(ByRef inparray() As Byte, ByRef outarray() As UInt64)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= UInt64.MinValue Then
                If inparray(fila) <= UInt64.MaxValue Then
                    outarray(fila) = CULng(inparray(fila))
                Else
                    outarray(fila) = UInt64.MaxValue
                End If
            Else
                outarray(fila) = UInt64.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Negative values clamp to 0, e.g. -5 becomes 0.
    ''' </summary>
    Public Shared Sub ConvertToULong(ByRef inparray() As Int16, ByRef outarray() As UInt64)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= UInt64.MinValue Then
                If inparray(fila) <= UInt64.MaxValue Then
                    outarray(fila) = CULng(inparray(fila))
                Else
                    outarray(fila) = UInt64.MaxValue
                End If
            Else
                outarray(fila) = UInt64.MinValue
            End If
        Next
    End Sub


    ''' <summary>
    ''' Negative values clamp to 0, and 2147483647 stays 2147483647.
    ''' </summary>
    Public Shared Sub ConvertToULong(ByRef inparray() As Int32, ByRef outarray() As UInt64)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= UInt64.MinValue Then
                If inparray(fila) <= UInt64.MaxValue Then
                    outarray(fila) = CULng(inparray(fila))
                Else
                    outarray(fila) = UInt64.MaxValue
                End If
            Else
                outarray(fila) = UInt64.MinValue
            End If
        Next
    End Sub


    ''' <summary>
    ''' Negative values clamp to 0, e.g. -9223372036854775808 becomes 0; the rest keep their value.
    ''' </summary>
    Public Shared Sub ConvertToULong(ByRef inparray() As Int64, ByRef outarray() As UInt64)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= UInt64.MinValue Then
                If inparray(fila) <= UInt64.MaxValue Then
                    outarray(fila) = CULng(inparray(fila))
                Else
                    outarray(fila) = UInt64.MaxValue
                End If
            Else
                outarray(fila) = UInt64.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' CULng rounds halves to even, so 2.5 becomes 2. Negative values and NaN become 0.
    ''' </summary>
    Public Shared Sub ConvertToULong(ByRef inparray() As Single, ByRef outarray() As UInt64)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= UInt64.MinValue Then
                ' UInt64.MaxValue compares as 18446744073709551616 once converted to Single. The
                ' strict test keeps exactly that value from reaching CULng, which would throw; it
                ' saturates instead.
                If inparray(fila) < UInt64.MaxValue Then
                    outarray(fila) = CULng(inparray(fila))
                Else
                    outarray(fila) = UInt64.MaxValue
                End If
            Else
                outarray(fila) = UInt64.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same as for Single: UInt64.MaxValue compares as 18446744073709551616 in Double, so the test
    ''' is strict. 0.5 rounds to 0, and negative values or NaN become 0.
    ''' </summary>
    Public Shared Sub ConvertToULong(ByRef inparray() As Double, ByRef outarray() As UInt64)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= UInt64.MinValue Then
                If inparray(fila) < UInt64.MaxValue Then
                    outarray(fila) = CULng(inparray(fila))
                Else
                    outarray(fila) = UInt64.MaxValue
                End If
            Else
                outarray(fila) = UInt64.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each UInt16 widens to UInt64 with its value, e.g. 65535 stays 65535.
    ''' </summary>
    Public Shared Sub ConvertToULong(ByRef inparray() As UInt16, ByRef outarray() As UInt64)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= UInt64.MinValue Then
                If inparray(fila) <= UInt64.MaxValue Then
                    outarray(fila) = inparray(fila)
                Else
                    outarray(fila) = UInt64.MaxValue
                End If
            Else
                outarray(fila) = UInt64.MinValue
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each UInt32 widens to UInt64 with its value, e.g. 4294967295 stays 4294967295.
    ''' </summary>
    Public Shared Sub ConvertToULong(ByRef inparray() As UInt32, ByRef outarray() As UInt64)
        Dim fila As Integer
        ReDim outarray(inparray.GetUpperBound(0))
        For fila = 0 To inparray.GetUpperBound(0)
            If inparray(fila) >= UInt64.MinValue Then
                If inparray(fila) <= UInt64.MaxValue Then
                    outarray(fila) = inparray(fila)
                Else
                    outarray(fila) = UInt64.MaxValue
                End If
            Else
                outarray(fila) = UInt64.MinValue
            End If
        Next
    End Sub

End Class
