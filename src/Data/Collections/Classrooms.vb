' Loads classroom rows from a stored procedure into a dictionary keyed by work area ID, copying
' each row's columns straight into a new Classroom. Inactive rows are left out unless the caller
' asks for them.
Imports CorporateV10.DataAccess

Namespace Data.Collections

    Public Class Classrooms
        Public Shared Function GetClassroomDictionary(Optional ByVal includeInactive As Boolean = False) As Dictionary(Of Integer, Classroom)
            Dim classInfoDictionary As New Dictionary(Of Integer, Classroom)
            Using _daLayer As New SqlDataAccessLayer()

                _daLayer.CreateConnection(DatabaseHelper.GetConnectionString)
                _daLayer.Query = "AR_Classroom_GetInfoWorkAreaID"

                Using dt As DataTable = _daLayer.ExecuteDataTable
                    For row As Integer = 0 To dt.Rows.Count - 1
                        ' When includeInactive is False, only rows whose isActive is True are
                        ' kept. When it is True, every row is kept.
                        If includeInactive Or CType(dt.Rows(row)("isActive"), Boolean) Then
                            Dim _classRoomInfo As New Classroom
                            _classRoomInfo._workAreaId = dt.Rows(row)("WorkAreaID")
                            _classRoomInfo._departmentID = dt.Rows(row)("DepartmentID")
                            _classRoomInfo._classroomName = dt.Rows(row)("WorkAreaName")
                            _classRoomInfo._childTeacherRatio = dt.Rows(row)("ChildTeacherRatio")
                            _classRoomInfo._maxChildren = dt.Rows(row)("MaxChildren")
                            _classRoomInfo._isActive = dt.Rows(row)("isActive")
                            _classRoomInfo._sortOrder = dt.Rows(row)("SortOrder")
                            ' Dictionary.Add throws ArgumentException if two rows share a
                            ' WorkAreaID, so the procedure must return one row per work area.
                            classInfoDictionary.Add(_classRoomInfo._workAreaId, _classRoomInfo)
                        End If
                    Next
                End Using
            End Using
            Return classInfoDictionary
        End Function
    End Class

End Namespace
