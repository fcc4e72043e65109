' Holds one pay code's id, name, GL account id, overtime flag, active flag and sort order as
' read-only values, filled through Friend fields from within the same assembly.
Namespace Data

Public Class PayCode
    Friend _payCodeId As Integer
    Friend _payCodeName As String
    ''' <summary>
    ''' Links the pay code to a GL account by id only; no account object is held or loaded here.
    ''' </summary>
    Friend _gLAccountId As Integer
    Friend _payOT As Boolean
    Friend _isActive As Boolean
    Friend _sortOrder As Integer

    ''' <summary>The constructor.</summary>
    Public Sub New()

    End Sub

    Public ReadOnly Property PayCodeId() As Integer
        Get
            Return _payCodeId
        End Get
    End Property

    Public ReadOnly Property GLAccountId() As Integer
        Get
            Return _gLAccountId
        End Get
    End Property

    Public ReadOnly Property PayCodeName() As String
        Get
            Return _payCodeName
        End Get
    End Property

    Public ReadOnly Property PayOT() As Boolean
        Get
            Return _payOT
        End Get
    End Property

    Public ReadOnly Property IsActive() As Boolean
        Get
            Return _isActive
        End Get
    End Property

    Public ReadOnly Property SortOrder() As Integer
        Get
            Return _sortOrder
        End Get
    End Property

End Class
End Namespace
