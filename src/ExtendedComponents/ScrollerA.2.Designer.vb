Namespace ExtendedComponents

    Partial Class ScrollerA
        Inherits System.Windows.Forms.UserControl

        Private Sub InitializeComponent()
            Me.components = New System.ComponentModel.Container()
            Me.m_Timer = New System.Windows.Forms.Timer(Me.components)
            Me.SuspendLayout()
            ' 
            ' m_Timer
            ' 
            Me.m_Timer.Interval = 50
            ' 
            ' ScrollerA
            ' 
            Me.ResumeLayout(False)

        End Sub

    End Class

End Namespace
