' Collects one person's summary items in a nested dictionary keyed first by Integer, then by
' String, created empty for each instance.
Namespace Data

Public Class TCPersonSummaryByPaycodeWorkArea

    Property PersonID As Integer
    Property EmployeeName As String
    Property DeptDictionary As New Dictionary(Of Integer, Dictionary(Of String, TCSummaryByHoursByPayCodeItem))

    Public Sub New()

    End Sub

    Public Sub New(personID As Integer, personName As String)

        Me.PersonID = personID
        Me.EmployeeName = personName

    End Sub

End Class
End Namespace
