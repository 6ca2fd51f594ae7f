Imports System.Reflection
Imports System.Threading
Imports Xunit

''' <summary>The error dialog of the desktop start (needs DISPLAY; .ci/run starts Xvfb).</summary>
Public Class FrmErrorTests

    ''' <summary>The desktop start's handler for an unhandled error (Startup.ShowError) shows the error's text in
    ''' FrmError, and Copy To Clipboard puts that text on the clipboard.</summary>
    <Fact>
    Public Sub UnhandledErrorIsShownAndCopied()
        Dim err As New InvalidOperationException("s2-" & Guid.NewGuid().ToString("N"))
        Dim showError As MethodInfo = GetType(FrmError).Assembly.GetType("VALBEDEX.Startup").GetMethod("ShowError", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim shown As String = Nothing, copied As String = Nothing
        Dim ui As New Thread(
            Sub()
                ' the dialog is modal: a timer on this thread finds it while it is up
                Dim look As New System.Windows.Forms.Timer With {.Interval = 200}
                AddHandler look.Tick,
                    Sub()
                        Dim frm As FrmError = Application.OpenForms.OfType(Of FrmError)().FirstOrDefault()
                        If frm Is Nothing Then Return
                        look.Stop()
                        Clipboard.Clear()
                        shown = frm.Controls.Find("TxtMessage", True).Single().Text
                        DirectCast(frm.Controls.Find("CopyToClip", True).Single(), Button).PerformClick()
                        copied = Clipboard.GetText()
                        frm.Close()
                    End Sub
                look.Start()
                showError.Invoke(Nothing, {err})
            End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Assert.True(ui.Join(60000))
        Assert.Equal(err.ToString(), shown)
        Assert.Equal(err.ToString(), copied)
    End Sub

End Class
