<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConnections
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmConnections))
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdRefresh = New System.Windows.Forms.Button()
        Me.tvwMain = New System.Windows.Forms.TreeView()
        Me.imgIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.lvwEvents = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.pnlServerInfo = New System.Windows.Forms.Panel()
        Me.lblServerStartTime = New System.Windows.Forms.Label()
        Me.lblServerVersion = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.pnlClientInfo = New System.Windows.Forms.Panel()
        Me.lblClientLocation = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.lblClientConnectTime = New System.Windows.Forms.Label()
        Me.lblClientReference = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.pnlServerInfo.SuspendLayout()
        Me.pnlClientInfo.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdOK.Location = New System.Drawing.Point(741, 540)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 1
        Me.cmdOK.Text = "Close"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdRefresh
        '
        Me.cmdRefresh.Location = New System.Drawing.Point(12, 4)
        Me.cmdRefresh.Name = "cmdRefresh"
        Me.cmdRefresh.Size = New System.Drawing.Size(75, 23)
        Me.cmdRefresh.TabIndex = 3
        Me.cmdRefresh.Text = "Refresh"
        Me.cmdRefresh.UseVisualStyleBackColor = True
        '
        'tvwMain
        '
        Me.tvwMain.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.tvwMain.HideSelection = False
        Me.tvwMain.ImageIndex = 0
        Me.tvwMain.ImageList = Me.imgIcons
        Me.tvwMain.Location = New System.Drawing.Point(12, 33)
        Me.tvwMain.Name = "tvwMain"
        Me.tvwMain.SelectedImageIndex = 0
        Me.tvwMain.ShowNodeToolTips = True
        Me.tvwMain.Size = New System.Drawing.Size(230, 502)
        Me.tvwMain.TabIndex = 4
        '
        'imgIcons
        '
        Me.imgIcons.ImageStream = CType(resources.GetObject("imgIcons.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgIcons.TransparentColor = System.Drawing.Color.Transparent
        Me.imgIcons.Images.SetKeyName(0, "tick16px.png")
        Me.imgIcons.Images.SetKeyName(1, "cross16px.png")
        Me.imgIcons.Images.SetKeyName(2, "Folder Closed Flashy 16.ico")
        Me.imgIcons.Images.SetKeyName(3, "Internet Connection 16.ico")
        Me.imgIcons.Images.SetKeyName(4, "Settings 16.ico")
        '
        'lvwEvents
        '
        Me.lvwEvents.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvwEvents.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3})
        Me.lvwEvents.FullRowSelect = True
        Me.lvwEvents.HideSelection = False
        Me.lvwEvents.Location = New System.Drawing.Point(248, 107)
        Me.lvwEvents.Name = "lvwEvents"
        Me.lvwEvents.Size = New System.Drawing.Size(568, 427)
        Me.lvwEvents.SmallImageList = Me.imgIcons
        Me.lvwEvents.TabIndex = 5
        Me.lvwEvents.UseCompatibleStateImageBehavior = False
        Me.lvwEvents.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = ""
        Me.ColumnHeader1.Width = 24
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Time"
        Me.ColumnHeader2.Width = 121
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "Event"
        Me.ColumnHeader3.Width = 397
        '
        'pnlServerInfo
        '
        Me.pnlServerInfo.BackColor = System.Drawing.SystemColors.Control
        Me.pnlServerInfo.Controls.Add(Me.lblServerStartTime)
        Me.pnlServerInfo.Controls.Add(Me.lblServerVersion)
        Me.pnlServerInfo.Controls.Add(Me.Label2)
        Me.pnlServerInfo.Controls.Add(Me.Label1)
        Me.pnlServerInfo.Location = New System.Drawing.Point(248, 33)
        Me.pnlServerInfo.Name = "pnlServerInfo"
        Me.pnlServerInfo.Size = New System.Drawing.Size(210, 68)
        Me.pnlServerInfo.TabIndex = 6
        '
        'lblServerStartTime
        '
        Me.lblServerStartTime.AutoSize = True
        Me.lblServerStartTime.Location = New System.Drawing.Point(87, 26)
        Me.lblServerStartTime.Name = "lblServerStartTime"
        Me.lblServerStartTime.Size = New System.Drawing.Size(15, 13)
        Me.lblServerStartTime.TabIndex = 3
        Me.lblServerStartTime.Text = "#"
        '
        'lblServerVersion
        '
        Me.lblServerVersion.AutoSize = True
        Me.lblServerVersion.Location = New System.Drawing.Point(87, 5)
        Me.lblServerVersion.Name = "lblServerVersion"
        Me.lblServerVersion.Size = New System.Drawing.Size(15, 13)
        Me.lblServerVersion.TabIndex = 2
        Me.lblServerVersion.Text = "#"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(28, 26)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(58, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Start time:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(5, 5)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(81, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Server Version:"
        '
        'pnlClientInfo
        '
        Me.pnlClientInfo.BackColor = System.Drawing.SystemColors.Control
        Me.pnlClientInfo.Controls.Add(Me.lblClientLocation)
        Me.pnlClientInfo.Controls.Add(Me.Label7)
        Me.pnlClientInfo.Controls.Add(Me.lblClientConnectTime)
        Me.pnlClientInfo.Controls.Add(Me.lblClientReference)
        Me.pnlClientInfo.Controls.Add(Me.Label5)
        Me.pnlClientInfo.Controls.Add(Me.Label6)
        Me.pnlClientInfo.Location = New System.Drawing.Point(473, 33)
        Me.pnlClientInfo.Name = "pnlClientInfo"
        Me.pnlClientInfo.Size = New System.Drawing.Size(210, 68)
        Me.pnlClientInfo.TabIndex = 7
        '
        'lblClientLocation
        '
        Me.lblClientLocation.AutoSize = True
        Me.lblClientLocation.Location = New System.Drawing.Point(87, 47)
        Me.lblClientLocation.Name = "lblClientLocation"
        Me.lblClientLocation.Size = New System.Drawing.Size(15, 13)
        Me.lblClientLocation.TabIndex = 5
        Me.lblClientLocation.Text = "#"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(35, 47)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(51, 13)
        Me.Label7.TabIndex = 4
        Me.Label7.Text = "Location:"
        '
        'lblClientConnectTime
        '
        Me.lblClientConnectTime.AutoSize = True
        Me.lblClientConnectTime.Location = New System.Drawing.Point(87, 26)
        Me.lblClientConnectTime.Name = "lblClientConnectTime"
        Me.lblClientConnectTime.Size = New System.Drawing.Size(15, 13)
        Me.lblClientConnectTime.TabIndex = 3
        Me.lblClientConnectTime.Text = "#"
        '
        'lblClientReference
        '
        Me.lblClientReference.AutoSize = True
        Me.lblClientReference.Location = New System.Drawing.Point(87, 5)
        Me.lblClientReference.Name = "lblClientReference"
        Me.lblClientReference.Size = New System.Drawing.Size(15, 13)
        Me.lblClientReference.TabIndex = 2
        Me.lblClientReference.Text = "#"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(12, 26)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(74, 13)
        Me.Label5.TabIndex = 1
        Me.Label5.Text = "Connect time:"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(25, 5)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(61, 13)
        Me.Label6.TabIndex = 0
        Me.Label6.Text = "Reference:"
        '
        'frmConnections
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdOK
        Me.ClientSize = New System.Drawing.Size(828, 575)
        Me.Controls.Add(Me.pnlClientInfo)
        Me.Controls.Add(Me.pnlServerInfo)
        Me.Controls.Add(Me.lvwEvents)
        Me.Controls.Add(Me.tvwMain)
        Me.Controls.Add(Me.cmdRefresh)
        Me.Controls.Add(Me.cmdOK)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MinimumSize = New System.Drawing.Size(560, 357)
        Me.Name = "frmConnections"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Hardware Service Log"
        Me.pnlServerInfo.ResumeLayout(False)
        Me.pnlServerInfo.PerformLayout()
        Me.pnlClientInfo.ResumeLayout(False)
        Me.pnlClientInfo.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdRefresh As System.Windows.Forms.Button
    Friend WithEvents tvwMain As System.Windows.Forms.TreeView
    Friend WithEvents lvwEvents As System.Windows.Forms.ListView
    Friend WithEvents imgIcons As System.Windows.Forms.ImageList
    Friend WithEvents pnlServerInfo As System.Windows.Forms.Panel
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents lblServerStartTime As System.Windows.Forms.Label
    Friend WithEvents lblServerVersion As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents pnlClientInfo As System.Windows.Forms.Panel
    Friend WithEvents lblClientLocation As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents lblClientConnectTime As System.Windows.Forms.Label
    Friend WithEvents lblClientReference As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label

End Class
