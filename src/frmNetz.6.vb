' Maps a sorted list of network-drive entries one at a time. Each entry first passes a grid row
' lookup, an optional VPN wait, an optional program-password prompt and an SMB reachability probe,
' and only then do MapDrive and RenameMapDrive run. Each outcome is written to the entry's grid
' row and added to either a success list or an error list, and the two lists are joined into one
' summary at the end. The flag aut switches between auto behaviour (timed popup, no prompts,
' application exit) and interactive message boxes. The VPN wait runs at most once per click, and
' all later VPN entries reuse its result.
Imports System.Net.Sockets
Imports System.Text
Imports IWshRuntimeLibrary
Imports System.Security.AccessControl
Partial Public Class frmNetz
    Inherits Form

    ''' <summary>
    ''' The button stays disabled for the whole run, including the awaited waits, and the Finally
    ''' block re-enables it on every way out, including the early Exit Sub for an empty list.
    ''' </summary>
    Private Async Sub btnVerbinden_Click(sender As Object, e As EventArgs)
        btnVerbinden.Enabled = False
        ' The WSH object is created inside the Try, so a failure to create it lands in the outer
        ' Catch instead of escaping the handler.
        Dim spopup As WshShell = Nothing

        Dim liSu As New List(Of String)
        Dim liFeh As New List(Of String)
        Dim hatPasswortEintrag As Boolean = False

        Try
            spopup = New WshShell
            Log("--------------------------------------------------")
            Log("btnVerbinden_Click gestartet")
            Log("aut=" & aut)
            Log("setPath=" & setPath)
            Log("strVPN=" & strVPN)
            ' Entries are processed in the order SortiereEintraege returns, and that order decides
            ' which VPN entry pays for the VPN wait.
            Dim liEi = SortiereEintraege(LadeEintraege())

            Log("Einträge geladen: " & liEi.Count.ToString)
            Log("DGV-Zeilen aktuell: " & dgvHosts.Rows.Count.ToString)

            If liEi.Count = 0 Then
                Log("Abbruch: Keine Einträge vorhanden")
                ' In auto mode nothing is shown here, and the Exit Sub bypasses the exit logic at
                ' the end of the handler.
                If aut.ToLower <> "true" Then
                    MessageBox.Show(LanguageManager.T("MSG_KNZVG"), LanguageManager.T("MSG_HW"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                Exit Sub
            End If

            ' Rows are looked up by entry ID below, so an empty grid is filled first. A HostLaden
            ' failure is only logged, and each entry then takes the missing-row branch.
            If dgvHosts.Rows.Count = 0 Then
                Log("DGV ist leer -> HostLaden wird nachgeholt")
                Try
                    HostLaden()
                    Log("HostLaden abgeschlossen. DGV-Zeilen danach: " & dgvHosts.Rows.Count.ToString)
                Catch ex As Exception
                    Log("FEHLER bei HostLaden: " & ex.ToString())
                End Try
            End If

            pbStatus.Value = 0
            ' Every skip branch and the normal end of the loop call ProgressPlus once per entry,
            ' so the bar reaches Maximum when the loop runs through without an exception.
            pbStatus.Maximum = liEi.Count

            ' vpnGeprueft records that the wait has run, and vpnBereit holds its result. For
            ' example, if the first VPN entry's wait times out, every later VPN entry is skipped
            ' at once with the same not-reachable status.
            Dim vpnGeprueft As Boolean = False
            Dim vpnBereit As Boolean = False

            For i As Integer = 0 To liEi.Count - 1

                Dim neEin As NetzEintrag = liEi(i)
                Dim rowIndex As Integer = FindeDgvRowIndexById(neEin.ID)

                Log("--------------------------------------------------")
                Log("Bearbeite Eintrag " & (i + 1).ToString & "/" & liEi.Count.ToString)
                Log("ID=" & neEin.ID.ToString & " LW=" & neEin.LW & " Pfad=" & neEin.Pfad & " Benutzer=" & neEin.Benutzer & " VPN=" & neEin.VPN.ToString & " PWgeschützt=" & neEin.PasswortGeschuetzt.ToString)
                Log("rowIndex=" & rowIndex.ToString)

                ' A negative index means no grid row carries this ID, so the entry is counted as
                ' an error without touching the grid.
                If rowIndex < 0 Then
                    Log("WARNUNG: Keine DGV-Zeile für ID " & neEin.ID.ToString & " gefunden")
                    liFeh.Add($"{neEin.LW}: {LanguageManager.T("MSG_IFNG")}")
                    ProgressPlus()
                    Continue For
                End If

                DGV_SetStatus(rowIndex, LanguageManager.T("MSG_VBI"), "")
                Log("Status gesetzt: Verbinde")

                If neEin.VPN Then
                    Log("VPN-Eintrag erkannt. VPN-IP=" & strVPN)

                    ' The address format is checked before any waiting. An invalid strVPN marks
                    ' each VPN entry as skipped without spending the wait and without setting
                    ' vpnGeprueft.
                    If Not IstStrengeIPv4(strVPN) Then
                        Log("VPN-IP ungültig: " & strVPN)
                        DGV_SetStatus(rowIndex, LanguageManager.T("COL_UEBER"), LanguageManager.T("COL_VPNNIO"))
                        liFeh.Add($"{neEin.LW}: {LanguageManager.T("COL_VPNNIO")}")
                        ProgressPlus()
                        Continue For
                    End If

                    If Not vpnGeprueft Then
                        Log("VPN wurde noch nicht geprüft. Warte jetzt auf VPN...")
                        DGV_SetStatus(rowIndex, LanguageManager.T("MSG_VBI"), LanguageManager.T("MSG_WAV"))

                        ' Waits up to about 90 seconds, with a 3000 ms pause between probes
                        ' (traced in WarteAufVpnAsync).
                        vpnBereit = Await WarteAufVpnAsync(strVPN, 90, 3000)
                        vpnGeprueft = True

                        Log("VPN-Prüfung abgeschlossen. vpnBereit=" & vpnBereit.ToString)
                    Else
                        Log("VPN wurde bereits geprüft. vpnBereit=" & vpnBereit.ToString)
                    End If

                    If Not vpnBereit Then
                        Log("VPN nicht erreichbar. Eintrag wird übersprungen.")
                        DGV_SetStatus(rowIndex, LanguageManager.T("COL_UEBER"), LanguageManager.T("COL_VPNNE"))
                        liFeh.Add($"{neEin.LW}: {LanguageManager.T("COL_VPNNE")} ({strVPN})")
                        ProgressPlus()
                        Continue For
                    End If
                End If

                If neEin.PasswortGeschuetzt Then
                    Log("Eintrag ist passwortgeschützt")
                    ' The flag is set before the auto-mode check, so even a skipped password entry
                    ' makes the end of the handler start tExit instead of exiting.
                    hatPasswortEintrag = True

                    If aut.ToLower = "true" Then
                        Log("WARNUNG: Passwortgeschützter Eintrag im Auto-Modus wird übersprungen")
                        DGV_SetStatus(rowIndex, LanguageManager.T("COL_UEBER"), LanguageManager.T("MSG_PWF"))
                        liFeh.Add($"{neEin.LW}: {LanguageManager.T("MSG_PUM")}")
                        ProgressPlus()
                        Continue For
                    End If

                    ' Each password-protected entry asks again. A False result marks only this
                    ' entry as failed, and the loop continues with the next one.
                    If Not Await FrageProgrammPasswortAsync() Then
                        Log("Programm-Passwort falsch oder abgebrochen")
                        DGV_SetStatus(rowIndex, LanguageManager.T("COL_Fehler"), LanguageManager.T("MSG_PWF"))
                        liFeh.Add($"{neEin.LW}: {LanguageManager.T("MSG_PWF")}")
                        ProgressPlus()
                        Continue For
                    End If

                    Log("Programm-Passwort erfolgreich")
                End If

                Log("MapDrive startet: " & neEin.LW & " -> " & neEin.Pfad)

                ' A blank server name means the path could not be split into a server part, and
                ' the entry fails before any network access.
                Dim smbServerName As String = HoleServerAusUncPfad(neEin.Pfad)

                ' === SMB-Quick-Check: Server erreichbar? Wenn nein -> Item als Fehler markieren und überspringen ===
                If String.IsNullOrWhiteSpace(smbServerName) Then
                    Dim msg = LanguageManager.T("MSG_UNC_INVALID")
                    Log(msg & ": " & neEin.Pfad)
                    DGV_SetStatus(rowIndex, LanguageManager.T("COL_Fehler"), msg)
                    liFeh.Add($"{neEin.LW}: {msg}")
                    ProgressPlus()
                    Continue For
                End If

                Log(String.Format(LanguageManager.T("MSG_SMB_CHECK"), smbServerName))

                ' Each entry gets its own probe with a 1200 ms limit. The probe runs before
                ' MapDrive, so an unreachable server is reported with this message rather than a
                ' MapDrive code.
                Dim smbOk As Boolean = Await IstSmbErreichbarAsync(smbServerName, 1200) ' 1200 ms Timeout
                If Not smbOk Then
                    Dim msg = String.Format(LanguageManager.T("MSG_SERVER_UNREACHABLE"), smbServerName)
                    Log(msg)
                    DGV_SetStatus(rowIndex, LanguageManager.T("COL_Fehler"), msg)
                    liFeh.Add($"{neEin.LW}: {msg}")
                    ProgressPlus()
                    Continue For
                End If
                ' === Ende SMB-Quick-Check ===

                Dim rc As Integer = Await Task.Run(Function() MapDrive(neEin.LW, neEin.Pfad, neEin.Benutzer, neEin.Passwort))
                ' MapDrive ran on a thread-pool thread. A result of 0 is treated as success, and
                ' any other code is turned into text by MapDriveFehlerText.
                Log("MapDrive Ergebnis für " & neEin.LW & ": " & rc.ToString)

                If rc = 0 Then
                    Try
                        Log("Laufwerk verbunden. RenameMapDrive startet.")
                        ' A failed or throwing rename still counts the drive as connected: the
                        ' entry goes into liSu with a different text and never into liFeh.
                        Dim renameOk As Boolean = RenameMapDrive(neEin.LW, neEin.Anzeigename)
                        Log("RenameMapDrive Ergebnis: " & renameOk.ToString)

                        If renameOk Then
                            DGV_SetStatus(rowIndex, LanguageManager.T("MSG_VBU"), "")
                            liSu.Add($"{neEin.LW}: {LanguageManager.T("MSG_VBU")}")
                        Else
                            DGV_SetStatus(rowIndex, LanguageManager.T("MSG_VBUN"), LanguageManager.T("MSG_UBF"))
                            liSu.Add($"{neEin.LW}: {LanguageManager.T("MSG_VUF")}")
                        End If

                    Catch ex As Exception
                        Log("FEHLER bei RenameMapDrive: " & ex.ToString())
                        DGV_SetStatus(rowIndex, LanguageManager.T("MSG_VBUN"), LanguageManager.T("MSG_UBF") & ex.Message)
                        liSu.Add($"{neEin.LW}: {LanguageManager.T("MSG_VUF")}")
                    End Try
                Else
                    Dim fehlerText As String = MapDriveFehlerText(rc)
                    Log("MapDrive fehlgeschlagen: " & fehlerText)
                    DGV_SetStatus(rowIndex, LanguageManager.T("COL_Fehler"), fehlerText)
                    liFeh.Add($"{neEin.LW}: {fehlerText}")
                End If

                ProgressPlus()
            Next

            ' The summary lists successes, then a blank line, then errors, and any section with no
            ' entries is left out.
            Dim liSo As New StringBuilder

            If liSu.Count > 0 Then
                liSo.AppendLine(LanguageManager.T("MSG_EV"))
                liSo.AppendLine(String.Join(vbCrLf, liSu))
                liSo.AppendLine()
            End If

            If liFeh.Count > 0 Then
                liSo.AppendLine(LanguageManager.T("MSG_FEH"))
                liSo.AppendLine(String.Join(vbCrLf, liFeh))
            End If

            If liSo.Length = 0 Then
                liSo.AppendLine(LanguageManager.T("MSG_KLWV"))
            End If

            liSo.AppendLine("──────────────────────────────")
            liSo.AppendLine("© J. Beispiel")
            liSo.AppendLine("Version: " & Application.ProductVersion)

            Log("Zusammenfassung:")
            Log(liSo.ToString())

            If aut.ToLower = "true" Then
                Try
                    ' The popup closes itself after 2 seconds, and 64 is the WSH information-icon
                    ' flag. A failure to show it is only logged, so the exit logic below still
                    ' runs.
                    spopup.Popup(liSo.ToString, 2, LanguageManager.T("MSG_NDS"), 64)
                Catch ex As Exception
                    Log("Popup konnte nicht angezeigt werden: " & ex.ToString())
                End Try
            Else
                MessageBox.Show(liSo.ToString, LanguageManager.T("MSG_NDS"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

            ' A run that needed a password hands over to tExit. Otherwise auto mode waits 500 ms
            ' and exits, and interactive mode leaves the form open.
            If hatPasswortEintrag Then
                Log("Passwortabfrage war nötig. tExit wird gestartet.")
                tExit.Start()
            ElseIf aut.ToLower = "true" Then
                Log("Auto-Modus fertig. Anwendung wird beendet.")
                Await Task.Delay(500)
                Application.Exit()
            End If

        Catch ex As Exception
            ' Any unexpected exception ends the whole run, so the remaining entries are not
            ' processed. In auto mode the application then exits without a message.
            Log("FEHLER in btnVerbinden_Click: " & ex.ToString())

            If aut.ToLower = "true" Then
                Try
                    Application.Exit()
                Catch
                End Try
            Else
                MessageBox.Show(LanguageManager.T("MSG_FBV") & ex.Message, LanguageManager.T("MSG_FEH"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

        Finally
            ' The button reset is wrapped in its own Try, so an exception there cannot prevent the
            ' final log line.
            Try
                btnVerbinden.Enabled = True
            Catch
            End Try
            Log("btnVerbinden_Click beendet")
        End Try
    End Sub

    Private Async Function FrageProgrammPasswortAsync() As Task(Of Boolean)
        ' Runs the synchronous prompt FrageProgrammPasswort on a thread-pool thread so the click
        ' handler can await it.
        Return Await Task.Run(Function() FrageProgrammPasswort())
    End Function

    Private Async Function WarteAufVpnAsync(vpnIp As String, maximaleSekunden As Integer, pauseMs As Integer) As Task(Of Boolean)
        ' The elapsed-time test runs after each pause. With fast probes and 90 s / 3000 ms,
        ' attempts start at 0, 3, …, 87 s, giving 30 probes, and the last failure is followed by
        ' one more pause before False is returned. Slow probes reduce the number of attempts.
        Dim beginnZeit As Date = Date.Now
        Dim iErfolg As Boolean

        Do
            ' Each reachability check runs on a thread-pool thread. The first success returns True
            ' at once, without a further pause.
            iErfolg = Await Task.Run(Function() IsVpnServerReachable(vpnIp))
            If iErfolg Then Return True
            Await Task.Delay(pauseMs)
        Loop While (Date.Now - beginnZeit).TotalSeconds < maximaleSekunden

        Return False
    End Function

End Class
