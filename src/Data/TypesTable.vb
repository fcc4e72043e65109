' Represents one row of a grouped type lookup table (group name, description, sort order, comment,
' active and system flags) and the database operations on it. Shared functions look a row up by
' group name and description, or by id, and copy its columns into a new instance. The
' InternalRead, InternalInsert, InternalUpdate and InternalDelete overrides are EditableDataType
' hooks; each runs one named query through SqlDataAccessLayer. Property setters raise
' NotifyPropertyChanged only when the value actually differs, and string setters reject Nothing.
' An update sends the values held in LoadedData alongside the new ones and treats zero affected
' rows as a concurrency conflict.
Imports CorporateV10.DataAccess
Imports CorporateV10.Support
Imports System.Data.SqlClient

Namespace Data

    ''' <summary>
    ''' Sealed; through ISortable it exposes SortOrder to sorting code that works against that
    ''' interface.
    ''' </summary>
    Public NotInheritable Class TypesTable : Inherits EditableDataType : Implements ISortable

#Region " Private Data Members "

        ''' <summary>
        ''' Starts at 0. Changing it through TypeId also calls SetNewFlag(False).
        ''' </summary>
        Private _typeId As Integer
        ''' <summary>
        ''' The string fields start as String.Empty, and their setters refuse Nothing, so the
        ''' getters return non-Nothing text.
        ''' </summary>
        Private _groupName As String = String.Empty
        Private _typeDescription As String = String.Empty
        Private _sortOrder As Integer
        Private _comment As String = String.Empty
        ''' <summary>
        ''' A new instance counts as active until told otherwise.
        ''' </summary>
        Private _active As Boolean = True
        Private _sysItem As Boolean

#End Region

