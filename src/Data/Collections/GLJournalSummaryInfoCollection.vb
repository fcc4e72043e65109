Imports CorporateV10.DataAccess

Namespace Data.Collections
    Public Class GLJournalSummaryInfoCollection
        Public Shared Function GetGLJournalSummaryInformation(ByVal regionID As Integer, ByVal startDate As Date, ByVal endDate As Date) As List(Of GLJournalSummaryInfo)
            Dim journalsummaryinfolist As New List(Of GLJournalSummaryInfo)
            Using _daLayer As New SqlDataAccessLayer()

                _daLayer.CreateConnection(DatabaseHelper.GetConnectionString)
                _daLayer.Query = "RPT_CORP_JournalSummary_AR_PR_AP_GL"
                _daLayer.AddParameter("@StartDate", startDate)
                _daLayer.AddParameter("@EndDate", endDate)
                _daLayer.AddParameter("@ZalnevelUserID", -1)
                _daLayer.AddParameter("@RegionID", regionID)

                Using dt As DataTable = _daLayer.ExecuteDataTable
                    If Not dt Is Nothing Then
                        'There is Data integrity issue where we have GLAccounts that contain
                        'other numbers that we are computing with in name so to make it impossible for my code
                        'to use one of these, if I am using a Charge Credit Description that has a GLAccountNumber [Dirty Data]
                        'then I need to throw an error alerting the Accounting Dept that this data issue needs correction.
                        If dt.Rows.Count > 0 Then
                            ' Only row 0's IsGoodReport is checked. When it is 0, the whole load
                            ' aborts with that row's ChargeCreditDesc in the message and no rows
                            ' are returned.
                            If CInt(dt.Rows(0)("IsGoodReport")) = 0 Then
                                Throw New Exception(String.Format("Charge Credit Description {0} does not have a valid GL Assignment", CStr(dt.Rows(0)("ChargeCreditDesc"))))
                            End If
                        End If
                        For row As Integer = 0 To dt.Rows.Count - 1 Step 1
                            Dim journalsummaryinfo As New GLJournalSummaryInfo
                            journalsummaryinfo._companyName = dt.Rows(row)("CompanyName")
                            journalsummaryinfo._regionID = dt.Rows(row)("RegionID")
                            ' The trim drops padding from RegionCode. DirectCast to String throws
                            ' when the column is DBNull.
                            journalsummaryinfo._regionCode = DirectCast(dt.Rows(row)("RegionCode"), String).Trim
                            journalsummaryinfo._regionName = dt.Rows(row)("RegionName")
                            journalsummaryinfo._regionSortOrder = dt.Rows(row)("RegionSortOrder")
                            journalsummaryinfo._schoolID = dt.Rows(row)("SchoolID")
                            journalsummaryinfo._schoolCode = dt.Rows(row)("SchoolCode")
                            journalsummaryinfo._schoolName = dt.Rows(row)("SchoolName")
                            journalsummaryinfo._schoolSortOrder = dt.Rows(row)("SchoolSortOrder")
                            ' Column and field names differ here: GLAccountTypeID goes to
                            ' _glCatTypeID and GLCategorySortID goes to _glSortOrder.
                            journalsummaryinfo._glCatTypeID = dt.Rows(row)("GLAccountTypeID")
                            journalsummaryinfo._glType = dt.Rows(row)("GLType")
                            journalsummaryinfo._glSortOrder = dt.Rows(row)("GLCategorySortID")
                            journalsummaryinfo._glCategory = dt.Rows(row)("GLCategory")
                            journalsummaryinfo._glAccountNumber = dt.Rows(row)("GLAccountNumber")
                            journalsummaryinfo._glDescription = dt.Rows(row)("GLDescription")
                            journalsummaryinfo._chargeCreditDescription = dt.Rows(row)("ChargeCreditDesc")
                            journalsummaryinfo._glAccountType = dt.Rows(row)("GLAccountType")
                            ' The procedure's Total column becomes _amount.
                            journalsummaryinfo._amount = dt.Rows(row)("Total")
                            journalsummaryinfo._glaccountID = dt.Rows(row)("GLAccountID")


                            journalsummaryinfolist.Add(journalsummaryinfo)
                        Next
                    End If
                End Using
            End Using
            Return journalsummaryinfolist
        End Function

        ''' <summary>
        ''' Same validity check and column mapping as GetGLJournalSummaryInformation, but reads
        ''' RPT_Custom_NORMETO_JournalSummary. Both loops must change together if the column set
        ''' changes, because callers receive the same GLJournalSummaryInfo type from either.
        ''' </summary>
        Public Shared Function GetSolvaVelGLJournalSummaryInformation(ByVal regionID As Integer, ByVal startDate As Date, ByVal endDate As Date) As List(Of GLJournalSummaryInfo)
            Dim journalsummaryinfolist As New List(Of GLJournalSummaryInfo)
            Using _daLayer As New SqlDataAccessLayer()

                _daLayer.CreateConnection(DatabaseHelper.GetConnectionString)
                _daLayer.Query = "RPT_Custom_NORMETO_JournalSummary"
                _daLayer.AddParameter("@StartDate", startDate)
                _daLayer.AddParameter("@EndDate", endDate)
                _daLayer.AddParameter("@ZalnevelUserID", -1)
                _daLayer.AddParameter("@RegionID", regionID)

                Using dt As DataTable = _daLayer.ExecuteDataTable
                    If Not dt Is Nothing Then
                        'There is Data integrity issue where we have GLAccounts that contain
                        'other numbers that we are computing with in name so to make it impossible for my code
                        'to use one of these, if I am using a Charge Credit Description that has a GLAccountNumber [Dirty Data]
                        'then I need to throw an error alerting the Accounting Dept that this data issue needs correction.
                        If dt.Rows.Count > 0 Then
                            ' As above, only the first row's flag decides whether the whole result
                            ' is rejected.
                            If CInt(dt.Rows(0)("IsGoodReport")) = 0 Then
                                Throw New Exception(String.Format("Charge Credit Description {0} does not have a valid GL Assignment", CStr(dt.Rows(0)("ChargeCreditDesc"))))
                            End If
                        End If
                        For row As Integer = 0 To dt.Rows.Count - 1 Step 1
                            Dim journalsummaryinfo As New GLJournalSummaryInfo
                            journalsummaryinfo._companyName = dt.Rows(row)("CompanyName")
                            journalsummaryinfo._regionID = dt.Rows(row)("RegionID")
                            journalsummaryinfo._regionCode = DirectCast(dt.Rows(row)("RegionCode"), String).Trim
                            journalsummaryinfo._regionName = dt.Rows(row)("RegionName")
                            journalsummaryinfo._regionSortOrder = dt.Rows(row)("RegionSortOrder")
                            journalsummaryinfo._schoolID = dt.Rows(row)("SchoolID")
                            journalsummaryinfo._schoolCode = dt.Rows(row)("SchoolCode")
                            journalsummaryinfo._schoolName = dt.Rows(row)("SchoolName")
                            journalsummaryinfo._schoolSortOrder = dt.Rows(row)("SchoolSortOrder")
                            ' GLAccountTypeID maps to _glCatTypeID, GLCategorySortID maps to
                            ' _glSortOrder, and Total maps to _amount, matching the other loader.
                            journalsummaryinfo._glCatTypeID = dt.Rows(row)("GLAccountTypeID")
                            journalsummaryinfo._glType = dt.Rows(row)("GLType")
                            journalsummaryinfo._glSortOrder = dt.Rows(row)("GLCategorySortID")
                            journalsummaryinfo._glCategory = dt.Rows(row)("GLCategory")
                            journalsummaryinfo._glAccountNumber = dt.Rows(row)("GLAccountNumber")
                            journalsummaryinfo._glDescription = dt.Rows(row)("GLDescription")
                            journalsummaryinfo._chargeCreditDescription = dt.Rows(row)("ChargeCreditDesc")
                            journalsummaryinfo._glAccountType = dt.Rows(row)("GLAccountType")
                            journalsummaryinfo._amount = dt.Rows(row)("Total")
                            journalsummaryinfo._glaccountID = dt.Rows(row)("GLAccountID")


                            journalsummaryinfolist.Add(journalsummaryinfo)
                        Next
                    End If
                End Using
            End Using
            Return journalsummaryinfolist
        End Function
    End Class

End Namespace
