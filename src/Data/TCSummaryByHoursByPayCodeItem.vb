' Holds one person's straight-time and overtime hours and rates for a pay code, with school,
' department and work-area ids. The two pay totals are computed from those values on every read
' and are never stored.
Namespace Data

Public Class TCSummaryByHoursByPayCodeItem

    Property EmployeeSchoolID As Integer
    Property PersonID As Integer
    Property DepartmentID As Integer
    Property Paycode As Integer
    Property PersonName As String
    Property PrimarySchoolID As Integer
    Property SchoolID As Integer
    Property STHours As Decimal
    Property STRate As Decimal
    Property OTHours As Decimal
    Property OTRate As Decimal
    ReadOnly Property TotalSTPay As Decimal
        Get
            ' Example: STHours 7.5 and STRate 20 give 150.0. Both operands are Decimal, so the
            ' product stays exact.
            Return STHours * STRate
        End Get
    End Property
    ReadOnly Property TotalOTPay As Decimal
        Get
            Return OTHours * OTRate
        End Get
    End Property
    Property WorkAreaID As Integer

    Public Sub New()

    End Sub

    ''' <summary>
    ''' The parameter order differs from the property order. schoolID comes before employeeSchoolID,
    ''' and both hours come before both rates, so positional calls must follow this signature.
    ''' </summary>
    Public Sub New(personid As Integer, schoolID As Integer, employeeSchoolID As Integer, personName As String, departmentID As Integer, paycode As Integer, sthours As Decimal, othours As Decimal,
                   strate As Decimal, otRate As Decimal, primarySchoolID As Integer, workAreaID As Integer)

        Me.PersonID = personid
        Me.DepartmentID = departmentID
        Me.Paycode = paycode
        Me.STHours = sthours
        Me.OTHours = othours
        Me.EmployeeSchoolID = employeeSchoolID
        Me.PersonName = personName
        Me.SchoolID = schoolID
        Me.PrimarySchoolID = primarySchoolID
        Me.STRate = strate
        Me.OTRate = otRate
        Me.WorkAreaID = workAreaID

    End Sub
End Class
End Namespace
