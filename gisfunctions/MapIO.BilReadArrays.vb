' Reads BIL raster images into Visual Basic arrays of a chosen element type, and includes helpers
' that classify GIS files by extension or header and read a two-field list file. Each ReadAny*
' entry point reads the header, branches on nbits (1, 8, 16, 32, or 33 for float), and reads into
' a temporary array of the matching type. It then widens the values, or clamps them to the target
' type's range, as it copies them into the caller's ByRef array. The typed ReadBilImageTo2DArray
' overloads resize that array from the header, read the raw data, and swap byte order when the
' header's byteorder is "M" or "m". Plain 2-D results are indexed (column, row); the RC overloads
' return (row, column) instead. The Function declarations have no return type and return nothing
' useful, so every result comes back through the ByRef array.
Option Strict Off
Imports System
Imports System.Math
Imports System.Drawing
Imports System.IO
Imports Microsoft.VisualBasic
Imports System.Data
Imports gisTypes
Partial Public Class MapIO
    '------------------------ READANYBILIMAGE-----------------------------------------------
    Public Shared Function ReadAnyBilImageTo1D_IntegerArray(ByVal afilename As String, _
                    ByRef aDataArray() As Integer)
        ' Converts any supported BIL image to a flat Integer array of nrows * ncols cells, in the
        ' order the typed 1-D readers fill it. Every source type fits in an Integer, so only the
        ' float branch needs real clamping.
        Dim celly As Integer
        Dim TempBillFileHeader As BilHeader
        TempBillFileHeader = ReadBilOrFloat_Headerfile(afilename)
        ' The array is sized before the type check, so a header with no rows or columns gives an
        ' empty array, since ReDim to an upper bound of -1 makes a zero-length array.
        ReDim aDataArray((TempBillFileHeader.nrows * TempBillFileHeader.ncols) - 1)
        ' An nbits value with no branch here (4 or 64, say) reads no data, and the caller gets an
        ' array of zeros.
        If TempBillFileHeader.nbits = 8 Then
            Dim arr(TempBillFileHeader.nrows * TempBillFileHeader.ncols - 1) As Byte
            ReadBilImageTo1Darray(afilename, arr)
            For celly = 0 To (TempBillFileHeader.nrows * TempBillFileHeader.ncols) - 1
                aDataArray(celly) = arr(celly)
            Next
        ElseIf TempBillFileHeader.nbits = 1 Then
            Dim arr(TempBillFileHeader.nrows * TempBillFileHeader.ncols - 1) As Byte
            ReadBilImageTo1Darray(afilename, arr, True)
            For celly = 0 To (TempBillFileHeader.nrows * TempBillFileHeader.ncols) - 1
                ' The 1-bit reader gives 1 for a set cell, so set cells become -1 here while unset
                ' cells stay 0.
                aDataArray(celly) = arr(celly) * -1
            Next
        ElseIf TempBillFileHeader.nbits = 16 Then
            Dim arr(TempBillFileHeader.nrows * TempBillFileHeader.ncols - 1) As Short
            ReadBilImageTo1Darray(afilename, arr)
            For celly = 0 To (TempBillFileHeader.nrows * TempBillFileHeader.ncols) - 1
                aDataArray(celly) = arr(celly)
            Next
        ElseIf TempBillFileHeader.nbits = 32 Then
            Dim arr(TempBillFileHeader.nrows * TempBillFileHeader.ncols - 1) As Int32
            ' An Int32 source always falls in the Int32 range, so every value reaches the plain
            ' copy.
            ReadBilImageTo1Darray(afilename, arr)
            For celly = 0 To (TempBillFileHeader.nrows * TempBillFileHeader.ncols) - 1
                If arr(celly) > Int32.MaxValue Then
                    aDataArray(celly) = Int32.MaxValue
                ElseIf arr(celly) < Int32.MinValue Then
                    aDataArray(celly) = Int32.MinValue
                Else
                    aDataArray(celly) = arr(celly)
                End If
            Next
        ElseIf TempBillFileHeader.nbits = 33 Then ' 33 = float
            Dim arr(TempBillFileHeader.nrows * TempBillFileHeader.ncols - 1) As Single
            ReadFloatImageTo1D_FloatArray(afilename, arr)
            For celly = 0 To (TempBillFileHeader.nrows * TempBillFileHeader.ncols) - 1
                ' Int32.MaxValue turns into 2147483648 when it is compared as a Single, and a
                ' Single that large would overflow the conversion below, so the test uses >=
                ' rather than >.
                If arr(celly) >= Int32.MaxValue Then
                    aDataArray(celly) = Int32.MaxValue
                ElseIf arr(celly) <= Int32.MinValue Then
                    aDataArray(celly) = Int32.MinValue
                Else
                    ' The implicit Single-to-Integer conversion rounds to the nearest integer,
                    ' with halves going to the even one: 2.5 becomes 2, 3.5 becomes 4, and -1.7
                    ' becomes -2.
                    aDataArray(celly) = arr(celly)
                End If
            Next
        End If
    End Function
    ''' <summary>
    ''' The same flow as the Integer version, but every value is clamped into the Byte range 0..255.
    ''' For example, 16-bit values -12, 100 and 300 become 0, 100 and 255.
    ''' </summary>
    Public Shared Function ReadAnyBilImageTo1D_ByteArray(ByVal afilename As String, _
                    ByRef aDataArray() As Byte)
        Dim celly As Integer
        Dim TempBillFileHeader As BilHeader
        TempBillFileHeader = ReadBilOrFloat_Headerfile(afilename)
        ReDim aDataArray((TempBillFileHeader.nrows * TempBillFileHeader.ncols) - 1)
        If TempBillFileHeader.nbits = 8 Then
            Dim arr(TempBillFileHeader.nrows * TempBillFileHeader.ncols - 1) As Byte
            ReadBilImageTo1Darray(afilename, arr)
            For celly = 0 To (TempBillFileHeader.nrows * TempBillFileHeader.ncols) - 1
                aDataArray(celly) = arr(celly)
            Next
        ElseIf TempBillFileHeader.nbits = 1 Then
            Dim arr(TempBillFileHeader.nrows * TempBillFileHeader.ncols - 1) As Byte
            ReadBilImageTo1Darray(afilename, arr, True)
            For celly = 0 To (TempBillFileHeader.nrows * TempBillFileHeader.ncols) - 1
                ' A Byte can't hold -1, so set cells stay 1, as in the 2-D Byte read.
                aDataArray(celly) = arr(celly)
            Next
        ElseIf TempBillFileHeader.nbits = 16 Then
            Dim arr(TempBillFileHeader.nrows * TempBillFileHeader.ncols - 1) As Short
            ReadBilImageTo1Darray(afilename, arr)
            For celly = 0 To (TempBillFileHeader.nrows * TempBillFileHeader.ncols) - 1
                ' Without these checks, assigning a Short outside 0..255 to a Byte would raise an
                ' overflow exception under the implicit conversion.
                If arr(celly) > 255 Then
                    aDataArray(celly) = 255
                ElseIf arr(celly) < 0 Then
                    aDataArray(celly) = 0
                Else
                    aDataArray(celly) = arr(celly)
                End If
            Next
        ElseIf TempBillFileHeader.nbits = 32 Then
            Dim arr(TempBillFileHeader.nrows * TempBillFileHeader.ncols - 1) As Int32
            ReadBilImageTo1Darray(afilename, arr)
            For celly = 0 To (TempBillFileHeader.nrows * TempBillFileHeader.ncols) - 1
                If arr(celly) > 255 Then
                    aDataArray(celly) = 255
                ElseIf arr(celly) < 0 Then
                    aDataArray(celly) = 0
                Else
                    aDataArray(celly) = arr(celly)
                End If
            Next
        ElseIf TempBillFileHeader.nbits = 33 Then ' 33 = float
            Dim arr(TempBillFileHeader.nrows * TempBillFileHeader.ncols - 1) As Single
            ReadFloatImageTo1D_FloatArray(afilename, arr)
            For celly = 0 To (TempBillFileHeader.nrows * TempBillFileHeader.ncols) - 1
                ' Values between 0 and 255 are rounded by the conversion, so 254.6 becomes 255 and
                ' 0.4 becomes 0. Anything at or below 0, negatives included, becomes 0.
                If arr(celly) >= 255 Then
                    aDataArray(celly) = 255
                ElseIf arr(celly) <= 0 Then
                    aDataArray(celly) = 0
                Else
                    aDataArray(celly) = arr(celly)
                End If
            Next
        End If
    End Function
    ''' <summary>
    ''' Converts any supported BIL image to a Byte array indexed (column, row), with bounds (ncols -
    ''' 1, nrows - 1). Wider source types are clamped to 0..255.
    ''' </summary>
    Public Shared Sub ReadAnyBilImageTo2D_ByteArray(ByVal afilename As String, ByRef aDataArray(,) As Byte)
        Dim cellx, celly As Integer
        Dim TempBillFileHeader As BilHeader
        TempBillFileHeader = ReadBilOrFloat_Headerfile(afilename)
        ' This ReDim matters only for the clamping branches. The 8-bit and 1-bit calls below
        ' resize the array again from ReadBil_HeaderFile.
        ReDim aDataArray(TempBillFileHeader.ncols - 1, TempBillFileHeader.nrows - 1)
        If TempBillFileHeader.nbits = 8 Then
            ' 8-bit data already has the target type, so it is read straight into the caller's
            ' array with no copy loop.
            ReadBilImageTo2DArray(afilename, aDataArray)
            Exit Sub
        ElseIf TempBillFileHeader.nbits = 1 Then
            ' Passing the third argument selects the 1-bit overload, which gives the header to the
            ' data reader.
            ReadBilImageTo2DArray(afilename, aDataArray, True)
            Exit Sub
        ElseIf TempBillFileHeader.nbits = 16 Then
            Dim arr(TempBillFileHeader.ncols - 1, TempBillFileHeader.nrows - 1) As Short
            ReadBilImageTo2DArray(afilename, arr)
            For cellx = 0 To TempBillFileHeader.ncols - 1
                For celly = 0 To TempBillFileHeader.nrows - 1
                    If arr(cellx, celly) > 255 Then
                        aDataArray(cellx, celly) = 255
                    ElseIf arr(cellx, celly) < 0 Then
                        aDataArray(cellx, celly) = 0
                    Else
                        aDataArray(cellx, celly) = arr(cellx, celly)
                    End If
                Next
            Next
            Exit Sub
        ElseIf TempBillFileHeader.nbits = 32 Then
            Dim arr(TempBillFileHeader.ncols - 1, TempBillFileHeader.nrows - 1) As Int32
            ReadBilImageTo2DArray(afilename, arr)
            For cellx = 0 To TempBillFileHeader.ncols - 1
                For celly = 0 To TempBillFileHeader.nrows - 1
                    If arr(cellx, celly) > 255 Then
                        aDataArray(cellx, celly) = 255
                    ElseIf arr(cellx, celly) < 0 Then
                        aDataArray(cellx, celly) = 0
                    Else
                        aDataArray(cellx, celly) = arr(cellx, celly)
                    End If
                Next
            Next
            Exit Sub
        ElseIf TempBillFileHeader.nbits = 33 Then ' 33 = float
            Dim arr(TempBillFileHeader.ncols - 1, TempBillFileHeader.nrows - 1) As Single
            ' The float branch uses the Single overload of ReadBilImageTo2DArray, which reads the
            ' BIL header, not the FLT header that ReadFloatImageTo2D_FloatArray tries first.
            ReadBilImageTo2DArray(afilename, arr)
            For cellx = 0 To TempBillFileHeader.ncols - 1
                For celly = 0 To TempBillFileHeader.nrows - 1
                    ' Single values strictly between -0.5 and 0 are not below 0, and they round to
                    ' 0 in the else branch. A value such as 255.2 is clamped before conversion.
                    If arr(cellx, celly) > 255 Then
                        aDataArray(cellx, celly) = 255
                    ElseIf arr(cellx, celly) < 0 Then
                        aDataArray(cellx, celly) = 0
                    Else
                        aDataArray(cellx, celly) = arr(cellx, celly)
                    End If
                Next
            Next
        End If
    End Sub
    ''' <summary>
    ''' Converts any supported BIL image to a Short array indexed (column, row). Byte data is
    ''' widened, and 32-bit and float data are clamped to -32768..32767.
    ''' </summary>
    Public Shared Sub ReadAnyBilImageTo2D_ShortArray(ByVal afilename As String, ByRef aDataArray(,) As Short)
        Dim cellx, celly As Integer

        Dim TempBillFileHeader As BilHeader
        TempBillFileHeader = ReadBilOrFloat_Headerfile(afilename)
        ReDim aDataArray(TempBillFileHeader.ncols - 1, TempBillFileHeader.nrows - 1)
        If TempBillFileHeader.nbits = 8 Then
            Dim arr(TempBillFileHeader.ncols - 1, TempBillFileHeader.nrows - 1) As Byte
            ReadBilImageTo2DArray(afilename, arr)
            For cellx = 0 To TempBillFileHeader.ncols - 1
                For celly = 0 To TempBillFileHeader.nrows - 1
                    aDataArray(cellx, celly) = arr(cellx, celly)
                Next
            Next
            Exit Sub
        ElseIf TempBillFileHeader.nbits = 1 Then
            Dim arr(TempBillFileHeader.ncols - 1, TempBillFileHeader.nrows - 1) As Byte
            ReadBilImageTo2DArray(afilename, arr, True)
            For cellx = 0 To TempBillFileHeader.ncols - 1
                For celly = 0 To TempBillFileHeader.nrows - 1
                    ' 1-bit cells copy across unchanged, so set cells stay 1 here, unlike the -1
                    ' in the 1-D Integer read.
                    aDataArray(cellx, celly) = arr(cellx, celly)
                Next
            Next
            Exit Sub
        ElseIf TempBillFileHeader.nbits = 16 Then
            ' 16-bit data is read straight into the caller's array, with the Short overload doing
            ' any byte swap.
            ReadBilImageTo2DArray(afilename, aDataArray)
            Exit Sub
        ElseIf TempBillFileHeader.nbits = 32 Then
            Dim arr(TempBillFileHeader.ncols - 1, TempBillFileHeader.nrows - 1) As Int32
            ReadBilImageTo2DArray(afilename, arr)
            For cellx = 0 To TempBillFileHeader.ncols - 1
                For celly = 0 To TempBillFileHeader.nrows - 1
                    ' For example, 40000 becomes 32767, -50000 becomes -32768, and 1234 passes
                    ' through unchanged.
                    If arr(cellx, celly) > 32767 Then
                        aDataArray(cellx, celly) = 32767
                    ElseIf arr(cellx, celly) < -32768 Then
                        aDataArray(cellx, celly) = -32768
                    Else
                        aDataArray(cellx, celly) = arr(cellx, celly)
                    End If
                Next
            Next
        ElseIf TempBillFileHeader.nbits = 33 Then ' 33 = float
            Dim arr(TempBillFileHeader.ncols - 1, TempBillFileHeader.nrows - 1) As Single
            ReadBilImageTo2DArray(afilename, arr)
            For cellx = 0 To TempBillFileHeader.ncols - 1
                For celly = 0 To TempBillFileHeader.nrows - 1
                    If arr(cellx, celly) > 32767 Then
                        aDataArray(cellx, celly) = 32767
                    ElseIf arr(cellx, celly) < -32768 Then
                        aDataArray(cellx, celly) = -32768
                    Else
                        aDataArray(cellx, celly) = arr(cellx, celly)
                    End If
                Next
            Next
        End If
    End Sub
    ''' <summary>
    ''' Converts any supported BIL image to a Single array indexed (column, row). Every integer
    ''' branch only widens, so no clamping is needed.
    ''' </summary>
    Public Shared Sub ReadAnyBilImageTo2D_FloatArray(ByVal afilename As String, ByRef aDataArray(,) As Single)
        Dim cellx, celly As Integer
        Dim TempBillFileHeader As BilHeader
        TempBillFileHeader = ReadBilOrFloat_Headerfile(afilename)
        ReDim aDataArray(TempBillFileHeader.ncols - 1, TempBillFileHeader.nrows - 1)
        If TempBillFileHeader.nbits = 8 Then
            Dim arr(TempBillFileHeader.ncols - 1, TempBillFileHeader.nrows - 1) As Byte
            ReadBilImageTo2DArray(afilename, arr)
            For cellx = 0 To TempBillFileHeader.ncols - 1
                For celly = 0 To TempBillFileHeader.nrows - 1
                    aDataArray(cellx, celly) = arr(cellx, celly)
                Next
            Next
            Exit Sub
        ElseIf TempBillFileHeader.nbits = 1 Then
            Dim arr(TempBillFileHeader.ncols - 1, TempBillFileHeader.nrows - 1) As Byte
            ReadBilImageTo2DArray(afilename, arr, True)
            For cellx = 0 To TempBillFileHeader.ncols - 1
                For celly = 0 To TempBillFileHeader.nrows - 1
                    aDataArray(cellx, celly) = arr(cellx, celly)
                Next
            Next
            Exit Sub
        ElseIf TempBillFileHeader.nbits = 16 Then
            Dim arr(TempBillFileHeader.ncols - 1, TempBillFileHeader.nrows - 1) As Short
            ReadBilImageTo2DArray(afilename, arr)
            For cellx = 0 To TempBillFileHeader.ncols - 1
                For celly = 0 To TempBillFileHeader.nrows - 1
                    aDataArray(cellx, celly) = arr(cellx, celly)
                Next
            Next
            Exit Sub
        ElseIf TempBillFileHeader.nbits = 32 Then
            Dim arr(TempBillFileHeader.ncols - 1, TempBillFileHeader.nrows - 1) As Int32
            ReadBilImageTo2DArray(afilename, arr)
            For cellx = 0 To TempBillFileHeader.ncols - 1
                For celly = 0 To TempBillFileHeader.nrows - 1
                    ' Integers above 2^24 in size may not be exactly representable as Single; for
                    ' example, 16777217 is stored as 16777216.
                    aDataArray(cellx, celly) = arr(cellx, celly)
                Next
            Next
            Exit Sub
        ElseIf TempBillFileHeader.nbits = 33 Then ' 33 = float
            ' Float data goes straight into the caller's array through the Single overload, which
            ' also handles the big-endian swap.
            ReadBilImageTo2DArray(afilename, aDataArray)
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' The extension test ignores case, so ".BIL" and ".Shp" both match. Any other extension is
    ''' judged by reading a Windisp header.
    ''' </summary>
    Public Shared Function GetFileType(ByVal infilename As String) As GisDataType
        If (Path.GetExtension(infilename).ToLower = ".bil") Then
            Return gisTypes.GisDataType.Bil
        ElseIf (Path.GetExtension(infilename).ToLower = ".shp") Then
            Return gisTypes.GisDataType.Shapefile
        Else
            ' When DX is 0, the function ends without a Return, so the caller gets the default
            ' value 0 of GisDataType.
            Dim headerinfo As WindispHeader = ReadWindispheader(infilename)
            If headerinfo.DX <> 0 Then
                Return gisTypes.GisDataType.Windisp
            End If
        End If
    End Function
    ''' <summary>
    ''' Unlike GetFileType, this also checks the file's contents. A .bil file needs nonzero xdim and
    ''' ydim in its header, and a .shp file needs its companion files.
    ''' </summary>
    Public Shared Function IsGisFile(ByVal infilename As String) As Boolean
        If (Path.GetExtension(infilename).ToLower = ".bil") Then
            Dim headerinfo As BilHeader = ReadBil_HeaderFile(infilename)
            If (headerinfo.xdim <> 0 And headerinfo.ydim <> 0) Then
                Return True
            End If
        ElseIf (Path.GetExtension(infilename).ToLower = ".shp") Then
            ' Dropping the last three characters keeps the dot, so "roads.shp" is checked against
            ' "roads.shx" and "roads.dbf". Both must exist.
            If (File.Exists(infilename.Substring(0, Len(infilename) - 3) & "shx") _
                    And File.Exists(infilename.Substring(0, Len(infilename) - 3) _
                    & "dbf")) Then
                Return True
            End If
        Else
            ' Any other extension counts only if a Windisp header with a nonzero DX can be read
            ' from it.
            Dim headerinfo As WindispHeader = ReadWindispheader(infilename)
            If headerinfo.DX <> 0 Then
                Return True
            End If
        End If
        Return False
    End Function

    ' FUNCTION TO READ BIL List Files 3 columns of text(.lst)
    Public Shared Function ReadListFileToArray(ByVal alistfile As String) As String(,)
        ' need to take region.lst file and prepare a dataaset to dislay in data
        Dim rectext As System.IO.StreamReader
        ' FileMode.Open requires the file to exist already; otherwise the FileStream constructor
        ' throws FileNotFoundException.
        Dim streamin As New System.IO.FileStream(alistfile, FileMode.Open)
        rectext = New System.IO.StreamReader(streamin)
        ' ReDim Preserve can only grow the last dimension, so each line of the file becomes a new
        ' index in the second dimension, and the three field slots sit in the first.
        Dim listarray(2, 0) As String
        Dim splitline() As String
        Dim G As Integer = 0
        ' CChar keeps only the first character of the separator, so the split is always on a
        ' single character.
        Dim sep As String = ProgrammingUtilities.GetRegionListSeparator
        Do Until rectext.EndOfStream
            G = G + 1
            ' Every line must contain the separator, because splitline(1) is read below. Any
            ' fields after the second are ignored.
            splitline = rectext.ReadLine().Split(CChar(sep))
            ReDim Preserve listarray(2, G - 1)
            ' The two fields go into slots 1 and 2, and slot 0 is never filled. With a comma as
            ' separator, the line "12,North" gives listarray(1, 0) = "12" and listarray(2, 0) =
            ' "North".
            listarray(1, G - 1) = splitline(0)
            listarray(2, G - 1) = splitline(1)
        Loop

        rectext.Close()
        ' An empty file skips the loop and returns the starting array, with one line index and all
        ' three slots Nothing.
        Return listarray
    End Function

    ''' <summary>
    ''' Reads one scan line (row) of ncols cells into a Short array, clamping 32-bit and float
    ''' values to the Int16 range. scanlineNumber is passed unchanged to the scan-line readers.
    ''' </summary>
    Public Shared Function ReadAnyBilImageScanLineTo1D_ShortArray(ByVal afilename As String, _
            ByVal scanlineNumber As Integer, ByRef aDataArray() As Short)

        Dim celly As Integer
        Dim TempBillFileHeader As BilHeader
        TempBillFileHeader = ReadBilOrFloat_Headerfile(afilename)
        ' Only ncols cells are allocated, because the result holds a single row, not the whole
        ' image.
        ReDim aDataArray((TempBillFileHeader.ncols) - 1)
        If TempBillFileHeader.nbits = 8 Then
            Dim arr(TempBillFileHeader.ncols - 1) As Byte
            ReadBilImageScanLine(afilename, arr, scanlineNumber)
            For celly = 0 To (TempBillFileHeader.ncols) - 1
                aDataArray(celly) = arr(celly)
            Next
        ElseIf TempBillFileHeader.nbits = 1 Then
            ' 1-bit images only show this warning, and the caller gets ncols zeros.
            MsgBox("This program cannot read 1-bit messages at this time.", MsgBoxStyle.Exclamation, "Error")
        ElseIf TempBillFileHeader.nbits = 16 Then
            Dim arr(TempBillFileHeader.ncols - 1) As Short
            ReadBilImageScanLine(afilename, arr, scanlineNumber)
            For celly = 0 To (TempBillFileHeader.ncols) - 1
                aDataArray(celly) = arr(celly)
            Next
        ElseIf TempBillFileHeader.nbits = 32 Then
            Dim arr(TempBillFileHeader.ncols - 1) As Int32
            ReadBilImageScanLine(afilename, arr, scanlineNumber)
            For celly = 0 To (TempBillFileHeader.ncols) - 1
                ' For example, 70000 becomes 32767 and -70000 becomes -32768.
                If arr(celly) > Int16.MaxValue Then
                    aDataArray(celly) = Int16.MaxValue
                ElseIf arr(celly) < Int16.MinValue Then
                    aDataArray(celly) = Int16.MinValue
                Else
                    aDataArray(celly) = arr(celly)
                End If
            Next
        ElseIf TempBillFileHeader.nbits = 33 Then ' 33 = float
            Dim arr(TempBillFileHeader.ncols - 1) As Single
            ' Float rows come from ReadFloatImageScanLine rather than ReadBilImageScanLine.
            ReadFloatImageScanLine(afilename, arr, scanlineNumber)
            For celly = 0 To (TempBillFileHeader.ncols) - 1
                If arr(celly) >= Int16.MaxValue Then
                    aDataArray(celly) = Int16.MaxValue
                ElseIf arr(celly) <= Int16.MinValue Then
                    aDataArray(celly) = Int16.MinValue
                Else
                    aDataArray(celly) = arr(celly)
                End If
            Next
        End If
    End Function
    ''' <summary>
    ''' Always treats the data as bytes, whatever nbits the header gives, and widens each byte into
    ''' a Short array indexed (column, row).
    ''' </summary>
    Public Shared Function ReadByteBilImageTo2D_ShortArray(ByVal afilename As String, _
                ByRef aDataArray(,) As Short)
        ' reads a byte image to a short array
        Dim cellx, celly As Integer
        Dim TempBillFileHeader As BilHeader
        TempBillFileHeader = ReadBil_HeaderFile(afilename)
        ReDim aDataArray(TempBillFileHeader.ncols - 1, TempBillFileHeader.nrows - 1)
        Dim arr(TempBillFileHeader.ncols - 1, TempBillFileHeader.nrows - 1) As Byte
        ' The Byte array must have the header's column and row bounds before the data reader fills
        ' it.
        ReadByteDataFileTo2dArray(afilename, arr)
        For celly = 0 To TempBillFileHeader.nrows - 1
            For cellx = 0 To TempBillFileHeader.ncols - 1
                aDataArray(cellx, celly) = arr(cellx, celly)
            Next
        Next
    End Function


    ' FUnctionS TO Read A BIL FILE TO 2D Arrys
    ' byte
    Public Shared Function ReadBilImageTo2DArray(ByVal afilename As String, _
                ByRef aDataArray(,) As Byte)
        ' reads an 8 bit image to an byte array
        Dim TempBillFileHeader As BilHeader
        ' Byte data needs no byte-order handling, so the array is just sized from the header and
        ' filled.
        TempBillFileHeader = ReadBil_HeaderFile(afilename)
        ReDim aDataArray(TempBillFileHeader.ncols - 1, TempBillFileHeader.nrows - 1)
        ReadByteDataFileTo2dArray(afilename, aDataArray)

    End Function
    ''' <summary>
    ''' Callers select this overload by passing a third argument (True in the ReadAny* methods).
    ''' Unlike the other overloads, it hands the header to the data reader.
    ''' </summary>
    Public Shared Function ReadBilImageTo2DArray(ByVal afilename As String, _
                ByRef aDataArray(,) As Byte, ByVal OneBit As Boolean)
        ' reads an 8 bit image to an byte array
        Dim TempBillFileHeader As BilHeader
        TempBillFileHeader = ReadBil_HeaderFile(afilename)
        ReDim aDataArray(TempBillFileHeader.ncols - 1, TempBillFileHeader.nrows - 1)
        ReadDataFileTo2dArray(afilename, aDataArray, TempBillFileHeader)

    End Function
    ''' <summary>
    ''' The array has to be sized before ReadDataFileTo2dArray fills it. The optional byte swap then
    ''' works on the values in place.
    ''' </summary>
    Public Shared Function ReadBilImageTo2DArray(ByVal afilename As String, _
                 ByRef aDataArray(,) As Short)
        ' reads a 16 bit image to an Short array
        Dim TempBillFileHeader As BilHeader
        TempBillFileHeader = ReadBil_HeaderFile(afilename)
        ReDim aDataArray(TempBillFileHeader.ncols - 1, TempBillFileHeader.nrows - 1)
        ReadDataFileTo2dArray(afilename, aDataArray)
        ' Only "M" or "m" triggers a swap. Any other byteorder value leaves the data as read.
        If TempBillFileHeader.byteorder = "M" Or TempBillFileHeader.byteorder = "m" Then
            ''Reading big-endian Integers, so it must be swapped for use in VB.
            Dim cellx, celly As Integer _
              , bytehold() As Byte, tempVal1 As Byte, _
              tempVal2 As Byte

            For celly = 0 To TempBillFileHeader.nrows - 1
                For cellx = 0 To TempBillFileHeader.ncols - 1
                    ' GetBytes and ToInt16 use the machine's byte order, so swapping the two bytes
                    ' reverses what was read. On a little-endian machine, 513 (bytes 01 02)
                    ' becomes 258 (bytes 02 01).
                    bytehold = System.BitConverter.GetBytes(aDataArray(cellx, celly))
                    tempVal1 = bytehold(0)
                    tempVal2 = bytehold(1)
                    bytehold(0) = tempVal2
                    bytehold(1) = tempVal1
                    aDataArray(cellx, celly) = System.BitConverter.ToInt16(bytehold _
                      , 0)
                Next
            Next
        End If

    End Function
    ' int
    Public Shared Function ReadBilImageTo2DArray(ByVal afilename As String, _
                ByRef aDataArray(,) As Integer)
        ' reads a 32 bit image to an integer array
        Dim TempBillFileHeader As BilHeader
        ' Reads 32-bit integer data into an Integer array indexed (column, row), then reverses
        ' each cell's four bytes when the header says "M" or "m".
        TempBillFileHeader = ReadBil_HeaderFile(afilename)
        ReDim aDataArray(TempBillFileHeader.ncols - 1, TempBillFileHeader.nrows - 1)
        ReadDataFileTo2dArray(afilename, aDataArray)
        If TempBillFileHeader.byteorder = "M" Or TempBillFileHeader.byteorder = "m" Then
            ''Reading big-endian Integers, so it must be swapped for use in VB.
            Dim cellx, celly As Integer _
              , bytehold() As Byte

            For celly = 0 To TempBillFileHeader.nrows - 1
                For cellx = 0 To TempBillFileHeader.ncols - 1
                    bytehold = System.BitConverter.GetBytes(aDataArray(cellx, celly))
                    ' All four bytes are reversed, as in the 1-D readers.
                    Array.Reverse(bytehold)
                    aDataArray(cellx, celly) = System.BitConverter.ToInt32(bytehold _
                      , 0)
                Next
            Next
        End If
    End Function
    ' long64
    Public Shared Function ReadBilImageTo2DArray(ByVal afilename As String, _
                 ByRef aDataArray(,) As Long)
        ' reads a 64 bit image to a Long array
        Dim TempBillFileHeader As BilHeader
        ' Reads 64-bit data into a Long array indexed (column, row), swapping all eight bytes of
        ' each cell for big-endian headers.
        TempBillFileHeader = ReadBil_HeaderFile(afilename)
        ReDim aDataArray(TempBillFileHeader.ncols - 1, TempBillFileHeader.nrows - 1)
        ReadDataFileTo2dArray(afilename, aDataArray)
        If TempBillFileHeader.byteorder = "M" Or TempBillFileHeader.byteorder = "m" Then
            ''Reading big-endian Integers, so it must be swapped for use in VB.
            Dim cellx, celly As Integer _
              , bytehold() As Byte

            For celly = 0 To TempBillFileHeader.nrows - 1
                For cellx = 0 To TempBillFileHeader.ncols - 1
                    bytehold = System.BitConverter.GetBytes(aDataArray(cellx, celly))
                    ' All eight bytes are reversed.
                    Array.Reverse(bytehold)
                    aDataArray(cellx, celly) = System.BitConverter.ToInt64(bytehold _
                      , 0)
                Next
            Next
        End If
    End Function
    ' single
    Public Shared Function ReadBilImageTo2DArray(ByVal afilename As String, _
                ByRef aDataArray(,) As Single)
        ' reads a 32bit image to single floats array
        Dim TempBillFileHeader As BilHeader
        ' Reads 32-bit float data, using the BIL header only, into a Single array indexed (column,
        ' row).
        TempBillFileHeader = ReadBil_HeaderFile(afilename)
        ReDim aDataArray(TempBillFileHeader.ncols - 1, TempBillFileHeader.nrows - 1)
        ReadDataFileTo2dArray(afilename, aDataArray)
        If TempBillFileHeader.byteorder = "M" Or TempBillFileHeader.byteorder = "m" Then
            ''Reading big-endian Integers, so it must be swapped for use in VB.
            Dim cellx, celly As Integer _
              , bytehold() As Byte

            For celly = 0 To TempBillFileHeader.nrows - 1
                For cellx = 0 To TempBillFileHeader.ncols - 1
                    bytehold = System.BitConverter.GetBytes(aDataArray(cellx, celly))
                    ' All four bytes are reversed, as in the 1-D readers.
                    Array.Reverse(bytehold)
                    ' The swap works on the float's bit pattern, so the value read is
                    ' reinterpreted, not converted. The four reversed bytes form the real IEEE
                    ' value.
                    aDataArray(cellx, celly) = System.BitConverter.ToSingle(bytehold _
                      , 0)
                Next
            Next
        End If
    End Function
    '================ROW COL ARRAYS=============================================================
    ' read byte image to byte array
    Public Shared Function ReadBilImageTo2DArrayRC(ByVal afilename As String, _
                ByRef aDataArray(,) As Byte)
        ' reads an 8 bit image to an byte array
        Dim TempBillFileHeader As BilHeader
        ' Reads 8-bit data into a (column, row) array first, then replaces the caller's array with
        ' a new (row, column) array of bounds (nrows - 1, ncols - 1).
        TempBillFileHeader = ReadBil_HeaderFile(afilename)
        ReDim aDataArray(TempBillFileHeader.ncols - 1, TempBillFileHeader.nrows - 1)
        ReadByteDataFileTo2dArray(afilename, aDataArray)
        ' Read as (column, row) like the overloads above, then copied to (row, column).
        aDataArray = ColumnRowToRowColumn(aDataArray)

    End Function
    Public Shared Function ReadBilImageTo2DArrayRC(ByVal afilename As String, _
                ByRef aDataArray(,) As Byte, ByVal OneBit As Boolean)
        ' reads an 8 bit image to an byte array
        Dim TempBillFileHeader As BilHeader
        TempBillFileHeader = ReadBil_HeaderFile(afilename)
        ' This variant is sized (row, column) from the start and filled by
        ' ReadDataFileTo2dArrayRC, so it needs no transpose.
        ReDim aDataArray(TempBillFileHeader.nrows - 1, TempBillFileHeader.ncols - 1)
        ReadDataFileTo2dArrayRC(afilename, aDataArray, TempBillFileHeader)

    End Function

    ' read short image to short array
    Public Shared Function ReadBilImageTo2DArrayRC(ByVal afilename As String, _
                 ByRef aDataArray(,) As Short)
        ' reads a 16 bit image to an Short array
        Dim TempBillFileHeader As BilHeader
        ' The array is read (column, row) because ReadDataFileTo2dArray fills that layout. It is
        ' transposed only at the end.
        TempBillFileHeader = ReadBil_HeaderFile(afilename)
        ReDim aDataArray(TempBillFileHeader.ncols - 1, TempBillFileHeader.nrows - 1)
        ReadDataFileTo2dArray(afilename, aDataArray)
        If TempBillFileHeader.byteorder = "M" Or TempBillFileHeader.byteorder = "m" Then
            ''Reading big-endian Integers, so it must be swapped for use in VB.
            Dim cellx, celly As Integer _
              , bytehold() As Byte, tempVal1 As Byte, _
              tempVal2 As Byte

            ' The swap loops index (cellx, celly) over ncols by nrows, so they must run before the
            ' transpose changes the array's shape.
            For celly = 0 To TempBillFileHeader.nrows - 1
                For cellx = 0 To TempBillFileHeader.ncols - 1
                    bytehold = System.BitConverter.GetBytes(aDataArray(cellx, celly))
                    tempVal1 = bytehold(0)
                    tempVal2 = bytehold(1)
                    bytehold(0) = tempVal2
                    bytehold(1) = tempVal1
                    aDataArray(cellx, celly) = System.BitConverter.ToInt16(bytehold _
                      , 0)
                Next
            Next
        End If
        ' Read as (column, row) like the overloads above, then copied to (row, column).
        aDataArray = ColumnRowToRowColumn(aDataArray)
    End Function

    ' read integer image to integer array
    Public Shared Function ReadBilImageTo2DArrayRC(ByVal afilename As String, _
                ByRef aDataArray(,) As Integer)
        ' reads a 32 bit image to an integer array
        Dim TempBillFileHeader As BilHeader
        ' Reads 32-bit data into an Integer array, swaps the bytes when the header says
        ' big-endian, then transposes to (row, column).
        TempBillFileHeader = ReadBil_HeaderFile(afilename)
        ReDim aDataArray(TempBillFileHeader.ncols - 1, TempBillFileHeader.nrows - 1)
        ReadDataFileTo2dArray(afilename, aDataArray)
        If TempBillFileHeader.byteorder = "M" Or TempBillFileHeader.byteorder = "m" Then
            ''Reading big-endian Integers, so it must be swapped for use in VB.
            Dim cellx, celly As Integer _
              , bytehold() As Byte

            For celly = 0 To TempBillFileHeader.nrows - 1
                For cellx = 0 To TempBillFileHeader.ncols - 1
                    bytehold = System.BitConverter.GetBytes(aDataArray(cellx, celly))
                    Array.Reverse(bytehold)
                    aDataArray(cellx, celly) = System.BitConverter.ToInt32(bytehold _
                      , 0)
                Next
            Next
        End If
        ' Read as (column, row) like the overloads above, then copied to (row, column).
        aDataArray = ColumnRowToRowColumn(aDataArray)
    End Function

    ' A (column, row) array copied to a (row, column) array.
    Private Shared Function ColumnRowToRowColumn(Of T)(ByVal CRarray(,) As T) As T(,)
        ' The new array takes the input's bounds in reverse order. An input of 3 columns by 2 rows
        ' has bounds (2, 1), so the output has bounds (1, 2).
        Dim RCarray(CRarray.GetUpperBound(1), CRarray.GetUpperBound(0)) As T
        For celly As Integer = 0 To CRarray.GetUpperBound(1)
            For cellx As Integer = 0 To CRarray.GetUpperBound(0)
                ' For example, the value at column 2, row 1 moves to RCarray(1, 2). The input
                ' array is left unchanged.
                RCarray(celly, cellx) = CRarray(cellx, celly)
            Next
        Next
        Return RCarray
    End Function

    ' read long image
    Public Shared Function ReadBilImageTo2DArrayRC(ByVal afilename As String, _
                 ByRef aDataArray(,) As Long)
        ' reads a 64 bit image to a Long array
        Dim TempBillFileHeader As BilHeader
        ' The 64-bit version follows the same order: size (column, row), read, swap eight bytes if
        ' big-endian, then transpose.
        TempBillFileHeader = ReadBil_HeaderFile(afilename)
        ReDim aDataArray(TempBillFileHeader.ncols - 1, TempBillFileHeader.nrows - 1)
        ReadDataFileTo2dArray(afilename, aDataArray)
        If TempBillFileHeader.byteorder = "M" Or TempBillFileHeader.byteorder = "m" Then
            ''Reading big-endian Integers, so it must be swapped for use in VB.
            Dim cellx, celly As Integer _
              , bytehold() As Byte
            For celly = 0 To TempBillFileHeader.nrows - 1
                For cellx = 0 To TempBillFileHeader.ncols - 1
                    bytehold = System.BitConverter.GetBytes(aDataArray(cellx, celly))
                    Array.Reverse(bytehold)
                    aDataArray(cellx, celly) = System.BitConverter.ToInt64(bytehold _
                      , 0)
                Next
            Next
        End If
        ' Read as (column, row) like the overloads above, then copied to (row, column).
        aDataArray = ColumnRowToRowColumn(aDataArray)
    End Function
    Public Shared Function ReadFloatImageTo2D_FloatArray(ByVal afilename As String, _
            ByRef aDataArray(,) As Single)
        ' reads a 32bit image to single floats array
        ' HAD TO BE CHANGED TO FLT HEADER READ
        ' reads a 32bit image to single floats array
        Dim TempBillFileHeader As BilHeader

        ' The FLT header is tried first. Its dimensions decide whether the BIL header is read
        ' instead.
        TempBillFileHeader = ReadFlt_HeaderFile(afilename)
        ' check that the array was read in 
        If TempBillFileHeader.ncols = 0 Or TempBillFileHeader.nrows = 0 Then
            ' A header with zero columns or rows counts as not read, so the BIL header supplies
            ' the sizes and byteorder.
            TempBillFileHeader = ReadBil_HeaderFile(afilename)
        End If
        ' The array takes its (column, row) bounds from whichever header was kept.
        ReDim aDataArray(TempBillFileHeader.ncols - 1, TempBillFileHeader.nrows - 1)
        ReadDataFileTo2dArray(afilename, aDataArray)
        ' intel float is actually read--fliped in binary read but IT DOES NOT MEAN THAT THE HEADER
        ' BYTE ORDER MAY BE BIG ENDIAN
        If TempBillFileHeader.byteorder = "M" Or TempBillFileHeader.byteorder = "m" Then
            ''Reading big-endian Integers, so it must be swapped for use in VB.
            Dim cellx, celly As Integer _
              , bytehold() As Byte, tempVal1 As Byte, _
              tempVal2 As Byte, tempVal3 As Byte, tempVal4 As Byte
            For celly = 0 To TempBillFileHeader.nrows - 1
                For cellx = 0 To TempBillFileHeader.ncols - 1
                    ' Each cell's four bytes are reversed (0 with 3, 1 with 2) using temporaries,
                    ' which is the same as Array.Reverse in the BIL overloads.
                    bytehold = System.BitConverter.GetBytes(aDataArray(cellx, celly))
                    tempVal1 = bytehold(0)
                    tempVal2 = bytehold(1)
                    tempVal3 = bytehold(2)
                    tempVal4 = bytehold(3)
                    bytehold(0) = tempVal4
                    bytehold(1) = tempVal3
                    bytehold(2) = tempVal2
                    bytehold(3) = tempVal1
                    aDataArray(cellx, celly) = System.BitConverter.ToSingle(bytehold _
                      , 0)
                Next
            Next

        End If
    End Function


    ' read a file to a one dimensional floatarray
    Public Shared Function ReadFloatImageTo1D_FloatArray(ByVal afilename As String, _
            ByRef aDataArray() As Single)
        ' reads a 32bit image to single floats array
        Dim TempBillFileHeader, tempFltheader As BilHeader
        ' Unlike the 2-D float reader, which falls back on zero dimensions, this one falls back to
        ' the BIL header only when the FLT byteorder is Nothing. By VB string comparison, an empty
        ' byteorder counts as Nothing too.
        tempFltheader = ReadFlt_HeaderFile(afilename)
        ' really can't have a blank byte order so try the bil header
        ' generally this may not happen --sometimes programmers can't be bothered
        If tempFltheader.byteorder = Nothing Then
            TempBillFileHeader = ReadBil_HeaderFile(afilename)
        Else
            TempBillFileHeader = tempFltheader
        End If

        ' The flat array holds nrows * ncols cells. For example, a 100-row by 50-column image
        ' gives indices 0..4999.
        ReDim aDataArray((TempBillFileHeader.nrows * TempBillFileHeader.ncols) - 1)
        ' The data goes through ReadFloatDataFileTo1dArray, the flat-array counterpart of the 2-D
        ' data reader.
        ReadFloatDataFileTo1dArray(afilename, aDataArray)
        If TempBillFileHeader.byteorder = "M" Or TempBillFileHeader.byteorder = "m" Then
            ''Reading big-endian Integers, so it must be swapped for use in VB.
            Dim cellpos As Integer _
              , bytehold() As Byte, tempVal1 As Byte, _
              tempVal2 As Byte, tempVal3 As Byte, tempVal4 As Byte
            ' The swap runs over every flat index in the order the data was read, with no row or
            ' column arithmetic.
            For cellpos = 0 To (TempBillFileHeader.nrows * TempBillFileHeader.ncols) - 1
                bytehold = System.BitConverter.GetBytes(aDataArray(cellpos))
                tempVal1 = bytehold(0)
                tempVal2 = bytehold(1)
                tempVal3 = bytehold(2)
                tempVal4 = bytehold(3)
                bytehold(0) = tempVal4
                bytehold(1) = tempVal3
                bytehold(2) = tempVal2
                bytehold(3) = tempVal1
                aDataArray(cellpos) = System.BitConverter.ToSingle(bytehold _
                  , 0)
            Next
        End If
    End Function

End Class
