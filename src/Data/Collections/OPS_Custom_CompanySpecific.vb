' Loads company-specific operation figures into the shared dictionary keyed by title and then corp
' code, from stored procedures that return a field/title table followed by a value table.
' LoadOPSCustomCompanySpecific passes region and dates to the database and writes back whatever
' rows return. LoadOPSCustomCompanySpecificBySchoolID passes only the dates, filters schools by
' region on the client, updates a status label, and logs elapsed time to a text file. Both only
' overwrite corp-code entries that already exist in a title's child dictionary.
Imports CorporateV10.BusinessLayer
Imports CorporateV10.DataAccess
Imports System.IO
Imports System.Windows.Forms

Namespace Data.Collections
Public Class OPS_Custom_CompanySpecific
    ''' <summary>
    ''' region, startDate and endDate are passed unchanged as stored procedure parameters, and no
    ''' client-side filtering follows.
    ''' </summary>
    Public Shared Sub LoadOPSCustomCompanySpecific(ByRef opsDictionary As Dictionary(Of String, Dictionary(Of String, String)), region As Integer, startDate As Date, endDate As Date)
        Using dal As New SqlDataAccessLayer
            dal.CreateConnection(DatabaseHelper.GetConnectionString)
            dal.Query = "OPS_Custom_CompanySpecific"
            dal.AddParameter("@Region", region)
            dal.AddParameter("@StartDate", startDate)
            dal.AddParameter("@EndDate", endDate)

            'Here we can filter the School List
            Using ds As DataSet = dal.ExecuteDataSet
                If ds.Tables.Count < 1 Then
                    Exit Sub
                End If

                'Here we grab the list of school id's and prepopulate the appropriate dictionaries for the selected schools
                Dim dtFields As DataTable = ds.Tables(0)
                Dim df As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)
                If dtFields IsNot Nothing Then
                    For loopcounter1 = 0 To dtFields.Rows.Count - 1
                        Dim fieldID As Integer = CInt(dtFields.Rows(loopcounter1)("FieldID"))
                        Dim description As String = CType(dtFields.Rows(loopcounter1)("OpsRptTitle"), String)
                        df.Add(fieldID, description)
                        ' Throws ArgumentException if a title is already a key, for example when
                        ' this loader runs twice on the same dictionary.
                        opsDictionary.Add(description, EtlSharedOpsClass.PrepCleanOrderedOpsChildDictionaryObject()) 'All schools'
                    Next loopcounter1
                Else
                    Exit Sub
                End If

                'Now populate the data area'
                If ds.Tables.Count <> 2 Then
                    Exit Sub
                End If
                Dim dtData As DataTable = ds.Tables(1)

                If dtData IsNot Nothing Then
                    For loopCounter = 0 To dtData.Rows.Count - 1
                        Dim fieldID As Integer = CInt(dtData.Rows(loopCounter)("FieldID"))
                        Dim schoolID As Integer = CInt(dtData.Rows(loopCounter)("SchoolID"))
                        ' Value must be convertible to Decimal, and a DBNull value throws
                        ' InvalidCastException.
                        Dim dataValue As Decimal = CType(dtData.Rows(loopCounter)("Value"), Decimal)
                        Dim description As String = df(fieldID)
                        Dim NORMETOCorpCode As String = EtlSharedOpsClass.SchoolsDictionary(schoolID).Code
                        'open up with normeto corp code here, not school id'

                        If opsDictionary.ContainsKey(description) AndAlso opsDictionary(description).ContainsKey(NORMETOCorpCode) Then
                            opsDictionary(description)(NORMETOCorpCode) = dataValue.ToString("#0.00")
                        End If
                    Next
                End If
            End Using
        End Using

    End Sub

    Public Shared Sub LoadOPSCustomCompanySpecificBySchoolID(ByRef opsDictionary As Dictionary(Of String, Dictionary(Of String, String)), region As Integer, startDate As Date, endDate As Date, ByRef progressLabel As Label)
        Dim updatePath As String = EtlSharedClass.CniOppsExcelFolderPath
        ' The log sits in the parent of the Excel folder: "C:\Ops\Excel" gives
        ' "C:\Ops\TimingMetricsLog.txt". A path without a folder separator makes Substring throw.
        updatePath = updatePath.Substring(0, updatePath.LastIndexOfAny({"\"c, "/"c}))
        updatePath += "\TimingMetricsLog.txt"
        ' Deleting the file first means the log holds only the current run.
        If File.Exists(updatePath) Then
            File.Delete(updatePath)
        End If
        File.AppendAllText(updatePath, "Log Start" & vbCrLf & vbCrLf)

        'Need to switch over to regionID
        Dim schoolIDList As New List(Of Integer)

        ' Region 0 selects every school in SchoolsDictionary; any other value keeps only schools
        ' with a matching RegionId. A region with no schools produces an empty list, so no values
        ' are written.
        If region = 0 Then ' We need to get all schools
            For Each schoolPair As KeyValuePair(Of Integer, School) In EtlSharedOpsClass.SchoolsDictionary
                schoolIDList.Add(schoolPair.Value.SchoolId)
            Next
        Else 'We need the schools in this region
            For Each schoolPair As KeyValuePair(Of Integer, School) In EtlSharedOpsClass.SchoolsDictionary
                If schoolPair.Value.RegionId = region Then

                    schoolIDList.Add(schoolPair.Value.SchoolId)
                End If
            Next
        End If

        ' Maps FieldID to report title. It is filled from the first result table and read for each
        ' value row.
        Dim df As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String) 'Holder'

        ' The timing covers connecting, running the query and filling the dictionary, but not
        ' building the school list above.
        Dim timingWatch As New Stopwatch
        timingWatch.Start()
        Using dal As New SqlDataAccessLayer
            dal.CreateConnection(DatabaseHelper.GetConnectionString)
            ' No region parameter is sent, so rows for all schools come back and are filtered
            ' against schoolIDList below.
            dal.Query = "OPS_Custom_CompanySpecific_ByAllSchools"
            ' Both dates are typed as SmallDateTime, which stores no seconds and has a narrower
            ' range than DateTime.
            Dim pStartDate As System.Data.SqlClient.SqlParameter = dal.Command.Parameters.Add("@StartDate", SqlDbType.SmallDateTime)
            Dim pEndDate As System.Data.SqlClient.SqlParameter = dal.Command.Parameters.Add("@EndDate", SqlDbType.SmallDateTime)

            pStartDate.Value = startDate
            pEndDate.Value = endDate

            ' Calling DoEvents on both sides of the text change lets the label repaint before the
            ' blocking query starts.
            Application.DoEvents()
            progressLabel.Text = "Gathering Custom Operation Data"
            Application.DoEvents()

            'Here we can filter the School List
            Using ds As DataSet = dal.ExecuteDataSet
                ' Any early exit skips the closing timing lines, so the log keeps only "Log
                ' Start".
                If ds.Tables.Count < 1 Then
                    Exit Sub
                End If

                'Here we grab the list of school id's and prepopulate the appropriate dictionaries for the selected schools
                Dim dtFields As DataTable = ds.Tables(0)

                If dtFields IsNot Nothing Then
                    For loopcounter1 = 0 To dtFields.Rows.Count - 1
                        Dim fieldID As Integer = CInt(dtFields.Rows(loopcounter1)("FieldID"))
                        Dim description As String = CType(dtFields.Rows(loopcounter1)("OpsRptTitle"), String)
                        df.Add(fieldID, description)
                        opsDictionary.Add(description, EtlSharedOpsClass.PrepCleanOrderedOpsChildDictionaryObject()) 'All schools'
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

                    ' Column ordinals are looked up once, on the first row, and reused so later
                    ' rows are indexed by position instead of by name.
                    Dim schoolOrdinal As Integer = -1
                    Dim fieldIdOrdinal As Integer = -1
                    Dim valueOrdinal As Integer = -1

                    For Each TableRow As DataRow In dtData.Rows
                        If schoolOrdinal = -1 Then
                            schoolOrdinal = TableRow.Table.Columns("SchoolID").Ordinal
                        End If
                        If fieldIdOrdinal = -1 Then
                            fieldIdOrdinal = TableRow.Table.Columns("FieldID").Ordinal
                        End If
                        If valueOrdinal = -1 Then
                            valueOrdinal = TableRow.Table.Columns("Value").Ordinal
                        End If

                        Dim schoolID As Integer = CInt(TableRow(schoolOrdinal))

                        ' List.Contains scans linearly, so the cost grows with the number of
                        ' selected schools times the number of rows.
                        If schoolIDList.Contains(schoolID) Then
                            Dim fieldID As Integer = CInt(TableRow(fieldIdOrdinal))
                            Dim dataValue As Decimal = CDec(TableRow(valueOrdinal))

                            ' A FieldID missing from the first table throws KeyNotFoundException.
                            Dim description As String = df(fieldID)
                            Dim NORMETOCorpCode As String = EtlSharedOpsClass.SchoolsDictionary(schoolID).Code
                            'open up with normeto corp code here, not school id'

                            If opsDictionary.ContainsKey(description) AndAlso
                           opsDictionary(description).ContainsKey(NORMETOCorpCode) Then
                                opsDictionary(description)(NORMETOCorpCode) = dataValue.ToString("#0.00")
                            End If
                        End If
                    Next
                End If
            End Using
        End Using
        timingWatch.Stop()
        ' The elapsed milliseconds go on their own line, for example "1532", between the start and
        ' end markers.
        File.AppendAllText(updatePath, timingWatch.ElapsedMilliseconds.ToString & vbCrLf)
        File.AppendAllText(updatePath, "End Log File" & vbCrLf)
    End Sub
End Class
End Namespace
