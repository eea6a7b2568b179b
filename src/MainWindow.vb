Public Class MainWindow

    Public Shared Sub Main()
        ' Runs the shared form, so MainWindow.frmMain refers to the open window.
        Call Application.Run(frmMain)
    End Sub

    ' Start the main form with the static information.
    Public Shared frmMain As New frmNetz

End Class
