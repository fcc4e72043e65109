' Builds an operations report as a two-level dictionary, keyed first by row label and then by
' school code, and writes it into an Excel worksheet with one row per label and one column per
' school. The shared school and region lookups must be filled by
' InitializeOperationsSharedDictionaries before anything else runs, because the row builders and
' the Excel loader index into them. LoadOperationGenericData runs a fixed sequence of loaders that
' write into the same dictionary, updating the caller's form as it goes, and sets NoFteData, which
' LoadExcelSheet reads later. On the Excel side, OpenExcelWorkSheet opens or creates an
' unprotected sheet, LoadExcelSheet fills, formats and protects it, and SaveExcelWorkSheet saves
' and releases the COM objects.
Imports System.ComponentModel
Imports CorporateV10.Data
Imports CorporateV10.Support
Imports CorporateV10.Data.Collections
Imports CorporateV10.FTE
Imports Microsoft.Office.Interop

Namespace BusinessLayer

    Public Class EtlSharedOpsClass
        ''' <summary>
        ''' Reset to True at the start of every LoadOperationGenericData run and cleared only after
        ''' FTE data loads for a seven-day range. LoadExcelSheet prints a red notice below the data
        ''' while it is True.
        ''' </summary>
        Public Shared NoFteData As Boolean
        ''' <summary>
        ''' Source of the school codes used as the inner keys of every report row and of
        ''' SchoolsByCodeDictionary.
        ''' </summary>
        Public Shared Schools As BindingList(Of School)
        ''' <summary>
        ''' Keyed by region id. Indexing it with an id it does not hold throws KeyNotFoundException,
        ''' which aborts the report build.
        ''' </summary>
        Public Shared Regions As Dictionary(Of Integer, RegionBriefInfo)


        ''' <summary>
        ''' LoadFte passes its integer keys, one per school, to GetFTEData, and uses its Count to
        ''' scale the progress bar.
        ''' </summary>
        Public Shared SchoolsDictionary As Dictionary(Of Integer, School)
        ''' <summary>
        ''' Built from Schools by code with Add, so two schools sharing a code make initialization
        ''' throw. LoadExcelSheet uses it to find each column's region.
        ''' </summary>
        Public Shared SchoolsByCodeDictionary As Dictionary(Of String, School)

#Region "Performing the ETL"

        ''' <summary>
        ''' Reads the aging period from the INI data, then calls each loader in turn against the
        ''' same opsDictionary while stepping the progress bar from 5 to 100. Failures in the first
        ''' six loaders, and in FTE, propagate to the caller. The last three steps are caught so the
        ''' report can go on without them.
        ''' </summary>
        Friend Shared Sub LoadOperationGenericData(ByRef opsDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                                                     ByVal iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                                                     ByVal regionid As Integer, ByVal startdate As Date, ByVal enddate As Date,
                                                     ByVal zalnevelUserId As Integer,
                                                     ByVal parentForm As FrmGenericEtlOperations)
            NoFteData = True
            Dim iniReturnedValue As String

            ' Region id 0 is the corporate account, so the master section is passed as both the
            ' primary and the fallback section. Any other id builds a section name from that
            ' region's code, for example "[OpsRegionNE]".
            If regionid = 0 Then ' Corporate account
                iniReturnedValue = INI_SharedFileHander.RetrieveHierarchicalValue(
                    "[OpsRegionMaster]", "[OpsRegionMaster]", "accountagingperiodindays", iniDictionary)
            Else
                iniReturnedValue = INI_SharedFileHander.RetrieveHierarchicalValue(
                    String.Format("[OpsRegion{0}]", Regions(regionid).RegionCode),
                    "[OpsRegionMaster]", "accountagingperiodindays", iniDictionary)
            End If

            Dim agingPeriodInDays As Integer
            ' Blank or whitespace-only text falls back to 7 days, and "30" becomes 30. Non-numeric
            ' text makes Integer.Parse throw, which ends the whole run.
            If Not String.IsNullOrEmpty(iniReturnedValue.Trim) Then
                agingPeriodInDays = Integer.Parse(iniReturnedValue.Trim)
            Else
                agingPeriodInDays = 7
            End If

#Region "New Pkg For Zalnevel and Custom Ops Report Info"

            ' Each step sets the bar and label and then calls DoEvents. The loaders run
            ' synchronously on the UI thread, so without these calls the form would not repaint
            ' until the end.
            parentForm.PB_Ops.Value = 5
            parentForm.LblProgress.Text = "Gathering Charge Credit Summary"
            Application.DoEvents()
            LoadChargeCreditSummary(opsDictionary, startdate, enddate)

            parentForm.PB_Ops.Value = 10
            parentForm.LblProgress.Text = "Gathering Deposit Summary"
            Application.DoEvents()
            LoadOpsDepositSummary(opsDictionary, startdate, enddate)

            parentForm.PB_Ops.Value = 15
            parentForm.LblProgress.Text = "Gathering Account Aging Summary"
            Application.DoEvents()
            ' Both aging loaders receive the bar itself and use the end date as the as-of date, so
            ' they drive the progress between 15 and 75.
            LoadOpsAccountDaysAging(opsDictionary, agingPeriodInDays, enddate, parentForm.PB_Ops, regionid)
            parentForm.LblProgress.Text = "Gathering Agency Aging Summary"
            Application.DoEvents()
            LoadOpsAgency30DaysAging(opsDictionary, enddate, parentForm.PB_Ops, regionid)

            parentForm.PB_Ops.Value = 75
            parentForm.LblProgress.Text = "Gathering Child Enrollment Summary"
            Application.DoEvents()
            LoadChildEnrollment(opsDictionary, startdate, enddate)

            parentForm.PB_Ops.Value = 80
            parentForm.LblProgress.Text = "Gathering Employee Time Card Summary"
            Application.DoEvents()
            LoadEmployeeTimeCardSummary(opsDictionary, startdate, enddate, regionid)

            ' DateDiff counts whole days, so an inclusive seven-day range gives 6: a start on the
            ' 1st and an end on the 7th qualifies. Any other length skips FTE and leaves NoFteData
            ' True.
            If DateDiff(DateInterval.Day, startdate, enddate) = 6 Then    'Weekly report gets FTE data.
                parentForm.PB_Ops.Value = 90
                parentForm.LblProgress.Text = "Gathering FTE Summary"
                Application.DoEvents()
                LoadFte(opsDictionary, startdate, enddate, zalnevelUserId, parentForm.PB_Ops)
                NoFteData = False
            End If

            parentForm.PB_Ops.Value = 95
            ' Any failure while loading user-defined data is swallowed without a message.
            Try
                parentForm.LblProgress.Text = "Gathering User Defined Data Summary"
                Application.DoEvents()
                LoadUdf(opsDictionary)
            Catch ex As Exception
                ' User defined data is optional; continue without it.
            End Try

            ' The error check matches text in the exception message. A missing stored procedure is
            ' therefore skipped silently only when the database reports it with that wording; any
            ' other error is shown, and the run continues.
            Try
                parentForm.LblProgress.Text = "Gathering Custom Company Specific Data"
                Application.DoEvents()
                LoadOpsCustomCompanySpecific(opsDictionary, regionid, startdate, enddate)

            Catch ex As Exception
                ' Custom data is optional; only report errors other than a missing stored procedure
                If Not ex.Message.Contains("not find stored procedure") Then
                    MessageBox.Show(String.Format("Operations report will continue without{0}Custom Company Specific Data.{0}{0}Error message: {1}",
                                                              Environment.NewLine, ex.Message),
                                        "Custom Company Specific Data Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End Try

            ' Same handling as the step above. This loader also receives the progress label so it
            ' can report each school.
            Try
                parentForm.LblProgress.Text = "Gathering Custom Company Specific Data by School "
                Application.DoEvents()
                LoadOpsCustomCompanySpecificBySchoolId(opsDictionary, regionid, startdate, enddate, parentForm.LblProgress)

            Catch ex As Exception
                ' Custom data is optional; only report errors other than a missing stored procedure
                If Not ex.Message.Contains("not find stored procedure") Then
                    MessageBox.Show(String.Format("Operations report will continue without{0}Custom Company Specific Data.{0}{0}Error message: {1}",
                                                              Environment.NewLine, ex.Message),
                                        "Custom Company Specific By School Data Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End Try

            parentForm.PB_Ops.Value = 100
            parentForm.LblProgress.Text = ""
            Application.DoEvents()
#End Region


        End Sub
#End Region


#Region "InitializeDictionaries"
        ''' <summary>
        ''' Loads each shared lookup only while it is still Nothing, so repeat calls cost nothing
        ''' and never refresh data. Set a field to Nothing to force a reload. The by-code dictionary
        ''' is built last because it reads Schools. A failure is rethrown as a plain Exception with
        ''' the message and stack trace as text, so the original exception type is lost.
        ''' </summary>
        Public Shared Sub InitializeOperationsSharedDictionaries()
            Try
                If Schools Is Nothing Then Schools = CorporateV10.Data.Collections.Schools.LoadSchoolDetailsAllSchools()
                If SchoolsDictionary Is Nothing Then SchoolsDictionary = CorporateV10.Data.Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay()
                If Regions Is Nothing Then Regions = CorporateV10.Data.Collections.Regions.LoadBriefInfoAllRegionsDictionaryWithRegionIDasKey()
                If SchoolsByCodeDictionary Is Nothing Then
                    SchoolsByCodeDictionary = New Dictionary(Of String, School)
                    Dim currentSchool As School
                    For i As Integer = 0 To Schools.Count - 1
                        currentSchool = Schools(i)
                        SchoolsByCodeDictionary.Add(currentSchool.Code, currentSchool)
                    Next
                End If
            Catch ex As Exception
                Throw New Exception(String.Format("Error InitializeOperationsSharedDictionaries: {0}{2}Stack Trace:{1}",
                             ex.Message, ex.StackTrace, Environment.NewLine))
            End Try
        End Sub

#End Region

#Region "OperationsData"

        ''' <summary>
        ''' Returns a new dictionary on every call, holding "0.00" for every school code, so each
        ''' row owns a separate instance and writing to one row cannot change another. If Schools is
        ''' still Nothing or holds a duplicate code, the call throws the wrapped error.
        ''' </summary>
        Public Shared Function PrepCleanOrderedOpsChildDictionaryObject() As Dictionary(Of String, String)
            ' need to prepare a child dictionary with zero balances for all the schools.

            Dim orderedOpsChildDictionary = New Dictionary(Of String, String)
            Try
                Dim currentSchool As School
                For i As Integer = 0 To Schools.Count - 1
                    currentSchool = Schools(i)
                    orderedOpsChildDictionary.Add(currentSchool.Code, "0.00")
                Next
                Return orderedOpsChildDictionary
            Catch ex As Exception
                Throw New Exception(String.Format("Error PrepCleanOrderedOpsChildDictionaryObject: {0}{2}Stack Trace:{1}",
                             ex.Message, ex.StackTrace, Environment.NewLine))
            End Try
        End Function

        ''' <summary>
        ''' Starts the report with four seeded rows whose values are the school code, the region
        ''' code and the two dates, each set for every school. The dates use the current culture's
        ''' short date format.
        ''' </summary>
        Public Shared Sub LoadSchoolsAndRegionsRows(ByRef opsDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                                                               ByVal startDate As Date, ByVal enddate As Date)
            ' Anything already in opsDictionary is discarded here.
            opsDictionary.Clear()
            opsDictionary.Add("School Code", PrepCleanOrderedOpsChildDictionaryObject)
            opsDictionary.Add("Region Code", PrepCleanOrderedOpsChildDictionaryObject)
            opsDictionary.Add("Start Date", PrepCleanOrderedOpsChildDictionaryObject)
            opsDictionary.Add("End Date", PrepCleanOrderedOpsChildDictionaryObject)
            Try
                For Each school As School In Schools
                    ' Throws when a school's RegionId is missing from Regions, and the loop stops
                    ' partway through.
                    opsDictionary("Region Code").Item(school.Code) = Regions(school.RegionId).RegionCode
                    opsDictionary("School Code").Item(school.Code) = school.Code
                    opsDictionary("Start Date").Item(school.Code) = startDate.ToShortDateString
                    opsDictionary("End Date").Item(school.Code) = enddate.ToShortDateString
                Next
            Catch ex As Exception
                Throw New Exception(String.Format("Error LoadSchoolsAndRegionsRows: {0}{2}Stack Trace:{1}",
                             ex.Message, ex.StackTrace, Environment.NewLine))
            End Try

        End Sub

        ''' <summary>
        ''' Thin pass-through. The loader takes the dates first and the dictionary last.
        ''' </summary>
        Public Shared Sub LoadChargeCreditSummary(ByRef opsDictionary As Dictionary(Of String, Dictionary(Of String, String)), ByVal startDate As Date,
                                                         ByVal enddate As Date)
            OpsTotalChargeCreditSummaryItems.LoadOpsTotalChargeCreditSummaryItems(startDate, enddate, opsDictionary)
        End Sub

        Public Shared Sub LoadUdf(ByRef opsDictionary As Dictionary(Of String, Dictionary(Of String, String)))
            OpsUDFInformation.LoadOpsUDFInformation(opsDictionary)
        End Sub

        Public Shared Sub LoadOpsCustomCompanySpecific(ByRef opsDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                                                        ByVal regionid As Integer, ByVal startDate As Date, ByVal enddate As Date)
            OPS_Custom_CompanySpecific.LoadOPSCustomCompanySpecific(opsDictionary, regionid, startDate, enddate)
        End Sub

        Public Shared Sub LoadOpsCustomCompanySpecificBySchoolId(ByRef opsDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                                                        ByVal regionid As Integer, ByVal startDate As Date,
                                                                 ByVal enddate As Date, ByRef progressLabel As Label)
            OPS_Custom_CompanySpecific.LoadOPSCustomCompanySpecificBySchoolID(opsDictionary, regionid, startDate, enddate,
                                                                                          progressLabel)
        End Sub

        Public Shared Sub LoadOpsDepositSummary(ByRef opsDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                                                       ByVal startDate As Date, ByVal enddate As Date)
            OpsDepositSummaryItems.LoadOpsDepositSummaryItems(startDate, enddate, opsDictionary)
        End Sub

        ''' <summary>
        ''' The as-of date is the report end date, and agingPeriodInDays is the INI value or the
        ''' 7-day default.
        ''' </summary>
        Public Shared Sub LoadOpsAccountDaysAging(ByRef opsDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                                                         ByVal agingPeriodInDays As Integer, ByVal asOfDate As Date, ByVal pbOps As ProgressBar,
                                                         ByVal regionId As Integer)
            OpsAccountAgingItems.LoadOpsAccountAgingItems(asOfDate, agingPeriodInDays, opsDictionary, pbOps, regionId)
        End Sub

        Public Shared Sub LoadOpsAgency30DaysAging(ByRef opsDictionary As Dictionary(Of String, Dictionary(Of String, String)), ByVal asOfDate As Date,
                                                              ByVal pbOps As ProgressBar, ByVal regionId As Integer)
            OpsAgency30DayAgingItems.LoadOpsAgency30DayAgingItems(asOfDate, opsDictionary, pbOps, regionId)
        End Sub

        Public Shared Sub LoadChildEnrollment(ByRef opsDictionary As Dictionary(Of String, Dictionary(Of String, String)), ByVal startDate As Date,
                                                     ByVal enddate As Date)
            OpsChildEnrollmentItems.LoadOpsChildEnrollmentItems(startDate, enddate, opsDictionary)
        End Sub

        ''' <summary>
        ''' Reserves a report id for the user and runs GetFTEData once per school under that id.
        ''' OpsFTESummaryItems then reads the rows by that id into opsDictionary. The Finally block
        ''' deletes that report's rows whether or not loading succeeded, so nothing is left behind
        ''' between runs.
        ''' </summary>
        Public Shared Sub LoadFte(ByRef opsDictionary As Dictionary(Of String, Dictionary(Of String, String)), ByVal startDate As Date,
                                         ByVal enddate As Date, ByVal userId As Integer, ByVal pbOps As ProgressBar)
            Dim reportID As Integer
            Dim fteReport As RptFte

            Try
                reportID = RptFte.GetNextReportID(userId)
                fteReport = New RptFte
                Dim schoolCounter As Integer = 0
                For Each school In SchoolsDictionary
                    schoolCounter += 1
                    fteReport.GetFTEData(school.Key, reportID, userId, startDate, enddate)
                    ' Maps progress into the 90–100 band. For the 3rd of 12 schools the value is
                    ' 90 + 0.25 × 10 = 92.5, and Convert.ToInt32 rounds half to even, giving 92.
                    ' The last school always gives 100.
                    pbOps.Value = Convert.ToInt32(90.0 + ((schoolCounter / SchoolsDictionary.Count) * 10.0))
                    pbOps.Refresh()
                    Application.DoEvents()
                Next

                OpsFTESummaryItems.LoadOpsFTESummaryItems(reportID, opsDictionary)

            Finally
                RptFte.DeleteDataByReportID(reportID)
            End Try

        End Sub

        Public Shared Sub LoadEmployeeTimeCardSummary(ByRef opsDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                                                             ByVal startDate As Date, ByVal enddate As Date, ByVal regionId As Integer)
            OpsEmployeeTimeCardSummaryItems.LoadOpsEmployeeTimeCardSummaryItems(startDate, enddate, opsDictionary, regionId)
        End Sub

