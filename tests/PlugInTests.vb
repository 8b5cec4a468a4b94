Imports System.Reflection
Imports DeploymentLib
Imports DeploymentHost
Imports Xunit

Public Class PlugInTests

    ''' <summary>A child object of a managed collection that takes part in the build.</summary>
    Private Class ChildClient
        Implements IVsdManagedObject, IVsdMsiBuildClient
        ''' <summary>
        ''' These record what the collection manager hands over through SetCollection, so the tests
        ''' can check the key and collection the child was given.
        ''' </summary>
        Public Collection As VsdManagedCollection
        Public Key As String
        ''' <summary>
        ''' This records the build manager passed to Link, to prove that the plug-in forwards its
        ''' own argument rather than another object.
        ''' </summary>
        Public LinkedWith As VsdMsiBuildManager

        Public Sub GetCollection(ByRef Collection As VsdManagedCollection, ByRef Key As String) Implements IVsdManagedObject.GetCollection
            Collection = Me.Collection
            Key = Me.Key
        End Sub

        Public Sub SetCollection(ByVal Collection As VsdManagedCollection, ByVal Key As String) Implements IVsdManagedObject.SetCollection
            Me.Collection = Collection
            Me.Key = Key
        End Sub

        Public Sub ClearCollection() Implements IVsdManagedObject.ClearCollection
            SetCollection(Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' This is left empty because only Link is checked.
        ''' </summary>
        Public Sub Build(ByVal MsiBuildManager As VsdMsiBuildManager, ByVal PackageManager As Object) Implements IVsdMsiBuildClient.Build
        End Sub

        Public Sub Link(ByVal MsiBuildManager As VsdMsiBuildManager, ByVal PackageManager As Object) Implements IVsdMsiBuildClient.Link
            LinkedWith = MsiBuildManager
        End Sub
    End Class

    <Fact>
    Public Sub HostSeesThePlugInThroughItsContract()
        Dim site As New PlugInSite
        ' The test is typed as the interface, so the host's contract is what is checked, not the
        ' class's public members.
        Dim client As IVsdPlugInClient = New FxMdacPlugIn
        client.SetPlugInSite(site)
        Assert.Same(site, client.PlugInSite)
        ' The type name is fixed to "FxMdacProperties", and the plug-in reports no dependencies.
        Assert.Equal("FxMdacProperties", client.Type.Name)
        Assert.Null(client.Dependencies)
    End Sub

    <Fact>
    Public Sub CollectionManagerHandsTheKeyToTheObjectAndClearsIt()
        Dim collection As New VsdManagedCollectionClass
        ' AddObject calls SetCollection on the child with this collection and the key.
        ' GetKeyofObject reads the key back through the child's GetCollection, and RemoveObject
        ' clears it, so the key then reads as Nothing.
        Dim manager As New PlugInCollectionManager(collection)
        Dim child As New ChildClient
        manager.AddObject("child", child)
        Assert.Same(collection, child.Collection)
        Assert.Equal("child", manager.GetKeyofObject(child))
        manager.RemoveObject(child)
        Assert.Null(child.Collection)
        Assert.Null(manager.GetKeyofObject(child))
    End Sub

    <Fact>
    Public Sub ObjectChangesArePassedOnToTheSite()
        Dim site As New PlugInSite
        Dim plugIn As New FxMdacPlugIn
        Dim bContinue As Boolean = False
        ' With no site set, both calls return without error, and bContinue stays False.
        plugIn.FireOnBeforeObjectChange("file", 1, True, bContinue)
        plugIn.FireOnAfterObjectChange("file", 1)
        Assert.False(bContinue)

        plugIn.SetPlugInSite(site)
        ' Once a site is set, each call reaches the site with the same object, ID and rollback
        ' flag. The site records the before and after calls in that order.
        plugIn.FireOnBeforeObjectChange("file", 2, True, bContinue)
        plugIn.FireOnAfterObjectChange("file", 3)
        Assert.Equal(2, site.ObjectChanges.Count)
        Dim before As ObjectChange = site.ObjectChanges(0)
        Assert.Equal("file", before.EventObject)
        Assert.Equal(2, before.ID)
        Assert.True(before.Rollback)
        Assert.False(before.After)
        Assert.Equal(3, site.ObjectChanges(1).ID)
        Assert.True(site.ObjectChanges(1).After)
    End Sub

    <Fact>
    Public Sub LinkReachesEachChildBuildClient()
        Dim plugIn As New FxMdacPlugIn
        ' The host fills the plug-in's collection; the collection hands each child its key.
        Dim collection As VsdManagedCollection = GetType(FxMdacPlugIn).GetField("m_collection", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(plugIn)
        ' m_collection is read by name through reflection just above, so renaming that field in
        ' FxMdacPlugIn fails this test only at run time.
        Dim child As New ChildClient
        ' Add goes through the collection manager the plug-in gave its collection, and that
        ' manager calls SetCollection on the child; this is how the child gets its key.
        collection.Add("child", child)
        Assert.Equal("child", child.Key)

        Dim buildManager As New VsdMsiBuildManager
        ' Link walks the plug-in's collection and calls Link on each child that is a build client,
        ' passing the same build manager.
        plugIn.Link(buildManager, Nothing)
        Assert.Same(buildManager, child.LinkedWith)
    End Sub

End Class
