' Carries one row of a general-ledger journal summary: the company, region and school, the GL
' category and type, the account with its description and charge/credit text, and a Decimal
' amount. Values are exposed through read-only properties over Friend fields, so code in the same
' assembly fills them. The one exception is GlaccountID, which also has a public setter. A shared
' comparison function orders rows by account number as text.
Namespace Data
Public Class GLJournalSummaryInfo
    Friend _companyName As String
    Friend _regionID As Integer
    Friend _regionCode As String
    Friend _regionName As String
    Friend _regionSortOrder As Integer
    Friend _schoolID As Integer
    Friend _schoolCode As String
    Friend _schoolName As String
    Friend _schoolSortOrder As Integer
    Friend _glCatTypeID As Integer
    Friend _glType As String
    Friend _glSortOrder As Integer
    Friend _glCategory As String
    Friend _glAccountNumber As String
    Friend _glDescription As String
    Friend _chargeCreditDescription As String
    ''' <summary>
    ''' Exposed as GlaccountType, with a lower-case "a" unlike the field name. Code that binds or
    ''' reflects by property name must use that spelling.
    ''' </summary>
    Friend _glAccountType As Integer
    Friend _amount As Decimal
    Friend _glaccountID As Integer

    Public ReadOnly Property CompanyName As String
        Get
            Return Me._companyName
        End Get
    End Property

    ''' <summary>
    ''' The only writable property here, so callers outside the assembly can attach an account id
    ''' after the row has been built.
    ''' </summary>
    Public Property GlaccountID As Integer
        Get
            Return Me._glaccountID
        End Get
        Set(value As Integer)
            Me._glaccountID = value
        End Set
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

    Public ReadOnly Property GlCatTypeID As Integer
        Get
            Return Me._glCatTypeID
        End Get
    End Property

    Public ReadOnly Property GlType As String
        Get
            Return Me._glType
        End Get
    End Property

    Public ReadOnly Property GlSortOrder As Integer
        Get
            Return Me._glSortOrder
        End Get
    End Property

    Public ReadOnly Property GlCategory As String
        Get
            Return Me._glCategory
        End Get
    End Property

    Public ReadOnly Property GlAccountNumber As String
        Get
            Return Me._glAccountNumber
        End Get
    End Property

    Public ReadOnly Property GlDescription As String
        Get
            Return Me._glDescription
        End Get
    End Property

    Public ReadOnly Property ChargeCreditDescription As String
        Get
            Return Me._chargeCreditDescription
        End Get
    End Property

    Public ReadOnly Property GlaccountType As Integer
        Get
            Return Me._glAccountType
        End Get
    End Property

    Public ReadOnly Property Amount As Decimal
        Get
            Return Me._amount
        End Get
    End Property

    ''' <summary>
    ''' Matches the Comparison(Of GLJournalSummaryInfo) signature, so it can be passed to List.Sort.
    ''' </summary>
    Public Shared Function CompareByGlAccountNumber(item1 As GLJournalSummaryInfo, item2 As GLJournalSummaryInfo) As Integer
        ' String.CompareTo compares by the current culture's rules, not numerically. For example,
        ' "100-200" sorts before "99-100" because "1" comes before "9". A Nothing account number
        ' on item1 throws NullReferenceException, while Nothing on item2 only makes item1 sort
        ' after it.
        Return item1.GlAccountNumber.CompareTo(item2.GlAccountNumber)
    End Function

End Class
End Namespace
