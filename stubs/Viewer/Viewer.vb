' Stand-in for notepad.exe and HH.EXE (the Windows HTML help viewer): shows what it was asked to
' open, a text file's content or, for a help topic, the topic it was given.
Module Viewer

    Sub Main(args As String())
        Dim request = String.Join(" ", args)
        Dim file = args.LastOrDefault()
        Dim content = If(file IsNot Nothing AndAlso IO.File.Exists(file), IO.File.ReadAllText(file), request)
        Using window As New Form With {.Text = Path.GetFileName(Environment.GetCommandLineArgs()(0)) & " - " & request, .Width = 700, .Height = 450}
            window.Controls.Add(New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill, .Text = content})
            Application.Run(window)
        End Using
    End Sub

End Module
