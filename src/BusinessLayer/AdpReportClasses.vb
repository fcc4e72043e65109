' Plain value-type records that pair an employee's Company, EmplAdp and two school numbers with a
' string-keyed dictionary of hours entries, where DominionRecord also carries EmpLastFirst.
Namespace BusinessLayer
Public Structure DominionRecord
    Public Company As String
    Public EmplAdp As String
    Public EmpLastFirst As String
    Public PrimarySchool As Integer
    Public SecondarySchool As Integer
    ''' <summary>
    ''' Dictionary is a reference type, so the constructor stores the caller's instance and every
    ''' copy of this structure shares that same dictionary.
    ''' </summary>
    Public HoursDict As Dictionary(Of String, AdpHoursRecord)
    Public Sub New(ByVal company As String, ByVal emplAdp As String, ByVal empLastFirst As String,
                   ByVal primarySchool As Integer, ByVal secondarySchool As Integer, ByVal hoursDict As Dictionary(Of String, AdpHoursRecord))
        Me.Company = company
        Me.EmplAdp = emplAdp
        Me.EmpLastFirst = empLastFirst
        Me.PrimarySchool = primarySchool
        Me.SecondarySchool = secondarySchool
        Me.HoursDict = hoursDict
    End Sub
End Structure
''' <summary>
''' Reading an entry from a dictionary yields a copy of this structure, so changing Amount means
''' reading it, setting the property and storing it back under its key.
''' </summary>
Public Structure AdpHoursRecord
    ''' <summary>
    ''' The implicit parameterless New still exists, leaving Code as Nothing and Amount as zero.
    ''' </summary>
    Public Sub New(ByVal str As String, ByVal amount As Decimal)
        _code = str
        _amount = amount
    End Sub
    Private _code As String
    Property Code() As String
        Get
            Return _code
        End Get
        Set(ByVal value As String)
            _code = value
        End Set
    End Property
    Private _amount As Decimal
    Property Amount() As Decimal
        Get
            Return _amount
        End Get
        Set(ByVal value As Decimal)
            _amount = value
        End Set
    End Property
End Structure

Public Structure AdpRecord
    Public Company As String
    Public EmplAdp As String

    Public PrimarySchool As Integer
    Public SecondarySchool As Integer
    ''' <summary>
    ''' As in DominionRecord, copies of an AdpRecord share this one dictionary.
    ''' </summary>
    Public HoursDict As Dictionary(Of String, AdpHoursRecord)
    Public Sub New(ByVal company As String, ByVal emplAdp As String, ByVal primarySchool As Integer,
                   ByVal secondarySchool As Integer, ByVal hoursDict As Dictionary(Of String, AdpHoursRecord))
        Me.Company = company
        Me.EmplAdp = emplAdp
        Me.PrimarySchool = primarySchool
        Me.SecondarySchool = secondarySchool
        Me.HoursDict = hoursDict
    End Sub
End Structure
End Namespace
