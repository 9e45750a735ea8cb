<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CTAboutForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CTAboutForm))
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.rtb = New System.Windows.Forms.RichTextBox()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.lblLink = New System.Windows.Forms.LinkLabel()
        Me.lblAbout = New System.Windows.Forms.Label()
        Me.gbDocManKey = New System.Windows.Forms.GroupBox()
        Me.txtDocManApiKey = New System.Windows.Forms.TextBox()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbDocManKey.SuspendLayout()
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(9, 10)
        Me.PictureBox1.Margin = New System.Windows.Forms.Padding(2)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(96, 56)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'rtb
        '
        Me.rtb.Location = New System.Drawing.Point(9, 72)
        Me.rtb.Margin = New System.Windows.Forms.Padding(2)
        Me.rtb.Name = "rtb"
        Me.rtb.ReadOnly = True
        Me.rtb.Size = New System.Drawing.Size(314, 145)
        Me.rtb.TabIndex = 2
        Me.rtb.Text = ""
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(9, 274)
        Me.cmdOK.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(65, 29)
        Me.cmdOK.TabIndex = 3
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'lblLink
        '
        Me.lblLink.AutoSize = True
        Me.lblLink.Location = New System.Drawing.Point(109, 35)
        Me.lblLink.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblLink.Name = "lblLink"
        Me.lblLink.Size = New System.Drawing.Size(101, 13)
        Me.lblLink.TabIndex = 7
        Me.lblLink.TabStop = True
        Me.lblLink.Text = "www.dranera.com"
        '
        'lblAbout
        '
        Me.lblAbout.AutoSize = True
        Me.lblAbout.Location = New System.Drawing.Point(109, 9)
        Me.lblAbout.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblAbout.Name = "lblAbout"
        Me.lblAbout.Size = New System.Drawing.Size(70, 26)
        Me.lblAbout.TabIndex = 6
        Me.lblAbout.Text = "XXXXXXXXX" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "XXXXXXXXX"
        '
        'gbDocManKey
        '
        Me.gbDocManKey.Controls.Add(Me.txtDocManApiKey)
        Me.gbDocManKey.Location = New System.Drawing.Point(9, 221)
        Me.gbDocManKey.Margin = New System.Windows.Forms.Padding(2)
        Me.gbDocManKey.Name = "gbDocManKey"
        Me.gbDocManKey.Padding = New System.Windows.Forms.Padding(2)
        Me.gbDocManKey.Size = New System.Drawing.Size(314, 49)
        Me.gbDocManKey.TabIndex = 12
        Me.gbDocManKey.TabStop = False
        Me.gbDocManKey.Text = "Document Manager API Key"
        '
        'txtDocManApiKey
        '
        Me.txtDocManApiKey.Location = New System.Drawing.Point(9, 20)
        Me.txtDocManApiKey.Margin = New System.Windows.Forms.Padding(2)
        Me.txtDocManApiKey.Name = "txtDocManApiKey"
        Me.txtDocManApiKey.Size = New System.Drawing.Size(297, 20)
        Me.txtDocManApiKey.TabIndex = 0
        '
        'CTAboutForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(334, 312)
        Me.Controls.Add(Me.gbDocManKey)
        Me.Controls.Add(Me.lblLink)
        Me.Controls.Add(Me.lblAbout)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.rtb)
        Me.Controls.Add(Me.PictureBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "CTAboutForm"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbDocManKey.ResumeLayout(False)
        Me.gbDocManKey.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents rtb As System.Windows.Forms.RichTextBox
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Private WithEvents lblLink As System.Windows.Forms.LinkLabel
    Friend WithEvents lblAbout As System.Windows.Forms.Label
    Friend WithEvents gbDocManKey As System.Windows.Forms.GroupBox
    Friend WithEvents txtDocManApiKey As System.Windows.Forms.TextBox
End Class
