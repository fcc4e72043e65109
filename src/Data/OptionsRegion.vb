Imports CorporateV10.DataAccess
Imports CorporateV10.Support

Namespace Data
''' -----------------------------------------------------------------------------
''' Project	: CorporateWeb
''' Class	: Data.OptionsRegion
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Represents the region specific value for an existing base option setting.
''' </summary>
''' -----------------------------------------------------------------------------
<Serializable()> _
Public NotInheritable Class OptionsRegion
    Inherits EditableDataType

#Region " Constructors "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Default Constructor
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Sub New()
    End Sub ' New

    ''' <summary>
    ''' Passing True marks the object as not new even though its key is still 0. InternalUpdate
    ''' turns that combination back into a new save.
    ''' </summary>
    Friend Sub New(ByVal isDefault As Boolean)
        If (isDefault = True) Then
            Me.SetNewFlag(False)
        End If
    End Sub ' New

#End Region ' Constructors

#Region " Properties "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Maps the Key value to the OptionsRegionId.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    <System.ComponentModel.DefaultValue(GetType(Integer), "0")> _
    Public Overrides Property PrimaryKey() As Integer
        Get
            ' Setting PrimaryKey goes through OptionsRegionId, so its new-flag rule applies.
            Return OptionsRegionId
        End Get
        Set(ByVal value As Integer)
            OptionsRegionId = value
        End Set
    End Property

#Region " OptionsRegionId "

    Private _optionsRegionId As Integer
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets and sets the OptionsRegionId property.
    ''' </summary>
    ''' <value>
    ''' Primary Key of the OptionsRegion record.
    ''' </value>
    ''' -----------------------------------------------------------------------------
    <System.ComponentModel.DefaultValue(GetType(Integer), "0")> _
    Public Property OptionsRegionId() As Integer
        Get
            Return _optionsRegionId
        End Get

        Set(ByVal value As Integer)
            ' Assigning the current value changes nothing, so a key of 0 never clears the new flag
            ' here.
            If (value.Equals(_optionsRegionId) = False) Then
                _optionsRegionId = value
                Me.NotifyPropertyChanged("OptionsRegionId")

                Me.SetNewFlag(False) ' Set the new flag to false.
                ' When saving, an existing record will now occur.
            End If
        End Set
    End Property

#End Region ' OptionsRegionId

#Region " OptionsDefaultId "

    Private _optionsDefaultId As Integer
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets and sets the OptionsDefaultId property.
    ''' </summary>
    ''' <value>
    ''' Foreign Key of the OptionsRegion record.
    ''' </value>
    ''' -----------------------------------------------------------------------------
    <System.ComponentModel.DefaultValue(GetType(Integer), "0")> _
    Public Property OptionsDefaultId() As Integer
        Get
            Return _optionsDefaultId
        End Get

        Set(ByVal value As Integer)
            If (value.Equals(_optionsDefaultId) = False) Then
                _optionsDefaultId = value
                Me.NotifyPropertyChanged("OptionsDefaultId")
            End If
        End Set
    End Property

#End Region ' OptionsDefaultId

#Region " RegionId "

    Private _regionId As Integer

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets and sets the RegionId property.
    ''' </summary>
    ''' <value>
    ''' Foreign Key of the Region table.
    ''' </value>
    ''' -----------------------------------------------------------------------------
    <System.ComponentModel.DefaultValue(GetType(Integer), "0")> _
    Public Property RegionId() As Integer
        Get
            Return _regionId
        End Get

        Set(ByVal value As Integer)
            If (value.Equals(_regionId) = False) Then
                _regionId = value
                Me.NotifyPropertyChanged("RegionId")
            End If
        End Set
    End Property

#End Region ' RegionId

