' Orders CyntronPayroll records by comparing their ToString lines as text, so the order follows
' the rendered fields from the company code onward.
Imports System.Collections.Generic

Namespace BusinessLayer
Public Class CyntronPayrollComparer
	Implements IComparer(Of CyntronPayroll)

	Public Function Compare(ByVal x As CyntronPayroll, ByVal y As CyntronPayroll) As Integer Implements System.Collections.Generic.IComparer(Of CyntronPayroll).Compare
		Return String.Compare(x.ToString, y.ToString)
	End Function
End Class
End Namespace
