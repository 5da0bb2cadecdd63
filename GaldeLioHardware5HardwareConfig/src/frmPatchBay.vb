' Lets the user view and edit the links of a hardware patch bay, each joining a line on one device
' to a line on another, and saves them back to a hardware service over a duplex TCP channel. When
' the form is shown it waits briefly, reads the service port from the profile's XML configuration
' file, opens a channel, fetches the device configuration and the patch bay, then closes the
' channel again. Each row of the list view carries its link object in its Tag, so Add, Edit,
' Delete and Clear change the list and the in-memory patch bay together and enable OK. OK opens a
' fresh channel and sends the whole patch bay back. mConfig and mPatchBay are shared by every
' handler, so row rendering and the Add check depend on the query having filled them first.
Imports GaldeLio.HardwareServiceCore5
Imports System.ServiceModel
Imports System.ComponentModel

''' <summary>
''' The form itself is the callback object for the duplex channel. With UseSynchronizationContext
''' off, any callback would arrive on a service thread rather than the UI thread. Reentrant lets a
''' callback arrive while a call from this form is still in progress.
''' </summary>
<CallbackBehavior(ConcurrencyMode:=ConcurrencyMode.Reentrant, AutomaticSessionShutdown:=True, UseSynchronizationContext:=False, MaxItemsInObjectGraph:=Integer.MaxValue)> _
Public Class frmPatchBay
    Implements IHardwareCallback

    ''' <summary>
    ''' Indexes into each row's SubItems. Index 0 is the item's own text under the icon column, and
    ''' the six extra subitems added by AddPatchBayLink fill indexes 1 to 6.
    ''' </summary>
    Private Const ColumnIcon As Integer = 0
    Private Const ColumnDevice1 As Integer = 1
    Private Const ColumnLine1 As Integer = 2
    Private Const ColumnDirection As Integer = 3
    Private Const ColumnActivation As Integer = 4
    Private Const ColumnDevice2 As Integer = 5
    Private Const ColumnLine2 As Integer = 6

    ''' <summary>
    ''' Holds the links being edited. Rows and this list are always changed together, and the whole
    ''' object is sent to the service on OK.
    ''' </summary>
    Private mPatchBay As New PatchBay
    ''' <summary>
    ''' Device configuration from the last query. It is set to Nothing before each query, so a query
    ''' that throws leaves it Nothing and Add then refuses to open the link dialog.
    ''' </summary>
    Private mConfig As HardwareConfiguration

    ''' <summary>
    ''' The channel and the factory live only for one query or save, and CloseServerConnection
    ''' aborts both.
    ''' </summary>
    Private mServer As IHardwareServer
    Private mFactory As DuplexChannelFactory(Of IHardwareServer)
    ''' <summary>
    ''' Starts at the default port and is overwritten only when the configuration file holds a port
    ''' value.
    ''' </summary>
    Private mServicePort As Integer = Hardware.DefaultPort

    ''' <summary>
    ''' Shows a message and returns False when the file is missing, cannot be parsed or holds an
    ''' unusable port. A file with no port node still returns True and leaves mServicePort
    ''' unchanged.
    ''' </summary>
    Public Function ReadTCPPortFromConfigFile() As Boolean
        Dim sXMLPath As String
        Dim sCFGFile As String

        EnterMethod()

        sXMLPath = Hardware.ProfilePath(My.Application.ProfileName) & "\Hardware Service v5"
        sCFGFile = sXMLPath & "\HardwareService5.xml"

        If My.Computer.FileSystem.FileExists(sCFGFile) = False Then
            MsgBox("The TCP port number with which to connect to the GaldeLio Hardware Service v5 could not be read as a configuration file does not exist for profile '" & My.Application.ProfileName & "'." & StrDup(2, Environment.NewLine) & "The service may have failed to create a configuration file for this profile.", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, My.Application.Info.Title)
            ExitMethod()
            Return False
        End If

        Dim xml As New Xml.XmlDocument
        Dim node As Xml.XmlNode

        Try
            ' A file that does not load as XML is reported as badly formatted.
            xml.Load(sCFGFile)
        Catch ex As Exception
            MsgBox("The TCP port number with which to connect to the GaldeLio Hardware Service v5 could not be read as the configuration file does not appear to be in the correct format.", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, My.Application.Info.Title)
            Return False
        End Try

        ' XPath matching is case-sensitive, so two spellings of the element names are tried in
        ' turn.
        node = xml.SelectSingleNode("galdeLio.HardwareService5/tcpPort")
        If node Is Nothing Then node = xml.SelectSingleNode("GaldeLio.HardwareService5/TCPPort")
        If node IsNot Nothing Then
            ' IsNumeric guards the conversion, and Val then parses the text, so "8733" gives port
            ' 8733.
            If IsNumeric(node.InnerText) Then
                mServicePort = CInt(Val(node.InnerText))
                ' Only 0 to 65535 fits a TCP port. "70000" passes IsNumeric but is rejected here,
                ' and the port is reset to 0.
                If mServicePort < 0 Or mServicePort > UShort.MaxValue Then
                    MsgBox("The TCP port number with which to connect to the GaldeLio Hardware Service v5 could not be used as it is outside the valid range of " & CStr(0) & " to " & CStr(UShort.MaxValue) & ".", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, My.Application.Info.Title)
                    mServicePort = 0
                    Return False
                End If
            Else
                MsgBox("The TCP port number with which to connect to the GaldeLio Hardware Service v5 could not be used as it is an invalid value.", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, My.Application.Info.Title)
                Return False
            End If
        End If

        ExitMethod()

        Return True

    End Function

    ''' <summary>
    ''' Builds a fresh duplex channel to the service on this machine. Any earlier channel is aborted
    ''' first, so at most one is held at a time. The channel is only created here and is opened by
    ''' WCF on the first call made through mServer.
    ''' </summary>
    Private Sub OpenServerConnection()
        EnterMethod()

        CloseServerConnection()

        ' Set up the server TCP address and port number. For advanced scenarios this
        ' may be being collected from the user rather than being hard coded, but we
        ' have to make assumptions here as we cannot launch a service that isn't
        ' already running.

        ReadTCPPortFromConfigFile()

        ' Every timeout is unlimited and every call is made on the UI thread. A service that stops
        ' answering leaves the dialog waiting. The send timeout is the longest a socket takes.
        Dim tcp As New NetTcpBinding(SecurityMode.None, True)
        ' Integer.MaxValue milliseconds is about 24.8 days; TimeSpan.MaxValue is not used for
        ' sending.
        tcp.SendTimeout = TimeSpan.FromMilliseconds(Integer.MaxValue)
        tcp.ReceiveTimeout = TimeSpan.MaxValue
        tcp.CloseTimeout = TimeSpan.MaxValue
        tcp.OpenTimeout = TimeSpan.MaxValue
        ' The binding refuses replies larger than 512000 bytes, so a configuration or patch bay
        ' over that size makes the query fail.
        tcp.MaxReceivedMessageSize = 512000
        ' A reliable session is enabled with no inactivity limit and is handed to the shared
        ' helper together with the binding.
        Dim rs As New System.ServiceModel.Channels.ReliableSessionBindingElement
        rs.MaxPendingChannels = 16384
        Dim rsOptional As New OptionalReliableSession(rs)
        rsOptional.Enabled = True
        rsOptional.InactivityTimeout = TimeSpan.MaxValue
        Hardware.SetReliableSession(tcp, rsOptional)
        ' The host is this computer's own name, so the service is expected on the same machine, at
        ' the port read from the file.
        Dim addr As New EndpointAddress(New Uri("net.tcp://" & My.Computer.Name & ":" & CStr(mServicePort) & "/GaldeLio.HardwareService5"))

        ' Passing Me makes this form the callback instance for the session.
        mFactory = New DuplexChannelFactory(Of IHardwareServer)(Me, tcp, addr)

        mServer = mFactory.CreateChannel()

        ExitMethod()

    End Sub

    ''' <summary>
    ''' Uses Abort rather than Close, so shutting down never waits on the service. A throwing abort
    ''' is tried once more for the channel and ignored for the factory, and fields that are Nothing
    ''' are skipped.
    ''' </summary>
    Private Sub CloseServerConnection()
        EnterMethod()

        Dim proxy As IClientChannel = Nothing

        Try
            proxy = TryCast(mServer, IClientChannel)
            If proxy IsNot Nothing Then proxy.Abort()
        Catch Ex As Exception
            If proxy IsNot Nothing Then proxy.Abort()
        End Try

        Try
            If mFactory IsNot Nothing Then mFactory.Abort()

        Catch Ex As Exception

        End Try

        ExitMethod()

    End Sub

    ''' <summary>
    ''' Runs on the UI thread and blocks it for the whole query. Update repaints the label at once,
    ''' so it is visible before the call starts.
    ''' </summary>
    Private Sub QueryHardware()
        EnterMethod()

        lblQuerying.Visible = True
        lblQuerying.Update()

        Cursor = Cursors.WaitCursor

        OpenServerConnection()

        ' Cleared before the call so that a failure partway through leaves no stale configuration.
        mConfig = Nothing

        Try
            Dim nResult As HardwareReturnCodeEnum

            ' The configuration is fetched first because rendering each link looks up its devices
            ' in mConfig.
            mConfig = mServer.QueryHardware3

            nResult = mServer.GetPatchBayConfiguration(mPatchBay)
            If nResult <> HardwareReturnCodeEnum.OK Then
                ' Exit Sub inside Try still runs the Finally block, so the channel is closed and
                ' the cursor restored.
                ReportError(" querying the hardware server for the Patch Bay configuration")
                Exit Sub
            End If

            For Each link As PatchBayLink In mPatchBay.Links
                AddPatchBayLink(link)
            Next

        Catch Ex As Exception
            ReportError(" querying the hardware server ", Ex)

        Finally
            ' Runs after success, a failed return code or an exception alike.
            CloseServerConnection()

            lblQuerying.Visible = False
            Cursor = Cursors.Default
            ExitMethod()

        End Try

    End Sub

    Private Sub cmdAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAdd.Click
        ' A link needs at least one available device, so Add stops before opening the link dialog
        ' when there is none, as when the hardware query failed.
        Dim col As IEnumerable(Of DeviceBase) = (From d As DeviceBase In If(mConfig?.Devices, New List(Of DeviceBase)) Where d IsNot Nothing AndAlso d.Availability = AvailabilityEnum.Available)

        ' A Nothing mConfig is replaced by an empty list in the query, so Count gives 0 here
        ' rather than an exception.
        If col Is Nothing OrElse col.Count = 0 Then
            MsgBox("You cannot add a Patch Bay link as there are no available Devices.", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, My.Application.Info.Title)
            Exit Sub
        End If

        ' The dialog gets the whole configuration and patch bay along with a new link. The link
        ' reaches the list view and the patch bay only when the dialog returns OK, so cancelling
        ' leaves both unchanged.
        Using frm As New frmPatchBayLink
            frm.HardwareConfiguration = Me.mConfig
            frm.PatchBay = Me.mPatchBay
            frm.PatchBayLink = New PatchBayLink
            frm.IsNew = True

            If frm.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                AddPatchBayLink(frm.PatchBayLink)
                mPatchBay.Links.Add(frm.PatchBayLink)
                cmdOK.Enabled = True
            End If

        End Using

    End Sub

    ''' <summary>
    ''' Creates a row with six blank subitems so the ColumnDevice1 to ColumnLine2 cells exist before
    ''' UpdatePatchBayLink writes them, then selects the row.
    ''' </summary>
    Private Sub AddPatchBayLink(ByVal link As PatchBayLink)
        Dim it As New ListViewItem

        it.SubItems.Add("")
        it.SubItems.Add("")
        it.SubItems.Add("")
        it.SubItems.Add("")
        it.SubItems.Add("")
        it.SubItems.Add("")

        UpdatePatchBayLink(link, it)

        lvwLinks.Items.Add(it)
        it.Selected = True

        ' If the user used the mouse to click the Add button then the focus will be 
        ' on the button itself, and not the ListView.  We must focus on the ListView 
        ' explicitly, so the mouse scroll wheel can be used to scroll up & down.
        lvwLinks.Focus()

    End Sub

    ''' <summary>
    ''' Fills a row from a link by resolving each device reference and line index against mConfig.
    ''' References that are not found keep the Unknown placeholders. As a side effect it sets
    ''' link.Status: Ready when each device found is available, and Disabled when either one is not.
    ''' </summary>
    Private Sub UpdatePatchBayLink(ByVal link As PatchBayLink, ByVal it As ListViewItem)
        Dim device As DeviceBase
        Dim line As Line

        Dim dev1Name As String = "<Unknown Device>"
        Dim dev2Name As String = "<Unknown Device>"
        Dim lin1Name As String = "<Unknown Line>"
        Dim lin2Name As String = "<Unknown Line>"

        ' Image 0 marks the one-way kinds and image 1 two-way. A disabled device adds 2, giving 2
        ' or 3 for the greyed variants.
        Select Case link.Direction
            Case PatchBayLink.DirectionEnum.OneWay, PatchBayLink.DirectionEnum.CrossPointOneWay, PatchBayLink.DirectionEnum.CrossPointToggle
                it.ImageIndex = 0
            Case PatchBayLink.DirectionEnum.TwoWay
                it.ImageIndex = 1
        End Select

        ' FirstOrDefault takes the first device whose reference matches, and Nothing entries in
        ' the device list are skipped.
        device = (From d As DeviceBase In mConfig.Devices Where d IsNot Nothing AndAlso d.DeviceReference = link.Device1Reference).FirstOrDefault
        If device IsNot Nothing Then
            dev1Name = device.Description

            ' One device type appends its serial number, and another appends its LAN IP address or
            ' its port name depending on its subtype, so devices with equal descriptions can be
            ' told apart.
            Select Case device.Type
                Case HardwareDeviceTypeEnum.GaldeLio24_Switcher
                    dev1Name &= String.Format(" {0}", DirectCast(device, BRSwitcherDevice).SerialNumber)
                Case HardwareDeviceTypeEnum.KMTronic
                    Dim k As KMTronicDevice = DirectCast(device, KMTronicDevice)
                    If k.KMTronicDeviceType = KMTronicDevice.DeviceTypeEnum.Network Then
                        dev1Name &= String.Format(" {0}", k.LanIPAddress)
                    Else
                        dev1Name &= String.Format(" {0}", k.PortName)
                    End If

            End Select

            If device.Availability = AvailabilityEnum.Available Then
                link.Status = PatchBayLink.StatusEnum.Ready
            Else
                dev1Name &= " (disabled)"
                link.Status = PatchBayLink.StatusEnum.Disabled
                it.ImageIndex += 2
            End If

            line = (From l As Line In device.Lines Where l.LineIndex = link.Line1Reference).FirstOrDefault
            If line IsNot Nothing Then
                lin1Name = String.Format("({0}) {1}", line.LineIndex, line.Description)
            End If
        End If

        it.SubItems(ColumnDevice1).Text = dev1Name
        it.SubItems(ColumnLine1).Text = lin1Name
        ' Choose is 1-based and picks the label by the numeric value of Direction. A value outside
        ' 1 to 4 returns Nothing, which leaves the cell empty.
        it.SubItems(ColumnDirection).Text = Choose(link.Direction, "One Way", "Two Way", "One Way Pulse", "One Way Toggle")
        ' Any activation type other than Always shows as Constrained.
        it.SubItems(ColumnActivation).Text = If(link.ActivationType = PatchBayLink.ActivationTypeEnum.Always, "Always", "Constrained")

        device = (From d As DeviceBase In mConfig.Devices Where d IsNot Nothing AndAlso d.DeviceReference = link.Device2Reference).FirstOrDefault
        If device IsNot Nothing Then
            dev2Name = device.Description

            Select Case device.Type
                Case HardwareDeviceTypeEnum.GaldeLio24_Switcher
                    dev2Name &= String.Format(" {0}", DirectCast(device, BRSwitcherDevice).SerialNumber)
                Case HardwareDeviceTypeEnum.KMTronic
                    Dim k As KMTronicDevice = DirectCast(device, KMTronicDevice)
                    If k.KMTronicDeviceType = KMTronicDevice.DeviceTypeEnum.Network Then
                        dev2Name &= String.Format(" {0}", k.LanIPAddress)
                    Else
                        dev2Name &= String.Format(" {0}", k.PortName)
                    End If
            End Select

            If device.Availability = AvailabilityEnum.Available Then
                ' A first device found disabled above keeps the link disabled.
                If link.Status <> PatchBayLink.StatusEnum.Disabled Then link.Status = PatchBayLink.StatusEnum.Ready
            Else
                dev2Name &= " (disabled)"
                link.Status = PatchBayLink.StatusEnum.Disabled
                ' The guard stops a second +2 when the first device has already greyed the icon. A
                ' two-way link with both devices disabled goes from 1 to 3 and stays at 3.
                If it.ImageIndex < 2 Then it.ImageIndex += 2
            End If

            line = (From l As Line In device.Lines Where l.LineIndex = link.Line2Reference).FirstOrDefault
            If line IsNot Nothing Then
                lin2Name = String.Format("({0}) {1}", line.LineIndex, line.Description)
            End If
        End If

        it.SubItems(ColumnDevice2).Text = dev2Name
        it.SubItems(ColumnLine2).Text = lin2Name

        ' Icons 2 and 3 mean a disabled device, so the row text is drawn grey.
        If it.ImageIndex >= 2 Then it.ForeColor = Color.FromArgb(128, 128, 128)

        ' Tag ties the row back to its PatchBayLink for Edit, Delete and Clear.
        it.Tag = link
    End Sub

    ''' <summary>
    ''' The callback contract has to be implemented for the duplex factory. These handlers do
    ''' nothing, and with UseSynchronizationContext off they would run off the UI thread.
    ''' </summary>
    Public Sub HardwareEvents(ClientKey As String, Events As List(Of HardwareEvent)) Implements IHardwareCallback.HardwareEvents
        ' Not expecting any from this form
    End Sub

    Public Sub ServiceTerminating() Implements IHardwareCallback.ServiceTerminating
        ' Not expecting this in this form
    End Sub

    Public Sub HardwareConfigurationChanged(NewConfig As HardwareConfiguration) Implements IHardwareCallback.HardwareConfigurationChanged
        ' Not expecting this in this form
    End Sub

    ''' <summary>
    ''' Sends the whole patch bay on a new channel. Only an OK result sets DialogResult, which
    ''' closes a modally shown form. A failure leaves the form open so the user can try again.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        EnterMethod()

        Try
            Dim nResult As HardwareReturnCodeEnum

            OpenServerConnection()

            nResult = mServer.SetPatchBayConfiguration(mPatchBay)
            If nResult <> HardwareReturnCodeEnum.OK Then
                ReportError("updating the Patch Bay configuration", nResult.ToString, False)
            Else
                Me.DialogResult = Windows.Forms.DialogResult.OK
            End If

        Catch Ex As Exception
            ReportError("updating the Patch Bay configuration", Ex)

        Finally
            CloseServerConnection()
            ExitMethod()

        End Try

    End Sub

    ''' <summary>
    ''' The three fixed columns add up to 200. The remaining width, less another 18, is split
    ''' equally among the four device and line columns. A client width of 818 gives 600, so each of
    ''' the four gets 150.
    ''' </summary>
    Private Sub frmPatchBay_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Dim nColumnsTotalWidth As Integer

        On Error Resume Next

        lvwLinks.Columns(ColumnIcon).Width = 20
        lvwLinks.Columns(ColumnDirection).Width = 100
        lvwLinks.Columns(ColumnActivation).Width = 80

        nColumnsTotalWidth = lvwLinks.ClientSize.Width - 200 - 18

        lvwLinks.Columns(ColumnDevice1).Width = CInt(nColumnsTotalWidth * 0.25)
        lvwLinks.Columns(ColumnLine1).Width = CInt(nColumnsTotalWidth * 0.25)
        lvwLinks.Columns(ColumnDevice2).Width = CInt(nColumnsTotalWidth * 0.25)
        lvwLinks.Columns(ColumnLine2).Width = CInt(nColumnsTotalWidth * 0.25)

    End Sub

    ''' <summary>
    ''' Runs each time the list view's handle is created, so a recreated handle gets the same
    ''' setting.
    ''' </summary>
    Private Sub lvwLinks_HandleCreated(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvwLinks.HandleCreated
        modWinFormsGraphics.EnableDoubleBuffering(lvwLinks, True)

    End Sub

    ''' <summary>
    ''' The dialog edits the selected link object itself, so on OK the row is redrawn from that
    ''' object. The patch bay needs no change because it holds the same object.
    ''' </summary>
    Private Sub cmdEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEdit.Click
        Dim it As ListViewItem
        Dim link As PatchBayLink

        If lvwLinks.SelectedItems Is Nothing OrElse lvwLinks.SelectedItems.Count = 0 Then
            Exit Sub
        End If

        it = lvwLinks.SelectedItems.Item(0)

        link = TryCast(it.Tag, PatchBayLink)
        If link Is Nothing Then Exit Sub

        Using frm As New frmPatchBayLink
            frm.HardwareConfiguration = Me.mConfig
            frm.PatchBay = Me.mPatchBay
            frm.PatchBayLink = link

            If frm.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                UpdatePatchBayLink(link, it)
                cmdOK.Enabled = True
            End If

        End Using

    End Sub

    Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
        Dim it As ListViewItem
        Dim link As PatchBayLink
        Dim nIndex As Integer

        If lvwLinks.SelectedItems Is Nothing OrElse lvwLinks.SelectedItems.Count = 0 Then
            Exit Sub
        End If

        it = lvwLinks.SelectedItems.Item(0)

        link = TryCast(it.Tag, PatchBayLink)
        If link Is Nothing Then Exit Sub

        Dim sMsg As String
        Dim sPrompt As String = Environment.NewLine
        Dim sDirection As String = ""

        Select Case link.Direction
            Case PatchBayLink.DirectionEnum.OneWay : sDirection = "one-way"
            Case PatchBayLink.DirectionEnum.CrossPointOneWay : sDirection = "one-way pulse"
            Case PatchBayLink.DirectionEnum.CrossPointToggle : sDirection = "one-way toggle"
            Case PatchBayLink.DirectionEnum.TwoWay : sDirection = "two-way"
        End Select

        ' The prompt quotes the row's current device and line texts as Device::Line pairs,
        ' separated by blank lines.
        sMsg = String.Format("Delete {0} link between{1}{2}""{3}::{4}""{5}{6}and{7}{8}""{9}::{10}"" ?",
                            sDirection, sPrompt, sPrompt, it.SubItems(ColumnDevice1).Text, it.SubItems(ColumnLine1).Text, sPrompt, sPrompt, sPrompt, sPrompt, it.SubItems(ColumnDevice2).Text, it.SubItems(ColumnLine2).Text)

        If MsgBox(sMsg, MsgBoxStyle.YesNo Or MsgBoxStyle.Question, My.Application.Info.Title) = MsgBoxResult.Yes Then
            ' After removal, the same index is reselected, which now points at the row that
            ' followed. If no row followed, the last row is chosen. With five rows, deleting index
            ' 2 selects the new index 2, and deleting index 4 selects index 3.
            nIndex = it.Index
            mPatchBay.Links.Remove(link)
            lvwLinks.Items.Remove(it)

            If nIndex + 1 >= lvwLinks.Items.Count Then
                If lvwLinks.Items.Count <> 0 Then lvwLinks.Items.Item(lvwLinks.Items.Count - 1).Selected = True
            Else
                lvwLinks.Items.Item(nIndex).Selected = True
            End If

            cmdOK.Enabled = True

            ' If the user used the mouse to click the Delete button then the focus will be 
            ' on the button itself, and not the ListView.  We must focus on the ListView 
            ' explicitly, so the mouse scroll wheel can be used to scroll up & down.
            lvwLinks.Focus()
        End If

    End Sub

    ''' <summary>
    ''' Only a double click on an actual row opens the editor, and cmdEdit_Click then works on the
    ''' current selection.
    ''' </summary>
    Private Sub lvwLinks_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lvwLinks.MouseDoubleClick
        If lvwLinks.HitTest(e.Location).Item IsNot Nothing Then
            cmdEdit_Click(cmdEdit, System.EventArgs.Empty)
        End If
    End Sub

    Private Sub cmdClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClear.Click
        Dim link As PatchBayLink

        If lvwLinks.Items.Count = 0 Then Exit Sub

        If MsgBox("Delete all links from the Patch Bay ?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, My.Application.Info.Title) = MsgBoxResult.Yes Then
            lvwLinks.BeginUpdate()

            ' ToList takes a snapshot so rows can be removed while looping. BeginUpdate holds
            ' repainting until all rows are gone. Rows without a link in their Tag are left in
            ' place.
            For Each it In lvwLinks.Items.Cast(Of ListViewItem).ToList
                link = TryCast(it.Tag, PatchBayLink)
                If link IsNot Nothing Then
                    mPatchBay.Links.Remove(link)
                    lvwLinks.Items.Remove(it)
                End If
            Next it

            lvwLinks.EndUpdate()
            cmdOK.Enabled = True
        End If

    End Sub

    Private Sub frmPatchBay_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' OK starts disabled and is enabled only by a change from Add, Edit, Delete or Clear.
        cmdOK.Enabled = False

    End Sub

    ''' <summary>
    ''' Because the handler is Async, it returns to the message loop during the delay. It then
    ''' resumes on the UI thread, where QueryHardware blocks until the service answers.
    ''' </summary>
    Private Async Sub frmPatchBay_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' There is an intermittent problem where this form is being opened at the same 
        ' time as the DeviceInitializationRequired event is being generated due to a
        ' configuration change.  The device has not yet begun to initialize, so the
        ' Patch Bay configuration comes back as "Unable to connect to hardware"
        ' generating a message.  Just put in a slight delay to give the service to
        ' complete its initialization after the DeviceInitializationRequired event.

        Await System.Threading.Tasks.Task.Delay(250)

        QueryHardware()

    End Sub

End Class