#Region " Value "

    Private _value As String

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets and sets the Value property.
    ''' </summary>
    ''' <value>
    ''' True/False, Numeric, String, or Dynamic value.
    ''' </value>
    ''' -----------------------------------------------------------------------------
    Public Property Value() As String
        Get
            Return _value
        End Get

        Set(ByVal value As String)
            ' Nothing is rejected. The value is trimmed before the comparison, so "  10 " is
            ' stored as "10" and a later " 10" raises no change notice.
            If (value Is Nothing) Then
                Throw New ArgumentNullException()
            End If

            value = value.Trim()
            If (value.Equals(_value) = False) Then
                _value = value
                Me.NotifyPropertyChanged("Value")
            End If
        End Set
    End Property

#End Region ' Value

#Region " Sys "

    Private _sys As Boolean

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets and sets the Sys property.
    ''' </summary>
    ''' <value>
    ''' System owned value. Not allowed to edit.
    ''' </value>
    ''' -----------------------------------------------------------------------------
    Public Property Sys() As Boolean
        Get
            Return _sys
        End Get
        Set(ByVal value As Boolean)
            If (value.Equals(_sys) = False) Then
                _sys = value
                Me.NotifyPropertyChanged("Sys")
            End If
        End Set
    End Property

#End Region ' Sys

#End Region ' Properties

#Region " Shared Methods "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get the Value associated with the specified OptionsDefault description and 
    ''' the specified Region.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Public Shared Function Load_Value_ByDescriptionRegion(ByVal description As String, _
                                                           ByVal regionID As Integer) As String
        ' String.Empty is returned when no row or more than one row comes back. Callers therefore
        ' cannot tell a missing setting from one stored as empty.
        Dim returnValue As String = String.Empty

        Using dal As New SqlDataAccessLayer
            dal.CreateConnection(DatabaseHelper.GetConnectionString)
            dal.Query = "G_OptionsRegion_Value_ByRegionAndDescription"
            dal.AddParameter("@Description", description)
            dal.AddParameter("@RegionID", regionID)

            Using table As DataTable = dal.ExecuteDataTable
                If (table Is Nothing = False AndAlso table.Rows.Count = 1) Then ' Load object data.
                    returnValue = CType(table.Rows(0).Item("Value"), String)
                End If ' table
            End Using ' table
        End Using ' dal

        Return returnValue
    End Function ' Load_Value_ByDescriptionRegion

#End Region ' Shared Methods

#Region " Data Methods "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Deletes an existing record within the database based on the current primary key
    ''' property within the object.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Protected Overrides Sub InternalDelete(ByVal existingTransaction As System.Data.SqlClient.SqlTransaction)
        Using dal As New SqlDataAccessLayer
            dal.CreateConnection(DatabaseHelper.GetConnectionString, existingTransaction)
            dal.BeginTransaction()
            dal.Query = "G_OptionsRegion_Delete"
            dal.AddParameter("@OptionsRegionID", OptionsRegionId)

            ' Zero rows affected means no record with this id existed to delete. The exception
            ' skips CommitTransaction.
            If (dal.ExecuteNonQuery = 0) Then Throw New System.Data.DBConcurrencyException
            dal.CommitTransaction()
        End Using ' dal
    End Sub ' DataDelete

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Inserts a new record into the database.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Protected Overrides Sub InternalInsert(ByVal existingTransaction As SqlClient.SqlTransaction)
        Using dal As New SqlDataAccessLayer
            dal.CreateConnection(DatabaseHelper.GetConnectionString, existingTransaction)
            dal.BeginTransaction()

            dal.Query = "G_OptionsRegion_Insert"

            dal.AddParameter("@OptionsDefaultId", OptionsDefaultId)
            dal.AddParameter("@RegionId", RegionId)
            dal.AddParameter("@Value", Value)
            dal.AddParameter("@Sys", Sys)

            ' The new id goes through the property setter, which marks the object as not new.
            OptionsRegionId = dal.ExecuteScalarInt()

            dal.CommitTransaction()
        End Using ' dal
    End Sub ' DataInsert

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Loads the current object values from the database, based on the primary key
    ''' within the object.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Protected Overrides Sub InternalRead()
        Using dal As New SqlDataAccessLayer
            dal.CreateConnection(DatabaseHelper.GetConnectionString)
            dal.Query = "G_OptionsRegion_Read"
            dal.AddParameter("@OptionsRegionID", OptionsRegionId)

            Using table As DataTable = dal.ExecuteDataTable
                ' Exactly one row is required. Value passes through its setter, so the loaded text
                ' is trimmed.
                If (table Is Nothing = False AndAlso table.Rows.Count = 1) Then ' Load object data.

                    OptionsDefaultId = table.Rows(0).Item("OptionsDefaultID")
                    RegionId = table.Rows(0).Item("RegionID")
                    Value = table.Rows(0).Item("Value")
                    Sys = table.Rows(0).Item("Sys")

                End If ' table
            End Using ' table
        End Using ' dal 
    End Sub ' DataRead

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Updates an existing record within the database based on the current primary key
    ''' property within the object.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Protected Overrides Sub InternalUpdate(ByVal existingTransaction As System.Data.SqlClient.SqlTransaction)
        ' A key of 0 with the new flag cleared, as New(True) leaves it, has no row to update. The
        ' flag is set back and Save is re-entered with the same transaction, as a new object would
        ' be.
        If (Me.PrimaryKey = 0 AndAlso Me.IsNew = False) Then
            Me.SetNewFlag(True)
            Me.Save(existingTransaction)
            Return
        End If

        ' Snapshot of the values as loaded. It is needed only past the early return above and must
        ' not be Nothing.
        Dim commandData As OptionsRegion = CType(Me.LoadedData, OptionsRegion)
        Using dal As New SqlDataAccessLayer
            dal.CreateConnection(DatabaseHelper.GetConnectionString, existingTransaction)
            dal.BeginTransaction()

            dal.Query = "G_OptionsRegion_Update"

            dal.AddParameter("@OptionsRegionId", OptionsRegionId)
            dal.AddParameter("@OptionsDefaultId", OptionsDefaultId)
            dal.AddParameter("@RegionId", RegionId)
            dal.AddParameter("@Value", Value)
            dal.AddParameter("@Sys", Sys)

            dal.AddParameter("@originalOptionsDefaultId", commandData.OptionsDefaultId)
            dal.AddParameter("@originalRegionId", commandData.RegionId)
            dal.AddParameter("@originalValue", commandData.Value)
            dal.AddParameter("@originalSys", commandData.Sys)

            ' Zero rows changed means the record was altered or removed since it was loaded. The
            ' exception skips CommitTransaction.
            If (dal.ExecuteNonQuery = 0) Then Throw New System.Data.DBConcurrencyException
            dal.CommitTransaction()
        End Using
    End Sub ' DataUpdate

