' Stand-in for the Windows host: the start command on Linux. It runs Netzlaufwerk.exe (beside this
' exe) with the user's switches in an AppDomain whose base is the program's folder, so that
' Netzlaufwerk.exe is the entry assembly, after installing there the patches for what Mono lacks.
Module Host

    Function Main(args As String()) As Integer
        Dim folder = AppDomain.CurrentDomain.BaseDirectory
        Dim setup As New AppDomainSetup With {.ApplicationBase = folder, .ConfigurationFile = Path.Combine(folder, "Netzlaufwerk.exe.config")}
        Dim domain = AppDomain.CreateDomain("Netzlaufwerk", Nothing, setup)
        domain.DoCallBack(AddressOf Patches.Install)
        Return domain.ExecuteAssembly(Path.Combine(folder, "Netzlaufwerk.exe"), args)
    End Function

End Module
