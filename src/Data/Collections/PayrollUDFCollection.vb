' Reads one user-defined field's text values keyed by target ID. It can also write a verification
' file that pairs each person's full SSN with that value.
Imports CorporateV10.DataAccess
Imports CorporateV10.BusinessLayer
Imports System.IO

Namespace Data.Collections
    Public Class PayrollUDFCollection
        Public Shared Function GetPersonUDFDictionary(ByVal udfKey As String) As Dictionary(Of Integer, String)
            Dim lookingUpID As Integer
            Dim lookingUpValue As String = ""
            Try
                Dim returnDictionary As New Dictionary(Of Integer, String)
                Using daLayer As New SqlDataAccessLayer
                    daLayer.CreateConnection(DatabaseHelper.GetConnectionString)
                    daLayer.Query = "G_UserDefinedData_GetInfoAllByUDFKey"
                    daLayer.AddParameter("@UdfKey", udfKey)

                    Using dt As DataTable = daLayer.ExecuteDataTable
                        If Not dt Is Nothing Then
                            For row As Integer = 0 To dt.Rows.Count - 1

                                lookingUpID = dt.Rows(row)("TargetID")
                                lookingUpValue = DatabaseHelper.NullableString(dt.Rows(row)("TxtValue"))
                                ' Dictionary.Add throws ArgumentException on a repeated TargetID.
                                ' lookingUpValue keeps the text of the row whose Add failed, so
                                ' the message below can name it.
                                returnDictionary.Add(lookingUpID, lookingUpValue)
                            Next
                        End If
                    End Using
                End Using
                Return returnDictionary
            Catch argumentException As ArgumentException
                'We can assume that the exception is because of the add to dictionary
                If argumentException.Message.ToLower.Contains("same key") Then
                    Throw New Exception("The UDF Value " & lookingUpValue & " is being used by more than one person or you have multiple User Defined Field definitions for " & udfKey & ".")
                Else
                    Throw
                End If
            Catch ex As Exception
                ' Any other exception is rethrown with Throw, which keeps its original stack
                ' trace.
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Overwrites any existing file at path. It writes one FullSSN=value line for each person
        ''' whose key is in both dictionaries, in the confidential dictionary's enumeration order.
        ''' People with no value for the key are left out.
        ''' </summary>
        Public Shared Sub CreateTestVerifyFile(ByVal path As String, ByVal employeeKey As String)
            Dim confidentialDictionary As Dictionary(Of Integer, PersonConfidential) = PersonConfidentials.LoadPersonConfidentialsDictionary
            ' employeeKey serves as the UDF key, so a duplicate-key error from the lookup throws
            ' before the file is opened or truncated.
            Dim udfDictionary As Dictionary(Of Integer, String) = Collections.PayrollUDFCollection.GetPersonUDFDictionary(employeeKey)
            Using sw As New StreamWriter(path, False)
                For Each item As KeyValuePair(Of Integer, PersonConfidential) In confidentialDictionary
                    If udfDictionary.ContainsKey(item.Key) Then
                        sw.WriteLine(String.Format("{0}={1}", item.Value.FullSSN, udfDictionary(item.Key)))
                    End If
                Next
            End Using
        End Sub
    End Class
End Namespace
