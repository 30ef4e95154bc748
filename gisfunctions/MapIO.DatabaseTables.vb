Imports System.IO

Partial Public Class MapIO

#Region "read support: read files to datatable"

    Public Shared Function DeleteDataTableFromMDB(ByRef aTableName As String, ByVal afilename As String) As Boolean
        'purpose:   Delete the rows (Sec_ID >= '0') of a table in an .MDB database
        'inputs:    aTableName - tablename to delete rows from
        '           afilename - fully qualified path name of the .MDB file
        'returns:   boolean flag  

        Dim connectionstring As String = "Provider=Microsoft.Jet.OLEDB.4.0;" & _
                        "Data Source=" & afilename

        Dim connection As New System.Data.OleDb.OleDbConnection()
        connection.ConnectionString = connectionstring
        connection.Open()

        Dim sqlstring As String = "DELETE FROM " & aTableName & " WHERE Sec_ID >= '0'"

        Dim dataadapter As New System.Data.OleDb.OleDbDataAdapter(sqlstring, connection)
        dataadapter.SelectCommand.ExecuteNonQuery()

        connection.Close()
        ' True is returned once the delete has run; a failed Open or delete throws instead of
        ' returning False.
        Return True
    End Function

    Public Shared Function WriteDataTableToMDB(ByRef adatatable As System.Data.DataTable, ByVal afilename As String) As Boolean
        'Purpose:    writes given datatable to a table in the .MDB database of specified filename.
        'Method:     creates output table, save using sql INSERT Into FROM database file.
        'Inputs:     adatatable: Datatable to Export to file
        '            afilename: fully qualified path name for MDB file
        'Outputs:    True if successful, otherwise False.

        Dim success As Boolean

        Dim adataset As New System.Data.DataSet
        ' A DataTable can belong to only one DataSet, so Merge adds a copy of it. The caller's
        ' table may already be in a DataSet, or be passed again.
        adataset.Merge(adatatable)

        Dim adirectoryname As String
        Dim afilenamereading As String
        adirectoryname = IO.Path.GetDirectoryName(afilename)
        afilenamereading = adatatable.TableName
        Dim atablename As String
        atablename = IO.Path.GetFileNameWithoutExtension(afilename)

        ' Nothing is written unless the .mdb file already exists, and success then stays False.
        ' The table name comes from adatatable.TableName, and Create Table fails if that table is
        ' already present.
        If System.IO.File.Exists(afilename) Then
            Dim connectionstring As String = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & afilename

            Dim sqlstring As String = "Create Table " + afilenamereading + " ( "
            Dim insertsqlstring As String = "Insert Into " + afilenamereading + " Values ( "
            Dim sqlinsertstring As String = String.Empty

            Dim adataadapter As New System.Data.OleDb.OleDbCommand
            Dim aconnection As New System.Data.OleDb.OleDbConnection(connectionstring)
            Dim columnindex As Integer
            Dim columntype As System.Type

            ' A table without columns throws before any connection is opened.
            If adatatable.Columns.Count > 0 Then
                For columnindex = 0 To adataset.Tables(0).Columns.Count - 1
                    sqlstring = sqlstring & adataset.Tables(0).Columns(columnindex).ColumnName.ToString
                    columntype = adataset.Tables(0).Columns(columnindex).DataType
                    If columnindex = adataset.Tables(0).Columns.Count - 1 Then
                        ' String columns are declared here with a size of 50.
                        sqlstring = sqlstring & " " & SystemTypeToSQLtype(columntype, 50) & " )"
                    Else
                        sqlstring = sqlstring & " " & SystemTypeToSQLtype(columntype, 50) & ", "
                    End If
                Next columnindex
            Else
                Dim ex As New Exception()
                Throw ex
            End If
            Dim cloneds As New System.Data.DataSet
            aconnection.Open()
            Dim copyds As New System.Data.DataSet               'this dataset only contains our output record.
            ' Fill is used only to run the statement. Create Table and Insert return no rows, so
            ' copyds stays empty.
            Dim adapter As New System.Data.OleDb.OleDbDataAdapter(sqlstring, aconnection)    'adapter is used to run sql statements
            adapter.Fill(copyds)

            Dim aclonedatatable As New System.Data.DataTable
            ' Clone copies the schema only, and rows are copied value by value. ReadOnly is
            ' cleared on the first row, so assignments to read-only columns do not throw on any
            ' row.
            cloneds.Tables.Add(adatatable.Clone)

            Dim Rowindex As Integer
            For Rowindex = 0 To adataset.Tables(0).Rows.Count - 1
                sqlinsertstring = insertsqlstring
                Dim newrow As System.Data.DataRow = cloneds.Tables(0).NewRow
                cloneds.Tables(0).Rows.Add(newrow)
                For columnindex = 0 To adataset.Tables(0).Columns.Count - 1
                    If Rowindex = 0 Then
                        cloneds.Tables(0).Columns(columnindex).ReadOnly = False
                    End If
                    cloneds.Tables(0).Rows(Rowindex).Item(columnindex) = adataset.Tables(0).Rows(Rowindex).Item(columnindex)
                    ' Every non-null value is sent as a quoted text literal with single quotes
                    ' doubled, so O'Brien becomes 'O''Brien'. DBNull is sent as an unquoted NULL.
                    If cloneds.Tables(0).Rows(Rowindex).Item(columnindex).Equals(DBNull.Value) Then
                        If columnindex = adataset.Tables(0).Columns.Count - 1 Then
                            sqlinsertstring = sqlinsertstring + "NULL ) ;"
                        Else
                            sqlinsertstring = sqlinsertstring + "NULL , "
                        End If
                    Else
                        If columnindex = adataset.Tables(0).Columns.Count - 1 Then
                            sqlinsertstring = sqlinsertstring + "'" & CStr(cloneds.Tables(0).Rows(Rowindex).Item(columnindex)).Replace("'", "''") & "' ) ;"            'process data rows
                        Else
                            sqlinsertstring = sqlinsertstring + "'" & CStr(cloneds.Tables(0).Rows(Rowindex).Item(columnindex)).Replace("'", "''") & "' , "            'process data rows
                        End If
                    End If
                Next columnindex

                adapter = New System.Data.OleDb.OleDbDataAdapter(sqlinsertstring, aconnection)
                adapter.Fill(copyds)
            Next Rowindex
            success = True
            aconnection.Close()
        End If
        Return success
    End Function

    Public Shared Function WriteDataTableToDBF(ByRef adatatable As System.Data.DataTable, ByVal afilename As String) As Boolean
        'Purpose:    writes given datatable to dbase .DBF file of specified filename.
        'Method:     creates output table, save using sql INSERT Into FROM database file.
        'Inputs:     adatatable: Datatable to Export to file
        '            afilename: fully qualified path name for DBF file
        'Outputs:    True if successful, otherwise False.

        Dim success As Boolean

        Dim adataset As New System.Data.DataSet
        ' The same one-DataSet rule applies here, so a copy is merged in.
        adataset.Merge(adatatable)


        Dim adirectoryname As String = IO.Path.GetDirectoryName(afilename)
        ' Rows are written first to a fixed-name table in the target directory and copied to
        ' afilename at the end. The name is 8 characters, within the dBase 8.3 file name limit.
        Dim afileandext As String = "t_x358_9"
        Dim atablename As String = IO.Path.GetFileNameWithoutExtension(afilename)
        Dim atempfullpathname As String = adirectoryname + "\" + afileandext + ".dbf"

        ' Both files are deleted first because Create Table fails on an existing table and
        ' File.Copy without overwrite throws if the target exists. The old target is gone even if
        ' the method throws later.
        If System.IO.File.Exists(atempfullpathname) Then System.IO.File.Delete(atempfullpathname)
        If System.IO.File.Exists(afilename) Then System.IO.File.Delete(afilename)

        ' With the dBase ISAM the Data Source is a directory, and each .dbf file in it is a table
        ' named after the file. So Create Table t_x358_9 writes t_x358_9.dbf.
        Dim connectionstring As String = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & adirectoryname & "; Extended Properties=DBASE IV;"

        Dim sqlstring As String = "Create Table " + afileandext + " ( "
        Dim insertsqlstring As String = "Insert Into " + afileandext + " Values ( "
        Dim sqlinsertstring As String = String.Empty

        Dim adataadapter As New System.Data.OleDb.OleDbCommand
        Dim aconnection As New System.Data.OleDb.OleDbConnection(connectionstring)
        Dim columnindex As Integer
        Dim columntype As System.Type
        Dim acolumnsize As Integer = 0

        ' A table without columns throws after the old files have already been deleted.
        If adatatable.Columns.Count > 0 Then
            columnindex = 0
            For columnindex = 0 To adataset.Tables(0).Columns.Count - 1
                sqlstring = sqlstring & adataset.Tables(0).Columns(columnindex).ColumnName.ToString
                columntype = adataset.Tables(0).Columns(columnindex).DataType
                ' String columns are sized to their longest value: "ab" and "abcde" give 5, and a
                ' table with no rows gives 0.
                If columntype.Equals(System.Type.GetType("System.String")) Then
                    acolumnsize = 0
                    Dim arowvalue As String
                    For Each arow As DataRow In adataset.Tables(0).Rows
                        arowvalue = arow.Item(columnindex).ToString
                        If acolumnsize < Len(arowvalue) Then acolumnsize = Len(arowvalue)
                    Next
                End If
                If columnindex = adataset.Tables(0).Columns.Count - 1 Then
                    sqlstring = sqlstring & " " & SystemTypeToSQLtype(columntype, acolumnsize) & " )"
                Else
                    sqlstring = sqlstring & " " & SystemTypeToSQLtype(columntype, acolumnsize) & ", "
                End If
            Next columnindex
        Else
            Dim ex As New Exception()
            Throw ex
        End If
        Dim cloneds As New System.Data.DataSet
        aconnection.Open()
        Dim copyds As New System.Data.DataSet               'this dataset only contains our output record.
        Dim adapter As New System.Data.OleDb.OleDbDataAdapter(sqlstring, aconnection)    'adapter is used to run sql statements
        Dim Done As Boolean = False
        Dim countit As Long = 0
        Dim TimeOut As Boolean = False
        ' Create Table is retried on any exception until it succeeds or the counter passes 10.
        ' Only then is TimeOut set, and the method returns False without copying.
        While Done = False
            Try

                adapter.Fill(copyds)
                Done = True
            Catch ex As Exception
                countit = countit + 1
                If countit > 10 Then
                    Done = True
                    TimeOut = True
                End If
            End Try
        End While
        If TimeOut = False Then

            Dim aclonedatatable As New System.Data.DataTable
            cloneds.Tables.Add(adatatable.Clone)

            Dim Rowindex As Integer
            For Rowindex = 0 To adataset.Tables(0).Rows.Count - 1
                sqlinsertstring = insertsqlstring
                Dim newrow As System.Data.DataRow = cloneds.Tables(0).NewRow
                cloneds.Tables(0).Rows.Add(newrow)
                For columnindex = 0 To adataset.Tables(0).Columns.Count - 1
                    If Rowindex = 0 Then
                        cloneds.Tables(0).Columns(columnindex).ReadOnly = False
                    End If
                    cloneds.Tables(0).Rows(Rowindex).Item(columnindex) = adataset.Tables(0).Rows(Rowindex).Item(columnindex)
                    ' Same literal rule as the .mdb export: single quotes are doubled, and DBNull
                    ' becomes an unquoted NULL.
                    If cloneds.Tables(0).Rows(Rowindex).Item(columnindex).Equals(DBNull.Value) Then
                        If columnindex = adataset.Tables(0).Columns.Count - 1 Then
                            sqlinsertstring = sqlinsertstring + "NULL ) ;"
                        Else
                            sqlinsertstring = sqlinsertstring + "NULL , "
                        End If
                    Else
                        If columnindex = adataset.Tables(0).Columns.Count - 1 Then
                            sqlinsertstring = sqlinsertstring + "'" & CStr(cloneds.Tables(0).Rows(Rowindex).Item(columnindex)).Replace("'", "''") & "' ) ;"
                            'process data rows
                        Else
                            sqlinsertstring = sqlinsertstring + "'" & CStr(cloneds.Tables(0).Rows(Rowindex).Item(columnindex)).Replace("'", "''") & "' , "
                            'process data rows
                        End If
                    End If
                Next columnindex

                adapter = New System.Data.OleDb.OleDbDataAdapter(sqlinsertstring, aconnection)
                adapter.Fill(copyds)
            Next Rowindex
            ' The copy runs only after every insert has succeeded. An exception during the inserts
            ' leaves the temporary file in place and no target file. The connection is closed
            ' first, so that the temporary file is free to copy and delete.
            aconnection.Close()
            System.IO.File.Copy(atempfullpathname, afilename)
            System.IO.File.Delete(atempfullpathname)
            success = True
        End If
        Return success
    End Function
    Public Shared Function WriteDataTableToDBF_orig(ByRef adatatable As System.Data.DataTable, ByVal afilename As String) As Boolean
        'Purpose:    writes given datatable to dbase .DBF file of specified filename.
        'Method:     creates output table, save using sql INSERT Into FROM database file.
        'Inputs:     adatatable: Datatable to Export to file
        '            afilename: fully qualified path name for DBF file
        'Outputs:    True if successful, otherwise False.

        Dim adataset As New System.Data.DataSet
        adataset.Merge(adatatable)


        Dim adirectoryname As String = IO.Path.GetDirectoryName(afilename)
        Dim afilenamenoext As String = IO.Path.GetFileNameWithoutExtension(afilename)

        Dim connectionstring As String = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & adirectoryname & "; Extended Properties=DBASE IV;"

        ' The table name is the target file name without extension, so the .dbf is created
        ' directly under that name. An existing file of that name makes Create Table throw,
        ' because nothing is deleted first.
        Dim sqlstring As String = "Create Table " + afilenamenoext + " ( "
        Dim insertsqlstring As String = "Insert Into " + afilenamenoext + " Values ( "
        Dim sqlinsertstring As String = String.Empty


        Dim adataadapter As New System.Data.OleDb.OleDbCommand
        Dim aconnection As New System.Data.OleDb.OleDbConnection(connectionstring)
        Dim columnindex As Integer

        If adatatable.Columns.Count > 0 Then
            columnindex = 0

            For columnindex = 0 To adataset.Tables(0).Columns.Count - 1
                sqlstring = sqlstring & adataset.Tables(0).Columns(columnindex).ColumnName.ToString
                If columnindex = adataset.Tables(0).Columns.Count - 1 Then
                    ' Every column is declared varchar(250), whatever its DataType.
                    sqlstring = sqlstring & " varchar(250) )"
                Else
                    sqlstring = sqlstring & " varchar(250), "
                End If
            Next columnindex
        Else

            Dim ex As New Exception()
            Throw ex

        End If
        Dim cloneds As New System.Data.DataSet
        aconnection.Open()
        Dim copyds As New System.Data.DataSet               'this dataset only contains our output record.
        Dim adapter As New System.Data.OleDb.OleDbDataAdapter(sqlstring, aconnection)    'adapter is used to run sql statements
        adapter.Fill(copyds)

        Dim aclonedatatable As New System.Data.DataTable
        cloneds.Tables.Add(aclonedatatable)

        Dim Rowindex As Integer
        For Rowindex = 0 To adataset.Tables(0).Rows.Count - 1
            sqlinsertstring = insertsqlstring
            Dim newrow As System.Data.DataRow = cloneds.Tables(0).NewRow
            cloneds.Tables(0).Rows.Add(newrow)

            For columnindex = 0 To adataset.Tables(0).Columns.Count - 1
                If Rowindex = 0 Then
                    ' Columns are added to the empty clone only while the first row is processed.
                    ' A new DataColumn defaults to String, so each value is stored as trimmed
                    ' text. DBNull becomes an empty string through ToString, so nulls are written
                    ' as '' rather than NULL.
                    Dim newcolumn As System.Data.DataColumn = New DataColumn
                    cloneds.Tables(0).Columns.Add(newcolumn)
                End If
                adataset.Tables(0).Rows(Rowindex).Item(columnindex).ToString.Replace("LF", "")
                cloneds.Tables(0).Rows(Rowindex).Item(columnindex) = adataset.Tables(0).Rows(Rowindex).Item(columnindex).ToString.Trim

                If columnindex = adataset.Tables(0).Columns.Count - 1 Then
                    sqlinsertstring = sqlinsertstring + "'" + CStr(cloneds.Tables(0).Rows(Rowindex).Item(columnindex)).Replace("'", "''") + "' ) ;"            'process data rows
                Else
                    sqlinsertstring = sqlinsertstring + "'" + CStr(cloneds.Tables(0).Rows(Rowindex).Item(columnindex)).Replace("'", "''") + "' , "            'process data rows
                End If
            Next columnindex
            columnindex = columnindex - 1
            adapter = New System.Data.OleDb.OleDbDataAdapter(sqlinsertstring, aconnection)
            adapter.Fill(copyds)
        Next Rowindex

        ' MsgBox blocks until it is dismissed, so this method needs an interactive session.
        MsgBox("Exported  Successfully to DBF File.")

        Return True
    End Function
    Public Shared Function ReadBNAtoDataTable(ByVal aMapfilename As String) As DataTable
        Dim mapset As gisTypes.VectorMapSet
        Dim aDatatable As New DataTable
        Dim ii, jj As Integer
        Dim astringary(1) As String

        ReadBNA(mapset, aMapfilename)

        Dim acolumnarray(1, mapset.NumFeatures - 1) As String

        For ii = 0 To 1
            For jj = 0 To mapset.NumFeatures - 1
                ' Row 1 of Featurenames holds the primary names and row 2 the secondary names.
                acolumnarray(ii, jj) = mapset.Featurenames(ii + 1, jj + 1)
            Next
        Next
        aDatatable.Clear()
        aDatatable.Columns.Clear()
        astringary(0) = "Primary"
        astringary(1) = "Secondary"
        DataUtilities.SetBestDataColumns_CR(aDatatable, acolumnarray, astringary, True, "", Nothing)

        For jj = 0 To mapset.NumFeatures - 1
            ' Rows are added in order, so Rows(jj) is always the row just added.
            aDatatable.Rows.Add()
            aDatatable.Rows(jj).Item(0) = mapset.Featurenames(1, jj + 1)
            aDatatable.Rows(jj).Item(1) = mapset.Featurenames(2, jj + 1)
        Next

        Return aDatatable
    End Function
