<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TerminalConfig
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TerminalConfig))
        Me.cancel = New System.Windows.Forms.Button()
        Me.config = New System.Windows.Forms.Button()
        Me.txtSPPWD = New System.Windows.Forms.TextBox()
        Me.txtSPID = New System.Windows.Forms.TextBox()
        Me.txtMID = New System.Windows.Forms.TextBox()
        Me.lblSPPWD = New System.Windows.Forms.Label()
        Me.lblSPID = New System.Windows.Forms.Label()
        Me.lblMID = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cancel
        '
        Me.cancel.BackColor = System.Drawing.Color.White
        Me.cancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cancel.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cancel.Location = New System.Drawing.Point(220, 217)
        Me.cancel.Name = "cancel"
        Me.cancel.Size = New System.Drawing.Size(78, 23)
        Me.cancel.TabIndex = 19
        Me.cancel.Text = "F7-&Cancel"
        Me.cancel.UseVisualStyleBackColor = False
        '
        'config
        '
        Me.config.BackColor = System.Drawing.Color.FromArgb(CType(CType(1, Byte), Integer), CType(CType(136, Byte), Integer), CType(CType(254, Byte), Integer))
        Me.config.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.config.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.config.ForeColor = System.Drawing.Color.White
        Me.config.Location = New System.Drawing.Point(124, 217)
        Me.config.Name = "config"
        Me.config.Size = New System.Drawing.Size(91, 23)
        Me.config.TabIndex = 18
        Me.config.Text = "F6-C&onfigure"
        Me.config.UseVisualStyleBackColor = False
        '
        'txtSPPWD
        '
        Me.txtSPPWD.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtSPPWD.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSPPWD.Location = New System.Drawing.Point(124, 182)
        Me.txtSPPWD.MaxLength = 30
        Me.txtSPPWD.Name = "txtSPPWD"
        Me.txtSPPWD.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtSPPWD.Size = New System.Drawing.Size(174, 22)
        Me.txtSPPWD.TabIndex = 17
        '
        'txtSPID
        '
        Me.txtSPID.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtSPID.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSPID.Location = New System.Drawing.Point(124, 154)
        Me.txtSPID.MaxLength = 25
        Me.txtSPID.Name = "txtSPID"
        Me.txtSPID.Size = New System.Drawing.Size(174, 22)
        Me.txtSPID.TabIndex = 16
        '
        'txtMID
        '
        Me.txtMID.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtMID.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMID.Location = New System.Drawing.Point(124, 125)
        Me.txtMID.MaxLength = 25
        Me.txtMID.Name = "txtMID"
        Me.txtMID.Size = New System.Drawing.Size(174, 22)
        Me.txtMID.TabIndex = 15
        '
        'lblSPPWD
        '
        Me.lblSPPWD.BackColor = System.Drawing.Color.FromArgb(CType(CType(47, Byte), Integer), CType(CType(88, Byte), Integer), CType(CType(120, Byte), Integer))
        Me.lblSPPWD.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblSPPWD.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSPPWD.ForeColor = System.Drawing.Color.White
        Me.lblSPPWD.Location = New System.Drawing.Point(18, 182)
        Me.lblSPPWD.Name = "lblSPPWD"
        Me.lblSPPWD.Size = New System.Drawing.Size(107, 22)
        Me.lblSPPWD.TabIndex = 14
        Me.lblSPPWD.Text = "SP Password"
        '
        'lblSPID
        '
        Me.lblSPID.BackColor = System.Drawing.Color.FromArgb(CType(CType(47, Byte), Integer), CType(CType(88, Byte), Integer), CType(CType(120, Byte), Integer))
        Me.lblSPID.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblSPID.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSPID.ForeColor = System.Drawing.Color.White
        Me.lblSPID.Location = New System.Drawing.Point(18, 154)
        Me.lblSPID.Name = "lblSPID"
        Me.lblSPID.Size = New System.Drawing.Size(107, 22)
        Me.lblSPID.TabIndex = 13
        Me.lblSPID.Text = "SP ID"
        '
        'lblMID
        '
        Me.lblMID.BackColor = System.Drawing.Color.FromArgb(CType(CType(47, Byte), Integer), CType(CType(88, Byte), Integer), CType(CType(120, Byte), Integer))
        Me.lblMID.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblMID.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMID.ForeColor = System.Drawing.Color.White
        Me.lblMID.Location = New System.Drawing.Point(18, 125)
        Me.lblMID.Name = "lblMID"
        Me.lblMID.Size = New System.Drawing.Size(107, 22)
        Me.lblMID.TabIndex = 12
        Me.lblMID.Text = "Merchant ID"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(68, 94)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(173, 16)
        Me.Label1.TabIndex = 11
        Me.Label1.Text = "Terminal Configuration"
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(116, 7)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(77, 77)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox1.TabIndex = 10
        Me.PictureBox1.TabStop = False
        '
        'TerminalConfig
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(193, Byte), Integer), CType(CType(216, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(316, 247)
        Me.ControlBox = False
        Me.Controls.Add(Me.cancel)
        Me.Controls.Add(Me.config)
        Me.Controls.Add(Me.txtSPPWD)
        Me.Controls.Add(Me.txtSPID)
        Me.Controls.Add(Me.txtMID)
        Me.Controls.Add(Me.lblSPPWD)
        Me.Controls.Add(Me.lblSPID)
        Me.Controls.Add(Me.lblMID)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.PictureBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "TerminalConfig"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Terminal Configuration"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cancel As System.Windows.Forms.Button
    Friend WithEvents config As System.Windows.Forms.Button
    Friend WithEvents txtSPPWD As System.Windows.Forms.TextBox
    Friend WithEvents txtSPID As System.Windows.Forms.TextBox
    Friend WithEvents txtMID As System.Windows.Forms.TextBox
    Friend WithEvents lblSPPWD As System.Windows.Forms.Label
    Friend WithEvents lblSPID As System.Windows.Forms.Label
    Friend WithEvents lblMID As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
End Class
