' Holds one employee's regular and overtime hours for a pay code, with company, division and
' work-area codes, and renders them as a fully quoted comma-separated line that ends with a
' newline. IncludeDate decides whether the last field carries the pay date or is left empty.
Namespace BusinessLayer
Public Class ExecupayPayrollObjectClass

	Private Property CompanyCode As String
	Private Property EmployeeId As String
	Private Property Division As String
	Private Property WorkAreaId As String
	Private Property PaycodeId As String
	Private Property PayDate As Date
	Public Property HoursReg As Decimal
	Public Property HoursOt As Decimal
	Public Property IncludeDate As Boolean

	Public Sub New(ByVal companyCode As String, ByVal employeeId As String,
				  ByVal division As String, ByVal workAreaId As String, ByVal paycodeId As String, _
				  ByVal hoursReg As Decimal, ByVal hoursOt As Decimal, ByVal payDate As Date, Optional includeDate As Boolean = False)
		Me.CompanyCode = companyCode
		Me.EmployeeId = employeeId
		Me.Division = division
		Me.WorkAreaId = workAreaId
		Me.PaycodeId = paycodeId
		Me.HoursReg = hoursReg
		Me.HoursOt = hoursOt
		Me.PayDate = payDate
		Me.IncludeDate = includeDate
	End Sub

	''' <summary>
	''' This is declared Overloads rather than Overrides, so the formatted line is returned only
	''' through an ExecupayPayrollObjectClass reference. A call through Object returns the default
	''' type name.
	''' </summary>
	Public Overloads Function ToString() As String

		Dim line As String

		If Me.IncludeDate Then

			' The date is written as MM/dd/yy regardless of culture. Hours keep the Decimal's own
			' scale, so 8.5 is written as 8.5 and 8.50 as 8.50.
			line = String.Format("""{0}"",""{1}"","""",""{2}"",""{3}"",""P"",""{4}"","""","""",""{5}"",""{6}"","""","""",""{7}""{8}",
			Me.CompanyCode, Me.EmployeeId, Me.Division, Me.WorkAreaId, Me.PaycodeId, Me.HoursReg, Me.HoursOt, Me.PayDate.ToString("MM/dd/yy", System.Globalization.CultureInfo.InvariantCulture), Environment.NewLine)

		Else
			line = String.Format("""{0}"",""{1}"","""",""{2}"",""{3}"",""P"",""{4}"","""","""",""{5}"",""{6}"","""","""",""""{7}",
			Me.CompanyCode, Me.EmployeeId, Me.Division, Me.WorkAreaId, Me.PaycodeId, Me.HoursReg, Me.HoursOt, Environment.NewLine)
		End If

		Return line


	End Function
End Class
End Namespace
