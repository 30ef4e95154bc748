' Shows a conversion form chosen by the first command-line argument, or a general form when there
' are no arguments. "exportfromgeoclim" needs two more arguments: a time interval and the path of
' a file that lists data files. Its form opens only if that list file exists.
Imports System.IO

Public Module MainModule


    ''' <summary>
    ''' Periods run from shortest to longest, numbered upward from 1.
    ''' </summary>
    Public Enum dataduration
        second = 1
        minute = 2
        hour = 3
        day = 4
        pentad = 5
        week = 6
        dekad = 7
        month = 8
        year = 9
        decade = 10
        century = 11
        millenium = 12
    End Enum

    <STAThread()>
    Public Sub Main(ByVal CommandArguments() As String)
        If IsNothing(CommandArguments) Or CommandArguments.Length = 0 Then
            Dim frm As New frmMainAll
            frm.ShowDialog()
        Else
            If CommandArguments(0) = "bil2netcdf" Then
                Dim frm As New frmNetCDFfromBil_ManyNetCDF
                frm.ShowDialog()
            End If
            If CommandArguments(0) = "netcdf2bil" Then
                Dim frm As New frmNetCDFtoBil_ManyNetCDF
                frm.ShowDialog()
            End If
            If CommandArguments(0) = "exportfromgeoclim" Then
                ' An upper bound below 2 means fewer than three arguments; for example,
                ' "exportfromgeoclim dekad" has upper bound 1 and is rejected.
                If CommandArguments.GetUpperBound(0) < 2 Then
                    MsgBox("Error in exporting GeoCLIM data to netCDF format")
                    Exit Sub
                End If
                Dim frm As New frmNetCDFfromBil_GeoCLIM
                ' Only "dekad" or "month", in any letter case, set TimeInterval; any other value
                ' leaves it untouched.
                If CommandArguments(1).ToLower = "dekad" Then
                    frm.TimeInterval = "dekad"
                ElseIf CommandArguments(1).ToLower = "month" Then
                    frm.TimeInterval = "month"
                End If
                frm.FileWithListOfFiles = CommandArguments(2)

                If File.Exists(frm.FileWithListOfFiles) Then
                    frm.ShowDialog()
                Else
                    MsgBox("Error in exporting GeoCLIM data to netCDF format. The system file list of data files was not found")
                End If

            Else

            End If
        End If

    End Sub

End Module
