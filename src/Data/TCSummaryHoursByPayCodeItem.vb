' Mutable holder for one person's straight-time and overtime hours and rates under a pay code,
' together with school, department and work-area identifiers, salary hour splits and a salaried
' non-exempt flag. Every property is a plain get/set over its private field, with no validation or
' change notification. The full constructor fills most fields through those setters.
' SecondaryPayCode, EmployeeSkip, SecondaryPayCodeOt, HoursType and HoursTypeOT are not
' constructor arguments, so they stay at Nothing or False until a caller sets them.
Namespace Data

    Public Class TCSummaryHoursByPayCodeItem

        Private _EmployeeSchoolID As Integer
        ''' <summary>
        ''' Overtime rate, filled from the constructor's otRates argument.
        ''' </summary>
        Private _Otrate As Decimal
        Private _PersonID As Integer
        Private _DepartmentID As Integer
        Private _Paycode As Integer
        Private _PersonName As String
        ''' <summary>
        ''' Kept separate from SchoolID and EmployeeSchoolID; the constructor takes all three as
        ''' distinct Integer arguments.
        ''' </summary>
        Private _PrimarySchoolID As Integer
        Private _SchoolID As Integer
        ''' <summary>
        ''' Text, unlike the Integer Paycode, and never set by either constructor.
        ''' </summary>
        Private _SecondaryPayCode As String
        Private _STHours As Decimal
        Private _OTHours As Decimal
        Private _Strate As Decimal
        ''' <summary>
        ''' Holds the constructor's default date when tcEntryDate is omitted, but Date's own default
        ''' value when the parameterless constructor is used. The two constructors therefore leave
        ''' different "unset" dates.
        ''' </summary>
        Private _TCDate As Date
        Private _WorkArea As Integer
        ''' <summary>
        ''' Filled from the constructor's halfOTRate argument, alongside Strate and Otrate.
        ''' </summary>
        Private _HalfOTRate As Decimal
        ''' <summary>
        ''' Hour splits for salaried staff, stored next to STHours and OTHours; no code here derives
        ''' one set from the other.
        ''' </summary>
        Private _STHours_Salary As Decimal
        Private _HOTHours_Salary As Decimal
        Private _FOTHours_Salary As Decimal
        Private _IsSalariedNonExempt As Boolean
        ''' <summary>
        ''' Integer, unlike the Decimal hour fields, so fractional contract hours cannot be held.
        ''' </summary>
        Private _ContractHours As Integer
        ''' <summary>
        ''' Not a constructor argument; it stays False until a caller sets it.
        ''' </summary>
        Private _EmployeeSkip As Boolean
        Private _SecondaryPayCodeOt As String

        ''' <summary>
        ''' HoursType and HoursTypeOT are set only through their properties and start as Nothing.
        ''' </summary>
        Private _HoursType As String
        Private _HoursTypeOT As String

        ''' <summary>
        ''' Leaves every numeric field at zero, every string at Nothing and TCDate at Date's
        ''' default, for callers that fill the object through its properties.
        ''' </summary>
        Sub New()

        End Sub

        ''' <summary>
        ''' Arguments are positional and several adjacent ones share a type. schoolID comes second
        ''' and employeeSchoolID third, and sthours and othours are both Decimal. Swapping two of
        ''' them still compiles and silently stores the values in the wrong properties.
        ''' </summary>
        Sub New(ByVal personid As Integer,
                ByVal schoolID As Integer,
                ByVal employeeSchoolID As Integer,
                ByVal personName As String,
                ByVal departmentID As Integer,
                ByVal paycode As Integer,
                ByVal sthours As Decimal,
                ByVal othours As Decimal,
                ByVal primarySchoolID As Integer,
                ByVal workareaID As Integer,
                ByVal strates As Decimal,
                ByVal otRates As Decimal,
                ByVal halfOTRate As Decimal,
                ByVal stHours_Salary As Decimal,
                ByVal hotHours_Salary As Decimal,
                ByVal fotHours_Salary As Decimal,
                ByVal isSalariedNonExempt As Boolean,
                ByVal contractHours As Integer,
                Optional ByVal tcEntryDate As Date = #1/1/1900#)

            ' Each assignment goes through a setter that only stores the value, so the order of
            ' these lines does not matter.
            Me.PersonID = personid
            Me.DepartmentID = departmentID
            Me.Paycode = paycode
            Me.STHours = sthours
            Me.OTHours = othours
            Me.EmployeeSchoolID = employeeSchoolID
            Me.PersonName = personName
            Me.SchoolID = schoolID
            Me.PrimarySchoolID = primarySchoolID
            ' The argument named workareaID is stored in WorkArea, and strates and otRates on the
            ' next lines go into Strate and Otrate.
            Me.WorkArea = workareaID
            Me.Strate = strates
            Me.Otrate = otRates
            ' Receives the optional parameter's default when the caller omits a date.
            Me.TCDate = tcEntryDate
            Me.HalfOTRate = halfOTRate

            ' Salary hour splits and the salaried flag are copied exactly as given; nothing is
            ' checked against STHours or OTHours.
            Me.STHours_Salary = stHours_Salary
            Me.HOTHours_Salary = hotHours_Salary
            Me.FOTHours_Salary = fotHours_Salary
            Me.IsSalariedNonExempt = isSalariedNonExempt
            Me.ContractHours = contractHours

        End Sub

        Public Property EmployeeSchoolID() As Integer
            Get
                Return _EmployeeSchoolID
            End Get
            Set(ByVal Value As Integer)
                _EmployeeSchoolID = Value
            End Set
        End Property

        Public Property Otrate() As Decimal
            Get
                Return _Otrate
            End Get
            Set(ByVal Value As Decimal)
                _Otrate = Value
            End Set
        End Property


        Public Property PersonID() As Integer
            Get
                Return _PersonID
            End Get
            Set(ByVal Value As Integer)
                _PersonID = Value
            End Set
        End Property

        Public Property DepartmentID() As Integer
            Get
                Return _DepartmentID
            End Get

            Set(ByVal Value As Integer)
                _DepartmentID = Value
            End Set
        End Property

        Public Property Paycode() As Integer
            Get
                Return _Paycode
            End Get
            Set(ByVal Value As Integer)
                _Paycode = Value
            End Set
        End Property

        Public Property PersonName() As String
            Get
                Return _PersonName
            End Get
            Set(ByVal Value As String)
                _PersonName = Value
            End Set
        End Property

        Public Property PrimarySchoolID() As Integer
            Get
                Return _PrimarySchoolID
            End Get
            Set(ByVal Value As Integer)
                _PrimarySchoolID = Value
            End Set
        End Property

        Public Property SchoolID() As Integer
            Get
                Return _SchoolID
            End Get
            Set(ByVal Value As Integer)
                _SchoolID = Value
            End Set
        End Property

        ''' <summary>
        ''' Set only through this property and never by a constructor.
        ''' </summary>
        Public Property SecondaryPayCode() As String
            Get
                Return _SecondaryPayCode
            End Get
            Set(ByVal Value As String)
                _SecondaryPayCode = Value
            End Set
        End Property

        ''' <summary>
        ''' Straight-time hours; any Decimal is accepted, including negatives.
        ''' </summary>
        Public Property STHours() As Decimal
            Get
                Return _STHours
            End Get
            Set(ByVal Value As Decimal)
                _STHours = Value
            End Set
        End Property

        Public Property OTHours() As Decimal
            Get
                Return _OTHours
            End Get
            Set(ByVal Value As Decimal)
                _OTHours = Value
            End Set
        End Property

        Public Property Strate() As Decimal
            Get
                Return _Strate
            End Get
            Set(ByVal Value As Decimal)
                _Strate = Value
            End Set
        End Property

        ''' <summary>
        ''' For objects from the full constructor without a date, this returns the constructor's
        ''' default rather than an empty value.
        ''' </summary>
        Public Property TCDate() As Date
            Get
                Return _TCDate
            End Get
            Set(ByVal Value As Date)
                _TCDate = Value
            End Set
        End Property

        Public Property WorkArea() As Integer
            Get
                Return _WorkArea
            End Get
            Set(ByVal Value As Integer)
                _WorkArea = Value
            End Set
        End Property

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
        ''' Copied from the constructor; no rule in this class changes it based on the hour fields.
        ''' </summary>
        Public Property IsSalariedNonExempt() As Boolean
            Get
                Return _IsSalariedNonExempt
            End Get
            Set(ByVal Value As Boolean)
                _IsSalariedNonExempt = Value
            End Set
        End Property

        Public Property ContractHours() As Integer
            Get
                Return _ContractHours
            End Get
            Set(ByVal Value As Integer)
                _ContractHours = Value
            End Set
        End Property

        ''' <summary>
        ''' Starts False under both constructors and changes only when a caller sets it.
        ''' </summary>
        Public Property EmployeeSkip() As Boolean
            Get
                Return _EmployeeSkip
            End Get
            Set(ByVal Value As Boolean)
                _EmployeeSkip = Value
            End Set
        End Property

        ''' <summary>
        ''' Text, like SecondaryPayCode; it starts as Nothing.
        ''' </summary>
        Public Property SecondaryPayCodeOt() As String
            Get
                Return _SecondaryPayCodeOt
            End Get
            Set(ByVal Value As String)
                _SecondaryPayCodeOt = Value
            End Set
        End Property
        Public Property HoursType() As String
            Get
                Return _HoursType
            End Get
            Set(ByVal Value As String)
                _HoursType = Value
            End Set
        End Property
        ''' <summary>
        ''' Starts as Nothing, like HoursType, until a caller assigns it.
        ''' </summary>
        Public Property HoursTypeOT() As String
            Get
                Return _HoursTypeOT
            End Get
            Set(ByVal Value As String)
                _HoursTypeOT = Value
            End Set
        End Property
    End Class

End Namespace
