' Fills the shared report dictionary, keyed by title and then corp code, with FTE figures per
' department for one report ID. The first result table maps DepartmentID to title and creates each
' title's child dictionary. The second gives each school's FTE value, stored as a two-decimal
' string. Unlike the sibling loaders, a result with no tables throws instead of returning quietly.
Imports CorporateV10.BusinessLayer
Imports CorporateV10.DataAccess

Namespace Data.Collections
Public Class OpsFTESummaryItems
    Public Shared Sub LoadOpsFTESummaryItems(reportID As Integer, ByRef opsDictionary As Dictionary(Of String, Dictionary(Of String, String)))
        Using dal As New SqlDataAccessLayer
            dal.CreateConnection(DatabaseHelper.GetConnectionString)
            dal.Query = "OPS_DepartmentFTE"
            dal.AddParameter("@ReportID", reportID)

            'Here we can filter the School List
            Using ds As DataSet = dal.ExecuteDataSet
                If ds.Tables.Count < 1 Then
                    Throw New Exception("No FTE Operation Report Titles to process")
                End If

                'Here we grab the list of school id's and prepopulate the appropriate dictionaries for the selected schools
                Dim dtFields As DataTable = ds.Tables(0)
                Dim df As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)
                If dtFields IsNot Nothing Then
                    For loopcounter1 = 0 To dtFields.Rows.Count - 1
                        Dim fieldID As Integer = CInt(dtFields.Rows(loopcounter1)("DepartmentID"))
                        Dim description As String = CType(dtFields.Rows(loopcounter1)("OpsRptTitle"), String)
                        df.Add(fieldID, description)
                        ' Both Adds throw on a duplicate DepartmentID or on a title already
                        ' present in opsDictionary.
                        opsDictionary.Add(description, EtlSharedOpsClass.PrepCleanOrderedOpsChildDictionaryObject())
                    Next
                Else
                    Exit Sub
                End If

                'Now populate the data area'
                If ds.Tables.Count <> 2 Then
                    Exit Sub
                End If
                Dim dtData As DataTable = ds.Tables(1)

                If dtData IsNot Nothing Then
                    For loopCounter = 0 To dtData.Rows.Count - 1
                        Dim schoolID As Integer = CInt(dtData.Rows(loopCounter)("SchoolID"))
                        Dim fieldID As Integer = CInt(dtData.Rows(loopCounter)("DepartmentID"))
                        ' FTEValue must be non-null and convertible to Decimal; for example, 2.5
                        ' is stored as "2.50".
                        Dim dataValue As Decimal = CType(dtData.Rows(loopCounter)("FTEValue"), Decimal)
                        Dim opsDescription As String
                        ' A department missing from the first table falls back to the "Unknown Ops
                        ' Report" title, which must already be a key in opsDictionary or the
                        ' lookup below throws.
                        If df.ContainsKey(fieldID) Then
                            opsDescription = df(fieldID)
                        Else
                            opsDescription = "Unknown Ops Report"
                        End If

                        ' SchoolID must be a key of SchoolsDictionary. The write below has no
                        ' ContainsKey guard, so it adds a missing corp code, and a repeated school
                        ' and department pair overwrites the earlier value.
                        Dim NORMETOCorpCode As String = EtlSharedOpsClass.SchoolsDictionary(schoolID).Code
                        'open up with normeto corp code here, not school id'

                        opsDictionary(opsDescription)(NORMETOCorpCode) = dataValue.ToString("#0.00")
                    Next
                End If
            End Using
        End Using

    End Sub
End Class
End Namespace
