<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DownloadUpdatesForm
    Inherits System.Windows.Forms.Form
    '''<summary>
    '''Required designer variable.
    '''</summary>
    Private components As System.ComponentModel.IContainer = Nothing

    '''<summary>
    '''Clean up any resources being used.
    '''</summary>
    '''<param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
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

    '''<summary>
    '''Required method for Designer support - do not modify
    '''the contents of this method with the code editor.
    '''</summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnSkip = New System.Windows.Forms.Button()
        Me.textStatus = New System.Windows.Forms.TextBox()
        Me.btnStartDownload = New System.Windows.Forms.Button()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnSkip
        '
        Me.btnSkip.Location = New System.Drawing.Point(102, 56)
        Me.btnSkip.Name = "btnSkip"
        Me.btnSkip.Size = New System.Drawing.Size(93, 23)
        Me.btnSkip.TabIndex = 23
        Me.btnSkip.Text = "تخطي"
        Me.btnSkip.UseVisualStyleBackColor = True
        '
        'textStatus
        '
        Me.textStatus.BackColor = System.Drawing.Color.White
        Me.textStatus.Font = New System.Drawing.Font("Times New Roman", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.textStatus.ForeColor = System.Drawing.SystemColors.WindowText
        Me.textStatus.Location = New System.Drawing.Point(102, 12)
        Me.textStatus.Multiline = True
        Me.textStatus.Name = "textStatus"
        Me.textStatus.ReadOnly = True
        Me.textStatus.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.textStatus.Size = New System.Drawing.Size(268, 26)
        Me.textStatus.TabIndex = 22
        Me.textStatus.Text = "تم العثور على نسخة أحدث ، للمتابعة اضغط تحديث"
        '
        'btnStartDownload
        '
        Me.btnStartDownload.Location = New System.Drawing.Point(201, 56)
        Me.btnStartDownload.Name = "btnStartDownload"
        Me.btnStartDownload.Size = New System.Drawing.Size(99, 23)
        Me.btnStartDownload.TabIndex = 20
        Me.btnStartDownload.Text = "تحديث"
        Me.btnStartDownload.UseVisualStyleBackColor = True
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = My.Resources.Resources.loading
        Me.PictureBox1.Location = New System.Drawing.Point(14, 13)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(82, 66)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabIndex = 24
        Me.PictureBox1.TabStop = False
        '
        'DownloadUpdatesForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(385, 93)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.btnSkip)
        Me.Controls.Add(Me.textStatus)
        Me.Controls.Add(Me.btnStartDownload)
        Me.Name = "DownloadUpdatesForm"
        Me.Text = "شاشة تحديث البرنامج"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents btnSkip As System.Windows.Forms.Button
    Private WithEvents textStatus As System.Windows.Forms.TextBox
    Private WithEvents btnStartDownload As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
End Class
