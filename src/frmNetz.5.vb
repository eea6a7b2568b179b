' Runs the startup sequence of a form that maps network drives, plus two async helpers used when
' connecting. On load it applies the language and reads the language and install path from the
' registry. It then loads Settings.ini from that path and parses command-line switches that choose
' auto-connect, admin mode, logging or a help box. Finally it either loads hosts or opens a new
' entry, then starts the exit timer or, after a delay, clicks the connect button.
' VerbindeEintragAsync maps one entry off the UI thread and reports into a grid row and the
' progress bar, while IstSmbErreichbarAsync probes TCP port 445 with a timeout.
Imports System.Enum
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading.Tasks
Imports Microsoft.Win32
Imports System.Security.Cryptography

Partial Public Class frmNetz
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Declared Async Sub so the Await on Task.Delay hands control back to the message loop,
	''' letting the form appear before auto-connect starts.
	''' </summary>
	Private Async Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load

		Dim s As String = ""
		Dim log As String = ""
		Dim credUser As String = ""
		Dim credPWD As String = ""
		Dim args() = {
					"/auto=",
					"/adm=",
					"/?",
					"/log="
					}
		Dim formSettings As New frmSettings()
		Dim StartPfad As String = System.Windows.Forms.Application.StartupPath
		Dim Errorcode As String = Nothing
		Dim IniStringBuilder As New StringBuilder(1024)

		Dim currentMD5Hash As String = ""
		currentMD5Hash = MD5Hash.MD5FileHash(StartPfad & "\Netzlaufwerk.exe")

		Dim PWAuto As String = ""
		Dim PWAdm As String = ""

		LanguageManager.LoadLanguage()
		SetLanguage(LanguageManager.SelectLanguageFile)
		CreateKontextMenu()

		UpdateStatus()

		Dim strLang As String = ReadLanguageFromSettingsStrict()

		Me.KeyPreview = True

		btnLog.Visible = False

		Dim LMSetPath As String = ""
		Dim ValueLanguageLM As String = ""
		Dim ValueLanguageCU As String = ""
		Dim CUSetPath As String = ""

		' Both hives are opened in the 32-bit view. When the key is missing, both strings stay
		' empty.
		Using baseKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32)
			Using subKey As RegistryKey = baseKey.OpenSubKey("SOFTWARE\Netzlaufwerke\Settings")
				If subKey IsNot Nothing Then
					ValueLanguageLM = subKey.GetValue("Language", "")
					LMSetPath = subKey.GetValue("InstallPath", "")
				End If
			End Using
		End Using

		Using baseKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, RegistryView.Registry32)
			Using subKey As RegistryKey = baseKey.OpenSubKey("SOFTWARE\Netzlaufwerke\Settings")
				If subKey IsNot Nothing Then
					ValueLanguageCU = subKey.GetValue("Language", "")
					CUSetPath = subKey.GetValue("InstallPath", "")
				End If
			End Using
		End Using

		Me.Width = 760
		Me.Height = 330

		' The machine value wins. The user value is used only when the machine language is empty.
		' When both are empty, setPath falls back to the program folder and Lang is left as it
		' was.
		If ValueLanguageLM = Nothing Then
			If ValueLanguageCU = Nothing Then
				setPath = StartPfad
			Else
				setPath = CUSetPath
				Lang = ValueLanguageCU
			End If
		Else
			setPath = LMSetPath
			Lang = ValueLanguageLM
		End If

		If LanguageManager.CurrentLanguageCode = "DE" Then
		End If

		If strLang Is Nothing Then
			strLang = LanguageManager.CurrentLanguageFile
		End If

		If File.Exists(setPath & "\Settings.ini") Then

			' One builder is reused for every INI read, so ToString must be taken right after each
			' call, before the next read overwrites the buffer.
			INI.Lesen("Setup", "Error", "", IniStringBuilder, IniStringBuilder.Capacity, setPath & "\Settings.ini")
			Errorcode = IniStringBuilder.ToString

			INI.Lesen("Visible", "lang", "", IniStringBuilder, IniStringBuilder.Capacity, setPath & "\Settings.ini")
			Me.Lang = IniStringBuilder.ToString

			Dim iniPEx As Integer
			' A missing PExit yields 600. That number seeds the exit countdown, the ProgrammExit
			' value and the text box.
			iniPEx = ReadIniInt("Setup", "PExit", 600, setPath & "\Settings.ini")
			ProgrammExit = iniPEx
			txtTimer.Text = ProgrammExit.ToString
			SekundenZähler = iniPEx

			INI.Lesen("Setup", "vpnIP", "", IniStringBuilder, IniStringBuilder.Capacity, setPath & "\Settings.ini")
			strVPN = IniStringBuilder.ToString.Trim
			' A blank or "0" VPN entry shows as an empty box, while strVPN keeps the trimmed raw
			' value.
			Me.txtVPNIP.Text = If(Not String.IsNullOrWhiteSpace(Me.strVPN) AndAlso Me.strVPN <> "0", Me.strVPN, "")

			INI.Lesen("Setup", "ProgPasswort", "", IniStringBuilder, IniStringBuilder.Capacity, setPath & "\Settings.ini")
			If txtProgrammPW.Text <> "" Then
				txtProgrammPW.Text = CryptInternal(strProgPasswort, False, btSalt)
			End If

			Dim ProgPasswortDots As Integer
			If IniStringBuilder.ToString.Length > 4 Then
				ProgPasswortDots = IniStringBuilder.ToString.Length - 4
			End If

			' The stored password is never displayed. Any non-empty value shows as eight
			' asterisks, and strProgPasswort keeps the stored string.
			txtProgrammPW.Text = If(IniStringBuilder.ToString = "", "", "********")

			strProgPasswort = IniStringBuilder.ToString
		End If

		' Each argument is matched case-insensitively against the prefixes. credUser gets the
		' prefix in lower case and credPWD the rest. For example, "/AUTO=True" gives "/auto=" and
		' "True". An argument matching no prefix is treated as "/?".
		For Each cmd As String In My.Application.CommandLineArgs
			For i = 0 To args.Length - 1
				If cmd.ToLower.StartsWith(args(i)) Then
					credPWD = cmd.Remove(0, args(i).Length)
					credUser = cmd.Remove(args(i).Length, cmd.Length - args(i).Length).ToLower
					Exit For
				ElseIf i = args.Length - 1 Then
					credUser = "/?"
					Exit For
				End If
			Next i

			Select Case credUser
				Case "/auto="
					aut = credPWD
				Case "/adm="
					adm = credPWD
				Case "/?"
					Dim sHilfe As String = ""
					sHilfe &= vbCr & vbCr & vbCr
					sHilfe = sHilfe & LanguageManager.T("MSG_FEHL") & vbCr & vbCr
					sHilfe = sHilfe & LanguageManager.T("MSG_AKT") & vbCr
					sHilfe = sHilfe & LanguageManager.T("MSG_AUTO") & vbCr
					sHilfe = sHilfe & LanguageManager.T("MSG_UNB") & vbCr
					sHilfe = sHilfe & LanguageManager.T("MSG_ADM") & vbCr
					sHilfe &= vbCr
					sHilfe = sHilfe & LanguageManager.T("MSG_LERZ") & vbCr
					sHilfe &= vbCr
					MsgBox(sHilfe, MsgBoxStyle.Exclamation, LanguageManager.T("MSG_INFO"))
					System.Windows.Forms.Application.Exit()
					Exit Sub
				Case "/log="
					' Logging turns on only for "true", in any case.
					logAktiv = credPWD.ToLower = "true"
				Case Else
					System.Windows.Forms.Application.Exit()
					Exit Sub
			End Select
		Next

		' An empty adm or any value other than "true" ends up as "False". With "true", the
		' password visibility is toggled. If the mask is not "@" and the INI exists, a CRC32 of
		' GetCRC is written as eight hex digits to Setup/PChk. The program then ends on both
		' paths.
		If adm = "" Then
			adm = "False"
		ElseIf adm.ToLower = "true" Then
			Dim User = ""
			Dim PWD = ""
			Dim PWDcode = ""
			btnPWSichtbar_Click(btnPWSichtbar, EventArgs.Empty)

			If Me.txtProgrammPW.PasswordChar <> "@" And File.Exists(setPath & "\Settings.ini") Then
				Dim ProgPWDCRC As UInt32 = CRC32_AW.Compute(Encoding.UTF8.GetBytes(GetCRC))

				Dim ProgPWDCRCBool = IniWriteValue("Setup", "PChk", ProgPWDCRC.ToString("X8"), setPath & "\Settings.ini")
				End
			Else
				End
			End If

		Else
			adm = "False"
		End If

		Sortieren()

		' Hosts are loaded only when the INI exists, Setup/Error was empty and a password is
		' present. Otherwise a new entry is opened, except in auto mode.
		If File.Exists(setPath & "\Settings.ini") AndAlso Errorcode = Nothing AndAlso txtProgrammPW.Text <> "" Then
			HostLaden()
		Else
			If aut.ToLower <> "true" Then
				NeuEintrag()
			End If
		End If

		' With no /auto switch, the exit timer starts. With "true", the form waits three seconds
		' and then connects. Any other value becomes "False" and starts no timer.
		If aut = "" Then
			aut = "False"
			tExit.Start()
		ElseIf aut.ToLower = "true" Then

			Await Task.Delay(3000)

			btnVerbinden_Click(btnVerbinden, EventArgs.Empty)
		Else
			aut = "False"
		End If

		Dim verInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(System.Windows.Forms.Application.ExecutablePath)
		Dim appVersions As String = verInfo.ProductVersion

		Dim version As String = LanguageManager.TF(
				"lblAW_TT", LanguageManager.T("MSG_VERSION"), verInfo, My.Application.Info.ProductName,
				My.Application.Info.Copyright, Environment.NewLine)

		lblAW.Text = "A. Welrano ©"

		CreateKontextMenu()

		' The menu is rebuilt, and its new and edit items are disabled.
		myMenu.Items("mNeu").Enabled = False
		myMenu.Items("mBearbeiten").Enabled = False

		btnBeenden.Select()

	End Sub

	''' <summary>
	''' The connection runs on the thread pool. A result of 0 means success, and the drive is then
	''' renamed to the display name. A rename exception is shown in the row with its message. A
	''' nonzero code is turned into text by MapDriveFehlerText. Each call advances the progress bar
	''' by one, capped at its Maximum.
	''' </summary>
	Private Async Function VerbindeEintragAsync(
			ByVal e As NetzEintrag,
			ByVal rowIndex As Integer) As Task

		DGV_SetStatus(rowIndex, LanguageManager.T("MSG_VBI"), "")

		Dim state As Integer = Await Task.Run(
			Function() ConnectResource(e.Remote, e.Benutzer, e.Passwort)
		)

		If state = 0 Then
			Try
				RenameMapDrive(e.LW, e.Anzeigename)
				DGV_SetStatus(rowIndex, LanguageManager.T("MSG_VBU"), "")
			Catch ex As Exception
				DGV_SetStatus(rowIndex, LanguageManager.T("MSG_VBUN"), LanguageManager.T("MSG_UBF") & ex.Message)
			End Try
		Else
			DGV_SetStatus(rowIndex, LanguageManager.T("COL_Fehler"), MapDriveFehlerText(state))
		End If

		' When called from another thread, the increment is marshaled to the UI thread.
		If pbStatus.InvokeRequired Then
			pbStatus.Invoke(
				New MethodInvoker(
					Sub()
						If pbStatus.Value < pbStatus.Maximum Then
							pbStatus.Value += 1
						End If
					End Sub))
		Else
			If pbStatus.Value < pbStatus.Maximum Then
				pbStatus.Value += 1
			End If
		End If
	End Function

	''' <summary>
	''' Races the connect against a delay, 1200 ms by default. On a timeout it returns False, and
	''' the Using block then disposes the client that is still connecting. Resolution or refusal
	''' errors also return False.
	''' </summary>
	Private Async Function IstSmbErreichbarAsync(
			host As String,
			Optional timeoutMs As Integer = 1200) As Task(Of Boolean)

		If String.IsNullOrWhiteSpace(host) Then Return False

		Try
			Using c As New TcpClient()
				Dim connect = c.ConnectAsync(host, 445)
				Dim delay = Task.Delay(timeoutMs)

				Dim done = Await Task.WhenAny(connect, delay)

				If done Is delay Then
					Return False
				Else
					Await connect
					Return c.Connected
				End If
			End Using
		Catch
			Return False
		End Try
	End Function

End Class
