Imports CorporateV10.DataAccess
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports CorporateV10.BusinessLayer

Namespace Data.Collections
Public Class Schools

#Region "Schools Detail"

    ''' <summary>
    ''' RegionId is set from the argument, not from a column, so this procedure need not return
    ''' RegionID.
    ''' </summary>
    Public Shared Function LoadSchoolDetailsByRegionID(regionId As Integer) As BindingList(Of School)

        ' The list is created before the query so that it is returned empty when the table is
        ' Nothing or has no rows.
        Dim schoolDetailsBindingList As New BindingList(Of School)

        ' The Using block disposes the data access layer when the method ends, including when a
        ' cast below throws partway through the rows.
        Using sqlDal As New SqlDataAccessLayer
            ' Each call fetches the connection string and creates its own connection, so the
            ' methods can be called independently in any order.
            sqlDal.CreateConnection(DatabaseHelper.GetConnectionString(), Nothing)
            ' Query holds a stored procedure name, and the parameter name below must match the one
            ' that procedure declares.
            sqlDal.Query = "G_Schools_GetInfoDetailByRegionID"
            sqlDal.AddParameter("@RegionID", regionId)

            ' Every value is copied into a School before this block ends, so the returned objects
            ' do not depend on the table after it is disposed.
            Using dt As DataTable = sqlDal.ExecuteDataTable

                ' A Nothing table is treated the same as a table with zero rows.
                If (dt IsNot Nothing) Then

                    ' With zero rows the range is 0 To -1, so the body never runs; with 3 rows, i
                    ' takes the values 0, 1 and 2 in table order.
                    For i As Integer = 0 To dt.Rows.Count - 1

                        Dim schoolDetail As New School()

                        schoolDetail._regionId = regionId
                        ' Every string column is read with DirectCast, so the procedure must
                        ' return non-null values. An empty Address2 has to come back as '' rather
                        ' than NULL, or the load throws InvalidCastException.
                        schoolDetail._schoolId = DirectCast(dt.Rows(i)("SchoolID"), Integer)
                        schoolDetail._Code = DirectCast(dt.Rows(i)("Code"), String)
                        schoolDetail._director = DirectCast(dt.Rows(i)("Director"), String)
                        schoolDetail._emailAddress = DirectCast(dt.Rows(i)("EmailAddress"), String)
                        schoolDetail._schoolName = DirectCast(dt.Rows(i)("SchoolName"), String)
                        schoolDetail._address1 = DirectCast(dt.Rows(i)("Address1"), String)
                        schoolDetail._address2 = DirectCast(dt.Rows(i)("Address2"), String)
                        schoolDetail._city = DirectCast(dt.Rows(i)("City"), String)
                        schoolDetail._region = DirectCast(dt.Rows(i)("Region"), String)
                        schoolDetail._postalCode = DirectCast(dt.Rows(i)("PostalCode"), String)
                        schoolDetail._areaCode1 = DirectCast(dt.Rows(i)("AreaCode1"), String)
                        schoolDetail._phoneNumber1 = DirectCast(dt.Rows(i)("PhoneNumber1"), String)
                        schoolDetail._areaCode2 = DirectCast(dt.Rows(i)("AreaCode2"), String)
                        schoolDetail._phoneNumber2 = DirectCast(dt.Rows(i)("PhoneNumber2"), String)
                        schoolDetail._areaCodeFax = DirectCast(dt.Rows(i)("AreaCodeFax"), String)
                        schoolDetail._faxNumber = DirectCast(dt.Rows(i)("FaxNumber"), String)
                        ' DirectCast unboxes only an exact Int32, so SortOrder must come back as
                        ' int. A smallint or a NULL here throws InvalidCastException and abandons
                        ' the whole load.
                        schoolDetail._sortOrder = DirectCast(dt.Rows(i)("SortOrder"), Integer)

                        ' Rows are added in the order the procedure returns them, and no sorting
                        ' by SortOrder is done here.
                        schoolDetailsBindingList.Add(schoolDetail)

                    Next
                End If
            End Using
        End Using

        ' No rows gives an empty list; the caller always receives a list, never Nothing.
        Return schoolDetailsBindingList

    End Function

    ''' <summary>
    ''' Same mapping as the per-region load, but RegionID comes from each row.
    ''' </summary>
    Public Shared Function LoadSchoolDetailsAllSchools() As BindingList(Of School)

        ' As in the per-region load, the list is returned empty rather than Nothing when no rows
        ' come back.
        Dim schoolDetailsBindingList As New BindingList(Of School)

        Using sqlDal As New SqlDataAccessLayer
            sqlDal.CreateConnection(DatabaseHelper.GetConnectionString(), Nothing)
            ' No parameter is added, so every school the procedure returns is loaded regardless of
            ' region.
            sqlDal.Query = "G_Schools_GetInfoDetailAll"

            Using dt As DataTable = sqlDal.ExecuteDataTable

                If (dt IsNot Nothing) Then

                    For i As Integer = 0 To dt.Rows.Count - 1

                        Dim schoolDetail As New School()

                        ' The procedure must return a RegionID column. Reading a column name that
                        ' is absent from the table throws an ArgumentException from the DataRow
                        ' indexer.
                        schoolDetail._regionId = DirectCast(dt.Rows(i)("RegionID"), Integer)
                        schoolDetail._schoolId = DirectCast(dt.Rows(i)("SchoolID"), Integer)
                        schoolDetail._Code = DirectCast(dt.Rows(i)("Code"), String)
                        schoolDetail._director = DirectCast(dt.Rows(i)("Director"), String)
                        schoolDetail._emailAddress = DirectCast(dt.Rows(i)("EmailAddress"), String)
                        schoolDetail._schoolName = DirectCast(dt.Rows(i)("SchoolName"), String)
                        schoolDetail._address1 = DirectCast(dt.Rows(i)("Address1"), String)
                        schoolDetail._address2 = DirectCast(dt.Rows(i)("Address2"), String)
                        schoolDetail._city = DirectCast(dt.Rows(i)("City"), String)
                        schoolDetail._region = DirectCast(dt.Rows(i)("Region"), String)
                        schoolDetail._postalCode = DirectCast(dt.Rows(i)("PostalCode"), String)
                        schoolDetail._areaCode1 = DirectCast(dt.Rows(i)("AreaCode1"), String)
                        schoolDetail._phoneNumber1 = DirectCast(dt.Rows(i)("PhoneNumber1"), String)
                        schoolDetail._areaCode2 = DirectCast(dt.Rows(i)("AreaCode2"), String)
                        schoolDetail._phoneNumber2 = DirectCast(dt.Rows(i)("PhoneNumber2"), String)
                        schoolDetail._areaCodeFax = DirectCast(dt.Rows(i)("AreaCodeFax"), String)
                        schoolDetail._faxNumber = DirectCast(dt.Rows(i)("FaxNumber"), String)
                        schoolDetail._sortOrder = DirectCast(dt.Rows(i)("SortOrder"), Integer)

                        schoolDetailsBindingList.Add(schoolDetail)

                    Next
                End If
            End Using
        End Using

        ' The list keeps the procedure's row order, which can mix regions.
        Return schoolDetailsBindingList

    End Function

#End Region

#Region "Schools Brief Info"

    ''' <summary>
    ''' The brief form reads only ID, code, name and sort order. RegionId is taken from the
    ''' argument.
    ''' </summary>
    Public Shared Function LoadSchoolBriefInfoByRegionId(regionId As Integer) As BindingList(Of SchoolBriefInfo)

        ' The list is returned empty if the procedure yields no rows.
        Dim schoolbriefInfoBindingList As New BindingList(Of SchoolBriefInfo)

        Using sqlDal As New SqlDataAccessLayer
            sqlDal.CreateConnection(DatabaseHelper.GetConnectionString(), Nothing)
            sqlDal.Query = "G_Schools_GetBriefInfoByRegionID"
            sqlDal.AddParameter("@RegionID", regionId)

            Using dt As DataTable = sqlDal.ExecuteDataTable

                If (dt IsNot Nothing) Then

                    For i As Integer = 0 To dt.Rows.Count - 1

                        Dim schoolDetail As New SchoolBriefInfo()

                        ' RegionId comes from the argument, so this procedure may omit the
                        ' RegionID column. Any columns not read below are ignored.
                        schoolDetail._regionId = regionId
                        schoolDetail._schoolId = DirectCast(dt.Rows(i)("SchoolID"), Integer)
                        schoolDetail._Code = DirectCast(dt.Rows(i)("Code"), String)
                        schoolDetail._schoolName = DirectCast(dt.Rows(i)("SchoolName"), String)
                        ' SortOrder must be an exact Int32 for DirectCast to succeed, as in the
                        ' detail loads.
                        schoolDetail._sortOrder = DirectCast(dt.Rows(i)("SortOrder"), Integer)

                        schoolbriefInfoBindingList.Add(schoolDetail)

                    Next
                End If
            End Using
        End Using

        ' Only the five fields set above are filled in each SchoolBriefInfo.
        Return schoolbriefInfoBindingList

    End Function

    ''' <summary>
    ''' Brief info for all schools, with RegionID read per row; list order is procedure order.
    ''' </summary>
    Public Shared Function LoadSchoolBriefInfoAllSchools() As BindingList(Of SchoolBriefInfo)

        Dim schoolbriefInfoBindingList As New BindingList(Of SchoolBriefInfo)

        Using sqlDal As New SqlDataAccessLayer
            sqlDal.CreateConnection(DatabaseHelper.GetConnectionString(), Nothing)
            ' This procedure is separate from the detail procedure, so a change to one does not
            ' affect the other.
            sqlDal.Query = "G_Schools_GetBriefInfoAllSchools"

            Using dt As DataTable = sqlDal.ExecuteDataTable

                If (dt IsNot Nothing) Then

                    For i As Integer = 0 To dt.Rows.Count - 1

                        Dim schoolDetail As New SchoolBriefInfo()

                        ' The procedure must return a non-null integer RegionID column, or the
                        ' cast throws and no list is returned.
                        schoolDetail._regionId = DirectCast(dt.Rows(i)("RegionID"), Integer)
                        schoolDetail._schoolId = DirectCast(dt.Rows(i)("SchoolID"), Integer)
                        schoolDetail._Code = DirectCast(dt.Rows(i)("Code"), String)
                        schoolDetail._schoolName = DirectCast(dt.Rows(i)("SchoolName"), String)
                        schoolDetail._sortOrder = DirectCast(dt.Rows(i)("SortOrder"), Integer)

                        schoolbriefInfoBindingList.Add(schoolDetail)
                    Next
                End If
            End Using
        End Using

        ' A caller that needs one region must filter this list itself or call
        ' LoadSchoolBriefInfoByRegionId.
        Return schoolbriefInfoBindingList

    End Function

