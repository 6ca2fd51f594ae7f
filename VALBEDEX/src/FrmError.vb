''' <summary>
''' Error dialog whose handlers close the form, open a single support web page from either the link
''' label or the report button, and copy the message text to the clipboard. Every handler swallows
''' any exception it raises.
''' </summary>
Public Class FrmError


#Region "General Handlers"

    Private Sub OKButton_Click(sender As Object, e As EventArgs) Handles OKButton.Click
        Try
            Me.Close()
        Catch
            'oops
        End Try
    End Sub

    Private Sub GoToInstantHelpDeskRequest(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Try
            System.Diagnostics.Process.Start("http://www.bravobex.com/support/instant_helpdesk_request.htm")
        Catch
            'oops
        End Try
    End Sub

    Private Sub CopyToClip_Click(sender As Object, e As EventArgs) Handles CopyToClip.Click
        Try
            ' Copy only copies the current selection, so the whole text is selected first.
            ' Resetting SelectionLength afterwards removes the highlight but leaves the clipboard
            ' content unchanged.
            TxtMessage.Focus()
            TxtMessage.SelectAll()
            TxtMessage.Copy()
            TxtMessage.SelectionLength = 0
        Catch
            'oops
        End Try
    End Sub


    Private Sub ReportButton_Click(sender As Object, e As EventArgs) Handles ReportButton.Click
        Try
            System.Diagnostics.Process.Start("http://www.bravobex.com/support/instant_helpdesk_request.htm")
        Catch
            'oops
        End Try
    End Sub

    Private Sub FrmError_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Try
            ' Runs once, when the form is first displayed, so pressing Space copies the message
            ' right away.
            CopyToClip.Focus()
        Catch
            'oops
        End Try
    End Sub


#End Region

End Class
