' Stand-in for the parts of Windows that Mono lacks (see README): installs Harmony patches into the
' current AppDomain. The host calls Install before it runs the program; tests call it first too.
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports HarmonyLib

Public NotInheritable Class Patches

    Private Shared installed As Boolean
    Private Shared ReadOnly Detours As New List(Of Object)

    ''' <summary>Windows API entry points ("dll!entry") and the managed stand-ins their calls go to.</summary>
    Private Shared ReadOnly Replacements As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase) From {
        {"kernel32.dll!GetPrivateProfileStringW", GetType(IniFiles).GetMethod("GetPrivateProfileString")},
        {"kernel32.dll!WritePrivateProfileStringW", GetType(IniFiles).GetMethod("WritePrivateProfileString")},
        {"mpr.dll!WNetGetConnectionW", GetType(Mpr).GetMethod("WNetGetConnection")},
        {"mpr.dll!WNetAddConnection2W", GetType(Mpr).GetMethod("WNetAddConnection2")},
        {"mpr.dll!WNetCancelConnection2W", GetType(Mpr).GetMethod("WNetCancelConnection2")},
        {"bassmod.dll!BASSMOD_Init", GetType(BassMod.Library).GetMethod("BASSMOD_Init")},
        {"bassmod.dll!BASSMOD_Free", GetType(BassMod.Library).GetMethod("BASSMOD_Free")},
        {"bassmod.dll!BASSMOD_MusicLoad", GetType(BassMod.Library).GetMethod("BASSMOD_MusicLoad")},
        {"bassmod.dll!BASSMOD_MusicPlay", GetType(BassMod.Library).GetMethod("BASSMOD_MusicPlay")},
        {"bassmod.dll!BASSMOD_MusicStop", GetType(BassMod.Library).GetMethod("BASSMOD_MusicStop")}
    }

    Public Shared Sub Install()
        If installed Then Return
        installed = True
        Dim harmony As New Harmony("WindowsHost")

        ' The program's Windows DLL functions are detoured to the managed stand-ins of the same shape.
        For Each type In GetType(Netzlaufwerk.SettingsStore).Assembly.GetTypes()
            For Each method In type.GetMethods(BindingFlags.DeclaredOnly Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static)
                Dim found = Replacement(method)
                If found IsNot Nothing Then Detours.Add(Detour(method, found))
            Next
        Next

        ' Accounts and access control.
        harmony.Patch(AccessTools.PropertyGetter(GetType(WindowsIdentity), "User"), prefix:=Prefix(NameOf(Accounts.UserPrefix), GetType(Accounts)))
        harmony.Patch(AccessTools.PropertyGetter(GetType(WindowsIdentity), "Groups"), prefix:=Prefix(NameOf(Accounts.GroupsPrefix), GetType(Accounts)))
        harmony.Patch(AccessTools.Method(GetType(IdentityReferenceCollection), "GetEnumerator"), prefix:=Prefix(NameOf(Accounts.EnumeratorPrefix), GetType(Accounts)))
        harmony.Patch(AccessTools.Method(GetType(Directory), "GetAccessControl", {GetType(String)}), prefix:=Prefix(NameOf(SecurityDescriptors.GetDirectoryPrefix), GetType(SecurityDescriptors)))
        harmony.Patch(AccessTools.Method(GetType(Directory), "SetAccessControl", {GetType(String), GetType(DirectorySecurity)}), prefix:=Prefix(NameOf(SecurityDescriptors.SetPrefix), GetType(SecurityDescriptors)))
        harmony.Patch(AccessTools.Method(GetType(File), "GetAccessControl", {GetType(String)}), prefix:=Prefix(NameOf(SecurityDescriptors.GetFilePrefix), GetType(SecurityDescriptors)))
        harmony.Patch(AccessTools.Method(GetType(File), "SetAccessControl", {GetType(String), GetType(FileSecurity)}), prefix:=Prefix(NameOf(SecurityDescriptors.SetPrefix), GetType(SecurityDescriptors)))

        ' Processes: named mutexes across processes, runas, the program's copies under the host.
        harmony.Patch(AccessTools.Constructor(GetType(Threading.Mutex), {GetType(Boolean), GetType(String), GetType(Boolean).MakeByRefType()}), postfix:=New HarmonyMethod(GetType(Processes).GetMethod(NameOf(Processes.MutexPostfix))))
        harmony.Patch(AccessTools.Method(GetType(Threading.WaitHandle), "Dispose", {GetType(Boolean)}), prefix:=Prefix(NameOf(Processes.DisposePrefix), GetType(Processes)))
        harmony.Patch(AccessTools.Method(GetType(Diagnostics.Process), "Start", {GetType(Diagnostics.ProcessStartInfo)}), prefix:=Prefix(NameOf(Processes.StartPrefix), GetType(Processes)))
        harmony.Patch(AccessTools.Method(GetType(Diagnostics.Process), "GetProcessesByName", {GetType(String), GetType(String)}), postfix:=New HarmonyMethod(GetType(Processes).GetMethod(NameOf(Processes.ByNamePostfix))))

        ' Modal dialogs close after the handler that set DialogResult, as on Windows.
        harmony.Patch(AccessTools.PropertySetter(GetType(Windows.Forms.Form), "DialogResult"), prefix:=Prefix(NameOf(WinForms.DialogResultPrefix), GetType(WinForms)))
    End Sub

    Private Shared Function Prefix(name As String, type As Type) As HarmonyMethod
        Return New HarmonyMethod(type.GetMethod(name))
    End Function

    Private Shared Function Replacement(target As MethodInfo) As MethodInfo
        If target Is Nothing OrElse (target.Attributes And MethodAttributes.PinvokeImpl) = 0 Then Return Nothing
        Dim import = target.GetCustomAttributes(GetType(Runtime.InteropServices.DllImportAttribute), False).
            Cast(Of Runtime.InteropServices.DllImportAttribute)().FirstOrDefault()
        If import Is Nothing Then Return Nothing
        Dim dll = Path.GetFileName(import.Value)
        If Not dll.EndsWith(".dll", StringComparison.OrdinalIgnoreCase) Then dll &= ".dll"
        Dim found As MethodInfo = Nothing
        If Not Replacements.TryGetValue(dll & "!" & If(import.EntryPoint, target.Name), found) Then Return Nothing
        ' A stand-in whose first parameter is a generic ByRef takes the program's own structure.
        If found.IsGenericMethodDefinition Then found = found.MakeGenericMethod(target.GetParameters()(0).ParameterType.GetElementType())
        Return found
    End Function

    ''' <summary>
    ''' Harmony cannot patch an extern method, and the methods that call bassmod.dll hold exception
    ''' filters it cannot rebuild; the MonoMod detour inside Harmony's assembly redirects the extern itself.
    ''' </summary>
    Private Shared Function Detour(source As MethodInfo, target As MethodInfo) As Object
        Dim monoMod = GetType(Harmony).Assembly
        Dim factoryType = monoMod.GetType("MonoMod.Core.DetourFactory", True)
        Dim create = factoryType.GetMethod("CreateDetour", {monoMod.GetType("MonoMod.Core.IDetourFactory", True), GetType(MethodBase), GetType(MethodBase), GetType(Boolean)})
        Return create.Invoke(Nothing, {factoryType.GetProperty("Current").GetValue(Nothing), source, target, True})
    End Function

End Class
