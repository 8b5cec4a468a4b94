Option Strict Off
Option Explicit On
Imports DeploymentLib

''' <summary>
''' The three GUIDs below form the COM identity of this class; changing any of them registers a
''' different class, interface and event set.
''' </summary>
<ComClass(PlugInCollectionManager.ClassId, PlugInCollectionManager.InterfaceId, PlugInCollectionManager.EventsId)> _
Public Class PlugInCollectionManager
    Implements DeploymentLib.IVsdCollectionManager
    '
    ' This class, when set as the CollectionManager of a managed collection, automatically
    '       updates the object with the new key.  Override this class to implement your
    '       enhancements;  such as having the CollectionManager set as the owner of the
    '       collection.
    '
    'the clsid of the class
    Public Const ClassId As String = "1A615AB2-95C0-4d4e-8BC9-32F62341347F"
    'the clsid of the interface
    Public Const InterfaceId As String = "F6789D8A-2139-4536-A26C-A600D2B136FD"
    'event clsid
    Public Const EventsId As String = "C14E3F44-F7E2-4388-83F9-C825D5BF224B"


    '
    ' The following are the member variables.
    '
    ' The encapsulated VsdManagedCollection object.
    Protected m_collection As VsdManagedCollection

    ' Required public constructor
    Public Sub New()

    End Sub

    ' Constructor overload which initializes m_collection to Collection.
    Public Sub New(ByVal Collection As VsdManagedCollection)
        ' Objects added later are attached to this collection. After the parameterless constructor
        ' it stays Nothing, and AddObject then hands Nothing to each object.
        m_collection = Collection
    End Sub

    '
    ' The following procedures provide the default implementations of the Vsd
    '       CollectionManager interface.
    ' Override these when you want to provide your own functionality.
    '

    ' Returns the key for the specified object.
    Public Overridable Function GetKeyofObject(ByVal obj As Object) As String Implements IVsdCollectionManager.GetKeyofObject
        Dim c As VsdManagedCollection
        Dim managedObject As IVsdManagedObject
        Dim sKey As String

        ' CType throws InvalidCastException when obj does not implement IVsdManagedObject; the
        ' same holds in AddObject and RemoveObject.
        managedObject = CType(obj, IVsdManagedObject)
        ' The key is read back from the object itself; the collection returned in c is not used.
        managedObject.GetCollection(c, sKey)

        GetKeyofObject = sKey
    End Function

    ' Adds the specified object with the specified key to the collection.
    Public Overridable Sub AddObject(ByVal Key As String, ByVal obj As Object) Implements IVsdCollectionManager.AddObject
        Dim managedObject As IVsdManagedObject

        managedObject = CType(obj, IVsdManagedObject)
        ' The collection and key are handed to the object, which is where GetKeyofObject later
        ' reads the key from.
        managedObject.SetCollection(m_collection, Key)
    End Sub

    ' Removes the specified object from the collection.
    Public Overridable Sub RemoveObject(ByVal obj As Object) Implements IVsdCollectionManager.RemoveObject
        Dim managedObject As IVsdManagedObject

        ' Only the object's side is cleared; m_collection itself is not touched here.
        managedObject = CType(obj, IVsdManagedObject)
        'Clear the collection reference in the object.
        managedObject.ClearCollection()
    End Sub

End Class
