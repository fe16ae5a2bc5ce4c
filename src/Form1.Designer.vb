<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
    Me.bttnClose = New System.Windows.Forms.Button()
    Me.FileProgress = New System.Windows.Forms.ProgressBar()
    Me.lstUnits = New System.Windows.Forms.CheckedListBox()
    Me.lblStatus = New System.Windows.Forms.Label()
    Me.bttnRefresh = New System.Windows.Forms.Button()
    Me.bttnUpload = New System.Windows.Forms.Button()
    Me.bttnEnterIP = New System.Windows.Forms.Button()
    Me.SuspendLayout()
    '
    'bttnClose
    '
    Me.bttnClose.Location = New System.Drawing.Point(256, 151)
    Me.bttnClose.Name = "bttnClose"
    Me.bttnClose.Size = New System.Drawing.Size(73, 40)
    Me.bttnClose.TabIndex = 1
    Me.bttnClose.Text = "Close"
    Me.bttnClose.UseVisualStyleBackColor = True
    '
    'FileProgress
    '
    Me.FileProgress.Location = New System.Drawing.Point(6, 125)
    Me.FileProgress.Name = "FileProgress"
    Me.FileProgress.Size = New System.Drawing.Size(323, 17)
    Me.FileProgress.TabIndex = 2
    '
    'lstUnits
    '
    Me.lstUnits.CheckOnClick = True
    Me.lstUnits.FormattingEnabled = True
    Me.lstUnits.Location = New System.Drawing.Point(6, 38)
    Me.lstUnits.Name = "lstUnits"
    Me.lstUnits.Size = New System.Drawing.Size(323, 79)
    Me.lstUnits.TabIndex = 3
    Me.lstUnits.Visible = False
    '
    'lblStatus
    '
    Me.lblStatus.Location = New System.Drawing.Point(7, 9)
    Me.lblStatus.Name = "lblStatus"
    Me.lblStatus.Size = New System.Drawing.Size(321, 106)
    Me.lblStatus.TabIndex = 4
    Me.lblStatus.Text = "Searching for available units ..."
    '
    'bttnRefresh
    '
    Me.bttnRefresh.Location = New System.Drawing.Point(6, 151)
    Me.bttnRefresh.Name = "bttnRefresh"
    Me.bttnRefresh.Size = New System.Drawing.Size(73, 40)
    Me.bttnRefresh.TabIndex = 6
    Me.bttnRefresh.Text = "Instument Search"
    Me.bttnRefresh.UseVisualStyleBackColor = True
    Me.bttnRefresh.Visible = False
    '
    'bttnUpload
    '
    Me.bttnUpload.Location = New System.Drawing.Point(177, 151)
    Me.bttnUpload.Name = "bttnUpload"
    Me.bttnUpload.Size = New System.Drawing.Size(73, 40)
    Me.bttnUpload.TabIndex = 7
    Me.bttnUpload.Text = "Install Firmware"
    Me.bttnUpload.UseVisualStyleBackColor = True
    '
    'bttnEnterIP
    '
    Me.bttnEnterIP.Location = New System.Drawing.Point(85, 151)
    Me.bttnEnterIP.Name = "bttnEnterIP"
    Me.bttnEnterIP.Size = New System.Drawing.Size(73, 40)
    Me.bttnEnterIP.TabIndex = 8
    Me.bttnEnterIP.Text = "Enter IP Address"
    Me.bttnEnterIP.UseVisualStyleBackColor = True
    '
    'Form1
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(336, 197)
    Me.Controls.Add(Me.bttnEnterIP)
    Me.Controls.Add(Me.bttnUpload)
    Me.Controls.Add(Me.bttnRefresh)
    Me.Controls.Add(Me.lstUnits)
    Me.Controls.Add(Me.FileProgress)
    Me.Controls.Add(Me.bttnClose)
    Me.Controls.Add(Me.lblStatus)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "Form1"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    Me.Text = "Rendalor Handheld Firmware Installation"
    Me.TopMost = True
    Me.ResumeLayout(False)

  End Sub
    Friend WithEvents bttnClose As System.Windows.Forms.Button
    Friend WithEvents FileProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents lstUnits As System.Windows.Forms.CheckedListBox
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents bttnRefresh As System.Windows.Forms.Button
    Friend WithEvents bttnUpload As System.Windows.Forms.Button
    Friend WithEvents bttnEnterIP As System.Windows.Forms.Button

End Class
