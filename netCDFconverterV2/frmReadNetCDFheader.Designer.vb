<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmReadNetCDFheader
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
        Me.btnViewHeader = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtNetCDF = New System.Windows.Forms.TextBox()
        Me.btnBowseNetCDF = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.SuspendLayout()
        '
        'btnViewHeader
        '
        Me.btnViewHeader.Location = New System.Drawing.Point(89, 88)
        Me.btnViewHeader.Name = "btnViewHeader"
        Me.btnViewHeader.Size = New System.Drawing.Size(112, 39)
        Me.btnViewHeader.TabIndex = 15
        Me.btnViewHeader.Text = "View Header"
        Me.btnViewHeader.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(189, 13)
        Me.Label1.TabIndex = 14
        Me.Label1.Text = "Select netCDF file with data to convert"
        '
        'txtNetCDF
        '
        Me.txtNetCDF.Location = New System.Drawing.Point(12, 38)
        Me.txtNetCDF.Name = "txtNetCDF"
        Me.txtNetCDF.Size = New System.Drawing.Size(358, 20)
        Me.txtNetCDF.TabIndex = 13
        '
        'btnBowseNetCDF
        '
        Me.btnBowseNetCDF.Location = New System.Drawing.Point(376, 38)
        Me.btnBowseNetCDF.Name = "btnBowseNetCDF"
        Me.btnBowseNetCDF.Size = New System.Drawing.Size(72, 22)
        Me.btnBowseNetCDF.TabIndex = 12
        Me.btnBowseNetCDF.Text = "Browse"
        Me.btnBowseNetCDF.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button1.Location = New System.Drawing.Point(237, 88)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(112, 39)
        Me.Button1.TabIndex = 16
        Me.Button1.Text = "Close"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'frmReadNetCDFheader
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(528, 162)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.btnViewHeader)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtNetCDF)
        Me.Controls.Add(Me.btnBowseNetCDF)
        Me.Name = "frmReadNetCDFheader"
        Me.Text = "Read netCDF header"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnViewHeader As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtNetCDF As System.Windows.Forms.TextBox
    Friend WithEvents btnBowseNetCDF As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
End Class
