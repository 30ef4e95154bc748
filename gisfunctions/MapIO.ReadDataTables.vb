' Builds DataTables from four kinds of source: a delimited text file parsed by hand,
' two-dimensional string or Double arrays in column-row or row-column layout, and a text file or
' workbook read through the Jet OLE DB provider. The hand parser and the array readers gather
' values as strings and pass them to DataUtilities.SetBestDataColumns_CR or _RC, which set up the
' table's columns before any row is added. The readers then fill the rows and turn empty strings
' into DBNull. The Double overloads convert each value to a string and hand off to the matching
' string overload, while the OLE DB readers take column names and types from the data reader. Each
' reader marks the columns it filled read-only before returning the table.
Partial Public Class MapIO


    Partial Public Class ReadDataTables

        ''' <summary>
        ''' Parses a delimited text file whose first line is the header and whose later non-blank
        ''' lines are data. Values are trimmed, stored as DataFlds(column, row) and handed with the
        ''' header, the optional column name and the optional type to SetBestDataColumns_CR. For
        ''' example, with separator "," the line "a, b ,c" becomes a, b and c.
        ''' </summary>
        Public Shared Function ReadCSVtoDataTable(ByVal csvFilename As String, Optional ByVal SpecificColumnName As String = "", Optional ByVal SpecificDataType As Type = Nothing) As DataTable
            Dim dt As New DataTable("DataTable")
            Dim temp_rootname As String, drStr As String
            ' CChar later keeps only the first character, so a multi-character separator splits on
            ' its first character alone.
            Dim ListSeparator As String = gisfunctions.ProgrammingUtilities.GetRegionListSeparator
            Dim fstr As System.IO.FileStream
            Dim sr As System.IO.StreamReader
            Dim sDataStr As String
            Dim row As Integer, col As Integer
            Dim sHeader() As String
            Dim rowars As String()
            Dim oneHeader_Fld(,) As String
            Dim numdatarows As Integer = 0
            Dim DataFlds(,) As String
            ' Index of the last data row stored; it stays -1 when no data line is read, so the row
            ' loop below then runs zero times.
            Dim rowstart = -1
            Dim numDataCols As Integer = 0

            ' FileShare.Read lets other readers open the file at the same time, but not writers.
            fstr = New System.IO.FileStream(csvFilename, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
            sr = New System.IO.StreamReader(fstr)
            ' An empty file skips the header and data reads, so DataFlds and sHeader are still
            ' Nothing when they are passed on.
            If sr.EndOfStream Then GoTo After_Read               'check that it is not an empty file

            'Read first row, the header variable names
            sDataStr = sr.ReadLine
            ' A failure while splitting or trimming the header is swallowed, leaving sHeader as
            ' far as it got.
            Try
                sHeader = sDataStr.Split(CChar(ListSeparator))
                For col = 0 To sHeader.GetUpperBound(0)
                    sHeader(col) = sHeader(col).Trim
                Next
            Catch ex As Exception

            End Try


            Do While (Not sr.EndOfStream)    'read in rest of the Header info and data info 

                sDataStr = sr.ReadLine()      ' read a line of data

                Try
                    ' Blank or whitespace-only lines are skipped before rowstart moves, so they
                    ' leave no gap in DataFlds.
                    If sDataStr.Trim = "" Then Continue Do
                    rowstart += 1
                    rowars = sDataStr.Split(CChar(ListSeparator))

                    ' The column count is fixed by the first data line, not by the header; later
                    ' lines with more fields have the extras dropped.
                    If rowstart = 0 Then        ' then it is the first data row of data 
                        numDataCols = rowars.Length       ' says how many columns there are.       'split first data line into array, count
                    End If
                    ' ReDim Preserve can only grow the last dimension, which is why rows are the
                    ' second index: after three data lines DataFlds is (numDataCols - 1, 2).
                    ReDim Preserve DataFlds(numDataCols - 1, rowstart)  ' all the data
                    ' A line with fewer fields than numDataCols throws IndexOutOfRange here. The
                    ' catch swallows it, so that row keeps its earlier fields and the rest stay
                    ' Nothing.
                    For col = 0 To numDataCols - 1                 'put data into an array
                        DataFlds(col, rowstart) = rowars(col).Trim
                    Next
                Catch ex As Exception

                End Try

            Loop                         ' read in and write out each row of data

After_Read:
            sr.Close()

            ' True marks the arrays as zero-based; the columns must exist before rows are added
            ' below.
            DataUtilities.SetBestDataColumns_CR(dt, DataFlds, sHeader, True, SpecificColumnName, SpecificDataType)

            For row = 0 To rowstart ' read in the data row at a time
                dt.Rows.Add()
                For col = 0 To numDataCols - 1                                   ' # of data columns
                    ' In Visual Basic string comparison Nothing equals "", so cells left Nothing
                    ' by a short line also become DBNull.
                    If DataFlds(col, row) <> "" Then   ' need this test as changing the "" to nothing in the table 
                        dt.Rows(row).Item(col) = DataFlds(col, row)
                    Else
                        dt.Rows(row).Item(col) = DBNull.Value
                    End If
                Next
            Next

            ' Only the first numDataCols columns are locked.
            For col = 0 To numDataCols - 1                                   ' # of data columns
                dt.Columns(col).ReadOnly = True
            Next
            ReadCSVtoDataTable = dt
            Exit Function

        End Function

        ''' <summary>
        ''' Copies each Double into a string array of the same shape through implicit conversion and
        ''' passes it to the string overload, keeping the (column, row) layout.
        ''' </summary>
        Public Shared Function ReadColRowArrayToDataTable(ByVal valuesarray As Double(,), ByVal columnnames As String(), ByVal zerobased As Boolean) As DataTable
            Dim valuesstringarray(valuesarray.GetUpperBound(0), valuesarray.GetUpperBound(1)) As String
            For row = 0 To valuesarray.GetUpperBound(0)
                For col = 0 To valuesarray.GetUpperBound(1)
                    valuesstringarray(row, col) = valuesarray(row, col)
                Next
            Next
            Return ReadColRowArrayToDataTable(valuesstringarray, columnnames, zerobased)
        End Function
        ''' <summary>
        ''' Same conversion as the column-row overload but with explicit CStr, feeding the
        ''' row-column string overload.
        ''' </summary>
        Public Shared Function ReadRowColArrayToDataTable(ByVal valuesarray As Double(,), ByVal columnnames As String(), ByVal zerobased As Boolean) As DataTable
            Dim valuesstringarray(valuesarray.GetUpperBound(0), valuesarray.GetUpperBound(1)) As String
            For row = 0 To valuesarray.GetUpperBound(0)
                For col = 0 To valuesarray.GetUpperBound(1)
                    valuesstringarray(row, col) = CStr(valuesarray(row, col))
                Next
            Next
            Return ReadRowColArrayToDataTable(valuesstringarray, columnnames, zerobased)
        End Function

        ''' <summary>
        ''' Reads an array laid out as (column, row): the first dimension indexes table columns and
        ''' the second indexes table rows. With zerobased False, index 0 in both dimensions is not
        ''' read and each value shifts down by one, so an array with bounds (3, 5) yields 3 columns
        ''' and 5 rows.
        ''' </summary>
        Public Shared Function ReadColRowArrayToDataTable(ByVal valuesarray As String(,), ByVal columnnames As String(), ByVal zerobased As Boolean) As DataTable
            Dim dt As New DataTable("DataTable")
            Dim row As Integer, col As Integer
            Dim numdatcols As Integer, numdatarows As Integer
            ' Despite the names, numdatcols is the upper bound of the second dimension, which the
            ' outer loop walks as table rows, and numdatarows is that of the first, walked as
            ' columns.
            numdatcols = valuesarray.GetUpperBound(1)
            numdatarows = valuesarray.GetUpperBound(0)
            ' The helper builds the columns from the array and names before any row is added;
            ' zerobased is passed on unchanged.
            DataUtilities.SetBestDataColumns_CR(dt, valuesarray, columnnames, zerobased)
            If zerobased = True Then
                For row = 0 To numdatcols ' read in the data row at a time
                    dt.Rows.Add()
                    For col = 0 To numdatarows                                   ' # of data columns
                        If valuesarray(col, row) <> "" Then   ' need this test as changing the "" to nothing in the table 
                            dt.Rows(row).Item(col) = valuesarray(col, row)
                        Else
                            dt.Rows(row).Item(col) = DBNull.Value
                        End If
                    Next
                Next
            Else
                ' Array row r becomes table row r - 1, the position where dt.Rows.Add has just
                ' appended it.
                For row = 1 To numdatcols ' read in the data row at a time
                    dt.Rows.Add()
                    For col = 1 To numdatarows                                   ' # of data columns
                        If valuesarray(col, row) <> "" Then   ' need this test as changing the "" to nothing in the table 
                            dt.Rows(row - 1).Item(col - 1) = valuesarray(col, row)
                        Else
                            dt.Rows(row - 1).Item(col - 1) = DBNull.Value
                        End If
                    Next
                Next
            End If
            For col = 0 To dt.Columns.Count - 1                                   ' # of data columns
                dt.Columns(col).ReadOnly = True
            Next
            ReadColRowArrayToDataTable = dt
        End Function
        ''' <summary>
        ''' Reads an array laid out as (row, column), the transpose of the column-row reader, with
        ''' SetBestDataColumns_RC setting up the columns. Empty cells become DBNull, and when
        ''' zerobased is False index 0 in both dimensions is skipped, as in the column-row reader.
        ''' </summary>
        Public Shared Function ReadRowColArrayToDataTable(ByVal valuesarray As String(,), ByVal columnnames As String(), ByVal zerobased As Boolean) As DataTable
            Dim dt As New DataTable("DataTable")
            Dim row As Integer, col As Integer
            Dim numdatcols As Integer, numdatrows As Integer
            numdatrows = valuesarray.GetUpperBound(0)
            numdatcols = valuesarray.GetUpperBound(1)
            DataUtilities.SetBestDataColumns_RC(dt, valuesarray, columnnames, zerobased)
            If zerobased = True Then
                For row = 0 To numdatrows ' read in the data row at a time
                    dt.Rows.Add()
                    For col = 0 To numdatcols                                   ' # of data columns
                        If valuesarray(row, col) <> "" Then   ' need this test as changing the "" to nothing in the table 
                            dt.Rows(row).Item(col) = valuesarray(row, col)
                        Else
                            dt.Rows(row).Item(col) = DBNull.Value
                        End If
                    Next
                Next
            Else
                For row = 1 To numdatrows ' read in the data row at a time
                    dt.Rows.Add()
                    For col = 1 To numdatcols                                   ' # of data columns
                        If valuesarray(row, col) <> "" Then   ' need this test as changing the "" to nothing in the table 
                            dt.Rows(row - 1).Item(col - 1) = valuesarray(row, col)
                        Else
                            dt.Rows(row - 1).Item(col - 1) = DBNull.Value
                        End If
                    Next
                Next
            End If
            For col = 0 To dt.Columns.Count - 1                                   ' # of data columns
                dt.Columns(col).ReadOnly = True
            Next
            ReadRowColArrayToDataTable = dt
        End Function
        ''' <summary>
        ''' Reads a delimited text file through the Jet OLE DB text provider: the folder is the data
        ''' source, the file named without its extension is the table, and HDR=Yes takes column
        ''' names from the first line. Column names and types come from the reader, and rows are
        ''' copied value by value.
        ''' </summary>
        Public Shared Function ReadCSVtoDataTable_OLD(ByVal csvFilename As String) As DataTable
            Dim dt As New DataTable("DataTable")
            Dim sNewFil As String, temp_rootname As String, drStr As String
            Dim connectionstring As String
            Dim filepath As String = System.IO.Path.GetDirectoryName(csvFilename)
            Dim filename As String = System.IO.Path.GetFileNameWithoutExtension(csvFilename)
            Dim flen As Integer = Len(filename)
            connectionstring = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & filepath & ";Extended Properties=""text;HDR=Yes;FMT=Delimited;"";"
            Dim objCnx As New System.Data.OleDb.OleDbConnection(connectionstring)
            Try
            objCnx.Open()
            ' Any ] is removed from the file name so it cannot close the bracketed table name
            ' early.
            Dim objCmd As New System.Data.OleDb.OleDbCommand("SELECT * FROM [" & filename.Replace("]", "") & "]", objCnx)
            ' SequentialAccess requires fields to be read in order, which the copy loop does from
            ' 0 upward.
            Dim dr As System.Data.OleDb.OleDbDataReader = objCmd.ExecuteReader(CommandBehavior.SequentialAccess)
            Dim numCols As Integer = dr.FieldCount
            dt.Clear()
            dt.Columns.Clear()
            Dim NumRows As Integer
            For i = 0 To numCols - 1
                dt.Columns.Add(dr.GetName(i))
                ' The DataType can be set right after adding because the table has no rows yet.
                dt.Columns(i).DataType = dr.GetFieldType(i)
            Next
            NumRows = 0
            Do While dr.Read()
                dt.Rows.Add()
                For i = 0 To numCols - 1
                    ' NumRows is the index of the row just appended, so each reader row lands in
                    ' its own table row.
                    dt.Rows(NumRows).Item(i) = dr(i)
                Next
                NumRows += 1
            Loop
            For i = 0 To numCols - 1
                dt.Columns(i).ReadOnly = True
            Next
            Finally
                ' Finally closes and disposes the connection even when opening, querying or
                ' copying throws; with no Catch, the exception still reaches the caller.
                objCnx.Close()
                objCnx.Dispose()
            End Try

            If Not String.IsNullOrEmpty(temp_rootname) AndAlso System.IO.File.Exists(temp_rootname & "temp.csv") Then
                System.IO.File.Delete(temp_rootname & "temp.csv")
            End If
            Return dt
        End Function
        ''' <summary>
        ''' Reads the first sheet of a workbook through the Jet OLE DB provider and copies its
        ''' columns, types and rows into a table in the same way as the text reader.
        ''' </summary>
        Public Shared Function ReadXLStoDataTable(ByVal csvFilename As String) As DataTable
            Dim dt As New DataTable("DataTable")
            Dim sNewFil As String, temp_rootname As String, drStr As String
            Dim connectionstring As String
            Dim filepath As String = System.IO.Path.GetDirectoryName(csvFilename)
            Dim filename As String = System.IO.Path.GetFileNameWithoutExtension(csvFilename)
            Dim flen As Integer = Len(filename)
            ' Excel 8.0 selects the older workbook format, and the workbook itself is the data
            ' source. HDR=Yes takes column names from the first row.
            connectionstring = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & csvFilename & ";Extended Properties=""Excel 8.0;HDR=Yes;"";"
            Dim objCnx As New System.Data.OleDb.OleDbConnection(connectionstring)
            Try
            objCnx.Open()
            ' The table is the first sheet that the provider lists.
            Dim sheetname As String = objCnx.GetOleDbSchemaTable(System.Data.OleDb.OleDbSchemaGuid.Tables, Nothing).Rows(0)("TABLE_NAME").ToString()
            Dim objCmd As New System.Data.OleDb.OleDbCommand("SELECT * FROM [" & sheetname & "]", objCnx)
            Dim dr As System.Data.OleDb.OleDbDataReader = objCmd.ExecuteReader(CommandBehavior.SequentialAccess)
            Dim numCols As Integer = dr.FieldCount
            dt.Clear()
            dt.Columns.Clear()
            Dim NumRows As Integer
            For i = 0 To numCols - 1
                dt.Columns.Add(dr.GetName(i))
                dt.Columns(i).DataType = dr.GetFieldType(i)
            Next
            NumRows = 0
            Do While dr.Read()
                dt.Rows.Add()
                For i = 0 To numCols - 1
                    ' The indexer yields DBNull.Value for a null cell, which goes into the table
                    ' as is.
                    dt.Rows(NumRows).Item(i) = dr(i)
                Next
                NumRows += 1
            Loop
            For i = 0 To numCols - 1
                dt.Columns(i).ReadOnly = True
            Next
            Finally
                objCnx.Close()
                objCnx.Dispose()
            End Try

            If Not String.IsNullOrEmpty(temp_rootname) AndAlso System.IO.File.Exists(temp_rootname & "temp.xls") Then
                System.IO.File.Delete(temp_rootname & "temp.xls")
            End If
            Return dt
        End Function
    End Class
End Class
