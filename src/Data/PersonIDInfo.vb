' Plain container of one person's identifying details, with settable properties and no validation
' or database access.
Namespace Data
Public Class PersonIDInfo
    Public Property Dob As Date
    Public Property FirstName As String
    Public Property IdentificationNumber As String
    Public Property LastName As String
    Public Property MiddleIit As String
    Public Property PersonID As Integer
End Class
End Namespace