#End Region

#Region "School Ids List"

    ''' <summary>
    ''' Returns only IDs, in procedure order; an unknown region gives an empty list.
    ''' </summary>
    Public Shared Function LoadAllSchoolIDsByRegionID(regionID As Integer) As List(Of Integer)

        Dim schoolIdsList As New List(Of Integer)

        Using sqlDal As New SqlDataAccessLayer
            sqlDal.CreateConnection(DatabaseHelper.GetConnectionString(), Nothing)
            ' The procedure only has to return a SchoolID column, and other columns are ignored.
            sqlDal.Query = "G_Schools_GetSchoolIDsByRegion"
            sqlDal.AddParameter("@RegionID", regionID)

            Using dt As DataTable = sqlDal.ExecuteDataTable()

                If (dt IsNot Nothing) Then

                    For i As Integer = 0 To dt.Rows.Count - 1
                        ' A repeated SchoolID is added twice, because List does not remove
                        ' duplicates. A NULL SchoolID throws InvalidCastException.
                        schoolIdsList.Add(DirectCast(dt.Rows(i)("SchoolID"), Integer))
                    Next
                End If
            End Using
        End Using

        ' The caller gets a new list on every call, so changing it does not affect later calls.
        Return schoolIdsList

    End Function

#End Region

    ''' <summary>
    ''' Same rows as LoadSchoolDetailsAllSchools, keyed by SchoolID. A repeated SchoolID makes Add
    ''' throw; 997 is only the initial capacity.
    ''' </summary>
    Public Shared Function LoadSchoolDetailsAllSchoolsDictionay() As Dictionary(Of Integer, School)

        ' The dictionary grows past 997 entries by itself, so the number only affects how early it
        ' resizes.
        Dim schoolDetailsDictionary As New Dictionary(Of Integer, School)(997)

        Using sqlDal As New SqlDataAccessLayer
            sqlDal.CreateConnection(DatabaseHelper.GetConnectionString(), Nothing)
            ' This reuses the procedure of LoadSchoolDetailsAllSchools, so a column change in that
            ' procedure affects both methods.
            sqlDal.Query = "G_Schools_GetInfoDetailAll"

            Using dt As DataTable = sqlDal.ExecuteDataTable

                If (dt IsNot Nothing) Then

                    For i As Integer = 0 To dt.Rows.Count - 1

                        Dim schoolDetail As New School()

                        ' RegionID is read per row, so the dictionary can hold schools from every
                        ' region.
                        schoolDetail._regionId = DirectCast(dt.Rows(i)("RegionID"), Integer)
                        schoolDetail._schoolId = DirectCast(dt.Rows(i)("SchoolID"), Integer)
                        schoolDetail._Code = DirectCast(dt.Rows(i)("Code"), String)
                        schoolDetail._director = DirectCast(dt.Rows(i)("Director"), String)
                        schoolDetail._emailAddress = DirectCast(dt.Rows(i)("EmailAddress"), String)
                        schoolDetail._schoolName = DirectCast(dt.Rows(i)("SchoolName"), String)
                        schoolDetail._address1 = DirectCast(dt.Rows(i)("Address1"), String)
                        schoolDetail._address2 = DirectCast(dt.Rows(i)("Address2"), String)
                        schoolDetail._city = DirectCast(dt.Rows(i)("City"), String)
                        schoolDetail._region = DirectCast(dt.Rows(i)("Region"), String)
                        schoolDetail._postalCode = DirectCast(dt.Rows(i)("PostalCode"), String)
                        schoolDetail._areaCode1 = DirectCast(dt.Rows(i)("AreaCode1"), String)
                        schoolDetail._phoneNumber1 = DirectCast(dt.Rows(i)("PhoneNumber1"), String)
                        schoolDetail._areaCode2 = DirectCast(dt.Rows(i)("AreaCode2"), String)
                        schoolDetail._phoneNumber2 = DirectCast(dt.Rows(i)("PhoneNumber2"), String)
                        schoolDetail._areaCodeFax = DirectCast(dt.Rows(i)("AreaCodeFax"), String)
                        schoolDetail._faxNumber = DirectCast(dt.Rows(i)("FaxNumber"), String)
                        schoolDetail._sortOrder = DirectCast(dt.Rows(i)("SortOrder"), Integer)

                        ' Code is stored untrimmed, so lookups by Code must match any padding the
                        ' database returns.
                        schoolDetailsDictionary.Add(schoolDetail._schoolId, schoolDetail)

                    Next
                End If
            End Using
        End Using

        ' Look up a school by its SchoolID. If Add throws on a duplicate ID, for example a second
        ' row with SchoolID 12, nothing is returned and the partly filled dictionary is discarded.
        Return schoolDetailsDictionary

    End Function

End Class
End Namespace
