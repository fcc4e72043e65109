Imports CorporateV10.DataAccess

Namespace Data.Collections
    ''' <summary>
    ''' Builds a lookup of departments by running the G_Department_GetInfo query through a
    ''' SqlDataAccessLayer and copying each row's id, name and sort order into a new Department. The
    ''' connection is created before the query is set and executed. Both Using blocks dispose the
    ''' table and the layer before the filled dictionary is returned.
    ''' </summary>
    Public Class Departments
        ''' <summary>
        ''' Keyed by DepartmentId. Returns an empty dictionary when no table comes back, and a
        ''' repeated DepartmentId throws on Add.
        ''' </summary>
        Public Shared Function LoadDepartmentDictionary() As Dictionary(Of Integer, Department)
            Dim returnDictionary As New Dictionary(Of Integer, Department)
            Using _daLayer As New SqlDataAccessLayer()

                _daLayer.CreateConnection(DatabaseHelper.GetConnectionString)
                _daLayer.Query = "G_Department_GetInfo"

                Using dt As DataTable = _daLayer.ExecuteDataTable
                    If dt IsNot Nothing Then
                        Dim dept As Department
                        For row As Integer = 0 To dt.Rows.Count - 1
                            dept = New Department()
                            ' Columns are read by name, so the result must contain DepartmentId,
                            ' DepartmentName and SortOrder.
                            dept._departmentId = dt.Rows(row)("DepartmentId")
                            dept._departmentName = dt.Rows(row)("DepartmentName")
                            dept._sortOrder = dt.Rows(row)("SortOrder")
                            returnDictionary.Add(dept._departmentId, dept)
                        Next
                    End If
                End Using
            End Using
            ' Holds only Department objects, so it stays usable after the table is disposed.
            Return returnDictionary
        End Function

    End Class

End Namespace
