Namespace Support
Public MustInherit Class EditableCollection(Of T As EditableDataType)
    Inherits Collection(Of T)

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Every item gets a DirtyChanged handler, but the collection is only marked dirty once, after
    ''' the loop, if at least one item was already dirty.
    ''' </summary>
    Public Sub New(list As List(Of T))
        MyBase.New(list)

        Dim isInitiallyDirty As Boolean = False

        For Each targetitem As T In list
            If isInitiallyDirty = False AndAlso targetitem.IsDirty = True Then
                isInitiallyDirty = True
            End If

            AddHandler targetitem.DirtyChanged, AddressOf HandleItemDirtyChanged
        Next

        If isInitiallyDirty = True Then
            SetDirty(True)
        End If
    End Sub

    ''' <summary>
    ''' Unlike AddNewCore, this hooks the item but does not mark the collection dirty; that only
    ''' happens if the item later reports a change.
    ''' </summary>
    Public Overloads Sub Add(ByVal targetItem As T)
        AddHandler targetItem.DirtyChanged, AddressOf HandleItemDirtyChanged

        MyBase.Add(targetItem)
    End Sub

    Protected Overrides Function AddNewCore() As Object
        Dim targetItem As T = DirectCast(MyBase.AddNewCore, T)

        AddHandler targetItem.DirtyChanged, AddressOf HandleItemDirtyChanged

        SetDirty(True)

        Return targetItem
    End Function

    Public NotOverridable Overrides Sub CancelChanges()
        ' New items are dropped from Items, and their handler is removed first so they no longer
        ' affect this collection; existing items go back to their loaded data.
        Dim itemsToRemove As List(Of T) = Me.GetChanges()

        SyncLock itemsToRemove
            For Each targetItem As T In itemsToRemove
                If targetItem.IsNew = True Then
                    RemoveHandler targetItem.DirtyChanged, AddressOf HandleItemDirtyChanged

                    Me.Items.RemoveAt(Me.Items.IndexOf(targetItem))
                Else
                    targetItem.RevertToLoadedData()
                End If
            Next
        End SyncLock

        ' After cancelling, the collection is always clean. Removing through Items raises no
        ' ListChanged event, so one Reset follows.
        SetDirty(False)
        Me.OnListChanged(_resetEvent)
    End Sub

    Private Sub HandleItemDirtyChanged(ByVal isDirtyStatus As Boolean)
        ' If this collection is dirty (or becoming dirty), there's no need to 
        ' test the child list (probably the most expensive part of the dirty check)
        ' It's important to note that this handles the New flag.  This has the
        ' child item flag the parent collection appropriately (not just new items)

        If isDirtyStatus <> Me.IsDirty Then
            ' One item turning clean does not make the collection clean, because others may still
            ' be dirty. A full check decides, and nothing is raised if the state is unchanged.
            If isDirtyStatus = False Then
                isDirtyStatus = Me.ForceDirtyCheck()

                If isDirtyStatus = Me.IsDirty Then
                    Exit Sub
                End If
            End If

            SetDirty(isDirtyStatus)
        End If
    End Sub
End Class
End Namespace
