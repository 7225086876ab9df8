<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Main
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Main))
        Me.ProgressBar = New System.Windows.Forms.ProgressBar()
        Me.Label_Description = New System.Windows.Forms.Label()
        Me.Label_Progress = New System.Windows.Forms.Label()
        Me.Starter = New System.Windows.Forms.Timer(Me.components)
        Me.DownloadFileTimer = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'ProgressBar
        '
        Me.ProgressBar.Location = New System.Drawing.Point(11, 41)
        Me.ProgressBar.MarqueeAnimationSpeed = 50
        Me.ProgressBar.Name = "ProgressBar"
        Me.ProgressBar.Size = New System.Drawing.Size(601, 23)
        Me.ProgressBar.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.ProgressBar.TabIndex = 1
        '
        'Label_Description
        '
        Me.Label_Description.AutoSize = True
        Me.Label_Description.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label_Description.Location = New System.Drawing.Point(12, 9)
        Me.Label_Description.Name = "Label_Description"
        Me.Label_Description.Size = New System.Drawing.Size(90, 21)
        Me.Label_Description.TabIndex = 3
        Me.Label_Description.Text = "Initializing..."
        Me.Label_Description.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label_Progress
        '
        Me.Label_Progress.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label_Progress.Location = New System.Drawing.Point(474, 9)
        Me.Label_Progress.Name = "Label_Progress"
        Me.Label_Progress.Size = New System.Drawing.Size(138, 21)
        Me.Label_Progress.TabIndex = 4
        Me.Label_Progress.Text = "0%"
        Me.Label_Progress.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Starter
        '
        '
        'DownloadFileTimer
        '
        '
        'Main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(624, 81)
        Me.Controls.Add(Me.Label_Description)
        Me.Controls.Add(Me.Label_Progress)
        Me.Controls.Add(Me.ProgressBar)
        Me.Font = New System.Drawing.Font("Segoe UI", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ForeColor = System.Drawing.Color.Black
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(3, 5, 3, 5)
        Me.MaximizeBox = False
        Me.Name = "Main"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "seDirector Updater"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents Label_Description As System.Windows.Forms.Label
    Friend WithEvents Label_Progress As System.Windows.Forms.Label
    Friend WithEvents Starter As System.Windows.Forms.Timer
    Friend WithEvents DownloadFileTimer As System.Windows.Forms.Timer
End Class
