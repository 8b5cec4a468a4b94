' Stand-in for the deployment host's type library DeploymentLib, which cannot be had here: only the
' types and members that the plug-in calls, with shapes worked out from its calls.

Namespace DeploymentLib

    ''' <summary>
    ''' Apart from the plain VsdMsiBuildManager record, the interfaces here are bare shapes.
    ''' VsdManagedCollectionClass is the type that acts: it keeps objects by key, in the order they
    ''' were added, in an OrderedDictionary. Once SetCollectionManager has been called, it passes
    ''' each added object to that manager's AddObject. A duplicate key throws in the dictionary's
    ''' Add before the manager is told. The owner given to SetOwner is only stored.
    ''' </summary>
    Public Interface IVsdPlugInSite
    End Interface

    Public Interface IVsdPlugInType
        ReadOnly Property Name() As String
        ReadOnly Property DisplayName() As String
        ReadOnly Property LargeIcon() As Integer
        ReadOnly Property SmallIcon() As Integer
        ReadOnly Property HelpFile() As String
        ReadOnly Property HelpID() As Integer
    End Interface

    Public Interface IVsdPlugInClient
        Sub Close()
        Sub SetPlugInSite(ByVal Site As IVsdPlugInSite)
        ReadOnly Property PlugInSite() As IVsdPlugInSite
        ReadOnly Property Dependencies() As Object
        ReadOnly Property [Type]() As IVsdPlugInType
    End Interface

    ''' <summary>What the host hands each build client: the MSI's language and output file.</summary>
    Public Class VsdMsiBuildManager
        Public Property LanguageID As Integer
        Public Property OutputFilename As String
    End Class

    Public Interface IVsdMsiBuildClient
        Sub Build(ByVal MsiBuildManager As VsdMsiBuildManager, ByVal PackageManager As Object)
        Sub Link(ByVal MsiBuildManager As VsdMsiBuildManager, ByVal PackageManager As Object)
    End Interface

    Public Interface IVsdObjectChangeFireEvent
        Sub FireOnBeforeObjectChange(ByVal EventObject As Object, ByVal ID As Integer, ByVal Rollback As Boolean, ByRef [Continue] As Boolean)
        Sub FireOnAfterObjectChange(ByVal EventObject As Object, ByVal ID As Integer)
    End Interface

    Public Interface IVsdCollectionManager
        Function GetKeyofObject(ByVal obj As Object) As String
        Sub AddObject(ByVal Key As String, ByVal obj As Object)
        Sub RemoveObject(ByVal obj As Object)
    End Interface

    Public Interface IVsdManagedObject
        Sub GetCollection(ByRef Collection As VsdManagedCollection, ByRef Key As String)
        Sub SetCollection(ByVal Collection As VsdManagedCollection, ByVal Key As String)
        Sub ClearCollection()
    End Interface

    Public Interface VsdManagedCollection
        ReadOnly Property Keys() As ICollection
        ReadOnly Property Item(ByVal Key As String) As Object
        Sub Add(ByVal Key As String, ByVal obj As Object)
        Sub SetCollectionManager(ByVal Manager As IVsdCollectionManager)
        Sub SetOwner(ByVal Owner As Object)
    End Interface

    ''' <summary>
    ''' A keyed store; Add hands each new object to the collection manager, when one is set.
    ''' </summary>
    Public Class VsdManagedCollectionClass
        Implements VsdManagedCollection

        Private ReadOnly m_items As New Specialized.OrderedDictionary
        Private m_manager As IVsdCollectionManager
        Private m_owner As Object

        Public ReadOnly Property Keys() As ICollection Implements VsdManagedCollection.Keys
            Get
                Return m_items.Keys
            End Get
        End Property

        Public ReadOnly Property Item(ByVal Key As String) As Object Implements VsdManagedCollection.Item
            Get
                Return m_items(Key)
            End Get
        End Property

        Public Sub Add(ByVal Key As String, ByVal obj As Object) Implements VsdManagedCollection.Add
            m_items.Add(Key, obj)
            If m_manager IsNot Nothing Then m_manager.AddObject(Key, obj)
        End Sub

        Public Sub SetCollectionManager(ByVal Manager As IVsdCollectionManager) Implements VsdManagedCollection.SetCollectionManager
            m_manager = Manager
        End Sub

        Public Sub SetOwner(ByVal Owner As Object) Implements VsdManagedCollection.SetOwner
            m_owner = Owner
        End Sub
    End Class

    Public Interface IVsdDeployable
        ReadOnly Property PlugIns() As VsdManagedCollection
    End Interface

    Public Enum VSTASKPRIORITY
        TP_LOW
        TP_HIGH
    End Enum

    Public Interface IVsdDeployableBuildFireEvent
        Sub FireOnBuildError(ByVal Item As Object, ByVal PlugIn As Object, ByVal Line As Integer, ByVal Column As Integer,
                             ByVal Priority As VSTASKPRIORITY, ByVal Description As String, ByVal ErrorCode As Integer,
                             ByRef Cancel As Boolean)
    End Interface

End Namespace
