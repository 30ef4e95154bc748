<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNetCDFtoBil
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
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.btnBowseNetCDF = New System.Windows.Forms.Button
        Me.txtNetCDF = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtOutputFolder = New System.Windows.Forms.TextBox
        Me.btnBrowseOutputFolder = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnClose = New System.Windows.Forms.Button
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog
        Me.lstDates = New System.Windows.Forms.ListBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.btnUpdateTimeList = New System.Windows.Forms.Button
        Me.btnViewHeader = New System.Windows.Forms.Button
        Me.Label4 = New System.Windows.Forms.Label
        Me.txtPrefix = New System.Windows.Forms.TextBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.txtMissing = New System.Windows.Forms.TextBox
        Me.cmbOutDateFormat = New System.Windows.Forms.ComboBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.lstVars = New System.Windows.Forms.ListBox
        Me.cmbTimeType = New System.Windows.Forms.ComboBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.chkHasZdimension = New System.Windows.Forms.CheckBox
        Me.SuspendLayout()
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'btnBowseNetCDF
        '
        Me.btnBowseNetCDF.Location = New System.Drawing.Point(376, 37)
        Me.btnBowseNetCDF.Name = "btnBowseNetCDF"
        Me.btnBowseNetCDF.Size = New System.Drawing.Size(72, 22)
        Me.btnBowseNetCDF.TabIndex = 0
        Me.btnBowseNetCDF.Text = "Browse"
        Me.btnBowseNetCDF.UseVisualStyleBackColor = True
        '
        'txtNetCDF
        '
        Me.txtNetCDF.Location = New System.Drawing.Point(12, 37)
        Me.txtNetCDF.Name = "txtNetCDF"
        Me.txtNetCDF.Size = New System.Drawing.Size(358, 20)
        Me.txtNetCDF.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 21)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(189, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Select netCDF file with data to convert"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 92)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(170, 13)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Select Output Folder for output bils"
        '
        'txtOutputFolder
        '
        Me.txtOutputFolder.Location = New System.Drawing.Point(12, 108)
        Me.txtOutputFolder.Name = "txtOutputFolder"
        Me.txtOutputFolder.Size = New System.Drawing.Size(358, 20)
        Me.txtOutputFolder.TabIndex = 4
        '
        'btnBrowseOutputFolder
        '
        Me.btnBrowseOutputFolder.Location = New System.Drawing.Point(376, 108)
        Me.btnBrowseOutputFolder.Name = "btnBrowseOutputFolder"
        Me.btnBrowseOutputFolder.Size = New System.Drawing.Size(72, 22)
        Me.btnBrowseOutputFolder.TabIndex = 3
        Me.btnBrowseOutputFolder.Text = "Browse"
        Me.btnBrowseOutputFolder.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(249, 355)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(72, 29)
        Me.btnOK.TabIndex = 6
        Me.btnOK.Text = "Convert"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(351, 355)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(72, 29)
        Me.btnClose.TabIndex = 7
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'lstDates
        '
        Me.lstDates.FormattingEnabled = True
        Me.lstDates.Location = New System.Drawing.Point(18, 251)
        Me.lstDates.Name = "lstDates"
        Me.lstDates.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.lstDates.Size = New System.Drawing.Size(159, 147)
        Me.lstDates.TabIndex = 8
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(15, 225)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(108, 13)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "Select Data to Export"
        '
        'btnUpdateTimeList
        '
        Me.btnUpdateTimeList.Location = New System.Drawing.Point(129, 217)
        Me.btnUpdateTimeList.Name = "btnUpdateTimeList"
        Me.btnUpdateTimeList.Size = New System.Drawing.Size(72, 21)
        Me.btnUpdateTimeList.TabIndex = 10
        Me.btnUpdateTimeList.Text = "Update"
        Me.btnUpdateTimeList.UseVisualStyleBackColor = True
        '
        'btnViewHeader
        '
        Me.btnViewHeader.Location = New System.Drawing.Point(468, 29)
        Me.btnViewHeader.Name = "btnViewHeader"
        Me.btnViewHeader.Size = New System.Drawing.Size(72, 39)
        Me.btnViewHeader.TabIndex = 11
        Me.btnViewHeader.Text = "View Header"
        Me.btnViewHeader.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(483, 92)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(68, 13)
        Me.Label4.TabIndex = 16
        Me.Label4.Text = "Output Prefix"
        '
        'txtPrefix
        '
        Me.txtPrefix.Location = New System.Drawing.Point(483, 108)
        Me.txtPrefix.Name = "txtPrefix"
        Me.txtPrefix.Size = New System.Drawing.Size(68, 20)
        Me.txtPrefix.TabIndex = 15
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(385, 217)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(127, 13)
        Me.Label5.TabIndex = 18
        Me.Label5.Text = "Select Variable To Export"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(231, 251)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(72, 13)
        Me.Label6.TabIndex = 20
        Me.Label6.Text = "Missing Value"
        '
        'txtMissing
        '
        Me.txtMissing.Location = New System.Drawing.Point(231, 267)
        Me.txtMissing.Name = "txtMissing"
        Me.txtMissing.Size = New System.Drawing.Size(68, 20)
        Me.txtMissing.TabIndex = 19
        '
        'cmbOutDateFormat
        '
        Me.cmbOutDateFormat.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOutDateFormat.FormattingEnabled = True
        Me.cmbOutDateFormat.Items.AddRange(New Object() {"4-digit year; 2-digit month; 1-digit dekad", "4-digit year; 2-digit dekad (01-36)", "2-digit year; 2-digit month; 1-digit dekad", "2-digit year; 2-digit dekad (01-36)", "2-digit month; 1-digit dekad [Averages]", "2-digit dekad (01-36) [Averages]", "1-or-2-digit dekad (1-36) [Averages]", "4-digit year; 2-digit month", "2-digit year; 2-digit month", "2-digit month [Averages]", "4-digit year; 2-digit month; 2-digit day; 2 digit hour"})
        Me.cmbOutDateFormat.Location = New System.Drawing.Point(12, 176)
        Me.cmbOutDateFormat.Name = "cmbOutDateFormat"
        Me.cmbOutDateFormat.Size = New System.Drawing.Size(205, 21)
        Me.cmbOutDateFormat.TabIndex = 35
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(9, 157)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(100, 13)
        Me.Label7.TabIndex = 36
        Me.Label7.Text = "Output Date Format"
        '
        'lstVars
        '
        Me.lstVars.FormattingEnabled = True
        Me.lstVars.Location = New System.Drawing.Point(386, 237)
        Me.lstVars.Name = "lstVars"
        Me.lstVars.SelectionMode = System.Windows.Forms.SelectionMode.MultiSimple
        Me.lstVars.Size = New System.Drawing.Size(126, 95)
        Me.lstVars.TabIndex = 37
        '
        'cmbTimeType
        '
        Me.cmbTimeType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTimeType.FormattingEnabled = True
        Me.cmbTimeType.Items.AddRange(New Object() {"Second", "Minute", "Hour", "Day", "Week", "Dekad", "Month", "Year"})
        Me.cmbTimeType.Location = New System.Drawing.Point(332, 176)
        Me.cmbTimeType.Name = "cmbTimeType"
        Me.cmbTimeType.Size = New System.Drawing.Size(131, 21)
        Me.cmbTimeType.TabIndex = 38
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(333, 158)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(92, 13)
        Me.Label8.TabIndex = 39
        Me.Label8.Text = "Output Time Units"
        '
        'chkHasZdimension
        '
        Me.chkHasZdimension.AutoSize = True
        Me.chkHasZdimension.Location = New System.Drawing.Point(231, 304)
        Me.chkHasZdimension.Name = "chkHasZdimension"
        Me.chkHasZdimension.Size = New System.Drawing.Size(103, 17)
        Me.chkHasZdimension.TabIndex = 40
        Me.chkHasZdimension.Text = "Has Z dimention"
        Me.chkHasZdimension.UseVisualStyleBackColor = True
        '
        'frmNetCDFtoBil
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(577, 417)
        Me.Controls.Add(Me.chkHasZdimension)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.cmbTimeType)
        Me.Controls.Add(Me.lstVars)
        Me.Controls.Add(Me.cmbOutDateFormat)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.txtMissing)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtPrefix)
        Me.Controls.Add(Me.btnViewHeader)
        Me.Controls.Add(Me.btnUpdateTimeList)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.lstDates)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtOutputFolder)
        Me.Controls.Add(Me.btnBrowseOutputFolder)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtNetCDF)
        Me.Controls.Add(Me.btnBowseNetCDF)
        Me.Name = "frmNetCDFtoBil"
        Me.Text = "Convert 1 netCDF to many bils"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents btnBowseNetCDF As System.Windows.Forms.Button
    Friend WithEvents txtNetCDF As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtOutputFolder As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowseOutputFolder As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents lstDates As System.Windows.Forms.ListBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents btnUpdateTimeList As System.Windows.Forms.Button
    Friend WithEvents btnViewHeader As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtPrefix As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtMissing As System.Windows.Forms.TextBox
    Friend WithEvents cmbOutDateFormat As System.Windows.Forms.ComboBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents lstVars As System.Windows.Forms.ListBox
    Friend WithEvents cmbTimeType As System.Windows.Forms.ComboBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents chkHasZdimension As System.Windows.Forms.CheckBox

End Class
