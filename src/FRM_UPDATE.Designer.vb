<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FRM_UPDATE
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FRM_UPDATE))
        Me.LabelStatus = New System.Windows.Forms.Label()
        Me.ProgressBarUpdate = New System.Windows.Forms.ProgressBar()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TXT_VIRSION = New System.Windows.Forms.Label()
        Me.B_UPDATE = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'LabelStatus
        '
        Me.LabelStatus.Location = New System.Drawing.Point(12, 241)
        Me.LabelStatus.Name = "LabelStatus"
        Me.LabelStatus.Size = New System.Drawing.Size(757, 20)
        Me.LabelStatus.TabIndex = 3
        Me.LabelStatus.Text = "..."
        Me.LabelStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ProgressBarUpdate
        '
        Me.ProgressBarUpdate.Location = New System.Drawing.Point(12, 264)
        Me.ProgressBarUpdate.Name = "ProgressBarUpdate"
        Me.ProgressBarUpdate.Size = New System.Drawing.Size(757, 23)
        Me.ProgressBarUpdate.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Cairo SemiBold", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(22, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(757, 50)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "يتوفر تحديث جديد لنظام elrevel مطاعم "
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'TXT_VIRSION
        '
        Me.TXT_VIRSION.Font = New System.Drawing.Font("Tahoma", 20.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TXT_VIRSION.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.TXT_VIRSION.Location = New System.Drawing.Point(22, 59)
        Me.TXT_VIRSION.Name = "TXT_VIRSION"
        Me.TXT_VIRSION.Size = New System.Drawing.Size(757, 50)
        Me.TXT_VIRSION.TabIndex = 5
        Me.TXT_VIRSION.Text = "0.0.0.0"
        Me.TXT_VIRSION.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'B_UPDATE
        '
        Me.B_UPDATE.BackColor = System.Drawing.Color.OrangeRed
        Me.B_UPDATE.Font = New System.Drawing.Font("Sultan bold", 20.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(178, Byte))
        Me.B_UPDATE.ForeColor = System.Drawing.Color.White
        Me.B_UPDATE.Location = New System.Drawing.Point(280, 142)
        Me.B_UPDATE.Name = "B_UPDATE"
        Me.B_UPDATE.Size = New System.Drawing.Size(223, 68)
        Me.B_UPDATE.TabIndex = 6
        Me.B_UPDATE.Text = "بدء التحديث"
        Me.B_UPDATE.UseVisualStyleBackColor = False
        '
        'FRM_UPDATE
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 306)
        Me.Controls.Add(Me.B_UPDATE)
        Me.Controls.Add(Me.TXT_VIRSION)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.LabelStatus)
        Me.Controls.Add(Me.ProgressBarUpdate)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FRM_UPDATE"
        Me.Opacity = 0R
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "تحديث النظام"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label1 As Label
    Friend WithEvents TXT_VIRSION As Label
    Public WithEvents LabelStatus As Label
    Public WithEvents ProgressBarUpdate As ProgressBar
    Public WithEvents B_UPDATE As Button
End Class
