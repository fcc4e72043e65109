' Holds one time-card record for a person: raw and rounded punch-in and punch-out times, total
' minutes, straight and overtime hours and rates, plus school, department, work-area and pay-code
' identifiers. The identity, punch and hour fields are declared Friend and exposed only through
' read-only properties. Code in the same assembly fills them by writing the fields directly. Rates
' and the salary-related values have public setters instead. No constructor is declared, so every
' value stays at its default until that code assigns it.
Namespace Data

    Public Class TimeCardRawDataItem

        ''' <summary>
        ''' Friend fields are written directly by code in the same assembly, bypassing properties;
        ''' outside the assembly they are visible only through the read-only getters.
        ''' </summary>
        Friend _personID As Integer
        Friend _employeeName As String
        Friend _schoolID As Integer
        Friend _primarySchoolID As Integer
        Friend _employeeSchoolID As Integer
        Friend _workAreaID As Integer
        Friend _departmentID As Integer
        Friend _payCodeID As Integer
        ''' <summary>
        ''' Raw and rounded punch times are stored side by side; nothing in this class rounds one
        ''' into the other.
        ''' </summary>
        Friend _punchInDateTime As Date
        Friend _punchOutDateTime As Date
        Friend _punchInDateTimeRound As Date
        Friend _punchOutDateTimeRound As Date
        Friend _payOT As Boolean
        ''' <summary>
        ''' Stored as given, not computed from the punch times, so it can disagree with them if the
        ''' loader sets them inconsistently.
        ''' </summary>
        Friend _totalMinutes As Integer
        Friend _stHours As Decimal
        Friend _otHours As Decimal
        ''' <summary>
        ''' Friend like the fields above, but Strate and Otrate also have public setters, so rates
        ''' can change after the hours are loaded.
        ''' </summary>
        Friend _strate As Decimal
        Friend _otrate As Decimal
        ''' <summary>
        ''' Private, unlike the fields above, so even code in the same assembly must go through the
        ''' HalfOTRate property.
        ''' </summary>
        Private _HalfOTRate As Decimal

        Private _STHours_Salary As Decimal
        Private _HOTHours_Salary As Decimal
        Private _FOTHours_Salary As Decimal
        Private _IsSalariedNonExempt As Boolean
        ''' <summary>
        ''' Integer, while every other hour value here is Decimal.
        ''' </summary>
        Private _ContractHours As Integer

#Region " Properties "

        Public ReadOnly Property PersonID() As Integer
            Get
                Return _personID
            End Get
        End Property

        Public ReadOnly Property EmployeeName() As String
            Get
                Return _employeeName
            End Get
        End Property

        Public ReadOnly Property PrimarySchoolID() As Integer
            Get
                Return _primarySchoolID
            End Get
        End Property

        Public ReadOnly Property PunchInDateTime() As Date
            Get
                Return _punchInDateTime
            End Get
        End Property

        Public ReadOnly Property PunchOutDateTime() As Date
            Get
                Return _punchOutDateTime
            End Get
        End Property

        Public ReadOnly Property PunchInDateTimeRound() As Date
            Get
                Return _punchInDateTimeRound
            End Get
        End Property

        Public ReadOnly Property PunchOutDateTimeRound() As Date
            Get
                Return _punchOutDateTimeRound
            End Get
        End Property

        Public ReadOnly Property SchoolID() As Integer
            Get
                Return _schoolID
            End Get
        End Property

        Public ReadOnly Property EmployeeSchoolID() As Integer
            Get
                Return _employeeSchoolID
            End Get
        End Property

        Public ReadOnly Property DepartmentID() As Integer
            Get
                Return _departmentID
            End Get
        End Property

        ''' <summary>
        ''' Writable from outside, unlike STHours and OTHours, so a caller can re-rate a record
        ''' without touching its hours.
        ''' </summary>
        Public Property Strate() As Decimal
            Get
                Return _strate
            End Get
            Set(value As Decimal)
                _strate = value
            End Set
        End Property

        Public Property Otrate() As Decimal
            Get
                Return _otrate
            End Get
            Set(value As Decimal)
                _otrate = value
            End Set
        End Property

        ''' <summary>
        ''' Exposes _workAreaID read-only; it has no setter.
        ''' </summary>
        Public ReadOnly Property WorkAreaID() As Integer
            Get
                Return _workAreaID
            End Get
        End Property

        Public ReadOnly Property PayCodeID() As Integer
            Get
                Return _payCodeID
            End Get
        End Property

        ''' <summary>
        ''' Read-only flag set only by assembly code through _payOT.
        ''' </summary>
        Public ReadOnly Property PayOT() As Boolean
            Get
                Return _payOT
            End Get
        End Property

        ''' <summary>
        ''' Reports the stored minute count; it is not computed from the punch times.
        ''' </summary>
        Public ReadOnly Property TotalMinutes() As Integer
            Get
                Return _totalMinutes
            End Get
        End Property

        ''' <summary>
        ''' STHours and OTHours are read-only, while the salary hour splits below can be set by
        ''' anyone.
        ''' </summary>
        Public ReadOnly Property STHours() As Decimal
            Get
                Return _stHours
            End Get
        End Property

        Public ReadOnly Property OTHours() As Decimal
            Get
                Return _otHours
            End Get
        End Property
        ''' <summary>
        ''' Backed by a Private field, so assigning through this setter is the only way to fill it.
        ''' </summary>
        Public Property HalfOTRate() As Decimal
            Get
                Return _HalfOTRate
            End Get
            Set(ByVal Value As Decimal)
                _HalfOTRate = Value
            End Set
        End Property

        Public Property STHours_Salary() As Decimal
            Get
                Return _STHours_Salary
            End Get
            Set(ByVal Value As Decimal)
                _STHours_Salary = Value
            End Set
        End Property

        Public Property HOTHours_Salary() As Decimal
            Get
                Return _HOTHours_Salary
            End Get
            Set(ByVal Value As Decimal)
                _HOTHours_Salary = Value
            End Set
        End Property

        Public Property FOTHours_Salary() As Decimal
            Get
                Return _FOTHours_Salary
            End Get
            Set(ByVal Value As Decimal)
                _FOTHours_Salary = Value
            End Set
        End Property

        ''' <summary>
        ''' Settable flag with no link here to the hour or rate values.
        ''' </summary>
        Public Property IsSalariedNonExempt() As Boolean
            Get
                Return _IsSalariedNonExempt
            End Get
            Set(ByVal Value As Boolean)
                _IsSalariedNonExempt = Value
            End Set
        End Property

        ''' <summary>
        ''' Settable from outside; only whole hours can be stored.
        ''' </summary>
        Public Property ContractHours() As Integer
            Get
                Return _ContractHours
            End Get
            Set(ByVal Value As Integer)
                _ContractHours = Value
            End Set
        End Property


#End Region

    End Class

End Namespace