#End Region

#Region "TIFF images"

    Public Shared Sub ReadTiff(ByRef aMapset As gisTypes.RasterMapSet, ByVal aFileName As String)
        ' Open the file for reading:
        Dim aFileStream As New System.IO.FileStream(aFileName, FileMode.Open, FileAccess.Read)
        Dim aBinaryReader As New System.IO.BinaryReader(aFileStream)
        Dim aUtilities As New gisfunctions.ProgrammingUtilities
        Dim ByteAry() As Byte
        Dim ImageFileHeader As String = ""
        Dim ImageFileVersion As Short
        Dim IFDOffset As Integer
        Dim NumberOfEntries As Short
        Dim IFD() As gisTypes.IFD_Entry
        Dim i As Integer

        'read Tiff Header/Tiff Image File header
        ByteAry = aBinaryReader.ReadBytes(2)
        For i = 0 To ByteAry.GetUpperBound(0)
            ImageFileHeader = ImageFileHeader & Chr(ByteAry(i))
        Next
        ByteAry = aBinaryReader.ReadBytes(2)
        ImageFileVersion = System.BitConverter.ToInt16(ByteAry, 0)
        ' The first two bytes give the byte order, and "MM" marks a big-endian file. BitConverter
        ' reads in the machine's order (little-endian on Windows), so every multi-byte field from
        ' an MM file is swapped afterwards. For example, version bytes 00 2A read as 0x2A00 and
        ' swap to 42.
        If ImageFileHeader = "MM" Then
            ImageFileVersion = aUtilities.Big2LitlEndian(ImageFileVersion)
        End If
        ByteAry = aBinaryReader.ReadBytes(4)
        IFDOffset = System.BitConverter.ToInt32(ByteAry, 0)
        If ImageFileHeader = "MM" Then
            IFDOffset = aUtilities.Big2LitlEndian(IFDOffset)
        End If

        'change the position in the file stream so that it is:
        aFileStream.Position = IFDOffset
        ByteAry = aBinaryReader.ReadBytes(2)
        NumberOfEntries = System.BitConverter.ToInt16(ByteAry, 0)
        If ImageFileHeader = "MM" Then
            NumberOfEntries = aUtilities.Big2LitlEndian(NumberOfEntries)
        End If
        ' Entries are stored at 1 to NumberOfEntries and element 0 stays empty. ValueOffset and
        ' ValueOffsetDouble follow the same 1-based rule.
        ReDim IFD(0 To NumberOfEntries)

        'loop through the number of image file directories
        For i = 1 To NumberOfEntries
            'read the the tag
            ByteAry = aBinaryReader.ReadBytes(2)
            IFD(i).Tag = System.BitConverter.ToUInt16(ByteAry, 0)
            If ImageFileHeader = "MM" Then
                IFD(i).Tag = aUtilities.Big2LitlEndian(IFD(i).Tag)
            End If
            ByteAry = aBinaryReader.ReadBytes(2)
            'read the field type
            IFD(i).FieldType = System.BitConverter.ToUInt16(ByteAry, 0)
            If ImageFileHeader = "MM" Then
                IFD(i).FieldType = aUtilities.Big2LitlEndian(IFD(i).FieldType)
            End If
            'read the number of values
            ByteAry = aBinaryReader.ReadBytes(4)
            IFD(i).CountNumValues = System.BitConverter.ToInt32(ByteAry, 0)
            If ImageFileHeader = "MM" Then
                IFD(i).CountNumValues = aUtilities.Big2LitlEndian(IFD(i).CountNumValues)
            End If
            'every value takes at least one byte, so the count cannot exceed the file length
            If IFD(i).CountNumValues < 0 OrElse IFD(i).CountNumValues > aFileStream.Length Then
                Throw New InvalidDataException("Invalid value count in TIFF directory entry.")
            End If
            'setup array for values based on type
            ReDim IFD(i).ValueOffset(0 To IFD(i).CountNumValues)
            'read the value offset or the value itself if it can fit in four bytes
            ByteAry = aBinaryReader.ReadBytes(4)

            Select Case IFD(i).FieldType
                Case 6, 7, 8, 9, 10, 11, 12
                    'do nothing yet for these field types
                Case 1 'BYTE Unsigned integer (8-bit quantity)
                    ' Values sit inside the 4-byte field only when they fit: up to 4 BYTEs or
                    ' ASCII characters, 2 SHORTs or 1 LONG. Larger counts treat the field as an
                    ' absolute file offset. The saved position is restored afterwards so the next
                    ' entry is read from the directory.
                    If IFD(i).CountNumValues > 4 Then
                        Dim TempLoc As Long
                        Dim SeekVal As UInteger
                        Dim j As Integer
                        'get current position
                        TempLoc = aFileStream.Position
                        'save this value and then seek to value:
                        SeekVal = System.BitConverter.ToUInt32(ByteAry, 0)
                        If ImageFileHeader = "MM" Then SeekVal = aUtilities.Big2LitlEndian(SeekVal)
                        'seek to the new location:
                        aFileStream.Position = SeekVal
                        'load the values in the array:
                        For j = 1 To IFD(i).CountNumValues
                            IFD(i).ValueOffset(j) = aBinaryReader.ReadByte
                        Next
                        'now return to our old file position:
                        aFileStream.Position = TempLoc
                    Else
                        Dim j As Integer
                        For j = 1 To IFD(i).CountNumValues
                            IFD(i).ValueOffset(j) = ByteAry(j - 1)
                        Next j
                    End If
                Case 2 'ASCII 8-bit NUL - terminated string
                    If IFD(i).CountNumValues > 4 Then
                        Dim TempLoc As Long
                        Dim SeekVal As UInteger
                        Dim j As Integer

                        'get current position
                        TempLoc = aFileStream.Position
                        'save this value and then seek to value:
                        SeekVal = System.BitConverter.ToUInt32(ByteAry, 0)
                        If ImageFileHeader = "MM" Then SeekVal = aUtilities.Big2LitlEndian(SeekVal)
                        'seek to the new location:
                        aFileStream.Position = SeekVal
                        'load the values in the array:
                        For j = 1 To IFD(i).CountNumValues
                            IFD(i).ValueOffset(j) = aBinaryReader.ReadByte
                        Next
                        'now return to our old file position:
                        aFileStream.Position = TempLoc
                    Else
                        Dim j As Integer
                        For j = 1 To IFD(i).CountNumValues
                            IFD(i).ValueOffset(j) = ByteAry(j - 1)
                        Next j
                    End If

                    'purpose is to convert the value offset array into a string:
                    IFD(i).ValueString = ""
                    Dim k As Integer
                    For k = 1 To IFD(i).CountNumValues
                        IFD(i).ValueString &= Chr(IFD(i).ValueOffset(k))
                    Next

                Case 3 'SHORT Unsigned integer(16 - bit quantity cast to 32 - bit quantity)
                    If IFD(i).CountNumValues > 2 Then
                        Dim TempLoc As Long
                        Dim SeekVal As UInteger
                        Dim j As Integer
                        Dim ReadVal As UInt16
                        'get current position
                        TempLoc = aFileStream.Position
                        'save this value and then seek to value:
                        SeekVal = System.BitConverter.ToUInt32(ByteAry, 0)
                        If ImageFileHeader = "MM" Then SeekVal = aUtilities.Big2LitlEndian(SeekVal)
                        'seek to the new location:
                        aFileStream.Position = SeekVal
                        'load the values in the array:
                        For j = 1 To IFD(i).CountNumValues
                            ByteAry = aBinaryReader.ReadBytes(2)
                            ReadVal = System.BitConverter.ToUInt16(ByteAry, 0)
                            If ImageFileHeader = "MM" Then
                                ReadVal = aUtilities.Big2LitlEndian(ReadVal)
                            End If
                            IFD(i).ValueOffset(j) = ReadVal
                        Next
                        'now return to our old file position:
                        aFileStream.Position = TempLoc
                    Else
                        Dim ReadVal As UInt16
                        ReadVal = System.BitConverter.ToUInt16(ByteAry, 0)
                        If ImageFileHeader = "MM" Then
                            ReadVal = aUtilities.Big2LitlEndian(ReadVal)
                        End If
                        IFD(i).ValueOffset(1) = ReadVal
                        ' Two SHORTs fill the field: the first comes from bytes 0 and 1, the
                        ' second from bytes 2 and 3, and each is swapped on its own for MM.
                        If IFD(i).CountNumValues = 2 Then
                            ReadVal = System.BitConverter.ToUInt16(ByteAry, 2)
                            If ImageFileHeader = "MM" Then
                                ReadVal = aUtilities.Big2LitlEndian(ReadVal)
                            End If
                            IFD(i).ValueOffset(2) = ReadVal
                        End If
                    End If
                Case 4 'LONG Unsigned integer (32-bit quantity)
                    If IFD(i).CountNumValues > 1 Then
                        Dim TempLoc As Long
                        Dim SeekVal As UInteger
                        Dim j As Integer
                        'get current position
                        TempLoc = aFileStream.Position
                        'save this value and then seek to value:
                        SeekVal = System.BitConverter.ToUInt32(ByteAry, 0)
                        If ImageFileHeader = "MM" Then SeekVal = aUtilities.Big2LitlEndian(SeekVal)
                        'seek to the new location:
                        aFileStream.Position = SeekVal
                        'load the values in the array:
                        For j = 1 To IFD(i).CountNumValues
                            ByteAry = aBinaryReader.ReadBytes(4)
                            IFD(i).ValueOffset(j) = System.BitConverter.ToInt32(ByteAry, 0)
                            If ImageFileHeader = "MM" Then
                                IFD(i).ValueOffset(j) = aUtilities.Big2LitlEndian(IFD(i).ValueOffset(j))
                            End If
                        Next
                        'now return to our old file position:
                        aFileStream.Position = TempLoc
                    Else
                        IFD(i).ValueOffset(1) = System.BitConverter.ToInt32(ByteAry, 0)
                        If ImageFileHeader = "MM" Then
                            IFD(i).ValueOffset(1) = aUtilities.Big2LitlEndian(IFD(i).ValueOffset(1))
                        End If
                    End If
                Case 5 'RATIONAL Two LONG's: the first represents the numerator of a fraction; the second, the denominator.

                    ' A RATIONAL is 8 bytes per value, so it never fits in the field, and the
                    ' field is always read as an offset, even for a count of 1. The division is
                    ' done in Double: 72 and 1 give 72.0, a zero denominator gives Infinity, and
                    ' 0/0 gives NaN, with no exception.
                    Dim j As Integer
                    ReDim IFD(i).ValueOffsetDouble(0 To IFD(i).CountNumValues)
                    'get current position
                    Dim TempLoc As Long
                    Dim SeekVal As UInteger
                    Dim ReadVal1, ReadVal2 As UInt32

                    TempLoc = aFileStream.Position
                    'save this value and then seek to value:
                    SeekVal = System.BitConverter.ToUInt32(ByteAry, 0)
                    If ImageFileHeader = "MM" Then SeekVal = aUtilities.Big2LitlEndian(SeekVal)
                    'seek to the new location:
                    aFileStream.Position = SeekVal
                    'load the values in the array:
                    For j = 1 To IFD(i).CountNumValues

                        ByteAry = aBinaryReader.ReadBytes(4)
                        ReadVal1 = System.BitConverter.ToUInt32(ByteAry, 0)
                        If ImageFileHeader = "MM" Then
                            ReadVal1 = aUtilities.Big2LitlEndian(ReadVal1)
                        End If

                        ByteAry = aBinaryReader.ReadBytes(4)
                        ReadVal2 = System.BitConverter.ToUInt32(ByteAry, 0)
                        If ImageFileHeader = "MM" Then
                            ReadVal2 = aUtilities.Big2LitlEndian(ReadVal2)
                        End If

                        IFD(i).ValueOffsetDouble(j) = CDbl(ReadVal1) / CDbl(ReadVal2)

                    Next

                    'now return to our old file position:
                    aFileStream.Position = TempLoc

            End Select
        Next

    End Sub

#End Region

End Class
