' Fills a caller-supplied two-level dictionary, keyed by report title and then by school code,
' with account aging totals formatted as two-decimal strings. It picks schools from
' EtlSharedOpsClass.SchoolsDictionary, either all of them or only one region's, and calls the
' aging procedure once per school on a single reused command. The first result set defines the
' titles and the column each title reads from. The second result set holds the per-school charges.
' The progress bar moves from 10 toward 40 during the loop and is set to 50 at the end.
Imports CorporateV10.DataAccess
Imports CorporateV10.BusinessLayer

Namespace Data.Collections
    Public Class OpsAccountAgingItems
        ''' <summary>
        ''' opsDictionary must not already hold any of the titles, since each title is added with
        ''' Dictionary.Add and a duplicate throws ArgumentException. If no school matches the
        ''' region, no titles are added at all.
        ''' </summary>
        Public Shared Sub LoadOpsAccountAgingItems(ByVal asOfDate As Date, ByVal agingPeriod As Integer, ByRef opsDictionary As Dictionary(Of String, Dictionary(Of String, String)), ByVal pbOps As ProgressBar, ByVal regionid As Integer)

            Dim firstTime As Boolean = True
            Dim schoolidlist As New List(Of Integer)
            If regionid = 0 Then
                For Each kvp As KeyValuePair(Of Integer, School) In EtlSharedOpsClass.SchoolsDictionary
                    schoolidlist.Add(kvp.Value.SchoolId)
                Next
            Else
                For Each kvp As KeyValuePair(Of Integer, School) In EtlSharedOpsClass.SchoolsDictionary
                    If kvp.Value.RegionId = regionid Then
                        schoolidlist.Add(kvp.Value.SchoolId)
                    End If
                Next
            End If


            Dim titlesDictionary As New Dictionary(Of Integer, TitleInfo)
            Dim fieldName, opsRptTitle As String
            Dim titleInfo As TitleInfo
            Using _daLayer As New SqlDataAccessLayer()

                _daLayer.CreateConnection(DatabaseHelper.GetConnectionString)
                _daLayer.Query = "OPS_AccountXXDayAging_BySchoolID"
                ' Parameters are created once, and only their values change per school, so the
                ' same SqlCommand serves every call.
                Dim pAsOfDate As SqlClient.SqlParameter = _daLayer.Command.Parameters.Add("@AsOfDate", SqlDbType.SmallDateTime)
                Dim pAgingPeriod As SqlClient.SqlParameter = _daLayer.Command.Parameters.Add("@AgingPeriod", SqlDbType.Int)
                Dim pSchoolID As SqlClient.SqlParameter = _daLayer.Command.Parameters.Add("@schoolid", SqlDbType.Int)

                pAsOfDate.Value = asOfDate
                pAgingPeriod.Value = agingPeriod
                Dim iCount As Integer
                Application.DoEvents()

                For Each schoolid As Integer In schoolidlist
                    pSchoolID.Value = schoolid

                    iCount += 1
                    Using datasets As DataSet = _daLayer.ExecuteDataSet
                        If datasets.Tables.Count < 1 Then Throw New Exception("Missing Account Aging Definitions")
                        Dim opsTitles As DataTable
                        ' Titles are read only from the first school's result. Later schools'
                        ' first tables are ignored, so their charge columns must match those same
                        ' FieldIDs.
                        If firstTime Then
                            firstTime = False
                            'This is needed for all data processed in the future
                            opsTitles = datasets.Tables(0)
                            If Not opsTitles Is Nothing Then
                                For row As Integer = 0 To opsTitles.Rows.Count - 1
                                    fieldName = DirectCast(opsTitles.Rows(row)("FieldName"), String).Trim
                                    opsRptTitle = DirectCast(opsTitles.Rows(row)("OpsRptTitle"), String).Trim
                                    titleInfo = New TitleInfo(fieldName, opsRptTitle)
                                    ' The inner loop looks titles up by the keys 1 through Count,
                                    ' so FieldIDs must run consecutively from 1. For example, IDs
                                    ' 1, 2 and 4 make the lookup of 3 throw KeyNotFoundException.
                                    titlesDictionary.Add(opsTitles.Rows(row)("FieldID"), titleInfo)
                                    opsDictionary.Add(opsRptTitle, EtlSharedOpsClass.PrepCleanOrderedOpsChildDictionaryObject)
                                Next
                            Else
                                Exit Sub
                            End If
                        End If

                        ' A result without exactly two tables ends the whole load: later schools
                        ' are not processed and the final progress value of 50 is never set.
                        If datasets.Tables.Count <> 2 Then Exit Sub

                        Dim contractCharges As DataTable = datasets.Tables(1)

                        If Not contractCharges Is Nothing Then
                            For row As Integer = 0 To contractCharges.Rows.Count - 1
                                Dim school As Integer
                                For i As Integer = 1 To titlesDictionary.Count
                                    Dim totalCharges As Decimal
                                    Dim cntrctCode As String

                                    school = contractCharges.Rows(row)("SchoolID")
                                    ' Each row is filtered again by region using its own SchoolID
                                    ' rather than the requested one. A SchoolID that is missing
                                    ' from SchoolsDictionary throws KeyNotFoundException.
                                    If regionid = 0 OrElse EtlSharedOpsClass.SchoolsDictionary(school).RegionId = regionid Then
                                        fieldName = titlesDictionary(i).FieldName
                                        totalCharges = contractCharges.Rows(row)(fieldName)
                                        opsRptTitle = titlesDictionary(i).OpsRptTitle
                                        'schoolsDictionary contains all entities
                                        cntrctCode = EtlSharedOpsClass.SchoolsDictionary(school).Code
                                        ' Example: a charge of 1234.5 is stored as "1234.50" and 0
                                        ' as "0.00". A later row for the same school and title
                                        ' overwrites the earlier value.
                                        opsDictionary(opsRptTitle)(cntrctCode) = totalCharges.ToString("#0.00")
                                    End If
                                Next
                            Next

                        End If
                    End Using
                    ' Example: with 20 schools, after the 5th school the value is 10 + 5/20*30 =
                    ' 17.5, which Convert.ToInt32 rounds to even, giving 18.
                    pbOps.Value = Convert.ToInt32(10 + (iCount / schoolidlist.Count * 30))
                    pbOps.Refresh()
                    Application.DoEvents()
                Next schoolid
            End Using

            pbOps.Value = 50
            pbOps.Refresh()
            Application.DoEvents()
        End Sub
    End Class

End Namespace