#End Region

#Region "Handling Excel Routines"
        ''' <summary>
        ''' Starts a hidden, late-bound Excel instance with alerts off and opens the workbook. It
        ''' removes workbook and sheet protection without a password, then picks the named sheet or
        ''' adds one. errorLocation records the stage reached so the catch block can choose a
        ''' message. On any failure it shows that message, releases the COM objects and returns
        ''' False, leaving the ByRef outputs unusable.
        ''' </summary>
        Public Shared Function OpenExcelWorkSheet(ByRef xlObj As Excel.Application, ByRef xlWorkBook As Excel.Workbook,
                                        ByRef xlSheet As Excel.Worksheet, ByVal extractFilePath As String, ByVal workSheetName As String) As Boolean
            '*********************  Open Excel, Open Workbook For Save As, and worksheet for data collection ***********************
            Dim errorLocation As Integer
            Try
                errorLocation = 0
                xlObj = CType(CreateObject("Excel.Application"), Excel.Application)
                xlObj.DisplayAlerts = False
                xlObj.Visible = False


                errorLocation = 1
                xlWorkBook = xlObj.Workbooks.Open(extractFilePath)
                xlWorkBook.Unprotect()

                errorLocation = 2
                If (DoesSheetExist(workSheetName, xlWorkBook)) Then
                    xlSheet = CType(xlWorkBook.Worksheets(workSheetName), Excel.Worksheet)
                Else
                    ' Create a new worksheet with the requested name
                    xlSheet = CType(xlWorkBook.Worksheets.Add(), Excel.Worksheet)
                    xlSheet.Name = workSheetName
                End If
                xlSheet.Unprotect()
            Catch ex As Exception
                Dim msg As String
                If errorLocation = 0 Then
                    msg = String.Format("Unable to create an Excel Object.{0}Error message: {1}",
                                            Environment.NewLine, ex.Message)
                ElseIf errorLocation = 1 Then
                    msg = String.Format("Unable to open Excel Workbook {2}.{0}Error message: {1}",
                                            Environment.NewLine, ex.Message, extractFilePath)
                ElseIf errorLocation = 2 Then
                    ' This stage's message does not include ex.Message, so the underlying Excel
                    ' error text is not shown.
                    msg = String.Format("Unable to open Excel Worksheet {0}.{1}Please check workbook {2} to insure that worksheet {0} exists.",
                                        workSheetName, Environment.NewLine, extractFilePath)
                Else
                    msg = String.Format("Unexpected Error with Excel Object.{0}Error message: {1}",
                                            Environment.NewLine, ex.Message)
                End If
                MessageBox.Show(msg, "Error Handling Excel", MessageBoxButtons.OK, MessageBoxIcon.Error)
                EtlSharedClass.CleanupExcelComObjectAfterError(xlObj, xlWorkBook, xlSheet)
                Return False
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Both success and failure end with the cleanup call, so the ByRef Excel objects must not
        ''' be used after this returns. A False result means a message has already been shown.
        ''' </summary>
        Public Shared Function SaveExcelWorkSheet(ByRef xlObj As Excel.Application, ByRef xlWorkBook As Excel.Workbook,
                                        ByRef xlSheet As Excel.Worksheet, ByVal extractFilePath As String) As Boolean
            Try
                xlSheet.Protect()
                ' DisplayAlerts was turned off when the sheet was opened, so Excel does not ask
                ' before overwriting an existing file.
                xlWorkBook.SaveAs(extractFilePath, , , , , , Excel.XlSaveAsAccessMode.xlNoChange)

            Catch ex As Exception
                MessageBox.Show(String.Format("Error message: {0}", ex.Message), "Error Saving Excel Workbook",
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' Return everything to its original user value
                EtlSharedClass.CleanupExcelComObjectAfterError(xlObj, xlWorkBook, xlSheet)
                Return False
            End Try
            EtlSharedClass.CleanupExcelComObjectAfterError(xlObj, xlWorkBook, xlSheet)
            Return True
        End Function

        ''' <summary>
        ''' Lays the report out transposed: each opsDictionary key fills column A of its own row,
        ''' and the school values for that key fill columns B onward. Only schools in regionId are
        ''' written, or every school when it is 0. Any failure is rethrown with only its message,
        ''' which drops the stack trace.
        ''' </summary>
        Friend Shared Sub LoadExcelSheet(ByVal xlSheet As Excel.Worksheet, ByVal opsDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                                             ByVal regionId As Integer,
                                             ByVal parentForm As FrmGenericEtlOperations)
            Try
                parentForm.PB_Ops.Value = 0
                parentForm.LblProgress.Text = " Loading, Formating and Save Excel Sheet"
                Application.DoEvents()
                parentForm.PB_Ops.Step = 1
                ' The backslash is integer division, so Ceiling has nothing left to round. With
                ' 200 rows, 200 \ 85 = 2, plus 1 gives 3, so the bar steps every third row. With
                ' fewer than 85 rows it steps on every row.
                Dim colTotalCntr As Integer = Convert.ToInt32(Math.Ceiling(opsDictionary.Count \ 85)) + 1
                ' A value of -999 means no UDF modified-date row was found, so no row is exempt
                ' from number formatting.
                Dim udfModifiedDateRowNumber As Integer = -999
                ' now we have everything we need to load the records into the sheet
                xlSheet.Unprotect()
                ' Cells.Clear removes formats as well as values left from an earlier run.
                xlSheet.Cells.Clear()

                ' First load the column headers ( properties)
                Dim rowCntr As Integer = 1
                Dim colCntr As Integer = 1
                For Each column As KeyValuePair(Of String, Dictionary(Of String, String)) In opsDictionary
                    xlSheet.Cells(rowCntr, colCntr) = column.Key
                    ' Exception for formatting the UDF_Modified_Date entry on the Quad output.
                    If colCntr = 1 AndAlso column.Key.Trim.ToLower = "udf_modified date" Then udfModifiedDateRowNumber = rowCntr
                    If EtlSharedClass.IsDemo AndAlso colCntr > 1 Then Exit For
                    colCntr = 2
                    For Each scool As KeyValuePair(Of String, String) In column.Value
                        ' When filtering by region, matching schools are packed into consecutive
                        ' columns with no gaps. A school code missing from SchoolsByCodeDictionary
                        ' throws and aborts the load.
                        If regionId = 0 OrElse SchoolsByCodeDictionary(scool.Key).RegionId = regionId Then
                            If EtlSharedClass.IsDemo Then
                                ' In demo mode, rows 6, 9, 12 and so on get "DEMO" in place of
                                ' their value. Row 3 is kept because of the rowCntr > 3 test.
                                If rowCntr > 3 AndAlso rowCntr Mod 3 = 0 Then
                                    xlSheet.Cells(rowCntr, colCntr) = "DEMO"
                                Else
                                    xlSheet.Cells(rowCntr, colCntr) = scool.Value
                                End If
                            Else
                                xlSheet.Cells(rowCntr, colCntr) = scool.Value
                            End If
                            ' Increment the column counter
                            colCntr += 1
                            ' In demo mode only the first matching school is written, so column B
                            ' is the only data column.
                            If EtlSharedClass.IsDemo AndAlso colCntr > 2 Then Exit For
                        End If
                    Next
                    ' once it is back here we are done filling out this col ( property) move to next
                    rowCntr += 1 ' for the next row, increment
                    colCntr = 1 ' then set colcntr to start back at column 1
                    ' In a single-line If, both statements joined by the colon belong to the Then,
                    ' so DoEvents runs only when the bar steps.
                    If rowCntr Mod colTotalCntr = 0 Then parentForm.PB_Ops.PerformStep() : Application.DoEvents()
                Next
                ' After the loop, rowCntr is the first empty row and colCntr is 1, so the notice
                ' goes in column A of the next two rows.
                If NoFteData Then
                    xlSheet.Cells(rowCntr, colCntr) = "FTE Information is only"
                    CType(xlSheet.Cells(rowCntr, colCntr), Excel.Range).Font.Color = Drawing.ColorTranslator.ToOle(Color.Red)
                    xlSheet.Cells(rowCntr + 1, colCntr) = "available for seven day periods."
                    CType(xlSheet.Cells(rowCntr + 1, colCntr), Excel.Range).Font.Color = Drawing.ColorTranslator.ToOle(Color.Red)
                End If

                parentForm.PB_Ops.Value = 90
                Application.DoEvents()
                ' Bolds column A, which holds the labels, and row 1, which holds the first key's
                ' values.
                CType(xlSheet.Cells(1, 1), Excel.Range).EntireColumn.Font.Bold = True
                CType(xlSheet.Cells(1, 1), Excel.Range).EntireRow.Font.Bold = True
                CType(xlSheet.Cells(1, 1), Excel.Range).EntireRow.HorizontalAlignment =
                    Excel.XlHAlign.xlHAlignLeft

                CType(xlSheet.Cells(2, 1), Excel.Range).EntireRow.HorizontalAlignment =
                    Excel.XlHAlign.xlHAlignLeft
                ' Rows 1 to 4 keep their default format, and from row 5 on each whole row gets the
                ' two-decimal format, except the UDF date row. When the four seeded rows come
                ' first, this leaves the codes and dates unformatted.
                For node As Integer = 5 To rowCntr
                    If udfModifiedDateRowNumber <= 0 OrElse node <> udfModifiedDateRowNumber Then
                        CType(xlSheet.Cells(node, 2), Excel.Range).EntireRow.NumberFormat = "###,###,###,##0.00"
                    End If
                Next
                xlSheet.Columns.AutoFit()
                ' The sheet is protected without a password, matching the password-less Unprotect
                ' calls.
                xlSheet.Protect()
                parentForm.PB_Ops.Value = 95
                Application.DoEvents()
            Catch ex As Exception
                Throw New Exception(String.Format("Error Loading Excel Sheet.{0}Error message: {1}", Environment.NewLine, ex.Message))
            End Try
        End Sub

        ''' <summary>
        ''' The comparison ignores case, matching Excel's own rule that sheet names differ by more
        ''' than case. It returns True at the first match, and False for a workbook with no
        ''' worksheets.
        ''' </summary>
        Public Shared Function DoesSheetExist(ByVal sheetname As String, ByVal xlwork As Excel.Workbook) As Boolean

            For Each sht As Excel.Worksheet In xlwork.Worksheets
                If String.Compare(sht.Name, sheetname, True) = 0 Then
                    Return True
                End If
            Next

            Return False

        End Function


#End Region

    End Class
End Namespace
