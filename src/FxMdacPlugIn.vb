Option Strict Off
Option Explicit On

Imports DeploymentLib
Imports Microsoft.Win32
Imports DeployPluginsLib
Imports System.Threading

''' <summary>
''' <para>
''' This plug-in is a subset of the bootstrapper depedency wizard
''' plug-in, <b>MsiBootStrapperPlugIn</b>.    This plug-in reads 
''' the launch conditions to configure the bootstrapper for the .Net Framework, Fx language packs and MDAC.
''' The MsiPlugin, provided by DeployPlugins.dll property page is used
''' to configure the bootstrapper
''' </para>
''' </summary>
''' 
<Microsoft.VisualBasic.ComClassAttribute("F5581051-3409-46f1-80E8-3DE6E76DC9A0", "9D7CAD66-8EF2-4c17-9160-4D6461A3356B", "0160A509-A284-4726-8DF0-84CD266FDD17")> _
Partial Public Class FxMdacPlugIn
    Implements IVsdPlugInClient,
			   IVsdPlugInType,
			   IVsdMsiBuildClient,
			   IVsdObjectChangeFireEvent

#Region "Non shared variables"
    Private m_collection As VsdManagedCollection
    Private m_rm As System.Resources.ResourceManager
    Private m_sPrefix As String
    Private m_iLastError As Integer
    ''' <summary>
    ''' Stays Nothing until the host calls SetPlugInSite. The dependency checks, error reporting and
    ''' product lookup all cast it, so the site must be set before Build.
    ''' </summary>
    Private m_plugInSite As IVsdPlugInSite = Nothing
