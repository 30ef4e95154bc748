''' <summary>
''' The field types that ProgrammingUtilities.GetDataTypeInStringArray_CR and _RC estimate for a
''' column of text values. The numbers match DataGridComboDictionary.DataTypeIndexEnum, which
''' DataUtilities compares them with.
''' </summary>
Public Enum SupportedInFieldDataTypes
    db_Text = 0
    db_integer = 1
    db_single = 2
End Enum
