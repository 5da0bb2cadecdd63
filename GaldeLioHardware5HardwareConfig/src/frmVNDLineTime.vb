' Edits one VNDLineCommand's time type and its list of weekly day and start/end periods. On load,
' the day combo is filled with the current culture's day names, the radio button matching TimeType
' is checked, and ListTimes fills the list view. Radio changes, Add and Remove all write straight
' into LineCommand, so its values change while the form is open, before OK is pressed. OK only
' checks that Specific has at least one period. LineCommand must be set before the form loads.
Imports GaldeLio.HardwareServiceCore5

Public Class frmVNDLineTime

#Region "Friend members"
    ''' <summary>
    ''' The command being edited. Load reads it without a null check.
    ''' </summary>
    Public Property LineCommand As VNDLineCommand
    ''' <summary>
    ''' Captured on load so that day names in the combo and in the list view come from the same
    ''' culture.
    ''' </summary>
    Private _dateTimeFormat As System.Globalization.DateTimeFormatInfo

#End Region

#Region "Form Events"

    Private Sub frmVNDLineTime_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        _dateTimeFormat = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat

        ' Load the day names.
        Dim dayNames As List(Of String) = New List(Of String)
        dayNames.Add(_dateTimeFormat.GetDayName(DayOfWeek.Sunday))
        dayNames.Add(_dateTimeFormat.GetDayName(DayOfWeek.Monday))
        dayNames.Add(_dateTimeFormat.GetDayName(DayOfWeek.Tuesday))
        dayNames.Add(_dateTimeFormat.GetDayName(DayOfWeek.Wednesday))
        dayNames.Add(_dateTimeFormat.GetDayName(DayOfWeek.Thursday))
        dayNames.Add(_dateTimeFormat.GetDayName(DayOfWeek.Friday))
        dayNames.Add(_dateTimeFormat.GetDayName(DayOfWeek.Saturday))
        cboDay.DataSource = dayNames

        ' Checking a radio button raises its CheckedChanged handler. The explicit call below still
        ' sets the enabled state of the controls when no radio button changes.
        Select Case LineCommand.TimeType
            Case VNDLineCommand.LineTimeEnum.Never
                optNever.Checked = True
            Case VNDLineCommand.LineTimeEnum.Always
                optAlways.Checked = True
            Case VNDLineCommand.LineTimeEnum.Specific
                optSpecific.Checked = True
        End Select
        TimeTypeChanged()

        ' Add the list of times to the list view.
        ListTimes()
    End Sub

    ''' <summary>
    ''' Rebuilds the list from LineCommand.Times, ordered by day and then by start time. Each item's
    ''' Tag holds its VNDLineTime so that selection and Remove can reach the object.
    ''' </summary>
    Private Sub ListTimes()
        lvwTimes.Items.Clear()

        For Each lineTime As VNDLineTime In LineCommand.Times.OrderBy(Function(lt) lt.DayOfWeek).ThenBy((Function(lt2) lt2.StartTime))
            Dim newListItem As New ListViewItem
            newListItem.Text = _dateTimeFormat.GetDayName(lineTime.DayOfWeek)
            newListItem.SubItems.Add(lineTime.StartTime.ToString)
            newListItem.SubItems.Add(lineTime.EndTime.ToString)
            newListItem.Tag = lineTime

            lvwTimes.Items.Add(newListItem)
        Next

    End Sub

    Private Sub optNever_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optNever.CheckedChanged
        TimeTypeChanged()

    End Sub

    Private Sub optSpecific_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optSpecific.CheckedChanged
        TimeTypeChanged()
    End Sub

    Private Sub optAlways_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optAlways.CheckedChanged
        TimeTypeChanged()

    End Sub

    ''' <summary>
    ''' Writes the chosen type back to LineCommand, with Never when neither of the other two is
    ''' checked. It enables the period controls only for Specific.
    ''' </summary>
    Private Sub TimeTypeChanged()
        ' Skipped when LineCommand is not yet set.
        If LineCommand IsNot Nothing Then
            If optAlways.Checked Then
                LineCommand.TimeType = VNDLineCommand.LineTimeEnum.Always
            ElseIf optSpecific.Checked Then
                LineCommand.TimeType = VNDLineCommand.LineTimeEnum.Specific
            Else
                LineCommand.TimeType = VNDLineCommand.LineTimeEnum.Never
            End If
        End If

        Dim enable As Boolean = optSpecific.Checked

        cboDay.Enabled = enable
        mskStartTime.Enabled = enable
        lblTo.Enabled = enable
        mskEndTime.Enabled = enable
        lvwTimes.Enabled = enable
        cmdAdd.Enabled = enable
        cmdRemove.Enabled = enable

    End Sub

    Private Sub lvwTimes_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvwTimes.SelectedIndexChanged
        If lvwTimes.SelectedItems.Count = 0 Then Exit Sub

        Dim selectedTime As VNDLineTime = TryCast(lvwTimes.SelectedItems(0).Tag, VNDLineTime)

        If selectedTime IsNot Nothing Then
            ' The day index is valid here only because of the Sunday-first order set on load.
            cboDay.SelectedIndex = selectedTime.DayOfWeek
            mskStartTime.Text = selectedTime.StartTime.ToString
            mskEndTime.Text = selectedTime.EndTime.ToString
        End If

    End Sub

    Private Sub cmdRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRemove.Click
        If lvwTimes.SelectedItems.Count = 0 Then Exit Sub

        ' Removes the object from the command and then the matching row. The remaining rows keep
        ' their sorted order, so the list is not rebuilt.
        LineCommand.Times.Remove(DirectCast(lvwTimes.SelectedItems(0).Tag, VNDLineTime))
        lvwTimes.Items.RemoveAt(lvwTimes.SelectedItems(0).Index)

    End Sub

    Private Sub cmdAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAdd.Click
        ' The Like pattern only checks for a digit-digit:digit-digit:digit-digit shape. TryParse
        ' and the one-day limit below still reject values that are out of range.
        If mskStartTime.Text Like "[0-9][0-9]:[0-9][0-9]:[0-9][0-9]" = False Then
            MessageBox.Show("Invalid start time format.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        Dim startTime, endTime As TimeSpan

        If TimeSpan.TryParse(mskStartTime.Text, startTime) = False OrElse startTime >= TimeSpan.FromDays(1) Then
            MessageBox.Show("Start time must be 23:59:59 or earlier.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        ' Examples of the default end time: 09:00:00 gives 10:00:00 minus one second, which is
        ' 09:59:59. 09:30:00 gives 10:30:00. 23:30:00 gives 24:30:00, which the next check
        ' rejects.
        If TimeSpan.TryParse(mskEndTime.Text, endTime) = False Then
            ' If end time is not given, guess an appropriate one:  End of hour if start point is on the hour,
            ' else use start plus one hour.
            endTime = startTime + TimeSpan.FromHours(1)

            If startTime.Minutes = 0 AndAlso startTime.Seconds = 0 Then
                endTime = endTime - TimeSpan.FromSeconds(1)
            End If

        End If

        If endTime >= TimeSpan.FromDays(1) Then
            MessageBox.Show("End time must be 23:59:59 or earlier.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        If startTime = endTime Then
            MessageBox.Show("Start time and End time cannot be the same.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        ' Make sure we don't add a duplicate Day/Start time.
        Dim existingTime = (From lt As VNDLineTime In LineCommand.Times Where lt.DayOfWeek = cboDay.SelectedIndex AndAlso lt.StartTime = startTime AndAlso lt.EndTime = endTime).FirstOrDefault
        If existingTime IsNot Nothing Then
            MessageBox.Show(String.Format("{0} at {1} to {2} is already set.", cboDay.Text, startTime, endTime), My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        ' The combo index is used directly as the day value.
        Dim newLineTime As New GaldeLio.HardwareServiceCore5.VNDLineTime With {.DayOfWeek = cboDay.SelectedIndex, .StartTime = startTime, .EndTime = endTime}
        LineCommand.Times.Add(newLineTime)
        ListTimes()

    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        ' If they pick "specific times," make sure there's at least one time defined.
        If optSpecific.Checked AndAlso lvwTimes.Items.Count = 0 Then
            MessageBox.Show("To use specific times for this line, at least one time period must be added.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        ' Setting DialogResult closes a modal dialog. The edits are already in LineCommand at this
        ' point.
        Me.DialogResult = Windows.Forms.DialogResult.OK

    End Sub

#End Region

End Class
