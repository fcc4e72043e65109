' Holds one employee's regular, overtime and PTO hours with company, demographic and pay-type
' codes, and renders them as a single comma-separated line with fixed literal marker fields (D, P,
' T, E). The comparer in this namespace sorts these records by that rendered line.
Namespace BusinessLayer
Public Class CyntronPayroll
    Public Property CompanyCode As String
    Public Property EmployeeId As String
    Public Property DemographicCode As String
    Public Property RegularHours As Decimal
    Public Property OtHours As Decimal
    Public Property PtoHours As Decimal
	Public Property PayTypeId As String

	Public Sub New(ByVal companyCode As String, ByVal employeeId As String, ByVal demographicCode As String, ByVal regularHours As Decimal, ByVal otHours As Decimal, ByVal ptoHours As Decimal, ByVal payTypeId As String)
		Me.CompanyCode = companyCode
		Me.EmployeeId = employeeId
		Me.DemographicCode = demographicCode
		Me.RegularHours = regularHours
		Me.OtHours = otHours
		Me.PtoHours = ptoHours
		Me.PayTypeId = payTypeId
	End Sub

	''' <summary>
	''' The line starts with an empty field and ends with five empty ones. Hours always get two
	''' decimals, so 7.5 is written as 7.50.
	''' </summary>
	Public Overrides Function ToString() As String
		Return String.Format(",{0},{1},{2},{3:0.00},{4:0.00},D,0,P,{5:0.00},T,0,E,{6},,,,,", Me.CompanyCode, Me.EmployeeId, Me.DemographicCode, Me.RegularHours, Me.OtHours, Me.PtoHours, Me.PayTypeId)
	End Function
End Class
End Namespace
