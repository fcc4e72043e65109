' Represents one general-ledger account as an editable record and persists it through stored
' procedures, relying on EditableDataType for change notification, the new flag and the
' loaded-data snapshot. InternalRead fills the properties from the single row found by
' GLAccountId. InternalInsert writes the returned identity back into GLAccountId, and that setter
' clears the new flag. InternalUpdate sends the current values together with the values held in
' LoadedData. InternalUpdate and InternalDelete raise DBConcurrencyException when no row is
' affected. RestoreOriginalValues rolls the fields back from a saved copy without raising
' notifications.
Imports System.Data.SqlClient

Imports CorporateV10.DataAccess
Imports CorporateV10.Support
Imports CorporateV10.Support.EditableDataType

Namespace Data
Public NotInheritable Class GLAccount
    Inherits EditableDataType
    Implements ISortable

    ''' <summary>
    ''' The side of a journal row's GlaccountType: -1 is the debit side.
    ''' </summary>
    Public Enum GLAccountTypeEnum
        Debit = -1
        Credit = 1
    End Enum

#Region "Member Variables"

    ''' <summary>
    ''' The string fields start empty, so the non-null rule their setters enforce holds from
    ''' construction, and _isActive starts True, so a new account is active until changed.
    ''' </summary>
    Private _gLAccountId As Integer
    Private _gLAccountGroupId As Integer
    Private _gLAccountNumber As String = String.Empty
    Private _description As String = String.Empty
    Private _isActive As Boolean = True
    ''' <summary>
    ''' IsInUse is compared by Equals and copied by RestoreOriginalValues, but no method here sends
    ''' it to the database or reads it back.
    ''' </summary>
    Private _isInUse As Boolean = False
    Private _sortOrder As Integer

#End Region

#Region "Properties"
    ''' <summary>
    ''' Joins number and description with two spaces; for example, number 4000 and description Sales
    ''' give "4000  Sales".
    ''' </summary>
    Public ReadOnly Property FullDescription() As String
        Get
            Return Me.GLAccountNumber & "  " & Me.Description
        End Get
    End Property

    ''' <summary>
    ''' Maps the base class's key onto GLAccountId, so setting PrimaryKey runs the same change check
    ''' and new-flag handling.
    ''' </summary>
    Public Overrides Property PrimaryKey() As Integer
        Get
            Return Me.GLAccountId
        End Get
        Set(value As Integer)
            Me.GLAccountId = value
        End Set
    End Property

    Public Property GLAccountId() As Integer
        Get
            Return _gLAccountId
        End Get
        Set(value As Integer)
            ' Only a real change notifies and calls SetNewFlag, so assigning the id the object
            ' already holds leaves the new flag as it was.
            If Not value.Equals(_gLAccountId) Then
                _gLAccountId = value
                NotifyPropertyChanged("GLAccountId")
                ' Any change of id, including the identity assigned in InternalInsert, clears the
                ' new flag; no other setter touches it.
                SetNewFlag(False)
            End If
        End Set
    End Property

    Public Property GLAccountGroupId() As Integer
        Get
            Return _gLAccountGroupId
        End Get
        Set(value As Integer)
            If Not value.Equals(_gLAccountGroupId) Then
                _gLAccountGroupId = value
                NotifyPropertyChanged("GLAccountGroupId")
            End If
        End Set
    End Property

    Public Property GLAccountNumber() As String
        Get
            Return _gLAccountNumber
        End Get
        Set(value As String)
            ' Rejecting Nothing keeps the field non-null and turns what would be a
            ' NullReferenceException on value.Equals into ArgumentNullException.
            If value Is Nothing Then
                Throw New ArgumentNullException
            End If

            ' String.Equals is ordinal and case-sensitive, so a change in letter case alone counts
            ' as a change and is notified.
            If Not value.Equals(_gLAccountNumber) Then
                _gLAccountNumber = value
                NotifyPropertyChanged("GLAccountNumber")
            End If
        End Set
    End Property

    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(value As String)
            If value Is Nothing Then
                Throw New ArgumentNullException
            End If

            If Not value.Equals(_description) Then
                _description = value
                ' Handlers must match the name "Description", without brackets.
                NotifyPropertyChanged("Description")
            End If
        End Set
    End Property

    Public Property IsActive() As Boolean
        Get
            Return _isActive
        End Get
        Set(value As Boolean)
            If Not value.Equals(_isActive) Then
                _isActive = value
                NotifyPropertyChanged("IsActive")
            End If
        End Set
    End Property

    Public Property IsInUse() As Boolean
        Get
            Return _isInUse
        End Get
        Set(value As Boolean)
            ' Unlike the other setters, a change here raises no property-changed notification.
            If Not value.Equals(_isInUse) Then
                _isInUse = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Serves as ISortable.SortOrder; the value is sent on insert and update and loaded on read.
    ''' </summary>
    Public Overloads Property SortOrder() As Integer Implements ISortable.SortOrder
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

