Imports System.Diagnostics
Imports System.Windows.Forms

Public NotInheritable Class MessageLauncher

    Private Sub New()
    End Sub

    ' Opens the given URL in the default browser.
    Public Shared Function LaunchWaMe(url As String) As LaunchResult
        Try
            If String.IsNullOrEmpty(url) Then Return LaunchResult.Failed

            ' UseShellExecute = True lets the shell open the URL with the handler registered for
            ' its scheme rather than run it as a program.
            Dim psi As New ProcessStartInfo(url) With {.UseShellExecute = True}
            Process.Start(psi)

            Return LaunchResult.Launched
        Catch
            Return LaunchResult.Failed
        End Try
    End Function

    ' Copies text to the clipboard.
    Public Shared Function CopyToClipboard(text As String) As LaunchResult
        Try
            If String.IsNullOrEmpty(text) Then Return LaunchResult.Failed

            ' Clipboard.SetText can throw, for example off an STA thread or when the clipboard is
            ' busy; the Catch turns that into Failed.
            Clipboard.SetText(text)
            Return LaunchResult.Copied
        Catch
            Return LaunchResult.Failed
        End Try
    End Function

End Class
