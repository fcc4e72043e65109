' Reads all pay codes from PR_PayCode_GetAll into a dictionary keyed by PayCodeId, one PayCode per
' row. Both active and inactive codes end up in it, because IsActive is only copied and never used
' to filter.
Imports CorporateV10.DataAccess
Imports CorporateV10.BusinessLayer
Imports System.Data.SqlClient

Namespace Data.Collections
Public Class Paycodes

    Public Shared Function LoadPayCodeDictionary() As Dictionary(Of Integer, PayCode)

        ' 199 is only the starting capacity; the dictionary grows past it if more rows come back.
        Dim payCodeDictionary As New Dictionary(Of Integer, PayCode)(199)

        Using sqlDal As New SqlDataAccessLayer
            sqlDal.CreateConnection(DatabaseHelper.GetConnectionString(), Nothing)
            sqlDal.Query = "PR_PayCode_GetAll"

            Using dt As DataTable = sqlDal.ExecuteDataTable()
                Dim payCodeItem As PayCode
                For i = 0 To dt.Rows.Count - 1
                    payCodeItem = New PayCode()
                    payCodeItem._payCodeId = DirectCast(dt.Rows(i)("PayCodeId"), Integer)
                    payCodeItem._gLAccountId = DirectCast(dt.Rows(i)("GLAccountId"), Integer)
                    payCodeItem._payCodeName = DirectCast(dt.Rows(i)("PayCodeName"), String)
                    payCodeItem._payOT = DirectCast(dt.Rows(i)("PayOT"), Boolean)
                    payCodeItem._isActive = DirectCast(dt.Rows(i)("IsActive"), Boolean)
                    payCodeItem._sortOrder = DirectCast(dt.Rows(i)("SortOrder"), Integer)
                    ' A duplicate PayCodeId makes Add throw, so the procedure must return each
                    ' code once.
                    payCodeDictionary.Add(payCodeItem._payCodeId, payCodeItem)
                Next
            End Using
        End Using

        Return payCodeDictionary

    End Function

End Class
End Namespace
