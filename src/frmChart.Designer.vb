<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmChart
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmChart))
        Me.lblDate1 = New System.Windows.Forms.Label()
        Me.lblDate2 = New System.Windows.Forms.Label()
        Me.lblDay1 = New System.Windows.Forms.Label()
        Me.lblDay2 = New System.Windows.Forms.Label()
        Me.picWeek = New System.Windows.Forms.PictureBox()
        Me.picNight = New System.Windows.Forms.PictureBox()
        Me.picNext = New System.Windows.Forms.PictureBox()
        Me.picBack = New System.Windows.Forms.PictureBox()
        Me.picChart7 = New System.Windows.Forms.PictureBox()
        Me.picChart6 = New System.Windows.Forms.PictureBox()
        Me.picChart5 = New System.Windows.Forms.PictureBox()
        Me.picChart4 = New System.Windows.Forms.PictureBox()
        Me.picChart3 = New System.Windows.Forms.PictureBox()
        Me.picChart2 = New System.Windows.Forms.PictureBox()
        Me.picChart1 = New System.Windows.Forms.PictureBox()
        CType(Me.picWeek, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picNight, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picNext, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picBack, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picChart7, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picChart6, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picChart5, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picChart4, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picChart3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picChart2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picChart1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblDate1
        '
        Me.lblDate1.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblDate1.Location = New System.Drawing.Point(76, 34)
        Me.lblDate1.Name = "lblDate1"
        Me.lblDate1.Size = New System.Drawing.Size(80, 16)
        Me.lblDate1.TabIndex = 29
        Me.lblDate1.Text = "Label"
        Me.lblDate1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblDate2
        '
        Me.lblDate2.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblDate2.Location = New System.Drawing.Point(861, 34)
        Me.lblDate2.Name = "lblDate2"
        Me.lblDate2.Size = New System.Drawing.Size(80, 16)
        Me.lblDate2.TabIndex = 30
        Me.lblDate2.Text = "22-22"
        Me.lblDate2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblDay1
        '
        Me.lblDay1.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblDay1.Location = New System.Drawing.Point(76, 20)
        Me.lblDay1.Name = "lblDay1"
        Me.lblDay1.Size = New System.Drawing.Size(80, 16)
        Me.lblDay1.TabIndex = 33
        Me.lblDay1.Text = "Label"
        Me.lblDay1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblDay2
        '
        Me.lblDay2.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(238, Byte))
        Me.lblDay2.Location = New System.Drawing.Point(861, 20)
        Me.lblDay2.Name = "lblDay2"
        Me.lblDay2.Size = New System.Drawing.Size(80, 16)
        Me.lblDay2.TabIndex = 34
        Me.lblDay2.Text = "Poniedziałek"
        Me.lblDay2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'picWeek
        '
        Me.picWeek.Image = My.Resources.Resources.btn_7d_n
        Me.picWeek.Location = New System.Drawing.Point(254, 20)
        Me.picWeek.Name = "picWeek"
        Me.picWeek.Size = New System.Drawing.Size(32, 32)
        Me.picWeek.TabIndex = 36
        Me.picWeek.TabStop = False
        '
        'picNight
        '
        Me.picNight.Image = My.Resources.Resources.btn_day2_n
        Me.picNight.Location = New System.Drawing.Point(216, 20)
        Me.picNight.Name = "picNight"
        Me.picNight.Size = New System.Drawing.Size(32, 32)
        Me.picNight.TabIndex = 35
        Me.picNight.TabStop = False
        '
        'picNext
        '
        Me.picNext.Image = My.Resources.Resources.btn_next
        Me.picNext.Location = New System.Drawing.Point(161, 20)
        Me.picNext.Name = "picNext"
        Me.picNext.Size = New System.Drawing.Size(32, 32)
        Me.picNext.TabIndex = 32
        Me.picNext.TabStop = False
        '
        'picBack
        '
        Me.picBack.BackColor = System.Drawing.Color.Gray
        Me.picBack.Image = My.Resources.Resources.btn_back
        Me.picBack.Location = New System.Drawing.Point(36, 20)
        Me.picBack.Name = "picBack"
        Me.picBack.Size = New System.Drawing.Size(32, 32)
        Me.picBack.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picBack.TabIndex = 31
        Me.picBack.TabStop = False
        '
        'picChart7
        '
        Me.picChart7.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.picChart7.Location = New System.Drawing.Point(311, 344)
        Me.picChart7.Name = "picChart7"
        Me.picChart7.Size = New System.Drawing.Size(40, 40)
        Me.picChart7.TabIndex = 26
        Me.picChart7.TabStop = False
        Me.picChart7.Visible = False
        '
        'picChart6
        '
        Me.picChart6.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.picChart6.Location = New System.Drawing.Point(250, 344)
        Me.picChart6.Name = "picChart6"
        Me.picChart6.Size = New System.Drawing.Size(40, 40)
        Me.picChart6.TabIndex = 25
        Me.picChart6.TabStop = False
        Me.picChart6.Visible = False
        '
        'picChart5
        '
        Me.picChart5.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.picChart5.Location = New System.Drawing.Point(189, 344)
        Me.picChart5.Name = "picChart5"
        Me.picChart5.Size = New System.Drawing.Size(40, 40)
        Me.picChart5.TabIndex = 24
        Me.picChart5.TabStop = False
        Me.picChart5.Visible = False
        '
        'picChart4
        '
        Me.picChart4.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.picChart4.Location = New System.Drawing.Point(130, 344)
        Me.picChart4.Name = "picChart4"
        Me.picChart4.Size = New System.Drawing.Size(40, 40)
        Me.picChart4.TabIndex = 23
        Me.picChart4.TabStop = False
        Me.picChart4.Visible = False
        '
        'picChart3
        '
        Me.picChart3.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.picChart3.Location = New System.Drawing.Point(71, 344)
        Me.picChart3.Name = "picChart3"
        Me.picChart3.Size = New System.Drawing.Size(40, 40)
        Me.picChart3.TabIndex = 22
        Me.picChart3.TabStop = False
        Me.picChart3.Visible = False
        '
        'picChart2
        '
        Me.picChart2.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.picChart2.Location = New System.Drawing.Point(12, 344)
        Me.picChart2.Name = "picChart2"
        Me.picChart2.Size = New System.Drawing.Size(40, 40)
        Me.picChart2.TabIndex = 21
        Me.picChart2.TabStop = False
        Me.picChart2.Visible = False
        '
        'picChart1
        '
        Me.picChart1.BackColor = System.Drawing.Color.White
        Me.picChart1.Location = New System.Drawing.Point(0, 56)
        Me.picChart1.Name = "picChart1"
        Me.picChart1.Size = New System.Drawing.Size(1512, 270)
        Me.picChart1.TabIndex = 14
        Me.picChart1.TabStop = False
        '
        'frmChart
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1187, 326)
        Me.Controls.Add(Me.picWeek)
        Me.Controls.Add(Me.picNight)
        Me.Controls.Add(Me.lblDay2)
        Me.Controls.Add(Me.lblDay1)
        Me.Controls.Add(Me.picNext)
        Me.Controls.Add(Me.picBack)
        Me.Controls.Add(Me.lblDate2)
        Me.Controls.Add(Me.lblDate1)
        Me.Controls.Add(Me.picChart7)
        Me.Controls.Add(Me.picChart6)
        Me.Controls.Add(Me.picChart5)
        Me.Controls.Add(Me.picChart4)
        Me.Controls.Add(Me.picChart3)
        Me.Controls.Add(Me.picChart2)
        Me.Controls.Add(Me.picChart1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmChart"
        Me.Text = "frmChart"
        CType(Me.picWeek, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picNight, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picNext, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picBack, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picChart7, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picChart6, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picChart5, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picChart4, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picChart3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picChart2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picChart1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picChart1 As System.Windows.Forms.PictureBox
    Friend WithEvents picChart2 As System.Windows.Forms.PictureBox
    Friend WithEvents picChart3 As System.Windows.Forms.PictureBox
    Friend WithEvents picChart4 As System.Windows.Forms.PictureBox
    Friend WithEvents picChart5 As System.Windows.Forms.PictureBox
    Friend WithEvents picChart6 As System.Windows.Forms.PictureBox
    Friend WithEvents picChart7 As System.Windows.Forms.PictureBox
    Friend WithEvents lblDate1 As System.Windows.Forms.Label
    Friend WithEvents lblDate2 As System.Windows.Forms.Label
    Friend WithEvents picBack As System.Windows.Forms.PictureBox
    Friend WithEvents picNext As System.Windows.Forms.PictureBox
    Friend WithEvents lblDay1 As System.Windows.Forms.Label
    Friend WithEvents lblDay2 As System.Windows.Forms.Label
    Friend WithEvents picNight As System.Windows.Forms.PictureBox
    Friend WithEvents picWeek As System.Windows.Forms.PictureBox
End Class
