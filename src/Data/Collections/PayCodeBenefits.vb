' Reads every pay-code benefit row from PR_PayCodeBenefit_GetAll into a dictionary keyed by pay
' code ID. Each item's private fields are filled directly from the matching columns.
Imports CorporateV10.BusinessLayer
Imports CorporateV10.DataAccess
Imports System.Data.SqlClient

Namespace Data.Collections
Public Class PayCodeBenefits

    Public Shared Function LoadPayCodeBenefitsDictionary() As Dictionary(Of Integer, PayCodeBenefit)
        Dim payCodeBenefitDic As Dictionary(Of Integer, PayCodeBenefit) = New Dictionary(Of Integer, PayCodeBenefit)
        Using sqlDAL As New SqlDataAccessLayer
            sqlDAL.CreateConnection(DatabaseHelper.GetConnectionString(), Nothing)
            sqlDAL.Query = "PR_PayCodeBenefit_GetAll"
            Using dt As DataTable = sqlDAL.ExecuteDataTable()
                ' With no rows, the empty dictionary is returned. A DBNull in any of the columns
                ' makes its DirectCast throw.
                For i = 0 To dt.Rows.Count - 1
                    Dim benefitItem As PayCodeBenefit = New PayCodeBenefit()
                    benefitItem._payCodeBenefitID = DirectCast(dt.Rows(i)("PayCodeBenefitID"), Integer)
                    benefitItem._payCodeID = DirectCast(dt.Rows(i)("PayCodeID"), Integer)
                    benefitItem._percentage = DirectCast(dt.Rows(i)("Percentage"), Decimal)
                    benefitItem._checkStub = DirectCast(dt.Rows(i)("CheckStub"), Boolean)
                    benefitItem._sortOrder = DirectCast(dt.Rows(i)("SortOrder"), Integer)
                    benefitItem._payCodeName = DirectCast(dt.Rows(i)("PayCodeName"), String)
                    ' The key is PayCodeID rather than PayCodeBenefitID, so each pay code can hold
                    ' only one benefit. A second row for the same pay code makes Add throw.
                    payCodeBenefitDic.Add(benefitItem._payCodeID, benefitItem)
                Next
            End Using
        End Using
        Return payCodeBenefitDic
    End Function

End Class
End Namespace
