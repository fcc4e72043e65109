' Runs the deposit report summary procedure for a date range and turns each returned row into a
' GLDepositReportSummaryInfo, keeping the procedure's row order. The region is not passed to the
' procedure. Rows are filtered here in memory instead: regionID 0 keeps every row, and any other
' value keeps only rows with that RegionID. Column values are copied as they are, except
' RegionCode, which is trimmed.
Imports CorporateV10.DataAccess

Namespace Data.Collections
    Public Class GLDepositReportSummaryInfoCollection
        Public Shared Function GetGLDepositReportSummaryInformation(ByVal regionID As Integer, ByVal startDate As Date, ByVal endDate As Date) As List(Of GLDepositReportSummaryInfo)
            Dim glDepositReportInfo As New List(Of GLDepositReportSummaryInfo)
            Using _daLayer As New SqlDataAccessLayer()

                _daLayer.CreateConnection(DatabaseHelper.GetConnectionString)
                _daLayer.Query = "RPT_FA_CORP_DepositReportSummary"
                _daLayer.AddParameter("@StartDate", startDate)
                _daLayer.AddParameter("@EndDate", endDate)
                ' The user ID parameter is sent as a fixed -1 whatever the caller passes.
                _daLayer.AddParameter("@ZalnevelUserID", -1)

                Using dt As DataTable = _daLayer.ExecuteDataTable
                    ' A Nothing table produces an empty list rather than an exception.
                    If Not dt Is Nothing Then
                        For row As Integer = 0 To dt.Rows.Count - 1
                            ' DirectCast needs the RegionID column to hold a boxed Integer
                            ' exactly. A Long or DBNull value throws InvalidCastException instead
                            ' of being converted.
                            Dim rowRegionID As Integer = DirectCast(dt.Rows(row)("RegionID"), Integer)
                            ' Example: regionID 3 keeps only rows whose RegionID is 3. With
                            ' regionID 0 the comparison is skipped and every row is kept, so 0
                            ' cannot select a region whose ID is 0.
                            If regionID = 0 OrElse regionID = rowRegionID Then
                                Dim gldepositreportsummaryinfo As New GLDepositReportSummaryInfo

                                gldepositreportsummaryinfo._companyName = dt.Rows(row)("CompanyName")
                                gldepositreportsummaryinfo._companySortOrder = dt.Rows(row)("CompanySortOrder")
                                gldepositreportsummaryinfo._regionID = rowRegionID
                                ' RegionCode must be a non-null string, because DirectCast on
                                ' DBNull throws before the surrounding whitespace is trimmed.
                                gldepositreportsummaryinfo._regionCode = DirectCast(dt.Rows(row)("RegionCode"), String).Trim
                                gldepositreportsummaryinfo._regionName = dt.Rows(row)("RegionName")
                                gldepositreportsummaryinfo._regionSortOrder = dt.Rows(row)("RegionSortOrder")
                                gldepositreportsummaryinfo._schoolID = dt.Rows(row)("SchoolID")
                                gldepositreportsummaryinfo._schoolCode = dt.Rows(row)("SchoolCode")
                                gldepositreportsummaryinfo._schoolName = dt.Rows(row)("SchoolName")
                                gldepositreportsummaryinfo._schoolSortOrder = dt.Rows(row)("SchoolSortOrder")
                                gldepositreportsummaryinfo._schoolDepositNumber = dt.Rows(row)("SchoolDepositNumber")
                                gldepositreportsummaryinfo._postedBy = dt.Rows(row)("PostedBy")
                                gldepositreportsummaryinfo._postDate = dt.Rows(row)("PostDate")
                                gldepositreportsummaryinfo._comment = dt.Rows(row)("Comment")
                                gldepositreportsummaryinfo._isTEBatch = dt.Rows(row)("IsTEBatch")
                                gldepositreportsummaryinfo._amount = dt.Rows(row)("Amount")
                                gldepositreportsummaryinfo._glAccountNumber = dt.Rows(row)("GLAccountNumber")
                                gldepositreportsummaryinfo._description = dt.Rows(row)("Description")
                                gldepositreportsummaryinfo._glSortOrder = dt.Rows(row)("GLSortOrder")
                                glDepositReportInfo.Add(gldepositreportsummaryinfo)
                            End If
                        Next
                    End If
                End Using
            End Using

            Return glDepositReportInfo
        End Function
    End Class
End Namespace
