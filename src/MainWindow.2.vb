Public Class MainWindow
    '
    Public Shared frmMain As New frmNetz          'Muss als erstes Form verwendet werden
    Public Shared Sub Main()                    'Dies muss die Form sein die als erstes kommt
        Application.Run(frmMain)
    End Sub
    '
End Class
