' Holds one classroom's settings as read-only values; the Friend fields are filled from inside the
' assembly and the properties only expose them, with no change notices or checks.
Namespace Data
Public Class Classroom
#Region " Properties "

    ''' <summary>
    ''' Each field is Friend so code in this assembly can set it directly, while callers outside see
    ''' only the getters.
    ''' </summary>
    Friend _workAreaId As Integer
    Public ReadOnly Property WorkAreaId() As Integer
        Get
            Return _workAreaId
        End Get
    End Property

    Friend _departmentID As Integer
    Public ReadOnly Property DepartmentID() As Integer
        Get
            Return _departmentID
        End Get
    End Property

    Friend _classroomName As String = String.Empty
    Public ReadOnly Property ClassroomName() As String
        Get
            Return _classroomName
        End Get
    End Property

    Friend _isActive As Boolean
    Public ReadOnly Property IsActive() As Boolean
        Get
            Return _isActive
        End Get
    End Property

    Friend _childTeacherRatio As Decimal
    Public ReadOnly Property ChildTeacherRatio() As Decimal
        Get
            Return _childTeacherRatio
        End Get
    End Property

    ''' <summary>
    ''' MaxChildren and ChildTeacherRatio are stored as given; nothing here checks them against each
    ''' other or for zero.
    ''' </summary>
    Friend _maxChildren As Integer
    Public ReadOnly Property MaxChildren() As Integer
        Get
            Return _maxChildren
        End Get
    End Property

    Friend _sortOrder As Integer
    Public ReadOnly Property SortOrder() As Integer
        Get
            Return _sortOrder
        End Get
    End Property

#End Region ' Properties

End Class
End Namespace
