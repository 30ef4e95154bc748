''' <summary>
''' Acts as a launcher where each of five buttons opens its own dialog form with ShowDialog,
''' blocking this form until that dialog closes. The Using block then disposes it, so each click
''' gets a fresh instance and no state carries over. Nothing is passed between this form and the
''' dialogs. The Load handler is empty, and two buttons open the same forms that frmMain offers.
''' </summary>
Public Class frmMainAll

    Private Sub frmMainAll_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub btnnetcdf2bil_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnnetcdf2bil.Click
        Using f As New frmNetCDFtoBil
            f.ShowDialog()
        End Using
    End Sub

    Private Sub btnbil2netcdf_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnbil2netcdf.Click
        Using f As New frmNetCDFfromBil
            f.ShowDialog()
        End Using
    End Sub

    Private Sub btnManyNetCDF2Bil_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnManyNetCDF2Bil.Click
        Using f As New frmNetCDFtoBil_ManyNetCDF
            f.ShowDialog()
        End Using
    End Sub

    Private Sub btnManyBilToNetCDF_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnManyBilToNetCDF.Click
        Using f As New frmNetCDFfromBil_ManyNetCDF
            f.ShowDialog()
        End Using
    End Sub

    Private Sub btnReadNetCDFheader_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReadNetCDFheader.Click
        Using f As New frmReadNetCDFheader
            f.ShowDialog()
        End Using
    End Sub
End Class