#Region " Constructors and Public Methods"

        ''' <summary>
        ''' Returns the first column of the first row that the group-name/description query yields,
        ''' converted with CInt. Every failure surfaces as a DataException whose message is
        ''' "TypesTable.GetTypesTableID: " plus the original message. That includes no match,
        ''' connection errors and conversion errors, because the catch wraps them all. Only the
        ''' message is carried over.
        ''' </summary>
        Public Shared Function GetTypesTableID(ByVal groupName As String, ByVal typeDescription As String) As Integer
            Try
                Using dal As New SqlDataAccessLayer

                    dal.CreateConnection(DatabaseHelper.GetConnectionString)
                    dal.Query = "G_TypesTable_ReadByGroupNameAndTypeDescription"


                    dal.AddParameter("@GroupName", groupName)
                    dal.AddParameter("@TypeDescription", typeDescription)
                    Dim result As Object = dal.ExecuteScalar
                    ' A Nothing result is treated as no match. The ArgumentException thrown for it
                    ' is caught just below and re-thrown as a DataException.
                    If Not result Is Nothing Then
                        Return CInt(result)
                    Else
                        Throw New ArgumentException("Parameters GroupName=" & groupName & ", TypeDescription=" & typeDescription & " produced no results.")
                    End If

                End Using
            Catch ex As Exception
                Throw New DataException("TypesTable.GetTypesTableID: " & ex.Message)
            End Try


        End Function
        ''' <summary>
        ''' Runs the same query as GetTypesTableID but copies the whole row. Zero or several rows
        ''' give back a fresh instance with defaults (TypeId 0, empty strings, Active True) rather
        ''' than Nothing or an error. Callers detect a miss by checking TypeId.
        ''' </summary>
        Public Shared Function LoadByGroupNameAndTypeDescription(ByVal groupName As String, ByVal typeDescription As String) As TypesTable

            Dim types As New TypesTable

            Using dal As New SqlDataAccessLayer

                dal.CreateConnection(DatabaseHelper.GetConnectionString)
                dal.Query = "G_TypesTable_ReadByGroupNameAndTypeDescription"

                dal.AddParameter("@GroupName", groupName)
                dal.AddParameter("@TypeDescription", typeDescription)
                Using dt As DataTable = dal.ExecuteDataTable

                    If Not dt Is Nothing Then
                        If dt.Rows.Count = 1 Then

                            ' Values go through the property setters, so each differing field
                            ' raises NotifyPropertyChanged. The TypeId change from 0 also calls
                            ' SetNewFlag(False). A database NULL in any column makes its CInt,
                            ' CStr or CBool conversion throw.
                            types.TypeId = CInt(dt.Rows(0)("TypeId"))
                            types.GroupName = CStr(dt.Rows(0)("GroupName"))
                            types.TypeDescription = CStr(dt.Rows(0)("TypeDescription"))
                            types.SortOrder = CInt(dt.Rows(0)("SortOrder"))
                            types.Comment = CStr(dt.Rows(0)("Comment"))
                            types.Active = CBool(dt.Rows(0)("Active"))
                            types.SysItem = CBool(dt.Rows(0)("SysItem"))
                        End If
                    End If

                End Using

            End Using

            Return types

        End Function
        ''' <summary>
        ''' Same copy as LoadByGroupNameAndTypeDescription, keyed on the id through
        ''' G_TypesTable_ReadByTID, with the same default instance when the row count is not exactly
        ''' one.
        ''' </summary>
        Public Shared Function LoadByTID(ByVal tid As Integer) As TypesTable

            Dim types As New TypesTable

            Using dal As New SqlDataAccessLayer

                dal.CreateConnection(DatabaseHelper.GetConnectionString)
                dal.Query = "G_TypesTable_ReadByTID"

                dal.AddParameter("@TID", tid)
                Using dt As DataTable = dal.ExecuteDataTable

                    If Not dt Is Nothing Then
                        If dt.Rows.Count = 1 Then

                            types.TypeId = CInt(dt.Rows(0)("TypeId"))
                            types.GroupName = CStr(dt.Rows(0)("GroupName"))
                            types.TypeDescription = CStr(dt.Rows(0)("TypeDescription"))
                            types.SortOrder = CInt(dt.Rows(0)("SortOrder"))
                            types.Comment = CStr(dt.Rows(0)("Comment"))
                            types.Active = CBool(dt.Rows(0)("Active"))
                            types.SysItem = CBool(dt.Rows(0)("SysItem"))
                        End If
                    End If

                End Using

            End Using

            Return types

        End Function

#End Region

#Region " Public Properties and Methods from EditableDataType "

        ' Property - Primary Key
        Public Overrides Property PrimaryKey() As Integer
            Get
                ' PrimaryKey is just TypeId, so the base class's key handling and the TypeId
                ' setter's SetNewFlag call stay in step.
                Return TypeId
            End Get
            Set(ByVal value As Integer)
                TypeId = value
            End Set
        End Property

        ' Property - TypeId
        Public Property TypeId() As Integer
            Get
                Return _typeId
            End Get
            Set(ByVal Value As Integer)
                ' Assigning the current id again does nothing, so SetNewFlag(False) runs only on a
                ' real change. For example, an instance with TypeId 0 that is given 42 raises
                ' "TypeId" and calls SetNewFlag(False).
                If Not Value.Equals(_typeId) Then
                    _typeId = Value
                    NotifyPropertyChanged("TypeId")
                    SetNewFlag(False)
                End If
            End Set
        End Property

        ' Property - GroupName
        Public Property GroupName() As String
            Get
                Return _groupName
            End Get
            Set(ByVal Value As String)
                ' Nothing is rejected, but String.Empty is accepted as a real value.
                If Value Is Nothing Then
                    Throw New ArgumentNullException
                Else
                    ' String.Equals compares ordinally, so a change in letter case alone counts as
                    ' a change and raises the notification.
                    If Not Value.Equals(_groupName) Then
                        _groupName = Value
                        NotifyPropertyChanged("GroupName")
                    End If
                End If
            End Set
        End Property

        ' Property - TypeDescription
        Public Property TypeDescription() As String
            Get
                Return _typeDescription
            End Get
            Set(ByVal Value As String)
                ' Same rule as GroupName: Nothing throws, and any ordinal difference updates the
                ' field and notifies.
                If Value Is Nothing Then
                    Throw New ArgumentNullException
                Else
                    If Not Value.Equals(_typeDescription) Then
                        _typeDescription = Value
                        NotifyPropertyChanged("TypeDescription")
                    End If
                End If
            End Set
        End Property

        ' Property - SortOrder
        Public Property SortOrder() As Integer Implements ISortable.SortOrder
            Get
                Return _sortOrder
            End Get
            Set(ByVal Value As Integer)
                If Not Value.Equals(_sortOrder) Then
                    _sortOrder = Value
                    NotifyPropertyChanged("SortOrder")
                End If
            End Set
        End Property

        ' Property - Comment
        Public Property Comment() As String
            Get
                Return _comment
            End Get
            Set(ByVal Value As String)
                ' Comment follows the same null and change rules as the other string properties.
                If Value Is Nothing Then
                    Throw New ArgumentNullException
                Else
                    If Not Value.Equals(_comment) Then
                        _comment = Value
                        NotifyPropertyChanged("Comment")
                    End If
                End If
            End Set
        End Property

        ' Property - Active
        Public Property Active() As Boolean
            Get
                Return _active
            End Get
            Set(ByVal Value As Boolean)
                ' Notifies only on a real flip, just as the other setters do.
                If Not Value.Equals(_active) Then
                    _active = Value
                    NotifyPropertyChanged("Active")
                End If
            End Set
        End Property

        ' Property - SysItem
        Public Property SysItem() As Boolean
            Get
                Return _sysItem
            End Get
            Set(ByVal Value As Boolean)
                ' SysItem is stored and sent to the database here, with no rule in this class
                ' based on it.
                If Not Value.Equals(_sysItem) Then
                    _sysItem = Value
                    NotifyPropertyChanged("SysItem")
                End If
            End Set
        End Property

#Region " InternalDelete "

        ''' <summary>
        ''' Joins existingTransaction when one is passed, then begins and commits its own unit of
        ''' work around the delete query. A result of 0 throws before CommitTransaction, so the
        ''' commit is never reached for a refused delete.
        ''' </summary>
        Protected Overrides Sub InternalDelete(ByVal existingTransaction As SqlTransaction)

            Using dal As New SqlDataAccessLayer

                dal.CreateConnection(DatabaseHelper.GetConnectionString, existingTransaction)
                dal.BeginTransaction()

                dal.Query = "G_TypesTable_Delete_WithValidate"
                dal.AddParameter("@TypeID", TypeId)

                ' The scalar result of 0 is read as "blocked by dependent rows", as the exception
                ' message reports.
                If dal.ExecuteScalarInt = 0 Then
                    Throw New DataException("The record was not deleted because other records in the database are related and dependant on this record.")
                End If

                dal.CommitTransaction()

            End Using

        End Sub

