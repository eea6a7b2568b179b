' Exposes kernel32's GetPrivateProfileString as Lesen. It copies the value of Key in Sektion of
' file Dateiname into Result, at most Size characters, or uses StandartVal when the key is absent.
Imports System.Text
Imports System.Runtime.InteropServices

Public Class INI

    <DllImport("kernel32", EntryPoint:="GetPrivateProfileString")>
    Public Shared Function Lesen(ByVal Sektion As String, _
                                 ByVal Key As String, _
                                 ByVal StandartVal As String, _
                                 ByVal Result As StringBuilder, _
                                 ByVal Size As Int32, _
                                 ByVal Dateiname As String) As Int32
    End Function

End Class
