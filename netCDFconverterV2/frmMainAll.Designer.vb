<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMainAll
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
        Me.btnbil2netcdf = New System.Windows.Forms.Button
        Me.btnnetcdf2bil = New System.Windows.Forms.Button
        Me.btnManyBilToNetCDF = New System.Windows.Forms.Button
        Me.btnManyNetCDF2Bil = New System.Windows.Forms.Button
        Me.btnReadNetCDFheader = New System.Windows.Forms.Button
        Me.Button1 = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'btnbil2netcdf
        '
        Me.btnbil2netcdf.Location = New System.Drawing.Point(104, 120)
        Me.btnbil2netcdf.Name = "btnbil2netcdf"
        Me.btnbil2netcdf.Size = New System.Drawing.Size(168, 30)
        Me.btnbil2netcdf.TabIndex = 3
        Me.btnbil2netcdf.Text = "Bil --> netCDF (many to 1)"
        Me.btnbil2netcdf.UseVisualStyleBackColor = True
        '
        'btnnetcdf2bil
        '
        Me.btnnetcdf2bil.Location = New System.Drawing.Point(104, 48)
        Me.btnnetcdf2bil.Name = "btnnetcdf2bil"
        Me.btnnetcdf2bil.Size = New System.Drawing.Size(168, 30)
        Me.btnnetcdf2bil.TabIndex = 2
        Me.btnnetcdf2bil.Text = "netCDF --> Bil (1 to many)"
        Me.btnnetcdf2bil.UseVisualStyleBackColor = True
        '
        'btnManyBilToNetCDF
        '
        Me.btnManyBilToNetCDF.Location = New System.Drawing.Point(104, 84)
        Me.btnManyBilToNetCDF.Name = "btnManyBilToNetCDF"
        Me.btnManyBilToNetCDF.Size = New System.Drawing.Size(168, 30)
        Me.btnManyBilToNetCDF.TabIndex = 5
        Me.btnManyBilToNetCDF.Text = "Bil --> netCDF (many to many)"
        Me.btnManyBilToNetCDF.UseVisualStyleBackColor = True
        '
        'btnManyNetCDF2Bil
        '
        Me.btnManyNetCDF2Bil.Location = New System.Drawing.Point(104, 12)
        Me.btnManyNetCDF2Bil.Name = "btnManyNetCDF2Bil"
        Me.btnManyNetCDF2Bil.Size = New System.Drawing.Size(168, 27)
        Me.btnManyNetCDF2Bil.TabIndex = 4
        Me.btnManyNetCDF2Bil.Text = "netCDF --> Bil (many to many)"
        Me.btnManyNetCDF2Bil.UseVisualStyleBackColor = True
        '
        'btnReadNetCDFheader
        '
        Me.btnReadNetCDFheader.Location = New System.Drawing.Point(104, 156)
        Me.btnReadNetCDFheader.Name = "btnReadNetCDFheader"
        Me.btnReadNetCDFheader.Size = New System.Drawing.Size(168, 30)
        Me.btnReadNetCDFheader.TabIndex = 6
        Me.btnReadNetCDFheader.Text = "Read netCDF header"
        Me.btnReadNetCDFheader.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button1.Location = New System.Drawing.Point(104, 210)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(168, 30)
        Me.Button1.TabIndex = 7
        Me.Button1.Text = "Close"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'frmMainAll
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(391, 252)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.btnReadNetCDFheader)
        Me.Controls.Add(Me.btnManyBilToNetCDF)
        Me.Controls.Add(Me.btnManyNetCDF2Bil)
        Me.Controls.Add(Me.btnbil2netcdf)
        Me.Controls.Add(Me.btnnetcdf2bil)
        Me.Name = "frmMainAll"
        Me.Text = "netCDF <--  --> bil inter-conversion console"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnbil2netcdf As System.Windows.Forms.Button
    Friend WithEvents btnnetcdf2bil As System.Windows.Forms.Button
    Friend WithEvents btnManyBilToNetCDF As System.Windows.Forms.Button
    Friend WithEvents btnManyNetCDF2Bil As System.Windows.Forms.Button
    Friend WithEvents btnReadNetCDFheader As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
End Class
