' Fills a caller-supplied two-level dictionary with child-enrollment counts for a date range,
' keyed first by report title and then by school code. One call to the OPS_ChildEnrollment
' procedure returns two result sets. In the first, each definition row adds a title entry to the
' caller's dictionary and records which column holds its value. The second has one row per school,
' and its columns are read through those definitions. School IDs become codes through the shared
' EtlSharedOpsClass.SchoolsDictionary, which must already hold every school that appears.
Imports CorporateV10.BusinessLayer
Imports CorporateV10.DataAccess
Imports System.Data.SqlClient


Namespace Data.Collections

Public Class OpsChildEnrollmentItems

    Public Shared Sub LoadOpsChildEnrollmentItems(startDate As Date, endDate As Date, ByRef opsDictionary As Dictionary(Of String, Dictionary(Of String, String)))

        Using sqlDAL As SqlDataAccessLayer = New SqlDataAccessLayer()
            sqlDAL.CreateConnection(DatabaseHelper.GetConnectionString(), Nothing)
            sqlDAL.Query = "OPS_ChildEnrollment"
            sqlDAL.AddParameter("@StartDate", startDate)
            sqlDAL.AddParameter("@EndDate", endDate)

            Using ds As DataSet = sqlDAL.ExecuteDataSet()
                ' Only a result with no tables at all is treated as an error; definitions without
                ' a data table are handled below without throwing.
                If ds.Tables.Count < 1 Then
                    Throw New Exception("Missing Child Enrollment Information")
                End If

                Dim childEnrolledDefinitionsDataTable As DataTable = ds.Tables(0)
                Dim childEnrolledIDsDictionary As New Dictionary(Of Integer, TitleInfo)

                Dim fieldName, opsTitle As String
                Dim titleEntry As TitleInfo

                If childEnrolledDefinitionsDataTable IsNot Nothing Then
                    For i As Integer = 0 To childEnrolledDefinitionsDataTable.Rows.Count - 1
                        fieldName = DirectCast(childEnrolledDefinitionsDataTable.Rows(i)("OpsRptTitle"), String).Trim
                        opsTitle = DirectCast(childEnrolledDefinitionsDataTable.Rows(i)("OpsRptTitle"), String).Trim
                        titleEntry = New TitleInfo(fieldName, opsTitle)
                        ' Keyed by FieldID. A repeated FieldID makes Add throw, and so does a
                        ' title already in opsDictionary, for example from an earlier call with
                        ' the same dictionary.
                        childEnrolledIDsDictionary.Add(DirectCast(childEnrolledDefinitionsDataTable.Rows(i)("FieldID"), Integer), titleEntry)
                        ' Each title gets its own school map from
                        ' PrepCleanOrderedOpsChildDictionaryObject before any values are written
                        ' into it.
                        opsDictionary.Add(opsTitle, EtlSharedOpsClass.PrepCleanOrderedOpsChildDictionaryObject)
                    Next
                Else
                    Exit Sub
                End If

                ' Titles are already registered at this point, so when no data table comes back
                ' the caller still gets every report row, holding only the prepared contents.
                If ds.Tables.Count <> 2 Then
                    Exit Sub
                End If

                Dim childEnrolledDataTable As DataTable = ds.Tables(1)
                If childEnrolledDataTable IsNot Nothing Then
                    Dim schoolID, fieldValue As Integer
                    Dim schoolCode As String
                    For i As Integer = 0 To childEnrolledDataTable.Rows.Count - 1
                        ' j is used as a FieldID key, not as a position, so this reaches every
                        ' definition only when FieldIDs run from 1 to N with no gaps. IDs 1,2,3
                        ' work, but 1,2,4 fails on key 3.
                        For j As Integer = 1 To childEnrolledIDsDictionary.Count
                            schoolID = DirectCast(childEnrolledDataTable.Rows(i)("SchoolID"), Integer)
                            fieldName = childEnrolledIDsDictionary(j).FieldName
                            ' The column name comes from the definition, so every defined title
                            ' must exist as an integer column in the data table. A DBNull value
                            ' makes DirectCast throw.
                            fieldValue = DirectCast(childEnrolledDataTable.Rows(i)(fieldName), Integer)
                            opsTitle = childEnrolledIDsDictionary(j).OpsRptTitle
                            schoolCode = EtlSharedOpsClass.SchoolsDictionary(schoolID).Code
                            ' The "#0" format writes whole numbers with at least one digit, so 0
                            ' becomes "0" and 42 becomes "42". A later row for the same school
                            ' overwrites the earlier value.
                            opsDictionary(opsTitle)(schoolCode) = fieldValue.ToString("#0")
                        Next
                    Next
                End If
            End Using
        End Using
    End Sub

End Class
End Namespace
