Imports CorporateV10.Support
Imports CorporateV10.DataAccess
Imports CorporateV10.BusinessLayer
Imports System.Data.SqlClient

Namespace Data

    ''' <summary>
    ''' Editable record stored through the G_UserDefinedField_* stored procedures; each setter calls
    ''' NotifyPropertyChanged only when the value actually changes, and the Internal* overrides read
    ''' and write the database through these same properties.
    ''' </summary>
    Public NotInheritable Class UserDefinedField
        Inherits EditableDataType
        Implements ISortable

        Private _userDefinedFieldId As Integer
        ''' <summary>
        ''' Starts from the shared UdfTypeId, so a new instance belongs to that type until a caller
        ''' or InternalRead replaces it.
        ''' </summary>
        Private _userDefinedExTId As Integer = EtlSharedClass.UdfTypeId
        Private _description As String = ""
        Private _dataClass As String = "dec"
        ''' <summary>
        ''' The field initializer runs on every construction, so each new instance asks
        ''' GetNextSortOrder for its position; InternalRead overwrites it for loaded records.
        ''' </summary>
        Private _sortOrder As Integer = EtlSharedClass.GetNextSortOrder()
        Private _toolTip As String = ""
        Private _active As Boolean = True

        ''' <summary>
        ''' The base-class key goes through UserDefinedFieldId, so its change handling applies here
        ''' as well.
        ''' </summary>
        Public Overrides Property PrimaryKey() As Integer
            Get
                Return UserDefinedFieldId
            End Get
            Set(value As Integer)
                UserDefinedFieldId = value
            End Set
        End Property

        Public Property UserDefinedFieldId() As Integer
            Get
                Return _userDefinedFieldId
            End Get
            Set(value As Integer)
                ' Only a real change notifies and calls SetNewFlag(False); both the id that
                ' InternalInsert receives and an id set before InternalRead pass through here, and
                ' reassigning the same id does neither.
                If Not value.Equals(_userDefinedFieldId) Then
                    _userDefinedFieldId = value
                    NotifyPropertyChanged("UserDefinedFieldId")
                    SetNewFlag(False)
                End If
            End Set
        End Property

        Public Property UserDefinedExTId() As Integer
            Get
                Return _userDefinedExTId
            End Get
            Set(value As Integer)
                If Not value.Equals(_userDefinedExTId) Then
                    _userDefinedExTId = value
                    NotifyPropertyChanged("UserDefinedExTId")
                End If
            End Set
        End Property

        Public Property Description() As String
            Get
                Return _description
            End Get
            Set(value As String)
                ' Nothing is coerced to an empty string and other values are trimmed, which keeps
                ' Description from holding Nothing or surrounding whitespace.
                If value Is Nothing Then value = ""
                If Not value.Equals(_description) Then
                    _description = value.Trim()
                    NotifyPropertyChanged("Description")
                End If
            End Set
        End Property

        Public Property DataClass() As String
            Get
                Return _dataClass
            End Get
            Set(value As String)
                ' Unlike Description, DataClass and ToolTip reject Nothing with
                ' ArgumentNullException instead of coercing it, and store the value untrimmed.
                If value Is Nothing Then Throw New ArgumentNullException()
                If Not value.Equals(_dataClass) Then
                    _dataClass = value
                    NotifyPropertyChanged("DataClass")
                End If
            End Set
        End Property

        Public Property SortOrder() As Integer Implements ISortable.SortOrder
            Get
                Return _sortOrder
            End Get
            Set(value As Integer)
                If Not value.Equals(_sortOrder) Then
                    _sortOrder = value
                    NotifyPropertyChanged("SortOrder")
                End If
            End Set
        End Property

        Public Property ToolTip() As String
            Get
                Return _toolTip
            End Get
            Set(value As String)
                If value Is Nothing Then Throw New ArgumentNullException()
                If Not value.Equals(_toolTip) Then
                    _toolTip = value
                    NotifyPropertyChanged("ToolTip")
                End If
            End Set
        End Property

        Public Property Active() As Boolean
            Get
                Return _active
            End Get
            Set(value As Boolean)
                If Not value.Equals(_active) Then
                    _active = value
                    NotifyPropertyChanged("Active")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Deletes by id, joining the caller's transaction when one is given; zero affected rows
        ''' means no row matched, which is reported as DBConcurrencyException, and the commit is
        ''' then skipped.
        ''' </summary>
        Protected Overrides Sub InternalDelete(existingTransaction As SqlTransaction)
            Using dataLayer As New SqlDataAccessLayer()
                dataLayer.CreateConnection(DatabaseHelper.GetConnectionString(), existingTransaction)
                dataLayer.BeginTransaction()
                dataLayer.Query = "G_UserDefinedField_DeleteCascading"
                dataLayer.AddParameter("@UserDefinedFieldID", UserDefinedFieldId)
                If dataLayer.ExecuteNonQuery() = 0 Then
                    Throw New DBConcurrencyException()
                End If
                dataLayer.CommitTransaction()
            End Using
        End Sub

        ''' <summary>
        ''' Sends every property except the id; the scalar the procedure returns becomes
        ''' UserDefinedFieldId through its setter, so SetNewFlag(False) runs once the row exists.
        ''' </summary>
        Protected Overrides Sub InternalInsert(existingTransaction As SqlTransaction)
            Using dataLayer As New SqlDataAccessLayer()
                dataLayer.CreateConnection(DatabaseHelper.GetConnectionString(), existingTransaction)
                dataLayer.BeginTransaction()
                dataLayer.Query = "G_UserDefinedField_Insert"
                dataLayer.AddParameter("@UserDefinedExTId", UserDefinedExTId)
                dataLayer.AddParameter("@Description", Description)
                dataLayer.AddParameter("@DataClass", DataClass)
                dataLayer.AddParameter("@SortOrder", SortOrder)
                dataLayer.AddParameter("@ToolTip", ToolTip)
                dataLayer.AddParameter("@Active", Active)
                UserDefinedFieldId = dataLayer.ExecuteScalarInt()
                dataLayer.CommitTransaction()
            End Using
        End Sub

        ''' <summary>
        ''' Loads by the current UserDefinedFieldId without a transaction, assigning through the
        ''' setters so each changed value raises its notification.
        ''' </summary>
        Protected Overrides Sub InternalRead()
            Using dataLayer As New SqlDataAccessLayer()
                dataLayer.CreateConnection(DatabaseHelper.GetConnectionString())
                dataLayer.Query = "G_UserDefinedField_Read"
                dataLayer.AddParameter("@UserDefinedFieldID", UserDefinedFieldId)
                Using dataTable = dataLayer.ExecuteDataTable()
                    ' Anything other than exactly one row leaves every field as it was, without an
                    ' error; each column must be non-NULL, because DirectCast of DBNull.Value
                    ' throws InvalidCastException.
                    If dataTable IsNot Nothing AndAlso dataTable.Rows.Count = 1 Then
                        UserDefinedExTId = DirectCast(dataTable.Rows(0)("UserDefinedExTID"), Integer)
                        Description = DirectCast(dataTable.Rows(0)("Description"), String)
                        DataClass = DirectCast(dataTable.Rows(0)("DataClass"), String)
                        SortOrder = DirectCast(dataTable.Rows(0)("SortOrder"), Integer)
                        ToolTip = DirectCast(dataTable.Rows(0)("ToolTip"), String)
                        Active = DirectCast(dataTable.Rows(0)("Active"), Boolean)
                    End If
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Optimistic update: the procedure receives both the new values and the snapshot in
        ''' LoadedData, so zero affected rows means the stored row no longer matches that snapshot,
        ''' and DBConcurrencyException is thrown before commit.
        ''' </summary>
        Protected Overrides Sub InternalUpdate(existingTransaction As SqlTransaction)
            ' LoadedData must hold a UserDefinedField snapshot; if it is Nothing, reading
            ' original's properties below throws NullReferenceException.
            Dim original As UserDefinedField = CType(LoadedData, UserDefinedField)
            Using dataLayer As New SqlDataAccessLayer()
                dataLayer.CreateConnection(DatabaseHelper.GetConnectionString(), existingTransaction)
                dataLayer.BeginTransaction()
                dataLayer.Query = "G_UserDefinedField_Update"
                dataLayer.AddParameter("@UserDefinedFieldId", UserDefinedFieldId)
                dataLayer.AddParameter("@UserDefinedExTId", UserDefinedExTId)
                dataLayer.AddParameter("@Description", Description)
                dataLayer.AddParameter("@DataClass", DataClass)
                dataLayer.AddParameter("@SortOrder", SortOrder)
                dataLayer.AddParameter("@ToolTip", ToolTip)
                dataLayer.AddParameter("@Active", Active)
                dataLayer.AddParameter("@originalUserDefinedExTId", original.UserDefinedExTId)
                dataLayer.AddParameter("@originalDescription", original.Description)
                dataLayer.AddParameter("@originalDataClass", original.DataClass)
                dataLayer.AddParameter("@originalSortOrder", original.SortOrder)
                dataLayer.AddParameter("@originalToolTip", original.ToolTip)
                dataLayer.AddParameter("@originalActive", original.Active)
                If dataLayer.ExecuteNonQuery() = 0 Then
                    Throw New DBConcurrencyException()
                End If
                dataLayer.CommitTransaction()
            End Using
        End Sub

        ''' <summary>
        ''' Copies the backing fields directly instead of using the setters, so a restore raises no
        ''' change notifications and does not call SetNewFlag; a Nothing argument is ignored and any
        ''' other type throws InvalidCastException.
        ''' </summary>
        Protected Overrides Sub RestoreOriginalValues(obj As Object)
            If obj IsNot Nothing Then
                If TypeOf obj Is UserDefinedField = False Then
                    Throw New InvalidCastException()
                End If
                With CType(obj, UserDefinedField)
                    _userDefinedFieldId = ._userDefinedFieldId
                    _userDefinedExTId = ._userDefinedExTId
                    _description = ._description
                    _dataClass = ._dataClass
                    _sortOrder = ._sortOrder
                    _toolTip = ._toolTip
                    _active = ._active
                    ' The snapshot comes from the source's own loaded data, so a later
                    ' InternalUpdate compares against the source's original values.
                    StoreLoadedData(._originallyLoadedData)
                End With
            End If
        End Sub

        ''' <summary>
        ''' Value equality over all seven properties, including the id; for example, two instances
        ''' with identical values but ids 3 and 4 are not equal.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            If obj Is Nothing Then
                Return False
            End If
            If TypeOf (obj) Is UserDefinedField = False Then
                Return False
            End If
            Dim other As UserDefinedField = DirectCast(obj, UserDefinedField)
            Return (Me.UserDefinedFieldId = other.UserDefinedFieldId AndAlso
            Me.UserDefinedExTId = other.UserDefinedExTId AndAlso
            Me.Description = other.Description AndAlso
            Me.DataClass = other.DataClass AndAlso
            Me.SortOrder = other.SortOrder AndAlso
            Me.ToolTip = other.ToolTip AndAlso
            Me.Active = other.Active)
        End Function

    End Class

End Namespace
