' Fills a caller-supplied dictionary, keyed by report title and then by school code, with 30-day
' agency aging totals formatted to two decimals. Schools come from
' EtlSharedOpsClass.SchoolsDictionary, either all of them or those in one region, and the aging
' procedure runs once per school on one reused command. The first school's first result set
' defines the titles and the charge column behind each one. Every school's second result set
' supplies the amounts. The progress bar moves from 50 toward 80, and no final value is set after
' the loop.
Imports CorporateV10.DataAccess
Imports CorporateV10.BusinessLayer

Namespace Data.Collections
    Public Class OpsAgency30DayAgingItems

        ''' <summary>
        ''' Each title is added to opsDictionary with Dictionary.Add, so the caller's dictionary
        ''' must not already hold any of these titles. If the school list is empty, nothing is added
        ''' and the bar is left unchanged.
        ''' </summary>
        Public Shared Sub LoadOpsAgency30DayAgingItems(ByVal asOfDate As Date, ByRef opsDictionary As Dictionary(Of String, Dictionary(Of String, String)), ByVal pbOps As Windows.Forms.ProgressBar, ByVal regionID As Integer)
            ' setup a flag to control a first time only function.
            Dim firstTime As Boolean = True
            ' Create a list to store school ids to process
            Dim schoolidlist As New List(Of Integer)
            ' If they select All Schools (regionId = 0) we need to add All School Ids to the list
            ' else we need to add only Schools for the selected region
            If regionID = 0 Then
                For Each kvp As KeyValuePair(Of Integer, School) In EtlSharedOpsClass.SchoolsDictionary
                    schoolidlist.Add(kvp.Value.SchoolId)
                Next
            Else
                For Each kvp As KeyValuePair(Of Integer, School) In EtlSharedOpsClass.SchoolsDictionary
                    If kvp.Value.RegionId = regionID Then
                        schoolidlist.Add(kvp.Value.SchoolId)
                    End If
                Next
            End If


            Dim titlesDictionary As New Dictionary(Of Integer, TitleInfo)
            Dim fieldName, opsRptTitle As String
            Dim titleInfo As TitleInfo
            Dim iCount As Integer
            Using _daLayer As New SqlDataAccessLayer()
                _daLayer.CreateConnection(DatabaseHelper.GetConnectionString)
                _daLayer.Query = "OPS_Agency30DayAging_BySchoolID"
                ' The parameter objects are added once and only their values are reassigned, so
                ' the same SqlCommand is executed for every school.
                Dim pAsOfDate As SqlClient.SqlParameter = _daLayer.Command.Parameters.Add("@AsOfDate", SqlDbType.SmallDateTime)
                Dim pSchoolID As SqlClient.SqlParameter = _daLayer.Command.Parameters.Add("@Schoolid", SqlDbType.Int)
                pAsOfDate.Value = asOfDate
                System.Windows.Forms.Application.DoEvents()

                For Each schoolid As Integer In schoolidlist

                    pSchoolID.Value = schoolid

                    iCount += 1
                    Using datasets As DataSet = _daLayer.ExecuteDataSet
                        ' A result with no tables throws for any school, not only the first.
                        If datasets.Tables.Count < 1 Then Throw New Exception("Missing Agency Aging Definitions")
                        Dim opsTitles As DataTable
                        If firstTime Then
                            ' setup flag so first time only functions only run once
                            firstTime = False
                            'This is needed for all data processed in the future
                            opsTitles = datasets.Tables(0)
                            ' Populate the OpsDictionary with the Template information.
                            If Not opsTitles Is Nothing Then
                                For row As Integer = 0 To opsTitles.Rows.Count - 1
                                    fieldName = DirectCast(opsTitles.Rows(row)("FieldName"), String).Trim
                                    opsRptTitle = DirectCast(opsTitles.Rows(row)("OpsRptTitle"), String).Trim
                                    titleInfo = New TitleInfo(fieldName, opsRptTitle)
                                    ' The inner loop looks entries up by the keys 1 through Count,
                                    ' so FieldIDs must be consecutive from 1. A gap, such as 1, 2,
                                    ' 4, throws KeyNotFoundException at key 3.
                                    titlesDictionary.Add(opsTitles.Rows(row)("FieldID"), titleInfo)
                                    opsDictionary.Add(opsRptTitle, EtlSharedOpsClass.PrepCleanOrderedOpsChildDictionaryObject)
                                Next
                            Else
                                Exit Sub
                            End If
                        End If
                        ' Anything other than exactly two tables ends the whole load early, and
                        ' the remaining schools are skipped.
                        If datasets.Tables.Count <> 2 Then Exit Sub


                        Dim contractCharges As DataTable = datasets.Tables(1)

                        System.Windows.Forms.Application.DoEvents()
                        If Not contractCharges Is Nothing Then
                            For row As Integer = 0 To contractCharges.Rows.Count - 1
                                Dim school As Integer
                                ' Search for the schoolID and add it only if the ops template has a Add.
                                For i As Integer = 1 To titlesDictionary.Count
                                    Dim totalCharges As Decimal
                                    Dim cntrctCode As String

                                    ' There is no region recheck here. Every returned row is
                                    ' written under its own SchoolID, which must exist in
                                    ' SchoolsDictionary or a KeyNotFoundException is thrown.
                                    school = contractCharges.Rows(row)("SchoolID")
                                    fieldName = titlesDictionary(i).FieldName
                                    ' The named column must exist in the charges table and hold a
                                    ' value convertible to Decimal. A DBNull value throws on this
                                    ' assignment.
                                    totalCharges = contractCharges.Rows(row)(fieldName)
                                    opsRptTitle = titlesDictionary(i).OpsRptTitle
                                    'schoolsDictionary contains all entities
                                    cntrctCode = EtlSharedOpsClass.SchoolsDictionary(school).Code
                                    ' Example: 87.456 is stored as "87.46". A later row for the
                                    ' same school and title replaces the earlier string.
                                    opsDictionary(opsRptTitle)(cntrctCode) = totalCharges.ToString("#0.00")
                                Next
                            Next
                        End If
                    End Using
                    ' Example: with 8 schools, after the 3rd school the value is 50 + 3/8*30 =
                    ' 61.25, which Convert.ToInt32 rounds to 61. After the last school it reaches
                    ' 80.
                    pbOps.Value = Convert.ToInt32(50 + (iCount / schoolidlist.Count * 30))
                    pbOps.Refresh()
                    Application.DoEvents()

                Next schoolid
            End Using

        End Sub
    End Class

End Namespace
