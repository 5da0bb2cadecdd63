<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmPatchBayLink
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
        Me.lblDevice1 = New System.Windows.Forms.Label()
        Me.cboDevice1 = New System.Windows.Forms.ComboBox()
        Me.lblLine1 = New System.Windows.Forms.Label()
        Me.cboLine1 = New System.Windows.Forms.ComboBox()
        Me.lblDirection = New System.Windows.Forms.Label()
        Me.cboDirection = New System.Windows.Forms.ComboBox()
        Me.lblDevice2 = New System.Windows.Forms.Label()
        Me.cboDevice2 = New System.Windows.Forms.ComboBox()
        Me.lblLine2 = New System.Windows.Forms.Label()
        Me.cboLine2 = New System.Windows.Forms.ComboBox()
        Me.lblActivation = New System.Windows.Forms.Label()
        Me.cboActivation = New System.Windows.Forms.ComboBox()
        Me.lblActivationDevice = New System.Windows.Forms.Label()
        Me.cboActivationDevice = New System.Windows.Forms.ComboBox()
        Me.lblActivationLine = New System.Windows.Forms.Label()
        Me.cboActivationLine = New System.Windows.Forms.ComboBox()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblDevice1
        '
        Me.lblDevice1.AutoSize = True
        Me.lblDevice1.Location = New System.Drawing.Point(12, 15)
        Me.lblDevice1.Name = "lblDevice1"
        Me.lblDevice1.Text = "From device:"
        '
        'cboDevice1
        '
        Me.cboDevice1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDevice1.Location = New System.Drawing.Point(110, 12)
        Me.cboDevice1.Name = "cboDevice1"
        Me.cboDevice1.Size = New System.Drawing.Size(280, 21)
        '
        'lblLine1
        '
        Me.lblLine1.AutoSize = True
        Me.lblLine1.Location = New System.Drawing.Point(12, 43)
        Me.lblLine1.Name = "lblLine1"
        Me.lblLine1.Text = "From line:"
        '
        'cboLine1
        '
        Me.cboLine1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboLine1.Location = New System.Drawing.Point(110, 40)
        Me.cboLine1.Name = "cboLine1"
        Me.cboLine1.Size = New System.Drawing.Size(280, 21)
        '
        'lblDirection
        '
        Me.lblDirection.AutoSize = True
        Me.lblDirection.Location = New System.Drawing.Point(12, 71)
        Me.lblDirection.Name = "lblDirection"
        Me.lblDirection.Text = "Direction:"
        '
        'cboDirection
        '
        Me.cboDirection.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDirection.Location = New System.Drawing.Point(110, 68)
        Me.cboDirection.Name = "cboDirection"
        Me.cboDirection.Size = New System.Drawing.Size(280, 21)
        '
        'lblDevice2
        '
        Me.lblDevice2.AutoSize = True
        Me.lblDevice2.Location = New System.Drawing.Point(12, 99)
        Me.lblDevice2.Name = "lblDevice2"
        Me.lblDevice2.Text = "To device:"
        '
        'cboDevice2
        '
        Me.cboDevice2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDevice2.Location = New System.Drawing.Point(110, 96)
        Me.cboDevice2.Name = "cboDevice2"
        Me.cboDevice2.Size = New System.Drawing.Size(280, 21)
        '
        'lblLine2
        '
        Me.lblLine2.AutoSize = True
        Me.lblLine2.Location = New System.Drawing.Point(12, 127)
        Me.lblLine2.Name = "lblLine2"
        Me.lblLine2.Text = "To line:"
        '
        'cboLine2
        '
        Me.cboLine2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboLine2.Location = New System.Drawing.Point(110, 124)
        Me.cboLine2.Name = "cboLine2"
        Me.cboLine2.Size = New System.Drawing.Size(280, 21)
        '
        'lblActivation
        '
        Me.lblActivation.AutoSize = True
        Me.lblActivation.Location = New System.Drawing.Point(12, 155)
        Me.lblActivation.Name = "lblActivation"
        Me.lblActivation.Text = "Active:"
        '
        'cboActivation
        '
        Me.cboActivation.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboActivation.Location = New System.Drawing.Point(110, 152)
        Me.cboActivation.Name = "cboActivation"
        Me.cboActivation.Size = New System.Drawing.Size(280, 21)
        '
        'lblActivationDevice
        '
        Me.lblActivationDevice.AutoSize = True
        Me.lblActivationDevice.Location = New System.Drawing.Point(12, 183)
        Me.lblActivationDevice.Name = "lblActivationDevice"
        Me.lblActivationDevice.Text = "When device:"
        '
        'cboActivationDevice
        '
        Me.cboActivationDevice.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboActivationDevice.Location = New System.Drawing.Point(110, 180)
        Me.cboActivationDevice.Name = "cboActivationDevice"
        Me.cboActivationDevice.Size = New System.Drawing.Size(280, 21)
        '
        'lblActivationLine
        '
        Me.lblActivationLine.AutoSize = True
        Me.lblActivationLine.Location = New System.Drawing.Point(12, 211)
        Me.lblActivationLine.Name = "lblActivationLine"
        Me.lblActivationLine.Text = "has line set:"
        '
        'cboActivationLine
        '
        Me.cboActivationLine.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboActivationLine.Location = New System.Drawing.Point(110, 208)
        Me.cboActivationLine.Name = "cboActivationLine"
        Me.cboActivationLine.Size = New System.Drawing.Size(280, 21)
        Me.cboDirection.Items.AddRange(New Object() {"One Way", "Two Way", "One Way Pulse", "One Way Toggle"})
        Me.cboActivation.Items.AddRange(New Object() {"Always", "Constrained"})
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(234, 240)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.Text = "OK"
        '
        'cmdCancel
        '
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(315, 240)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.Text = "Cancel"
        '
        'frmPatchBayLink
        '
        Me.AcceptButton = Me.cmdOK
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(402, 275)
        Me.Controls.Add(Me.lblDevice1)
        Me.Controls.Add(Me.cboDevice1)
        Me.Controls.Add(Me.lblLine1)
        Me.Controls.Add(Me.cboLine1)
        Me.Controls.Add(Me.lblDirection)
        Me.Controls.Add(Me.cboDirection)
        Me.Controls.Add(Me.lblDevice2)
        Me.Controls.Add(Me.cboDevice2)
        Me.Controls.Add(Me.lblLine2)
        Me.Controls.Add(Me.cboLine2)
        Me.Controls.Add(Me.lblActivation)
        Me.Controls.Add(Me.cboActivation)
        Me.Controls.Add(Me.lblActivationDevice)
        Me.Controls.Add(Me.cboActivationDevice)
        Me.Controls.Add(Me.lblActivationLine)
        Me.Controls.Add(Me.cboActivationLine)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmdCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmPatchBayLink"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents lblDevice1 As System.Windows.Forms.Label
    Friend WithEvents cboDevice1 As System.Windows.Forms.ComboBox
    Friend WithEvents lblLine1 As System.Windows.Forms.Label
    Friend WithEvents cboLine1 As System.Windows.Forms.ComboBox
    Friend WithEvents lblDirection As System.Windows.Forms.Label
    Friend WithEvents cboDirection As System.Windows.Forms.ComboBox
    Friend WithEvents lblDevice2 As System.Windows.Forms.Label
    Friend WithEvents cboDevice2 As System.Windows.Forms.ComboBox
    Friend WithEvents lblLine2 As System.Windows.Forms.Label
    Friend WithEvents cboLine2 As System.Windows.Forms.ComboBox
    Friend WithEvents lblActivation As System.Windows.Forms.Label
    Friend WithEvents cboActivation As System.Windows.Forms.ComboBox
    Friend WithEvents lblActivationDevice As System.Windows.Forms.Label
    Friend WithEvents cboActivationDevice As System.Windows.Forms.ComboBox
    Friend WithEvents lblActivationLine As System.Windows.Forms.Label
    Friend WithEvents cboActivationLine As System.Windows.Forms.ComboBox
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
End Class
