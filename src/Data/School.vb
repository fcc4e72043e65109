' Carries one school's record through read-only properties over Friend fields that code in the
' same assembly fills, and adds a shared query for the school's hours-of-operation flags.
' GetOpenClosedDays runs a stored procedure through SqlDataAccessLayer and reads only the first
' row. Its seven Boolean columns go into a list, and two integer columns go into the caller's
' ByRef day-of-week arguments. String fields start as String.Empty, so an unfilled school reports
' empty strings rather than Nothing.
Imports CorporateV10.DataAccess
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Data
Imports System.Drawing

Namespace Data
Public Class School

#Region "Private fields"
    Friend _schoolId As Integer
    Friend _regionId As Integer
    Friend _Code As String = String.Empty
    Friend _director As String = String.Empty
    Friend _emailAddress As String = String.Empty
    Friend _schoolName As String = String.Empty
    Friend _address1 As String = String.Empty
    Friend _address2 As String = String.Empty
    Friend _city As String = String.Empty
    Friend _region As String = String.Empty
    Friend _postalCode As String = String.Empty
    Friend _areaCode1 As String = String.Empty
    Friend _phoneNumber1 As String = String.Empty
    Friend _areaCode2 As String = String.Empty
    Friend _phoneNumber2 As String = String.Empty
    Friend _areaCodeFax As String = String.Empty
    Friend _faxNumber As String = String.Empty
    Friend _sortOrder As Integer


#End Region

    ''' <summary>
    ''' Gets true/false for dates that are closed with no exceptions
    ''' </summary>
    ''' <param name="schoolId"></param>
    ''' <param name="startdayOfWeek">returns 1st day of week</param>
    ''' <param name="startdayOfWeekED">returns 2nd day of week</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetOpenClosedDays(ByVal schoolId As Integer, ByRef startdayOfWeek As DayOfWeek, ByRef startdayOfWeekED As DayOfWeek) As List(Of Boolean)

        ' The capacity of 8 is only an initial size. The list ends with seven flags when a row is
        ' read and stays empty when none is, so indexing it without checking Count throws.
        Dim returncollection As New List(Of Boolean)(8)

        ' The nested Using blocks dispose the reader and then the data access object, also when a
        ' read throws.
        Using sql As New DataAccess.SqlDataAccessLayer()
            sql.CreateConnection(DataAccess.DatabaseHelper.GetConnectionString())
            sql.Query = "G_Options_GetSchoolHoursOfOperationDayOfWeekFlags"
            sql.AddParameter("@SchoolID", schoolId)
            Using dr As SqlDataReader = sql.ExecuteReader
                ' With no row, nothing is added and the ByRef arguments keep the values the caller
                ' passed in; rows after the first are never read.
                If dr.Read Then
                    ' Columns 0 to 6 land at list indexes 0 to 6 in the same order, and GetBoolean
                    ' throws if any of them is DBNull.
                    returncollection.Add(dr.GetBoolean(0))
                    returncollection.Add(dr.GetBoolean(1))
                    returncollection.Add(dr.GetBoolean(2))
                    returncollection.Add(dr.GetBoolean(3))
                    returncollection.Add(dr.GetBoolean(4))
                    returncollection.Add(dr.GetBoolean(5))
                    returncollection.Add(dr.GetBoolean(6))
                    ' Columns 7 and 8 are Int32 values converted implicitly to DayOfWeek, where 0
                    ' is Sunday and 6 is Saturday; a value outside that range is stored without
                    ' error.
                    startdayOfWeek = dr.GetInt32(7)
                    startdayOfWeekED = dr.GetInt32(8)
                End If

            End Using

        End Using
        Return returncollection
    End Function ' GetOpenClosedDays 

#Region "Read only properties are capitalized"
    ''' <summary>
    ''' Each property returns its field unchanged, with no validation or formatting applied.
    ''' </summary>
    Public ReadOnly Property SchoolId() As Integer
        Get
            Return _schoolId
        End Get
    End Property
    Public ReadOnly Property RegionId() As Integer
        Get
            Return _regionId
        End Get
    End Property
    Public ReadOnly Property Code() As String
        Get
            Return _Code
        End Get
    End Property

    Public ReadOnly Property Director() As String
        Get
            Return _director
        End Get
    End Property

    Public ReadOnly Property EmailAddress() As String
        Get
            Return _emailAddress
        End Get
    End Property

    Public ReadOnly Property SchoolName() As String
        Get
            Return _schoolName
        End Get
    End Property

    Public ReadOnly Property Address1() As String
        Get
            Return _address1
        End Get
    End Property

    Public ReadOnly Property Address2() As String
        Get
            Return _address2
        End Get
    End Property

    Public ReadOnly Property City() As String
        Get
            Return _city
        End Get
    End Property

    Public ReadOnly Property Region() As String
        Get
            Return _region
        End Get
    End Property

    Public ReadOnly Property PostalCode() As String
        Get
            Return _postalCode
        End Get
    End Property

    Public ReadOnly Property AreaCode1() As String
        Get
            Return _areaCode1
        End Get
    End Property

    Public ReadOnly Property PhoneNumber1() As String
        Get
            Return _phoneNumber1
        End Get
    End Property

    Public ReadOnly Property AreaCode2() As String
        Get
            Return _areaCode2
        End Get
    End Property

    Public ReadOnly Property PhoneNumber2() As String
        Get
            Return _phoneNumber2
        End Get
    End Property

    Public ReadOnly Property AreaCodeFax() As String
        Get
            Return _areaCodeFax
        End Get
    End Property

    Public ReadOnly Property FaxNumber() As String
        Get
            Return _faxNumber
        End Get
    End Property

    Public ReadOnly Property SortOrder() As Integer
        Get
            Return _sortOrder
        End Get
    End Property

#End Region

End Class
End Namespace
