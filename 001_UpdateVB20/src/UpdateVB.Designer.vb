<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UpdateVB
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UpdateVB))
        Me.progress = New System.Windows.Forms.ProgressBar()
        Me.btn_download = New System.Windows.Forms.Button()
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.SuspendLayout()
        '
        'progress
        '
        Me.progress.Dock = System.Windows.Forms.DockStyle.Fill
        Me.progress.Location = New System.Drawing.Point(0, 0)
        Me.progress.Name = "progress"
        Me.progress.Size = New System.Drawing.Size(401, 41)
        Me.progress.TabIndex = 0
        '
        'btn_download
        '
        Me.btn_download.Image = CType(resources.GetObject("btn_download.Image"), System.Drawing.Image)
        Me.btn_download.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btn_download.Location = New System.Drawing.Point(0, 0)
        Me.btn_download.Name = "btn_download"
        Me.btn_download.Size = New System.Drawing.Size(401, 41)
        Me.btn_download.TabIndex = 1
        Me.btn_download.Text = "A New Update Is Available! Click Here To Download It Now"
        Me.btn_download.UseVisualStyleBackColor = True
        Me.btn_download.Visible = False
        '
        'BackgroundWorker1
        '
        Me.BackgroundWorker1.WorkerReportsProgress = True
        Me.BackgroundWorker1.WorkerSupportsCancellation = True
        '
        'UpdateVB
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.btn_download)
        Me.Controls.Add(Me.progress)
        Me.Name = "UpdateVB"
        Me.Size = New System.Drawing.Size(401, 41)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents progress As System.Windows.Forms.ProgressBar
    Friend WithEvents btn_download As System.Windows.Forms.Button
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker

End Class
