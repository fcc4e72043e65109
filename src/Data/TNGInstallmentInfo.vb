' Reads a single installment identifier by running the query Utility_GetTNGInstallmentID on the
' configured connection. GetInstallmentID returns the row's "value" column when exactly one row
' comes back, and an empty string otherwise.
Imports CorporateV10.DataAccess

Namespace Data


    Public Class TNGInstallmentInfo
        Public Shared Function GetInstallmentID() As String
            Dim installmentID As String = ""

            Using dal As New SqlDataAccessLayer

                dal.CreateConnection(DatabaseHelper.GetConnectionString)
                dal.Query = "Utility_GetTNGInstallmentID"

                Using dt As DataTable = dal.ExecuteDataTable

                    If Not dt Is Nothing Then
                        If dt.Rows.Count = 1 Then
                            ' Assigned to a String without an explicit conversion.
                            installmentID = dt.Rows(0)("value")
                        End If
                    End If

                End Using

            End Using

            Return installmentID

        End Function
    End Class

End Namespace
