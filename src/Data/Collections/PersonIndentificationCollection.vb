Imports CorporateV10.BusinessLayer
Imports CorporateV10.DataAccess

Namespace Data.Collections
Public Class PersonIndentificationCollection
    ''' <summary>
    ''' Maps PersonID to IdentificationNumber. A repeated PersonID throws ArgumentException, and a
    ''' NULL IdentificationNumber throws InvalidCastException.
    ''' </summary>
    Public Shared Function LoadPersonConfidentialsDictionary() As Dictionary(Of Integer, String)
        ' Holds identification numbers keyed by PersonID; G_Person_GetBrief is called with no
        ' parameter, so every row it returns is loaded.
        Dim personIDindex As New Dictionary(Of Integer, String)

        Using dal = New SqlDataAccessLayer()
            dal.CreateConnection(DatabaseHelper.GetConnectionString)
            dal.Query = "G_Person_GetBrief"

            Using dt As DataTable = dal.ExecuteDataTable()
                If dt IsNot Nothing Then
                    Dim personIdKey As Integer

                    Dim idNumber As String
                    For loopCounter As Integer = 0 To dt.Rows.Count - 1
                        ' CInt converts the PersonID value; on a DBNull it throws
                        ' InvalidCastException, like the CType reads.
                        personIdKey = CInt(dt.Rows(loopCounter)("PersonID"))
                        idNumber = CType(dt.Rows(loopCounter)("IdentificationNumber"), String)

                        ' Example: rows (PersonID 7, "X") and (7, "Y") make the second Add throw
                        ' ArgumentException, so nothing is returned even though the first row
                        ' loaded.
                        personIDindex.Add(personIdKey, idNumber)

                    Next
                End If
            End Using
        End Using

        Return personIDindex

    End Function

    ''' <summary>
    ''' Uses the same procedure as LoadPersonConfidentialsDictionary but also keeps names and DOB.
    ''' The same duplicate and NULL rules apply.
    ''' </summary>
    Public Shared Function LoadPersonIDInfo() As Dictionary(Of Integer, PersonIDInfo)

        Dim personInfoDictionary As New Dictionary(Of Integer, PersonIDInfo)
        ' This variable is assigned a new instance for each row, so each dictionary value is a
        ' separate object.
        Dim pidInfo As PersonIDInfo

        Using dal = New SqlDataAccessLayer()
            dal.CreateConnection(DatabaseHelper.GetConnectionString)
            dal.Query = "G_Person_GetBrief"

            Using dt As DataTable = dal.ExecuteDataTable()
                If dt IsNot Nothing Then
                    For loopCounter As Integer = 0 To dt.Rows.Count - 1
                        pidInfo = New PersonIDInfo()
                        pidInfo.PersonID = CType(dt.Rows(loopCounter)("PersonID"), Integer)
                        pidInfo.IdentificationNumber = CType(dt.Rows(loopCounter)("IdentificationNumber"), String)
                        pidInfo.FirstName = CType(dt.Rows(loopCounter)("FirstName"), String)
                        pidInfo.LastName = CType(dt.Rows(loopCounter)("LastName"), String)
                        ' The MiddleInit column is stored in the MiddleIit property. FirstName,
                        ' LastName, MiddleInit and DOB must all be non-NULL here or the load
                        ' throws, which LoadPersonConfidentialsDictionary does not require.
                        pidInfo.MiddleIit = CType(dt.Rows(loopCounter)("MiddleInit"), String)
                        pidInfo.Dob = CType(dt.Rows(loopCounter)("DOB"), DateTime)
                        ' The key is the PersonID stored on the object, so every lookup key equals
                        ' its value's PersonID.
                        personInfoDictionary.Add(pidInfo.PersonID, pidInfo)
                    Next
                End If
            End Using
        End Using

        Return personInfoDictionary

    End Function

End Class
End Namespace
