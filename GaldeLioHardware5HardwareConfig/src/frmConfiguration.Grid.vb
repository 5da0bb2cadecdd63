' Builds and drives the per-line grid of the hardware configuration form. The load handler creates
' the grid's columns, moves the configuration frame next to the hardware tree, fills the
' serial-port lists, opens the server connection and starts the hardware query timer. The mouse
' and keyboard handlers then edit the grid in place: colours, Active Low flags, descriptions and,
' for virtual network devices, ON/OFF command strings and input/output line types. Drag selection
' uses state shared by the mouse-down, mouse-move and mouse-up handlers (the start row, start
' column and selecting flag), so mouse-down must run first. Line types and command strings are
' written to the current device object as well as the grid, while colours and Active Low change
' only the grid.
Imports System.IO.Ports
Imports System.ServiceModel

Imports GaldeLio.Common5
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.HardwareServiceCore5.XKeysApi

Imports NetSparkleUpdater
Imports NetSparkleUpdater.SignatureVerifiers

Partial Public Class frmConfiguration
    Inherits System.Windows.Forms.Form

#Region "Constants"

#End Region


#Region "Variables"

    ''' <summary>
    ''' Port for the hardware service, starting at the library default.
    ''' </summary>
    Private mServicePort As Integer = Hardware.DefaultPort

#End Region

#Region "Controls"

#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ___BRDebug.EnterMethod()

        ' The window caption comes from the assembly title, which the message boxes below also
        ' use.
        Me.Text = My.Application.Info.Title

        With Me.grdMain
            .RowHeadersVisible = False
            .RowTemplate.Height = 21
            .AllowUserToResizeColumns = True
            .AllowUserToResizeRows = False
            ' Cells are never edited by typing; every change comes from the click, double-click
            ' and key handlers below.
            .EditMode = DataGridViewEditMode.EditProgrammatically
            .MultiSelect = True

            Dim newCol As DataGridViewTextBoxColumn
            Dim hdr As DataGridViewTextBoxColumn

            'Line No
            newCol = New DataGridViewTextBoxColumn
            ' Columns are added in a fixed order (0 Line, 1 Type, 2 C, 3 L, 4 Description, then
            ' Times, Time Type, ON, OFF); the resize handler reaches the description by its
            ' position, 4.
            newCol.Name = "Line"
            newCol.Width = 34
            newCol.ToolTipText = "Line Number"
            hdr = newCol
            ' hdr and newCol are the same column object, so styles set through hdr apply to the
            ' column being added.
            hdr.DefaultCellStyle.BackColor = Color.FromKnownColor(KnownColor.Control)
            hdr.DefaultCellStyle.SelectionBackColor = Color.FromKnownColor(KnownColor.Control)
            hdr.DefaultCellStyle.SelectionForeColor = Color.Black
            hdr.SortMode = DataGridViewColumnSortMode.NotSortable
            .Columns.Add(newCol)

            'Input/Output
            newCol = New DataGridViewTextBoxColumn
            newCol.Name = "Type"
            newCol.Width = 75
            newCol.ToolTipText = "Input/Output"
            hdr = newCol
            hdr.DefaultCellStyle.SelectionBackColor = Color.White
            hdr.DefaultCellStyle.SelectionForeColor = Color.Black
            hdr.SortMode = DataGridViewColumnSortMode.NotSortable
            .Columns.Add(newCol)

            'Colour
            newCol = New DataGridViewTextBoxColumn
            newCol.Name = "C"
            newCol.Width = 20
            newCol.ToolTipText = "Colour"
            hdr = newCol
            hdr.DefaultCellStyle.SelectionBackColor = Color.White
            hdr.SortMode = DataGridViewColumnSortMode.NotSortable
            .Columns.Add(newCol)

            'Active Low
            newCol = New DataGridViewTextBoxColumn
            newCol.Name = "L"
            newCol.Width = 20
            newCol.ToolTipText = "Active Low"
            hdr = newCol
            hdr.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            hdr.SortMode = DataGridViewColumnSortMode.NotSortable
            .Columns.Add(newCol)

            'Line Description
            newCol = New DataGridViewTextBoxColumn
            newCol.Name = "Description"
            newCol.Width = 200
            newCol.ToolTipText = "Line Description"
            hdr = newCol
            hdr.SortMode = DataGridViewColumnSortMode.NotSortable
            .Columns.Add(newCol)

            'Times
            Dim newLinkCol As DataGridViewLinkColumn
            newLinkCol = New DataGridViewLinkColumn
            newLinkCol.Name = "Times"
            newLinkCol.Width = 50
            newLinkCol.ToolTipText = "Edit Active Times"
            ' The four advanced columns start hidden and are filled in for virtual network
            ' devices.
            newLinkCol.Visible = False
            .Columns.Add(newLinkCol)
            newLinkCol.Text = "Times"
            newLinkCol.LinkColor = System.Drawing.Color.Blue
            newLinkCol.ActiveLinkColor = System.Drawing.Color.Blue
            newLinkCol.VisitedLinkColor = System.Drawing.Color.Blue
            newLinkCol.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline

            'Time Type
            newCol = New DataGridViewTextBoxColumn
            newCol.Name = "Time Type"
            newCol.Width = 60
            newCol.ToolTipText = "Time type"
            newCol.SortMode = DataGridViewColumnSortMode.NotSortable
            newCol.Visible = False
            .Columns.Add(newCol)

            'ON String
            newCol = New DataGridViewTextBoxColumn
            newCol.Name = "ON"
            newCol.Width = 150
            newCol.ToolTipText = "ON String"
            newCol.SortMode = DataGridViewColumnSortMode.NotSortable
            newCol.Visible = False
            .Columns.Add(newCol)

            'OFF String
            newCol = New DataGridViewTextBoxColumn
            newCol.Name = "OFF"
            newCol.Width = 150
            newCol.ToolTipText = "OFF String"
            newCol.SortMode = DataGridViewColumnSortMode.NotSortable
            newCol.Visible = False
            .Columns.Add(newCol)

            ' Plain cell selection lets the mouse-move handler select its own rectangle of cells.
            .SelectionMode = DataGridViewSelectionMode.CellSelect

        End With

        ' The frame is moved from the hidden tab onto the form so it shows beside the tree view,
        ' with a 10 pixel gap from the tree and from the form's right edge.
        Me.tabConfigHidden.Controls.Remove(Me.fraConfig)
        Me.Controls.Add(Me.fraConfig)

        Me.fraConfig.Left = Me.tvwHardware.Left + Me.tvwHardware.Width + 10
        Me.fraConfig.Top = Me.tvwHardware.Top
        Me.fraConfig.Width = Me.ClientSize.Width - Me.fraConfig.Left - 10
        Me.fraConfig.Height = Me.tvwHardware.Height

        ' Both connection panels share one left edge.
        Me.pnlKMUDP.Left = Me.pnlKMUSB.Left

        ' One list of port names fills all three serial-port combo boxes.
        Dim SerialPorts() As String
        SerialPorts = SerialPort.GetPortNames()

        Me.cboKMTronicSerialPort.Items.AddRange(SerialPorts)
        ' A non-zero count converts to True, so the first port is selected only when a port
        ' exists; setting index 0 on an empty list would throw.
        If Me.cboKMTronicSerialPort.Items.Count Then
            Me.cboKMTronicSerialPort.SelectedIndex = 0
        End If


        Me.cboRS232SerialPort.Items.AddRange(SerialPorts)
        If Me.cboRS232SerialPort.Items.Count Then
            Me.cboRS232SerialPort.SelectedIndex = 0

        End If


        Me.cboVNDComPort.Items.AddRange(SerialPorts)
        If Me.cboVNDComPort.Items.Count Then
            Me.cboVNDComPort.SelectedIndex = 0
        End If

        ' The device frame starts hidden until a device is chosen.
        ShowDeviceFrame(False)

        grdMain_Resize(sender, e)
        OpenServerConnection()

        fraLines_Resize(sender, e)

        ' Polling of the hardware starts only after the server connection has been opened.
        Me.tmrQueryHardware.Enabled = True

        Me.tipMain.SetToolTip(Me.txtVNDComPortSettings, "Baud rate, " &
                              "data bits, parity, stop bits" &
                              Chr(10) & "e.g. 9600,8,0,1")

        ' AddMessageFilter takes an IMessageFilter, so the form itself must implement that
        ' interface to see application messages.
        Application.AddMessageFilter(Me)

        ' Cleared last, so the setup work above does not count as a user edit.
        Me.BeenEdited = False
        ___BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Maps a line type to the text shown in the Type column; any other value, including None,
    ''' gives an empty string.
    ''' </summary>
    Private Function GetLineTypeDescription(ByVal LineType As HardwareLineTypeEnum) As String

        Select Case LineType
            Case HardwareLineTypeEnum.Input_1
                Return "Input"

            Case HardwareLineTypeEnum.Output_2
                Return "Output"

            Case HardwareLineTypeEnum.InputOutput_3
                Return "InputOutput"

            Case Else
                Return String.Empty

        End Select


    End Function

    ''' <summary>
    ''' Fills the ON, OFF and time-type cells of each grid row from the device's line commands; it
    ''' does nothing for devices that are not virtual network devices.
    ''' </summary>
    Private Sub ShowAdvancedVNDLineConfig(ByRef device As DeviceBase)

        Dim selectedVND As VirtualNetworkDevice

        Dim grid As DataGridView
        Dim row As DataGridViewRow
        Dim line As Integer

        selectedVND = TryCast(device, VirtualNetworkDevice)

        If selectedVND Is Nothing = False Then

            grid = Me.grdMain
            ' Grid row n is paired with device line n, so the grid must already hold at least as
            ' many rows as the device has lines.
            For line = 0 To device.Lines.Count - 1
                row = grid.Rows(line)

                SetAdvancedMatchLineColours()

                Dim lineCommand As VNDLineCommand

                ' Take needs .NET Framework 3.5 (and Linq)
                lineCommand = selectedVND.LineCommands.Where(
                    Function(lineCmd)
                        ' Commands are matched on the zero-based row index, and only the first
                        ' match is used.
                        Return lineCmd.LineIndex = line
                    End Function).Take(1).FirstOrDefault

                ' A line with no command shows blank cells instead of keeping values from the
                ' previously shown device.
                If lineCommand Is Nothing Then
                    row.Cells(ColumnVNDOn).Value = ""
                    row.Cells(ColumnVNDOff).Value = ""
                    row.Cells(ColumnVNDTimeInfo).Value = ""
                Else
                    row.Cells(ColumnVNDOn).Value = lineCommand.OnCommand
                    row.Cells(ColumnVNDOff).Value = lineCommand.OffCommand
                    ' The numeric time type plus one selects the label: 0 gives Never, 1 Always, 2
                    ' Specific; Choose returns Nothing for any other value.
                    row.Cells(ColumnVNDTimeInfo).Value = Choose(Val(lineCommand.TimeType) + 1, "Never", "Always", "Specific")
                End If
                ' Every row gets the same link text, whatever its command.
                row.Cells(ColumnVNDTime).Value = "Edit..."
                row = Nothing
            Next

            grid = Nothing
        End If

    End Sub


    Private Sub grdMain_CellMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles grdMain.CellMouseClick
        ' Change the backcolour of a cell
        Dim newColour As Color

        ' Header clicks have a row index of -1 and are ignored here.
        If e.RowIndex > -1 Then
            Select Case e.ColumnIndex
                Case ColumnColor
                    ' The picker starts from the cell's current colour; when the user returns that
                    ' same colour, the cell is not marked edited.
                    newColour = GetColour(Me.grdMain.Rows(e.RowIndex).Cells(e.ColumnIndex).Style.SelectionBackColor)
                    If newColour.Equals(Me.grdMain.Rows(e.RowIndex).Cells(e.ColumnIndex).Style.SelectionBackColor) = False Then
                        Me.grdMain.Rows(e.RowIndex).Cells(e.ColumnIndex).Style.BackColor = newColour
                        ' Both colours are set so the cell shows its colour whether or not it is
                        ' selected.
                        Me.grdMain.Rows(e.RowIndex).Cells(e.ColumnIndex).Style.SelectionBackColor = newColour
                        Me.BeenEdited = True
                    End If

                ' Clicking a description opens the inline editor for that cell.
                Case ColumnDescription
                    ShowEditControl(True, False)
            End Select

        End If

    End Sub

    ''' <summary>
    ''' Left double-clicks toggle Active Low or open the ON/OFF command editor for a virtual network
    ''' line.
    ''' </summary>
    Private Sub grdMain_CellMouseDoubleClick(ByVal sender As Object,
                                             ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles grdMain.CellMouseDoubleClick
        If e.Button = System.Windows.Forms.MouseButtons.Left Then

            Select Case e.ColumnIndex
                Case ColumnActiveLow
                    ' Active Low
                    If e.RowIndex > -1 Then
                        Dim cell As DataGridViewCell

                        cell = Me.grdMain.Rows(e.RowIndex).Cells(e.ColumnIndex)

                        If cell Is Nothing = False Then
                            ' Appending "" turns a Nothing value into an empty string, so an unset
                            ' cell toggles to "Y".
                            If cell.Value & "" = "" Then
                                cell.Value = "Y"
                            Else
                                cell.Value = ""
                            End If
                            Me.BeenEdited = True
                        End If
                    End If

                Case ColumnVNDOn

                    ' On command
                    If e.RowIndex >= 0 Then
                        Dim vnd As VirtualNetworkDevice

                        ' The command columns apply only when the current device is a virtual
                        ' network device.
                        vnd = TryCast(mCurrentDevice, VirtualNetworkDevice)

                        If Not vnd Is Nothing Then

                            Dim vndLineCommand As VNDLineCommand

                            Using frmEdit As New frmVNDLineCommand
                                frmEdit.AllowInsertEncoded = False

                                vndLineCommand = vnd.LineCommands.Where(
                                    Function(lineCmd)
                                        Return lineCmd.LineIndex = e.RowIndex
                                    End Function).FirstOrDefault

                                ' Lines with no command, or whose time type is None_0, cannot be
                                ' edited; the dialog is not shown for them.
                                If vndLineCommand IsNot Nothing AndAlso Not vndLineCommand.TimeType = VNDLineCommand.LineTimeEnum.None_0 Then

                                    frmEdit.txtEdit.Text = vndLineCommand.OnCommand

                                    ' Puts the caret after the existing text so the user appends
                                    ' by default.
                                    frmEdit.txtEdit.SelectionStart = frmEdit.txtEdit.Text.Length

                                    ' Only OK writes the text back to the device; the grid is then
                                    ' rebuilt from the device so it shows the stored value.
                                    If frmEdit.ShowDialog(Me) = DialogResult.OK Then
                                        vndLineCommand.OnCommand = frmEdit.txtEdit.Text
                                        ShowAdvancedVNDLineConfig(mCurrentDevice)
                                        Me.BeenEdited = True
                                    End If
                                End If
                            End Using
                        End If
                    End If


                ' Same flow as the ON command, acting on the OFF string.
                Case ColumnVNDOff

                    ' Off command
                    If e.RowIndex >= 0 Then
                        Dim vnd As VirtualNetworkDevice

                        vnd = TryCast(mCurrentDevice, VirtualNetworkDevice)

                        If Not vnd Is Nothing Then

                            Dim vndLineCommand As VNDLineCommand

                            Using frmEdit As New frmVNDLineCommand
                                frmEdit.AllowInsertEncoded = False

                                vndLineCommand = vnd.LineCommands.Where(
                                                     Function(lineCmd)
                                                         Return lineCmd.LineIndex = e.RowIndex
                                                     End Function).FirstOrDefault

                                If vndLineCommand IsNot Nothing AndAlso Not vndLineCommand.TimeType = VNDLineCommand.LineTimeEnum.None_0 Then


                                    frmEdit.txtEdit.Text = vndLineCommand.OffCommand

                                    frmEdit.txtEdit.SelectionStart = frmEdit.txtEdit.Text.Length

                                    If frmEdit.ShowDialog(Me) = DialogResult.OK Then
                                        vndLineCommand.OffCommand = frmEdit.txtEdit.Text
                                        ShowAdvancedVNDLineConfig(mCurrentDevice)
                                        Me.BeenEdited = True
                                    End If
                                End If
                            End Using
                        End If
                    End If
            End Select
        End If


    End Sub

    ''' <summary>
    ''' Records where a drag begins; the move and up handlers read these fields.
    ''' </summary>
    Private Sub grdMain_CellMouseDown(ByVal sender As Object,
                                      ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles grdMain.CellMouseDown
        mbSelecting = True
        mSelectionStartCol = e.ColumnIndex
        mSelectionStartRow = e.RowIndex

    End Sub

    ''' <summary>
    ''' While dragging across columns, selects the rectangle between the start cell and the cell
    ''' under the pointer and clears every other cell.
    ''' </summary>
    Private Sub grdMain_CellMouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles grdMain.CellMouseMove
        Dim startCol As Integer
        Dim startRow As Integer
        Dim endCol As Integer
        Dim endRow As Integer
        Dim column As Int32
        Dim row As Int32

        If mbSelecting Then
            ' Moving within the start column leaves the grid's own selection alone.
            If e.ColumnIndex <> mSelectionStartCol Then
                ' Multi-cell selection
                startRow = mSelectionStartRow
                startCol = mSelectionStartCol

                ' endRow holds the current column index and endCol the current row index; the test
                ' below compares them that way round.
                endRow = e.ColumnIndex
                endCol = e.RowIndex

                For row = 0 To Me.grdMain.Rows.Count - 1
                    For column = 0 To Me.grdMain.ColumnCount - 1

                        ' The range runs from start to current, so it is non-empty only when the
                        ' pointer is at or right of and at or below the start cell; for example a
                        ' start at row 2, column 3 with the pointer at row 5, column 4 selects
                        ' rows 2 to 5 of columns 3 and 4.
                        If column >= startCol AndAlso column <= endRow AndAlso
                            row >= startRow AndAlso row <= endCol Then
                            Me.grdMain.Rows(row).Cells(column).Selected = True
                        Else
                            Me.grdMain.Rows(row).Cells(column).Selected = False
                        End If
                    Next
                Next

            End If

        End If


    End Sub

    Private Sub grdMain_CellMouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles grdMain.CellMouseUp
        ' Called When we let go of the mouse button to complete a multi cell selection
        ' or just to release the mouse button over a single cell


        If e.RowIndex > -1 Then
            Select Case e.ColumnIndex
                Case ColumnActiveLow

                    Dim oldTF As Boolean
                    Dim line As Integer

                    ' The new value for the whole dragged range is the inverse of the start row's
                    ' value: a start row of "Y" released on row 4 after starting on row 2 clears
                    ' rows 2, 3 and 4.
                    oldTF = (CStr(Me.grdMain.Rows(mSelectionStartRow).Cells(ColumnActiveLow).Value) = "Y")
                    ' The loop counts upward, so a release above the start row changes no cells.
                    For line = mSelectionStartRow To e.RowIndex
                        Me.grdMain.Rows(line).Cells(ColumnActiveLow).Value = IIf(oldTF = False, "Y", "")
                    Next line

                    Me.BeenEdited = True

                Case ColumnDescription

                    ShowEditControl(True, False)
            End Select
        End If
        ' Reset wherever the button is released, which ends the drag tracking in the move handler.
        mbSelecting = False


    End Sub

    ''' <summary>
    ''' Header clicks act on every line of the device: set all colours, invert Active Low, or open
    ''' the grid menu.
    ''' </summary>
    Private Sub grdMain_ColumnHeaderMouseClick(ByVal sender As Object,
                                               ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles grdMain.ColumnHeaderMouseClick
        Dim newColour As Color

        'Irrespective of what side of the mouse button must turn off the textbox
        Me.txtEdit.Visible = False
        ' The inline editor is hidden first for any header click.
        Select Case e.ColumnIndex
            Case ColumnColor
                If e.Button = System.Windows.Forms.MouseButtons.Left Then
                    If MsgBox("Do you want to set the colour for all lines on this device ?", MsgBoxStyle.DefaultButton2 + MsgBoxStyle.Question + MsgBoxStyle.YesNo, My.Application.Info.Title) = MsgBoxResult.Yes Then
                        ' An empty colour back from the picker means no colour was chosen, and
                        ' nothing changes.
                        newColour = GetColour(Color.Empty)

                        If newColour.Equals(Color.Empty) = False Then
                            Dim line As Integer

                            For line = 0 To Me.grdMain.Rows.Count - 1
                                Me.grdMain.Rows(line).Cells(ColumnColor).Style.BackColor = newColour
                                Me.grdMain.Rows(line).Cells(ColumnColor).Style.SelectionBackColor = newColour
                            Next
                            Me.BeenEdited = True
                        End If

                    End If
                End If

            Case ColumnActiveLow
                If MsgBox("Do you want to invert Active Low for all lines on this device ?", MsgBoxStyle.DefaultButton2 + MsgBoxStyle.Question + MsgBoxStyle.YesNo, My.Application.Info.Title) = MsgBoxResult.Yes Then
                    ' The question is asked for any mouse button, but only a left click then
                    ' inverts the flags.
                    If e.Button = System.Windows.Forms.MouseButtons.Left Then
                        ' Invert LOW 
                        Dim line As Integer

                        For line = 0 To Me.grdMain.Rows.Count - 1
                            If Me.grdMain.Rows(line).Cells(ColumnActiveLow).Value = "Y" Then
                                Me.grdMain.Rows(line).Cells(ColumnActiveLow).Value = ""
                            Else
                                Me.grdMain.Rows(line).Cells(ColumnActiveLow).Value = "Y"
                            End If
                            Me.BeenEdited = True
                        Next
                    End If
                End If

            Case ColumnDescription
                ' Change the Line Times length
                If e.Button = System.Windows.Forms.MouseButtons.Right Then
                    Dim headerRectangle As Rectangle
                    Dim headerLocation As Point

                    ' The click location is relative to the header cell, so the column's left
                    ' offset is added to get grid coordinates; the header row sits at the top of
                    ' the grid, so Y needs no offset.
                    headerRectangle = Me.grdMain.GetColumnDisplayRectangle(e.ColumnIndex, True)
                    headerLocation = New Point(e.Location.X + headerRectangle.Left, e.Location.Y)

                    Me.cmsGrid.Show(Me.grdMain.PointToScreen(headerLocation))
                End If
        End Select


    End Sub

    ''' <summary>
    ''' Backspace clears and Space toggles Active Low in the selected cells; F2 opens the editor on
    ''' a selected description.
    ''' </summary>
    Private Sub grdMain_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles grdMain.KeyUp
        Dim cell As DataGridViewCell

        If Me.grdMain.SelectedCells.Count > 0 Then
            For Each cell In Me.grdMain.SelectedCells
                Select Case cell.ColumnIndex
                    Case ColumnActiveLow

                        Select Case e.KeyCode
                            Case Keys.Back
                                ' Remove "Y" for al Active Low columns from selected cells
                                cell.Value = ""

                            Case Keys.Space
                                ' Toggle Active Low for al Active Low columns from selected cells
                                If cell.Value = "Y" Then
                                    cell.Value = ""
                                Else
                                    cell.Value = "Y"
                                End If
                        End Select

                    Case ColumnDescription

                        If e.KeyCode = Keys.F2 Then
                            ShowEditControl(True, False)
                        End If

                End Select
                ' Set for every selected cell whatever key was released, so any key release while
                ' cells are selected marks the form edited.
                Me.BeenEdited = True

            Next
        End If
    End Sub


    Private Sub grdMain_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdMain.Resize

    End Sub

    ''' <summary>
    ''' Keeps the inline editor as wide as the description cell, column 4, of the row where editing
    ''' began.
    ''' </summary>
    Private Sub grdMain_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdMain.SizeChanged
        Dim cellRect As Rectangle
        If Me.txtEdit.Visible Then
            Try

                ' If the rectangle lookup throws, the editor keeps its old width.
                cellRect = Me.grdMain.GetCellDisplayRectangle(4, mSelectionStartRow, True)

                Me.txtEdit.Width = cellRect.Width

            Catch ex As Exception


            End Try

        End If

    End Sub
    ' Make sure the line TYPE is consistent across like devices
    Private Sub grdMain_CellDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles grdMain.CellDoubleClick
        ' Toggle the line input/output type
        Dim newLineType As HardwareLineTypeEnum
        Dim line As Integer

        ' Only the Type column toggles; for it, virtual masterswitch and virtual network devices
        ' allow every line, X-Keys devices only when they are the matrix type, and all other
        ' devices nothing.
        If e.ColumnIndex = ColumnType Then

            Select Case mCurrentDevice.Type
                Case HardwareDeviceTypeEnum.Virtual_Masterswitch_3,
                            HardwareDeviceTypeEnum.Virtual_Network_5
                    ' All lines are changeable
                Case HardwareDeviceTypeEnum.XKeys_10
                    Dim xkDevice As XKeysDevice
                    xkDevice = TryCast(mCurrentDevice, XKeysDevice)
                    If xkDevice IsNot Nothing AndAlso xkDevice.XKeysDeviceType = XKeysDeviceTypeEnum.XkeysMatrix_3 Then
                        ' All lines are changeable
                    Else
                        Exit Sub
                    End If

                Case Else
                    Exit Sub
            End Select

        End If

        line = e.RowIndex + 1 ' All we get here is ColumnIndex and RowIndex - not the LineIndex

        ' Only certain lines are changeable on certain devices
        If (mCurrentDevice.Type = HardwareDeviceTypeEnum.XKeys_10) = False OrElse
            (line >= 5 AndAlso line <= 14) Then

            If e.ColumnIndex = ColumnType Then

                For Each cLine In mCurrentDevice.Lines
                    If cLine.LineIndex = line Then
                        ' Input and Output swap; an InputOutput line keeps its type.
                        If cLine.LineType = HardwareLineTypeEnum.Input_1 Then
                            Me.grdMain.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = "Output"
                            cLine.LineType = HardwareLineTypeEnum.Output_2
                            newLineType = HardwareLineTypeEnum.Output_2
                        ElseIf cLine.LineType = HardwareLineTypeEnum.Output_2 Then
                            Me.grdMain.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = "Input"
                            cLine.LineType = HardwareLineTypeEnum.Input_1
                            newLineType = HardwareLineTypeEnum.Input_1
                        End If

                        ' The block follows only a line that flipped; an InputOutput line leaves
                        ' newLineType at None and its block untouched.
                        If mCurrentDevice.Type = HardwareDeviceTypeEnum.Virtual_Network_5 AndAlso newLineType <> HardwareLineTypeEnum.None Then

                            Dim startLine As Integer
                            Dim endLine As Integer

                            ' Lines in the same block of eight are toggled together
                            If line <= 8 Then
                                startLine = 1
                                endLine = 8

                            ElseIf line <= 16 Then
                                startLine = 9
                                endLine = 16

                            ElseIf line <= 24 Then
                                startLine = 17
                                endLine = 24

                            End If


                            For Each hwLine As Line In mCurrentDevice.Lines
                                If hwLine.LineIndex >= startLine AndAlso hwLine.LineIndex <= endLine Then

                                    ' The grid row is the line index minus one, matching the
                                    ' row-to-line mapping above.
                                    Me.grdMain.Rows(hwLine.LineIndex - 1).Cells(e.ColumnIndex).Value =
                                        If(newLineType = HardwareLineTypeEnum.Input_1, "Input", "Output")

                                    hwLine.LineType = newLineType
                                End If
                            Next


                        End If

                        ' Only the first line with the matching index is changed.
                        Me.BeenEdited = True
                        Exit For
                    End If
                Next
            End If

        End If
    End Sub


End Class
