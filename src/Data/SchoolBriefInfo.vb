' Exposes a reduced view of a school (id, region, code, name and sort order) through read-only
' properties over Friend fields set by code in the same assembly.
Namespace Data
Public Class SchoolBriefInfo
    ' Private fields
    Friend _schoolId As Integer
    Friend _regionId As Integer
    Friend _Code As String = String.Empty
    Friend _schoolName As String = String.Empty
    ''' <summary>
    ''' Both integers default to 0 when never assigned, so an unfilled instance reports SchoolId 0
    ''' and SortOrder 0.
    ''' </summary>
    Friend _sortOrder As Integer

    ''' <summary>
    ''' Deprecated but need to keep for Corp 9 compatibility
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property SchoolId As Integer
        Get
            Return _schoolId
        End Get
    End Property

    Public ReadOnly Property RegionId As Integer
        Get
            Return _regionId
        End Get
    End Property
    Public ReadOnly Property Code As String
        Get
            Return _Code
        End Get
    End Property
    Public ReadOnly Property SchoolName As String
        Get
            Return _schoolName
        End Get
    End Property

    Public ReadOnly Property SortOrder As Integer
        Get
            Return _sortOrder
        End Get
    End Property

End Class
End Namespace
