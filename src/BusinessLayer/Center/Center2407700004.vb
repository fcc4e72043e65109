Imports System.ComponentModel
Imports System.Text
Imports CorporateV10.Data
Imports CorporateV10.Support

Namespace BusinessLayer.Center
    ''' <summary>
    ''' Runs one extract per instance: the payroll file here, or the general ledger and deposit
    ''' report through EtlSharedGeneralLedger, depending on the usage passed in.
    ''' </summary>
    Public Class Center2407700004

#Region "Constructor and associated variables"


        ''' <summary>
        ''' The full file name and path of the requested extract file (General Ledger or Payroll)
        ''' </summary>
        Private ReadOnly _filename As String
        Private ReadOnly _folderName As String
        Private ReadOnly _extractFilePath As String = ""
        Private ReadOnly _targetUsage As UsageContent
        ''' <summary>
        ''' The start date selected for which to process.
        ''' </summary>
        Private ReadOnly _startDate As DateTime = New DateTime(1900, 1, 1)
        ''' <summary>
        ''' The end date selected for which to process.
        ''' </summary>
        Private ReadOnly _endDate As DateTime = New DateTime(1900, 1, 1)
        ''' <summary>
        ''' The region ID for the Region for which to process.
        ''' </summary>
        Private ReadOnly _regionId As Integer
        ''' <summary>
        ''' A Dictionary object containing the key/value pairs for the entier ini file.
        ''' The Key for the dictionary is the Section name OR Section name and Parameter Key separated by a comma.
        ''' The value for the section level entry is a dictionary of Parameter key/value pairs
        ''' The value for the parameter key entry is the parameter value
        ''' </summary>
        Private _iniDictionary As Dictionary(Of String, Dictionary(Of String, String)) = New Dictionary(Of String, Dictionary(Of String, String))

        ''' <summary>
        ''' Region-level Dictionary used to track individual School-level errors.
        ''' </summary>
        Private _payrollErrorDict As Dictionary(Of PayrollError, List(Of String))

        ''' <summary>
        ''' Dictionary containing the School entity for all Schools in the System. Primary Key = School ID
        ''' </summary>
        Private _schoolsDict As Dictionary(Of Integer, School)


        ''' <summary>
        ''' Constructor used to create instance of extract file for a General LEdger or Payroll file
        ''' </summary>
        ''' <param name="targetUsage">Either General Ledger or Payroll based on run command buton selected by user</param>
        ''' <remarks>NOTE: Cannot handle only a GL and Deposit Report files, so it is assumed that no other value is passed for the Usage value</remarks>
        Sub New(ByVal folder As String,
                ByVal filename As String,
                ByVal targetUsage As UsageContent,
                ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                Optional ByVal startDate As DateTime = #1/1/1900#,
                Optional ByVal endDate As DateTime = #1/1/1900#,
                Optional ByVal regionid As Integer = 0)

            Try
                _folderName = folder.Trim
                _filename = filename.Trim
                ' Folder and name are trimmed and joined with a backslash. This path receives
                ' either the payroll file or the error report.
                _extractFilePath = String.Format("{0}\{1}", _folderName, _filename)

                _folderName = folder.Trim
                _filename = filename.Trim

                Me._targetUsage = targetUsage
                Me._startDate = startDate
                Me._endDate = endDate
                Me._regionId = regionid
                Me._iniDictionary = iniDictionary
                ' All schools are loaded once here, and ProcessPayrollFiles looks up each time
                ' card's school in this dictionary.
                Me._schoolsDict = Collections.Schools.LoadSchoolDetailsAllSchoolsDictionay

            Catch ex As Exception
                Throw
            End Try

        End Sub

#End Region

#Region "Public Methods"


        ''' <summary>
        ''' Accepts only Payroll or General_Ledger usage. Any other value throws ArgumentException.
        ''' </summary>
        Public Sub ProcessExtract()

            Try
                If _targetUsage = UsageContent.Payroll Then
                    'first check to see if there are any data/key errors in the PR files.  If so, write them to text file and exit w/o creating PR file.

                    'Initialize the Dictionary for storing Payroll Errors
                    _payrollErrorDict = EtlSharedPayrollClass.CreateNewPayrollErrorDictionary


                    ' The error dictionary has to exist before this call, since the key check
                    ' inside ProcessPayroll adds to it.
                    ProcessPayroll()
                ElseIf _targetUsage = UsageContent.General_Ledger Then
                    ' The value is read after both calls to choose the message (0 none, 1 GL, 2
                    ' deposit, 3 both). Resetting it keeps a repeated run on this instance from
                    ' starting with an old value.
                    _glFileKey = 0
                    Try

                        EtlSharedGeneralLedger.ProcessGeneralLedger(_regionId, _startDate, _endDate, _iniDictionary, _folderName, _filename, _glFileKey)
                        EtlSharedGeneralLedger.ProcessDepositReports(_regionId, _startDate, _endDate, _iniDictionary, _folderName, _filename, _glFileKey)
                        Dim msg As String = "No files have been created"
                        If _glFileKey = 1 Then
                            msg = "General Ledger file was created."
                        ElseIf _glFileKey = 2 Then
                            msg = "Deposit Report  file was created."
                        ElseIf _glFileKey = 3 Then
                            msg = "Both General Ledger and Deposit Report files were created."
                        End If
                        MessageBox.Show(msg, "Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Catch ex As ArgumentException
                        MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return

                    Catch ex As Exception
                        Throw

                    End Try

                Else
                    ' This throw is outside the inner Try, so the ArgumentException handler above
                    ' does not catch it and it reaches the caller.
                    Throw New ArgumentException("Usage Content must be for Payroll or General Ledger")
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Steps run in order: load and filter time cards, check the employee key setting, build
        ''' the key dictionary, validate it, then write either the error report or the extract. Each
        ''' MessageBox exit returns without writing a file.
        ''' </summary>
        Private Sub ProcessPayroll()
            Try

                'Retrieve list of timec cards for the selected school year AND date range.
                Dim tcSummarysList As BindingList(Of TCSummaryHoursByPayCodeItem) = Collections.TimeCardsPersonsSummaries.Load_PR_TC_PersonSummaryListByWorkAreaPayCode(Me._regionId, Me._startDate, Me._endDate)

                'Remove any time card whose Include Flag is No
                EtlSharedPayrollClass.RemoveTimeCardsWithSkipFlagsInIni(tcSummarysList, Me._iniDictionary)


                ' This is checked after skipped cards are removed, so a range holding only skipped
                ' cards also stops here and writes no file.
                If tcSummarysList.Count = 0 Then
                    MessageBox.Show("No time cards to process in the selected date range", "No Time Cards", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If

                Dim blHasErrors As Boolean

                ' The section name is built from the payroll region code in square brackets, the
                ' same form as the other section keys.
                Dim empKeySelection As String = INI_SharedFileHander.RetrieveBaseValue($"[PayrollRegion{EtlSharedPayrollClass.PayrollRegionCode}]", "employeekey", _iniDictionary)

                'NOTE: Force the caller to first modify the profile.ini file is the employeekey parameter has not been set yet.
                If empKeySelection.Trim.Length = 0 Then
                    ' An empty key stops the run before any file is written.
                    MessageBox.Show($"CorporateV10.txt for this region is missing the required 'employeekey'.{Environment.NewLine}Please add the required key.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If

                'NOTE: Prior to V10.11.0.5, ZalnevelSSN was an acceptable value for the 'employeekey' paramters.  It has been removed as it is very POOR choice as the 'key'
                ' field.  Display an error if it is the selected key.
                If String.Compare(empKeySelection, "ZalnevelSSN", True) = 0 Then
                    ' The compare ignores case, so any spelling of ZalnevelSSN is refused.
                    MessageBox.Show($"ZalnevelSSN is not a valid 'employeekey' for then PayCor System.{Environment.NewLine}Please change to ZalnevelIDNum or a UDF.", "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return
                End If

                'Load DEpartments and PayCodes into separate dictionaries for faster lookup.
                Dim zalnevelPersonSsnKeyDict As Dictionary(Of Integer, SSN_Key)

                Dim paycodesDict As Dictionary(Of Integer, PayCode) = Collections.Paycodes.LoadPayCodeDictionary


                Dim deptsDict As Dictionary(Of Integer, Department) = Collections.Departments.LoadDepartmentDictionary


                ' Only ZalnevelIDNum, compared trimmed and without case, keys employees by person
                ' ID. Any other value is taken as the name of a UDF holding the key.
                If String.Compare(empKeySelection.Trim, "ZalnevelIDNum", True) = 0 Then
                    zalnevelPersonSsnKeyDict = EtlSharedPayrollClass.LoadPersonIdPersonIdToSsnKeyStructureDict _
                        (tcSummarysList)
                Else
                    zalnevelPersonSsnKeyDict = EtlSharedPayrollClass.LoadPersonIdSsnUdfStructureDict(empKeySelection,
                                                                                               tcSummarysList)
                End If

                ' Returns True when key errors were found, and the details are added to
                ' _payrollErrorDict for the error report below.
                If EtlSharedPayrollClass.ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(empKeySelection, zalnevelPersonSsnKeyDict, _schoolsDict, _payrollErrorDict, 4) Then
                    blHasErrors = True
                End If

                ' With any key error no payroll rows are written, and the error report goes to the
                ' same path the extract would have used.
                If blHasErrors Then
                    'write message to user that the Payroll extract file was not created due to errors.
                    'opent text file containing the payroll errors.

                    Dim msg As String = $"Errors have been discovered which prevent further processing of the Payroll Extract File.{Environment.NewLine}All error have been written to {_extractFilePath} for your review"
                    EtlSharedPayrollClass.OutputErrorInformation(_payrollErrorDict, Me._extractFilePath, msg)

                Else
                    ' Call a standard rutune that will create and fill the StringBuilder with date specific to the requirements of this project.
                    'Pass all of the 'helper' dictionaries to the ProcessPayrollFiles method to eliminate the need of it to re-create those Dictionaries.
                    If FileHelper.SaveDataToFile(ProcessPayrollFiles(tcSummarysList, zalnevelPersonSsnKeyDict, deptsDict, paycodesDict).ToString, _extractFilePath) Then
                        ' The success message appears only when SaveDataToFile returns True;
                        ' otherwise nothing is shown here.
                        MessageBox.Show($"Results successfully saved to {Me._extractFilePath}", "Payroll Process Completed", MessageBoxButtons.OK, MessageBoxIcon.Information)

                    End If

                End If

            Catch ex As Exception
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' Builds the comma-separated payroll file: one header row, then rows grouped by school
        ''' code in ascending text order. Fields are not quoted.
        ''' </summary>
        Private Function ProcessPayrollFiles(ByVal timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem),
                                             ByVal zalnevelPersonSsnKeyDict As Dictionary(Of Integer, SSN_Key),
                                             ByVal deptsDict As Dictionary(Of Integer, Department),
                                             ByVal paycodesDict As Dictionary(Of Integer, PayCode)) As StringBuilder

            ' The builder starts with room for one million characters and grows past that if
            ' needed.
            Dim sbData As New StringBuilder(1000000)
            ' Main purpose of this object class is for creating the file(s) for different file formats.  This object is used for 'Genreic' File Extract
            ' purposes to build a file from data in ZalnevelCorpV10 databases and not intended as 'School' specific processes.

            sbData.AppendFormat("{0}{7}{1}{7}{2}{7}{3}{7}{4}{7}{5}{7}{6}{8}",
                               "Employee Key",
                               "Employee Name",
                               "SchoolCode",
                               "Pay Code",
                               "Department",
                               "ST HRS",
                               "OT Hrs",
                               ",",
                               Environment.NewLine)

            'This Dictionary contains a List for each school ID.  These lists will be sorted in the secondary Step. 
            'NOTE: This is the final format that is needed
            Dim schoolFileData As New Dictionary(Of String, List(Of String))

            'This List will contain the School ID which will then be sorted.
            Dim sortedSchoolIDsList As New List(Of String)

            Dim scoolTimeCards As List(Of String)


            Dim arrayPersonName() As String
            Dim personName As String
            Dim schoolCode As String
            Dim record As String

            For Each timeCard As TCSummaryHoursByPayCodeItem In timeCardSummary
                ' Throws KeyNotFoundException if a time card's school ID is not in the dictionary
                ' loaded by the constructor. Rows are grouped by school code, so two schools
                ' sharing a code land in one group.
                schoolCode = _schoolsDict(timeCard.SchoolID).Code

                arrayPersonName = Split(timeCard.PersonName, ",")

                If arrayPersonName.Length = 1 Then
                    personName = arrayPersonName(0).Trim
                ElseIf arrayPersonName.Length > 1 Then
                    ' A name stored as "Last, First" is turned round, so "Doe, Jane" gives "Jane
                    ' Doe". Anything after a second comma is dropped, so the output name never
                    ' holds a comma.
                    personName = arrayPersonName(1).Trim & " " & arrayPersonName(0).Trim
                Else
                    personName = "Unknown"
                End If

                ' Each lookup throws KeyNotFoundException when the person, pay code or department
                ' is missing from its dictionary. FormatNumber gives four decimals, so 7.5 hours
                ' becomes 7.5000, with separators taken from the regional settings.
                record = String.Format("{0}{7}{1}{7}{2}{7}{3}{7}{4}{7}{5}{7}{6}{8}",
                                       zalnevelPersonSsnKeyDict(timeCard.PersonID).Key,
                                       personName,
                                       schoolCode,
                                       paycodesDict(timeCard.Paycode).PayCodeName,
                                       deptsDict(timeCard.DepartmentID).DepartmentName,
                                       FormatNumber(timeCard.STHours, 4),
                                       FormatNumber(timeCard.OTHours, 4),
                                       ",",
                                       Environment.NewLine)

                ' A school code is added to the sort list only on its first row, so each code
                ' appears once.
                If schoolFileData.ContainsKey(schoolCode) Then
                    'get the existing List and add the current day record
                    schoolFileData(schoolCode).Add(record)
                Else
                    'Create the List for it School Code and then add tehe current record
                    Dim sList As New List(Of String)

                    sList.Add(record)
                    schoolFileData.Add(schoolCode, sList)
                    sortedSchoolIDsList.Add(schoolCode)
                End If

            Next

            'Sort the list of school IDs so that the Final file is in School Code Order
            sortedSchoolIDsList.Sort()

            'Now loop through each School ID...
            For Each arrKey As String In sortedSchoolIDsList

                'and sort its time card data
                scoolTimeCards = schoolFileData(arrKey)
                ' Rows are sorted as whole strings, so within a school they order by the employee
                ' key text first, and "10" comes ahead of "9".
                scoolTimeCards.Sort()

                'And finally add the school data to the overall StringBuilder object for the entire data output file
                ' The net result is that all data is grouped by school ahead of the next school code.
                For Each str As String In scoolTimeCards
                    sbData.Append(str)
                Next

            Next
            ' The header is always present, and this is only reached with at least one time card.
            Return sbData
        End Function

#End Region


#Region "GL File Methods for Deposit Report"

        ''' <summary>
        ''' Used to track which type of files wer created for the GL extract.  
        ''' Value = 0 means no files were created.
        ''' Value = 1 means only the GL file was created.
        ''' Value = 2 means only the Deposit Report file was created.
        ''' Value = 3 means both files were created.
        ''' </summary>
        Private _glFileKey As Integer

#End Region

    End Class

End Namespace
