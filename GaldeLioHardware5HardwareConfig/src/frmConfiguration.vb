' Hosts the hardware configuration editor, which talks to the hardware server over a duplex WCF
' channel and receives the server's calls through IHardwareCallback. The callback behaviour is
' reentrant and does not use the synchronization context, so callbacks do not arrive marshalled
' onto the UI thread. When the form closes, it asks whether to save any edits. Depending on the
' answer it saves, discards or cancels the close, and it shuts the server connection only when
' closing goes ahead. A button opens the patch bay editor as a modal dialog.
Imports System.ComponentModel
Imports System.ServiceModel
Imports System.Xml.Serialization
Imports GaldeLio.Common5
Imports GaldeLio.HardwareServiceCore5
Imports Newtonsoft.Json.Linq


<CallbackBehavior(ConcurrencyMode:=ConcurrencyMode.Reentrant, AutomaticSessionShutdown:=True,
    UseSynchronizationContext:=False, MaxItemsInObjectGraph:=Int32.MaxValue), Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmConfiguration : Inherits Form : Implements IHardwareCallback, IMessageFilter

    ''' <summary>
    ''' Fixed column positions used to address cells in the line table, from the line number through
    ''' the VND on and off values.
    ''' </summary>
    Private Const ColumnLine As Integer = 0
    Private Const ColumnType As Integer = 1
    Private Const ColumnColor As Integer = 2
    Private Const ColumnActiveLow As Integer = 3
    Private Const ColumnDescription As Integer = 4
    Private Const ColumnVNDTime As Integer = 5
    Private Const ColumnVNDTimeInfo As Integer = 6
    Private Const ColumnVNDOn As Integer = 7
    Private Const ColumnVNDOff As Integer = 8
    ' imgIcons ordered indexes to the icons
    Private Const Icon_HardwareCard As Integer = 0
    Private Const Icon_Joystick As Integer = 1
    Private Const Icon_Folder As Integer = 2
    Private Const Icon_Exclamation As Integer = 3
    Private Const Icon_Network As Integer = 4
    Private Const Icon_RS232 As Integer = 5
    Private Const Icon_BMCMUSBPIO As Integer = 6
    Private Const Icon_KMTronic As Integer = 7
    Private Const Icon_BrSwitcher As Integer = 8
    Private Const Icon_AeqGpo As Integer = 9
    Private Const Icon_AeqGpi As Integer = 9
    Private Const Icon_XKeys As Integer = 10
    ''' <summary>
    ''' Proxy produced by mFactory; because the channel is duplex, the server can call back into
    ''' this form.
    ''' </summary>
    Private mServer As IHardwareServer
    Private mFactory As DuplexChannelFactory(Of IHardwareServer)
    Private mClientHandle As Integer
    Private mLocalDevice As DeviceBase
    Private mCurrentDevice As DeviceBase
    Private mEdited As Boolean
    Private mbSelecting As Boolean
    Private mSelectionStartCol As Integer
    Private mSelectionStartRow As Integer
    Private mbLoading As Boolean
    Private mGridScroll As Boolean
    Private mCurrentConfig As HardwareConfiguration
    Private _ChangingDevice As Boolean
    Private mMouseOverGrid As Boolean
    Private WithEvents mClient As Connection

    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Closing proceeds without a prompt when nothing was edited, and in that case the dialog
    ''' result is Cancel.
    ''' </summary>
    Private Sub frmHardwareServiceConfig_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        BRDebug.EnterMethod()
        Dim closeConnection As Boolean = False

        If BeenEdited Then
            ' OkCancel (1) Or AbortRetryIgnore (2) gives 3, which is the Yes/No/Cancel button set,
            ' so the cases below test Yes and No.
            Select Case MsgBox("The configuration has been modified.  Do you want to save the changes ?",
                MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Question, My.Application.Info.Title)
                Case MsgBoxResult.Yes
                    ' A failed save cancels the close, so the edits stay on screen and the
                    ' connection stays open.
                    If Save() Then
                        DialogResult = DialogResult.OK
                        closeConnection = True
                    Else
                        e.Cancel = True
                    End If
                Case MsgBoxResult.No
                    DialogResult = DialogResult.Cancel
                    closeConnection = True
                Case MsgBoxResult.Cancel
                    e.Cancel = True
                Case Else

            End Select
        Else
            DialogResult = DialogResult.Cancel
            closeConnection = True
        End If

        ' Only a close that actually goes ahead releases the server channel; a cancelled close
        ' keeps it for further editing.
        If closeConnection Then
            CloseServerConnection()
        End If
        BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Opens the patch bay editor, which reads and saves the links through the service itself.
    ''' </summary>
    Private Sub cmdPatchBay_Click(sender As Object, e As EventArgs) Handles cmdPatchBay.Click
        ' Shown modally with this form as owner, and disposed by Using once ShowDialog returns.
        Using patchBay As New frmPatchBay
            patchBay.ShowDialog(Me)
        End Using
    End Sub

End Class
