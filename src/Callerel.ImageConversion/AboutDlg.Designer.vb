<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AboutDlg
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents closeBtn As System.Windows.Forms.Button
    Friend WithEvents label2 As System.Windows.Forms.Label
    Friend WithEvents label3 As System.Windows.Forms.Label
    Friend WithEvents label1 As System.Windows.Forms.Label
    Friend WithEvents versionLB As System.Windows.Forms.Label
    Friend WithEvents label4 As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AboutDlg))
        Me.closeBtn = New System.Windows.Forms.Button
        Me.label2 = New System.Windows.Forms.Label
        Me.label3 = New System.Windows.Forms.Label
        Me.label1 = New System.Windows.Forms.Label
        Me.versionLB = New System.Windows.Forms.Label
        Me.label4 = New System.Windows.Forms.Label
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'closeBtn
        '
        Me.closeBtn.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.closeBtn.Location = New System.Drawing.Point(264, 192)
        Me.closeBtn.Name = "closeBtn"
        Me.closeBtn.Size = New System.Drawing.Size(80, 24)
        Me.closeBtn.TabIndex = 5
        Me.closeBtn.Text = "Close"
        '
        'label2
        '
        Me.label2.Location = New System.Drawing.Point(56, 120)
        Me.label2.Name = "label2"
        Me.label2.Size = New System.Drawing.Size(256, 20)
        Me.label2.TabIndex = 3
        Me.label2.Text = "Copyright © 2006 Example Software Ltd"
        Me.label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'label3
        '
        Me.label3.Location = New System.Drawing.Point(56, 144)
        Me.label3.Name = "label3"
        Me.label3.Size = New System.Drawing.Size(226, 20)
        Me.label3.TabIndex = 4
        Me.label3.Text = "All Rights Reserved"
        Me.label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'label1
        '
        Me.label1.Location = New System.Drawing.Point(56, 24)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(96, 20)
        Me.label1.TabIndex = 0
        Me.label1.Text = "Image Conversion"
        Me.label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'versionLB
        '
        Me.versionLB.Location = New System.Drawing.Point(56, 48)
        Me.versionLB.Name = "versionLB"
        Me.versionLB.Size = New System.Drawing.Size(128, 20)
        Me.versionLB.TabIndex = 1
        Me.versionLB.Text = "Version"
        Me.versionLB.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'label4
        '
        Me.label4.Location = New System.Drawing.Point(56, 72)
        Me.label4.Name = "label4"
        Me.label4.Size = New System.Drawing.Size(264, 28)
        Me.label4.TabIndex = 2
        Me.label4.Text = "A plugin module for the DataBatcher application that comes built-in as standard."
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(8, 16)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(32, 32)
        Me.PictureBox1.TabIndex = 6
        Me.PictureBox1.TabStop = False
        '
        'AboutDlg
        '
        Me.AcceptButton = Me.closeBtn
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.closeBtn
        Me.ClientSize = New System.Drawing.Size(352, 225)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.closeBtn)
        Me.Controls.Add(Me.label2)
        Me.Controls.Add(Me.label3)
        Me.Controls.Add(Me.label1)
        Me.Controls.Add(Me.versionLB)
        Me.Controls.Add(Me.label4)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AboutDlg"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "About Image Conversion"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
End Class
