<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmError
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
        Me.OKButton = New System.Windows.Forms.Button()
        Me.TxtMessage = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel()
        Me.CopyToClip = New System.Windows.Forms.Button()
        Me.ReportButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'OKButton
        '
        Me.OKButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.OKButton.Location = New System.Drawing.Point(375, 413)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(103, 23)
        Me.OKButton.TabIndex = 0
        Me.OKButton.Text = "&OK"
        Me.OKButton.UseVisualStyleBackColor = True
        '
        'TxtMessage
        '
        Me.TxtMessage.BackColor = System.Drawing.SystemColors.Window
        Me.TxtMessage.Location = New System.Drawing.Point(13, 83)
        Me.TxtMessage.Multiline = True
        Me.TxtMessage.Name = "TxtMessage"
        Me.TxtMessage.ReadOnly = True
        Me.TxtMessage.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TxtMessage.Size = New System.Drawing.Size(607, 315)
        Me.TxtMessage.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(12, 19)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(608, 26)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "An unexpected error was detected in BravoBex." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Please report this error by pasting the i" &
    "nformation below into an instant HelpDesk request here:"
        '
        'LinkLabel1
        '
        Me.LinkLabel1.AutoSize = True
        Me.LinkLabel1.Location = New System.Drawing.Point(12, 57)
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.Size = New System.Drawing.Size(320, 13)
        Me.LinkLabel1.TabIndex = 3
        Me.LinkLabel1.TabStop = True
        Me.LinkLabel1.Text = "&http://www.bravobex.com/support/instant_helpdesk_request.htm"
        '
        'CopyToClip
        '
        Me.CopyToClip.Location = New System.Drawing.Point(157, 413)
        Me.CopyToClip.Name = "CopyToClip"
        Me.CopyToClip.Size = New System.Drawing.Size(103, 23)
        Me.CopyToClip.TabIndex = 4
        Me.CopyToClip.Text = "&Copy To Clipboard"
        Me.CopyToClip.UseVisualStyleBackColor = True
        '
        'ReportButton
        '
        Me.ReportButton.Location = New System.Drawing.Point(266, 413)
        Me.ReportButton.Name = "ReportButton"
        Me.ReportButton.Size = New System.Drawing.Size(103, 23)
        Me.ReportButton.TabIndex = 5
        Me.ReportButton.Text = "&Report Error"
        Me.ReportButton.UseVisualStyleBackColor = True
        '
        'FrmError
        '
        Me.AcceptButton = Me.CopyToClip
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.OKButton
        Me.CausesValidation = False
        Me.ClientSize = New System.Drawing.Size(634, 448)
        Me.Controls.Add(Me.ReportButton)
        Me.Controls.Add(Me.CopyToClip)
        Me.Controls.Add(Me.OKButton)
        Me.Controls.Add(Me.LinkLabel1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TxtMessage)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmError"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Program Error Detected"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents OKButton As Button
    Friend WithEvents TxtMessage As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents LinkLabel1 As LinkLabel
    Friend WithEvents CopyToClip As Button
    Friend WithEvents ReportButton As Button
End Class
