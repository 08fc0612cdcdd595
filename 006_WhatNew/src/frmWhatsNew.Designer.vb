<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmWhatsNew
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmWhatsNew))
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.PIC = New System.Windows.Forms.PictureBox()
        Me.WEB = New System.Windows.Forms.WebBrowser()
        Me.CHK = New System.Windows.Forms.CheckBox()
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        CType(Me.PIC, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.Controls.Add(Me.Panel2)
        Me.Panel1.Location = New System.Drawing.Point(3, 27)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(1001, 618)
        Me.Panel1.TabIndex = 0
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.PIC)
        Me.Panel2.Controls.Add(Me.WEB)
        Me.Panel2.Location = New System.Drawing.Point(5, 5)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(987, 585)
        Me.Panel2.TabIndex = 2
        '
        'PIC
        '
        Me.PIC.Location = New System.Drawing.Point(-8, -5)
        Me.PIC.Name = "PIC"
        Me.PIC.Size = New System.Drawing.Size(988, 585)
        Me.PIC.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PIC.TabIndex = 1
        Me.PIC.TabStop = False
        '
        'WEB
        '
        Me.WEB.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WEB.Location = New System.Drawing.Point(0, 0)
        Me.WEB.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WEB.Name = "WEB"
        Me.WEB.Size = New System.Drawing.Size(987, 585)
        Me.WEB.TabIndex = 0
        '
        'CHK
        '
        Me.CHK.AutoSize = True
        Me.CHK.BackColor = System.Drawing.Color.MediumSeaGreen
        Me.CHK.Font = New System.Drawing.Font("Verdana", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CHK.Location = New System.Drawing.Point(757, 8)
        Me.CHK.Name = "CHK"
        Me.CHK.Size = New System.Drawing.Size(228, 18)
        Me.CHK.TabIndex = 3
        Me.CHK.Text = "Don't Show this screen in future"
        Me.CHK.UseVisualStyleBackColor = False
        '
        'frmWhatsNew
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(997, 621)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.CHK)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmWhatsNew"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Whats New"
        Me.Panel1.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        CType(Me.PIC, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents PIC As System.Windows.Forms.PictureBox
    Friend WithEvents WEB As System.Windows.Forms.WebBrowser
    Friend WithEvents CHK As System.Windows.Forms.CheckBox

End Class