#End Region

#Region " InternalInsert "

        ''' <summary>
        ''' Sends every field except TypeId and takes the query's scalar result as the new id. For
        ''' example, a new instance with TypeId 0 and a result of 42 ends with TypeId 42; the setter
        ''' raises "TypeId" and calls SetNewFlag(False).
        ''' </summary>
        Protected Overrides Sub InternalInsert(ByVal existingTransaction As SqlTransaction)

            Using dal As New SqlDataAccessLayer

                dal.CreateConnection(DatabaseHelper.GetConnectionString, existingTransaction)
                dal.BeginTransaction()

                dal.Query = "G_TypesTable_Insert"
                dal.AddParameter("@GroupName", GroupName)
                dal.AddParameter("@TypeDescription", TypeDescription)
                dal.AddParameter("@SortOrder", SortOrder)
                dal.AddParameter("@Comment", Comment)
                dal.AddParameter("@Active", Active)
                dal.AddParameter("@SysItem", SysItem)
                ' The id is assigned before CommitTransaction; if the commit throws, the instance
                ' still holds the id returned by the insert.
                TypeId = dal.ExecuteScalarInt

                dal.CommitTransaction()

            End Using

        End Sub

#End Region

#Region " InternalRead "

        ''' <summary>
        ''' Fetches by the current TypeId without a transaction and fills every field except TypeId.
        ''' If the query does not return exactly one row, the fields keep their previous values.
        ''' </summary>
        Protected Overrides Sub InternalRead()

            Using dal As New SqlDataAccessLayer

                dal.CreateConnection(DatabaseHelper.GetConnectionString)

                dal.Query = "G_TypesTable_Read"
                dal.AddParameter("@TypeID", TypeId)

                Using dt As DataTable = dal.ExecuteDataTable

                    If Not dt Is Nothing Then
                        If dt.Rows.Count = 1 Then

                            ' Assigned through the setters, so changed fields raise notifications.
                            ' A NULL column makes its conversion throw.
                            GroupName = CStr(dt.Rows(0)("GroupName"))
                            TypeDescription = CStr(dt.Rows(0)("TypeDescription"))
                            SortOrder = CInt(dt.Rows(0)("SortOrder"))
                            Comment = CStr(dt.Rows(0)("Comment"))
                            Active = CBool(dt.Rows(0)("Active"))
                            SysItem = CBool(dt.Rows(0)("SysItem"))
                        End If
                    End If

                End Using

            End Using

        End Sub

#End Region

#Region " InternalUpdate "
        ''' <summary>
        ''' Needs LoadedData to hold a TypesTable snapshot of the row as loaded. If it holds another
        ''' type, the CType throws. If it holds Nothing, the first originalData access throws.
        ''' </summary>
        Protected Overrides Sub InternalUpdate(ByVal existingTransaction As SqlTransaction)

            Dim originalData As TypesTable = CType(LoadedData, TypesTable)

            Using dal As New SqlDataAccessLayer

                dal.CreateConnection(DatabaseHelper.GetConnectionString, existingTransaction)
                dal.BeginTransaction()

                dal.Query = "G_TypesTable_Update"
                dal.AddParameter("@TypeId", TypeId)
                dal.AddParameter("@GroupName", GroupName)
                dal.AddParameter("@TypeDescription", TypeDescription)
                dal.AddParameter("@SortOrder", SortOrder)
                dal.AddParameter("@Comment", Comment)
                dal.AddParameter("@Active", Active)
                dal.AddParameter("@SysItem", SysItem)

                ' The as-loaded values travel with the new ones so the query can match the row in
                ' its original state.
                dal.AddParameter("@originalGroupName", originalData.GroupName)
                dal.AddParameter("@originalTypeDescription", originalData.TypeDescription)
                dal.AddParameter("@originalSortOrder", originalData.SortOrder)
                dal.AddParameter("@originalComment", originalData.Comment)
                dal.AddParameter("@originalActive", originalData.Active)
                dal.AddParameter("@originalSysItem", originalData.SysItem)

                ' Zero affected rows is treated as a concurrency conflict: DBConcurrencyException
                ' is thrown and the commit is skipped.
                If dal.ExecuteNonQuery = 0 Then
                    Throw New DBConcurrencyException
                Else
                    dal.CommitTransaction()
                End If

            End Using

        End Sub

#End Region

#Region " RestoreOriginalValues "

        ''' <summary>
        ''' Nothing is ignored, and any other type raises InvalidCastException. Fields are copied
        ''' directly rather than through the setters, so no change notifications fire, SetNewFlag is
        ''' not called and no null checks apply.
        ''' </summary>
        Protected Overrides Sub RestoreOriginalValues(ByVal obj As Object)

            If Not obj Is Nothing Then

                If Not TypeOf obj Is TypesTable Then Throw New InvalidCastException()

                Dim originalObject As TypesTable
                originalObject = CType(obj, TypesTable)

                ' Restore Property Values
                _typeId = originalObject._typeId
                ' Direct field copies also let another instance's values overwrite this one even
                ' where they are equal.
                _groupName = originalObject._groupName
                _typeDescription = originalObject._typeDescription
                _sortOrder = originalObject._sortOrder
                _comment = originalObject._comment
                _active = originalObject._active
                ' Next, the other object's _originallyLoadedData is passed to StoreLoadedData, so
                ' a later InternalUpdate sends that object's originals.
                _sysItem = originalObject._sysItem

                ' Restore data state
                StoreLoadedData(originalObject._originallyLoadedData)

            End If

        End Sub

#End Region

#Region " Equals "

        ''' <summary>
        ''' Compares every stored field, key included. Nothing and any other type give False.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If obj Is Nothing Then Return False
            If Not TypeOf obj Is TypesTable Then Return False

            Dim types As TypesTable = CType(obj, TypesTable)
            ' TypeId is part of the comparison, so two rows with identical content but different
            ' ids are not equal.
            Return (TypeId = types.TypeId AndAlso _
                GroupName = types.GroupName AndAlso _
                TypeDescription = types.TypeDescription AndAlso _
                SortOrder = types.SortOrder AndAlso _
                Comment = types.Comment AndAlso _
                Active = types.Active AndAlso _
                SysItem = types.SysItem)
        End Function

#End Region

#End Region

    End Class

End Namespace
