' The entry dialog as the program opens it: Apply closes it with OK and hands on the values; the
' password prompt's OK does the same.
Imports System.Windows.Forms

''' <summary>
''' The Forms collection is shared with LanguageTests; xUnit runs the tests of one collection one
''' after another, so the language one test loads and the dialogs it shows never overlap with
''' another's.
''' </summary>
<Collection("Forms")>
Public Class DialogTests

    ''' <summary>Shows the dialog modally and runs the user's input once it is on screen.</summary>
    Private Shared Function ShowAndAnswer(dialog As Form, input As Action) As DialogResult
        WindowsHost.Patches.Install()
        ' A Windows Forms timer ticks on the UI thread inside the message loop that ShowDialog
        ' runs, so the input acts on the dialog while it is modal; the 200 ms give it time to
        ' appear first.
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   ' Stopped before the input runs, so the input happens only once
                                   ' even if the click inside it pumps messages or outlasts the
                                   ' interval.
                                   timer.Stop()
                                   input()
                               End Sub
        timer.Start()
        Try
            Return dialog.ShowDialog()
        Finally
            ' Disposed in Finally so no timer outlives the dialog, even when ShowDialog throws.
            timer.Dispose()
        End Try
    End Function

    <Fact>
    Public Sub EntryDialogApplyReturnsOkWithTheEnteredValues()
        LanguageManager.LoadLanguage("deutsch.lng")
        ' With C: reserved, the dialog is expected to pick D: as the letter, which is asserted
        ' after it closes.
        Using dialog As New frmSettings With {.ProfileMode = True, .ReservedDriveLetters = {"C:"}}
            ' The path starts as a bare "\\" and is completed only inside the input, just before
            ' Apply is clicked.
            dialog.TBPfad = "\\"
            Dim result = ShowAndAnswer(dialog, Sub()
                                                   dialog.TBPfad = "\\srv\daten"
                                                   dialog.BtnUebernehmen.PerformClick()
                                               End Sub)
            Assert.Equal(DialogResult.OK, result)
            Assert.Equal("D:", dialog.TBLW)
            Assert.Equal("\\srv\daten", dialog.TBPfad)
        End Using
    End Sub

    <Fact>
    Public Sub EntryDialogCancelGivesCancel()
        Using dialog As New frmSettings With {.ProfileMode = True}
            Dim result = ShowAndAnswer(dialog, Sub()
                                                   dialog.BtnBeenden.PerformClick()
                                               End Sub)
            Assert.Equal(DialogResult.Cancel, result)
        End Using
    End Sub

    <Fact>
    Public Sub PasswordPromptOkReturnsOkWithThePassword()
        Using dialog As New frmPasswort()
            Dim result = ShowAndAnswer(dialog, Sub()
                                                   dialog.TBGPasswort = "Geheim#1"
                                                   dialog.btn_Ok.PerformClick()
                                               End Sub)
            Assert.Equal(DialogResult.OK, result)
            Assert.Equal("Geheim#1", dialog.TBGPasswort)
        End Using
    End Sub

End Class
