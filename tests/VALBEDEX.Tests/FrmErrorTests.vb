Imports System.Threading
Imports Xunit

''' <summary>S2: the error dialog of the desktop start (needs DISPLAY; .ci/run starts Xvfb).</summary>
Public Class FrmErrorTests

    ''' <summary>FrmError shows the text it is given, and Copy To Clipboard puts that text on the clipboard.</summary>
    <Fact>
    Public Sub ShowsTextAndCopiesIt()
        Dim text As String = "System.InvalidOperationException: s2-" & Guid.NewGuid().ToString("N")
        Dim shown As String = Nothing, copied As String = Nothing
        Dim ui As New Thread(
            Sub()
                Using frm As New FrmError()
                    frm.Controls.Find("TxtMessage", True).Single().Text = text
                    AddHandler frm.Shown,
                        Sub()
                            Clipboard.Clear()
                            shown = frm.Controls.Find("TxtMessage", True).Single().Text
                            DirectCast(frm.Controls.Find("CopyToClip", True).Single(), Button).PerformClick()
                            copied = Clipboard.GetText()
                            frm.Close()
                        End Sub
                    frm.ShowDialog()
                End Using
            End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Assert.True(ui.Join(60000))
        Assert.Equal(text, shown)
        Assert.Equal(text, copied)
    End Sub

End Class
