' Holds one pay-code benefit row as read-only values filled through Friend fields: its own id, the
' pay code id it belongs to, a Decimal percentage, a check-stub flag and a sort order.
Namespace Data

Public Class PayCodeBenefit

    Friend _payCodeBenefitID As Integer
    Friend _payCodeID As Integer
    Friend _percentage As Decimal
    Friend _checkStub As Boolean
    Friend _sortOrder As Integer
    ''' <summary>
    ''' Carries the name next to _payCodeID, so a row can be shown without fetching the PayCode.
    ''' </summary>
    Friend _payCodeName As String

    ''' <summary>The constructor.</summary>
    Public Sub New()

    End Sub

    Public ReadOnly Property PayCodeBenefitID() As Integer
        Get
            Return _payCodeBenefitID
        End Get
    End Property

    Public ReadOnly Property PayCodeID() As Integer
        Get
            Return _payCodeID
        End Get
    End Property

    Public ReadOnly Property Percentage() As Decimal
        Get
            Return _percentage
        End Get
    End Property

    Public ReadOnly Property CheckStub() As Boolean
        Get
            Return _checkStub
        End Get
    End Property

    Public ReadOnly Property SortOrder() As Integer
        Get
            Return _sortOrder
        End Get
    End Property

    Public ReadOnly Property PayCodeName() As String
        Get
            Return _payCodeName
        End Get
    End Property

End Class
End Namespace
