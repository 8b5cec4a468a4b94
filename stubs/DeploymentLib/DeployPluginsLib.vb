' Stand-in for the deployment host's type library DeployPluginsLib, which cannot be had here: only the
' types and members that the plug-in calls, with shapes worked out from its calls.

Namespace DeployPluginsLib

    Public Enum vsdBootStrapperType
        vsdBootStrapperMandatory
        vsdBootStrapperAutodetect
    End Enum

    Public Interface IVsdMsiBootstrapperPlugIn
        Property IncludeBootstrapper() As vsdBootStrapperType
    End Interface

    Public Interface IVsdLaunchConditionPlugIn
        ReadOnly Property Items() As IEnumerable
    End Interface

    Public Interface IVsdLaunchCondition
        ReadOnly Property Condition() As String
    End Interface

    Public Interface IVsdFXLaunchCondition
    End Interface

    Public Interface IVsdProductPlugIn
        ReadOnly Property ProductName() As String
    End Interface

End Namespace
