' Stand-in for Visual Studio, not Visual Studio: a project's item events, and a project item for one file.
Public Class ItemEvents
    Public Event ItemRenamed As _dispProjectItemsEvents_ItemRenamedEventHandler
    Public Event ItemRemoved As _dispProjectItemsEvents_ItemRemovedEventHandler
    Public ReadOnly Property Face As Object = Forwarder.Face(Me, GetType(ProjectItemsEvents))

    Public Sub Rename(item As Object, oldName As String)
        RaiseEvent ItemRenamed(item, oldName)
    End Sub

    Public Sub Remove(item As Object)
        RaiseEvent ItemRemoved(item)
    End Sub
End Class

Public Class Item
    Public ReadOnly Path As String
    Public ReadOnly Property Face As Object = Forwarder.Face(Me, GetType(ProjectItem))
    Public ReadOnly Property FileCount As Short = 1

    Public Sub New(path As String)
        Me.Path = path
    End Sub

    ''' <summary>
    ''' The index is ignored here; in Visual Studio it picks one of the item's files.
    ''' </summary>
    Public ReadOnly Property FileNames(index As Short) As String
        Get
            Return Path
        End Get
    End Property
End Class
