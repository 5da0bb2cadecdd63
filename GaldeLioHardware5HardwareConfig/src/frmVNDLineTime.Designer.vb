<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmVNDLineTime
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmVNDLineTime))
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.mskEndTime = New System.Windows.Forms.MaskedTextBox()
        Me.optSpecific = New System.Windows.Forms.RadioButton()
        Me.optAlways = New System.Windows.Forms.RadioButton()
        Me.cmdAdd = New System.Windows.Forms.Button()
        Me.cmdRemove = New System.Windows.Forms.Button()
        Me.lvwTimes = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.cboDay = New System.Windows.Forms.ComboBox()
        Me.mskStartTime = New System.Windows.Forms.MaskedTextBox()
        Me.lblTo = New System.Windows.Forms.Label()
        Me.optNever = New System.Windows.Forms.RadioButton()
        Me.SuspendLayout()
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(261, 226)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 11
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(342, 226)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 12
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'mskEndTime
        '
        Me.mskEndTime.Location = New System.Drawing.Point(272, 95)
        Me.mskEndTime.Mask = "##:##:##"
        Me.mskEndTime.Name = "mskEndTime"
        Me.mskEndTime.Size = New System.Drawing.Size(59, 21)
        Me.mskEndTime.TabIndex = 7
        '
        'optSpecific
        '
        Me.optSpecific.AutoSize = True
        Me.optSpecific.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optSpecific.Location = New System.Drawing.Point(12, 68)
        Me.optSpecific.Name = "optSpecific"
        Me.optSpecific.Size = New System.Drawing.Size(291, 17)
        Me.optSpecific.TabIndex = 2
        Me.optSpecific.Text = "Only use these line commands at specific times"
        Me.optSpecific.UseVisualStyleBackColor = True
        '
        'optAlways
        '
        Me.optAlways.AutoSize = True
        Me.optAlways.Checked = True
        Me.optAlways.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optAlways.Location = New System.Drawing.Point(12, 40)
        Me.optAlways.Name = "optAlways"
        Me.optAlways.Size = New System.Drawing.Size(211, 17)
        Me.optAlways.TabIndex = 0
        Me.optAlways.TabStop = True
        Me.optAlways.Text = "Always use these line commands"
        Me.optAlways.UseVisualStyleBackColor = True
        '
        'cmdAdd
        '
        Me.cmdAdd.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAdd.Location = New System.Drawing.Point(342, 93)
        Me.cmdAdd.Name = "cmdAdd"
        Me.cmdAdd.Size = New System.Drawing.Size(75, 23)
        Me.cmdAdd.TabIndex = 8
        Me.cmdAdd.Text = "Add"
        Me.cmdAdd.UseVisualStyleBackColor = True
        '
        'cmdRemove
        '
        Me.cmdRemove.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdRemove.Location = New System.Drawing.Point(342, 122)
        Me.cmdRemove.Name = "cmdRemove"
        Me.cmdRemove.Size = New System.Drawing.Size(75, 23)
        Me.cmdRemove.TabIndex = 10
        Me.cmdRemove.Text = "Remove"
        Me.cmdRemove.UseVisualStyleBackColor = True
        '
        'lvwTimes
        '
        Me.lvwTimes.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lvwTimes.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3})
        Me.lvwTimes.FullRowSelect = True
        Me.lvwTimes.HideSelection = False
        Me.lvwTimes.Location = New System.Drawing.Point(33, 122)
        Me.lvwTimes.Name = "lvwTimes"
        Me.lvwTimes.Size = New System.Drawing.Size(298, 98)
        Me.lvwTimes.TabIndex = 9
        Me.lvwTimes.UseCompatibleStateImageBehavior = False
        Me.lvwTimes.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Day"
        Me.ColumnHeader1.Width = 115
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Start Time"
        Me.ColumnHeader2.Width = 74
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "End Time"
        Me.ColumnHeader3.Width = 77
        '
        'cboDay
        '
        Me.cboDay.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDay.FormattingEnabled = True
        Me.cboDay.Location = New System.Drawing.Point(33, 95)
        Me.cboDay.Name = "cboDay"
        Me.cboDay.Size = New System.Drawing.Size(136, 21)
        Me.cboDay.TabIndex = 4
        '
        'mskStartTime
        '
        Me.mskStartTime.Location = New System.Drawing.Point(184, 95)
        Me.mskStartTime.Mask = "##:##:##"
        Me.mskStartTime.Name = "mskStartTime"
        Me.mskStartTime.Size = New System.Drawing.Size(59, 21)
        Me.mskStartTime.TabIndex = 5
        '
        'lblTo
        '
        Me.lblTo.AutoSize = True
        Me.lblTo.Location = New System.Drawing.Point(249, 98)
        Me.lblTo.Name = "lblTo"
        Me.lblTo.Size = New System.Drawing.Size(17, 13)
        Me.lblTo.TabIndex = 6
        Me.lblTo.Text = "to"
        '
        'optNever
        '
        Me.optNever.AutoSize = True
        Me.optNever.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optNever.Location = New System.Drawing.Point(12, 12)
        Me.optNever.Name = "optNever"
        Me.optNever.Size = New System.Drawing.Size(204, 17)
        Me.optNever.TabIndex = 13
        Me.optNever.TabStop = True
        Me.optNever.Text = "Never use these line commands"
        Me.optNever.UseVisualStyleBackColor = True
        '
        'frmVNDLineTime
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(429, 261)
        Me.Controls.Add(Me.optNever)
        Me.Controls.Add(Me.lblTo)
        Me.Controls.Add(Me.mskStartTime)
        Me.Controls.Add(Me.cboDay)
        Me.Controls.Add(Me.lvwTimes)
        Me.Controls.Add(Me.cmdRemove)
        Me.Controls.Add(Me.cmdAdd)
        Me.Controls.Add(Me.optAlways)
        Me.Controls.Add(Me.optSpecific)
        Me.Controls.Add(Me.mskEndTime)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmdCancel)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(445, 641)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(445, 300)
        Me.Name = "frmVNDLineTime"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Line Command Times"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents mskEndTime As System.Windows.Forms.MaskedTextBox
    Friend WithEvents optSpecific As System.Windows.Forms.RadioButton
    Friend WithEvents optAlways As System.Windows.Forms.RadioButton
    Friend WithEvents cmdAdd As System.Windows.Forms.Button
    Friend WithEvents cmdRemove As System.Windows.Forms.Button
    Friend WithEvents lvwTimes As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents cboDay As System.Windows.Forms.ComboBox
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents mskStartTime As System.Windows.Forms.MaskedTextBox
    Friend WithEvents lblTo As System.Windows.Forms.Label
    Friend WithEvents optNever As System.Windows.Forms.RadioButton
End Class
