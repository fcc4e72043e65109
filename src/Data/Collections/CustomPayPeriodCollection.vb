Imports CorporateV10.DataAccess
Imports CorporateV10.Support

Namespace Data.Collections
''' <summary>
''' Both loaders fill the same three CustomPayPeriod fields from the same columns and differ only in
''' the procedure and its single parameter, so a column change must be made in both.
''' </summary>
Public NotInheritable Class CustomPayPeriodCollection
    Inherits EditableCollection(Of CustomPayPeriod)


    ''' <summary>
    ''' Rows keep procedure order, and a NULL in any column read here throws InvalidCastException. A
    ''' Nothing table gives an empty collection.
    ''' </summary>
    Public Shared Function LoadBySchoolID(ByVal schoolID As Integer) As CustomPayPeriodCollection
        Dim returnList As New CustomPayPeriodCollection

        Using dal As New SqlDataAccessLayer
            dal.CreateConnection(DatabaseHelper.GetConnectionString)
            dal.Query = "G_CustomPayPeriods_LoadBySchoolID"
            dal.AddParameter("@SchoolID", schoolID)

            ' Every value copied out of dt is an Integer or a Date, so the returned items keep no
            ' reference to the table after this Using disposes it.
            Using dt As DataTable = dal.ExecuteDataTable
                If dt IsNot Nothing Then
                    Dim payPeriod As CustomPayPeriod

                    For loopCounter = 0 To dt.Rows.Count - 1
                        payPeriod = New CustomPayPeriod() 'This is where we need our custom pay period
                        payPeriod.PayPeriodId = CType(dt.Rows(loopCounter)("PayPeriodID"), Integer)
                        payPeriod.RegionId = CType(dt.Rows(loopCounter)("RegionID"), Integer)
                        ' Date is the Visual Basic name for DateTime, so a datetime column value
                        ' converts directly; only a DBNull fails the cast.
                        payPeriod.StartDate = CType(dt.Rows(loopCounter)("StartDate"), Date)
                        ' After loading, _sortDate always equals StartDate.
                        payPeriod._sortDate = payPeriod.StartDate
                        returnList.Add(payPeriod)
                    Next
                End If
            End Using
        End Using
        Return returnList
    End Function

    ''' <summary>
    ''' Same mapping as LoadBySchoolID but filtered by region: a Nothing table gives an empty
    ''' collection, rows keep procedure order, and a NULL PayPeriodID, RegionID or StartDate throws
    ''' InvalidCastException.
    ''' </summary>
    Public Shared Function LoadByRegionID(ByVal regionID As Integer) As CustomPayPeriodCollection
        Dim returnList As New CustomPayPeriodCollection

        Using dal As New SqlDataAccessLayer
            dal.CreateConnection(DatabaseHelper.GetConnectionString)
            dal.Query = "G_CustomPayPeriods_LoadByRegionID"
            dal.AddParameter("@RegionID", regionID)

            Using dt As DataTable = dal.ExecuteDataTable
                If dt IsNot Nothing Then
                    Dim payPeriod As CustomPayPeriod

                    For loopCounter = 0 To dt.Rows.Count - 1
                        payPeriod = New CustomPayPeriod() 'This is where we need our custom pay period
                        payPeriod.PayPeriodId = CType(dt.Rows(loopCounter)("PayPeriodID"), Integer)
                        payPeriod.RegionId = CType(dt.Rows(loopCounter)("RegionID"), Integer)
                        payPeriod.StartDate = CType(dt.Rows(loopCounter)("StartDate"), Date)
                        ' This keeps _sortDate equal to StartDate here as well, so items from both
                        ' loaders carry the same value in both fields.
                        payPeriod._sortDate = payPeriod.StartDate
                        returnList.Add(payPeriod)
                    Next
                End If
            End Using
        End Using
        Return returnList
    End Function

End Class
End Namespace
