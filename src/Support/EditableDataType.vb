Imports System.ComponentModel

Namespace Support
''' <summary>
''' Record with two snapshots: the loaded data (from the last Load or Save) and the state at
''' BeginEdit. Dirty means the record no longer Equals the loaded snapshot, is new, or has a dirty
''' child collection.
''' </summary>
Public MustInherit Class EditableDataType
    Inherits DataType
    Implements IEditableObject

    Public Event DirtyChanged(ByVal isDirty As Boolean)
#Region "  Snapshot Storage  "

    Private _editing As Boolean

    Protected _isDirtyRecord As Boolean

    Protected _originalDataPreCurrentEdit As Object
    Protected _originallyLoadedData As Object = Nothing

    Protected MustOverride Sub RestoreOriginalValues(ByVal obj As Object)

    Protected Sub SaveOriginalValues()
        ' We always want a current edit snapshot
        _originalDataPreCurrentEdit = Me.Clone()

        ' We need to snapshot off initial values if we don't already have a loaded data versin
        If _originallyLoadedData Is Nothing Then
            ' A record that was never loaded uses its state at the first edit as the loaded
            ' baseline.
            Me.StoreLoadedData(_originalDataPreCurrentEdit)
        End If
    End Sub

    Protected Sub ClearOriginalValues()
        _originalDataPreCurrentEdit = Nothing

        ' Dirty is decided by Equals against the loaded snapshot, so an Equals override must
        ' compare every value that is saved.
        SetDirtyFlag(Not Me.Equals(_originallyLoadedData))
    End Sub

    Protected ReadOnly Property LoadedData As Object
        Get
            Return _originallyLoadedData
        End Get
    End Property

#End Region

    Private Sub SetEditFlag(ByVal isInEdit As Boolean)
        If _editing <> isInEdit Then
            _editing = isInEdit
        End If
    End Sub

    Private Sub SetDirtyFlag(ByVal isDirty As Boolean)
        ' If any child collections are dirty then force the dirty check to true so that we can create item as dirty
        If isDirty = False AndAlso Me.AreChildCollectionsDirty Then
            isDirty = True
        End If

        If _isDirtyRecord <> isDirty Then
            _isDirtyRecord = isDirty

            ' This notification is suppressed while in edit. EndEdit clears the edit flag only
            ' after this runs, so there it only raises DirtyChanged.
            Me.NotifyPropertyChanged("IsDirty")

            RaiseEvent DirtyChanged(_isDirtyRecord)
        End If
    End Sub

    Protected NotOverridable Overrides Sub SetNewFlag(ByVal isNew As Boolean)
        MyBase.SetNewFlag(isNew)

        ' Marking a record new makes it dirty; clearing the new flag leaves dirty unchanged.
        If isNew = True Then
            Me.SetDirtyFlag(True)
        End If
    End Sub

    Protected Friend Sub StoreLoadedData()
        _originallyLoadedData = Me.Clone()
    End Sub

    Protected Friend Sub StoreLoadedData(ByVal loadedData As Object)
        _originallyLoadedData = loadedData
    End Sub

    Public Sub RevertToDataPreCurrentEdit() ' NOTE: This will cause a "dirty" check on the record and children.
        Me.RestoreOriginalValues(_originalDataPreCurrentEdit)

        ' When reverting to the pre current edit data a dirty check IS forced on the record
        Me.SetDirtyFlag(Not Me.Equals(_originallyLoadedData))
    End Sub

    Public Sub RevertToLoadedData() ' NOTE: This will cause a "clean" status on the record and children.
        Me.RestoreOriginalValues(_originallyLoadedData)

        ' When reverting to the loaded data, the record is clean - no need to force a dirty check.
        Me.SetDirtyFlag(False)
    End Sub

    Public NotOverridable Overrides Sub Load()
        MyBase.Load()

        'The loaded data stores the clone of the object after it has loaded.
        Me.StoreLoadedData(Me.Clone)
    End Sub

    Public NotOverridable Overrides Sub Save(ByVal existingTransaction As SqlClient.SqlTransaction)
        MyBase.Save(existingTransaction)

        ' All Persist (save/create/delete) operations require a loaded data refresh
        Dim afterSaveData As Object = Me.Clone

        ' Both snapshots now refer to the same clone, so a later CancelEdit or RevertToLoadedData
        ' returns to the saved state.
        Me.StoreLoadedData(afterSaveData)
        _originalDataPreCurrentEdit = afterSaveData

        ' When saving the data row, the dirty flag is ALWYS cleared - even if we failed to save (create).  This
        ' does mean you can have dirty invalid objects in a collection so being extra careful with code flow
        ' is reccomended.
        Me.SetDirtyFlag(False)
    End Sub

#Region "  IsDirty  "

    <[ReadOnly](True)>
    Public NotOverridable Overrides ReadOnly Property IsDirty() As Boolean
        Get
            ' Child collections are only checked when the record is neither flagged dirty nor new.
            Return If(_isDirtyRecord OrElse Me.IsNew = True, True, Me.AreChildCollectionsDirty)
        End Get
    End Property

#End Region

#Region "  Edit Support  "

    <[ReadOnly](True)>
    Public ReadOnly Property IsInEdit() As Boolean
        Get
            Return _editing
        End Get
    End Property

    Public Sub BeginEdit() Implements System.ComponentModel.IEditableObject.BeginEdit
        ' Nested BeginEdit calls are ignored, so the snapshot is the state at the first call.
        If Me.IsInEdit = False Then
            Me.SaveOriginalValues()
            Me.SetEditFlag(True)
        End If
    End Sub

    Public Sub CancelEdit() Implements System.ComponentModel.IEditableObject.CancelEdit
        If Me.IsInEdit = True Then
            Me.RevertToDataPreCurrentEdit()
        End If

        ' Outside an edit this only makes sure the edit flag is off; no values are restored.
        Me.SetEditFlag(False)
    End Sub

#End Region

#Region "  Property Change Support  "

    Public Shadows Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)

    Protected Overloads Sub NotifyPropertyChanged(propertyName As String)
        'We should not raise the property changed event when InEdit.
        If Me.IsInEdit = False Then
            MyBase.NotifyPropertyChanged(propertyName)
        End If
    End Sub

#End Region

    Public Sub EndEdit() Implements IEditableObject.EndEdit
        If Me.IsInEdit = True Then
            ' Keeps the edited values, drops the pre-edit snapshot and recomputes dirty.
            Me.ClearOriginalValues()
        End If

        Me.SetEditFlag(False)
    End Sub

    Public MustOverride Overloads Function Equals(ByVal obj As Object) As Boolean

    Protected Sub InternalCollection_ListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)
        'Required function to listen to each child collection's IsDirty property to properly reflect 
        '<ParentType>.IsDirty property for CheckDirty().  Passed up to UI.

        If e IsNot Nothing AndAlso e.PropertyDescriptor IsNot Nothing AndAlso e.PropertyDescriptor.Name = "IsDirty" Then
            Me.NotifyPropertyChanged("IsDirty")
        End If
    End Sub
End Class
End Namespace
