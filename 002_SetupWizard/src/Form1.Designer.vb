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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.imgprogress_createvdir = New System.Windows.Forms.PictureBox()
        Me.imgprogress_assignwrite = New System.Windows.Forms.PictureBox()
        Me.imgprogress_verifyregistration = New System.Windows.Forms.PictureBox()
        Me.lblcreatingvdir = New System.Windows.Forms.Label()
        Me.lblAssignWritePerm = New System.Windows.Forms.Label()
        Me.lblVerifyRegistration = New System.Windows.Forms.Label()
        Me.imgcheck_verifyregistration = New System.Windows.Forms.PictureBox()
        Me.imgcheck_assignwrite = New System.Windows.Forms.PictureBox()
        Me.imgcheck_creatingvdir = New System.Windows.Forms.PictureBox()
        Me.btnViewResults = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblMessage = New System.Windows.Forms.Label()
        CType(Me.imgprogress_createvdir, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.imgprogress_assignwrite, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.imgprogress_verifyregistration, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.imgcheck_verifyregistration, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.imgcheck_assignwrite, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.imgcheck_creatingvdir, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'imgprogress_createvdir
        '
        Me.imgprogress_createvdir.Image = CType(resources.GetObject("imgprogress_createvdir.Image"), System.Drawing.Image)
        Me.imgprogress_createvdir.InitialImage = Nothing
        Me.imgprogress_createvdir.Location = New System.Drawing.Point(67, 163)
        Me.imgprogress_createvdir.Name = "imgprogress_createvdir"
        Me.imgprogress_createvdir.Size = New System.Drawing.Size(16, 16)
        Me.imgprogress_createvdir.TabIndex = 0
        Me.imgprogress_createvdir.TabStop = False
        Me.imgprogress_createvdir.Visible = False
        '
        'imgprogress_assignwrite
        '
        Me.imgprogress_assignwrite.Image = CType(resources.GetObject("imgprogress_assignwrite.Image"), System.Drawing.Image)
        Me.imgprogress_assignwrite.Location = New System.Drawing.Point(67, 197)
        Me.imgprogress_assignwrite.Name = "imgprogress_assignwrite"
        Me.imgprogress_assignwrite.Size = New System.Drawing.Size(16, 16)
        Me.imgprogress_assignwrite.TabIndex = 1
        Me.imgprogress_assignwrite.TabStop = False
        Me.imgprogress_assignwrite.Visible = False
        '
        'imgprogress_verifyregistration
        '
        Me.imgprogress_verifyregistration.Image = CType(resources.GetObject("imgprogress_verifyregistration.Image"), System.Drawing.Image)
        Me.imgprogress_verifyregistration.Location = New System.Drawing.Point(67, 233)
        Me.imgprogress_verifyregistration.Name = "imgprogress_verifyregistration"
        Me.imgprogress_verifyregistration.Size = New System.Drawing.Size(16, 16)
        Me.imgprogress_verifyregistration.TabIndex = 2
        Me.imgprogress_verifyregistration.TabStop = False
        Me.imgprogress_verifyregistration.Visible = False
        '
        'lblcreatingvdir
        '
        Me.lblcreatingvdir.AutoSize = True
        Me.lblcreatingvdir.Location = New System.Drawing.Point(89, 163)
        Me.lblcreatingvdir.Name = "lblcreatingvdir"
        Me.lblcreatingvdir.Size = New System.Drawing.Size(132, 13)
        Me.lblcreatingvdir.TabIndex = 3
        Me.lblcreatingvdir.Text = "Creating Virtual Directory..."
        Me.lblcreatingvdir.Visible = False
        '
        'lblAssignWritePerm
        '
        Me.lblAssignWritePerm.AutoSize = True
        Me.lblAssignWritePerm.Location = New System.Drawing.Point(89, 197)
        Me.lblAssignWritePerm.Name = "lblAssignWritePerm"
        Me.lblAssignWritePerm.Size = New System.Drawing.Size(144, 13)
        Me.lblAssignWritePerm.TabIndex = 4
        Me.lblAssignWritePerm.Text = "Assigning Write Permissions.."
        Me.lblAssignWritePerm.Visible = False
        '
        'lblVerifyRegistration
        '
        Me.lblVerifyRegistration.AutoSize = True
        Me.lblVerifyRegistration.Location = New System.Drawing.Point(89, 233)
        Me.lblVerifyRegistration.Name = "lblVerifyRegistration"
        Me.lblVerifyRegistration.Size = New System.Drawing.Size(197, 13)
        Me.lblVerifyRegistration.TabIndex = 5
        Me.lblVerifyRegistration.Text = "Verifying ASP.NET Registered with IIS..."
        Me.lblVerifyRegistration.Visible = False
        '
        'imgcheck_verifyregistration
        '
        Me.imgcheck_verifyregistration.Image = CType(resources.GetObject("imgcheck_verifyregistration.Image"), System.Drawing.Image)
        Me.imgcheck_verifyregistration.Location = New System.Drawing.Point(67, 233)
        Me.imgcheck_verifyregistration.Name = "imgcheck_verifyregistration"
        Me.imgcheck_verifyregistration.Size = New System.Drawing.Size(16, 16)
        Me.imgcheck_verifyregistration.TabIndex = 6
        Me.imgcheck_verifyregistration.TabStop = False
        Me.imgcheck_verifyregistration.Visible = False
        '
        'imgcheck_assignwrite
        '
        Me.imgcheck_assignwrite.Image = CType(resources.GetObject("imgcheck_assignwrite.Image"), System.Drawing.Image)
        Me.imgcheck_assignwrite.Location = New System.Drawing.Point(67, 197)
        Me.imgcheck_assignwrite.Name = "imgcheck_assignwrite"
        Me.imgcheck_assignwrite.Size = New System.Drawing.Size(16, 16)
        Me.imgcheck_assignwrite.TabIndex = 7
        Me.imgcheck_assignwrite.TabStop = False
        Me.imgcheck_assignwrite.Visible = False
        '
        'imgcheck_creatingvdir
        '
        Me.imgcheck_creatingvdir.Image = CType(resources.GetObject("imgcheck_creatingvdir.Image"), System.Drawing.Image)
        Me.imgcheck_creatingvdir.Location = New System.Drawing.Point(67, 163)
        Me.imgcheck_creatingvdir.Name = "imgcheck_creatingvdir"
        Me.imgcheck_creatingvdir.Size = New System.Drawing.Size(16, 16)
        Me.imgcheck_creatingvdir.TabIndex = 8
        Me.imgcheck_creatingvdir.TabStop = False
        Me.imgcheck_creatingvdir.Visible = False
        '
        'btnViewResults
        '
        Me.btnViewResults.Location = New System.Drawing.Point(67, 295)
        Me.btnViewResults.Name = "btnViewResults"
        Me.btnViewResults.Size = New System.Drawing.Size(105, 30)
        Me.btnViewResults.TabIndex = 9
        Me.btnViewResults.Text = "View Results"
        Me.btnViewResults.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnClose.Location = New System.Drawing.Point(178, 295)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(105, 30)
        Me.btnClose.TabIndex = 10
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(61, 22)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(239, 94)
        Me.PictureBox1.TabIndex = 11
        Me.PictureBox1.TabStop = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(120, 97)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(117, 20)
        Me.Label1.TabIndex = 12
        Me.Label1.Text = "Setup Wizard"
        '
        'lblMessage
        '
        Me.lblMessage.AutoSize = True
        Me.lblMessage.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblMessage.Location = New System.Drawing.Point(22, 263)
        Me.lblMessage.Margin = New System.Windows.Forms.Padding(9, 4, 9, 4)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Padding = New System.Windows.Forms.Padding(4)
        Me.lblMessage.Size = New System.Drawing.Size(321, 21)
        Me.lblMessage.TabIndex = 13
        Me.lblMessage.Text = "Setup is complete. Click 'Close' and then click 'Run SolveFen'"
        Me.lblMessage.Visible = False
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(358, 381)
        Me.Controls.Add(Me.lblMessage)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnViewResults)
        Me.Controls.Add(Me.imgcheck_creatingvdir)
        Me.Controls.Add(Me.imgcheck_assignwrite)
        Me.Controls.Add(Me.imgcheck_verifyregistration)
        Me.Controls.Add(Me.lblVerifyRegistration)
        Me.Controls.Add(Me.lblAssignWritePerm)
        Me.Controls.Add(Me.lblcreatingvdir)
        Me.Controls.Add(Me.imgprogress_verifyregistration)
        Me.Controls.Add(Me.imgprogress_assignwrite)
        Me.Controls.Add(Me.imgprogress_createvdir)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.Text = "Setup Wizard"
        CType(Me.imgprogress_createvdir, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.imgprogress_assignwrite, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.imgprogress_verifyregistration, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.imgcheck_verifyregistration, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.imgcheck_assignwrite, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.imgcheck_creatingvdir, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents imgprogress_createvdir As System.Windows.Forms.PictureBox
    Friend WithEvents imgprogress_assignwrite As System.Windows.Forms.PictureBox
    Friend WithEvents imgprogress_verifyregistration As System.Windows.Forms.PictureBox
    Friend WithEvents lblcreatingvdir As System.Windows.Forms.Label
    Friend WithEvents lblAssignWritePerm As System.Windows.Forms.Label
    Friend WithEvents lblVerifyRegistration As System.Windows.Forms.Label
    Friend WithEvents imgcheck_verifyregistration As System.Windows.Forms.PictureBox
    Friend WithEvents imgcheck_assignwrite As System.Windows.Forms.PictureBox
    Friend WithEvents imgcheck_creatingvdir As System.Windows.Forms.PictureBox
    Friend WithEvents btnViewResults As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblMessage As System.Windows.Forms.Label

End Class
