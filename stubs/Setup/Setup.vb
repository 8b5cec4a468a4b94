' Stand-in for the plug-in's own setup: for one language ID, given as the argument, it sets LangID in
' the plug-in's registry key and lays out the plug-in folder for that language with the string table
' and placeholders for the bootstrapper redistributables, which cannot be had here.
Imports Microsoft.Win32
Imports FxMdacPlugIn.FxMdacPlugIn

Public Module PlugInSetup

    Sub Main(ByVal args() As String)
        Console.WriteLine(Install(CInt(args(0))))
    End Sub

    ''' <summary>Returns the plug-in folder for the language.</summary>
    Public Function Install(ByVal LangId As Integer) As String
        ' The key name is written as the plug-in opens it, so that Mono's registry serves both from
        ' one key and the plug-in sees each change.
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\\JalroNo\\FxMdacPlugin")
            key.SetValue("LangID", LangId)
        End Using
        Dim folder As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) _
                               & PLUGIN_FOLDER & CStr(LangId) & "\"
        IO.Directory.CreateDirectory(folder)
        ' A string table that the plug-in has open in this process is in use, and only a changed one is copied.
        Dim stringTable As Byte() = IO.File.ReadAllBytes(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FxMdacPlugin.resources"))
        If Not (IO.File.Exists(folder & "FxMdacPlugin.resources") AndAlso IO.File.ReadAllBytes(folder & "FxMdacPlugin.resources").SequenceEqual(stringTable)) Then
            IO.File.WriteAllBytes(folder & "FxMdacPlugin.resources", stringTable)
        End If
        For Each sFileName As String In {SETUP_EXE, CONFIG_INI, DOTNETFX_EXE, LANGPACK_EXE, MDAC_EXE}
            IO.File.WriteAllText(folder & sFileName, "Placeholder for the bootstrapper redistributable " & sFileName & vbCrLf)
        Next
        Return folder
    End Function

End Module
