Imports System.ComponentModel

Namespace Support


''' <summary>
''' Base record type. A record is new from construction until Load or a successful insert.
''' Subclasses supply the SQL read, insert, update and delete.
''' </summary>
Public MustInherit Class DataType
    Implements ICloneable, ComponentModel.INotifyPropertyChanged

    Private _isNewRecord As Boolean

#Region "Abstract Definitions"
    Protected MustOverride Sub InternalDelete(ByVal existingTransaction As SqlClient.SqlTransaction)
    Protected MustOverride Sub InternalInsert(ByVal existingTransaction As SqlClient.SqlTransaction)
    Protected MustOverride Sub InternalRead()
    Protected MustOverride Sub InternalUpdate(ByVal existingTransaction As SqlClient.SqlTransaction)
    ''' <summary>In some cases the Primary Key is the customer's Account number.  In some cases a primary key is not needed</summary>
    ''' <remarks>For some classes we are using the Account Number as the Primary Key.  Other classes like the GridLock table in our case do not need a primary key</remarks>
    Public MustOverride Property PrimaryKey() As Integer
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Default Constructor
    ''' </summary>
    Protected Sub New()
        MyBase.New()
        ' Starting as new makes the first Save insert rather than update.
        _isNewRecord = True
    End Sub
#End Region

#Region "Loading/Saving/Deleting"
    ''' <summary>
    ''' Main loading entry point.
    ''' </summary>
    Public Overridable Sub Load()
        InternalRead()
        ' The flag is cleared only after InternalRead returns, so a failed read leaves the record
        ' new.
        SetNewFlag(False)
    End Sub


    ''' <summary>
    ''' Set the NewFlag status for us one.
    ''' </summary>
    ''' <param name="isNewStatus">boolean tru means us one is new</param>
    Protected Overridable Sub SetNewFlag(ByVal isNewStatus As Boolean)
        ' No PropertyChanged is raised here, so a collection is not told when a record stops being
        ' new.
        If (_isNewRecord <> isNewStatus) Then
            _isNewRecord = isNewStatus
        End If
    End Sub

#Region "Delete"

    ''' <summary>
    ''' This function presumably is called from within the collections delete function.
    ''' </summary>
    ''' <remarks>
    ''' If we a child class we should have our own Delete method
    ''' </remarks>
    Public Sub Delete()
        Delete(Nothing)

    End Sub

    Public Sub Delete(ByVal existingTransaction As SqlClient.SqlTransaction)
        ' The new flag is neither checked nor changed, so deleting a record that was never
        ' inserted still calls InternalDelete.
        InternalDelete(existingTransaction)

    End Sub

#End Region

#Region "Save"
    ''' <summary>Inserts a new record or updates a dirty one.</summary>
    Public Sub Save()
        Save(Nothing)
    End Sub

    ''' <summary>Inserts a new record or updates a dirty one.</summary>
    Public Overridable Sub Save(ByVal existingTransaction As SqlClient.SqlTransaction)

        ' A new record is always inserted, whatever IsDirty says. The flag is cleared only after
        ' the insert returns without error.
        If (IsNew = True) Then
            InternalInsert(existingTransaction)
            SetNewFlag(False)
        Else
            If (IsDirty = True) Then ' Only update if we are actually dirty
                InternalUpdate(existingTransaction)
            End If
        End If
    End Sub

#End Region

#End Region

#Region "Status Flags"


    <System.ComponentModel.ReadOnly(True)> _
    Public Overridable ReadOnly Property IsDirty() As Boolean
        Get
            ' The base value is always True. A subclass that does not override it is updated on
            ' every save and marks its collection dirty on Add.
            Return True
        End Get
    End Property

    <System.ComponentModel.ReadOnly(True)> _
        Protected Overridable ReadOnly Property AreChildCollectionsDirty() As Boolean
        Get
            Return False
        End Get
    End Property


    <System.ComponentModel.ReadOnly(True)>
    Public ReadOnly Property IsNew() As Boolean
        Get
            Return _isNewRecord
        End Get
    End Property

#End Region

#Region "Interface Implementations"

    Public Overridable Function Clone() As Object Implements ICloneable.Clone
        ' Shallow copy: the clone keeps the same field values, the same new flag and the same
        ' PropertyChanged subscribers.
        Return MemberwiseClone()
    End Function

#End Region

#Region "INotifyPropertyChanged Help"
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler _
        Implements ComponentModel.INotifyPropertyChanged.PropertyChanged


    ''' <summary>
    ''' Notifies any event handlers such as those presented by the Data Binding of a change
    ''' We also use NotifyPropertyChanged("IsDirty") to cause our binding source to update due to
    ''' dirty changes.
    ''' NotifyPropertyChanged() is not issued on a new object as we don't want to commit anything to the database yet.
    ''' </summary>
    ''' <param name="propertyName">Name of the Property that has changed.</param>
    Protected Sub NotifyPropertyChanged(ByVal propertyName As String)
        ' While the record is new no notification is raised, so a collection learns about it
        ' through IsNew instead of ItemChanged.
        If (IsNew = False) Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End If
    End Sub


#End Region

End Class

End Namespace
