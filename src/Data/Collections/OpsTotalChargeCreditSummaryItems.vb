' Loads charge and credit totals for a date range into the caller's title-by-school dictionary.
' OPS_TotalChargeCreditSummary returns field definitions first. These map FieldID to a report
' title and register each title with a prepared school map. Amount rows follow, in a long layout
' rather than a wide one: each row names its own FieldID, SchoolID and Amount. Rows are therefore
' placed by lookup instead of by scanning every defined column.
Imports CorporateV10.BusinessLayer
Imports CorporateV10.DataAccess
Imports System.Data.SqlClient


Namespace Data.Collections

Public Class OpsTotalChargeCreditSummaryItems

    Public Shared Sub LoadOpsTotalChargeCreditSummaryItems(startDate As Date, _
                                                 endDate As Date, _
                                                 ByRef opsDictionary As Dictionary(Of String, Dictionary(Of String, String)))

        Using sqlDAL As SqlDataAccessLayer = New SqlDataAccessLayer()
            sqlDAL.CreateConnection(DatabaseHelper.GetConnectionString(), Nothing)
            sqlDAL.Query = "OPS_TotalChargeCreditSummary"
            sqlDAL.AddParameter("@StartDate", startDate)
            sqlDAL.AddParameter("@EndDate", endDate)

            Using ds As DataSet = sqlDAL.ExecuteDataSet()
                If ds.Tables.Count < 1 Then
                    Throw New Exception("Missing Deposit Summary Definitions")
                End If

                Dim depositSummaryDefinitionsDT As DataTable = ds.Tables(0)
                Dim depositSummaryDictionary As New Dictionary(Of Integer, String)

                Dim fieldId As Integer
                Dim fieldName As String

                If depositSummaryDefinitionsDT IsNot Nothing Then
                    For i As Integer = 0 To depositSummaryDefinitionsDT.Rows.Count - 1
                        fieldId = DirectCast(depositSummaryDefinitionsDT.Rows(i)("FieldID"), Integer)
                        fieldName = DirectCast(depositSummaryDefinitionsDT.Rows(i)("OpsRptTitle"), String)
                        depositSummaryDictionary.Add(fieldId, fieldName)
                        ' Titles come only from the definitions, so a title with no amount rows
                        ' keeps whatever its prepared school map starts with.
                        opsDictionary.Add(fieldName, EtlSharedOpsClass.PrepCleanOrderedOpsChildDictionaryObject)
                    Next
                Else
                    Exit Sub
                End If

                ' Without a second table the registered titles are left holding only their
                ' prepared contents.
                If ds.Tables.Count <> 2 Then
                    Exit Sub
                End If

                Dim totalChargeCreditSummaryDT As DataTable = ds.Tables(1)
                If totalChargeCreditSummaryDT IsNot Nothing Then

                    Dim fieldValue As Decimal
                    Dim rowFieldID, schoolID As Integer
                    Dim schoolCode As String
                    For i As Integer = 0 To totalChargeCreditSummaryDT.Rows.Count - 1
                        ' Each row carries a single value: FieldID picks the title, SchoolID picks
                        ' the school entry, and Amount is the value.
                        rowFieldID = DirectCast(totalChargeCreditSummaryDT.Rows(i)("FieldID"), Integer)
                        schoolID = DirectCast(totalChargeCreditSummaryDT.Rows(i)("SchoolID"), Integer)
                        ' Amount must come back as a decimal or money column. DirectCast does not
                        ' convert other numeric types or DBNull.
                        fieldValue = DirectCast(totalChargeCreditSummaryDT.Rows(i)("Amount"), Decimal)
                        ' A FieldID with no definition row throws KeyNotFoundException, so the
                        ' data table may refer only to defined fields.
                        fieldName = depositSummaryDictionary(rowFieldID)
                        schoolCode = EtlSharedOpsClass.SchoolsDictionary(schoolID).Code
                        ' If two rows share a FieldID and SchoolID, the later one replaces the
                        ' earlier rather than being added to it; 10.5 followed by 3 leaves "3.00".
                        opsDictionary(fieldName)(schoolCode) = fieldValue.ToString("#0.00")
                    Next
                End If
            End Using
        End Using
    End Sub

End Class
End Namespace
