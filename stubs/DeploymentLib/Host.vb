' Stand-in for the deployment host's side: the plain objects that the host hands a plug-in. Each keeps
' what it is given and told, and returns it.
Imports DeploymentLib
Imports DeployPluginsLib

Namespace DeploymentHost

    ''' <summary>The project's site: its plug-ins by name, and each build error and object change it is told of.</summary>
    Public Class PlugInSite
        Implements IVsdPlugInSite, IVsdDeployable, IVsdDeployableBuildFireEvent, IVsdObjectChangeFireEvent

        Public ReadOnly Property PlugIns() As VsdManagedCollection = New VsdManagedCollectionClass Implements IVsdDeployable.PlugIns
        Public ReadOnly BuildErrors As New List(Of BuildError)
        Public ReadOnly ObjectChanges As New List(Of ObjectChange)

        Public Sub FireOnBuildError(ByVal Item As Object, ByVal PlugIn As Object, ByVal Line As Integer, ByVal Column As Integer,
                                    ByVal Priority As VSTASKPRIORITY, ByVal Description As String, ByVal ErrorCode As Integer,
                                    ByRef Cancel As Boolean) Implements IVsdDeployableBuildFireEvent.FireOnBuildError
            BuildErrors.Add(New BuildError With {.Priority = Priority, .Message = Description, .Code = ErrorCode})
        End Sub

        Public Sub FireOnBeforeObjectChange(ByVal EventObject As Object, ByVal ID As Integer, ByVal Rollback As Boolean, ByRef [Continue] As Boolean) Implements IVsdObjectChangeFireEvent.FireOnBeforeObjectChange
            ObjectChanges.Add(New ObjectChange With {.EventObject = EventObject, .ID = ID, .Rollback = Rollback})
        End Sub

        Public Sub FireOnAfterObjectChange(ByVal EventObject As Object, ByVal ID As Integer) Implements IVsdObjectChangeFireEvent.FireOnAfterObjectChange
            ObjectChanges.Add(New ObjectChange With {.EventObject = EventObject, .ID = ID, .After = True})
        End Sub
    End Class

    Public Class BuildError
        Public Priority As VSTASKPRIORITY
        Public Message As String
        Public Code As Integer
    End Class

    Public Class ObjectChange
        Public EventObject As Object
        Public ID As Integer
        Public Rollback As Boolean
        Public After As Boolean
    End Class

    Public Class MsiBootstrapperPlugIn
        Implements IVsdMsiBootstrapperPlugIn
        Public Property IncludeBootstrapper() As vsdBootStrapperType Implements IVsdMsiBootstrapperPlugIn.IncludeBootstrapper
    End Class

    ''' <summary>The project's launch conditions, in the order given.</summary>
    Public Class LaunchConditionPlugIn
        Implements IVsdLaunchConditionPlugIn
        Public ReadOnly Property Items() As IEnumerable Implements IVsdLaunchConditionPlugIn.Items

        Public Sub New(ByVal ParamArray Conditions() As Object)
            Items = Conditions
        End Sub
    End Class

    Public Class LaunchCondition
        Implements IVsdLaunchCondition
        Public ReadOnly Property Condition() As String Implements IVsdLaunchCondition.Condition

        Public Sub New(ByVal Condition As String)
            Me.Condition = Condition
        End Sub
    End Class

    ''' <summary>A .NET Framework launch condition.</summary>
    Public Class FXLaunchCondition
        Implements IVsdFXLaunchCondition
    End Class

    Public Class ProductPlugIn
        Implements IVsdProductPlugIn
        Public ReadOnly Property ProductName() As String Implements IVsdProductPlugIn.ProductName

        Public Sub New(ByVal ProductName As String)
            Me.ProductName = ProductName
        End Sub
    End Class

End Namespace
