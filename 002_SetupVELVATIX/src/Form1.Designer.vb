<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Me.components = New System.ComponentModel.Container
        Me.Label1 = New System.Windows.Forms.Label
        Me.btnOK = New System.Windows.Forms.Button
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.txtMessage = New System.Windows.Forms.TextBox
        Me.chkPeachSoftwareTrust = New System.Windows.Forms.CheckBox
        Me.txtStatus = New System.Windows.Forms.TextBox
        Me.cmbPeachServerDrive = New System.Windows.Forms.ComboBox
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 68)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(97, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "PeachServer Drive"
        '
        'btnOK
        '
        Me.btnOK.Enabled = False
        Me.btnOK.Location = New System.Drawing.Point(218, 188)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 30)
        Me.btnOK.TabIndex = 2
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = Global.SetupVELVATIX.My.Resources.Resources.exchange
        Me.PictureBox1.Location = New System.Drawing.Point(260, 2)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(56, 54)
        Me.PictureBox1.TabIndex = 3
        Me.PictureBox1.TabStop = False
        '
        'txtMessage
        '
        Me.txtMessage.Location = New System.Drawing.Point(15, 149)
        Me.txtMessage.Multiline = True
        Me.txtMessage.Name = "txtMessage"
        Me.txtMessage.ReadOnly = True
        Me.txtMessage.Size = New System.Drawing.Size(278, 33)
        Me.txtMessage.TabIndex = 4
        Me.txtMessage.TabStop = False
        Me.txtMessage.Text = "This sets up the prequesites to run the new versions of Peach Business Software ." & _
            ".."
        Me.txtMessage.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'chkPeachSoftwareTrust
        '
        Me.chkPeachSoftwareTrust.AutoSize = True
        Me.chkPeachSoftwareTrust.Checked = True
        Me.chkPeachSoftwareTrust.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkPeachSoftwareTrust.Location = New System.Drawing.Point(15, 112)
        Me.chkPeachSoftwareTrust.Name = "chkPeachSoftwareTrust"
        Me.chkPeachSoftwareTrust.Size = New System.Drawing.Size(259, 17)
        Me.chkPeachSoftwareTrust.TabIndex = 5
        Me.chkPeachSoftwareTrust.Text = "Set trust for website http://www.vendorportal.example "
        Me.chkPeachSoftwareTrust.UseVisualStyleBackColor = True
        '
        'txtStatus
        '
        Me.txtStatus.Location = New System.Drawing.Point(15, 232)
        Me.txtStatus.Name = "txtStatus"
        Me.txtStatus.ReadOnly = True
        Me.txtStatus.Size = New System.Drawing.Size(278, 20)
        Me.txtStatus.TabIndex = 8
        Me.txtStatus.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'cmbPeachServerDrive
        '
        Me.cmbPeachServerDrive.FormattingEnabled = True
        Me.cmbPeachServerDrive.Location = New System.Drawing.Point(115, 65)
        Me.cmbPeachServerDrive.Name = "cmbPeachServerDrive"
        Me.cmbPeachServerDrive.Size = New System.Drawing.Size(143, 21)
        Me.cmbPeachServerDrive.TabIndex = 9
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(315, 264)
        Me.Controls.Add(Me.cmbPeachServerDrive)
        Me.Controls.Add(Me.txtStatus)
        Me.Controls.Add(Me.chkPeachSoftwareTrust)
        Me.Controls.Add(Me.txtMessage)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.Label1)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "SetupVELVATIX"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents txtMessage As System.Windows.Forms.TextBox
    Friend WithEvents chkPeachSoftwareTrust As System.Windows.Forms.CheckBox
    Friend WithEvents txtStatus As System.Windows.Forms.TextBox
    Friend WithEvents cmbPeachServerDrive As System.Windows.Forms.ComboBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer

End Class
