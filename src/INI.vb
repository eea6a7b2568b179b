''' <summary>
''' Reads a value from a settings file by forwarding to SettingsStore.ReadValue; the Size argument
''' is not passed on.
''' </summary>
Public Class INI

    Public Shared Function Lesen(Sektion As String, Key As String, StandartVal As String, Result As System.Text.StringBuilder, Size As Integer, Dateiname As String) As Integer
        Return SettingsStore.ReadValue(Sektion, Key, StandartVal, Result, Dateiname)    'Settings persistency: SettingsStore
    End Function

End Class
