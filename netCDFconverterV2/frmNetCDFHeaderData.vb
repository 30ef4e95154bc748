''' <summary>
''' Declares a public class whose body holds no members or logic.
''' </summary>
Public Class frmNetCDFHeaderData

End Class
