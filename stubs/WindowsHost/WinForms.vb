' Stand-in for the Windows behaviour of a modal dialog's DialogResult: Windows closes the dialog
' after the event handler that set it has returned, so the handler's later statements run before
' FormClosing; Mono's Form raises the closing events inside the setter. The patch defers them.
Imports System.Windows.Forms

Public NotInheritable Class WinForms

    Private Shared ReadOnly ResultField As FieldInfo = GetType(Form).GetField("dialog_result", BindingFlags.NonPublic Or BindingFlags.Instance)
    Private Shared ReadOnly ModalField As FieldInfo = GetType(Form).GetField("is_modal", BindingFlags.NonPublic Or BindingFlags.Instance)
    Private Shared ReadOnly RaiseCloseEvents As MethodInfo = GetType(Form).GetMethod("RaiseCloseEvents", BindingFlags.NonPublic Or BindingFlags.Instance)

    Public Shared Function DialogResultPrefix(__instance As Form, value As DialogResult) As Boolean
        If value < DialogResult.None OrElse value > DialogResult.No Then Return True
        ResultField.SetValue(__instance, value)
        If value <> DialogResult.None AndAlso CBool(ModalField.GetValue(__instance)) AndAlso __instance.IsHandleCreated Then
            Dim form = __instance
            form.BeginInvoke(New Action(Sub()
                                            If Not form.IsDisposed AndAlso form.Visible AndAlso form.DialogResult <> DialogResult.None Then
                                                RaiseCloseEvents.Invoke(form, New Object() {False, False})
                                            End If
                                        End Sub))
        End If
        Return False
    End Function

End Class
