<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAbout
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmAbout))
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.pnlBanner = New System.Windows.Forms.Panel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.lblApp = New System.Windows.Forms.Label()
        Me.lblVersion = New System.Windows.Forms.Label()
        Me.lblCopyright = New System.Windows.Forms.Label()
        Me.lblWarning = New System.Windows.Forms.Label()
        Me.lblLicenseName = New System.Windows.Forms.Label()
        Me.lblPSquid = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.lnkSupportWebsite = New System.Windows.Forms.LinkLabel()
        Me.lnkSupportEmail = New System.Windows.Forms.LinkLabel()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.pnlBanner.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.AutoSize = True
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(287, 316)
        Me.cmdOK.Margin = New System.Windows.Forms.Padding(2, 20, 2, 2)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 24)
        Me.cmdOK.TabIndex = 11
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'pnlBanner
        '
        Me.pnlBanner.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlBanner.BackColor = System.Drawing.Color.DimGray
        Me.pnlBanner.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.pnlBanner.Controls.Add(Me.Panel1)
        Me.pnlBanner.Location = New System.Drawing.Point(0, 0)
        Me.pnlBanner.Margin = New System.Windows.Forms.Padding(2)
        Me.pnlBanner.Name = "pnlBanner"
        Me.pnlBanner.Size = New System.Drawing.Size(388, 67)
        Me.pnlBanner.TabIndex = 0
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.BackgroundImage = CType(resources.GetObject("Panel1.BackgroundImage"), System.Drawing.Image)
        Me.Panel1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Location = New System.Drawing.Point(9, 9)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(115, 51)
        Me.Panel1.TabIndex = 0
        '
        'lblApp
        '
        Me.lblApp.AutoSize = True
        Me.TableLayoutPanel1.SetColumnSpan(Me.lblApp, 2)
        Me.lblApp.Location = New System.Drawing.Point(2, 0)
        Me.lblApp.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblApp.Name = "lblApp"
        Me.lblApp.Padding = New System.Windows.Forms.Padding(0, 5, 5, 5)
        Me.lblApp.Size = New System.Drawing.Size(178, 23)
        Me.lblApp.TabIndex = 1
        Me.lblApp.Text = "Northwind Audio Hardware Service"
        '
        'lblVersion
        '
        Me.lblVersion.AutoSize = True
        Me.TableLayoutPanel1.SetColumnSpan(Me.lblVersion, 2)
        Me.lblVersion.Location = New System.Drawing.Point(2, 23)
        Me.lblVersion.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Padding = New System.Windows.Forms.Padding(0, 5, 5, 5)
        Me.lblVersion.Size = New System.Drawing.Size(47, 23)
        Me.lblVersion.TabIndex = 2
        Me.lblVersion.Text = "Version"
        '
        'lblCopyright
        '
        Me.lblCopyright.AutoSize = True
        Me.TableLayoutPanel1.SetColumnSpan(Me.lblCopyright, 2)
        Me.lblCopyright.Location = New System.Drawing.Point(2, 46)
        Me.lblCopyright.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblCopyright.Name = "lblCopyright"
        Me.lblCopyright.Padding = New System.Windows.Forms.Padding(0, 5, 5, 5)
        Me.lblCopyright.Size = New System.Drawing.Size(155, 23)
        Me.lblCopyright.TabIndex = 3
        Me.lblCopyright.Text = "© Northwind Audio Ltd. 2016 "
        '
        'lblWarning
        '
        Me.lblWarning.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.SetColumnSpan(Me.lblWarning, 2)
        Me.lblWarning.Location = New System.Drawing.Point(2, 69)
        Me.lblWarning.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblWarning.Name = "lblWarning"
        Me.lblWarning.Padding = New System.Windows.Forms.Padding(0, 15, 5, 5)
        Me.lblWarning.Size = New System.Drawing.Size(360, 86)
        Me.lblWarning.TabIndex = 4
        Me.lblWarning.Text = resources.GetString("lblWarning.Text")
        '
        'lblLicenseName
        '
        Me.lblLicenseName.AutoSize = True
        Me.lblLicenseName.Location = New System.Drawing.Point(2, 175)
        Me.lblLicenseName.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblLicenseName.Name = "lblLicenseName"
        Me.lblLicenseName.Padding = New System.Windows.Forms.Padding(0, 5, 5, 5)
        Me.lblLicenseName.Size = New System.Drawing.Size(20, 23)
        Me.lblLicenseName.TabIndex = 6
        Me.lblLicenseName.Text = "#"
        Me.lblLicenseName.Visible = False
        '
        'lblPSquid
        '
        Me.lblPSquid.Location = New System.Drawing.Point(2, 155)
        Me.lblPSquid.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblPSquid.Name = "lblPSquid"
        Me.lblPSquid.Padding = New System.Windows.Forms.Padding(0, 5, 5, 5)
        Me.lblPSquid.Size = New System.Drawing.Size(91, 20)
        Me.lblPSquid.TabIndex = 5
        Me.lblPSquid.Text = "#"
        Me.lblPSquid.Visible = False
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(30, 198)
        Me.Label7.Margin = New System.Windows.Forms.Padding(30, 0, 2, 0)
        Me.Label7.Name = "Label7"
        Me.Label7.Padding = New System.Windows.Forms.Padding(0, 5, 5, 5)
        Me.Label7.Size = New System.Drawing.Size(96, 23)
        Me.Label7.TabIndex = 7
        Me.Label7.Text = "Support Website:"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(30, 221)
        Me.Label8.Margin = New System.Windows.Forms.Padding(30, 0, 2, 0)
        Me.Label8.Name = "Label8"
        Me.Label8.Padding = New System.Windows.Forms.Padding(0, 5, 5, 5)
        Me.Label8.Size = New System.Drawing.Size(85, 23)
        Me.Label8.TabIndex = 9
        Me.Label8.Text = "Support e-mail:"
        '
        'lnkSupportWebsite
        '
        Me.lnkSupportWebsite.AutoSize = True
        Me.lnkSupportWebsite.Location = New System.Drawing.Point(130, 198)
        Me.lnkSupportWebsite.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lnkSupportWebsite.Name = "lnkSupportWebsite"
        Me.lnkSupportWebsite.Padding = New System.Windows.Forms.Padding(0, 5, 5, 5)
        Me.lnkSupportWebsite.Size = New System.Drawing.Size(176, 23)
        Me.lnkSupportWebsite.TabIndex = 8
        Me.lnkSupportWebsite.TabStop = True
        Me.lnkSupportWebsite.Text = "www.northwindaudio.example/support"
        '
        'lnkSupportEmail
        '
        Me.lnkSupportEmail.AutoSize = True
        Me.lnkSupportEmail.Location = New System.Drawing.Point(130, 221)
        Me.lnkSupportEmail.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lnkSupportEmail.Name = "lnkSupportEmail"
        Me.lnkSupportEmail.Padding = New System.Windows.Forms.Padding(0, 5, 5, 5)
        Me.lnkSupportEmail.Size = New System.Drawing.Size(154, 23)
        Me.lnkSupportEmail.TabIndex = 10
        Me.lnkSupportEmail.TabStop = True
        Me.lnkSupportEmail.Text = "support@northwindaudio.example"
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.AutoSize = True
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.Controls.Add(Me.cmdOK, 1, 8)
        Me.TableLayoutPanel1.Controls.Add(Me.lblApp, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lblVersion, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.lblCopyright, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.lblWarning, 0, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.lblPSquid, 0, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.Label7, 0, 6)
        Me.TableLayoutPanel1.Controls.Add(Me.lblLicenseName, 0, 5)
        Me.TableLayoutPanel1.Controls.Add(Me.Label8, 0, 7)
        Me.TableLayoutPanel1.Controls.Add(Me.lnkSupportWebsite, 1, 6)
        Me.TableLayoutPanel1.Controls.Add(Me.lnkSupportEmail, 1, 7)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(12, 72)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 9
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(364, 342)
        Me.TableLayoutPanel1.TabIndex = 12
        '
        'frmAbout
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.AutoSize = True
        Me.CancelButton = Me.cmdOK
        Me.ClientSize = New System.Drawing.Size(388, 426)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.pnlBanner)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmAbout"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "About"
        Me.pnlBanner.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdOK As Button
    Friend WithEvents pnlBanner As Panel
    Friend WithEvents lblApp As Label
    Friend WithEvents lblVersion As Label
    Friend WithEvents lblCopyright As Label
    Friend WithEvents lblWarning As Label
    Friend WithEvents lblLicenseName As Label
    Friend WithEvents lblPSquid As Label
    Friend WithEvents Label7 As Label
    Friend WithEvents Label8 As Label
    Friend WithEvents lnkSupportWebsite As LinkLabel
    Friend WithEvents lnkSupportEmail As LinkLabel
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents Panel1 As Panel
End Class
