' Stand-in for the Windows Script Host object model (IWshRuntimeLibrary): there is no COM under
' Mono. Only WshShell.Popup, which the auto mode uses for its summary.
Imports System.Drawing
Imports System.Windows.Forms

Namespace IWshRuntimeLibrary

    Public Class WshShell
        ''' <summary>
        ''' Shows Text under Title and closes after SecondsToWait seconds (0: waits). Returns -1 when
        ''' it timed out, else the button pressed (1 OK, 2 Cancel, 3 Abort, 4 Retry, 5 Ignore, 6 Yes,
        ''' 7 No), as Windows does. The low bits of Type choose the buttons.
        ''' </summary>
        Public Function Popup(Text As String, Optional SecondsToWait As Object = 0, Optional Title As Object = "Windows Script Host", Optional Type As Object = 0) As Integer
            Dim buttons As Integer() = {1}
            Select Case CInt(Type) And 7
                Case 1 : buttons = {1, 2}
                Case 2 : buttons = {3, 4, 5}
                Case 3 : buttons = {6, 7, 2}
                Case 4 : buttons = {6, 7}
                Case 5 : buttons = {4, 2}
            End Select
            Dim captions As String() = {"", "OK", "Cancel", "Abort", "Retry", "Ignore", "Yes", "No"}
            Dim answer As Integer = -1
            Using window As New Form With {.Text = CStr(Title), .FormBorderStyle = FormBorderStyle.FixedDialog,
                                           .StartPosition = FormStartPosition.CenterScreen, .AutoSize = True,
                                           .AutoSizeMode = AutoSizeMode.GrowAndShrink, .MinimizeBox = False, .MaximizeBox = False}
                Dim layout As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .Padding = New Padding(12)}
                layout.Controls.Add(New Label With {.Text = Text, .AutoSize = True, .MaximumSize = New Size(600, 0)})
                Dim row As New FlowLayoutPanel With {.AutoSize = True}
                For Each code In buttons
                    Dim value = code
                    Dim button As New Button With {.Text = captions(code)}
                    AddHandler button.Click, Sub()
                                                 answer = value
                                                 window.Close()
                                             End Sub
                    row.Controls.Add(button)
                Next
                layout.Controls.Add(row)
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
            Return answer
        End Function
    End Class

End Namespace
