''' <summary>
''' Index of each data type in a data grid's type combo box.
''' </summary>
Public Class DataGridComboDictionary

    Public Enum DataTypeIndexEnum
        StringType = SupportedInFieldDataTypes.db_Text
        IntegerType = SupportedInFieldDataTypes.db_integer
        SingleType = SupportedInFieldDataTypes.db_single
    End Enum

End Class
