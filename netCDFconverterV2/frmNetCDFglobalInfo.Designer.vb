<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNetCDFglobalInfo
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtTitle = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.rtxtComments = New System.Windows.Forms.RichTextBox()
        Me.txtPlatform = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtSource = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtInstitution = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtReferences = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.btnHelpTitle = New System.Windows.Forms.Button()
        Me.btnHelpComments = New System.Windows.Forms.Button()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.cmbDataType = New System.Windows.Forms.ComboBox()
        Me.btnHelpPlatform = New System.Windows.Forms.Button()
        Me.btnHelpSource = New System.Windows.Forms.Button()
        Me.btnHelpInstitution = New System.Windows.Forms.Button()
        Me.btnHelpReferences = New System.Windows.Forms.Button()
        Me.btnHelpCitation = New System.Windows.Forms.Button()
        Me.txtCitation = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 51)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(67, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Dataset Title"
        '
        'txtTitle
        '
        Me.txtTitle.Location = New System.Drawing.Point(85, 48)
        Me.txtTitle.Name = "txtTitle"
        Me.txtTitle.Size = New System.Drawing.Size(391, 20)
        Me.txtTitle.TabIndex = 1
        Me.txtTitle.Text = "Merged Station-Satellite Rainfall"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 93)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(56, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Comments"
        '
        'rtxtComments
        '
        Me.rtxtComments.Location = New System.Drawing.Point(85, 92)
        Me.rtxtComments.Name = "rtxtComments"
        Me.rtxtComments.Size = New System.Drawing.Size(391, 56)
        Me.rtxtComments.TabIndex = 3
        Me.rtxtComments.Text = ""
        '
        'txtPlatform
        '
        Me.txtPlatform.Location = New System.Drawing.Point(85, 163)
        Me.txtPlatform.Name = "txtPlatform"
        Me.txtPlatform.Size = New System.Drawing.Size(391, 20)
        Me.txtPlatform.TabIndex = 5
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 166)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(45, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Platform"
        '
        'txtSource
        '
        Me.txtSource.Location = New System.Drawing.Point(86, 198)
        Me.txtSource.Name = "txtSource"
        Me.txtSource.Size = New System.Drawing.Size(391, 20)
        Me.txtSource.TabIndex = 7
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(13, 201)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(41, 13)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "Source"
        '
        'txtInstitution
        '
        Me.txtInstitution.Location = New System.Drawing.Point(86, 233)
        Me.txtInstitution.Name = "txtInstitution"
        Me.txtInstitution.Size = New System.Drawing.Size(391, 20)
        Me.txtInstitution.TabIndex = 9
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(13, 236)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(52, 13)
        Me.Label5.TabIndex = 8
        Me.Label5.Text = "Institution"
        '
        'txtReferences
        '
        Me.txtReferences.Location = New System.Drawing.Point(85, 272)
        Me.txtReferences.Name = "txtReferences"
        Me.txtReferences.Size = New System.Drawing.Size(391, 20)
        Me.txtReferences.TabIndex = 11
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(12, 275)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(62, 13)
        Me.Label6.TabIndex = 10
        Me.Label6.Text = "References"
        '
        'btnHelpTitle
        '
        Me.btnHelpTitle.Location = New System.Drawing.Point(487, 48)
        Me.btnHelpTitle.Name = "btnHelpTitle"
        Me.btnHelpTitle.Size = New System.Drawing.Size(59, 21)
        Me.btnHelpTitle.TabIndex = 12
        Me.btnHelpTitle.Text = "Help"
        Me.btnHelpTitle.UseVisualStyleBackColor = True
        '
        'btnHelpComments
        '
        Me.btnHelpComments.Location = New System.Drawing.Point(487, 93)
        Me.btnHelpComments.Name = "btnHelpComments"
        Me.btnHelpComments.Size = New System.Drawing.Size(59, 21)
        Me.btnHelpComments.TabIndex = 13
        Me.btnHelpComments.Text = "Help"
        Me.btnHelpComments.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(13, 9)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(57, 13)
        Me.Label7.TabIndex = 14
        Me.Label7.Text = "Data Type"
        '
        'cmbDataType
        '
        Me.cmbDataType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDataType.FormattingEnabled = True
        Me.cmbDataType.Items.AddRange(New Object() {"Precipitation", "Average_Temperature", "Minimum_Temperature", "Maximum_Temperature"})
        Me.cmbDataType.Location = New System.Drawing.Point(86, 6)
        Me.cmbDataType.Name = "cmbDataType"
        Me.cmbDataType.Size = New System.Drawing.Size(120, 21)
        Me.cmbDataType.TabIndex = 15
        '
        'btnHelpPlatform
        '
        Me.btnHelpPlatform.Location = New System.Drawing.Point(487, 162)
        Me.btnHelpPlatform.Name = "btnHelpPlatform"
        Me.btnHelpPlatform.Size = New System.Drawing.Size(59, 21)
        Me.btnHelpPlatform.TabIndex = 16
        Me.btnHelpPlatform.Text = "Help"
        Me.btnHelpPlatform.UseVisualStyleBackColor = True
        '
        'btnHelpSource
        '
        Me.btnHelpSource.Location = New System.Drawing.Point(487, 197)
        Me.btnHelpSource.Name = "btnHelpSource"
        Me.btnHelpSource.Size = New System.Drawing.Size(59, 21)
        Me.btnHelpSource.TabIndex = 17
        Me.btnHelpSource.Text = "Help"
        Me.btnHelpSource.UseVisualStyleBackColor = True
        '
        'btnHelpInstitution
        '
        Me.btnHelpInstitution.Location = New System.Drawing.Point(487, 232)
        Me.btnHelpInstitution.Name = "btnHelpInstitution"
        Me.btnHelpInstitution.Size = New System.Drawing.Size(59, 21)
        Me.btnHelpInstitution.TabIndex = 18
        Me.btnHelpInstitution.Text = "Help"
        Me.btnHelpInstitution.UseVisualStyleBackColor = True
        '
        'btnHelpReferences
        '
        Me.btnHelpReferences.Location = New System.Drawing.Point(487, 271)
        Me.btnHelpReferences.Name = "btnHelpReferences"
        Me.btnHelpReferences.Size = New System.Drawing.Size(59, 21)
        Me.btnHelpReferences.TabIndex = 19
        Me.btnHelpReferences.Text = "Help"
        Me.btnHelpReferences.UseVisualStyleBackColor = True
        '
        'btnHelpCitation
        '
        Me.btnHelpCitation.Location = New System.Drawing.Point(488, 308)
        Me.btnHelpCitation.Name = "btnHelpCitation"
        Me.btnHelpCitation.Size = New System.Drawing.Size(59, 21)
        Me.btnHelpCitation.TabIndex = 22
        Me.btnHelpCitation.Text = "Help"
        Me.btnHelpCitation.UseVisualStyleBackColor = True
        '
        'txtCitation
        '
        Me.txtCitation.Location = New System.Drawing.Point(86, 309)
        Me.txtCitation.Name = "txtCitation"
        Me.txtCitation.Size = New System.Drawing.Size(391, 20)
        Me.txtCitation.TabIndex = 21
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(13, 312)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(42, 13)
        Me.Label8.TabIndex = 20
        Me.Label8.Text = "Citation"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(179, 342)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(68, 31)
        Me.btnOK.TabIndex = 23
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(297, 342)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(68, 31)
        Me.btnCancel.TabIndex = 24
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'frmNetCDFglobalInfo
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(559, 393)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnHelpCitation)
        Me.Controls.Add(Me.txtCitation)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.btnHelpReferences)
        Me.Controls.Add(Me.btnHelpInstitution)
        Me.Controls.Add(Me.btnHelpSource)
        Me.Controls.Add(Me.btnHelpPlatform)
        Me.Controls.Add(Me.cmbDataType)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.btnHelpComments)
        Me.Controls.Add(Me.btnHelpTitle)
        Me.Controls.Add(Me.txtReferences)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.txtInstitution)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txtSource)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtPlatform)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.rtxtComments)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtTitle)
        Me.Controls.Add(Me.Label1)
        Me.Name = "frmNetCDFglobalInfo"
        Me.Text = "Global NetCDF Attributes"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtTitle As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents rtxtComments As System.Windows.Forms.RichTextBox
    Friend WithEvents txtPlatform As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtSource As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtInstitution As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtReferences As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents btnHelpTitle As System.Windows.Forms.Button
    Friend WithEvents btnHelpComments As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents cmbDataType As System.Windows.Forms.ComboBox
    Friend WithEvents btnHelpPlatform As System.Windows.Forms.Button
    Friend WithEvents btnHelpSource As System.Windows.Forms.Button
    Friend WithEvents btnHelpInstitution As System.Windows.Forms.Button
    Friend WithEvents btnHelpReferences As System.Windows.Forms.Button
    Friend WithEvents btnHelpCitation As System.Windows.Forms.Button
    Friend WithEvents txtCitation As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
