' Runs the bank account GL stored procedure and returns only the GLAccountID column of each row,
' as integers, in the order the rows come back.
Imports CorporateV10.DataAccess

Namespace Data.Collections
Public Class BankAccountGLList

    Public Shared Function GetListOfBankAccountGLNumbers() As List(Of Integer)
        Dim itemList As New List(Of Integer)()

        Using dal = New SqlDataAccessLayer()
            dal.CreateConnection(DatabaseHelper.GetConnectionString())
            dal.Query = "G_GLBankAccount_GetInfoWithDescriptions"
            Using dt As DataTable = dal.ExecuteDataTable()
                ' A missing table gives an empty list rather than Nothing.
                If dt IsNot Nothing Then
                    For loopCounter As Integer = 0 To dt.Rows.Count - 1
                        itemList.Add(CType(dt.Rows(loopCounter)("GLAccountID"), Integer))
                    Next
                End If
            End Using
        End Using

        Return itemList
    End Function


End Class
End Namespace
