' Handles administrator rights by restarting the executable through the shell's runas verb and
' letting the elevated copy wait for the old process to end. StarteNeuAlsAdmin builds the new
' command line with its own process ID as /restart-parent=, forwarded switches and the current
' language file, each passed through QuoteArgument. After a successful launch it asks frmNetz to
' exit the application. The new instance calls WarteAufVorherigeInstanz, which polls for that
' process ID. The flag neustartAngefordert blocks a second restart while one is pending.
Imports System.Text
Imports System.Security.Principal
Imports System.Diagnostics
Imports System.Globalization
Imports System.Threading
Imports System.ComponentModel

''' <summary>
''' Statische Hilfsfunktionen für AdminTools.
''' </summary>
Module AdminTools
    ''' <summary>
    ''' Set just before the elevated process is launched and cleared again if the launch fails, so
    ''' it stays True only while a successful restart is shutting this instance down.
    ''' </summary>
    Private neustartAngefordert As Boolean

    ''' <summary>
    ''' Prüft, ob das Programm als Admin gestartet ist
    ''' </summary>
    ''' <returns></returns>
    Public Function IstAlsAdminGestartet() As Boolean
        ' Asks the principal of the current process token, so the result reflects whether this
        ' process runs elevated.
        Using identity As WindowsIdentity = WindowsIdentity.GetCurrent()
            Return New WindowsPrincipal(identity).IsInRole(WindowsBuiltInRole.Administrator)

        End Using
    End Function

    ''' <summary>
    ''' Prüft, ob der aktuelle User in der lokalen Administrator-Gruppe ist
    ''' </summary>
    ''' <returns></returns>
    Public Function UserIstInAdminGruppe() As Boolean
        Using identity As WindowsIdentity = WindowsIdentity.GetCurrent()
            ' Compares each group SID of the token with the well-known built-in Administrators
            ' SID; a token without a group list yields False.
            Dim administratorsSid = New SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, Nothing)

            ' Retrieve the user's groups
            Return identity.Groups IsNot Nothing AndAlso identity.Groups.Any(Function(group) group.Equals(administratorsSid))
        End Using
    End Function
      ''' <summary>
      ''' Startet das Programm als Admin neu, wenn ein Bedarf dazu besteht.
      ''' </summary>
    Public Sub StarteNeuAlsAdmin()

        If neustartAngefordert OrElse IstAlsAdminGestartet() Then
            Exit Sub
        End If

        ' The process ID is written in invariant format so the new instance can parse it back with
        ' Integer.TryParse.
        Dim argumente As List(Of String) = New List(Of String) From {
            "/adm=true",
            "/restart-parent=" & Process.GetCurrentProcess.Id.ToString(CultureInfo.InvariantCulture)
        }
        ' Only /portable and /log= switches are carried over; all other original arguments are
        ' dropped.
        For Each arg In My.Application.CommandLineArgs
            If arg.Equals("/portable", StringComparison.OrdinalIgnoreCase) OrElse
                arg.StartsWith("/log=", StringComparison.OrdinalIgnoreCase) Then
                argumente.Add(arg)
            End If
        Next
        If Not String.IsNullOrEmpty(LanguageManager.CurrentLanguageFile) Then
            argumente.Add("/language=" & IO.Path.GetFileName(LanguageManager.CurrentLanguageFile))
        End If
        ' UseShellExecute must be True for the runas verb to raise the elevation prompt.
        Dim startInfo As ProcessStartInfo = New ProcessStartInfo() With {
            .FileName = Application.ExecutablePath,
            .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory,
            .UseShellExecute = True,
            .Verb = "runas",
            .Arguments = String.Join(" ", argumente.Select(AddressOf QuoteArgument))
        }

        Try
            neustartAngefordert = True
            Dim elevatedProcess = Process.Start(startInfo)
            If elevatedProcess Is Nothing Then
                Throw New InvalidOperationException(LanguageManager.T("ADMIN_START_FAILED"))
            End If
            elevatedProcess.Dispose()
            ' Exit is posted through frmNetz's message loop instead of being called directly, so
            ' this method returns first.
            frmNetz.BeginInvoke(Sub() Application.Exit())
        Catch ex As Win32Exception When ex.NativeErrorCode = 1223
            neustartAngefordert = False
            MessageBox.Show(LanguageManager.T("MSG_ADMA"), LanguageManager.T("MSG_HW"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            neustartAngefordert = False
            MessageBox.Show(LanguageManager.T("ADMIN_START_FAILED") & Environment.NewLine & ex.Message, LanguageManager.T("MSG_HW"), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Wartet auf das Ende der vorherigen Instanz, wenn Start als Admin erfolgt.
    ''' </summary>
    ''' <returns>False, wenn der Prozess nicht von selbst stoppt</returns>
    Public Function WarteAufVorherigeInstanz() As Boolean
        ' Without a /restart-parent switch the process was started normally and has nothing to
        ' wait for.
        Dim parentInstanceArgument = My.Application.CommandLineArgs.
            FirstOrDefault(Function(arg) arg.StartsWith("/restart-parent=", StringComparison.OrdinalIgnoreCase))
        If parentInstanceArgument Is Nothing Then
            Return True
        End If
        Try
            Dim restartParentInstanceId As Integer
            ' Rejects a non-numeric, zero or negative ID and its own ID, since waiting for itself
            ' could only end in the timeout.
            If Not Integer.TryParse(parentInstanceArgument.Substring("/restart-parent=".Length), restartParentInstanceId) OrElse
                restartParentInstanceId <= 0 OrElse restartParentInstanceId = Process.GetCurrentProcess.Id Then

                Throw New InvalidOperationException(LanguageManager.T("ADMIN_INVALID_PARENT"))
            End If

            Dim processName As String = IO.Path.GetFileNameWithoutExtension(Application.ExecutablePath)
            Dim parentInstanceStopWatch As Stopwatch = Stopwatch.StartNew()
            Do
                Dim parentInstanceIsRunning As Boolean
                ' The parent is searched among processes with this executable's file name, so a
                ' reused ID belonging to another program counts as ended.
                Dim parentProcesses() As Process = Process.GetProcessesByName(processName)
                Try
                    parentInstanceIsRunning = parentProcesses.Any(Function(instance) instance.Id = restartParentInstanceId)
                Finally
                    For Each instance In parentProcesses
                        instance.Dispose()
                    Next
                End Try
                If Not parentInstanceIsRunning Then
                    Return True
                End If
                ' Checks every 100 ms for at most 15000 ms, about 150 checks, before giving up.
                If parentInstanceStopWatch.ElapsedMilliseconds >= 15000 Then
                    Throw New InvalidOperationException(LanguageManager.T("ADMIN_PARENT_TIMEOUT"))
                End If
                Thread.Sleep(100)
            Loop

        Catch ex As Exception
            MessageBox.Show(ex.Message, LanguageManager.T("MSG_HW"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds necessary quotes (and escape characters) for a commandline argument.
    ''' </summary>
    Private Function QuoteArgument(value As String) As String
        ' Arguments without whitespace or quotes pass unchanged; an empty string is quoted so it
        ' survives as an argument.
        If value.Length > 0 AndAlso Not value.Any(Function(ch) Char.IsWhiteSpace(ch) OrElse ch = """"c) Then
            Return value
        End If
        Dim sb As New StringBuilder()
        sb.Append(""""c)
        Dim backslashCount As Integer = 0
        ' Backslashes are only counted, because their escaping depends on what follows: before a
        ' quote they are doubled and get one more, before other characters they stay as they are.
        For Each c In value
            If c = "\"c Then
                backslashCount += 1
            Else
                sb.Append("\"c, If(c = """"c, backslashCount * 2 + 1, backslashCount))
                sb.Append(c)
                backslashCount = 0
            End If
        Next
        ' Trailing backslashes are doubled so the closing quote is not read as escaped; for
        ' example C:\a b\ becomes "C:\a b\\".
        sb.Append("\"c, backslashCount * 2).Append(""""c)

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Prüft ob als Admin gestartet, startet ggf. als Admin neu.
    ''' </summary>
    Public Sub CheckAdminAndRestartIfNeeded()
        If Not IstAlsAdminGestartet() Then
            ' Neu starten mit höheren Rechten
            StarteNeuAlsAdmin()
        End If
    End Sub

End Module
