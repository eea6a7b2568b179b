Imports System.Drawing
Imports System.Windows.Forms
''' <summary>
''' One language list entry; DisplayName is what the list shows for it.
''' </summary>
Public Class LanguageItem
    Public Property Code As String
    Public Property DisplayName As String
    Public Property Flag As Image
    Public Property FileName As String

    ' Überschreibt ToString(), um den Anzeigenamen in der Dropdown-Liste anzuzeigen.
    Public Overrides Function ToString() As String
        Return Me.DisplayName
    End Function
End Class
