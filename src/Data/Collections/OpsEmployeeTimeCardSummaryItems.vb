' Runs the employee time card procedure once for a region and date range and writes the results
' into the caller's dictionary, keyed by title and then by school code. The first table seeds
' opsDictionary with an empty child per title and maps each department's column IDs to titles. The
' second table supplies payroll rows, whose straight-time and overtime hours and pay go under the
' school's code for that department's titles 1 to 4. School codes come from
' Schools.LoadSchoolDetailsAllSchoolsDictionay, not the shared ETL dictionary.
Imports CorporateV10.DataAccess
Imports CorporateV10.BusinessLayer

Namespace Data.Collections
    Public Class OpsEmployeeTimeCardSummaryItems
        Public Shared Sub LoadOpsEmployeeTimeCardSummaryItems(ByVal startDate As Date, ByVal endDate As Date, ByRef opsDictionary As Dictionary(Of String, Dictionary(Of String, String)), ByVal regionId As Integer)
            Dim opsTitle As String
            Dim colId As Integer
            Dim deptId As Integer
            ' The outer key is the department ID and the inner key is the column ID, giving the
            ' title. For example, a department with four title rows yields one inner dictionary
            ' with four column IDs.
            Dim columnIdToOpsRptTitleMapping As New Dictionary(Of Integer, Dictionary(Of Integer, String))
            Using odal As New SqlDataAccessLayer()
                odal.CreateConnection(DatabaseHelper.GetConnectionString)
                odal.Query = "OPS_EmployeeTimeCard"
                odal.AddParameter("@RegionIDInput", regionId)
                odal.AddParameter("@StartDate", startDate)
                odal.AddParameter("@EndDate", endDate)


                Using datasets As DataSet = odal.ExecuteDataSet
                    If datasets.Tables.Count < 1 Then Throw New Exception("Missing Employee Time Card Definitions")
                    Dim opsTitles As DataTable = datasets.Tables(0)

                    If Not opsTitles Is Nothing Then
                        For row As Integer = 0 To opsTitles.Rows.Count - 1
                            opsTitle = opsTitles.Rows(row).Item("OpsRptTitle")
                            deptId = opsTitles.Rows(row).Item("DepartmentID")
                            colId = opsTitles.Rows(row).Item("ColumnID")
                            ' Titles must be unique across all departments, because a repeated
                            ' title makes Dictionary.Add throw ArgumentException.
                            opsDictionary.Add(opsTitle, EtlSharedOpsClass.PrepCleanOrderedOpsChildDictionaryObject)
                            'If list of titles based on deptid and columnid exists then
                            'the id is there so add the new column id and title
                            If columnIdToOpsRptTitleMapping.ContainsKey(deptId) Then
                                columnIdToOpsRptTitleMapping(deptId).Add(colId, opsTitle)
                            Else
                                Dim titlesDictionary As New Dictionary(Of Integer, String)
                                columnIdToOpsRptTitleMapping.Add(deptId, titlesDictionary)
                                ' The first title row for a department creates its inner
                                ' dictionary. A repeated column ID within the same department
                                ' throws ArgumentException.
                                columnIdToOpsRptTitleMapping(deptId).Add(colId, opsTitle)
                            End If
                        Next
                    Else
                        Exit Sub
                    End If

                    'get the schools
                    If datasets.Tables.Count <> 2 Then Exit Sub

                    Dim payrollInformation As DataTable = datasets.Tables(1)
                    Dim schoolsDictionary As Dictionary(Of Integer, School) = Schools.LoadSchoolDetailsAllSchoolsDictionay
                    If Not payrollInformation Is Nothing Then
                        For row As Integer = 0 To payrollInformation.Rows.Count - 1
                            Dim schoolID As Integer
                            Dim stHours, otHours, stTotal, otTotal As Decimal
                            Dim opsTitleDictionary As Dictionary(Of Integer, String)

                            schoolID = payrollInformation.Rows(row)("SchoolID")
                            deptId = payrollInformation.Rows(row)("DepartmentID")
                            stHours = payrollInformation.Rows(row)("STHours")
                            otHours = payrollInformation.Rows(row)("OTHours")
                            stTotal = payrollInformation.Rows(row)("STTotalPay")
                            otTotal = payrollInformation.Rows(row)("OTTotalPay")


                            ' Every payroll row's department must have title rows, or a
                            ' KeyNotFoundException is thrown. Its column IDs 1 to 4 receive
                            ' straight-time hours, overtime hours, straight-time pay and overtime
                            ' pay, in that order.
                            opsTitleDictionary = columnIdToOpsRptTitleMapping(deptId)

                            ' The values use Decimal.ToString with the current culture and no
                            ' fixed format, unlike the aging loads' "#0.00". A later row for the
                            ' same school and department overwrites the earlier value.
                            opsDictionary(opsTitleDictionary(1))(schoolsDictionary(schoolID).Code) = stHours.ToString
                            opsDictionary(opsTitleDictionary(2))(schoolsDictionary(schoolID).Code) = otHours.ToString
                            opsDictionary(opsTitleDictionary(3))(schoolsDictionary(schoolID).Code) = stTotal.ToString
                            opsDictionary(opsTitleDictionary(4))(schoolsDictionary(schoolID).Code) = otTotal.ToString

                        Next
                    End If
                End Using

            End Using
        End Sub
    End Class
End Namespace
