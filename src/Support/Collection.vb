Imports System.ComponentModel

Namespace Support


''' <summary>
''' Bindable list of records that keeps one collection-level IsDirty flag and raises
''' PropertyChanged("IsDirty") when that flag flips. Save and Delete run over the items inside one
''' database transaction.
''' </summary>
Public MustInherit Class Collection(Of T As DataType)
    Inherits BindingList(Of T)
    Implements ICloneable, INotifyPropertyChanged


    Protected _resetEvent As ListChangedEventArgs
    Private _isDirty As Boolean

#Region "Constructors"
    Public Sub New()
        _resetEvent = New ListChangedEventArgs(ListChangedType.Reset, -1)
        _isDirty = False

    End Sub

    Public Sub New(ByVal list As List(Of T))
        ' The BindingList constructor wraps the given list rather than copying it, so later
        ' changes to this collection also show up in the caller's list.
        MyBase.New(list)

        _resetEvent = New ListChangedEventArgs(ListChangedType.Reset, -1)
        _isDirty = False
    End Sub
#End Region

#Region "Add"

    ''' <summary>
    ''' Add a  new Object of T to the collection.
    ''' This hides BindingList{T}.Add()
    ''' We hide the base class's Add because we do not Save the new object.  We make the ASSUMPTION
    ''' that the calling function will Save it when it wants to.
    ''' </summary>
    ''' <param name="theItem"></param>
    Public Overloads Sub Add(ByVal theItem As T)
        ' This hides BindingList.Add only for callers typed as this class. A call through a base
        ' or interface reference skips the dirty check below. The list-changed handler ignores
        ' ItemAdded, so the flag has to be set here.
        MyBase.Add(theItem)
        If (theItem.IsDirty = True) Then
            Me.SetDirty(True)
        End If
    End Sub

#End Region

#Region "Find"

    ''' <summary>
    ''' Return a boolean flag describing if the FindCore method is
    ''' readily available .
    ''' This is an sealed override of BindingList{T}.SearchingCore
    ''' </summary>
    Protected NotOverridable Overrides ReadOnly Property SupportsSearchingCore() As Boolean
        Get
            ' Returning True lets BindingSource.Find route to FindCore.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Searching support for the binding list .
    ''' Since we override this method using the BindingList will 
    '''             let us use the right hand  Methods in BindingSource
    '''              like
    '''               int intIndex = Me.customerBindingSource.Find("PrimaryKey", 1234
    '''               It is easier to say {}
    '''               int intIndex = FindIndexByPrimaryKey(1234)
    ''' </summary>
    ''' <param name="prop">Property to search on </param>
    ''' <param name="key">Value being searched for </param>
    ''' <returns>Index of the search key found</returns>
    Protected NotOverridable Overrides Function FindCore(ByVal prop As PropertyDescriptor, _
                                                   ByVal key As Object) As Integer
        ' Linear scan that returns the first match. Equals compares boxed values by type, so an
        ' Integer key of 5 does not match a Long property value of 5.
        Dim count As Integer = Me.Count

        For i As Integer = 0 To count - 1
            Dim item As T = MyBase.Item(i)
            If (Object.Equals(prop.GetValue(item), key) = True) Then
                Return i
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Find a strongly typed object by passing it a primary key
    ''' </summary>
    ''' <param name="primaryKeyId">a Primary Key</param>
    ''' <returns>Strongly typed object</returns>
    Public Function FindItemByPrimaryKey(ByVal primaryKeyId As Integer) As T
        ' Nothing means no item has that key.
        Dim index As Integer = FindIndexByPrimaryKey(primaryKeyId)
        If (index = -1) Then
            Return Nothing
        Else
            Return MyBase.Item(index)
        End If
    End Function


    ''' <summary>
    ''' Find a strongly typed object by passing it a primary key
    ''' This could also be done by using the BindingSource.Find method the
    '''        BindingSource.Sort has to be set to "PrimaryKey ASC"
    '''        Otherwise it won't find the item as "PrimaryKey" is an integer
    ''' </summary>
    ''' <param name="primaryKeyId">a Primary Key</param>
    ''' <returns>Strongly typed object</returns>
    Public Function FindIndexByPrimaryKey(ByVal primaryKeyId As Integer) As Integer
        ' Locks the same inner list as ForceDirtyCheck, GetChanges and Delete. With duplicate keys
        ' only the lowest index is returned.
        SyncLock Me.Items
            For i As Integer = 0 To Me.Items.Count - 1
                If (Me.Items(i).PrimaryKey = primaryKeyId) Then
                    Return i
                End If
            Next
        End SyncLock
        Return -1
    End Function

