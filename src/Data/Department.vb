' Holds one department's id, name and sort order as read-only values. The fields are Friend and
' nothing else sets them, so only code in the same assembly can fill an instance.
Namespace Data

Public Class Department
    Friend _departmentId As Integer
    Friend _departmentName As String
    Friend _sortOrder As Integer

    ''' <summary>The constructor.</summary>
    Public Sub New()

    End Sub

    Public ReadOnly Property DepartmentId() As Integer
        Get
            Return _departmentId
        End Get
    End Property

    Public ReadOnly Property DepartmentName() As String
        Get
            Return _departmentName
        End Get
    End Property

    Public ReadOnly Property SortOrder() As Integer
        Get
            Return _sortOrder
        End Get
    End Property

End Class
End Namespace
