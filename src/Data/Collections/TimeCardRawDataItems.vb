' Loads time-card rows for a set of schools by running one stored procedure per school on a single
' shared connection. Every non-empty result is merged into one DataTable, sorted through its
' default view, and mapped row by row into a TimeCardRawDataItem inside a BindingList. The two
' region loaders first turn a region ID into school IDs through
' Schools.LoadAllSchoolIDsByRegionID, while LoadTCRawDataBySchoolIDs takes the IDs directly. The
' first two loaders switch to an FLSA procedure and read extra salaried columns when the database
' version is above 11.2.6116; the third always uses the base procedure and sorts without SchoolID.
' Each loader returns a new list, empty when nothing is found.
Imports System.ComponentModel
Imports CorporateV10.DataAccess

Namespace Data.Collections

''' <summary>
''' Holds only Shared loaders, so callers use it without creating an instance.
''' </summary>
Public Class TimeCardRawDataItems
#Region "Loading"
    ''' <summary>
    ''' Returns one item per time-card row for every school in the region, ordered by PersonID, then
    ''' SchoolID, then rounded punch-in. personid defaults to 0 and paycodeIDs is one string; both
    ''' are passed to the procedure unchanged, so how 0 or the string's format is read is decided
    ''' there.
    ''' </summary>
    Public Shared Function LoadTCRawDataByRegionID(regionID As Integer, paycodeIDs As String, payPeriodStartDate As DateTime, payPeriodEnddate As DateTime, Optional personid As Integer = 0) As BindingList(Of TimeCardRawDataItem)
        Dim l_Results As New BindingList(Of TimeCardRawDataItem)
        Dim l_IsSalaried As Boolean
        ' Stays Nothing until the first school that returns rows, so it also tells the code after
        ' the loop whether anything was found.
        Dim l_TCData As DataTable = Nothing

        Try

            'Get all Schools in the region
            Dim l_SchoolIDs As List(Of Integer) = Schools.LoadAllSchoolIDsByRegionID(regionID)

            ' Get data for every school 
            ' Combine the data.
            Using l_DA As New SqlDataAccessLayer
                ' One connection serves every school's query and is released when the Using block
                ' ends.
                l_DA.CreateConnection(DatabaseHelper.GetConnectionString)

                For Each l_SchoolID As Integer In l_SchoolIDs
                    ' Above 11.2.6116 (e.g. 11.2.6117 or 12.0) the FLSA procedure runs and its
                    ' extra columns are read during mapping; 11.2.6116 or lower uses the base
                    ' procedure. The value left after the last school decides the mapping for all
                    ' rows.
                    l_IsSalaried = DatabaseHelper.GetDatabaseVersion() > New Version(11, 2, 6116)
                    If l_IsSalaried Then
                        l_DA.Query = "PR_TimeCard_RoundedTimeByPersonIDSchoolID_FLSA"
                    Else
                        l_DA.Query = "PR_TimeCard_RoundedTimeByPersonIDSchoolID"
                    End If

                    ' The same five parameters are supplied for each school, with only
                    ' @PrimarySchoolID changing between iterations.
                    l_DA.AddParameter("@PrimarySchoolID", l_SchoolID)
                    l_DA.AddParameter("@StartDate", payPeriodStartDate)
                    l_DA.AddParameter("@EndDate", payPeriodEnddate)
                    l_DA.AddParameter("@PayCodeIDs", paycodeIDs)
                    l_DA.AddParameter("@PersonID", personid)

                    ' A school with no rows is skipped, so it contributes neither schema nor rows
                    ' to the combined table.
                    Using l_TCData_Temp As DataTable = l_DA.ExecuteDataTable()
                        If l_TCData_Temp.Rows.Count > 0 Then
                            If l_TCData Is Nothing Then
                                ' Clone copies the columns but no rows, so the first non-empty
                                ' result fixes the combined table's schema and later results are
                                ' copied into it row by row.
                                l_TCData = l_TCData_Temp.Clone()
                            End If
                            For Each row As DataRow In l_TCData_Temp.Rows
                                l_TCData.ImportRow(row)
                            Next
                        End If
                    End Using

                Next
            End Using

            ' No data is found
            If l_TCData Is Nothing OrElse l_TCData.Rows.Count = 0 Then Return l_Results

            ' Sort Ascending by PersonID, SchoolID and PunchInDateTimeRound
            l_TCData.DefaultView.Sort = "PersonID, SchoolID, PunchInDateTimeRound"

            ' Procesing data
            For Each l_DataRow As DataRowView In l_TCData.DefaultView
                ' Rows are read through the sorted view, so the list follows the sort; e.g. person
                ' 5 at school 2 comes before person 5 at school 3, and both come before person 6.
                Dim l_Item As New TimeCardRawDataItem
                With l_Item
                    ' DirectCast needs each value to already be the named type; a DBNull or a
                    ' differently typed value, such as an Int64 for an Integer field, throws
                    ' InvalidCastException, which the Catch rethrows.
                    ._personID = DirectCast(l_DataRow("PersonID"), Integer)
                    ._employeeName = DirectCast(l_DataRow("EmployeeName"), String)
                    ._schoolID = DirectCast(l_DataRow("SchoolID"), Integer)
                    ._primarySchoolID = DirectCast(l_DataRow("PrimarySchoolID"), Integer)
                    ._employeeSchoolID = DirectCast(l_DataRow("EmployeeSchoolID"), Integer)
                    ._workAreaID = DirectCast(l_DataRow("WorkAreaID"), Integer)
                    ._departmentID = DirectCast(l_DataRow("DepartmentID"), Integer)
                    ._payCodeID = DirectCast(l_DataRow("PayCodeID"), Integer)
                    ._punchInDateTime = DirectCast(l_DataRow("PunchInDateTime"), DateTime)
                    ._punchOutDateTime = DirectCast(l_DataRow("PunchOutDateTime"), DateTime)
                    ._punchInDateTimeRound = DirectCast(l_DataRow("PunchInDateTimeRound"), DateTime)
                    ._punchOutDateTimeRound = DirectCast(l_DataRow("PunchOutDateTimeRound"), DateTime)
                    ._payOT = DirectCast(l_DataRow("PayOT"), Boolean)
                    ._totalMinutes = DirectCast(l_DataRow("TotalMinutes"), Integer)
                    ._stHours = DirectCast(l_DataRow("STHours"), Decimal)
                    ._strate = DirectCast(l_DataRow("STRate"), Decimal)
                    ._otHours = DirectCast(l_DataRow("OTHours"), Decimal)
                    ._otrate = DirectCast(l_DataRow("OTRate"), Decimal)
                    ' Salaried (FLSA) properties
                    If l_IsSalaried Then
                        ' Read only when the FLSA procedure ran, and assigned through properties
                        ' rather than the backing fields used above; for the base procedure these
                        ' members are left as the item was constructed.
                        .HalfOTRate = DirectCast(l_DataRow("HalfOTRate"), Decimal)
                        .STHours_Salary = DirectCast(l_DataRow("STHours_Salary"), Decimal)
                        .HOTHours_Salary = DirectCast(l_DataRow("HOTHours_Salary"), Decimal)
                        .FOTHours_Salary = DirectCast(l_DataRow("FOTHours_Salary"), Decimal)
                        .IsSalariedNonExempt = DirectCast(l_DataRow("IsSalariedNonExempt"), Boolean)
                        .ContractHours = DirectCast(l_DataRow("ContractHours"), Integer)
                    End If
                End With
                ' Items are added in view order, so the list's index order is the sort order.
                l_Results.Add(l_Item)
            Next
        Catch ex As Exception
            ' Throw with no operand rethrows the same exception with its stack trace intact, so
            ' the caller never receives a partial list.
            Throw
        End Try

        ' Empty when the region has no schools or no school returned rows.
        Return l_Results
    End Function
    ''' <summary>
    ''' Same flow as LoadTCRawDataByRegionID, but the school IDs come from the caller. An empty list
    ''' runs no query and returns an empty result; a duplicated ID is queried twice and its rows
    ''' appear twice.
    ''' </summary>
    Public Shared Function LoadTCRawDataBySchoolIDs(schoolIDList As List(Of Integer), paycodeIDs As String, payPeriodStartDate As DateTime, payPeriodEnddate As DateTime, Optional personid As Integer = 0) As BindingList(Of TimeCardRawDataItem)
        Dim l_Results As New BindingList(Of TimeCardRawDataItem)
        Dim l_IsSalaried As Boolean
        Dim l_TCData As DataTable = Nothing

        Try
            ' Get data for every school 
            ' Combine the data.
            Using l_DA As New SqlDataAccessLayer
                l_DA.CreateConnection(DatabaseHelper.GetConnectionString)

                For Each l_SchoolID As Integer In schoolIDList
                    ' With an empty schoolIDList this is never set and stays False, but the method
                    ' then returns before any mapping uses it.
                    l_IsSalaried = DatabaseHelper.GetDatabaseVersion() > New Version(11, 2, 6116)
                    If l_IsSalaried Then
                        l_DA.Query = "PR_TimeCard_RoundedTimeByPersonIDSchoolID_FLSA"
                    Else
                        l_DA.Query = "PR_TimeCard_RoundedTimeByPersonIDSchoolID"
                    End If

                    l_DA.AddParameter("@PrimarySchoolID", l_SchoolID)
                    l_DA.AddParameter("@StartDate", payPeriodStartDate)
                    l_DA.AddParameter("@EndDate", payPeriodEnddate)
                    l_DA.AddParameter("@PayCodeIDs", paycodeIDs)
                    l_DA.AddParameter("@PersonID", personid)

                    Using l_TCData_Temp As DataTable = l_DA.ExecuteDataTable()
                        If l_TCData_Temp.Rows.Count > 0 Then
                            If l_TCData Is Nothing Then
                                ' Only the schema is copied here; the rows of this first result
                                ' are imported by the loop below like every later one.
                                l_TCData = l_TCData_Temp.Clone()
                            End If
                            For Each row As DataRow In l_TCData_Temp.Rows
                                l_TCData.ImportRow(row)
                            Next
                        End If

                    End Using
                Next
            End Using

            ' No data is found
            If l_TCData Is Nothing OrElse l_TCData.Rows.Count = 0 Then Return l_Results

            ' Sort Ascending by PersonID, SchoolID and PunchInDateTimeRound
            l_TCData.DefaultView.Sort = "PersonID, SchoolID, PunchInDateTimeRound"

            ' Procesing data
            For Each l_DataRow As DataRowView In l_TCData.DefaultView
                ' Ordered by PersonID, SchoolID and rounded punch-in, the same as the region
                ' loader.
                Dim l_Item As New TimeCardRawDataItem
                With l_Item
                    ._personID = DirectCast(l_DataRow("PersonID"), Integer)
                    ._employeeName = DirectCast(l_DataRow("EmployeeName"), String)
                    ._schoolID = DirectCast(l_DataRow("SchoolID"), Integer)
                    ._primarySchoolID = DirectCast(l_DataRow("PrimarySchoolID"), Integer)
                    ._employeeSchoolID = DirectCast(l_DataRow("EmployeeSchoolID"), Integer)
                    ._workAreaID = DirectCast(l_DataRow("WorkAreaID"), Integer)
                    ._departmentID = DirectCast(l_DataRow("DepartmentID"), Integer)
                    ._payCodeID = DirectCast(l_DataRow("PayCodeID"), Integer)
                    ._punchInDateTime = DirectCast(l_DataRow("PunchInDateTime"), DateTime)
                    ._punchOutDateTime = DirectCast(l_DataRow("PunchOutDateTime"), DateTime)
                    ._punchInDateTimeRound = DirectCast(l_DataRow("PunchInDateTimeRound"), DateTime)
                    ._punchOutDateTimeRound = DirectCast(l_DataRow("PunchOutDateTimeRound"), DateTime)
                    ._payOT = DirectCast(l_DataRow("PayOT"), Boolean)
                    ' TotalMinutes is cast to Integer while the hour and rate columns are Decimal,
                    ' so the procedure must return those exact column types.
                    ._totalMinutes = DirectCast(l_DataRow("TotalMinutes"), Integer)
                    ._stHours = DirectCast(l_DataRow("STHours"), Decimal)
                    ._strate = DirectCast(l_DataRow("STRate"), Decimal)
                    ._otHours = DirectCast(l_DataRow("OTHours"), Decimal)
                    ._otrate = DirectCast(l_DataRow("OTRate"), Decimal)
                    ' Salaried (FLSA) properties
                    If l_IsSalaried Then
                        ' Depends on the version flag from the last loop iteration; the FLSA
                        ' procedure must return these six columns or the cast fails.
                        .HalfOTRate = DirectCast(l_DataRow("HalfOTRate"), Decimal)
                        .STHours_Salary = DirectCast(l_DataRow("STHours_Salary"), Decimal)
                        .HOTHours_Salary = DirectCast(l_DataRow("HOTHours_Salary"), Decimal)
                        .FOTHours_Salary = DirectCast(l_DataRow("FOTHours_Salary"), Decimal)
                        .IsSalariedNonExempt = DirectCast(l_DataRow("IsSalariedNonExempt"), Boolean)
                        .ContractHours = DirectCast(l_DataRow("ContractHours"), Integer)
                    End If
                End With
                ' Items are appended in sorted-view order, so the returned list needs no further
                ' sorting.
                l_Results.Add(l_Item)
            Next
        Catch ex As Exception
            Throw
        End Try

        Return l_Results
    End Function
    ''' <summary>
    ''' Region loader that always uses the base procedure, never reads FLSA columns, and orders by
    ''' PersonID then rounded punch-in across schools. E.g. a person's 8:00 punch at school 3
    ''' precedes their 9:00 punch at school 2, which the SchoolID-first sort of
    ''' LoadTCRawDataByRegionID would reverse.
    ''' </summary>
    Public Shared Function LoadTCRawDataByRegionIDByPersonidAndPunchInDateTimeRound(regionID As Integer, paycodeIDs As String, payPeriodStartDate As DateTime, payPeriodEnddate As DateTime, Optional personid As Integer = 0) As BindingList(Of TimeCardRawDataItem)
        Dim l_Results As New BindingList(Of TimeCardRawDataItem)
        Dim l_TCData As DataTable = Nothing

        Try
            ' Get all Schools in the region
            Dim l_SchoolIDs As List(Of Integer) = Schools.LoadAllSchoolIDsByRegionID(regionID)

            ' Get data for every school 
            ' Combine the data.
            Using l_DA As New SqlDataAccessLayer
                l_DA.CreateConnection(DatabaseHelper.GetConnectionString)

                For Each l_SchoolID As Integer In l_SchoolIDs
                    ' No version check here: the base procedure runs whatever the database version
                    ' is.
                    l_DA.Query = "PR_TimeCard_RoundedTimeByPersonIDSchoolID"

                    l_DA.AddParameter("@PrimarySchoolID", l_SchoolID)
                    l_DA.AddParameter("@StartDate", payPeriodStartDate)
                    l_DA.AddParameter("@EndDate", payPeriodEnddate)
                    l_DA.AddParameter("@PayCodeIDs", paycodeIDs)
                    l_DA.AddParameter("@PersonID", personid)

                    Using l_TCData_Temp As DataTable = l_DA.ExecuteDataTable()

                        If l_TCData_Temp.Rows.Count > 0 Then
                            If l_TCData Is Nothing Then
                                ' Clone without parentheses is the same call; only the schema is
                                ' copied, from the first school that returned rows.
                                l_TCData = l_TCData_Temp.Clone
                            End If
                            For Each row As DataRow In l_TCData_Temp.Rows
                                l_TCData.ImportRow(row)
                            Next
                        End If

                    End Using

                Next
            End Using

            ' No data is found
            If l_TCData Is Nothing OrElse l_TCData.Rows.Count = 0 Then
                ' Returns the new empty list rather than Nothing, so callers can bind or iterate
                ' it without a null check.
                Return l_Results
            End If

            ' Sort Ascending by PersonID and PunchInDateTimeRound
            l_TCData.DefaultView.Sort = "PersonID,  PunchInDateTimeRound"

            ' Procesing data
            For Each l_DataRow As DataRowView In l_TCData.DefaultView
                Dim l_Item As New TimeCardRawDataItem
                With l_Item
                    ' The same casts as the other loaders apply, so a null or mistyped column
                    ' raises InvalidCastException here too.
                    ._personID = DirectCast(l_DataRow("PersonID"), Integer)
                    ._employeeName = DirectCast(l_DataRow("EmployeeName"), String)
                    ._schoolID = DirectCast(l_DataRow("SchoolID"), Integer)
                    ._primarySchoolID = DirectCast(l_DataRow("PrimarySchoolID"), Integer)
                    ._employeeSchoolID = DirectCast(l_DataRow("EmployeeSchoolID"), Integer)
                    ._workAreaID = DirectCast(l_DataRow("WorkAreaID"), Integer)
                    ._departmentID = DirectCast(l_DataRow("DepartmentID"), Integer)
                    ._payCodeID = DirectCast(l_DataRow("PayCodeID"), Integer)
                    ._punchInDateTime = DirectCast(l_DataRow("PunchInDateTime"), DateTime)
                    ._punchOutDateTime = DirectCast(l_DataRow("PunchOutDateTime"), DateTime)
                    ._punchInDateTimeRound = DirectCast(l_DataRow("PunchInDateTimeRound"), DateTime)
                    ._punchOutDateTimeRound = DirectCast(l_DataRow("PunchOutDateTimeRound"), DateTime)
                    ._payOT = DirectCast(l_DataRow("PayOT"), Boolean)
                    ._totalMinutes = DirectCast(l_DataRow("TotalMinutes"), Integer)
                    ._stHours = DirectCast(l_DataRow("STHours"), Decimal)
                    ._strate = DirectCast(l_DataRow("STRate"), Decimal)
                    ._otHours = DirectCast(l_DataRow("OTHours"), Decimal)
                    ._otrate = DirectCast(l_DataRow("OTRate"), Decimal)
                End With
                ' Each item carries its SchoolID, though the sort ignores it, so one person's rows
                ' from several schools are interleaved by time.
                l_Results.Add(l_Item)
            Next
        Catch ex As Exception
            ' Rethrows unchanged, so a failure in any one school's query or in any row's mapping
            ' fails the whole load.
            Throw
        End Try

        ' Empty when the region has no schools or none returned rows.
        Return l_Results
    End Function
#End Region

End Class

End Namespace