#End Region

#Region "Dirty Collection Elements"

    ''' <summary>
    ''' Turns off the new flag (on) of one of our items that has just been
    ''' canceled. This is an sealed override of BindingList{T}.CancelNew()
    ''' </summary>
    ''' <param name="itemIndex">Index of us one who's new status is being canceled</param>

    Public NotOverridable Overrides Sub CancelNew(ByVal itemIndex As Integer)
        ' The base call removes the pending new item. The flag is then rebuilt from the remaining
        ' items, since that item may have been the only new one. The Reset event refreshes bound
        ' controls and is ignored by the list-changed handler.
        MyBase.CancelNew(itemIndex)
        Me.SetDirty(Me.ForceDirtyCheck)
        Me.OnListChanged(_resetEvent)
    End Sub

    ''' <summary>
    ''' Marks this object as dirty, setting the IsDirty property and firing a NotifyPropertyChanged
    ''' </summary>
    Protected Sub SetDirty(ByVal dirtyFlag As Boolean)
        ' PropertyChanged is raised only when the value actually flips, so repeated calls stay
        ' quiet.
        If (dirtyFlag <> _isDirty) Then
            _isDirty = dirtyFlag
            Me.NotifyPropertyChanged("IsDirty")
        End If
    End Sub


    ''' <summary>
    ''' Sets/Resets the  dirty flag by looking at all the children of our collection
    ''' </summary>
    ''' <returns>Boolean  if any item is dirty </returns>
    Protected Function ForceDirtyCheck() As Boolean

        SyncLock Me.Items

            For Each item As T In Me.Items

                ' A new item counts even when it reports clean, because DataType suppresses
                ' property notifications while a record is new. An empty list gives False.
                If (item.IsDirty OrElse item.IsNew) Then
                    Return True
                End If
            Next
        End SyncLock

        Return False
    End Function

    ''' <summary>
    ''' Flag indicating if any items or sub collections are dirty
    ''' This flag is query able from the Presentation layer.
    ''' </summary>
    <System.ComponentModel.ReadOnly(True)> _
    Public ReadOnly Property IsDirty() As Boolean
        Get
            Return _isDirty
        End Get
    End Property

    ''' <summary>
    ''' Returns a list of changed items since the last save call.
    ''' </summary>
    ''' <returns>A Generic List of T objects.</returns>
    Protected Function GetChanges() As List(Of T)
        ' Snapshot of the same item references, so callers can change Items while walking it.
        Dim li As New List(Of T)

        SyncLock Me.Items
            For Each item As T In Me.Items
                If (item.IsDirty OrElse item.IsNew) Then
                    li.Add(item)
                End If
            Next
        End SyncLock

        Return li

    End Function

    ''' <summary>
    ''' Cancels all changes made to the entity.
    ''' </summary>
    ''' <remarks>Note this currently gets rid of new objects because we lose the
    ''' reference to the obebject on a Reset.  CancelChanges should be called before saves.
    ''' </remarks>
    Public Overridable Sub CancelChanges()
        Dim li As List(Of T)
        li = GetChanges()
        SyncLock li
            For Each item As T In li
                If (item.IsNew = True) Then
                    ' Only new items are removed, and edited existing items keep their values.
                    ' Removing through Items raises no ListChanged event, so one Reset follows.
                    Me.Items.RemoveAt(Me.Items.IndexOf(item))
                End If
            Next
        End SyncLock

        Me.SetDirty(Me.ForceDirtyCheck())
        Me.OnListChanged(_resetEvent)
    End Sub

#End Region

