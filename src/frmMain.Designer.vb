<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form は、コンポーネント一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.cmdShoot = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOpenOutputSettings = New System.Windows.Forms.Button()
        Me.cmdSaveImage = New System.Windows.Forms.Button()
        Me.cmdOpenComSettings = New System.Windows.Forms.Button()
        Me.chkContinuousShoot = New System.Windows.Forms.CheckBox()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.PictureBox1.Location = New System.Drawing.Point(3, 37)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(752, 480)
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'cmdShoot
        '
        Me.cmdShoot.Location = New System.Drawing.Point(281, 1)
        Me.cmdShoot.Name = "cmdShoot"
        Me.cmdShoot.Size = New System.Drawing.Size(77, 30)
        Me.cmdShoot.TabIndex = 5
        Me.cmdShoot.Text = "Single Shoot"
        Me.cmdShoot.UseVisualStyleBackColor = True
        Me.cmdShoot.Visible = False
        '
        'cmdCancel
        '
        Me.cmdCancel.Enabled = False
        Me.cmdCancel.Location = New System.Drawing.Point(544, 1)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(77, 30)
        Me.cmdCancel.TabIndex = 4
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        Me.cmdCancel.Visible = False
        '
        'cmdOpenOutputSettings
        '
        Me.cmdOpenOutputSettings.Location = New System.Drawing.Point(179, 1)
        Me.cmdOpenOutputSettings.Name = "cmdOpenOutputSettings"
        Me.cmdOpenOutputSettings.Size = New System.Drawing.Size(96, 30)
        Me.cmdOpenOutputSettings.TabIndex = 2
        Me.cmdOpenOutputSettings.Text = "Image Config."
        Me.cmdOpenOutputSettings.UseVisualStyleBackColor = True
        '
        'cmdSaveImage
        '
        Me.cmdSaveImage.Enabled = False
        Me.cmdSaveImage.Location = New System.Drawing.Point(627, 1)
        Me.cmdSaveImage.Name = "cmdSaveImage"
        Me.cmdSaveImage.Size = New System.Drawing.Size(101, 30)
        Me.cmdSaveImage.TabIndex = 6
        Me.cmdSaveImage.Text = "Save Image"
        Me.cmdSaveImage.UseVisualStyleBackColor = True
        '
        'cmdOpenComSettings
        '
        Me.cmdOpenComSettings.Location = New System.Drawing.Point(3, 1)
        Me.cmdOpenComSettings.Name = "cmdOpenComSettings"
        Me.cmdOpenComSettings.Size = New System.Drawing.Size(82, 30)
        Me.cmdOpenComSettings.TabIndex = 0
        Me.cmdOpenComSettings.Text = "Port Config."
        Me.cmdOpenComSettings.UseVisualStyleBackColor = True
        '
        'chkContinuousShoot
        '
        Me.chkContinuousShoot.Appearance = System.Windows.Forms.Appearance.Button
        Me.chkContinuousShoot.Location = New System.Drawing.Point(364, 1)
        Me.chkContinuousShoot.Name = "chkContinuousShoot"
        Me.chkContinuousShoot.Size = New System.Drawing.Size(174, 30)
        Me.chkContinuousShoot.TabIndex = 3
        Me.chkContinuousShoot.Text = "Continuous Shoot"
        Me.chkContinuousShoot.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.chkContinuousShoot.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(759, 520)
        Me.Controls.Add(Me.chkContinuousShoot)
        Me.Controls.Add(Me.cmdOpenComSettings)
        Me.Controls.Add(Me.cmdSaveImage)
        Me.Controls.Add(Me.cmdOpenOutputSettings)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdShoot)
        Me.Controls.Add(Me.PictureBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.Text = "Continuous Shoot (TestVersion Apr.24,2013)"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents cmdShoot As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdOpenOutputSettings As System.Windows.Forms.Button
    Friend WithEvents cmdSaveImage As System.Windows.Forms.Button
    Friend WithEvents cmdOpenComSettings As System.Windows.Forms.Button
    Friend WithEvents chkContinuousShoot As System.Windows.Forms.CheckBox

End Class
