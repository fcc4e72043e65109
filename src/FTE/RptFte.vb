Imports CorporateV10.DataAccess

Namespace FTE
    ''' <summary>
    ''' Stages FTE rows per school under one report id for OPS_DepartmentFTE to read. The FTE
    ''' figures are worked out by the staging procedure on the server.
    ''' </summary>
    Public NotInheritable Class RptFte

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Returns a report id no staged rows use yet.
        ''' </summary>
        Public Shared Function GetNextReportID(userId As Integer) As Integer
            Using dal As New SqlDataAccessLayer
                dal.CreateConnection(DatabaseHelper.GetConnectionString)
                dal.Query = "RPT_FTE_GetNextReportID"
                dal.AddParameter("@UserID", userId)
                Return dal.ExecuteScalarInt()
            End Using
        End Function

        ''' <summary>
        ''' Stages one school's FTE per department for the period under reportId.
        ''' </summary>
        Public Sub GetFTEData(schoolId As Integer, reportId As Integer, userId As Integer, startDate As Date, endDate As Date)
            Using dal As New SqlDataAccessLayer
                dal.CreateConnection(DatabaseHelper.GetConnectionString)
                dal.Query = "RPT_FTE_StageData"
                dal.AddParameter("@ReportID", reportId)
                dal.AddParameter("@SchoolID", schoolId)
                dal.AddParameter("@UserID", userId)
                dal.AddParameter("@StartDate", startDate)
                dal.AddParameter("@EndDate", endDate)
                dal.ExecuteNonQuery()
            End Using
        End Sub

        Public Shared Sub DeleteDataByReportID(reportId As Integer)
            Using dal As New SqlDataAccessLayer
                dal.CreateConnection(DatabaseHelper.GetConnectionString)
                dal.Query = "RPT_FTE_DeleteByReportID"
                dal.AddParameter("@ReportID", reportId)
                dal.ExecuteNonQuery()
            End Using
        End Sub

    End Class

End Namespace
