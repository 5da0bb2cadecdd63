' Shows a hardware service's state in a dialog, as a tree of the service and its client
' connections, with an event list and an info panel for the selected node. ShowConnectionInfo
' fetches a new state snapshot from HardwareConnection into _state and rebuilds the tree. It then
' calls the node-click handler directly, so the list and panels follow the selection. That handler
' fills the event list from _state and stores the node's Tag in _selectedNodeKey, which the next
' rebuild (on show, F5 or Refresh) uses to select the same node again.
Imports GaldeLio.HardwareServiceCore5

Public Class frmConnections

    Property HardwareConnection As Connection

    ''' <summary>
    ''' Holds the Tag of the last clicked node: "SVC" for the service node, or a client's connection
    ''' reference. It starts empty, so the first rebuild falls back to the service node.
    ''' </summary>
    Private _selectedNodeKey As String = ""
    ''' <summary>
    ''' Holds the snapshot from the last query. The click handler does nothing while it is Nothing.
    ''' </summary>
    Private _state As HardwareServerState

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        Me.Close()
    End Sub

    Private Sub frmConnections_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.F5 Then
            ShowConnectionInfo()
        End If
    End Sub

    Private Sub frmConnections_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ShowConnectionInfo()
    End Sub

    Private Sub ShowConnectionInfo()
        If HardwareConnection IsNot Nothing Then
            ' If this returns Nothing, the tree and labels keep their previous contents.
            _state = HardwareConnection.AdminQueryStateObject("{8E78D5F0-B4F3-4744-9F2F-65007F36E7A6}")
            If _state IsNot Nothing Then
                Me.tvwMain.Nodes.Clear()

                Dim serviceLogNode = tvwMain.Nodes.Add("", "Service Log", 2, 2)
                Dim serviceNode = serviceLogNode.Nodes.Add("", "Service", 4, 4)
                serviceNode.Tag = "SVC"

                Dim connectionsNode = serviceLogNode.Nodes.Add("", String.Format("Connections ({0})", _state.Clients.Count), 2, 2)
                For Each conn In _state.Clients
                    Dim n = connectionsNode.Nodes.Add("", conn.TheirConnectionReference, 3, 3)
                    n.Tag = conn.TheirConnectionReference
                    ' Selects again the client that was chosen before the refresh. If that client
                    ' has gone, SelectedNode stays unset and the service node is selected below.
                    If conn.TheirConnectionReference = _selectedNodeKey Then
                        tvwMain.SelectedNode = n
                    End If
                Next

                Me.lblServerVersion.Text = _state.ServerVersion.ToString
                Me.lblServerStartTime.Text = _state.StartTime.ToLocalTime.ToString

                tvwMain.ExpandAll()

                If _selectedNodeKey = "SVC" OrElse tvwMain.SelectedNode Is Nothing Then
                    tvwMain.SelectedNode = serviceNode
                End If
                tvwMain.Focus()
                If tvwMain.SelectedNode IsNot Nothing Then
                    ' Stands in for a user click, so the event list and panel match the selection
                    ' after every rebuild.
                    tvwMain_NodeMouseClick(tvwMain, New Windows.Forms.TreeNodeMouseClickEventArgs(tvwMain.SelectedNode, MouseButtons.Left, 0, 0, 0))
                End If
            End If
        End If
    End Sub

    Private Sub cmdRefresh_Click(sender As Object, e As EventArgs) Handles cmdRefresh.Click
        ShowConnectionInfo()
    End Sub

    Private Sub tvwMain_NodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles tvwMain.NodeMouseClick
        If _state Is Nothing Then
            Exit Sub
        End If

        Dim panelToShow As Panel = Me.pnlServerInfo
        Dim panelToHide As Panel = Me.pnlClientInfo

        _selectedNodeKey = CType(e.Node.Tag, String)
        Me.lvwEvents.Items.Clear()
        Dim eventList As IEnumerable(Of HardwareServerLogEntry) = Nothing
        If e.Node.Tag IsNot Nothing Then
            ' The "Service Log" and "Connections" group nodes get no Tag, so clicking them leaves
            ' eventList as Nothing.
            If e.Node.Tag = "SVC" Then
                eventList = _state.ServerEvents
                panelToShow = Me.pnlServerInfo
                panelToHide = Me.pnlClientInfo
            Else
                Dim conn = _state.Clients.Where(Function(c As ClientConnectionInfo) c.TheirConnectionReference = e.Node.Tag).FirstOrDefault
                eventList = conn.LogEvents
                panelToShow = Me.pnlClientInfo
                panelToHide = Me.pnlServerInfo

                Me.lblClientReference.Text = conn.TheirConnectionReference
                Me.lblClientConnectTime.Text = conn.ConnectTime.ToLocalTime.ToString
                Me.lblClientLocation.Text = conn.IPEndpoint.ToString
            End If
        End If

        If eventList IsNot Nothing Then
            ' Lists the newest events first. The item's own first column shows only the status
            ' image, so the timestamp and text go in columns two and three.
            For Each evt In eventList.OrderByDescending(Function(c) c.Timestamp)
                Dim newItem As New ListViewItem
                newItem.SubItems.Add(evt.Timestamp.ToString)
                newItem.SubItems.Add(evt.EventText)
                newItem.ImageIndex = Int(evt.Status)
                Me.lvwEvents.Items.Add(newItem)
            Next

        End If

        panelToHide.Visible = False
        panelToShow.Visible = True

        ' For a group node, the server panel stays visible but its labels are hidden, because
        ' there are no events to describe.
        Dim visibility As Boolean = eventList IsNot Nothing
        For Each lbl In panelToShow.Controls.OfType(Of Label)
            lbl.Visible = visibility
        Next

    End Sub

    Private Sub frmConnections_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.pnlServerInfo.Left = Me.lvwEvents.Left
        Me.pnlServerInfo.Width = Me.lvwEvents.Width
        Me.pnlServerInfo.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
        Me.pnlClientInfo.Left = Me.lvwEvents.Left
        Me.pnlClientInfo.Width = Me.lvwEvents.Width
        Me.pnlClientInfo.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right

        ' The last column takes the width left after the first two columns, minus a fixed margin.
        Me.lvwEvents.Columns(2).Width = Me.lvwEvents.ClientRectangle.Width - Me.lvwEvents.Columns(0).Width - Me.lvwEvents.Columns(1).Width - 21
    End Sub
End Class