#End Region ' Data Methods

#Region " Support Methods "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Restore the objects original values.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Protected Overrides Sub RestoreOriginalValues(ByVal obj As Object)
        If (obj Is Nothing = False) Then

            If TypeOf obj Is OptionsRegion = False Then
                Throw New InvalidCastException
            End If

            Dim commandData As OptionsRegion = CType(obj, OptionsRegion)

            ' Direct field writes skip trimming, change notices and the new-flag rule.
            _optionsRegionId = commandData._optionsRegionId
            _optionsDefaultId = commandData._optionsDefaultId
            _regionId = commandData._regionId
            _value = commandData._value
            _sys = commandData._sys

            Me.StoreLoadedData(commandData._originallyLoadedData)
        End If
    End Sub ' RestoreOriginalValues

#End Region ' Support Methods

#Region " Overriding "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Determines whether two instances are equal.
    ''' </summary>
    ''' <param name="obj"> 
    ''' <param>An <see cref="Object"/>, to compare with this instance of <see cref="OptionsRegion"/>.</param>
    ''' </param>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If (obj Is Nothing) Then
            Return False
        End If

        If TypeOf obj Is OptionsRegion = False Then
            Return False
        End If

        Dim compare As OptionsRegion = CType(obj, OptionsRegion)

        ' Uses the VB = operator, so a Nothing Value equals "". Passing another type returns
        ' False.
        Return (Me.OptionsRegionId = compare.OptionsRegionId) AndAlso _
               (Me.OptionsDefaultId = compare.OptionsDefaultId) AndAlso _
               (Me.RegionId = compare.RegionId) AndAlso _
               (Me.Value = compare.Value) AndAlso _
               (Me.Sys = compare.Sys)
    End Function ' Equals

#End Region ' Overriding

End Class ' OptionsRegion
End Namespace
