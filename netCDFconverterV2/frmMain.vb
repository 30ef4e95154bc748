''' <summary>
''' Offers two conversion dialogs, frmNetCDFtoBil_ManyNetCDF and frmNetCDFfromBil_ManyNetCDF, each
''' opened modally and disposed by its Using block once closed, so every click builds a new
''' instance.
''' </summary>
Public Class frmMain

    Private Sub btnnetcdf2bil_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnnetcdf2bil.Click

        Using f As New frmNetCDFtoBil_ManyNetCDF
            f.ShowDialog()
        End Using

    End Sub

    Private Sub btnbil2netcdf_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnbil2netcdf.Click

        Using f As New frmNetCDFfromBil_ManyNetCDF
            f.ShowDialog()
        End Using

    End Sub
End Class
