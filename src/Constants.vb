Option Strict Off
Option Explicit On

''' <summary>
''' The constants of the plug-in: string table keys, bootstrapper file names, language IDs and the
''' section and keys of Settings.ini.
''' </summary>
Partial Public Class FxMdacPlugIn

#Region "String table keys"
    ''' <summary>
    ''' These are looked up in the string table FxMdacPlugin.resources, which the setup copies into
    ''' each language folder; the value of each key is the same text as its constant name.
    ''' </summary>
    Public Const PREFIX_ALL_ERRORS As String = "PREFIX_ALL_ERRORS"
    Public Const LANGUAGEID_NOT_SUPPORTED As String = "LANGUAGEID_NOT_SUPPORTED"
    Public Const SETUPEXE_NOT_FOUND As String = "SETUPEXE_NOT_FOUND"
    Public Const CONFIGINI_NOT_FOUND As String = "CONFIGINI_NOT_FOUND"
    Public Const DOTNETFXEXE_NOT_FOUND As String = "DOTNETFXEXE_NOT_FOUND"
    Public Const LANGPACKEXE_NOT_FOUND As String = "LANGPACKEXE_NOT_FOUND"
    Public Const MDACEXE_NOT_FOUND As String = "MDACEXE_NOT_FOUND"
#End Region

#Region "Bootstrapper files"
    ' The plug-in's folder under Program Files; each language has its own subfolder.
    Public Const PLUGIN_FOLDER As String = "\JalroNo\FxMdacPlugin\"
    ''' <summary>
    ''' The setup writes all five of these into the Program Files folder &amp; PLUGIN_FOLDER &amp;
    ''' language ID &amp; "\". Each build test that copies anything finds setup.exe and config.ini
    ''' in the output folder, and the other three only when their part is bootstrapped.
    ''' </summary>
    Public Const SETUP_EXE As String = "setup.exe"
    Public Const CONFIG_INI As String = "config.ini"
    Public Const DOTNETFX_EXE As String = "dotnetfx.exe"
    Public Const LANGPACK_EXE As String = "langpack.exe"
    Public Const MDAC_EXE As String = "mdac_typ.exe"
#End Region

#Region "Language IDs and error codes"
    ''' <summary>
    ''' These are Windows locale IDs. In the build tests, a plug-in language of 1033 copies no
    ''' langpack.exe and writes no BootstrapLangPack, while 1031 adds both.
    ''' </summary>
    Public Const LANG_ENGLISH As Integer = 1033
    Public Const LANG_TRADITIONAL_CHINESE As Integer = 1028
    Public Const LANG_SIMPLIFIED_CHINESE As Integer = 2052
    ' E_FAIL
    Public Const GENERAL_FAILURE As Integer = &H80004005
#End Region

#Region "Settings.ini"
    ''' <summary>
    ''' Settings.ini holds only this section. BuildTests expects the keys in the order Msi,
    ''' ProductName, MdacVersion, BootstrapFx, FxInstallerPath, LanguageID, then the LangPack pair
    ''' for 1031 but not for 1033, then BootstrapMdac and, only when it is true, MdacInstallerPath.
    ''' </summary>
    Public Const BOOTSTRAP_SECTION As String = "Bootstrap"
    Public Const MSI_PATH As String = "Msi"
    Public Const PRODUCT_NAME As String = "ProductName"
    Public Const MDAC_VERSION As String = "MdacVersion"
    Public Const BOOTSTRAP_FX As String = "BootstrapFx"
    Public Const FX_INSTALLER_PATH As String = "FxInstallerPath"
    Public Const LANGUAGE_ID As String = "LanguageID"
    Public Const BOOTSTRAP_LANGPACK As String = "BootstrapLangPack"
    Public Const LANGPACK_INSTALLER_PATH As String = "LangPackInstallerPath"
    Public Const BOOTSTRAP_MDAC As String = "BootstrapMdac"
    Public Const MDAC_INSTALLER_PATH As String = "MdacInstallerPath"
    ''' <summary>
    ''' When the product name is "", ProductName reads "the application" in Settings.ini.
    ''' MdacVersion reads 2.7 in both configured build tests, with and without an MDACSEARCH
    ''' condition.
    ''' </summary>
    Public Const DEFAULT_PRODUCT_NAME As String = "the application"
    Public Const DEFAULT_MDAC_VERSION As String = "2.7"
    Public Const ERROR_WRITING As String = "Error writing "
#End Region

End Class
