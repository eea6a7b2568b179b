Imports System.Runtime.InteropServices

Namespace My

    Partial Friend Class MyApplication

        Private Const SW_RESTORE As Integer = 9

        <DllImport("user32.dll", EntryPoint:="ShowWindow")>
        Private Shared Function ShowWindow(hWnd As IntPtr, nCmdShow As Integer) As Boolean
        End Function

        <DllImport("user32.dll", EntryPoint:="SetForegroundWindow")>
        Private Shared Function SetForegroundWindow(hWnd As IntPtr) As Boolean
        End Function

        <DllImport("user32.dll", EntryPoint:="IsIconic")>
        Private Shared Function IsIconic(hWnd As IntPtr) As Boolean
        End Function

        ''' <summary>
        ''' Handles any exception that nothing else caught: shows the localized failure text, the
        ''' exception message and a localized hint in one error box titled "Netzlaufwerk", then ends
        ''' the program.
        ''' </summary>
        Private Sub HandleApplicationError(sender As Object, e As ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException

            ' Meldung ausgeben
            MessageBox.Show(LanguageManager.T("APP_FAILURE") & Environment.NewLine & e.Exception.Message & Environment.NewLine & LanguageManager.T("APP_CHECK_SETTINGS"), "Netzlaufwerk", MessageBoxButtons.OK, MessageBoxIcon.Error)

            ' Setting this ends the application after the box is closed, instead of running on in
            ' an unknown state.
            e.ExitApplication = True

        End Sub

        ''' <summary>
        ''' Runs in the first instance when the program is started again, so only one instance stays
        ''' open.
        ''' </summary>
        Private Sub MyApplication_StartupNextInstance(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupNextInstanceEventArgs) Handles Me.StartupNextInstance

            ' Tells the user, with localized text, that the program is already running before the
            ' existing window is brought to the front.
            MessageBox.Show(LanguageManager.T("MSG_DPBG"), LanguageManager.T("MSG_HW"), MessageBoxButtons.OK, MessageBoxIcon.Warning)

            ' Fenster nach vorne bringen
            e.BringToForeground = True

        End Sub

    End Class

End Namespace
