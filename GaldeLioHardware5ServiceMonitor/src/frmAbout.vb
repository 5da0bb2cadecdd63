''' <summary>
''' About dialog that fills its labels on Load from application info and the PSQUID and LicenseName
''' properties, which must be set before the form loads to show up. Both link labels build a web or
''' mailto address from their own text and pass it to OpenLink, which starts it with the open verb.
''' On Shown, the warning label's height is fitted to its wrapped text.
''' </summary>
Public Class frmAbout
    Private _PSQUID As String = ""
    Private _LicenseName As String = ""
    Public Property PSQUID As String
        Get
            Return _PSQUID
        End Get
        Set(value As String)
            _PSQUID = value
        End Set
    End Property

    Public Property LicenseName As String
        Get
            Return _LicenseName
        End Get
        Set(value As String)
            _LicenseName = value
        End Set
    End Property


    Private Sub frmAbout_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        lblApp.Text = "Northwind Audio Hardware Service v5"
        lblVersion.Text = My.Application.VersionText & " " & My.Application.BuildDateText
        lblCopyright.Text = My.Application.Info.Copyright

        ' The label stays hidden unless the property holds non-blank text, so a null, empty or
        ' whitespace value leaves it unchanged.
        If Not String.IsNullOrWhiteSpace(PSQUID) Then
            lblPSquid.Text = "The License Holder's P-SQUID is: " & PSQUID & " and the software is registered in the name:"
            lblPSquid.Visible = True
        End If

        If Not String.IsNullOrWhiteSpace(LicenseName) Then
            lblLicenseName.Text = LicenseName
            lblLicenseName.Visible = True
        End If

    End Sub

    Private Sub lnkSupportWebsite_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkSupportWebsite.LinkClicked
        OpenLink("http://" & lnkSupportWebsite.Text)

    End Sub
    Private Sub OpenLink(ByRef link As String)
        Using prc As New Process

            With prc.StartInfo
                .Verb = "open"
                .FileName = link
            End With
            prc.Start()
        End Using
    End Sub
    Private Sub lnkSupportEmail_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkSupportEmail.LinkClicked
        OpenLink("mailto:" & lnkSupportEmail.Text)
    End Sub

    Private Sub lblPSquid_Click(sender As Object, e As EventArgs) Handles lblPSquid.Click

    End Sub

    Private Sub frmAbout_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' Ensure we allow for enough lines
        lblWarning.MaximumSize = New Size(Me.ClientRectangle.Width - lblWarning.Left * 2, 200)
        lblWarning.Height = lblWarning.PreferredHeight
        ' Clearing the cap afterwards keeps the height just set.
        lblWarning.MaximumSize = New Size(0, 0)
    End Sub
End Class
