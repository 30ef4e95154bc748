' Builds and combines ADO.NET DataTables for map attribute data: typed schemas inferred from
' two-dimensional string arrays, inner and left joins of two tables on one or more key columns,
' and extraction of a numeric column into a one-based Double array. The single-column and
' name-based join overloads only wrap their keys into arrays and forward to the array-based
' InnerJoin or LeftJoin. JoinAttributeTableToMapTable reads a .bna or .shp map's attribute table
' and an attribute file, then left-joins them by column name. ReadMapDataColumnToArray builds on
' it, picks the value column and passes the table to ReadDataColumnToArray. All members are Shared
' and keep no state between calls.
Option Explicit On
#Region " Imports "

Imports System
Imports System.Data
Imports System.Collections.Generic

#End Region

Public Class DataUtilities

#Region " Public Methods to create and manage DataTable object "

    ''' <summary>
    ''' Rebuilds the schema of adatatable from a string array whose first dimension indexes columns.
    ''' Each column is named from columnnames at the same index and typed String, Int32 or Double
    ''' from the estimate of ProgrammingUtilities.GetDataTypeInStringArray_CR. A column whose name
    ''' equals SpecificColumnName gets SpecificDataType instead. Any estimate other than StringType
    ''' or IntegerType becomes Double.
    ''' </summary>
    Public Shared Sub SetBestDataColumns_CR(ByRef adatatable As DataTable, ByVal valuesarray(,) As String, ByVal columnnames() As String, ByVal zerobased As Boolean, Optional ByVal SpecificColumnName As String = "", Optional ByVal SpecificDataType As System.Type = Nothing)

        'Set Best Data Columns
        adatatable.Clear()
        ' Rows are cleared and then all columns, so the table holds no data and each column's
        ' DataType can still be assigned below; DataColumn.DataType cannot be changed once the
        ' column holds data.
        adatatable.Columns.Clear()
        Dim cIndex, friesindex, firstestimateddatatype As Integer

        'If ZeroBased then valuesarray column count and columnnames count should be same
        If zerobased = True Then
            'Add columns. Note Count of columnname array length equals count of string(,)values array
            For cIndex = 0 To valuesarray.GetUpperBound(0)
                'Add column to add to end of values
                adatatable.Columns.Add(columnnames(cIndex))
                ' An empty SpecificColumnName turns the override off, so every column is
                ' estimated; when given, it takes effect only on a column whose name equals it
                ' exactly.
                If (SpecificColumnName <> "") Then
                    If (SpecificColumnName = columnnames(cIndex)) Then
                        ' The given type replaces the estimate for this one column, and its values
                        ' are not inspected.
                        adatatable.Columns(cIndex).DataType = SpecificDataType
                    Else
                        ' The estimator receives the whole array and the column index; in the
                        ' zero-based branch that index is also the position of the column just
                        ' added.
                        firstestimateddatatype = ProgrammingUtilities.GetDataTypeInStringArray_CR(valuesarray, cIndex)
                        If firstestimateddatatype = DataGridComboDictionary.DataTypeIndexEnum.StringType Then
                            adatatable.Columns(cIndex).DataType = Type.GetType("System.String")
                        ElseIf firstestimateddatatype = DataGridComboDictionary.DataTypeIndexEnum.IntegerType Then
                            adatatable.Columns(cIndex).DataType = Type.GetType("System.Int32")
                        Else 'If firstestimateddatatype = DataGridComboDictionary.DataTypeIndexEnum.SingleType or LongType or DoubleType then
                            adatatable.Columns(cIndex).DataType = Type.GetType("System.Double")
                        End If
                    End If
                Else
                    ' Same three-way mapping as the override branch: StringType to String,
                    ' IntegerType to Int32, anything else to Double.
                    friesindex = ProgrammingUtilities.GetDataTypeInStringArray_CR(valuesarray, cIndex)
                    If friesindex = DataGridComboDictionary.DataTypeIndexEnum.StringType Then
                        adatatable.Columns(cIndex).DataType = Type.GetType("System.String")
                    ElseIf friesindex = DataGridComboDictionary.DataTypeIndexEnum.IntegerType Then
                        adatatable.Columns(cIndex).DataType = Type.GetType("System.Int32")
                    Else 'If friesindex = DataGridComboDictionary.DataTypeIndexEnum.SingleType or LongType or DoubleType then
                        adatatable.Columns(cIndex).DataType = Type.GetType("System.Double")
                    End If
                End If
            Next
        Else
            'Add columns. Note Count of columnname array length equals count of string(,)values array
            For cIndex = 1 To valuesarray.GetUpperBound(0)
                'Add column to add to end of values
                adatatable.Columns.Add(columnnames(cIndex))

                ' With zerobased False, index 0 of the array's first dimension and of columnnames
                ' is skipped, and array index cIndex maps to table column cIndex - 1. Example: an
                ' upper bound of 3 reads array columns 1, 2 and 3 with names columnnames(1) to
                ' columnnames(3), giving table columns 0, 1 and 2.
                If (SpecificColumnName <> "") Then
                    If (SpecificColumnName = columnnames(cIndex)) Then
                        ' Columns.Add appends, so in this one-based branch the column just added
                        ' sits at cIndex - 1.
                        adatatable.Columns(cIndex - 1).DataType = SpecificDataType
                    Else
                        firstestimateddatatype = ProgrammingUtilities.GetDataTypeInStringArray_CR(valuesarray, cIndex)
                        If firstestimateddatatype = DataGridComboDictionary.DataTypeIndexEnum.StringType Then
                            adatatable.Columns(cIndex - 1).DataType = Type.GetType("System.String")
                        ElseIf firstestimateddatatype = DataGridComboDictionary.DataTypeIndexEnum.IntegerType Then
                            adatatable.Columns(cIndex - 1).DataType = Type.GetType("System.Int32")
                        Else 'If firstestimateddatatype = DataGridComboDictionary.DataTypeIndexEnum.SingleType or LongType or DoubleType then
                            adatatable.Columns(cIndex - 1).DataType = Type.GetType("System.Double")
                        End If
                    End If
                Else
                    friesindex = ProgrammingUtilities.GetDataTypeInStringArray_CR(valuesarray, cIndex)
                    If friesindex = DataGridComboDictionary.DataTypeIndexEnum.StringType Then
                        adatatable.Columns(cIndex - 1).DataType = Type.GetType("System.String")
                    ElseIf friesindex = DataGridComboDictionary.DataTypeIndexEnum.IntegerType Then
                        adatatable.Columns(cIndex - 1).DataType = Type.GetType("System.Int32")
                    Else 'If friesindex = DataGridComboDictionary.DataTypeIndexEnum.SingleType or LongType or DoubleType then
                        adatatable.Columns(cIndex - 1).DataType = Type.GetType("System.Double")
                    End If
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Same schema building as SetBestDataColumns_CR, except that the array's second dimension
    ''' indexes columns, the estimate comes from GetDataTypeInStringArray_RC, and there is no
    ''' per-column type override. With zerobased False, array column 1 becomes table column 0 and
    ''' columnnames(0) is not read.
    ''' </summary>
    Public Shared Sub SetBestDataColumns_RC(ByRef adatatable As DataTable, ByVal valuesarray(,) As String, ByVal columnnames() As String, ByVal zerobased As Boolean)
        'Set Best Data Columns
        adatatable.Clear()
        adatatable.Columns.Clear()
        Dim cIndex As Integer, firstestimateddatatype As Integer

        'If ZeroBased then valuesarray column count and columnnames count should be same
        If zerobased = True Then
            'Add columns. Note Count of columnname array length equals count of string(,)values array
            For cIndex = 0 To valuesarray.GetUpperBound(1)
                'Add column to add to end of values
                adatatable.Columns.Add(columnnames(cIndex))
                ' Each estimate maps StringType to String, IntegerType to Int32 and any other
                ' result to Double.
                firstestimateddatatype = ProgrammingUtilities.GetDataTypeInStringArray_RC(valuesarray, cIndex)
                If firstestimateddatatype = DataGridComboDictionary.DataTypeIndexEnum.StringType Then
                    adatatable.Columns(cIndex).DataType = Type.GetType("System.String")
                ElseIf firstestimateddatatype = DataGridComboDictionary.DataTypeIndexEnum.IntegerType Then
                    adatatable.Columns(cIndex).DataType = Type.GetType("System.Int32")
                Else 'If firstestimateddatatype = DataGridComboDictionary.DataTypeIndexEnum.SingleType or LongType or DoubleType then
                    adatatable.Columns(cIndex).DataType = Type.GetType("System.Double")
                End If
            Next
        Else
            'Add columns. Note Count of columnname array length equals count of string(,)values array
            For cIndex = 1 To valuesarray.GetUpperBound(1)
                'Add column to add to end of values
                adatatable.Columns.Add(columnnames(cIndex))
                ' Array column cIndex fills table column cIndex - 1, as in the one-based branch of
                ' SetBestDataColumns_CR.
                firstestimateddatatype = ProgrammingUtilities.GetDataTypeInStringArray_RC(valuesarray, cIndex)
                If firstestimateddatatype = DataGridComboDictionary.DataTypeIndexEnum.StringType Then
                    adatatable.Columns(cIndex - 1).DataType = Type.GetType("System.String")
                ElseIf firstestimateddatatype = DataGridComboDictionary.DataTypeIndexEnum.IntegerType Then
                    adatatable.Columns(cIndex - 1).DataType = Type.GetType("System.Int32")
                Else 'If firstestimateddatatype = DataGridComboDictionary.DataTypeIndexEnum.SingleType or LongType or DoubleType then
                    adatatable.Columns(cIndex - 1).DataType = Type.GetType("System.Double")
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Wraps each key column in a one-element array for the array-based InnerJoin. Keys are matched
    ''' there by ColumnName against copies of the tables, so only the names of these columns are
    ''' used.
    ''' </summary>
    Public Shared Function InnerJoin(ByVal first As DataTable, ByVal second As DataTable, ByVal firstJoinColumn As DataColumn, ByVal secondJoinColumn As DataColumn) As DataTable
        Return InnerJoin(first, second, New DataColumn() {firstJoinColumn}, New DataColumn() {secondJoinColumn})
    End Function

    ''' <summary>
    ''' Column lookup by name returns Nothing for an unknown name, and the array-based InnerJoin
    ''' then fails when it reads that column's ColumnName.
    ''' </summary>
    Public Shared Function InnerJoin(ByVal first As DataTable, ByVal second As DataTable, ByVal firstJoinColumn As String, ByVal secondJoinColumn As String) As DataTable
        Return InnerJoin(first, second, New DataColumn() {first.Columns(firstJoinColumn)}, New DataColumn() {second.Columns(secondJoinColumn)})
    End Function

    ''' <summary>
    ''' Single-key left join that passes Nothing for outColumns.
    ''' </summary>
    Public Shared Function LeftJoin(ByVal first As DataTable, ByVal second As DataTable, ByVal firstJoinColumn As DataColumn, ByVal secondJoinColumn As DataColumn) As DataTable
        Return LeftJoin(first, second, New DataColumn() {firstJoinColumn}, New DataColumn() {secondJoinColumn}, Nothing)
    End Function

    Public Shared Function LeftJoin(ByVal first As DataTable, ByVal second As DataTable, ByVal firstJoinColumn As String, ByVal secondJoinColumn As String) As DataTable
        Return LeftJoin(first, second, New DataColumn() {first.Columns(firstJoinColumn)}, New DataColumn() {second.Columns(secondJoinColumn)}, Nothing)
    End Function

    ''' <summary>
    ''' Two-part key: Table1JoinColumn1 pairs with Table2JoinColumn1, and Table1JoinColumn2 with
    ''' Table2JoinColumn2. A second-table row matches only when both of its values equal the
    ''' first-table row's values.
    ''' </summary>
    Public Shared Function LeftJoin(ByVal first As DataTable, ByVal second As DataTable, ByVal Table1JoinColumn1 As String, ByVal Table2JoinColumn1 As String, ByVal Table1JoinColumn2 As String, ByVal Table2JoinColumn2 As String) As DataTable
        Return LeftJoin(first, second, New DataColumn() {first.Columns(Table1JoinColumn1), first.Columns(Table1JoinColumn2)}, New DataColumn() {second.Columns(Table2JoinColumn1), second.Columns(Table2JoinColumn2)}, Nothing)
    End Function

