' Loads deposit-summary amounts for a date range into the caller's title-by-school dictionary,
' using the same two-result-set layout as the child enrollment loader. The first table of
' OPS_DepositSummary maps each FieldID to a report title and registers that title. The second has
' one row per school, with a column named after each title. Each cell is converted to Decimal and
' stored as text with two decimal places, under the school's code from
' EtlSharedOpsClass.SchoolsDictionary.
Imports CorporateV10.BusinessLayer
Imports CorporateV10.DataAccess
Imports System.Data.SqlClient


Namespace Data.Collections

Public Class OpsDepositSummaryItems

    Public Shared Sub LoadOpsDepositSummaryItems(startDate As Date, _
                                                 endDate As Date, _
                                                 ByRef opsDictionary As Dictionary(Of String, Dictionary(Of String, String)))

        Using sqlDAL As SqlDataAccessLayer = New SqlDataAccessLayer()
            sqlDAL.CreateConnection(DatabaseHelper.GetConnectionString(), Nothing)
            sqlDAL.Query = "OPS_DepositSummary"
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
                        ' The title is not trimmed, and it is used below as a column name, so it
                        ' must match the data-table column exactly.
                        fieldName = DirectCast(depositSummaryDefinitionsDT.Rows(i)("OpsRptTitle"), String)
                        depositSummaryDictionary.Add(fieldId, fieldName)
                        ' Adding a title already present in opsDictionary throws, so a dictionary
                        ' can receive this set of titles only once.
                        opsDictionary.Add(fieldName, EtlSharedOpsClass.PrepCleanOrderedOpsChildDictionaryObject)
                    Next
                Else
                    Exit Sub
                End If

                ' When the second table is absent, the method exits after registering the titles
                ' and leaves the prepared school maps as they were.
                If ds.Tables.Count <> 2 Then
                    Exit Sub
                End If

                Dim depositSummaryDT As DataTable = ds.Tables(1)
                If depositSummaryDT IsNot Nothing Then
                    Dim schoolID As Integer
                    Dim schoolCode As String
                    Dim fieldValue As Decimal
                    For i As Integer = 0 To depositSummaryDT.Rows.Count - 1

                        ' Titles are looked up by FieldID 1 through Count, which assumes the
                        ' definitions use exactly those IDs.
                        For j As Integer = 1 To depositSummaryDictionary.Count
                            schoolID = DirectCast(depositSummaryDT.Rows(i)("SchoolID"), Integer)
                            ' CDec accepts any numeric column type, unlike the DirectCast used for
                            ' integers, but it still fails on DBNull.
                            fieldValue = CDec(depositSummaryDT.Rows(i)(depositSummaryDictionary(j)))
                            fieldName = depositSummaryDictionary(j)
                            schoolCode = EtlSharedOpsClass.SchoolsDictionary(schoolID).Code
                            ' Two decimals are always written, so 1234.5 becomes "1234.50" and 7
                            ' becomes "7.00".
                            opsDictionary(fieldName)(schoolCode) = fieldValue.ToString("#0.00")
                        Next
                    Next
                End If
            End Using
        End Using
    End Sub

End Class
End Namespace
