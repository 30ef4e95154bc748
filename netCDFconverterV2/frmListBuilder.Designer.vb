<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmListBuilder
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
        Me.cmbFixRowNames = New System.Windows.Forms.ComboBox()
        Me.cmdFixRowNames = New System.Windows.Forms.Button()
        Me.cmdSaveImageListFile = New System.Windows.Forms.Button()
        Me.txtImageListFile = New System.Windows.Forms.TextBox()
        Me.lblImageListFile = New System.Windows.Forms.Label()
        Me.cmdLoadImageListFile = New System.Windows.Forms.Button()
        Me.cmdListItemDown = New System.Windows.Forms.Button()
        Me.cmdListItemUp = New System.Windows.Forms.Button()
        Me.cmdDeleteFiles = New System.Windows.Forms.Button()
        Me.ListView1 = New System.Windows.Forms.ListView()
        Me.lblListView1 = New System.Windows.Forms.Label()
        Me.btnbrowseRaster = New System.Windows.Forms.Button()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.cmdTimeSeries = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'cmbFixRowNames
        '
        Me.cmbFixRowNames.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFixRowNames.FormattingEnabled = True
        Me.cmbFixRowNames.Items.AddRange(New Object() {"Auto-number Rows", "Auto-Label Rows with File Names"})
        Me.cmbFixRowNames.Location = New System.Drawing.Point(223, 16)
        Me.cmbFixRowNames.Name = "cmbFixRowNames"
        Me.cmbFixRowNames.Size = New System.Drawing.Size(186, 21)
        Me.cmbFixRowNames.TabIndex = 48
        '
        'cmdFixRowNames
        '
        Me.cmdFixRowNames.Location = New System.Drawing.Point(415, 14)
        Me.cmdFixRowNames.Name = "cmdFixRowNames"
        Me.cmdFixRowNames.Size = New System.Drawing.Size(52, 23)
        Me.cmdFixRowNames.TabIndex = 47
        Me.cmdFixRowNames.Text = "Apply"
        '
        'cmdSaveImageListFile
        '
        Me.cmdSaveImageListFile.Location = New System.Drawing.Point(415, 189)
        Me.cmdSaveImageListFile.Name = "cmdSaveImageListFile"
        Me.cmdSaveImageListFile.Size = New System.Drawing.Size(57, 21)
        Me.cmdSaveImageListFile.TabIndex = 46
        Me.cmdSaveImageListFile.Text = "Save"
        Me.cmdSaveImageListFile.UseVisualStyleBackColor = True
        '
        'txtImageListFile
        '
        Me.txtImageListFile.Enabled = False
        Me.txtImageListFile.Location = New System.Drawing.Point(12, 229)
        Me.txtImageListFile.Name = "txtImageListFile"
        Me.txtImageListFile.Size = New System.Drawing.Size(397, 20)
        Me.txtImageListFile.TabIndex = 45
        '
        'lblImageListFile
        '
        Me.lblImageListFile.AutoSize = True
        Me.lblImageListFile.Location = New System.Drawing.Point(9, 213)
        Me.lblImageListFile.Name = "lblImageListFile"
        Me.lblImageListFile.Size = New System.Drawing.Size(75, 13)
        Me.lblImageListFile.TabIndex = 44
        Me.lblImageListFile.Text = "Select List File"
        '
        'cmdLoadImageListFile
        '
        Me.cmdLoadImageListFile.Location = New System.Drawing.Point(415, 229)
        Me.cmdLoadImageListFile.Name = "cmdLoadImageListFile"
        Me.cmdLoadImageListFile.Size = New System.Drawing.Size(57, 21)
        Me.cmdLoadImageListFile.TabIndex = 43
        Me.cmdLoadImageListFile.Text = "Load"
        Me.cmdLoadImageListFile.UseVisualStyleBackColor = True
        '
        'cmdListItemDown
        '
        Me.cmdListItemDown.Location = New System.Drawing.Point(415, 117)
        Me.cmdListItemDown.Name = "cmdListItemDown"
        Me.cmdListItemDown.Size = New System.Drawing.Size(23, 19)
        Me.cmdListItemDown.TabIndex = 42
        Me.cmdListItemDown.Text = "v"
        Me.cmdListItemDown.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'cmdListItemUp
        '
        Me.cmdListItemUp.Location = New System.Drawing.Point(415, 92)
        Me.cmdListItemUp.Name = "cmdListItemUp"
        Me.cmdListItemUp.Size = New System.Drawing.Size(23, 19)
        Me.cmdListItemUp.TabIndex = 41
        Me.cmdListItemUp.Text = "^"
        '
        'cmdDeleteFiles
        '
        Me.cmdDeleteFiles.Location = New System.Drawing.Point(415, 153)
        Me.cmdDeleteFiles.Name = "cmdDeleteFiles"
        Me.cmdDeleteFiles.Size = New System.Drawing.Size(57, 19)
        Me.cmdDeleteFiles.TabIndex = 40
        Me.cmdDeleteFiles.Text = "Remove"
        '
        'ListView1
        '
        Me.ListView1.Location = New System.Drawing.Point(12, 43)
        Me.ListView1.Name = "ListView1"
        Me.ListView1.Size = New System.Drawing.Size(397, 167)
        Me.ListView1.TabIndex = 39
        Me.ListView1.UseCompatibleStateImageBehavior = False
        '
        'lblListView1
        '
        Me.lblListView1.AutoSize = True
        Me.lblListView1.Location = New System.Drawing.Point(9, 27)
        Me.lblListView1.Name = "lblListView1"
        Me.lblListView1.Size = New System.Drawing.Size(61, 13)
        Me.lblListView1.TabIndex = 37
        Me.lblListView1.Text = "Select Files"
        '
        'btnbrowseRaster
        '
        Me.btnbrowseRaster.Location = New System.Drawing.Point(415, 57)
        Me.btnbrowseRaster.Name = "btnbrowseRaster"
        Me.btnbrowseRaster.Size = New System.Drawing.Size(57, 19)
        Me.btnbrowseRaster.TabIndex = 38
        Me.btnbrowseRaster.Text = "Add"
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(237, 273)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(97, 26)
        Me.btnCancel.TabIndex = 50
        Me.btnCancel.Text = "Close"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(104, 273)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(97, 26)
        Me.btnOK.TabIndex = 49
        Me.btnOK.Text = "OK"
        '
        'cmdTimeSeries
        '
        Me.cmdTimeSeries.Location = New System.Drawing.Point(413, 273)
        Me.cmdTimeSeries.Name = "cmdTimeSeries"
        Me.cmdTimeSeries.Size = New System.Drawing.Size(57, 23)
        Me.cmdTimeSeries.TabIndex = 58
        Me.cmdTimeSeries.Text = "T.Series"
        '
        'frmListBuilder
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(482, 311)
        Me.Controls.Add(Me.cmdTimeSeries)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.cmbFixRowNames)
        Me.Controls.Add(Me.cmdFixRowNames)
        Me.Controls.Add(Me.cmdSaveImageListFile)
        Me.Controls.Add(Me.txtImageListFile)
        Me.Controls.Add(Me.lblImageListFile)
        Me.Controls.Add(Me.cmdLoadImageListFile)
        Me.Controls.Add(Me.cmdListItemDown)
        Me.Controls.Add(Me.cmdListItemUp)
        Me.Controls.Add(Me.cmdDeleteFiles)
        Me.Controls.Add(Me.ListView1)
        Me.Controls.Add(Me.lblListView1)
        Me.Controls.Add(Me.btnbrowseRaster)
        Me.Name = "frmListBuilder"
        Me.Text = "List Creation"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmbFixRowNames As System.Windows.Forms.ComboBox
    Friend WithEvents cmdFixRowNames As System.Windows.Forms.Button
    Friend WithEvents cmdSaveImageListFile As System.Windows.Forms.Button
    Friend WithEvents txtImageListFile As System.Windows.Forms.TextBox
    Friend WithEvents lblImageListFile As System.Windows.Forms.Label
    Friend WithEvents cmdLoadImageListFile As System.Windows.Forms.Button
    Friend WithEvents cmdListItemDown As System.Windows.Forms.Button
    Friend WithEvents cmdListItemUp As System.Windows.Forms.Button
    Friend WithEvents cmdDeleteFiles As System.Windows.Forms.Button
    Friend WithEvents ListView1 As System.Windows.Forms.ListView
    Friend WithEvents lblListView1 As System.Windows.Forms.Label
    Friend WithEvents btnbrowseRaster As System.Windows.Forms.Button
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents cmdTimeSeries As System.Windows.Forms.Button
End Class
