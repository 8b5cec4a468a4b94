Imports Xunit

Public Class IniFileTests

    <Fact>
    Public Sub WritesReplacesReadsAndRemovesKeys()
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(folder)
        ' Paths come in Windows form, as the plug-in builds them.
        Dim ini As New Ini.IniFile((folder & "/Settings.ini").Replace("/", "\"))

        ini.IniWriteValue("Bootstrap", "Msi", "Setup.msi")
        ' This adds a second section after [Bootstrap]. ProductName, written next, still lands
        ' inside [Bootstrap] ahead of [Other], as the file check shows.
        ini.IniWriteValue("Other", "Key", "kept")
        ini.IniWriteValue("Bootstrap", "ProductName", "My App")
        ' Section and key names match without regard to case. This replaces Msi in place and keeps
        ' the first spelling, so the file still reads [Bootstrap] and Msi=New.msi.
        ini.IniWriteValue("bootstrap", "msi", "New.msi")
        Assert.Equal("New.msi", ini.IniReadValue("Bootstrap", "Msi"))
        Assert.Equal("kept", ini.IniReadValue("Other", "Key"))
        ' A missing key and a missing section both read as "".
        Assert.Equal("", ini.IniReadValue("Bootstrap", "Missing"))
        Assert.Equal("", ini.IniReadValue("Missing", "Msi"))
        Assert.Equal("[Bootstrap]" & vbCrLf & "Msi=New.msi" & vbCrLf & "ProductName=My App" & vbCrLf &
                     "[Other]" & vbCrLf & "Key=kept" & vbCrLf, IO.File.ReadAllText(folder & "/Settings.ini"))

        ' A Nothing value removes just that key and leaves ProductName in the section.
        ini.IniWriteValue("Bootstrap", "Msi", Nothing)
        Assert.Equal("", ini.IniReadValue("Bootstrap", "Msi"))
        Assert.Equal("My App", ini.IniReadValue("Bootstrap", "ProductName"))
        ' A Nothing key removes the whole section, header included, leaving only [Other].
        ini.IniWriteValue("Bootstrap", Nothing, Nothing)
        Assert.Equal("[Other]" & vbCrLf & "Key=kept" & vbCrLf, IO.File.ReadAllText(folder & "/Settings.ini"))
    End Sub

End Class
