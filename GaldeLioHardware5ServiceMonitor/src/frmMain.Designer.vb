<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.cmdServiceLog = New System.Windows.Forms.Button()
        Me.cmdAbout = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(12, 12)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(360, 40)
        Me.lblStatus.TabIndex = 0
        '
        'cmdServiceLog
        '
        Me.cmdServiceLog.Location = New System.Drawing.Point(12, 60)
        Me.cmdServiceLog.Name = "cmdServiceLog"
        Me.cmdServiceLog.Size = New System.Drawing.Size(110, 26)
        Me.cmdServiceLog.TabIndex = 1
        Me.cmdServiceLog.Text = "Service &Log..."
        '
        'cmdAbout
        '
        Me.cmdAbout.Location = New System.Drawing.Point(128, 60)
        Me.cmdAbout.Name = "cmdAbout"
        Me.cmdAbout.Size = New System.Drawing.Size(110, 26)
        Me.cmdAbout.TabIndex = 2
        Me.cmdAbout.Text = "&About..."
        '
        'frmMain
        '
        Me.ClientSize = New System.Drawing.Size(384, 98)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.cmdServiceLog)
        Me.Controls.Add(Me.cmdAbout)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.Text = "Hardware Service Monitor"
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents cmdServiceLog As System.Windows.Forms.Button
    Friend WithEvents cmdAbout As System.Windows.Forms.Button
End Class
