' Edits one command line in a dialog. In single-line mode, a button opens a second copy of the
' form in multiline mode, which shows the text URL-decoded. On OK, the edited text is URL-encoded
' back into the single line, so line breaks survive.
Imports System.Net
Public Class frmVNDLineCommand
    Public Property AllowInsertEncoded As Boolean
        Get
            Return txtEdit.Multiline
        End Get
        Set(value As Boolean)
            ' Multiline mode serves as the nested editor; single-line mode shows the insert button
            ' instead.
            txtEdit.Multiline = value
            txtEdit.AcceptsReturn = value
            cmdInsertEncoded.Visible = Not value
            If value Then
                txtEdit.ScrollBars = ScrollBars.Vertical
                txtEdit.Height = Me.ClientSize.Height - txtEdit.Top - cmdOK.Top - 2
                MinimumSize = New Size(455, 150)
                MaximumSize = New Size(600, 650)
                Me.Height = 220
            Else
                txtEdit.ScrollBars = ScrollBars.None
                MinimumSize = New Size(455, 120)
                MaximumSize = New Size(600, 120)
                Me.Height = 120
            End If
        End Set
    End Property
    Public Property EncodedText As String
        Get
            Return WebUtility.UrlEncode(txtEdit.Text)
        End Get
        Set(value As String)
            txtEdit.Text = WebUtility.UrlDecode(value)
        End Set
    End Property
    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        DialogResult = DialogResult.OK
    End Sub

    Private Sub cmdInsertEncoded_Click(sender As Object, e As EventArgs) Handles cmdInsertEncoded.Click
        Using f As New frmVNDLineCommand()
            f.Text = "Insert Encoded Text"
            f.AllowInsertEncoded = True
            ' Decoding here also turns any "+" already in the line into a space.
            f.txtEdit.Text = WebUtility.UrlDecode(txtEdit.Text)
            f.txtEdit.SelectionStart = f.txtEdit.TextLength
            If f.ShowDialog(Me) = DialogResult.OK Then
                Dim s As String = f.EncodedText
                ' UrlEncode writes spaces as "+" but a literal "+" as "%2B", so only encoded
                ' spaces revert: "a b" plus CRLF becomes "a b%0D%0A".
                s = s.Replace("+", " ")
                txtEdit.Text = s
            End If
        End Using
    End Sub

    Private Sub txtEdit_GotFocus(sender As Object, e As EventArgs) Handles txtEdit.GotFocus
        ' BeginInvoke delays the selection until focus handling finishes, so the whole line stays
        ' selected.
        If Not AllowInsertEncoded Then Me.BeginInvoke(Sub()
                                                          txtEdit.SelectAll()
                                                      End Sub)
    End Sub
End Class
