' Loads every row returned by the G_WorkArea_GetAll procedure into WorkArea objects keyed by
' WorkAreaId, filling each object's fields straight from its row.
Imports CorporateV10.DataAccess

Namespace Data.Collections
Public Class WorkAreas

#Region "Methods"
    Public Shared Function GetWorkAreaDictionary() As Generic.Dictionary(Of Int32, WorkArea)
        Dim areas As New Generic.Dictionary(Of Int32, WorkArea)

        Using sqlDAC As New SqlDataAccessLayer
            sqlDAC.CreateConnection(DatabaseHelper.GetConnectionString(), Nothing)
            sqlDAC.Query = "G_WorkArea_GetAll"

            Using dt As DataTable = sqlDAC.ExecuteDataTable()
                ' A null table leaves the dictionary empty, so callers get an empty dictionary
                ' rather than Nothing.
                If Not dt Is Nothing Then
                    Dim area As WorkArea
                    For i As Integer = 0 To dt.Rows.Count - 1
                        area = New WorkArea()
                        ' A DBNull in any of these columns makes the conversion throw
                        ' InvalidCastException and abandons the load.
                        area._workAreaId = CInt(dt.Rows(i)("WorkAreaId"))
                        area._schoolId = CInt(dt.Rows(i)("SchoolId"))
                        area._workAreaName = CStr(dt.Rows(i)("WorkAreaName"))
                        area._departmentId = CInt(dt.Rows(i)("DepartmentID"))
                        area._isActive = CBool(dt.Rows(i)("isActive"))
                        area._sortOrder = CInt(dt.Rows(i)("SortOrder"))

                        ' Dictionary.Add throws ArgumentException when two rows share a
                        ' WorkAreaId, so a duplicate id aborts the whole load.
                        areas.Add(area._workAreaId, area)
                    Next
                End If
            End Using
        End Using

        Return areas
    End Function
#End Region

End Class
End Namespace
