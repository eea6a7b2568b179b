' Starts the main form only if this process created the named mutex; a second start shows a
' localized message and exits instead.
Imports System.Threading
Imports System.Text, System.Security.Cryptography, System.IO

Module modMain
    Public Sub Main()
        Dim MutexName as String = "Netzlaufwerk.exe"
        Dim createdNew As Boolean
        Dim Mutex As System.Threading.Mutex = New System.Threading.Mutex(True, MutexName, createdNew)
        If Not createdNew Then
            MessageBox.Show(LanguageManager.T("MSG_DPBG"), LanguageManager.T("MSG_HW"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Else
            Call Application.Run(New frmNetz)
            ' Runs only after the form's message loop has ended.
            Mutex.ReleaseMutex()
        End If
    End Sub

End Module
