' Saves the current device as a preset file and handles the form's virtual-network command fields,
' serial-port lookup, live line display and mouse-wheel routing. Saving first applies any pending
' edits, then asks for a file name. It writes the XML of every non-empty line and the device's
' extra parameters. The change handlers only set BeenEdited. Hardware events from mClient colour
' the grid rows of the current device, and PreFilterMessage uses the flag kept by the grid's
' MouseEnter and MouseLeave handlers to send wheel messages to the grid.
Imports System.ServiceModel
Imports GaldeLio.HardwareServiceCore5

Partial Public Class frmConfiguration
  Inherits Form
  Implements IMessageFilter

  ''' <summary>
  ''' Windows message id for the mouse wheel, matched in PreFilterMessage.
  ''' </summary>
  Private Const WM_MOUSEWHEEL As Integer = &H20A

#Region " --- Config Save and Load --- "

  Private Sub cmdSavePreset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSavePreset.Click

    ' Pending edits are applied before saving, so the preset matches what the form shows. If
    ' validation fails, nothing is written.
    If mCurrentDevice.Modified Then
      If Not ApplyChangesToCurrent() Then
        MessageBox.Show("Cannot save a preset for this Device if the Device settings are invalid.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Exit Sub
      End If
    End If

    Dim Filename As String = ""

    Using sfd As New SaveFileDialog()

      sfd.Filter = "Hardware Device Preset Files (*.hwp)|*.hwp|All Files (*.*)|*.*"
      sfd.FilterIndex = 1
      ' The suggested name is the sanitised device description plus the extension.
      sfd.FileName = SanitiseString(mCurrentDevice.Description) & ".hwp"
      sfd.Title = "Save Preset File"
      sfd.CheckPathExists = True
      sfd.AddExtension = True
      sfd.DefaultExt = ".hwp"

      ' Cancelling the dialog returns before any XML is built, so Filename is used only after OK.
      If sfd.ShowDialog(Me) <> System.Windows.Forms.DialogResult.OK Then Exit Sub

      Filename = sfd.FileName

    End Using

    Try

      ' XElement.ToString leaves out the XML declaration, so this text is added in front when the
      ' file is written.
      Const VERSION_XML As String = "<?xml version=""1.0"" encoding=""UTF-8"" ?>"

      ' Resulting layout: root, then devicePreset with a deviceType attribute, then hardwareLines
      ' with one hardwareLine per line. The device's extra parameter XML is added after
      ' hardwareLines.
      Dim xml As XElement = <galdeLio.HardwareService5></galdeLio.HardwareService5>
      Dim pr As XElement = <devicePreset></devicePreset>
      pr.Add(New XAttribute("deviceType", mCurrentDevice.Type))
      xml.Add(pr)

      Dim hl As XElement = <hardwareLines></hardwareLines>
      pr.Add(hl)

      For Each l As Line In mCurrentDevice.Lines

        ' Empty lines are skipped. lineIndex keeps each saved line's position, so gaps in the
        ' numbering are allowed.
        If l.LineType = HardwareLineTypeEnum.Empty Then Continue For

        ' The description is written as CDATA, so its text appears in the file without XML
        ' escaping.
        Dim hline As XElement = <hardwareLine>
                                  <lineIndex><%= l.LineIndex %></lineIndex>
                                  <lineType><%= l.LineType %></lineType>
                                  <colour><%= l.Color %></colour>
                                  <activeLow><%= Val(l.ActiveLow) %></activeLow>
                                  <description><%= New XCData(l.Description) %></description>
                                </hardwareLine>

        hl.Add(hline)

      Next

      pr.Add(mCurrentDevice.GetAdditionalParametersXml())

      System.IO.File.WriteAllText(Filename, VERSION_XML & xml.ToString())

    Catch ex As Exception

      ' Any failure while building or writing the file is reported here rather than passed to the
      ' caller.
      ReportError("saving the Preset", ex, False)

    End Try

  End Sub

#End Region

  ''' <summary>
  ''' Edits the terminator in a dialog that works on the encoded text. Only OK writes the result
  ''' back, and that fires TextChanged, which sets BeenEdited.
  ''' </summary>
  Private Sub cmdEditTerminator_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEditTerminator.Click

    Using vlc As New frmVNDLineCommand()

      vlc.Text = "Edit Command Terminator"
      vlc.AllowInsertEncoded = True
      vlc.EncodedText = txtVNDTerminator.Text

      If vlc.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
        txtVNDTerminator.Text = vlc.EncodedText
      End If

    End Using


  End Sub

  ''' <summary>
  ''' Same dialog pattern as the terminator editor, applied to the send-on-connect text.
  ''' </summary>
  Private Sub cmdVNDEditSendOnConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdVNDEditSendOnConnect.Click

    Using vlc As New frmVNDLineCommand()

      vlc.Text = "Edit Send On Connect Command"
      vlc.AllowInsertEncoded = True
      vlc.EncodedText = txtVNDSendOnConnect.Text

      If vlc.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
        txtVNDSendOnConnect.Text = vlc.EncodedText
      End If

    End Using

  End Sub

  ''' <summary>
  ''' The text box and its edit button are enabled only while sending on connect is ticked.
  ''' </summary>
  Private Sub chkVNDSendOnConnect_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkVNDSendOnConnect.CheckedChanged

    txtVNDSendOnConnect.Enabled = chkVNDSendOnConnect.Checked
    cmdVNDEditSendOnConnect.Enabled = chkVNDSendOnConnect.Checked
    BeenEdited = True

  End Sub

  Private Sub txtVNDTerminator_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtVNDTerminator.TextChanged
    BeenEdited = True
  End Sub

  Private Sub txtVNDSendOnConnect_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtVNDSendOnConnect.TextChanged
    BeenEdited = True
  End Sub

  Private Sub txtVNDTerminator_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtVNDTerminator.GotFocus

    BeginInvoke(Sub() txtVNDTerminator.SelectAll()) 'SelectAll seems to cause some kind of event cascade resulting in missing text when called directly on a Got Focus

  End Sub

  Private Sub txtVNDSendOnConnect_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtVNDSendOnConnect.GotFocus

    BeginInvoke(Sub() txtVNDSendOnConnect.SelectAll()) 'SelectAll seems to cause some kind of event cascade resulting in missing text when called directly on a Got Focus

  End Sub

  Private Sub cmdTerminatorInfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdTerminatorInfo.Click
    ' The help text explains the %XX escape, where two hex digits give the character's ASCII
    ' value, for example %0D for carriage return.
    MessageBox.Show($"To encode Line-Feed or other characters use the Insert Encoded Text button.  To add non-typable characters, use the percent symbol and the ASCII value of the character expressed in hexadecimal.{vbLf}{vbLf}Some examples:{vbLf}{vbLf}" &
                    $"Carriage Return (\r){vbTab}%0D" &
                    Environment.NewLine &
                    $"Line-Feed (\n){vbTab}{vbTab}%0A" &
                    Environment.NewLine &
                    $"Double Quote{vbTab}{vbTab}%22" &
                    Environment.NewLine, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
  End Sub

  ''' <summary>
  ''' The flag set here and cleared on MouseLeave tells PreFilterMessage when to redirect wheel
  ''' messages.
  ''' </summary>
  Private Sub grdMain_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdMain.MouseEnter
    mMouseOverGrid = True
  End Sub

  Private Sub grdMain_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdMain.MouseLeave
    mMouseOverGrid = False
  End Sub

  ''' <summary>
  ''' Returning True swallows the original wheel message, so the focused control does not scroll as
  ''' well. Every other message returns False and is processed normally.
  ''' </summary>
  Public Function PreFilterMessage(ByRef m As System.Windows.Forms.Message) As Boolean Implements System.Windows.Forms.IMessageFilter.PreFilterMessage
    '  Pass scroll messages to the control without focus
    If mMouseOverGrid AndAlso m.Msg = WM_MOUSEWHEEL Then
      ' The wheel delta in WParam and the position in LParam are sent unchanged to the grid's
      ' window handle.
      NativeMethods.SendMessage(CInt(grdMain.Handle), WM_MOUSEWHEEL, m.WParam.ToInt32(), m.LParam.ToInt32())
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' The port list and settings box are usable only while the COM port option is ticked.
  ''' </summary>
  Private Sub chkVNDUseComPort_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkVNDUseComPort.CheckedChanged
    Dim Enabled As Boolean = chkVNDUseComPort.Checked
    cboVNDComPort.Enabled = Enabled
    lblVNDComPortSettings.Enabled = Enabled
    txtVNDComPortSettings.Enabled = Enabled
    BeenEdited = True
  End Sub

  ''' <summary>
  ''' Returns the first other device whose port matches portName, or Nothing if there is none. A
  ''' KMTronic device counts only when it is the Console type, an RS232 device always counts, and a
  ''' VirtualNetwork device counts only when UseComPort is set.
  ''' </summary>
  Private Function GetDeviceUsingComPort(ByVal portName As String) As DeviceBase
    '  Does another Device in this configuration use this Com Port (other than this one)?
    Dim DeviceUsingComPort As DeviceBase = Nothing
    For Each Dev As DeviceBase In mCurrentConfig.Devices
      Select Case Dev.Type
        Case HardwareDeviceTypeEnum.KMTronic
          ' The reference check stops the device being edited from matching itself. TryCast
          ' returns Nothing if the object does not match its Type value, and the device is then
          ' ignored.
          If ReferenceEquals(Dev, mCurrentDevice) Then Continue For
          Dim kmt As KMTronicDevice = TryCast(Dev, KMTronicDevice)
          If kmt IsNot Nothing Then
            If kmt.KMTronicDeviceType = KMTronicDevice.DeviceTypeEnum.Console Then
              If kmt.PortName = portName Then
                DeviceUsingComPort = kmt
                Exit For
              End If
            End If
          End If

        Case HardwareDeviceTypeEnum.RS232
          If ReferenceEquals(Dev, mCurrentDevice) Then Continue For
          Dim rs As RS232Device = TryCast(Dev, RS232Device)
          If rs IsNot Nothing Then
            If rs.PortName = portName Then
              DeviceUsingComPort = rs
              Exit For
            End If
          End If

        Case HardwareDeviceTypeEnum.VirtualNetwork
          If ReferenceEquals(Dev, mCurrentDevice) Then Continue For
          Dim rs As VirtualNetworkDevice = TryCast(Dev, VirtualNetworkDevice)
          If rs IsNot Nothing Then
            If rs.UseComPort Then
              If rs.ComPort = portName Then
                DeviceUsingComPort = rs
                Exit For
              End If
            End If
          End If

      End Select
    Next
    Return DeviceUsingComPort
  End Function

  Private Sub cboVNDComPort_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboVNDComPort.SelectedIndexChanged
    BeenEdited = True
  End Sub

  Private Sub txtVNDComPortSettings_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtVNDComPortSettings.TextChanged
    BeenEdited = True
  End Sub

  Private Sub cboRS232SerialPort_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboRS232SerialPort.SelectedIndexChanged
    BeenEdited = True
  End Sub

  ''' <summary>
  ''' Only events whose ServiceDeviceIndex equals the current device's DeviceReference are shown.
  ''' The line cell turns lime green when the event is on and returns to the control colour when it
  ''' is off.
  ''' </summary>
  Private Sub mClient_OnHardwareEvents(ByVal sender As Object, ByVal e As HardwareEventArgs) Handles mClient.OnHardwareEvents
    For Each hwe As HardwareEvent In e.Events
      If hwe.ServiceDeviceIndex = mCurrentDevice.DeviceReference Then
        Dim newColor As Color
        If hwe.IsOn Then
          newColor = Color.LimeGreen
        Else
          newColor = SystemColors.Control
        End If
        grdMain.Rows(hwe.DeviceLineIndex - 1).Cells(ColumnLine).Style.BackColor = newColor
        grdMain.Rows(hwe.DeviceLineIndex - 1).Cells(ColumnLine).Style.SelectionBackColor = newColor
      End If
    Next
  End Sub

  <System.Diagnostics.DebuggerNonUserCode()>
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If disposing AndAlso components IsNot Nothing Then
        components.Dispose()
      End If
      ' When disposing, mFactory is closed after the designer components. The Finally block still
      ' runs the base Dispose if either call throws.
      If disposing AndAlso mFactory IsNot Nothing Then
        mFactory.Close()
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

End Class
