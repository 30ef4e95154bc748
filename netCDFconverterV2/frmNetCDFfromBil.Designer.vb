<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNetCDFfromBil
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblListFile = New System.Windows.Forms.Label
        Me.txtListFile = New System.Windows.Forms.TextBox
        Me.btnMakeList = New System.Windows.Forms.Button
        Me.lblOutputFile = New System.Windows.Forms.Label
        Me.txtOutputFile = New System.Windows.Forms.TextBox
        Me.rbMonthly = New System.Windows.Forms.RadioButton
        Me.rbDekadal = New System.Windows.Forms.RadioButton
        Me.lblFrom = New System.Windows.Forms.Label
        Me.cmbDekadFrom = New System.Windows.Forms.ComboBox
        Me.cmbMonthFrom = New System.Windows.Forms.ComboBox
        Me.cmbYearFrom = New System.Windows.Forms.ComboBox
        Me.btnConvert = New System.Windows.Forms.Button
        Me.btnClose = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblListFile
        '
        Me.lblListFile.Location = New System.Drawing.Point(12, 15)
        Me.lblListFile.Name = "lblListFile"
        Me.lblListFile.Size = New System.Drawing.Size(90, 20)
        Me.lblListFile.TabIndex = 0
        Me.lblListFile.Text = "List file"
        '
        'txtListFile
        '
        Me.txtListFile.Location = New System.Drawing.Point(110, 12)
        Me.txtListFile.Name = "txtListFile"
        Me.txtListFile.Size = New System.Drawing.Size(300, 20)
        Me.txtListFile.TabIndex = 1
        '
        'btnMakeList
        '
        Me.btnMakeList.Location = New System.Drawing.Point(420, 10)
        Me.btnMakeList.Name = "btnMakeList"
        Me.btnMakeList.Size = New System.Drawing.Size(90, 24)
        Me.btnMakeList.TabIndex = 2
        Me.btnMakeList.Text = "Make List"
        '
        'lblOutputFile
        '
        Me.lblOutputFile.Location = New System.Drawing.Point(12, 45)
        Me.lblOutputFile.Name = "lblOutputFile"
        Me.lblOutputFile.Size = New System.Drawing.Size(90, 20)
        Me.lblOutputFile.TabIndex = 3
        Me.lblOutputFile.Text = "netCDF file"
        '
        'txtOutputFile
        '
        Me.txtOutputFile.Location = New System.Drawing.Point(110, 42)
        Me.txtOutputFile.Name = "txtOutputFile"
        Me.txtOutputFile.Size = New System.Drawing.Size(300, 20)
        Me.txtOutputFile.TabIndex = 4
        '
        'rbMonthly
        '
        Me.rbMonthly.Location = New System.Drawing.Point(110, 72)
        Me.rbMonthly.Name = "rbMonthly"
        Me.rbMonthly.Size = New System.Drawing.Size(90, 20)
        Me.rbMonthly.TabIndex = 5
        Me.rbMonthly.Text = "Monthly"
        Me.rbMonthly.Checked = True
        '
        'rbDekadal
        '
        Me.rbDekadal.Location = New System.Drawing.Point(210, 72)
        Me.rbDekadal.Name = "rbDekadal"
        Me.rbDekadal.Size = New System.Drawing.Size(90, 20)
        Me.rbDekadal.TabIndex = 6
        Me.rbDekadal.Text = "Dekadal"
        '
        'lblFrom
        '
        Me.lblFrom.Location = New System.Drawing.Point(12, 105)
        Me.lblFrom.Name = "lblFrom"
        Me.lblFrom.Size = New System.Drawing.Size(90, 20)
        Me.lblFrom.Text = "From (D M Y)"
        '
        'cmbDekadFrom
        '
        Me.cmbDekadFrom.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDekadFrom.Items.AddRange(New Object() {"1", "2", "3"})
        Me.cmbDekadFrom.Location = New System.Drawing.Point(110, 102)
        Me.cmbDekadFrom.Name = "cmbDekadFrom"
        Me.cmbDekadFrom.Size = New System.Drawing.Size(48, 21)
        '
        'cmbMonthFrom
        '
        Me.cmbMonthFrom.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMonthFrom.Items.AddRange(New Object() {"01", "02", "03", "04", "05", "06", "07", "08", "09", "10", "11", "12"})
        Me.cmbMonthFrom.Location = New System.Drawing.Point(164, 102)
        Me.cmbMonthFrom.Name = "cmbMonthFrom"
        Me.cmbMonthFrom.Size = New System.Drawing.Size(48, 21)
        '
        'cmbYearFrom
        '
        Me.cmbYearFrom.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbYearFrom.Location = New System.Drawing.Point(218, 102)
        Me.cmbYearFrom.Name = "cmbYearFrom"
        Me.cmbYearFrom.Size = New System.Drawing.Size(68, 21)
        '
        'btnConvert
        '
        Me.btnConvert.Location = New System.Drawing.Point(334, 130)
        Me.btnConvert.Name = "btnConvert"
        Me.btnConvert.Size = New System.Drawing.Size(85, 26)
        Me.btnConvert.TabIndex = 7
        Me.btnConvert.Text = "Convert"
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(425, 130)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(85, 26)
        Me.btnClose.TabIndex = 8
        Me.btnClose.Text = "Close"
        '
        'frmNetCDFfromBil
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(524, 168)
        Me.Controls.Add(Me.lblListFile)
        Me.Controls.Add(Me.txtListFile)
        Me.Controls.Add(Me.btnMakeList)
        Me.Controls.Add(Me.lblOutputFile)
        Me.Controls.Add(Me.txtOutputFile)
        Me.Controls.Add(Me.rbMonthly)
        Me.Controls.Add(Me.rbDekadal)
        Me.Controls.Add(Me.lblFrom)
        Me.Controls.Add(Me.cmbDekadFrom)
        Me.Controls.Add(Me.cmbMonthFrom)
        Me.Controls.Add(Me.cmbYearFrom)
        Me.Controls.Add(Me.btnConvert)
        Me.Controls.Add(Me.btnClose)
        Me.Name = "frmNetCDFfromBil"
        Me.Text = "Bil --> netCDF (many to 1)"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblListFile As System.Windows.Forms.Label
    Friend WithEvents txtListFile As System.Windows.Forms.TextBox
    Friend WithEvents btnMakeList As System.Windows.Forms.Button
    Friend WithEvents lblOutputFile As System.Windows.Forms.Label
    Friend WithEvents txtOutputFile As System.Windows.Forms.TextBox
    Friend WithEvents rbMonthly As System.Windows.Forms.RadioButton
    Friend WithEvents rbDekadal As System.Windows.Forms.RadioButton
    Friend WithEvents lblFrom As System.Windows.Forms.Label
    Friend WithEvents cmbDekadFrom As System.Windows.Forms.ComboBox
    Friend WithEvents cmbMonthFrom As System.Windows.Forms.ComboBox
    Friend WithEvents cmbYearFrom As System.Windows.Forms.ComboBox
    Friend WithEvents btnConvert As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
End Class
