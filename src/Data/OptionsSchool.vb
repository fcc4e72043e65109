' Maps one school-level option row to an editable record whose read, insert, update and delete run
' as stored procedures through the SQL data access layer. Change tracking and the new flag come
' from Support.EditableDataType. Each setter raises a property-changed notification only when the
' value really changes. Assigning an id clears the new flag. Update sends the originally loaded
' values next to the current ones, and any write that affects zero rows raises
' DBConcurrencyException before the commit. Two shared helpers read a value by description and
' school, or write one by default option and school, without needing an instance.
Namespace Data


''' <summary>
'''Database layer class for table OptionsSchool.  OptionsSchool is used to store school-level options.
'''</summary>
Public NotInheritable Class OptionsSchool
    Inherits Support.EditableDataType

    ''' <summary>
    ''' Backing field for the record's key; PrimaryKey reads and writes it only through
    ''' OptionsSchoolId.
    ''' </summary>
    Private _optionsSchoolId As Integer
    Private _optionsDefaultId As Integer
    Private _schoolId As Integer
    Private _value As String
    Private _sys As Boolean

    ''' <summary>The constructor. </summary>
    Public Sub New()
        ' Passing False leaves the new flag as the base class set it, so a record built with this
        ' constructor keeps the base class's starting state.
        Me.New(False)
    End Sub

    ''' <summary>Creates an instance; when isDefault is True the record is not flagged as new.</summary>
    Friend Sub New(isDefault As Boolean)
        ' True clears the new flag at once, so the instance begins as an existing record rather
        ' than one waiting to be inserted.
        If isDefault Then Me.SetNewFlag(False)
    End Sub


    ''' <summary>
    ''' Both directions forward to OptionsSchoolId. Setting PrimaryKey therefore also goes through
    ''' that setter's change check, notification and new-flag clearing.
    ''' </summary>
    Public Overrides Property PrimaryKey() As Integer
        Get
            Return Me.OptionsSchoolId
        End Get
        Set(ByVal value As Integer)
            Me.OptionsSchoolId = value
        End Set
    End Property

    Public Property OptionsSchoolId() As Integer
        Get
            Return _optionsSchoolId
        End Get
        Set(ByVal value As Integer)
            ' An equal value returns without any side effect. For example, setting 5 when the
            ' field already holds 5 raises no notification and leaves the new flag as it is.
            If Not value.Equals(_optionsSchoolId) Then
                _optionsSchoolId = value
                NotifyPropertyChanged("OptionsSchoolId")
                'This is an assigned Id excluded from the Insert query.
                Me.SetNewFlag(False)
            End If
        End Set
    End Property

    Public Property OptionsDefaultId() As Integer
        Get
            Return _optionsDefaultId
        End Get
        Set(ByVal value As Integer)
            If Not value.Equals(_optionsDefaultId) Then
                _optionsDefaultId = value
                NotifyPropertyChanged("OptionsDefaultId")
            End If
        End Set
    End Property

    Public Property SchoolId() As Integer
        Get
            Return _schoolId
        End Get
        Set(ByVal value As Integer)
            If Not value.Equals(_schoolId) Then
                _schoolId = value
                NotifyPropertyChanged("SchoolId")
            End If
        End Set
    End Property

    Public Property Value() As String
        Get
            Return _value
        End Get
        Set(ByVal value As String)
            ' Nothing is rejected before trimming. An all-blank string trims to empty and is
            ' stored as the empty string.
            If value Is Nothing Then Throw New ArgumentNullException
            value = value.Trim
            ' The comparison uses the trimmed text. Setting "  A " over a stored "A" is therefore
            ' no change and raises no notification, while the first assignment over a Nothing
            ' field always stores.
            If Not value.Equals(_value) Then
                _value = value
                NotifyPropertyChanged("Value")
            End If
        End Set
    End Property

    Public Property Sys() As Boolean
        Get
            Return _sys
        End Get
        Set(ByVal value As Boolean)
            If Not value.Equals(_sys) Then
                _sys = value
                NotifyPropertyChanged("Sys")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Returns the Value column only when exactly one row comes back. Zero rows or several rows
    ''' both give String.Empty, so a caller cannot tell a missing option from a stored empty value.
    ''' </summary>
    Public Shared Function Load_Value_ByDescriptionSchoolID(description As String, schoolID As Int32) As String

        Dim returnValue As String = String.Empty
        Using dal As New DataAccess.SqlDataAccessLayer()
            dal.CreateConnection(DataAccess.DatabaseHelper.GetConnectionString())
            dal.Query = "G_OptionsSchool_Value_ByDescriptionSchool"
            dal.AddParameter("@Description", description)
            dal.AddParameter("@SchoolID", schoolID)
            Using dt As DataTable = dal.ExecuteDataTable()
                If dt IsNot Nothing AndAlso dt.Rows.Count = 1 Then
                    ' A DBNull in the Value column would make this CType conversion throw
                    ' InvalidCastException rather than return an empty string.
                    returnValue = CType(dt.Rows(0)("Value"), String)
                End If
            End Using
        End Using
        Return returnValue

    End Function


    ''' <summary>
    ''' Description: This creates a backDoorInsert Call for those instances where a school doesn't
    '''     have any options values.  We don't link this type of b/e query up to any DB so therefore
    '''     we want a clear separation between where this record was fabricated at the Client Level code. 
    ''' </summary>
    ''' <param name="defaultOptionID"></param>
    ''' <param name="schoolID"></param>
    ''' <param name="value"></param>
    ''' <remarks></remarks>
    Public Shared Sub Load_BackDoorInsertUpdate(defaultOptionID As Int32, schoolID As Int32, value As String)
        ' Runs on its own connection with no transaction and touches no instance state, so nothing
        ' is marked changed or saved afterwards.
        Using dal As New DataAccess.SqlDataAccessLayer
            dal.CreateConnection(DataAccess.DatabaseHelper.GetConnectionString())
            dal.Query = "G_OptionsSchool_BackDoorInsertUpdate"
            dal.AddParameter("@DefaultOptionID", defaultOptionID)
            dal.AddParameter("@SchoolID", schoolID)
            dal.AddParameter("@Value", value)
            Dim result = dal.ExecuteNonQuery
            ' Zero affected rows surface as DBConcurrencyException, so a call that writes nothing
            ' is reported as a failure, not ignored.
            If result = 0 Then Throw New DBConcurrencyException
        End Using
    End Sub


    'Delete
    Protected Overrides Sub InternalDelete(ByVal existingTransaction As SqlClient.SqlTransaction)

        ' The connection joins existingTransaction when one is passed. The delete is keyed only on
        ' OptionsSchoolId, so the other fields play no part in which row goes.
        Using dalSession = New DataAccess.SqlDataAccessLayer
            dalSession.CreateConnection(DataAccess.DatabaseHelper.GetConnectionString(), existingTransaction)
            ' Call Begin Transaction.
            dalSession.BeginTransaction()
            dalSession.Query = "G_OptionsSchool_Delete"
            dalSession.AddParameter("@OptionsSchoolID", Me.OptionsSchoolId)
            Dim result = dalSession.ExecuteNonQuery
            ' Throwing here skips CommitTransaction. The Using block still disposes the layer on
            ' the way out.
            If result = 0 Then Throw New DBConcurrencyException
            ' Commit the transaction.
            dalSession.CommitTransaction()

        End Using

    End Sub

    'insert
    Protected Overrides Sub InternalInsert(ByVal existingTransaction As SqlClient.SqlTransaction)

        Using dalSession = New DataAccess.SqlDataAccessLayer
            dalSession.CreateConnection(DataAccess.DatabaseHelper.GetConnectionString(), existingTransaction)
            ' Call Begin Transaction.
            dalSession.BeginTransaction()

            dalSession.Query = "G_OptionsSchool_Insert"
            dalSession.AddParameter("@OptionsDefaultId", Me.OptionsDefaultId)
            dalSession.AddParameter("@SchoolId", Me.SchoolId)
            dalSession.AddParameter("@Value", Me.Value)
            dalSession.AddParameter("@Sys", Me.Sys)

            ' The new key goes through the OptionsSchoolId setter, which raises a notification and
            ' clears the new flag before CommitTransaction runs.
            Me.OptionsSchoolId = dalSession.ExecuteScalarInt()

            ' Commit the transaction.
            dalSession.CommitTransaction()

        End Using

    End Sub

    'Read
    Protected Overrides Sub InternalRead()

        Using dal As New DataAccess.SqlDataAccessLayer
            dal.CreateConnection(DataAccess.DatabaseHelper.GetConnectionString())

            'OK to use sproc without existing transaction because there is only 1 query being used.
            dal.Query = "G_OptionsSchool_Read"
            ' The lookup uses the current OptionsSchoolId, so the key must be set before a read.
            dal.AddParameter("@OptionsSchoolID", Me.OptionsSchoolId)

            Using dt As DataTable = dal.ExecuteDataTable

                ' A record was found.
                If dt IsNot Nothing AndAlso dt.Rows.Count = 1 Then
                    ' Values go through the property setters, so each changed field raises a
                    ' notification, and Value is trimmed and must not be DBNull.
                    Me.OptionsDefaultId = CType(dt.Rows(0)("OptionsDefaultID"), System.Int32)
                    Me.SchoolId = CType(dt.Rows(0)("SchoolID"), System.Int32)
                    Me.Value = CType(dt.Rows(0)("Value"), System.String)
                    Me.Sys = CType(dt.Rows(0)("Sys"), System.Boolean)

                End If
            End Using

        End Using

    End Sub

    'Update
    Protected Overrides Sub InternalUpdate(ByVal existingTransaction As SqlClient.SqlTransaction)

        ' A record with key 0 that is not flagged new is marked new again and handed back to Save
        ' on the same transaction. It then returns, so the update query never runs with id 0.
        If Me.PrimaryKey = 0 Then
            If Not Me.IsNew Then
                Me.SetNewFlag(True)
                ' Call Insert.
                Me.Save(existingTransaction)
                Exit Sub
            End If
        End If

        ' Update requires LoadedData to hold an OptionsSchool. Its values are sent as the
        ' @original parameters alongside the current ones.
        Dim originalData As OptionsSchool = CType(Me.LoadedData, OptionsSchool)
        Using dalSession = New DataAccess.SqlDataAccessLayer
            dalSession.CreateConnection(DataAccess.DatabaseHelper.GetConnectionString(), existingTransaction)
            ' Call Begin Transaction.
            dalSession.BeginTransaction()
            dalSession.Query = "G_OptionsSchool_Update"
            dalSession.AddParameter("@OptionsSchoolId", OptionsSchoolId)
            dalSession.AddParameter("@OptionsDefaultId", OptionsDefaultId)
            dalSession.AddParameter("@SchoolId", SchoolId)
            dalSession.AddParameter("@Value", Value)
            dalSession.AddParameter("@Sys", Sys)
            dalSession.AddParameter("@originalOptionsDefaultId", originalData.OptionsDefaultId)
            dalSession.AddParameter("@originalSchoolId", originalData.SchoolId)
            dalSession.AddParameter("@originalValue", originalData.Value)
            dalSession.AddParameter("@originalSys", originalData.Sys)

            Dim result = dalSession.ExecuteNonQuery()
            ' Zero rows updated means no row matched the key together with the original values.
            ' The exception skips the commit.
            If result = 0 Then Throw New DBConcurrencyException

            ' Commit the transaction.
            dalSession.CommitTransaction()
        End Using

    End Sub

    ''' <summary>
    ''' Copies the fields directly, bypassing the setters, so no notifications fire, Value is not
    ''' trimmed and the new flag is untouched. The original's own loaded data is stored again as
    ''' well. Nothing does nothing, and any other type throws InvalidCastException.
    ''' </summary>
    Protected Overrides Sub RestoreOriginalValues(ByVal obj As Object)

        If obj IsNot Nothing Then
            If Not TypeOf obj Is OptionsSchool Then Throw New InvalidCastException
            Dim _originalData As OptionsSchool = CType(obj, OptionsSchool)

            _optionsSchoolId = _originalData._optionsSchoolId
            _optionsDefaultId = _originalData._optionsDefaultId
            _schoolId = _originalData._schoolId
            _value = _originalData._value
            _sys = _originalData._sys
            Me.StoreLoadedData(_originalData._originallyLoadedData)
        End If

    End Sub

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If obj Is Nothing Then Return False
        ' Other types return False. Every field counts,
        ' including the id, so two records with id 0 and the same values compare equal. With the
        ' VB string =, a Nothing Value equals an empty string.
        If Not TypeOf obj Is OptionsSchool Then Return False
        Dim l As OptionsSchool = CType(obj, OptionsSchool)
        If Me.OptionsSchoolId = l.OptionsSchoolId AndAlso _
                Me.OptionsDefaultId = l.OptionsDefaultId AndAlso _
                Me.SchoolId = l.SchoolId AndAlso _
                Me.Value = l.Value AndAlso _
                Me.Sys = l.Sys _
                     Then Return True
        Return False

    End Function

 
End Class
End Namespace
