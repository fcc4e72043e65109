' Keeps one custom pay period, a region id and start date keyed by PayPeriodId, and moves it to
' and from the database through the G_CustomPayPeriods stored procedures. The EditableDataType
' overrides for insert, update and delete each open a SqlDataAccessLayer on the passed
' transaction, begin a transaction, and commit only if no exception was thrown first. Setters
' raise change notices only when the value differs, and a key change marks the object as not new.
' Update and delete treat zero affected rows as DBConcurrencyException, and update also sends the
' values held in LoadedData.
Imports CorporateV10.DataAccess


Namespace Data
''' -----------------------------------------------------------------------------
''' Project	: CorporateWeb
''' Class	: Data.CustomPayPeriod
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Save and Retrieve information about Custom Pay Periods.
''' </summary>
''' -----------------------------------------------------------------------------
<Serializable()> _
Public NotInheritable Class CustomPayPeriod
    Inherits CorporateV10.Support.EditableDataType

#Region " Constructors "

    Public Sub New()
    End Sub


#End Region ' Constructors

#Region " Properties "

    ''' <summary>
    ''' PrimaryKey is an alias for PayPeriodId, so setting it runs the same change check, notice and
    ''' SetNewFlag(False).
    ''' </summary>
    <System.ComponentModel.DefaultValue(GetType(Integer), "0")> _
    Public Overrides Property PrimaryKey() As Integer
        Get
            Return PayPeriodId
        End Get
        Set(ByVal value As Integer)
            PayPeriodId = value
        End Set
    End Property

    Private _payPeriodId As Integer
    Public Property PayPeriodId() As Integer
        Get
            Return _payPeriodId
        End Get

        Set(ByVal value As Integer)
            ' Assigning the current value does nothing, so setting the key to 0 on a fresh object
            ' (already 0) leaves it new.
            If (value.Equals(_payPeriodId) = False) Then
                _payPeriodId = value
                Me.NotifyPropertyChanged("PayPeriodId")

                ' Any real key change, including the identity InternalInsert assigns, calls
                ' SetNewFlag(False).
                Me.SetNewFlag(False)
            End If
        End Set
    End Property

    Private _regionId As Integer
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

    Private _startDate As Date
    ''' <summary>
    ''' DefaultValue is metadata only; it does not set _startDate, which starts at Date's default.
    ''' </summary>
    <System.ComponentModel.DefaultValue(GetType(Date), "06/29/1967")> _
    Public Property StartDate() As Date
        Get
            Return _startDate
        End Get
        Set(ByVal value As Date)
            If (value.Equals(_startDate) = False) Then
                _startDate = value

                ' SortDate follows StartDate except for this one tick value: set StartDate to D1,
                ' then to this value, and SortDate still holds D1.
                If (value <> New Date(599266080000000000)) Then ' 01/01/1900
                    _sortDate = value
                End If

                Me.NotifyPropertyChanged("StartDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Changes only through the StartDate setter or Friend access from the assembly, and raises no
    ''' notice of its own.
    ''' </summary>
    Friend _sortDate As Date
    Public ReadOnly Property SortDate() As Date
        Get
            Return _sortDate
        End Get
    End Property

#End Region ' Properties

#Region " Data Methods "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Delete an existing Custom Pay Period.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Protected Overrides Sub InternalDelete(ByVal existingTransaction As SqlClient.SqlTransaction)
        Using dal As New SqlDataAccessLayer
            dal.CreateConnection(DatabaseHelper.GetConnectionString, existingTransaction)
            dal.Query = "G_CustomPayPeriods_Delete"
            dal.AddParameter("@PayPeriodID", PayPeriodId)

            dal.BeginTransaction()
            ' Zero rows deleted becomes DBConcurrencyException, and the throw skips
            ' CommitTransaction.
            If dal.ExecuteNonQuery = 0 Then Throw New System.Data.DBConcurrencyException
            dal.CommitTransaction()
        End Using ' dal
    End Sub ' DataDelete

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Insert a new Custom Pay Period.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Protected Overrides Sub InternalInsert(ByVal existingTransaction As SqlClient.SqlTransaction)
        Using dal As New SqlDataAccessLayer
            dal.CreateConnection(DatabaseHelper.GetConnectionString, existingTransaction)
            dal.Query = "G_CustomPayPeriods_Insert"

            dal.AddParameter("@RegionId", RegionId)
            dal.AddParameter("@StartDate", StartDate)

            dal.BeginTransaction()
            ' The scalar result becomes the key through the setter, so it raises a notice and
            ' clears the new flag before the commit.
            PayPeriodId = dal.ExecuteScalarInt()
            dal.CommitTransaction()
        End Using ' dal
    End Sub ' DataInsert

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Load an existing Custom Pay Period.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Protected Overrides Sub InternalRead()
        Using dal As New SqlDataAccessLayer
            dal.CreateConnection(DatabaseHelper.GetConnectionString)
            dal.Query = "G_CustomPayPeriods_Read"
            dal.AddParameter("@PayPeriodID", PayPeriodId)

            Using table As DataTable = dal.ExecuteDataTable
                ' No row, several rows or no table leaves every field as it was, with no error.
                If (table Is Nothing = False AndAlso table.Rows.Count = 1) Then ' Load object data.

                    RegionId = table.Rows(0).Item("RegionID")
                    ' Goes through the StartDate setter, so SortDate is updated by the load as
                    ' well.
                    StartDate = table.Rows(0).Item("StartDate")

                End If ' table
            End Using ' table
        End Using ' dal
    End Sub ' DataRead

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Update an existing Custom Pay Period.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Protected Overrides Sub InternalUpdate(ByVal existingTransaction As SqlClient.SqlTransaction)
        ' LoadedData must hold a CustomPayPeriod or CType throws; its RegionId and StartDate go as
        ' the @original parameters.
        Dim commandData As CustomPayPeriod = CType(Me.LoadedData, CustomPayPeriod)

        Using dal As New SqlDataAccessLayer()
            dal.CreateConnection(DatabaseHelper.GetConnectionString, existingTransaction)

            dal.Query = "G_CustomPayPeriods_Update"

            dal.AddParameter("@PayPeriodId", PayPeriodId)
            dal.AddParameter("@RegionId", RegionId)
            dal.AddParameter("@StartDate", StartDate)

            dal.AddParameter("@originalRegionId", commandData.RegionId)
            dal.AddParameter("@originalStartDate", commandData.StartDate)

            dal.BeginTransaction()
            If dal.ExecuteNonQuery = 0 Then Throw New System.Data.DBConcurrencyException ' object has been updated by another user.
            dal.CommitTransaction()
        End Using ' dal
    End Sub ' DataUpdate

#End Region ' Data Methods

#Region " Support Methods "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Restore the loaded values back into the object.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Protected Overrides Sub RestoreOriginalValues(ByVal obj As Object)
        ' A Nothing argument leaves the object unchanged; any other type raises
        ' InvalidCastException.
        If (obj Is Nothing = False) Then

            If TypeOf obj Is CustomPayPeriod = False Then
                Throw New InvalidCastException
            End If

            Dim commandData As CustomPayPeriod = CType(obj, CustomPayPeriod)

            ' Direct field writes skip the setters: no notices, no new-flag change, and SortDate
            ' keeps its current value.
            _payPeriodId = commandData._payPeriodId
            _regionId = commandData._regionId
            _startDate = commandData._startDate

            ' Carries over the source's loaded snapshot, so a later update sends the same original
            ' values.
            Me.StoreLoadedData(commandData._originallyLoadedData)
        End If
    End Sub ' RestoreOriginalValues

#End Region ' Support Methods

#Region " Overriding "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Override the "Equals" method to compare actual values inside of the class
    ''' and not the objects 
    ''' </summary>
    ''' <param name="obj"> 
    ''' <param>An <see cref="Object"/>, to compare with this instance</param>
    ''' </param>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' Key, region and start date are compared by value; two unsaved objects with key 0 and the
        ' same region and date are equal.
        If (obj Is Nothing) Then
            Return False
        End If

        If TypeOf obj Is CustomPayPeriod = False Then
            Return False
        End If

        Dim compare As CustomPayPeriod = CType(obj, CustomPayPeriod)

        ' SortDate is not compared. Passing a different type returns False.
        Return (PayPeriodId = compare.PayPeriodId) AndAlso _
               (RegionId = compare.RegionId) AndAlso _
               (StartDate = compare.StartDate)
    End Function ' Equals

#End Region ' Overriding

End Class ' CustomPayPeriod
End Namespace
