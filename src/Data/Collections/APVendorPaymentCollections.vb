Imports System.ComponentModel
Imports CorporateV10.DataAccess
Imports CorporateV10.BusinessLayer
Imports CorporateV10.Data
Imports CorporateV10.Data.Sql

Namespace Data.Collections
Public Class APVendorPaymentCollections
    ''' <summary>
    ''' Groups payment rows by the SchoolCode column, then by CheckSummaryID, so each check maps to
    ''' its detail lines in result order. A Nothing table or no rows gives an empty dictionary.
    ''' </summary>
    Public Shared Function LoadAccountPayableDictionary(schoolID As Integer, startDate As Date, endDate As date) As Dictionary(Of String, Dictionary(Of Integer, List(Of APVendorPayment)))
        Dim apDict As New Dictionary(Of String, Dictionary(Of Integer, List(Of APVendorPayment)))

        ' Using disposes the data access layer and the table when the blocks end, even when a cast
        ' in the loop throws; the exception then propagates and no partial dictionary reaches the
        ' caller.
        Using dal As New SqlDataAccessLayer
            dal.CreateConnection(DatabaseHelper.GetConnectionString)
            dal.Query = "OPS_VendorPayment"
            dal.AddParameter("@SchoolID", schoolID)
            dal.AddParameter("@StartDate", startDate)
            dal.AddParameter("@EndDate", endDate)
            ' Same procedure as UnreconcileVendorItems; only @SetReconciled differs.
            dal.AddParameter("@SetReconciled", true)


            Using dt As DataTable = dal.ExecuteDataTable
                If dt IsNot Nothing Then

                    Dim apItem As APVendorPayment
                    For loopCounter = 0 To dt.Rows.Count - 1
                        ' A new instance is needed for every row because the same object is added
                        ' to a list below; reusing one object would make every list entry point at
                        ' the last row read.
                        apItem = New APVendorPayment()
                        ' Every column is read with CType, so a NULL in any of these columns
                        ' throws InvalidCastException and stops the whole load.
                        apItem.SchoolID = CType(dt.Rows(loopCounter)("SchoolID"), Integer)
                        ' SchoolCodeLong comes from the SchoolCode column and SchoolCodeShort from
                        ' the SchoolNumber column; only SchoolCodeLong is used for grouping below.
                        apItem.SchoolCodeLong = CType(dt.Rows(loopCounter)("SchoolCode"), String)
                        apItem.SchoolCodeShort = CType(dt.Rows(loopCounter)("SchoolNumber"), String)
                        apItem.VendorAccNum = CType(dt.Rows(loopCounter)("VendorAccNum"), String)

                        apItem.CheckSummaryID = CType(dt.Rows(loopCounter)("CheckSummaryID"), Integer)
                        apItem.CheckDetailID = CType(dt.Rows(loopCounter)("CheckDetailID"), Integer)
                        apItem.PaidToName = CType(dt.Rows(loopCounter)("PaidToName"), String)
                        apItem.PaidToAddress1 = CType(dt.Rows(loopCounter)("PaidToAddress1"), String)
                        apItem.PaidToAddress2 = CType(dt.Rows(loopCounter)("PaidToAddress2"), String)
                        apItem.PaidToCity = CType(dt.Rows(loopCounter)("PaidToCity"), String)
                        apItem.PaidToRegion = CType(dt.Rows(loopCounter)("PaidToRegion"), String)
                        apItem.PaidToPostalCode = CType(dt.Rows(loopCounter)("PaidToPostalCode"), String)

                        apItem.PostDate = CType(dt.Rows(loopCounter)("PostDate"), DateTime)
                        apItem.InvoiceDate = CType(dt.Rows(loopCounter)("InvoiceDate"), DateTime)
                        apItem.EntryNumber = CType(dt.Rows(loopCounter)("EntryNumber"), Integer)
                        apItem.InvoiceType = CType(dt.Rows(loopCounter)("InvoiceType"), String)
                        ' CheckAmount and Amount are each read from the same row; nothing here
                        ' sums Amount across a check's lines or compares it with CheckAmount.
                        apItem.CheckAmount = CType(dt.Rows(loopCounter)("CheckAmount"), Decimal)
                        apItem.InvoiceNumber = CType(dt.Rows(loopCounter)("InvoiceNumber"), String)
                        apItem.Description = CType(dt.Rows(loopCounter)("Description"), String)

                        apItem.GLNumber = CType(dt.Rows(loopCounter)("GLNumber"), String)
                        apItem.GLDescription = CType(dt.Rows(loopCounter)("GLDescription"), String)
                        apItem.Amount = CType(dt.Rows(loopCounter)("Amount"), Decimal)

                        ' The outer key is the long school code, not SchoolID, so rows with the
                        ' same code share one inner dictionary.
                        If apDict.ContainsKey(apItem.SchoolCodeLong) = False Then
                            apDict.Add(apItem.SchoolCodeLong, New Dictionary(Of Integer, List(Of APVendorPayment))) 'added empty par for schoolid
                        End If

                        ' Example: rows with (SchoolCode "A", check 5), ("A", 5) and ("B", 5) give
                        ' apDict("A")(5) holding two items in row order and apDict("B")(5) holding
                        ' one, so check 5 is stored separately under each code. String keys use
                        ' the default comparer, so codes that differ only in case or trailing
                        ' spaces form separate groups.
                        Dim _schoolDictionary As Dictionary(Of Integer, List(Of APVendorPayment)) = apDict(apItem.SchoolCodeLong)

                        'key is summary ID value is ap item list
                        If _schoolDictionary.ContainsKey(apItem.CheckSummaryID) Then
                            _schoolDictionary(apItem.CheckSummaryID).Add(apItem)
                        Else
                            ' The first row seen for a check creates its list, so every list in
                            ' the result holds at least one item.
                            Dim ii As New List(Of APVendorPayment)
                            ii.Add(apItem)
                            _schoolDictionary.Add(apItem.CheckSummaryID, ii)
                        End If
                    Next
                End If
            End Using
        End Using

        Return apDict

    End Function
    Public Shared Function UnreconcileVendorItems(schoolID As Integer, startDate As Date, endDate As date) As Integer

        'returns number processed/unreconciled'
        Dim numberOfItems As integer = 0
        Using dal As New SqlDataAccessLayer
            dal.CreateConnection(DatabaseHelper.GetConnectionString)
            dal.Query = "OPS_VendorPayment"
            dal.AddParameter("@SchoolID", schoolID)
            dal.AddParameter("@StartDate", startDate)
            dal.AddParameter("@EndDate", endDate)
            dal.AddParameter("@SetReconciled", false)

            Using dt As DataTable = dal.ExecuteDataTable
                If dt IsNot Nothing Then

                    ' For example, a result of 12 rows returns 12, and an empty table returns 0,
                    ' the same as the Nothing case in the Else branch.
                    numberOfItems = dt.Rows.Count

                Else
                    numberOfItems = 0
                End If
            End Using
        End Using

        Return numberOfItems

    End Function

End Class
End Namespace
