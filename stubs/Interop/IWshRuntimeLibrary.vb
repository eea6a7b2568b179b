' Stand-in for the Windows Script Host object model (IWshRuntimeLibrary): there is no COM under
' Mono. Only WshShell.Popup, which the auto mode uses for its summary.
Imports System.Drawing
Imports System.Windows.Forms

Namespace IWshRuntimeLibrary

    Public Class WshShell
        ''' <summary>
        ''' Shows Text under Title with an OK button and closes after SecondsToWait seconds (0: waits).
        ''' The program passes Type 64 (OK only) and does not read the answer.
        ''' </summary>
        Public Sub Popup(Text As String, Optional SecondsToWait As Object = 0, Optional Title As Object = "Windows Script Host", Optional Type As Object = 0)
            Using window As New Form With {.Text = CStr(Title), .FormBorderStyle = FormBorderStyle.FixedDialog,
                                           .StartPosition = FormStartPosition.CenterScreen, .AutoSize = True,
                                           .AutoSizeMode = AutoSizeMode.GrowAndShrink, .MinimizeBox = False, .MaximizeBox = False}
                Dim layout As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .Padding = New Padding(12)}
                layout.Controls.Add(New Label With {.Text = Text, .AutoSize = True, .MaximumSize = New Size(600, 0)})
                Dim button As New Button With {.Text = "OK"}
                AddHandler button.Click, Sub() window.Close()
                layout.Controls.Add(button)
                window.Controls.Add(layout)
                Dim timer As New Timer With {.Interval = Math.Max(1, CInt(SecondsToWait)) * 1000}
                AddHandler timer.Tick, Sub()
                                           timer.Stop()
                                           window.Close()
                                       End Sub
                If CInt(SecondsToWait) > 0 Then timer.Start()
                window.ShowDialog()
                timer.Dispose()
            End Using
        End Sub
    End Class

End Namespace
