' Stand-in for the parts of Windows that Mono lacks (see README): installs Harmony patches into the
' current AppDomain. The host calls Install before it runs the program; tests call it first too.
Imports System.Reflection.Emit
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports HarmonyLib

Public NotInheritable Class Patches

    Private Shared installed As Boolean

    ''' <summary>Windows API entry points ("dll!entry") and the managed stand-ins their calls go to.</summary>
    Private Shared ReadOnly Replacements As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase) From {
        {"kernel32.dll!GetPrivateProfileStringW", GetType(IniFiles).GetMethod("GetPrivateProfileString")},
        {"kernel32.dll!WritePrivateProfileStringW", GetType(IniFiles).GetMethod("WritePrivateProfileString")}
    }

    Public Shared Sub Install()
        If installed Then Return
        installed = True
        Dim harmony As New Harmony("WindowsHost")

        ' Calls of Windows DLLs in the program go to the managed stand-ins of the same shape.
        Dim redirect As New HarmonyMethod(GetType(Patches).GetMethod(NameOf(RedirectCalls), BindingFlags.NonPublic Or BindingFlags.Static))
        For Each type In GetType(Netzlaufwerk.SettingsStore).Assembly.GetTypes()
            For Each method In type.GetMethods(BindingFlags.DeclaredOnly Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static).
                Cast(Of MethodBase)().Concat(type.GetConstructors(BindingFlags.DeclaredOnly Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance))
                If method.GetMethodBody() Is Nothing OrElse method.IsGenericMethodDefinition OrElse type.IsGenericTypeDefinition Then Continue For
                If PatchProcessor.ReadMethodBody(method).Any(Function(code) Replacement(TryCast(code.Value, MethodInfo)) IsNot Nothing) Then
                    harmony.Patch(method, transpiler:=redirect)
                End If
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

    Private Shared Function RedirectCalls(instructions As IEnumerable(Of CodeInstruction)) As IEnumerable(Of CodeInstruction)
        Dim list = instructions.ToList()
        For Each code In list
            Dim found = Replacement(TryCast(code.operand, MethodInfo))
            If found IsNot Nothing Then
                code.opcode = OpCodes.Call
                code.operand = found
            End If
        Next
        Return list
    End Function

End Class
