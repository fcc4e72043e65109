' Carries one row of a general-ledger deposit summary: the company, region and school it belongs
' to, the deposit details, and an amount booked to a GL account. Every property is read-only and
' returns its Friend field unchanged, with no validation or conversion. So only code in the same
' assembly can fill an instance. Company, region, school and GL account each carry their own
' integer sort order, which gives a way to order rows at every level without comparing names or
' codes.
Namespace Data
Public Class GLDepositReportSummaryInfo
    Friend _companyName As String
    Friend _companySortOrder As Integer

    Friend _regionID As Integer
    Friend _regionCode As String
    Friend _regionName As String
    Friend _regionSortOrder As Integer

    Friend _schoolID As Integer
    Friend _schoolCode As String
    Friend _schoolName As String
    Friend _schoolSortOrder As Integer

    Friend _schoolDepositNumber As Integer
    Friend _postedBy As String
    ''' <summary>
    ''' A Date field that is never assigned holds Date.MinValue, because a VB Date cannot be
    ''' Nothing.
    ''' </summary>
    Friend _postDate As Date
    Friend _comment As String
    ''' <summary>
    ''' Defaults to False when the filling code never sets it.
    ''' </summary>
    Friend _isTEBatch As Boolean

    ''' <summary>
    ''' Decimal keeps exact cents, so totals over many deposit rows gather no binary floating-point
    ''' rounding.
    ''' </summary>
    Friend _amount As Decimal

    Friend _glAccountNumber As String
    Friend _description As String
    Friend _glSortOrder As Integer

    ''' <summary>
    ''' A string field that is never assigned comes back as Nothing, not as an empty string, so
    ''' callers that concatenate or compare should allow for that.
    ''' </summary>
    Public ReadOnly Property CompanySortOrder As Integer
        Get
            Return Me._companySortOrder
        End Get
    End Property

    Public ReadOnly Property CompanyName As String
        Get
            Return Me._companyName
        End Get
    End Property

    Public ReadOnly Property RegionID As Integer
        Get
            Return Me._regionID
        End Get
    End Property

    Public ReadOnly Property RegionCode As String
        Get
            Return Me._regionCode
        End Get
    End Property

    Public ReadOnly Property RegionName As String
        Get
            Return Me._regionName
        End Get
    End Property

    Public ReadOnly Property RegionSortOrder As Integer
        Get
            Return Me._regionSortOrder
        End Get
    End Property

    Public ReadOnly Property SchoolCode As String
        Get
            Return Me._schoolCode
        End Get
    End Property

    Public ReadOnly Property SchoolID As Integer
        Get
            Return Me._schoolID
        End Get
    End Property

    Public ReadOnly Property SchoolName As String
        Get
            Return Me._schoolName
        End Get
    End Property

    Public ReadOnly Property SchoolSortOrder As Integer
        Get
            Return Me._schoolSortOrder
        End Get
    End Property

    Public ReadOnly Property SchoolDepositNumber As Integer
        Get
            Return Me._schoolDepositNumber
        End Get
    End Property

    Public ReadOnly Property PostedBy As String
        Get
            Return Me._postedBy
        End Get
    End Property

    Public ReadOnly Property PostDate As Date
        Get
            Return Me._postDate
        End Get
    End Property

    Public ReadOnly Property Comment As String
        Get
            Return Me._comment
        End Get
    End Property

    Public ReadOnly Property IsTEBatch As Boolean
        Get
            Return Me._isTEBatch
        End Get
    End Property

    Public ReadOnly Property Amount As Decimal
        Get
            Return Me._amount
        End Get
    End Property

    Public ReadOnly Property GlAccountNumber As String
        Get
            Return Me._glAccountNumber
        End Get
    End Property

    Public ReadOnly Property Description As String
        Get
            Return Me._description
        End Get
    End Property

    ''' <summary>
    ''' This is an ordering key for the GL level. It is kept apart from GlAccountNumber, which is a
    ''' string and would sort by characters rather than by this number.
    ''' </summary>
    Public ReadOnly Property GlSortOrder As Integer
        Get
            Return Me._glSortOrder
        End Get
    End Property

End Class
End Namespace
