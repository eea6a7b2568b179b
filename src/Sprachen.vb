' Fills frmNetz.SP with the program's interface texts, using slots 1 to 70. LadeTexte first builds
' German default texts in a local array. It then picks a language file from the code in
' frmNetz.Lang. If that file exists, its lines replace the defaults; otherwise the defaults are
' copied over. frmNetz.Lang has to be set before LadeTexte runs, because it is read only once, at
' the start of the lookup.
Option Strict Off
Option Explicit On
Module Sprachen
    Public Sub LadeTexte()
        Dim strAppPath As String = Application.StartupPath
        ' Indices 0 and 71 are never assigned. The texts occupy 1 to 70, the same positions that
        ' are written into frmNetz.SP below.
        Dim sT(71) As String
        sT(1) = " verbunden"
        sT(2) = "Laufwerk"
        sT(3) = "wurde erfolgreich umbenannt "
        sT(4) = "verbinden erfolgreich !"
        sT(5) = "verbinden kein Passwort"
        sT(6) = "Fehler"
        sT(7) = "Falsches Passwort"
        sT(8) = "Info"

        sT(9) = "Bearbeiten"
        sT(10) = "Neu"
        sT(11) = "Löschen"
        sT(12) = "Ändern"
        sT(13) = "Settings Bearbeiten"
        sT(14) = "Neuer Eintrag"
        sT(15) = "Adresse Löschen"
        sT(16) = "Gelöscht wegen Manipulation!"
        sT(17) = "Daten gelöscht da Manipulation festgestellt!"
        sT(18) = "Fehler! Manipulation"

        sT(19) = "Passwort wiederholen"
        sT(20) = "Passwort anzeigen"
        sT(21) = "Passwort"
        sT(22) = "Abbrechen wurde gewählt!"
        sT(23) = "&Abbruch"
        sT(24) = "Passwörterstimmen nicht überein !"
        sT(25) = "Sie müssen Aktuelles Passwort eingeben!"
        sT(26) = "Passwort ist falsch !"
        sT(27) = "Entschlüsselung nicht erfolgreich!"
        sT(28) = "Fehler! Passwort"

        sT(29) = "&Ok"
        sT(30) = "&Trennen"
        sT(31) = "&Verbinden"
        sT(32) = "&Beenden"
        sT(33) = "Timer"
        sT(34) = "Programmpasswort"

        sT(35) = "LW"
        sT(36) = "Pfad"
        sT(37) = "Pfadname"
        sT(38) = "Benutzer"

        sT(39) = "Neuer Eintrag"
        sT(40) = "darf nicht"
        sT(41) = "leer sein !!!"
        sT(42) = "Passwortwiederholung"
        sT(43) = "ist unterschiedlich ! ! !"
        sT(44) = "Laufwerksbuchstabe"
        sT(45) = "sind nicht vorhanden!"

        sT(46) = "Einstellungen"
        sT(47) = "Programm Ende (Sek.)"
        sT(48) = "Programm Passwort"
        sT(49) = "Programm Passwort wiederholen"
        sT(50) = "Passwort anzeigen"
        sT(51) = "&Abbrechen"
        sT(52) = "Üb&ernehmen"

        sT(53) = " /adm=true Administrator Modus"
        sT(54) = "Diese und Sektion Netz NICHT verändern !"
        sT(55) = "Fehler Parameter"
        sT(56) = " Akzeptiert wird :"
        sT(57) = " /auto=true kein Meldungsfenster"
        sT(58) = "             unbeaufsichtigte Verbindungen"
        sT(59) = " bei Leerzeichen bitte in Anführungsstriche setzen!"
        sT(60) = "Info"
        sT(61) = "Laufwerk schon vorhanden !"

        sT(62) = "Freigabe nicht vorhanden !"
        sT(63) = "Passwort oder Benutzer falsch !"
        sT(64) = "Nur für Laufwerke mit Passwort+"
        sT(65) = "Alle Laufwerke werden verbunden."
        sT(66) = "Programm beenden"
        sT(67) = "Passwort erforderlich"
        sT(68) = "Schreibschutz !"
        sT(69) = "muss  \\  so beginnen!"
        sT(70) = "Passwort benötigt"

        Dim DateiLang As String = Nothing
        Dim i As Integer = 0
        ' UCase makes the match case-insensitive, so "en" and "En" both select englisch.lng. Any
        ' other code leaves DateiLang as Nothing.
        Select Case UCase(frmNetz.Lang)
            Case "DE"
                DateiLang = strAppPath & "\deutsch.lng"
            Case "EN"
                DateiLang = strAppPath & "\englisch.lng"
            Case "FR"
                DateiLang = strAppPath & "\french.lng"
            Case "ES"
                DateiLang = strAppPath & "\spanisch.lng"
            Case Else
        End Select
        ' File.Exists returns False for Nothing, so an unrecognised language code falls back to
        ' the German defaults, just like a missing file. In that branch the loop copies sT(1)
        ' through sT(70) one to one.
        If Not IO.File.Exists(DateiLang) Then
            i = 1
            Do
                frmNetz.SP(i) = sT(i)
                i = i + 1
            Loop Until i > 70
        Else
            Dim FileStreamLang As New IO.FileStream(DateiLang, IO.FileMode.OpenOrCreate, IO.FileAccess.Read)
            Dim StrReaderLang As New IO.StreamReader(FileStreamLang)
            StrReaderLang.BaseStream.Seek(0, IO.SeekOrigin.Begin)
            ' Line N of the file becomes SP(N), because i starts at 0 and is raised before each
            ' assignment. The file must therefore list its texts in the same order as the defaults
            ' above. A file with fewer lines leaves the remaining SP entries with their earlier
            ' values.
            While StrReaderLang.Peek > -1
                i = i + 1
                frmNetz.SP(i) = StrReaderLang.ReadLine()
            End While
            StrReaderLang.Close()
            FileStreamLang.Close()
        End If
    End Sub

    Sub VorEin()
    End Sub

End Module
