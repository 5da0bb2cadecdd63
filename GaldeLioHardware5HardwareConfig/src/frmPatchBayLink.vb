Imports GaldeLio.HardwareServiceCore5

''' <summary>
''' Edits one patch bay link: its two ends, its direction, and when it is active. The caller sets
''' HardwareConfiguration, PatchBay and PatchBayLink before showing it; OK writes the choices into
''' PatchBayLink.
''' </summary>
Public Class frmPatchBayLink

    ''' <summary>
    ''' Load and the activation handler read HardwareConfiguration and PatchBayLink, so the caller
    ''' must set both before showing the form; IsNew only picks the caption.
    ''' </summary>
    Public Property HardwareConfiguration As HardwareConfiguration
    Public Property PatchBay As PatchBay
    Public Property PatchBayLink As PatchBayLink
    Public Property IsNew As Boolean

    Private Sub frmPatchBayLink_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Text = If(IsNew, "Add Patch Bay Link", "Edit Patch Bay Link")
        ' Only devices that are present and Available are offered, and the same array fills all
        ' three device combos, so a link whose saved device is missing opens with that end
        ' unselected.
        Dim devices As DeviceBase() = HardwareConfiguration.Devices.Where(Function(d) d IsNot Nothing AndAlso d.Availability = AvailabilityEnum.Available).ToArray
        For Each combo In {cboDevice1, cboDevice2, cboActivationDevice}
            combo.DisplayMember = "Description"
            combo.Items.AddRange(devices)
        Next
        For Each combo In {cboLine1, cboLine2, cboActivationLine}
            combo.DisplayMember = "Description"
        Next
        ' Direction values start at 1 while combo indexes start at 0, so Direction 2 selects index
        ' 1; cmdOK_Click adds the 1 back.
        cboDirection.SelectedIndex = PatchBayLink.Direction - 1
        ' Setting this index fires cboActivation_SelectedIndexChanged, which enables or disables
        ' the activation combos; the combo order must match ActivationTypeEnum values.
        cboActivation.SelectedIndex = PatchBayLink.ActivationType
        ' The device is selected before the line, because that selection fires
        ' cboDevice_SelectedIndexChanged, which fills the line combo SelectEnd then searches.
        SelectEnd(cboDevice1, cboLine1, PatchBayLink.Device1Reference, PatchBayLink.Line1Reference)
        SelectEnd(cboDevice2, cboLine2, PatchBayLink.Device2Reference, PatchBayLink.Line2Reference)
        ' An unconstrained link stores -1 for both values, so nothing matches and the activation
        ' combos stay empty.
        SelectEnd(cboActivationDevice, cboActivationLine, PatchBayLink.ActivationDeviceIndex, PatchBayLink.ActivationLineNumber)
    End Sub

    ''' <summary>
    ''' No match gives Nothing, which clears the selection, and the handler then leaves the line
    ''' combo empty.
    ''' </summary>
    Private Shared Sub SelectEnd(deviceCombo As ComboBox, lineCombo As ComboBox, deviceReference As Integer, lineIndex As Integer)
        deviceCombo.SelectedItem = deviceCombo.Items.Cast(Of DeviceBase).FirstOrDefault(Function(d) d.DeviceReference = deviceReference)
        lineCombo.SelectedItem = lineCombo.Items.Cast(Of Line).FirstOrDefault(Function(l) l.LineIndex = lineIndex)
    End Sub

    ''' <summary>
    ''' Lists the lines of the device chosen in the combo beside the line combo.
    ''' </summary>
    Private Sub cboDevice_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboDevice1.SelectedIndexChanged, cboDevice2.SelectedIndexChanged, cboActivationDevice.SelectedIndexChanged
        ' Any sender other than the first two device combos is taken to be the activation device
        ' combo.
        Dim lineCombo As ComboBox = If(sender Is cboDevice1, cboLine1, If(sender Is cboDevice2, cboLine2, cboActivationLine))
        ' Clearing first drops the lines and selection of the previously chosen device, so a line
        ' can only be selected while its device is.
        lineCombo.Items.Clear()
        Dim device As DeviceBase = TryCast(DirectCast(sender, ComboBox).SelectedItem, DeviceBase)
        If device IsNot Nothing Then lineCombo.Items.AddRange(device.Lines.ToArray)
    End Sub

    Private Sub cboActivation_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboActivation.SelectedIndexChanged
        Dim constrained As Boolean = cboActivation.SelectedIndex = PatchBayLink.ActivationTypeEnum.Constrained
        cboActivationDevice.Enabled = constrained
        cboActivationLine.Enabled = constrained
    End Sub

    ''' <summary>
    ''' Refuses a link with an end missing, a constrained link without its line, or a link that
    ''' cannot work in its direction.
    ''' </summary>
    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        Dim device1 = TryCast(cboDevice1.SelectedItem, DeviceBase), line1 = TryCast(cboLine1.SelectedItem, Line)
        Dim device2 = TryCast(cboDevice2.SelectedItem, DeviceBase), line2 = TryCast(cboLine2.SelectedItem, Line)
        Dim constrained As Boolean = cboActivation.SelectedIndex = PatchBayLink.ActivationTypeEnum.Constrained
        ' Only lines are checked, because a line can be selected only while its device is, so a
        ' chosen line implies a chosen device.
        If line1 Is Nothing OrElse line2 Is Nothing OrElse (constrained AndAlso cboActivationLine.SelectedItem Is Nothing) Then
            MsgBox("Choose a device and line for each end of the link" & If(constrained, " and for its activation.", "."), MsgBoxStyle.Exclamation, My.Application.Info.Title)
            Exit Sub
        End If
        ' A temporary link is validated so that a refused choice leaves PatchBayLink unchanged.
        Dim candidate As New PatchBayLink With {.Direction = CType(cboDirection.SelectedIndex + 1, PatchBayLink.DirectionEnum)}
        If Not candidate.IsValid(device1, line1, device2, line2) Then
            MsgBox("These lines cannot be linked in that direction: a link must not drive an input line.", MsgBoxStyle.Exclamation, My.Application.Info.Title)
            Exit Sub
        End If
        With PatchBayLink
            .Device1Reference = device1.DeviceReference
            .Line1Reference = line1.LineIndex
            .Device2Reference = device2.DeviceReference
            .Line2Reference = line2.LineIndex
            .Direction = candidate.Direction
            .Status = candidate.Status
            .ActivationType = CType(cboActivation.SelectedIndex, PatchBayLink.ActivationTypeEnum)
            ' The constrained check above ensured an activation line was chosen, which implies its
            ' device, so both casts find an item.
            .ActivationDeviceIndex = If(constrained, DirectCast(cboActivationDevice.SelectedItem, DeviceBase).DeviceReference, -1)
            .ActivationLineNumber = If(constrained, DirectCast(cboActivationLine.SelectedItem, Line).LineIndex, -1)
        End With
        ' This is reached only after both checks pass, so a refused link keeps the dialog open.
        DialogResult = DialogResult.OK
    End Sub
End Class
