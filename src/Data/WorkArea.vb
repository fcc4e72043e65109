Namespace Data

    ''' <summary>
    ''' Read-only record: code in the same assembly sets the Friend fields, and everyone else reads
    ''' them through properties that have no setters.
    ''' </summary>
    Public Class WorkArea                                                              ' Creates the class WorkArea
        'Data fields
        Friend _workAreaId As Integer                                                  ' Field for WorkArea ID.
        Friend _schoolId As Integer                                                    ' Field for SchoolID.
        ''' <summary>
        ''' A name that is never assigned stays Nothing rather than an empty string.
        ''' </summary>
        Friend _workAreaName As String
        Friend _departmentId As Integer
        ''' <summary>
        ''' Instances count as active unless the loading code sets this to False; the other fields
        ''' start at 0 or Nothing.
        ''' </summary>
        Friend _isActive As Boolean = True
        Friend _sortOrder As Integer                                                  'Sort Order
        'Public properties
        ReadOnly Property WorkAreaId() As Integer
            Get
                Return _workAreaId
            End Get
        End Property
        ReadOnly Property SchoolId() As Integer
            Get
                Return _schoolId
            End Get
        End Property

        ReadOnly Property WorkAreaName() As String
            Get
                Return _workAreaName
            End Get
        End Property

        ReadOnly Property DepartmentId() As Integer
            Get
                Return _departmentId
            End Get
        End Property

        ReadOnly Property IsActive() As Boolean
            Get
                Return _isActive
            End Get
        End Property

        ReadOnly Property SortOrder() As Integer
            Get
                Return _sortOrder
            End Get
        End Property

    End Class                                                                          ' End the WorkArea Class.
End Namespace
