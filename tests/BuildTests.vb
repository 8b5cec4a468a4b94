Imports Microsoft.Win32
Imports DeploymentLib
Imports DeployPluginsLib
Imports DeploymentHost
Imports Setup
Imports Xunit

''' <summary>
''' Builds through FxMdacPlugIn as the host does, on the plug-in folder and registry value that the setup
''' stand-in lays out. They share both, so they stay in one class and run one after another.
''' </summary>
Public Class BuildTests

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test writes into its own random temp
    ''' folder and never sees another test's output files.
    ''' </summary>
    Private ReadOnly m_output As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    ''' <summary>
    ''' The plug-in switches this to Autodetect after a configured build, and the object is reused
    ''' by every Build call in one test. A later Build therefore starts from whatever the plug-in
    ''' left here, unless the test sets it back first.
    ''' </summary>
    Private ReadOnly m_bootstrapper As New MsiBootstrapperPlugIn With {.IncludeBootstrapper = vsdBootStrapperType.vsdBootStrapperMandatory}
    Private m_site As PlugInSite

    ''' <summary>
    ''' A fresh site per call keeps BuildErrors from an earlier Build in the same test out of the
    ''' next assertion. The output folder and the bootstrapper object are not reset.
    ''' </summary>
    Private Sub Build(ByVal MsiLangId As Integer, ByVal ProductName As String, ByVal ParamArray Conditions() As Object)
        IO.Directory.CreateDirectory(m_output)
        m_site = New PlugInSite
        m_site.PlugIns.Add("MsiBootstrapper", m_bootstrapper)
        m_site.PlugIns.Add("LaunchCondition", New LaunchConditionPlugIn(Conditions))
        m_site.PlugIns.Add("Product", New ProductPlugIn(ProductName))
        Dim plugIn As New FxMdacPlugIn
        plugIn.SetPlugInSite(m_site)
        ' The host hands the output path in Windows form.
        plugIn.Build(New VsdMsiBuildManager With {.LanguageID = MsiLangId, .OutputFilename = (m_output & "/Setup.msi").Replace("/", "\")}, Nothing)
    End Sub

    ''' <summary>
    ''' Ordinal order puts uppercase before lowercase, so "Settings.ini" (S is 0x53) comes before
    ''' "config.ini" (c is 0x63). That is why Settings.ini leads every expected list.
    ''' </summary>
    Private Function OutputFiles() As String
        Return String.Join(" ", IO.Directory.GetFiles(m_output).Select(Function(f) IO.Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal))
    End Function

    ''' <summary>
    ''' Each CRLF becomes a space, so the whole file compares as one line; the final CRLF leaves the
    ''' trailing space seen in the expected strings.
    ''' </summary>
    Private Function Settings() As String
        Return IO.File.ReadAllText(m_output & "/Settings.ini").Replace(vbCrLf, " ")
    End Function

    <Fact>
    Public Sub EnglishFxBootstrapsTheFramework()
        ' Install sets LangID in the registry and lays out the language folder. Every test calls
        ' it first, so the LangID value deleted in MissingLangIdIsAHighPriorityError is restored
        ' whatever order the tests run in.
        PlugInSetup.Install(1033)
        Build(1033, "My App", New FXLaunchCondition)
        Assert.Empty(m_site.BuildErrors)
        Assert.Equal("Settings.ini config.ini dotnetfx.exe setup.exe", OutputFiles())
        Assert.Equal("[Bootstrap] Msi=Setup.msi ProductName=My App MdacVersion=2.7 BootstrapFx=true FxInstallerPath= LanguageID=1033 BootstrapMdac=false ", Settings())
        ' A configured build leaves the bootstrapper on Autodetect.
        Assert.Equal(vsdBootStrapperType.vsdBootStrapperAutodetect, m_bootstrapper.IncludeBootstrapper)
    End Sub

    <Fact>
    Public Sub OtherLanguageBootstrapsTheLanguagePackAndMdac()
        PlugInSetup.Install(1031)
        ' MDACSEARCH counts wherever it stands among the conditions.
        Build(1031, "", New LaunchCondition("VersionNT>=500"), New FXLaunchCondition, New LaunchCondition("mdacsearch>=""2.7"""))
        Assert.Empty(m_site.BuildErrors)
        ' For 1031, the language pack is added next to the framework. The MDACSEARCH condition,
        ' though last, brings in mdac_typ.exe.
        Assert.Equal("Settings.ini config.ini dotnetfx.exe langpack.exe mdac_typ.exe setup.exe", OutputFiles())
        Assert.Equal("[Bootstrap] Msi=Setup.msi ProductName=the application MdacVersion=2.7 BootstrapFx=true FxInstallerPath= LanguageID=1031 " &
                     "BootstrapLangPack=true LangPackInstallerPath= BootstrapMdac=true MdacInstallerPath= ", Settings())
    End Sub

    <Fact>
    Public Sub NothingIsConfiguredWithoutMandatoryOrADependency()
        PlugInSetup.Install(1033)
        m_bootstrapper.IncludeBootstrapper = vsdBootStrapperType.vsdBootStrapperAutodetect
        ' Autodetect stops the plug-in even though both an FX and an MDACSEARCH condition are
        ' present.
        Build(1033, "My App", New FXLaunchCondition, New LaunchCondition("MDACSEARCH>=""2.7"""))
        Assert.Equal("", OutputFiles())

        m_bootstrapper.IncludeBootstrapper = vsdBootStrapperType.vsdBootStrapperMandatory
        ' Mandatory alone is not enough either: there is no FX condition, and "MDAC" is not an
        ' MDACSEARCH condition, so nothing is written and the setting stays Mandatory.
        Build(1033, "My App", New LaunchCondition("VersionNT>=500"), New LaunchCondition("MDAC"))
        Assert.Equal("", OutputFiles())
        Assert.Equal(vsdBootStrapperType.vsdBootStrapperMandatory, m_bootstrapper.IncludeBootstrapper)
    End Sub

    <Fact>
    Public Sub MissingBootstrapperFileIsAHighPriorityError()
        Dim folder As String = PlugInSetup.Install(1033)
        ' setup.exe and config.ini are still copied (439), but Settings.ini is not written. The
        ' error message carries the full path in the language folder.
        IO.File.Delete(folder & FxMdacPlugIn.MDAC_EXE)
        Build(1033, "My App", New LaunchCondition("MDACSEARCH>=""2.7"""))
        Dim e As BuildError = Assert.Single(m_site.BuildErrors)
        Assert.Equal(VSTASKPRIORITY.TP_HIGH, e.Priority)
        Assert.Equal(FxMdacPlugIn.GENERAL_FAILURE, e.Code)
        Assert.Equal("FxMdac plug-in: The MDAC redistributable " & folder & "mdac_typ.exe was not found.", e.Message)
        Assert.Equal("config.ini setup.exe", OutputFiles())
    End Sub

    <Fact>
    Public Sub OtherMsiLanguageIsALowPriorityError()
        PlugInSetup.Install(1033)
        ' The plug-in's language from the registry wins over the MSI's. Settings.ini is still
        ' written and no langpack.exe is copied, and the mismatch is only a low-priority error.
        Build(1031, "My App", New FXLaunchCondition)
        Dim e As BuildError = Assert.Single(m_site.BuildErrors)
        Assert.Equal(VSTASKPRIORITY.TP_LOW, e.Priority)
        Assert.Equal("The MSI's language ID 1031 differs from the plug-in's language; the bootstrapper is configured for the plug-in's language.", e.Message)
        Assert.Equal("Settings.ini config.ini dotnetfx.exe setup.exe", OutputFiles())
    End Sub

    <Fact>
    Public Sub MissingLangIdIsAHighPriorityError()
        PlugInSetup.Install(1033)
        ' With LangID gone, the build reports a single high-priority error and writes no file at
        ' all.
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\\JalroNo\\FxMdacPlugin", True)
            key.DeleteValue("LangID")
        End Using
        Build(1033, "My App", New FXLaunchCondition)
        Assert.Equal(VSTASKPRIORITY.TP_HIGH, Assert.Single(m_site.BuildErrors).Priority)
        Assert.Equal("", OutputFiles())
    End Sub

End Class
