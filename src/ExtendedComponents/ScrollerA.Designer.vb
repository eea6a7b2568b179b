Namespace ExtendedComponents
Partial Public Class ScrollerA
    Inherits System.Windows.Forms.UserControl

    Private components As System.ComponentModel.IContainer

    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        m_Timer = New Timer(components)
        Me.SuspendLayout()
        m_Timer.Interval = 50
        Me.ResumeLayout(False)
    End Sub

    Private WithEvents m_Timer As Timer
End Class
End Namespace
