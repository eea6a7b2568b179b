' Allows only one running instance. If the named mutex already existed, a localized warning is
' shown and Main exits; otherwise frmNetz runs and the mutex is released after it closes.
Imports System.Threading

Module modMain

    Public Sub Main()
        'Variables
        Dim pname As String = "Netzlaufwerk.exe"
        Dim results As Boolean

        Dim Mutex As New System.Threading.Mutex(True, pname, results)


        If results <> True Then
            Call MessageBox.Show(LanguageManager.T("MSG_DPBG"), LanguageManager.T("MSG_HW"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

            Exit Sub
        Else

            Application.Run(New frmNetz)

            Mutex.ReleaseMutex()

        End If

    End Sub

End Module