#End Region

    ''' <summary>
    ''' Passes existingTransaction to CreateConnection, then begins and commits a transaction
    ''' through the same data-access object.
    ''' </summary>
    Protected Overrides Sub InternalDelete(existingTransaction As SqlTransaction)
        Using sqlDac As New SqlDataAccessLayer()

            ' Setup the global connection to the database
            sqlDac.CreateConnection(DatabaseHelper.GetConnectionString, existingTransaction)

            ' Begin a new transaction to the database
            sqlDac.BeginTransaction()

            ' Setup the delete query
            sqlDac.Query = "G_GLAccount_DeleteWithValidate"

            ' Add the Parameters
            sqlDac.AddParameter("@GLAccountID", Me.GLAccountId)

            ' Excute query
            Dim Count As Int32 = sqlDac.ExecuteNonQuery()

            ' Zero affected rows is reported as DBConcurrencyException; throwing here skips
            ' CommitTransaction before the Using block disposes the data-access object.
            If Count = 0 Then
                Throw New DBConcurrencyException
            End If

            ' Commit transaction
            sqlDac.CommitTransaction()
        End Using
    End Sub

    ''' <summary>
    ''' GLAccountId is not sent; the procedure's scalar result becomes the id through the property,
    ''' which notifies and clears the new flag.
    ''' </summary>
    Protected Overrides Sub InternalInsert(existingTransaction As SqlTransaction)
        Using sqlDac As New SqlDataAccessLayer()

            ' Setup the global connection to the database
            sqlDac.CreateConnection(DatabaseHelper.GetConnectionString, existingTransaction)

            ' Begin a new transaction to the database
            sqlDac.BeginTransaction()

            ' Setup the query
            sqlDac.Query = "G_GLAccount_Insert"

            ' Add parameters
            sqlDac.AddParameter("@GLAccountGroupId", Me.GLAccountGroupId)
            ' Both strings are guaranteed non-null by their setters, so these parameters never
            ' carry Nothing.
            sqlDac.AddParameter("@GLAccountNumber", Me.GLAccountNumber)
            sqlDac.AddParameter("@Description", Me.Description)
            sqlDac.AddParameter("@IsActive", Me.IsActive)
            sqlDac.AddParameter("@SortOrder", Me.SortOrder)

            ' Save to the database
            Me.GLAccountId = sqlDac.ExecuteScalarInt()

            ' Commit the transaction
            sqlDac.CommitTransaction()
        End Using
    End Sub

    ''' <summary>
    ''' Looks the row up by GLAccountId alone and opens no transaction; any result other than
    ''' exactly one row leaves every property unchanged instead of failing.
    ''' </summary>
    Protected Overrides Sub InternalRead()
        Using sqlDac As New SqlDataAccessLayer()

            ' Setup the connection to the database
            sqlDac.CreateConnection(DatabaseHelper.GetConnectionString)

            ' Setup the query
            sqlDac.Query = "G_GLAccount_Read"

            ' Add paramaters
            sqlDac.AddParameter("@GLAccountID", Me.GLAccountId)

            ' Excute Query
            Using dt As DataTable = sqlDac.ExecuteDataTable()

                ' Make sure that we pulled back valid data
                If Not dt Is Nothing AndAlso dt.Rows.Count = 1 Then
                    ' Load the variables 
                    Me.GLAccountGroupId = CInt(dt.Rows(0)("GLAccountGroupID"))
                    ' Assigning through the properties raises a notification for each differing
                    ' column, and a DBNull number or description makes CStr throw
                    ' InvalidCastException.
                    Me.GLAccountNumber = CStr(dt.Rows(0)("GLAccountNumber"))
                    Me.Description = CStr(dt.Rows(0)("Description"))
                    Me.IsActive = CBool(dt.Rows(0)("IsActive"))
                    Me.SortOrder = CInt(dt.Rows(0)("SortOrder"))
                End If
            End Using
        End Using
    End Sub

    Protected Overrides Sub InternalUpdate(existingTransaction As SqlTransaction)
        ' LoadedData must hold a GLAccount; another type makes CType throw, and Nothing makes the
        ' original-value reads below throw NullReferenceException.
        Dim originalValues As GLAccount = CType(LoadedData, GLAccount)

        Using sqlDac As New SqlDataAccessLayer()

            ' Setup a new connection to the database
            sqlDac.CreateConnection(DatabaseHelper.GetConnectionString, existingTransaction)

            ' Setup a new transaction
            sqlDac.BeginTransaction()

            ' Setup the query
            sqlDac.Query = "G_GLAccount_Update"

            ' Add paramaters
            sqlDac.AddParameter("@GLAccountId", Me.GLAccountId)
            sqlDac.AddParameter("@GLAccountGroupId", Me.GLAccountGroupId)
            sqlDac.AddParameter("@GLAccountNumber", Me.GLAccountNumber)
            sqlDac.AddParameter("@Description", Me.Description)
            sqlDac.AddParameter("@IsActive", Me.IsActive)
            sqlDac.AddParameter("@SortOrder", Me.SortOrder)


            ' These are sent alongside the current values so the procedure can compare against the
            ' earlier state; whenever it reports zero rows affected, the check below turns that
            ' into DBConcurrencyException.
            sqlDac.AddParameter("@originalGLAccountGroupId", originalValues.GLAccountGroupId)
            sqlDac.AddParameter("@originalGLAccountNumber", originalValues.GLAccountNumber)
            sqlDac.AddParameter("@originalDescription", originalValues.Description)
            sqlDac.AddParameter("@originalIsActive", originalValues.IsActive)
            sqlDac.AddParameter("@originalSortOrder", originalValues.SortOrder)


            ' Execute query
            Dim Count As Int32 = sqlDac.ExecuteNonQuery()

            If Count = 0 Then
                Throw New DBConcurrencyException
            End If

            ' Commit transaction
            sqlDac.CommitTransaction()
        End Using
    End Sub

    ''' <summary>
    ''' Writes the backing fields directly, so no notifications fire and the new flag is untouched;
    ''' a Nothing argument is ignored, while any non-GLAccount throws InvalidCastException.
    ''' </summary>
    Protected Overrides Sub RestoreOriginalValues(obj As Object)
        If Not obj Is Nothing Then
            ' Make sure the correct object type was passed in
            If Not TypeOf obj Is GLAccount Then
                Throw New InvalidCastException
            End If

            ' Cast the passed in a temp variable to restore
            Dim tempVar As GLAccount = DirectCast(obj, GLAccount)

            ' Restore all of the member variables
            Me._gLAccountId = tempVar._gLAccountId
            Me._gLAccountGroupId = tempVar._gLAccountGroupId
            Me._gLAccountNumber = tempVar._gLAccountNumber
            Me._description = tempVar._description
            Me._isActive = tempVar._isActive
            Me._isInUse = tempVar._isInUse
            Me._sortOrder = tempVar._sortOrder

            ' Restore the original state of the deep loaded data
            Me.StoreLoadedData(tempVar._originallyLoadedData)
        End If
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing Then Return False 'The object they are passing in cannot be nothing
        ' Nothing and any other type return False.
        If Not TypeOf obj Is GLAccount Then
            Return False
        End If

        Dim tObj As GLAccount = DirectCast(obj, GLAccount)

        ' Equality is by value over all seven fields, IsInUse included, so two objects for the
        ' same account compare unequal when only their Description differs.
        Return Me.GLAccountId = tObj.GLAccountId AndAlso
                Me.GLAccountGroupId = tObj.GLAccountGroupId AndAlso
               Me.GLAccountNumber = tObj.GLAccountNumber AndAlso
                Me.Description = tObj.Description AndAlso
               Me.IsInUse = tObj.IsInUse AndAlso
                Me.IsActive = tObj.IsActive AndAlso
                Me.SortOrder = tObj.SortOrder
    End Function

End Class
End Namespace
