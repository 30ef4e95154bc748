<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNetCDFHeaderData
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
        Me.rctxtHeaderData = New System.Windows.Forms.RichTextBox()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.SuspendLayout()
        '
        'rctxtHeaderData
        '
        Me.rctxtHeaderData.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.rctxtHeaderData.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rctxtHeaderData.Location = New System.Drawing.Point(0, 0)
        Me.rctxtHeaderData.Name = "rctxtHeaderData"
        Me.rctxtHeaderData.ReadOnly = True
        Me.rctxtHeaderData.Size = New System.Drawing.Size(592, 406)
        Me.rctxtHeaderData.TabIndex = 0
        Me.rctxtHeaderData.Text = ""
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'frmNetCDFHeaderData
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(592, 406)
        Me.Controls.Add(Me.rctxtHeaderData)
        Me.Name = "frmHeaderData"
        Me.Text = "Header Data"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents rctxtHeaderData As System.Windows.Forms.RichTextBox
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
End Class