#End Region

    Public Sub New()
        ' The call to VsdManagedCollectionClass() creates the default instance
        '       of a managed collection object, which is used as the m_collection
        '       member variable.  The PlugInCollectionManager is set to the m_collection
        '       CollectionManager member variable.
        m_collection = New VsdManagedCollectionClass
        Dim pcm As PlugInCollectionManager = _
           New PlugInCollectionManager(m_collection)
        m_collection.SetCollectionManager(pcm)
        'Sets the owner to this object.
        m_collection.SetOwner(Me)
    End Sub

    Public Overridable Sub Close() Implements IVsdPlugInClient.Close
    End Sub

    Public Overridable Sub SetPlugInSite(ByVal Site As IVsdPlugInSite) Implements IVsdPlugInClient.SetPlugInSite
        m_plugInSite = Site
    End Sub

    Public ReadOnly Property PlugInSite() As IVsdPlugInSite Implements IVsdPlugInClient.PlugInSite
        Get
            PlugInSite = m_plugInSite
        End Get
    End Property

    Public ReadOnly Property Dependencies() As Object Implements IVsdPlugInClient.Dependencies
        '
        ' The object being returned has a special significance;
        ' The component must return a managed collection of other
        '       types that are required for this plug-in to function
        '       properly.
        ' DeploymentSvc will look at this collection of plug-in descriptions
        '       and automatically load any plug-ins that do not already exist.
        ' For example; If this plug-in is contained in a Windows Installer
        '       project and requires the use of the MSI plug-in,
        '       you would return the MSI plug-in description as a dependency.
        '       The returned collection must be a Managed Collections 
        '       implementing the Key property and utilizing the IVsdManagedObject
        '       interface.
        '
        Get
            Dependencies = Nothing 'no dependencies
        End Get
    End Property

    Public ReadOnly Property [Type]() As IVsdPlugInType Implements IVsdPlugInClient.Type
        Get
            [Type] = Me
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IVsdPlugInType.Name
        Get
            Name = "FxMdacProperties"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IVsdPlugInType.DisplayName
        Get
            DisplayName = "FxMdac Properties"
        End Get
    End Property

    Public ReadOnly Property LargeIcon() As Integer Implements IVsdPlugInType.LargeIcon
        Get
            LargeIcon = 0
        End Get
    End Property

    Public ReadOnly Property SmallIcon() As Integer Implements IVsdPlugInType.SmallIcon
        Get
            SmallIcon = 0
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IVsdPlugInType.HelpFile
        Get
			HelpFile = ""
        End Get
    End Property

    Public ReadOnly Property HelpID() As Integer Implements IVsdPlugInType.HelpID
        Get
            HelpID = 0
        End Get
    End Property


    '
    ' Allows plug-in to pass the event back to the Object Manager.  When there is an Error set
    '       Continue to False to rollback all the changes.
    '
    Public Overridable Sub FireOnBeforeObjectChange(ByVal EventObject As Object, _
                                                    ByVal ID As Integer, _
                                                    ByVal Rollback As Boolean, _
                                                    ByRef [Continue] As Boolean) Implements DeploymentLib.IVsdObjectChangeFireEvent.FireOnBeforeObjectChange

        ' Without a site, or with one that does not implement the interface, the event is dropped
        ' and [Continue] keeps the caller's value.
        If Not m_plugInSite Is Nothing Then
            If TypeOf m_plugInSite Is DeploymentLib.IVsdObjectChangeFireEvent Then
                DirectCast(m_plugInSite, DeploymentLib.IVsdObjectChangeFireEvent).FireOnBeforeObjectChange(EventObject, ID, Rollback, [Continue])
            End If
        End If
    End Sub

    '
    ' Allows plug-in to pass the notification back to the Object Manager after an object completes a change
    '       of the type specified in ID has occurred.
    '
    Public Overridable Sub FireOnAfterObjectChange(ByVal EventObject As Object, _
                                                ByVal ID As Integer) Implements DeploymentLib.IVsdObjectChangeFireEvent.FireOnAfterObjectChange

        If Not m_plugInSite Is Nothing Then
            If TypeOf m_plugInSite Is DeploymentLib.IVsdObjectChangeFireEvent Then
                DirectCast(m_plugInSite, DeploymentLib.IVsdObjectChangeFireEvent).FireOnAfterObjectChange(EventObject, ID)
            End If
        End If
    End Sub
    '
    ' For plug-ins that require a second pass on the data.
    '
    Public Overridable Sub Link(ByVal MsiBuildManager As VsdMsiBuildManager, _
                                ByVal PackageManager As Object) Implements DeploymentLib.IVsdMsiBuildClient.Link
        '
        ' If you have child objects that require a link, for example:
        '       MyCollection.Item("someitem").PlugIns.Item("MyLinkPlugIn").
        '
        '
        Dim aobj As Object
        ' Only children implementing IVsdMsiBuildClient take part; an empty collection makes this
        ' a no-op.
        For Each aKey As String In m_collection.Keys
            aobj = m_collection.Item(aKey)
            If TypeOf aobj Is IVsdMsiBuildClient Then
                Dim build As IVsdMsiBuildClient = DirectCast(aobj, IVsdMsiBuildClient)
                build.Link(MsiBuildManager, PackageManager)
            End If
        Next
    End Sub

    ' Check the BootStrapper object component dependency.
    Private Function HasWinInstallerDependency(ByVal bHasFxDependency As Boolean, ByVal bBootstrapMdac As Boolean) As Boolean
        HasWinInstallerDependency = False
        ' The cast throws if the site is missing or not an IVsdDeployable; Build's Catch reports
        ' it.
        Dim deployable As IVsdDeployable = DirectCast(m_plugInSite, IVsdDeployable)
        Dim oPlugIn As Object = deployable.PlugIns.Item("MsiBootstrapper")
        Dim msiBootstrapper As IVsdMsiBootstrapperPlugIn = DirectCast(oPlugIn, IVsdMsiBootstrapperPlugIn)
        ' Returns True only when the bootstrapper is Mandatory. Any other setting returns False,
        ' and Build then copies and writes nothing.
        If (msiBootstrapper.IncludeBootstrapper = vsdBootStrapperType.vsdBootStrapperMandatory) Then
            If bHasFxDependency = True Or bBootstrapMdac = True Then
                ' With an FX or MDAC dependency, the project's Mandatory setting is switched to
                ' Autodetect as a side effect.
                msiBootstrapper.IncludeBootstrapper = vsdBootStrapperType.vsdBootStrapperAutodetect
            End If
            Return True
        End If
    End Function

    ' Check the Launch conditions for the framework condition.
    Private Function HasFxDependency() As Boolean
        HasFxDependency = False
        Dim deployable As IVsdDeployable = DirectCast(m_plugInSite, IVsdDeployable)
        Dim oPlugIn As Object = deployable.PlugIns.Item("LaunchCondition")
        Dim launchConditions As IVsdLaunchConditionPlugIn = DirectCast(oPlugIn, IVsdLaunchConditionPlugIn)
        ' The launchconditions plug-in has a collection which
        '       contains the actual launch conditions.
        Dim oEnum As System.Collections.IEnumerator = _
            launchConditions.Items.GetEnumerator()
        Dim oCondition As IVsdFXLaunchCondition = Nothing
        ' The result is True if any launch condition implements IVsdFXLaunchCondition; enumeration
        ' still runs to the end.
        While (oEnum.MoveNext())
            If oCondition Is Nothing Then
                If TypeOf oEnum.Current Is IVsdFXLaunchCondition Then
                    oCondition = DirectCast(oEnum.Current, IVsdFXLaunchCondition)
                    If Not oCondition Is Nothing Then
                        HasFxDependency = True
                        ' Resetting oCondition lets the following items be checked.
                        oCondition = Nothing
                    End If
                End If
            End If
        End While
    End Function

    ' Check the Launch conditions for the mdac condition.
    Private Function HasMdacDependency() As Boolean
        HasMdacDependency = False
        Dim deployable As IVsdDeployable = DirectCast(m_plugInSite, IVsdDeployable)
        Dim oPlugIn As Object = deployable.PlugIns.Item("LaunchCondition")
        Dim launchConditions As IVsdLaunchConditionPlugIn = DirectCast(oPlugIn, IVsdLaunchConditionPlugIn)
        ' The launchconditions plug-in has a collection which
        '       contains the actual launch conditions.
        Dim oEnum As System.Collections.IEnumerator = _
            launchConditions.Items.GetEnumerator()
        Dim oCondition As IVsdLaunchCondition = Nothing
        Dim sCondition As String
        While (oEnum.MoveNext())
            If oCondition Is Nothing Then
                If TypeOf oEnum.Current Is IVsdLaunchCondition Then
                    oCondition = DirectCast(oEnum.Current, IVsdLaunchCondition)
                    If Not oCondition Is Nothing Then
                        sCondition = oCondition.Condition
                        If Not sCondition = "" Then
                            ' A condition counts as MDAC when its first 10 characters equal
                            ' MDACSEARCH, ignoring case; empty conditions and those under 10
                            ' characters never match.
                            If sCondition.Length >= 10 Then
                                sCondition = sCondition.Substring(0, 10)
                                If String.Compare(sCondition, "MDACSEARCH", True) = 0 Then
                                    HasMdacDependency = True
                                End If
                            End If
                        End If
                        ' Resetting oCondition lets the following items be checked.
                        oCondition = Nothing
                    End If
                End If
            End If
        End While
    End Function

    ' Get Language ID from the registry
    Private Function GetRegLangId() As Integer
        Dim sRegKey As String = "Software\\JalroNo\\FxMdacPlugin"
        GetRegLangId = 0
        Dim rk As RegistryKey = Registry.LocalMachine.OpenSubKey(sRegKey, False)
        ' A missing LangID value falls back to "0"; a non-numeric value makes Convert.ToInt32
        ' throw.
        GetRegLangId = Convert.ToInt32(rk.GetValue("LangID", "0"))
        rk.Close()
    End Function

    '
    ' Provides the main entry point for most plug-ins.
    '
    Public Overridable Sub Build(ByVal MsiBuildManager As VsdMsiBuildManager, ByVal PackageManager As Object) Implements DeploymentLib.IVsdMsiBuildClient.Build
        Try
            Dim bCreateIniFile As Boolean = False
            Dim bBootstrapFramework As Boolean = False
            Dim bHasFxDependency As Boolean = False
            Dim bInstallAttempted As Boolean = False
            Dim bHasMdacDependency As Boolean = False
            Dim iMSILangId, iRegLangId As Integer
            iRegLangId = GetRegLangId()
            ' Chinese IDs keep their full culture. Both share the two-letter name "zh", so
            ' reducing them would lose traditional versus simplified.
            If iRegLangId = LANG_TRADITIONAL_CHINESE _
                    Or iRegLangId = LANG_SIMPLIFIED_CHINESE Then
                Thread.CurrentThread.CurrentUICulture = _
                    New System.Globalization.CultureInfo(iRegLangId, True)
            Else
                Dim culture As System.Globalization.CultureInfo = _
                    New System.Globalization.CultureInfo(iRegLangId, True)
                ' Other IDs are reduced to the neutral language, e.g. 1033 gives "en", so
                ' resources are looked up by language only.
                Dim cultureAbriviation As String = culture.TwoLetterISOLanguageName
                Thread.CurrentThread.CurrentUICulture = _
                   New System.Globalization.CultureInfo(cultureAbriviation, True)
            End If

            ' The registry language picks one folder for both the resources and the bootstrapper
            ' files, e.g. 1033 gives a path ending in "1033\". ConfigureBootstrapper builds the
            ' same path and the two must stay in step.
            Dim sBootstrapFilesPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) _
                                                & PLUGIN_FOLDER & CStr(iRegLangId) & "\"
            m_rm = _
            System.Resources.ResourceManager.CreateFileBasedResourceManager _
            ("FxMdacPlugin", sBootstrapFilesPath, Nothing)
            ' The prefix is loaded early for the Catch below. A failure before this line reports
            ' the message with whatever prefix an earlier build left, or none.
            m_sPrefix = m_rm.GetString(PREFIX_ALL_ERRORS)
            iMSILangId = MsiBuildManager.LanguageID

            'Ensure that there is a WindowsInstaller dependency available 
            bHasFxDependency = HasFxDependency()
            bHasMdacDependency = HasMdacDependency()
            ' Nothing is copied or written unless the bootstrapper was set to Mandatory.
            bCreateIniFile = HasWinInstallerDependency(bHasFxDependency, bHasMdacDependency)
            If bCreateIniFile Then
                If bCreateIniFile And bHasFxDependency Then
                    bBootstrapFramework = True
                    bInstallAttempted = True
                End If
                If bHasMdacDependency Then
                    bInstallAttempted = True
                End If
                If (bInstallAttempted) Then
                    ' A mismatch between the MSI language and the registry language is only a
                    ' low-priority entry. ReportBuildError only reports it, so files are still
                    ' configured for the registry language.
                    If iMSILangId <> iRegLangId Then
                        Dim sError As String = m_rm.GetString(LANGUAGEID_NOT_SUPPORTED)
                        sError = sError.Replace("%1", iMSILangId.ToString)
                        m_iLastError = GENERAL_FAILURE
                        ReportBuildError(sError, VSTASKPRIORITY.TP_LOW)
                    End If
                End If
                ConfigureBootstrapper(iRegLangId, bBootstrapFramework, bHasMdacDependency, MsiBuildManager)
            End If
        Catch e As Exception
            ' Every failure ends here as one high-priority build error, including a missing file
            ' from CopyFile or an INI error.
            Dim sError As String = m_sPrefix & e.Message()
            ReportBuildError(sError, VSTASKPRIORITY.TP_HIGH)
        End Try
    End Sub
    'Reports the error to the project through the plug-in site, so it shows
    'up as a build error entry for the plug-in.
    Private Sub ReportBuildError(ByVal sLocalizedErrMsg As String, _
                                        ByVal oPriority As VSTASKPRIORITY)

        Dim bCancel As Boolean = False
        Dim iLine As Integer = -1
        ' The reported code is whatever m_iLastError holds, so callers set it first.
        Dim iError As Integer = m_iLastError
        Dim iColumn As Integer = 1

        '
        ' This is how the plug-in fires any error back to the project.
        ' Setting bCancel to True will halt the compilation process, by default,
        '       any tasks with a TP_HIGH will do this.
        Dim ev As IVsdDeployableBuildFireEvent = _
               DirectCast(m_plugInSite, IVsdDeployableBuildFireEvent)
        ' The cast throws if the site does not implement IVsdDeployableBuildFireEvent. Called from
        ' Build's Catch, that exception leaves Build.
        ev.FireOnBuildError(Nothing, _
                            Me, _
                            iLine, _
                            iColumn, _
                            oPriority, _
                            sLocalizedErrMsg, _
                            iError, _
                            bCancel)
    End Sub

    ' Copy necessary files to the MSI output directory
    Private Sub ConfigureBootstrapper(ByVal iLangId As Integer, _
                                    ByVal bBootstrapFramework As Boolean, _
                                     ByVal bBootstrapMdac As Boolean, _
                                     ByRef MsiBuildManager As VsdMsiBuildManager)
        ' With neither flag set, nothing is copied and no Settings.ini is written.
        If bBootstrapFramework Or bBootstrapMdac Then
            Dim sBootstrapFilesPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) _
                                                & PLUGIN_FOLDER & CStr(iLangId) & "\"
            'Get Base path for Bootstrapper
            Dim sOutputFileName As String
            sOutputFileName = MsiBuildManager.OutputFilename
            ' This is the output directory without a trailing backslash, e.g. "C:\out\Setup.msi"
            ' gives "C:\out". An output name with no backslash makes Substring throw.
            Dim sBootStrapperPath As String = sOutputFileName.Substring(0, sOutputFileName.LastIndexOf("\"))

            'Copy setup.exe and config.ini... they are mandatory
            CopyFile(sBootstrapFilesPath, sBootStrapperPath, SETUP_EXE, SETUPEXE_NOT_FOUND)
            ' setup.exe and config.ini are copied first. Any missing file throws, which stops the
            ' later copies and Settings.ini.
            CopyFile(sBootstrapFilesPath, sBootStrapperPath, CONFIG_INI, CONFIGINI_NOT_FOUND)

            'Only bootstrap fx if requested and if not already on user's computer.
            If bBootstrapFramework Then
                CopyFile(sBootstrapFilesPath, sBootStrapperPath, DOTNETFX_EXE, DOTNETFXEXE_NOT_FOUND)
                ' The language pack is copied only for non-English. CreateIniFile applies the same
                ' test to its INI entries, so keep the two in step.
                If iLangId <> LANG_ENGLISH Then
                    CopyFile(sBootstrapFilesPath, sBootStrapperPath, LANGPACK_EXE, LANGPACKEXE_NOT_FOUND)
                End If
            End If

            'Only Install Mdac if required and if the target machine doesnt 
            ' have it.
            If bBootstrapMdac Then
                CopyFile(sBootstrapFilesPath, sBootStrapperPath, MDAC_EXE, MDACEXE_NOT_FOUND)
            End If

            ' Written last, so Settings.ini exists only when every required file was copied.
            CreateIniFile(sBootStrapperPath, bBootstrapFramework, bBootstrapMdac, MsiBuildManager)
        End If
    End Sub

    ' Copies a bootstrapper file from the plug-in folder to the MSI build output directory
    Private Sub CopyFile(ByVal sSourceDir As String, ByVal sDestinationDir As String, ByVal sFileName As String, ByVal sErrorMsgIfFails As String)
        ' sSourceDir must end in "\" and sDestinationDir must not; ConfigureBootstrapper builds
        ' both that way.
        Dim sSourceFullPath As String = sSourceDir & sFileName
        Dim sDestinationFullPath As String = sDestinationDir & "\" & sFileName
        'temp variable for getting error messages.
        Dim sError As String
        If Not (System.IO.File.Exists(sSourceFullPath)) Then
            'if the file was not found, stop bootstrapping
            sError = m_rm.GetString(sErrorMsgIfFails)
            ' "%1" in the resource message is replaced with the full path of the missing file.
            sError = sError.Replace("%1", sSourceFullPath)
            m_iLastError = GENERAL_FAILURE
            Throw New Exception(sError)
        Else
            'copy the file since it exists
            FileCopy(sSourceFullPath, sDestinationFullPath)

        End If

    End Sub

    ' Create and write to the INI file
    Private Sub CreateIniFile(ByVal sDestinationDir As String, _
                              ByVal bBootstrapFramework As Boolean, _
                              ByVal bBootstrapMdac As Boolean, _
                              ByVal MsiBuildManager As VsdMsiBuildManager)
        Dim sIniPath As String
        Try
            'Create full path to Settings.ini file.
            sIniPath = sDestinationDir & "\Settings.ini"

            Dim oIniFile As Ini.IniFile = New Ini.IniFile(sIniPath)

            'Get the MSI file name from the build output file name
            Dim sMsiFileName As String
            sMsiFileName = MsiBuildManager.OutputFilename
            ' Keeps only the file name, e.g. "C:\out\Setup.msi" gives "Setup.msi", the installer
            ' that sits beside Settings.ini.
            sMsiFileName = sMsiFileName.Substring(sMsiFileName.LastIndexOf("\") + 1)
            oIniFile.IniWriteValue(BOOTSTRAP_SECTION, MSI_PATH, sMsiFileName)

            'Save the product name if there is any to be had.
            'Find product name
            Dim sProductName As String
            Try
                Dim deployable As IVsdDeployable = DirectCast(m_plugInSite, IVsdDeployable)
                Dim oPlugIn As Object = deployable.PlugIns.Item("Product")
                Dim product As IVsdProductPlugIn = DirectCast(oPlugIn, IVsdProductPlugIn)
                sProductName = product.ProductName()
            Catch ex As Exception
            End Try
            ' A failed product lookup is swallowed and leaves sProductName Nothing, which equals
            ' "" in VB, so the default name is used.
            If sProductName = "" Then
                sProductName = DEFAULT_PRODUCT_NAME
            End If

            oIniFile.IniWriteValue(BOOTSTRAP_SECTION, PRODUCT_NAME, sProductName)

            oIniFile.IniWriteValue(BOOTSTRAP_SECTION, MDAC_VERSION, DEFAULT_MDAC_VERSION)

            If bBootstrapFramework Then
                oIniFile.IniWriteValue(BOOTSTRAP_SECTION, BOOTSTRAP_FX, "true")
                oIniFile.IniWriteValue(BOOTSTRAP_SECTION, FX_INSTALLER_PATH, "")
                '--
                ' It should be the language ID of the language-specific
                '   bootstrapper to include, so we read it from the
                '   registry here.
                '--
                Dim iRegLangId As Integer = GetRegLangId()
                oIniFile.IniWriteValue(BOOTSTRAP_SECTION, LANGUAGE_ID, iRegLangId.ToString())

                ' For English, no language pack keys are written at all, not even "false".
                If iRegLangId <> LANG_ENGLISH Then
                    oIniFile.IniWriteValue(BOOTSTRAP_SECTION, BOOTSTRAP_LANGPACK, "true")
                    oIniFile.IniWriteValue(BOOTSTRAP_SECTION, LANGPACK_INSTALLER_PATH, "")
                End If
            Else
                oIniFile.IniWriteValue(BOOTSTRAP_SECTION, BOOTSTRAP_FX, "false")
            End If
            If bBootstrapMdac Then
                oIniFile.IniWriteValue(BOOTSTRAP_SECTION, BOOTSTRAP_MDAC, "true")
                oIniFile.IniWriteValue(BOOTSTRAP_SECTION, MDAC_INSTALLER_PATH, "")
            Else
                oIniFile.IniWriteValue(BOOTSTRAP_SECTION, BOOTSTRAP_MDAC, "false")
            End If
        Catch e As Exception
            m_iLastError = GENERAL_FAILURE
            ' Any error here is wrapped with ERROR_WRITING and the INI path, and Build reports it
            ' as a high-priority error.
            Throw New Exception(ERROR_WRITING & sIniPath & vbCrLf & e.Message)
        End Try
    End Sub
End Class