#End Region

#Region " Public Methods to Join tables "

    ''' <summary>
    ''' Returns a new table named "Join" with one row for each pair of a first row and a matching
    ''' second row, holding the first row's values followed by the second row's. First rows with no
    ''' match produce nothing. A first row matching several second rows produces one row per match.
    ''' Keys pair up by position, so both key arrays need the same length and matching column types
    ''' for the DataRelation to be built.
    ''' </summary>
    Public Shared Function InnerJoin(ByVal first As DataTable, ByVal second As DataTable, ByVal firstJoinColumns() As DataColumn, ByVal secondJoinColumns() As DataColumn) As DataTable
        Dim table As DataTable = New DataTable("Join")
        Dim set_Renamed As DataSet = New DataSet
        ' A DataTable can belong to only one DataSet, so copies are added; the relation is then
        ' built on the copies and the caller's tables are not attached to set_Renamed.
        set_Renamed.Tables.AddRange(New DataTable() {first.Copy, second.Copy})
        Dim firstcolumns(firstJoinColumns.Length - 1) As DataColumn
        Dim i As Integer
        For i = 0 To firstcolumns.Length - 1
            ' Key columns are resolved by name on the copies, because the relation must use
            ' columns of tables inside set_Renamed.
            firstcolumns(i) = set_Renamed.Tables(0).Columns(firstJoinColumns(i).ColumnName)
        Next
        Dim secondcolumns(secondJoinColumns.Length - 1) As DataColumn
        For i = 0 To secondcolumns.Length - 1
            secondcolumns(i) = set_Renamed.Tables(1).Columns(secondJoinColumns(i).ColumnName)
        Next
        Dim relation As DataRelation
        ' createConstraints is False, so no unique or foreign key constraint is created; duplicate
        ' keys in first and unmatched keys in second are both accepted.
        relation = New DataRelation(String.Empty, firstcolumns, secondcolumns, False)
        set_Renamed.Relations.Add(relation)
        ' Output columns are all of first's in order, then all of second's, so the concatenated
        ' ItemArrays below line up position for position.
        For i = 0 To first.Columns.Count - 1
            table.Columns.Add(first.Columns(i).ColumnName, _
                first.Columns(i).DataType)
        Next
        For i = 0 To second.Columns.Count - 1
            If Not table.Columns.Contains(second.Columns(i).ColumnName) Then
                table.Columns.Add(second.Columns(i).ColumnName, second.Columns(i).DataType)
            Else
                ' A second-table name already present gets the suffix "_Second"; for example, ID
                ' in both tables gives output columns ID and ID_Second.
                table.Columns.Add(second.Columns(i).ColumnName & "_Second", second.Columns(i).DataType)
            End If
        Next
        ' BeginLoadData suspends notifications, index maintenance and constraints until
        ' EndLoadData, for the bulk load that follows.
        table.BeginLoadData()
        Dim firstRow, secondRow As DataRow
        Dim rows() As DataRow
        For Each firstRow In set_Renamed.Tables(0).Rows
            rows = firstRow.GetChildRows(relation)
            If Not rows Is Nothing AndAlso rows.Length > 0 Then
                Dim fields1(), fields2(), fields3() As Object
                fields1 = firstRow.ItemArray
                For Each secondRow In rows
                    fields2 = secondRow.ItemArray
                    ' fields3 holds fields1.Length + fields2.Length items; for example, 2 first
                    ' columns and 3 second columns give 5 elements, with second's values starting
                    ' at index 2.
                    ReDim fields3(fields1.Length + fields2.Length - 1)
                    Array.Copy(fields1, 0, fields3, 0, fields1.Length)
                    Array.Copy(fields2, 0, fields3, fields1.Length, fields2.Length)
                    ' With True the row is stored as Unchanged. The output table has no primary
                    ' key, so LoadDataRow finds no existing row to update and appends a new one.
                    table.LoadDataRow(fields3, True)
                Next
            End If
        Next
        table.EndLoadData()
        set_Renamed = Nothing
        Return table
    End Function

    ''' <summary>
    ''' LeftJoin Two Data Tables
    ''' </summary>
    ''' <param name="first">First Data Table</param>
    ''' <param name="second">Second Data Table</param>
    ''' <param name="firstJoinColumns">column or columns in first DataTable</param>
    ''' <param name="secondJoinColumns">column or columns in second DataTable</param>
    ''' <param name="outColumns">columns from DataTables 1 and 2.</param>
    ''' <returns>Returns a DataTable</returns>
    Public Shared Function LeftJoin(ByVal first As DataTable, ByVal second As DataTable, ByVal firstJoinColumns() As DataColumn, ByVal secondJoinColumns() As DataColumn, Optional ByVal outColumns() As DataColumn = Nothing) As DataTable
        ' Every row of first yields exactly one output row. Values from the first matching second
        ' row are copied in, and unmatched rows leave the second-table columns DBNull. Clashing
        ' second-table names get a trailing underscore rather than "_Second".
        Dim table As DataTable = New DataTable("Join")
        Dim set_Renamed As DataSet = New DataSet
        set_Renamed.Tables.AddRange(New DataTable() {first.Copy, second.Copy})
        Dim firstcolumns(firstJoinColumns.Length - 1) As DataColumn
        Dim ColumnsMap(,) As Integer
        Dim ColumnsMapSecond(,) As Integer
        Dim i As Integer
        For i = 0 To firstcolumns.Length - 1
            firstcolumns(i) = set_Renamed.Tables(0).Columns(firstJoinColumns(i).ColumnName)
        Next
        Dim secondcolumns(secondJoinColumns.Length - 1) As DataColumn
        For i = 0 To secondcolumns.Length - 1
            secondcolumns(i) = set_Renamed.Tables(1).Columns(secondJoinColumns(i).ColumnName)
        Next
        Dim relation As DataRelation
        ' The relation is named so that GetChildRows can find it by name below and
        ' Relations.Remove can drop it at the end; as in InnerJoin, no constraints are created.
        relation = New DataRelation("RELATIONSHIP_", firstcolumns, secondcolumns, False)
        set_Renamed.Relations.Add(relation)
        Dim Table1Index(first.Columns.Count - 1) As Integer
        Dim Table2Index(second.Columns.Count - 1) As Integer
        Dim ArraySize As Integer = 0
        Dim ArraySize2 As Integer = 0
        For i = 0 To first.Columns.Count - 1
            table.Columns.Add(first.Columns(i).ColumnName, first.Columns(i).DataType)

            'ColumnsMap(1,x) = Output column index
            'ColumnsMap(2,x) = 1 or 2: Indicates if the column originally came from 1st or 2nd table.
            'ColumnsMap(3,x) = Index of the column in its source table.
            ReDim Preserve ColumnsMap(3, ArraySize)
            ' ColumnsMap entries start at index 1 of the first dimension, leaving index 0 unset.
            ' Entries are indexed (field, column) because ReDim Preserve may only grow the last
            ' dimension.
            ColumnsMap(1, ArraySize) = table.Columns.Count - 1
            ColumnsMap(2, ArraySize) = 1
            ColumnsMap(3, ArraySize) = i

            ArraySize = ArraySize + 1

        Next
        For i = 0 To second.Columns.Count - 1

            If Not table.Columns.Contains(second.Columns(i).ColumnName) Then
                table.Columns.Add(second.Columns(i).ColumnName, second.Columns(i).DataType)
            Else
                ' Example: first columns ID, Name and second columns ID, Pop give output columns
                ' ID, Name, ID_, Pop.
                table.Columns.Add(second.Columns(i).ColumnName & "_", second.Columns(i).DataType)
            End If
            'ColumnsMap(1,x) = Output column index
            'ColumnsMap(2,x) = 1 or 2: Indicates if the column originally came from 1st or 2nd table.
            'ColumnsMap(3,x) = Index of the column in its source table.
            ReDim Preserve ColumnsMap(3, ArraySize)
            ColumnsMap(1, ArraySize) = table.Columns.Count - 1
            ColumnsMap(2, ArraySize) = 2
            ColumnsMap(3, ArraySize) = i

            ArraySize = ArraySize + 1
            'To check whether we have a second match in the second table.
            ReDim Preserve ColumnsMapSecond(3, ArraySize2)
            ' ColumnsMapSecond gets one entry per second-table column, indexed by that column's
            ' ordinal; in the example above, entry 0 holds output index 2 (ID_) and entry 1 holds
            ' 3 (Pop).
            ColumnsMapSecond(1, ArraySize2) = table.Columns.Count - 1
            ColumnsMapSecond(2, ArraySize2) = 2
            ColumnsMapSecond(3, ArraySize2) = i
            ArraySize2 = ArraySize2 + 1


        Next

        Dim firstRow, secondRow, joinRow As DataRow
        Dim DataColumnCurrent As DataColumn

        Dim rows() As DataRow

        For Each firstRow In set_Renamed.Tables(0).Rows
            ' NewRow starts each column at its default value, DBNull here, which is what stays in
            ' the second-table columns when no match is found.
            joinRow = table.NewRow
            'For each row in the 1st table, make a matching row in the 1st table of the output.

            'Start with loop on columns in the first table.
            For Each DataColumnCurrent In set_Renamed.Tables(0).Columns
                ' First-table values are copied by name, which works because the first table's
                ' columns were added to the output without renaming.
                joinRow.Item(DataColumnCurrent.ColumnName) = firstRow.Item(DataColumnCurrent.ColumnName)
            Next

            rows = firstRow.GetChildRows("RELATIONSHIP_")
            If rows.Length <> 0 Then
                ' Only the first child row is joined and any further matches are dropped, so the
                ' result has as many rows as first, in first's row order.
                secondRow = rows(0)
                If Not IsNothing(secondRow) Then
                    'Start loop on columns in 2nd table.
                    For Each DataColumnCurrent In set_Renamed.Tables(1).Columns
                        ' ColumnsMapSecond(1, i) is the output column of second-table column i, so a
                        ' renamed column (trailing underscore) gets its value and the first-table
                        ' column of the same name keeps its own.
                        joinRow.Item(ColumnsMapSecond(1, DataColumnCurrent.Ordinal)) = secondRow.Item(DataColumnCurrent.Ordinal)
                    Next
                End If
            End If
            table.Rows.Add(joinRow)
        Next
        ' The relation lives only in the local DataSet; the returned table was built separately
        ' and does not depend on it.
        set_Renamed.Relations.Remove("RELATIONSHIP_")
        Return table

    End Function

    ''' <summary>
    ''' Reads the attribute table of a .bna or .shp map and left-joins an attribute table read from
    ''' a .csv, .dbf or .xls file, matching aVectorColumnName in the map table to aJoinColumnName.
    ''' The join happens only when aJoinColumnName and aJoinDataFile are non-empty and the file
    ''' exists. Extensions are compared case-insensitively. In every other case the result is the
    ''' empty DataTable created below, not the map's own table.
    ''' </summary>
    Public Shared Function JoinAttributeTableToMapTable(ByVal aVectorFile As String, ByVal aJoinDataFile As String, ByVal aVectorColumnName As String, ByVal aJoinColumnName As String) As DataTable
        'Reads a vector file and returns its Data Table

        'Defaults
        Dim map As gisTypes.VectorMapSet
        Dim mapTable As New DataTable
        Dim mapdatatable As DataTable
        Dim attributeDataTable As DataTable
        Dim dataColumnType As System.Type

        If System.IO.Path.GetExtension(aVectorFile).ToLower = ".bna" Then
            ' Geometry is read into map, but only the attribute table read next feeds the result.
            MapIO.ReadBNA(map, aVectorFile)
            'Attempt to join attribute table if user requested.
            If aJoinColumnName <> "" And aJoinDataFile <> "" And System.IO.File.Exists(aJoinDataFile) Then
                Dim dataAttributeTable As New DataTable
                attributeDataTable = New DataTable
                mapdatatable = MapIO.ReadBNAtoDataTable(aVectorFile)
                mapdatatable.TableName = "MapTable"

                ' An extension other than these three leaves attributeDataTable as the empty table
                ' created above.
                If System.IO.Path.GetExtension(aJoinDataFile).ToLower = ".csv" Then
                    ' For a .bna map the CSV is read with an empty key column name and no type,
                    ' unlike the .shp branch.
                    attributeDataTable = MapIO.ReadDataTables.ReadCSVtoDataTable(aJoinDataFile, "", Nothing)
                    attributeDataTable.TableName = "AttributesTable"
                ElseIf System.IO.Path.GetExtension(aJoinDataFile).ToLower = ".dbf" Then
                    attributeDataTable = MapIO.ReadDataTables.ReadDBFtoDataTable(aJoinDataFile)
                    attributeDataTable.TableName = "AttributesTable"
                ElseIf System.IO.Path.GetExtension(aJoinDataFile).ToLower = ".xls" Then
                    attributeDataTable = MapIO.ReadDataTables.ReadXLStoDataTable(aJoinDataFile)
                    attributeDataTable.TableName = "AttributesTable"
                End If

                'Attempt to Join Data
                Dim dataJoined As New DataUtilities

                ' LeftJoin keeps every map table row, so the output has one row per row of
                ' mapdatatable, in the same order.
                mapTable = DataUtilities.LeftJoin(mapdatatable, attributeDataTable, aVectorColumnName, aJoinColumnName)

            End If

        ElseIf System.IO.Path.GetExtension(aVectorFile).ToLower = ".shp" Then
            MapIO.ReadShapefile(map, aVectorFile)
            If aJoinColumnName.ToLower <> "" And aJoinDataFile <> "" And System.IO.File.Exists(aJoinDataFile) Then

                Dim dataAttributeTable As New DataTable
                attributeDataTable = New DataTable
                mapdatatable = MapIO.ReadShapefileTable(aVectorFile)
                mapdatatable.TableName = "MapTable"
                ' The map key column's DataType goes to the CSV reader along with aJoinColumnName;
                ' matching types matter because a DataRelation cannot be built between key columns
                ' of different types.
                dataColumnType = mapdatatable.Columns(aVectorColumnName).DataType

                If System.IO.Path.GetExtension(aJoinDataFile).ToLower = ".csv" Then
                    attributeDataTable = MapIO.ReadDataTables.ReadCSVtoDataTable(aJoinDataFile, aJoinColumnName, dataColumnType)
                    attributeDataTable.TableName = "AttributesTable"
                ElseIf System.IO.Path.GetExtension(aJoinDataFile).ToLower = ".dbf" Then
                    attributeDataTable = MapIO.ReadDataTables.ReadDBFtoDataTable(aJoinDataFile)
                    attributeDataTable.TableName = "AttributesTable"
                ElseIf System.IO.Path.GetExtension(aJoinDataFile).ToLower = ".xls" Then
                    attributeDataTable = MapIO.ReadDataTables.ReadXLStoDataTable(aJoinDataFile)
                    attributeDataTable.TableName = "AttributesTable"
                End If

                'Attempt to Join Data
                Dim dataJoined As New DataUtilities

                mapTable = DataUtilities.LeftJoin(mapdatatable, attributeDataTable, aVectorColumnName, aJoinColumnName)
            End If
        End If

        Return mapTable

    End Function

#End Region

#Region " Public Methods to read a column into an array "
    ''' <summary>
    ''' Returns a one-based array: values(0) stays 0 and row r goes to values(r + 1). DBNull and any
    ''' String value become missingvalue, so a String column yields missingvalue for every row, even
    ''' for numeric text. Other values are converted with CDbl.
    ''' </summary>
    Public Shared Function ReadDataColumnToArray(ByVal adatatable As DataTable, ByVal aselectedColumnName As String, ByVal missingvalue As Integer) As Double()
        Dim c_Index As Integer
        Dim r_Index As Integer
        Dim mapColumn As DataColumn
        Dim values() As Double
        'Parse Data Column for variable
        ' Currently assumes only one column of data needed from valuesa string array
        'Also appends variable as column header
        mapColumn = adatatable.Columns(aselectedColumnName)
        'Find the column index
        c_Index = adatatable.Columns.IndexOf(aselectedColumnName)
        Dim rowcount As Integer = adatatable.Rows.Count
        ' ReDim sets the upper bound to rowcount, giving rowcount + 1 elements; for example, 3
        ' rows give indices 0 to 3 with data in 1 to 3, and an empty table gives a single element,
        ' 0.
        ReDim values(rowcount)
        Dim ivalue As Object

        For r_Index = 0 To rowcount - 1
            ivalue = adatatable.Rows(r_Index).Item(c_Index)
            If ivalue.Equals(System.DBNull.Value) Then
                values(r_Index + 1) = missingvalue
            Else
                If ivalue.GetType.Equals(GetType(System.String)) Then
                    values(r_Index + 1) = missingvalue
                Else
                    values(r_Index + 1) = CDbl(ivalue)
                End If
            End If
        Next
        ReadDataColumnToArray = values
    End Function

    ''' <summary>
    ''' Loads the map's attribute table, optionally joined with an attribute file, and returns one
    ''' of its columns through ReadDataColumnToArray, with the same one-based layout and
    ''' missingvalue handling.
    ''' </summary>
    Public Shared Function ReadMapDataColumnToArray(ByVal vectorfile As String, ByVal aColumnName As String, Optional ByVal aJoinDataFile As String = "", Optional ByVal aJoinColumnName As String = "", Optional ByVal aJoinedValueColumnName As String = "", Optional ByVal missingvalue As Integer = 0) As Double()
        Dim progUtil As New ProgrammingUtilities
        Dim map As gisTypes.VectorMapSet
        Dim mapTable As New DataTable
        If System.IO.Path.GetExtension(vectorfile).ToLower = ".bna" Then

            MapIO.ReadBNA(map, vectorfile)
            'Attempt to join attribute table if user requested.
            If (aJoinColumnName <> "" And aJoinDataFile <> "" And aJoinedValueColumnName <> "" And System.IO.File.Exists(aJoinDataFile)) Then
                'Joins attribute table to vector file
                mapTable = JoinAttributeTableToMapTable(vectorfile, aJoinDataFile, aColumnName, aJoinColumnName)
            Else
                mapTable = MapIO.ReadBNAtoDataTable(vectorfile)
            End If

        ElseIf System.IO.Path.GetExtension(vectorfile).ToLower = ".shp" Then
            MapIO.ReadShapefile(map, vectorfile)

            ' Unlike the .bna condition, this one does not require aJoinedValueColumnName; when it
            ' is empty, the value column falls back to the table's first column below.
            If (aJoinColumnName.ToLower <> "" And aJoinDataFile <> "" And System.IO.File.Exists(aJoinDataFile)) Then
                'Joins attribute table to vector file
                mapTable = JoinAttributeTableToMapTable(vectorfile, aJoinDataFile, aColumnName, aJoinColumnName)
            Else
                mapTable = MapIO.ReadShapefileTable(vectorfile)
            End If

        End If

        'After this section, mapTable is a datatable with joined attribute data. Now perform data parsing.
        'Now analyze the data:
        Dim dataColumn As String
        If aJoinColumnName = "" Then
            dataColumn = aColumnName
        Else
            dataColumn = aJoinedValueColumnName
        End If
        If dataColumn = "" Then
            ' The fallback takes the column at ordinal 0 whenever the chosen name is empty.
            dataColumn = mapTable.Columns.Item(0).ColumnName
        End If
        'Now replace named column with column index
        ReadMapDataColumnToArray = ReadDataColumnToArray(mapTable, dataColumn, missingvalue)
    End Function


#End Region

End Class
