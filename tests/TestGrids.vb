''' <summary>
''' Small helpers for tests that need raster files on disk.
''' </summary>
Public Module TestGrids

    ''' <summary>Makes a new empty folder under the temp folder and returns its path.</summary>
    Public Function NewTempDir() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "gistest_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>
    ''' Writes data to dir/name and the header lines to the same name with the extension .hdr.
    ''' Returns the path of the data file.
    ''' </summary>
    Public Function WriteGrid(ByVal dir As String, ByVal name As String, ByVal data As Byte(), ByVal ParamArray hdrLines As String()) As String
        Dim f As String = Path.Combine(dir, name)
        File.WriteAllBytes(f, data)
        File.WriteAllLines(Path.ChangeExtension(f, ".hdr"), hdrLines)
        Return f
    End Function

End Module

''' <summary>
''' Gives each test of a class that inherits it a new empty folder, dir, deleted after the test.
''' </summary>
Public MustInherit Class TempDirTest
    Implements IDisposable

    Protected ReadOnly dir As String = NewTempDir()

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

End Class

''' <summary>Compares doubles rounded to the given number of decimal digits.</summary>
Public Class RoundedComparer
    Implements IEqualityComparer(Of Double)
    Private ReadOnly digits As Integer
    Public Sub New(ByVal digits As Integer)
        Me.digits = digits
    End Sub
    Public Overloads Function Equals(ByVal x As Double, ByVal y As Double) As Boolean Implements IEqualityComparer(Of Double).Equals
        Return Math.Round(x - y, digits) = 0
    End Function
    Public Overloads Function GetHashCode(ByVal obj As Double) As Integer Implements IEqualityComparer(Of Double).GetHashCode
        Return 0
    End Function
End Class
