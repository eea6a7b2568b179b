Public Class LanguageItem
    Public Property Code As String
    Public Property DisplayName As String      ' z. B. "Deutsch"
    Public Property Flag As Image               ' z. B. Bild aus Resources
    Public Property FileName As String          ' z. B. "language.xml"

    ''' <summary>
    ''' List controls such as ComboBox show this text for each item.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return DisplayName
    End Function

End Class
