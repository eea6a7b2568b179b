' Checks whether the process holds the built-in Administrators role and, if not, starts the same
' executable again with the runas verb so Windows asks for elevation. CheckAdminAndRestartIfNeeded
' chains these steps, and the current instance exits only after Process.Start has returned.
Imports System.Diagnostics
Imports System.Reflection
Imports System.Security.Principal
Imports System.Windows.Forms

Module AdminTools

    Public Function IstAlsAdminGestartet() As Boolean
        Dim identity = WindowsIdentity.GetCurrent()
        Dim principal As New WindowsPrincipal(identity)
        ' Under UAC the role is missing from a non-elevated token, so this reports elevation
        ' rather than group membership.
        Return principal.IsInRole(WindowsBuiltInRole.Administrator)
    End Function

    Public Function UserIstInAdminGruppe() As Boolean
        Try
            Dim identity = WindowsIdentity.GetCurrent()
            Dim principal As New WindowsPrincipal(identity)
            Return principal.IsInRole(WindowsBuiltInRole.Administrator)
        Catch
            Return False
        End Try
    End Function

    Public Sub StarteNeuAlsAdmin()
        Dim startInfo As New ProcessStartInfo()
        startInfo.FileName = Application.ExecutablePath
        startInfo.Verb = "runas" ' Aufruf als Admin
        Try
            ' If the prompt is refused or the start fails, Process.Start throws, Exit is skipped
            ' and this instance keeps running.
            Process.Start(startInfo)
            Application.Exit()
        Catch ex As Exception
            MessageBox.Show(LanguageManager.T("MSG_ADMA"))
        End Try
    End Sub

    ' Beispielnutzung:
    Public Sub CheckAdminAndRestartIfNeeded()
        If Not AdminTools.IstAlsAdminGestartet() Then
            If AdminTools.UserIstInAdminGruppe() Then
                AdminTools.StarteNeuAlsAdmin()
            Else
                MessageBox.Show("Sie sind kein Administrator. Der Vorgang kann nicht fortgesetzt werden.")
            End If
        End If
    End Sub

End Module