#Region "Delete/Save/Clone/Save"

    ''' <summary>
    ''' Deletes all elements inside of a collection that also should be deleted.
    ''' </summary>
    ''' <remarks>
    ''' Child objects may also need to be deleted and that logic is generally handled by 
    ''' the collection's parent who should know to call the collection's DeleteChildren function
    ''' before or after the parent is deleted.
    ''' </remarks>
    Public Overridable Sub Delete()
        Delete(Nothing)
    End Sub

    ''' <summary>
    ''' Every item is deleted, not only changed ones. If any delete throws, the commit is skipped,
    ''' the exception propagates, and the list and flag stay as they were.
    ''' </summary>
    Public Overridable Sub Delete(ByVal existingTransaction As SqlClient.SqlTransaction)
        SyncLock Me.Items
            Using dataLayer As New DataAccess.SqlDataAccessLayer()
                dataLayer.CreateConnection(DataAccess.DatabaseHelper.GetConnectionString(), existingTransaction)
                dataLayer.BeginTransaction()

                For Each Item As T In Me.Items
                    Item.Delete(dataLayer.Transaction)
                Next

                dataLayer.CommitTransaction()
            End Using
        End SyncLock

        ' Cleared only after the commit. Clear raises a Reset so bound controls refresh.
        Me.Clear()
        Me.SetDirty(False)
    End Sub

    ''' <summary>
    ''' Returns a clone of the object
    ''' </summary>
    ''' <returns>A clone of the object</returns>

    Public Overridable Function Clone() As Object Implements System.ICloneable.Clone
        ' Shallow copy: the clone shares the same inner item list and item objects with this
        ' instance.
        Return Me.MemberwiseClone()
    End Function


    ''' <summary>
    ''' Saves all the changes that need to be saved for an object
    ''' </summary>
    Public Sub SaveChanges()
        SaveChanges(Nothing)
    End Sub

    ''' <summary>
    ''' Only new or dirty items are saved, all in one transaction. An empty change list still opens
    ''' a connection and commits an empty transaction. An exception leaves the flag unchanged.
    ''' </summary>
    Public Sub SaveChanges(ByVal existingTransaction As SqlClient.SqlTransaction)

        Dim li As List(Of T)
        li = Me.GetChanges()
        SyncLock li
            Using dataLayer As New DataAccess.SqlDataAccessLayer()

                dataLayer.CreateConnection(DataAccess.DatabaseHelper.GetConnectionString(), existingTransaction)
                dataLayer.BeginTransaction()

                For Each item As T In li
                    item.Save(dataLayer.Transaction)
                Next

                dataLayer.CommitTransaction()
            End Using
        End SyncLock
        Me.SetDirty(False)
    End Sub

#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Event handler for our collections list_changed event.
    ''' </summary>
    ''' <param name="sender">Sender of the  event</param>
    ''' <param name="e">Arguments of the event indicating what happened.</param>
    ''' <remarks>
    ''' This sets an "IsDirty" flag which can be checked by the Presentation Layer
    ''' before the save methods and collections are called.  
    ''' This has the nice effect that if nothing has been changed then you don't have to save.
    ''' </remarks>
    Protected Sub GenericBaseCollection_ListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs) Handles MyBase.ListChanged
        ' Reset is ignored, so a reset never recomputes the flag.
        Select Case e.ListChangedType
            Case ListChangedType.Reset
                'Do Nothing

            Case ListChangedType.ItemChanged
                ' BindingList turns an item's PropertyChanged into ItemChanged with that
                ' property's descriptor, and only "IsDirty" matters here. A dirty item sets the
                ' flag at once. A clean one forces a rescan, because other items may still be
                ' dirty.
                If (e.PropertyDescriptor IsNot Nothing AndAlso _
                    e.PropertyDescriptor.Name = "IsDirty") Then

                    If (Me.Items(e.NewIndex).IsDirty = True) Then
                        Me.SetDirty(True)
                    Else
                        Me.SetDirty(Me.ForceDirtyCheck())
                    End If
                End If

            Case ListChangedType.ItemDeleted
                ' The removed item is already gone, so a rescan decides whether anything dirty or
                ' new remains.
                Me.SetDirty(Me.ForceDirtyCheck)
        End Select
    End Sub

#End Region

#Region "INotifyPropertyChanged Help"
    Public Event PropertyChanged As _
            System.ComponentModel.PropertyChangedEventHandler _
            Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Notifies any event handlers such as those presented by the Data Binding of a change
    ''' We also use NotifyPropertyChanged("IsDirty") to cause our binding source to update due to
    ''' dirty changes.
    ''' </summary>
    ''' <param name="propertyName">Name of the Property that has changed.</param>
    Protected Sub NotifyPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#End Region

End Class

End Namespace
