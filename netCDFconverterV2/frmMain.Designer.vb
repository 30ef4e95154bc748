<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnnetcdf2bil = New System.Windows.Forms.Button
        Me.btnbil2netcdf = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'btnnetcdf2bil
        '
        Me.btnnetcdf2bil.Location = New System.Drawing.Point(33, 28)
        Me.btnnetcdf2bil.Name = "btnnetcdf2bil"
        Me.btnnetcdf2bil.Size = New System.Drawing.Size(105, 50)
        Me.btnnetcdf2bil.TabIndex = 0
        Me.btnnetcdf2bil.Text = "netCDF --> Bil"
        Me.btnnetcdf2bil.UseVisualStyleBackColor = True
        '
        'btnbil2netcdf
        '
        Me.btnbil2netcdf.Location = New System.Drawing.Point(207, 28)
        Me.btnbil2netcdf.Name = "btnbil2netcdf"
        Me.btnbil2netcdf.Size = New System.Drawing.Size(105, 50)
        Me.btnbil2netcdf.TabIndex = 1
        Me.btnbil2netcdf.Text = "Bil --> netCDF"
        Me.btnbil2netcdf.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(342, 119)
        Me.Controls.Add(Me.btnbil2netcdf)
        Me.Controls.Add(Me.btnnetcdf2bil)
        Me.Name = "frmMain"
        Me.Text = "netCDF <--    --> bil conversion"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnnetcdf2bil As System.Windows.Forms.Button
    Friend WithEvents btnbil2netcdf As System.Windows.Forms.Button

End Class
