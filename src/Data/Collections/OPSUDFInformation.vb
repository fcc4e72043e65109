' Fills a shared report dictionary, keyed first by report title and then by school corp code, from
' a stored procedure that returns two tables. The first table maps each FieldID to a title, and
' each title gets a fresh child dictionary. The second table holds per-school values, which are
' routed through that map and the school dictionary and stored as formatted strings. If either
' table is missing, the load stops quietly and keeps whatever was added so far.
Imports CorporateV10.BusinessLayer
Imports CorporateV10.DataAccess

Namespace Data.Collections
Public Class OpsUDFInformation
    Public Shared Sub LoadOpsUDFInformation(ByRef opsDictionary As Dictionary(Of String, Dictionary(Of String, String)))
        Using dal As New SqlDataAccessLayer
            dal.CreateConnection(DatabaseHelper.GetConnectionString)
            dal.Query = "OPS_UDFSchoolInput"

            'Here we can filter the School List
            Using ds As DataSet = dal.ExecuteDataSet
                If ds.Tables.Count < 1 Then
                    Exit Sub
                End If

                Dim dtFields As DataTable = ds.Tables(0)
                Dim df As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)
                If dtFields IsNot Nothing Then
                    For loopcounter1 = 0 To dtFields.Rows.Count - 1
                        Dim fieldID As Integer = CInt(dtFields.Rows(loopcounter1)("FieldID"))
                        Dim description As String = CType(dtFields.Rows(loopcounter1)("OpsRptTitle"), String)
                        ' Both Adds throw on a duplicate, so FieldIDs must be unique, and no title
                        ' may already be a key in opsDictionary, which other loaders also fill.
                        df.Add(fieldID, description)
                        opsDictionary.Add(description, EtlSharedOpsClass.PrepCleanOrderedOpsChildDictionaryObject())
                    Next
                Else
                    Exit Sub
                End If

                'Now populate the data area'
                If ds.Tables.Count <> 2 Then
                    Exit Sub
                End If
                Dim dtData As DataTable = ds.Tables(1)

                If dtData IsNot Nothing Then
                    For loopcounter = 0 To dtData.Rows.Count - 1
                        Dim fieldID As Integer = CInt(dtData.Rows(loopcounter)("FieldID"))
                        Dim schoolID As Integer = CInt(dtData.Rows(loopcounter)("SchoolID"))
                        Dim dataValue As Decimal
                        Dim dateValue As DateTime
                        ' Field 1 holds dates and all other fields hold decimals. Both are parsed
                        ' from the Value text using the current culture, so text that cannot be
                        ' parsed throws.
                        If fieldID = 1 Then
                            dateValue = DateTime.Parse(CType(dtData.Rows(loopcounter)("Value"), String))
                        Else
                            dataValue = Decimal.Parse(CType(dtData.Rows(loopcounter)("Value"), String))
                        End If

                        ' A FieldID missing from the first table, or a SchoolID missing from
                        ' SchoolsDictionary, throws KeyNotFoundException here.
                        Dim description As String = df(fieldID)
                        Dim NORMETOCorpCode As String = EtlSharedOpsClass.SchoolsDictionary(schoolID).Code
                        'open up with normeto corp code here, not school id'

                        'Now we need to split off on the description field here
                        If fieldID = 1 Then
                            ' A date in year 1900 is stored as an empty string instead of a date.
                            If dateValue.Year = 1900 Then
                                opsDictionary(description)(NORMETOCorpCode) = ""
                            Else
                                opsDictionary(description)(NORMETOCorpCode) = dateValue.ToShortDateString()
                            End If
                        Else
                            ' The pattern gives at least one integer digit and exactly two
                            ' decimals: 5 gives "5.00", 0.5 gives "0.50", and 12.345 gives
                            ' "12.35".
                            opsDictionary(description)(NORMETOCorpCode) = dataValue.ToString("#0.00")
                        End If

                    Next
                End If
            End Using
        End Using
    End Sub

End Class
End Namespace
