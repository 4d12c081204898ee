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
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.lnkSetupWizard = New System.Windows.Forms.LinkLabel()
        Me.btnRunSolveFen = New System.Windows.Forms.Button()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(55, 27)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(254, 95)
        Me.PictureBox1.TabIndex = 2
        Me.PictureBox1.TabStop = False
        '
        'lnkSetupWizard
        '
        Me.lnkSetupWizard.AutoSize = True
        Me.lnkSetupWizard.LinkColor = System.Drawing.Color.Gray
        Me.lnkSetupWizard.Location = New System.Drawing.Point(123, 191)
        Me.lnkSetupWizard.Name = "lnkSetupWizard"
        Me.lnkSetupWizard.Size = New System.Drawing.Size(94, 13)
        Me.lnkSetupWizard.TabIndex = 4
        Me.lnkSetupWizard.TabStop = True
        Me.lnkSetupWizard.Text = "Run Setup Wizard"
        '
        'btnRunSolveFen
        '
        Me.btnRunSolveFen.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRunSolveFen.Location = New System.Drawing.Point(49, 117)
        Me.btnRunSolveFen.Name = "btnRunSolveFen"
        Me.btnRunSolveFen.Size = New System.Drawing.Size(248, 51)
        Me.btnRunSolveFen.TabIndex = 5
        Me.btnRunSolveFen.Text = "Run SolveFen"
        Me.btnRunSolveFen.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(347, 287)
        Me.Controls.Add(Me.btnRunSolveFen)
        Me.Controls.Add(Me.lnkSetupWizard)
        Me.Controls.Add(Me.PictureBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.Text = "SolveFen Startup"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents lnkSetupWizard As System.Windows.Forms.LinkLabel
    Friend WithEvents btnRunSolveFen As System.Windows.Forms.Button

End Class
