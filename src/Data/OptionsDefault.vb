Imports System.Data.SqlClient

Imports CorporateV10.DataAccess
Imports CorporateV10.Support

Namespace Data
''' <summary>
''' A default option setting that can be read but not inserted, updated or deleted through the base
''' class; lookups go by description or id.
''' </summary>
Public NotInheritable Class OptionsDefault
    Inherits Support.EditableDataType

#Region "MemberVariables"

    Private _optionsDefaultId As Integer
    ''' <summary>
    ''' These fields start as Nothing, so Description, ValueData and ToolTip return Nothing until
    ''' assigned or read.
    ''' </summary>
    Private _description As String
    Private _valueData As String
    Private _toolTip As String
    Private _sys As Boolean

#End Region

#Region "Properties"
    Public Overrides Property PrimaryKey() As Integer
        Get
            Return Me.OptionsDefaultId
        End Get
        Set(value As Integer)
            Me.OptionsDefaultId = value
        End Set
    End Property

    Public Property OptionsDefaultId() As Integer
        Get
            Return Me._optionsDefaultId
        End Get
        Set(value As Integer)
            'If they are directly assigning a value to it and the value is not changing, return
            If Not value.Equals(Me._optionsDefaultId) Then
                Me._optionsDefaultId = value
                Me.NotifyPropertyChanged("OptionsDefaultId")

                ' Only set to false when the primary keys are changing
                Me.SetNewFlag(False)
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

            ' Trim the variable
            value = value.Trim()

            ' Trimming happens before the comparison, so " A " after "A" counts as no change and
            ' raises no notification.
            If Not value.Equals(_description) Then
                _description = value
                NotifyPropertyChanged("Description")
            End If
        End Set
    End Property

    Public Property ValueData() As String
        Get
            Return _valueData
        End Get
        Set(value As String)
            If value Is Nothing Then
                Throw New ArgumentNullException
            End If

            ' Trim the variable
            value = value.Trim()

            If Not value.Equals(_valueData) Then
                _valueData = value
                ' Notified under the name "Value", matching the column, not the property name.
                Me.NotifyPropertyChanged("Value")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike Description and ValueData, the value is neither trimmed nor checked for Nothing
    ''' before value.Equals.
    ''' </summary>
    Public Property ToolTip() As String
        Get
            Return Me._toolTip
        End Get
        Set(value As String)
            'If they are directly assigning a value to it and the value is not changing, return
            If Not value.Equals(Me._toolTip) Then
                Me._toolTip = value
                Me.NotifyPropertyChanged("ToolTip")
            End If
        End Set
    End Property

    Public Property Sys() As Boolean
        Get
            Return Me._sys
        End Get
        Set(value As Boolean)
            'If they are directly assigning a value to it and the value is not changing, return
            If Not value.Equals(Me._sys) Then
                Me._sys = value
                Me.NotifyPropertyChanged("Sys")
            End If
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Returns String.Empty when the query does not give exactly one row, so a missing option and
    ''' an empty value look the same.
    ''' </summary>
    Public Shared Function Load_Value_ByDescription(description As String) As String
        Dim foundValue As String = String.Empty
        If foundValue = String.Empty Then
            Using sqlDac As New SqlDataAccessLayer

                'Set the SQL connection
                sqlDac.CreateConnection(DatabaseHelper.GetConnectionString)

                'Set the procedure for the query that will load the option value
                sqlDac.Query = "G_OptionsDefault_Value_ByDescription"

                'pass in the description of the option
                sqlDac.AddParameter("@Description", description)

                'Perform the query and store the results
                Using results As DataTable = sqlDac.ExecuteDataTable()

                    'Check to make sure that we actually received a row back
                    If Not results Is Nothing AndAlso results.Rows.Count = 1 Then
                        foundValue = CStr(results.Rows(0)("Value"))
                    End If
                End Using
            End Using
        End If
        Return foundValue
    End Function

    ''' <summary>
    ''' Returns 0 when the query does not give exactly one row.
    ''' </summary>
    Public Shared Function Load_ID_ByDescription(description As String) As Integer
        Dim defaultId As Integer

        Using sqlDac As New SqlDataAccessLayer

            'Set the SQL connection
            sqlDac.CreateConnection(DatabaseHelper.GetConnectionString)

            'Set the procedure for the query that will load the option ID
            sqlDac.Query = "G_OptionsDefault_ID_ByDescription"

            'pass in the description of the option
            sqlDac.AddParameter("@Description", description)

            'Perform the query and store the results
            Using results As DataTable = sqlDac.ExecuteDataTable()

                'Check to make sure that we actually received a row back
                If Not results Is Nothing AndAlso results.Rows.Count = 1 Then
                    defaultId = CInt(results.Rows(0)("OptionsDefaultID"))
                End If
            End Using
        End Using

        Return defaultId
    End Function

    ''' <summary>
    ''' Returns Nothing unless exactly one row comes back. If the row id is 0 the id setter sees no
    ''' change and the new flag stays set.
    ''' </summary>
    Public Shared Function LoadDefaultOption_ByDescription(description As String) As OptionsDefault
        Dim DefaultOption As OptionsDefault = Nothing

        Using sqlDac As New SqlDataAccessLayer
            'Set the SQL connection
            sqlDac.CreateConnection(DatabaseHelper.GetConnectionString)

            'Set the procedure for the query that will load the option
            sqlDac.Query = "G_OptionsDefault_ReadByDescription"

            'pass in the description of the option
            sqlDac.AddParameter("@Description", description)

            'Perform the query and store the results
            Using results As DataTable = sqlDac.ExecuteDataTable()

                'Check to make sure that we actually received a row back
                If Not results Is Nothing AndAlso results.Rows.Count = 1 Then
                    DefaultOption = New OptionsDefault
                    DefaultOption.OptionsDefaultId = CInt(results.Rows(0)("OptionsDefaultID"))
                    ' Taken from the argument, trimmed by the setter, not from the stored row.
                    DefaultOption.Description = description
                    DefaultOption.ValueData = CStr(results.Rows(0)("Value"))
                    DefaultOption.ToolTip = CStr(results.Rows(0)("ToolTip"))
                    DefaultOption.Sys = CBool(results.Rows(0)("Sys"))
                End If
            End Using
        End Using

        Return DefaultOption
    End Function


    ''' <summary>
    ''' Uses no instance state, runs without a transaction and ignores the affected-row count.
    ''' </summary>
    Public Sub UpdateDefaultCorpOrgStatus(status As String)
        Using sqlDac As New SqlDataAccessLayer
            'Set the SQL connection
            sqlDac.CreateConnection(DatabaseHelper.GetConnectionString)

            'Set the procedure that will update the default status
            sqlDac.Query = "G_OptionsDefault_UpdateCorpOrgStatus"

            'pass in the new status
            sqlDac.AddParameter("@status", status)

            'Perform the query
            sqlDac.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' This class persists changes only through UpdateDefaultCorpOrgStatus; the base-class delete,
    ''' insert and update paths all throw.
    ''' </summary>
    Protected Overrides Sub InternalDelete(existingTransaction As SqlTransaction)
        Throw New NotSupportedException
    End Sub

    Protected Overrides Sub InternalInsert(existingTransaction As SqlTransaction)
        Throw New NotSupportedException
    End Sub

    ''' <summary>
    ''' OptionsDefaultId is the lookup key and is not reloaded; unless exactly one row comes back,
    ''' the fields keep their values.
    ''' </summary>
    Protected Overrides Sub InternalRead()
        Using sqlDac As New SqlDataAccessLayer()

            ' Setup the connection to the database
            sqlDac.CreateConnection(DatabaseHelper.GetConnectionString)

            ' Setup the query
            sqlDac.Query = "G_OptionsDefault_Read"

            ' Add paramaters
            sqlDac.AddParameter("@OptionsDefaultID", Me.OptionsDefaultId)

            ' Excute Query
            Using dt As DataTable = sqlDac.ExecuteDataTable()

                ' Make sure that we pulled back valid data
                If Not dt Is Nothing AndAlso dt.Rows.Count = 1 Then
                    ' Load the variables 
                    Me.Description = CStr(dt.Rows(0)("Description"))
                    ' The setter trims the stored value, and a NULL in any of these columns fails
                    ' the conversion.
                    Me.ValueData = CStr(dt.Rows(0)("Value"))
                    Me.ToolTip = CStr(dt.Rows(0)("ToolTip"))
                    Me.Sys = CBool(dt.Rows(0)("Sys"))
                End If
            End Using
        End Using
    End Sub

    Protected Overrides Sub InternalUpdate(existingTransaction As SqlTransaction)
        Throw New NotSupportedException
    End Sub

    ''' <summary>
    ''' Copies fields directly, bypassing setters, so no notifications fire and values are not
    ''' trimmed again; Nothing changes nothing.
    ''' </summary>
    Protected Overrides Sub RestoreOriginalValues(obj As Object)
        If Not obj Is Nothing Then
            ' Make sure the correct object type was passed in
            If Not TypeOf obj Is OptionsDefault Then
                Throw New InvalidCastException
            End If

            ' Cast the passed in a temp variable to restore
            Dim tempVar As OptionsDefault = DirectCast(obj, OptionsDefault)

            ' Restore all of the member variables
            Me._optionsDefaultId = tempVar._optionsDefaultId
            Me._description = tempVar._description
            Me._valueData = tempVar._valueData
            Me._toolTip = tempVar._toolTip
            Me._sys = tempVar._sys

            ' Restore the original state of the deep loaded data
            Me.StoreLoadedData(tempVar._originallyLoadedData)
        End If
    End Sub


    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing Then Return False 'The object they are passing in cannot be nothing
        ' Nothing and any other type return False.
        If Not TypeOf obj Is OptionsDefault Then
            Return False
        End If

        Dim tObj As OptionsDefault
        tObj = DirectCast(obj, OptionsDefault)

        Return Me.OptionsDefaultId = tObj.OptionsDefaultId AndAlso
            Me.Description = tObj.Description AndAlso
            Me.ValueData = tObj.ValueData AndAlso
            Me.ToolTip = tObj.ToolTip AndAlso
            Me.Sys = tObj.Sys
    End Function

#End Region

End Class
End Namespace
