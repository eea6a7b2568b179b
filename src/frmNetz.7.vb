' Defines a NETRESOURCE structure and the log button handler, which opens the current and old log
' files in Notepad or reports that no log exists yet.
Imports System.Diagnostics
Imports System.IO
Imports System
Imports Microsoft.Win32
Imports System.Security
Imports System.Security.Cryptography
Imports System.Runtime.CompilerServices

Partial Public Class frmNetz
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Field order and types follow the Win32 NETRESOURCE layout, so they must stay in this order
    ''' if the structure is marshalled to native calls.
    ''' </summary>
    Public Structure NETRESOURCE
        Dim dwScope As Integer
        Dim dwType As Integer
        Dim dwDisplayType As Integer
        Dim dwUsage As Integer
        Dim lpLocalName As String
        Dim lpRemoteName As String
        Dim lpComment As String
        Dim lpProvider As String
    End Structure

    Private Async Sub btnLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLog.Click
        Dim logPath As String = GetLogPfad()
        ' The old log sits beside the current one, so C:\Logs\a.log gives
        ' C:\Logs\netzlaufwerk_alt.log.
        Dim altPath As String = Path.Combine(Path.GetDirectoryName(logPath), "netzlaufwerk_alt.log")

        If Not IO.File.Exists(logPath) AndAlso Not IO.File.Exists(altPath) Then
            MessageBox.Show(
            "Es wurde noch keine Logdatei erstellt.",
            "Logdatei",
            MessageBoxButtons.OK,
            MessageBoxIcon.Information)
            Exit Sub
        End If

        Await Task.Run(Sub()
                           If IO.File.Exists(logPath) Then Process.Start("notepad.exe", logPath)
                           If IO.File.Exists(altPath) Then Process.Start("notepad.exe", altPath)
                       End Sub)

    End Sub

End Class
