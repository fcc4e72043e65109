' Builds payroll export lines from time-card summary rows and raw punches, together with the
' lookups and checks that feed them. The summary builders fold rows into one AdpRecord or
' DominionRecord per grouping key through BuildNewAdpRecord or BuildNewdominionRecord and
' FillAdpHours or FillDominionHours. They then format one line per record into the caller's
' outputDict and outputList. Settings come from iniDictionary sections whose names keep their
' brackets, such as [ADPFormat] and [ADPExtraHours]. Each builder indexes personSsnudfDict by
' PersonID, so the Load methods must first build that map from the same rows. Checks that take an
' errorDict add lines through RecordPayrollError and return True when they found a problem.
Imports System.ComponentModel
Imports System.Text
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections
Imports CorporateV10.Support


Namespace BusinessLayer
    ''' <summary>
    ''' Every member is Shared, so the class keeps no per-instance state; the two public fields
    ''' below are process-wide and visible to every caller.
    ''' </summary>
    Public Class EtlSharedPayrollClass

        ''' <summary>
        ''' Layout of one error line for RecordPayrollError: argument 0 is the school code
        ''' left-aligned in 5 columns, 1 the person name left-aligned in 20, 2 the note, and 3 the
        ''' separator, which RecordPayrollError passes as a tab. Because the field is public and
        ''' shared, changing it alters every message recorded afterwards.
        ''' </summary>
        Public Shared ErrorOutputFormat As String = "{0,-5}{3}{1,-20}{3}{2}"
        Public Shared PayrollRegionCode As String = ""


        ''' <summary>
        ''' Folds the summary rows into one AdpRecord per grouping key, then writes one
        ''' comma-separated line per record into outputDict under a lineKey and appends that lineKey
        ''' to outputList. The Boolean is True whenever the method returns; every problem surfaces
        ''' as an exception instead. personSsnudfDict must hold every PersonID in timeCardSummary,
        ''' and schoolsDict every PrimarySchoolID and SchoolID, or the dictionary indexers throw
        ''' KeyNotFoundException.
        ''' </summary>
        Public Shared Function BuildAdpGeneralOutput(ByRef timeCardSummary As System.ComponentModel.BindingList(Of CorporateV10.Data.TCSummaryHoursByPayCodeItem), _
                                                                 ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), _
                                                                 regionCode As String, _
                                                                 ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), _
                                                 ByRef paycodesDict As Dictionary(Of Integer, PayCode), _
                                                 ByRef outputList As List(Of String), _
                                                 ByRef outputDict As Dictionary(Of String, String), _
                                                 ByVal employeeKey As String, _
                                                 schoolsDict As Dictionary(Of Integer, School), Optional ByVal specialBatch As String = "") As Boolean
            Try
                ' Looks up the company code under [ADPCompanyCode] by the lowercased region code
                ' and trims it; this is the value BuildNewAdpRecord stores as the record's
                ' Company.
                Dim regionCompanyCode As String = INI_SharedFileHander.RetrieveBaseValue("[ADPCompanyCode]", regionCode.ToLower, iniDictionary).Trim()
                ' Indexed directly, so a configuration without an [ADPExtraHours] section throws
                ' KeyNotFoundException here before any row is read, unlike [EmployeeSkip] below,
                ' which is optional.
                Dim adpExtraHours As Dictionary(Of String, String) = iniDictionary("[ADPExtraHours]")
                'get hour format from ini file
                Dim temporaryString As String = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours3", iniDictionary).Trim()
                ' hours3 and hours4 set how many Hours3n and Hours4n slots each record gets, and
                ' so how many extra code/amount pairs every line carries. A blank value counts
                ' as 0; a non-numeric one stops the build before any record is made.
                If temporaryString.Length > 0 AndAlso Not IsNumeric(temporaryString) Then
                    Throw New ArgumentException("Under [ADPFormat], Hours3 must have a numeric value of 0-99")
                End If
                Dim hours3 As Integer
                If temporaryString.Length = 0 Then
                    hours3 = 0
                Else
                    ' IsNumeric also accepts a value such as 2.5, which passes the check above and
                    ' then fails here with a FormatException from Integer.Parse; a negative count
                    ' makes the slot loops in BuildNewAdpRecord run zero times.
                    hours3 = Integer.Parse(temporaryString)
                End If
                temporaryString = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours4", iniDictionary).Trim()
                If temporaryString.Length > 0 AndAlso Not IsNumeric(temporaryString) Then
                    Throw New ArgumentException("Under [ADPFormat], hours4 must have a numeric value of 0-99")
                End If
                Dim hours4 As Integer
                If temporaryString.Length = 0 Then
                    hours4 = 0
                Else
                    hours4 = Integer.Parse(temporaryString)
                End If

                Dim total As AdpRecord
                ' Grouping map from the row key built below to its accumulating record;
                ' enumerating it later drives the output loop, one line per entry.
                Dim employeeKeyDict As New Dictionary(Of String, AdpRecord)
                Dim key As String

                'Get SkipDictionary
                Dim employeeSkipDictionary As Dictionary(Of String, String) = Nothing
                ' [EmployeeSkip] is optional: when the section is absent the dictionary stays
                ' Nothing and no row is skipped.
                If iniDictionary.ContainsKey("[EmployeeSkip]") Then
                    employeeSkipDictionary = iniDictionary("[EmployeeSkip]")
                End If

                ' Rows are taken in the BindingList's order; for each one the skip check runs
                ' first and then the row is added to its group.
                For Each timeRecord In timeCardSummary

                    If employeeSkipDictionary IsNot Nothing Then
                        ' A person is skipped only when the entry under their SSN_Key.Key reads
                        ' True, ignoring case and surrounding spaces; any other value, such as
                        ' False or an empty string, keeps the row. The key is used exactly as
                        ' stored, without trimming or lowercasing.
                        If employeeSkipDictionary.ContainsKey(personSsnudfDict(timeRecord.PersonID).Key) Then
                            If String.Compare(employeeSkipDictionary(personSsnudfDict(timeRecord.PersonID).Key).Trim, "True", True) = 0 Then
                                Continue For
                            End If
                        End If
                    End If

                    ' The grouping key normally joins PersonID, PrimarySchoolID and SchoolID, so a
                    ' person's rows for one home school and one worked school merge; PersonID 17,
                    ' primary 3 and worked school 5 give 17_3_5. When InstallmentKey equals this
                    ' fixed value, the person's name is put in front instead, giving NAME_17_3_5.
                    If EtlSharedClass.InstallmentKey <> "148-410-0022" Then
                        key = String.Format("{0}_{1}_{2}", timeRecord.PersonID, timeRecord.PrimarySchoolID, timeRecord.SchoolID)
                    Else
                        key = String.Format("{0}_{1}_{2}_{3}", timeRecord.PersonName, timeRecord.PersonID, timeRecord.PrimarySchoolID, timeRecord.SchoolID)
                    End If
                    ' The first row for a key creates the record with every slot zeroed, and each
                    ' row, first or later, is then added by FillAdpHours. total is passed ByRef
                    ' and stored back afterwards, so the change reaches the dictionary even if
                    ' AdpRecord is a structure, whose indexer returns a copy.
                    If employeeKeyDict.ContainsKey(key) Then
                        total = employeeKeyDict(key)
                        FillAdpHours(timeRecord, adpExtraHours, total, paycodesDict, iniDictionary)
                        employeeKeyDict(key) = total
                    Else
                        regionCompanyCode = INI_SharedFileHander.RetrieveBaseValue("[ADPCompanyCode]", regionCode.ToLower, iniDictionary).Trim()
                        employeeKeyDict.Add(key, BuildNewAdpRecord(hours3, hours4, regionCompanyCode, personSsnudfDict, timeRecord, employeeKey))
                        total = employeeKeyDict(key)
                        FillAdpHours(timeRecord, adpExtraHours, total, paycodesDict, iniDictionary)
                        employeeKeyDict(key) = total
                    End If
                Next

                Dim record As AdpRecord
                Dim line As String
                Dim lineKey As String

                ' Second pass: one output line per grouped record, in the dictionary's enumeration
                ' order.
                For Each row In employeeKeyDict

                    record = row.Value
                    Dim hours As String = ""
                    ' Builds the tail of extra-hours columns. Each slot other than ST and OT adds
                    ' a code/amount pair, and a slot still marked none adds an empty pair. With
                    ' slot Hours31 holding VAC with 8 hours and Hours32 unused, enumerated in that
                    ' order, the tail is ,VAC,8.00,, .
                    For Each item In row.Value.HoursDict
                        If String.Compare(item.Key, "ST", True) = 0 OrElse _
                            String.Compare(item.Key, "OT", True) = 0 Then
                            Continue For
                        End If
                        ' A slot whose code is literally none, in any case, prints as an empty
                        ' pair, the same as a slot no pay code reached.
                        If String.Compare(item.Value.Code, "none", True) = 0 Then
                            hours += ",,"
                        Else
                            ' #0.00 forces two decimals and at least one integer digit, so 7.5
                            ' prints as 7.50 and 0.25 as 0.25; no format provider is given, so the
                            ' current culture decides the decimal separator.
                            hours += String.Format(",{0},{1:#0.00}", item.Value.Code, item.Value.Amount)
                        End If
                    Next


                    ' The default lineKey right-aligns the home school code in 4 columns and the
                    ' employee field in 10, then adds a space and the worked school's code: codes
                    ' AB and CD with employee 1234 give '  AB      1234 CD'. outputDict.Add throws
                    ' ArgumentException on a repeated key, so two records producing the same
                    ' lineKey end the build.
                    lineKey = String.Format("{0,4}{1,10} {2}", schoolsDict(record.PrimarySchool).Code, record.EmplAdp, schoolsDict(record.SecondarySchool).Code)
                    ' [ADPDepartmentCode] maps a lowercased school code to a department code; when
                    ' the lookup is blank after trimming, the line falls back to the school code
                    ' itself.
                    Dim strPrimaryDepartmentCode As String = INI_SharedFileHander.RetrieveBaseValue("[ADPDepartmentCode]", schoolsDict(record.PrimarySchool).Code.ToLower, iniDictionary).Trim()
                    Dim strSecondaryDepartmentCode As String = INI_SharedFileHander.RetrieveBaseValue("[ADPDepartmentCode]", schoolsDict(record.SecondarySchool).Code.ToLower, iniDictionary).Trim()
                    ' A non-empty specialBatch is accepted only when InstallmentKey equals the
                    ' fixed value. With any other InstallmentKey the method throws at the first
                    ' record, and no line is written for that call.
                    If String.Compare(specialBatch, "") <> 0 Then
                        If EtlSharedClass.InstallmentKey = "148-410-0022" Then
                            ' Special-batch layout: company, then the trimmed company joined with
                            ' specialBatch in place of the department (C1 with B7 gives C1B7), the
                            ' employee field, ST and OT hours, the worked school's department only
                            ' when it differs from the home school, then the extra-hours tail and
                            ' a newline.
                            line = String.Format("{0},{1},{2},{3},{4},{5}{6}{7}", record.Company,
                                                 record.Company.Trim & specialBatch,
                                                 record.EmplAdp,
                                                 record.HoursDict("ST").Amount.ToString("#0.00"),
                                                 record.HoursDict("OT").Amount.ToString("#0.00"),
                                                 If(record.SecondarySchool = record.PrimarySchool, "", IIf(strSecondaryDepartmentCode.Trim.Length > 0, strSecondaryDepartmentCode.Trim, schoolsDict(record.SecondarySchool).Code)),
                                                 hours,
                                                 Environment.NewLine)
                            ' In the special layout the grouping key, such as NAME_17_3_5,
                            ' replaces the school-based lineKey, so entries are keyed per group
                            ' rather than by school and employee field.
                            lineKey = row.Key
                        Else
                            Throw New ArgumentException("InstallmentKey Mismatch with SpecialBatch")
                        End If
                    Else
                        ' Regular layout: company, home-school department, employee field, ST
                        ' hours, OT hours, worked-school department (empty when both schools
                        ' match), extra pairs. With company C1, department 100, employee 1234, 8
                        ' ST, 2 OT and one school, the line begins C1,100,1234,8.00,2.00, followed
                        ' by the tail. IIf evaluates both branches, so the fallback school lookup
                        ' runs even when a department code exists.
                        line = String.Format("{0},{1},{2},{3},{4},{5}{6}{7}", record.Company,
                                             IIf(strPrimaryDepartmentCode.Trim.Length > 0, strPrimaryDepartmentCode.Trim, schoolsDict(record.PrimarySchool).Code),
                                             record.EmplAdp,
                                             record.HoursDict("ST").Amount.ToString("#0.00"),
                                             record.HoursDict("OT").Amount.ToString("#0.00"),
                                             IIf(record.SecondarySchool = record.PrimarySchool, "", IIf(strSecondaryDepartmentCode.Trim.Length > 0, strSecondaryDepartmentCode.Trim, schoolsDict(record.SecondarySchool).Code)),
                                             hours,
                                             Environment.NewLine)
                    End If

                    ' Each line carries its own Environment.NewLine, so the values can be
                    ' concatenated directly; outputList records lineKeys in the order they were
                    ' added.
                    outputDict.Add(lineKey, line)
                    outputList.Add(lineKey)
                Next

            Catch ex As Exception
                ' A bare Throw rethrows the caught exception with its original stack trace, so
                ' callers see the same failure as they would without the Try.
                Throw
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Same grouping and skip rules as BuildAdpGeneralOutput, including the name-prefixed key
        ''' under the fixed InstallmentKey. Every line here carries endDate as two-digit month, day
        ''' and year separated by slashes, and the regular layout reorders the columns. The company
        ''' code is read once before the loop and reused for each new record.
        ''' </summary>
        Public Shared Function BuildAdpGeneralOutputAlternativeFieldOrderOneAndEndDate(ByRef timeCardSummary As System.ComponentModel.BindingList(Of CorporateV10.Data.TCSummaryHoursByPayCodeItem), _
                                                                                        ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), _
                                                                                        regionCode As String, _
                                                                                        ByRef personSsnudfDict As Dictionary(Of System.Int32, SSN_Key), _
                                                                                        ByRef paycodesDict As Dictionary(Of System.Int32, PayCode), _
                                                                                        ByRef outputList As List(Of String), _
                                                                                        ByRef outputDict As Dictionary(Of String, String), _
                                                                                        ByVal employeeKey As String, _
                                                                                        schoolsDict As Dictionary(Of Integer, School),
                                                                                        endDate As Date, Optional ByVal specialBatch As String = "") As Boolean
            Try
                Dim regionCompanyCode As String = INI_SharedFileHander.RetrieveBaseValue("[ADPCompanyCode]", regionCode.ToLower, iniDictionary).Trim()
                Dim adpExtraHours As Dictionary(Of String, String) = iniDictionary("[ADPExtraHours]")
                'get hour format from ini file
                Dim temporaryString As String = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours3", iniDictionary).Trim()
                If temporaryString.Length > 0 AndAlso Not IsNumeric(temporaryString) Then
                    Throw New System.ArgumentException("Under [ADPFormat], Hours3 must have a numeric value of 0-99")
                End If
                Dim hours3 As Integer
                If temporaryString.Length = 0 Then
                    hours3 = 0
                Else
                    hours3 = Integer.Parse(temporaryString)
                End If
                temporaryString = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours4", iniDictionary).Trim()
                If temporaryString.Length > 0 AndAlso Not IsNumeric(temporaryString) Then
                    Throw New System.ArgumentException("Under [ADPFormat], hours4 must have a numeric value of 0-99")
                End If
                Dim hours4 As Integer
                If temporaryString.Length = 0 Then
                    hours4 = 0
                Else
                    hours4 = Integer.Parse(temporaryString)
                End If
                Dim total As AdpRecord
                Dim employeeKeyDict As New Dictionary(Of String, AdpRecord)
                Dim key As String

                'Get SkipDictionary
                Dim employeeSkipDictionary As Dictionary(Of String, String) = Nothing
                If iniDictionary.ContainsKey("[EmployeeSkip]") Then
                    employeeSkipDictionary = iniDictionary("[EmployeeSkip]")
                End If

                For Each timeRecord In timeCardSummary

                    If employeeSkipDictionary IsNot Nothing Then
                        If employeeSkipDictionary.ContainsKey(personSsnudfDict(timeRecord.PersonID).Key) Then
                            If String.Compare(employeeSkipDictionary(personSsnudfDict(timeRecord.PersonID).Key).Trim, "True", True) = 0 Then
                                Continue For
                            End If
                        End If
                    End If

                    If EtlSharedClass.InstallmentKey <> "148-410-0022" Then
                        key = String.Format("{0}_{1}_{2}", timeRecord.PersonID, timeRecord.PrimarySchoolID, timeRecord.SchoolID)
                    Else
                        key = String.Format("{0}_{1}_{2}_{3}", timeRecord.PersonName, timeRecord.PersonID, timeRecord.PrimarySchoolID, timeRecord.SchoolID)
                    End If
                    If employeeKeyDict.ContainsKey(key) Then
                        total = employeeKeyDict(key)
                        FillAdpHours(timeRecord, adpExtraHours, total, paycodesDict, iniDictionary)
                        employeeKeyDict(key) = total
                    Else
                        ' Uses the company code read before the loop; the section and key are the
                        ' same ones the other builders re-read for each new record.
                        employeeKeyDict.Add(key, BuildNewAdpRecord(hours3, hours4, regionCompanyCode, personSsnudfDict, timeRecord, employeeKey))
                        total = employeeKeyDict(key)
                        FillAdpHours(timeRecord, adpExtraHours, total, paycodesDict, iniDictionary)
                        employeeKeyDict(key) = total
                    End If
                Next

                Dim record As AdpRecord
                Dim line As String
                Dim lineKey As String

                For Each row In employeeKeyDict

                    record = row.Value
                    Dim hours As String = ""
                    For Each item In row.Value.HoursDict
                        If String.Compare(item.Key, "ST", True) = 0 OrElse _
                            String.Compare(item.Key, "OT", True) = 0 Then
                            Continue For
                        End If
                        If String.Compare(item.Value.Code, "none", True) = 0 Then
                            hours += ",,"
                        Else
                            hours += String.Format(",{0},{1:#0.00}", item.Value.Code, item.Value.Amount)
                        End If
                    Next


                    ' Same lineKey layout as BuildAdpGeneralOutput; the special layout below
                    ' replaces it with the grouping key.
                    lineKey = String.Format("{0,4}{1,10} {2}", schoolsDict(record.PrimarySchool).Code, record.EmplAdp, schoolsDict(record.SecondarySchool).Code)
                    Dim strPrimaryDepartmentCode As String = INI_SharedFileHander.RetrieveBaseValue("[ADPDepartmentCode]", schoolsDict(record.PrimarySchool).Code.ToLower, iniDictionary).Trim()
                    Dim strSecondaryDepartmentCode As String = INI_SharedFileHander.RetrieveBaseValue("[ADPDepartmentCode]", schoolsDict(record.SecondarySchool).Code.ToLower, iniDictionary).Trim()
                    ' In this variant specialBatch only selects the special layout and the
                    ' grouping-key lineKey. Its text does not appear in the line, whose second
                    ' field is the end date. The special layout is otherwise the same as in
                    ' BuildAdpGeneralOutput: employee field, ST, OT, worked-school department or
                    ' empty, tail.
                    If String.Compare(specialBatch, "") <> 0 Then
                        If EtlSharedClass.InstallmentKey = "148-410-0022" Then
                            ' The invariant culture keeps "/" as the date separator.
                            line = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0},{1:MM/dd/yy},{2},{3},{4},{5}{6}{7}", record.Company,
                                                  endDate,
                                                  record.EmplAdp,
                                                  record.HoursDict("ST").Amount.ToString("#0.00"),
                                                  record.HoursDict("OT").Amount.ToString("#0.00"),
                                                  If(record.SecondarySchool = record.PrimarySchool, "", IIf(strSecondaryDepartmentCode.Trim.Length > 0, strSecondaryDepartmentCode.Trim, schoolsDict(record.SecondarySchool).Code)),
                                                  hours,
                                                  Environment.NewLine)
                            lineKey = row.Key
                        Else
                            Throw New ArgumentException("InstallmentKey Mismatch with SpecialBatch")
                        End If
                    Else
                        ' Regular layout: company, end date, employee field, worked-school
                        ' department or empty, an always-empty field, ST, OT, then the extra
                        ' pairs. ST and OT therefore sit in columns 6 and 7 instead of 4 and 5 as
                        ' in BuildAdpGeneralOutput, and no home-school department is printed.
                        line = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0},{1:MM/dd/yy},{2},{3},{4},{5},{6}{7}{8}", record.Company,
                                              endDate,
                                              record.EmplAdp,
                                              IIf(record.SecondarySchool = record.PrimarySchool, "", IIf(strSecondaryDepartmentCode.Trim.Length > 0, strSecondaryDepartmentCode.Trim, schoolsDict(record.SecondarySchool).Code)),
                                              "",
                                              record.HoursDict("ST").Amount.ToString("#0.00"),
                                              record.HoursDict("OT").Amount.ToString("#0.00"),
                                              hours,
                                              Environment.NewLine)
                    End If

                    outputDict.Add(lineKey, line)
                    outputList.Add(lineKey)
                Next

            Catch ex As Exception
                Throw

            End Try
            Return True
        End Function

        ''' <summary>
        ''' Groups summary rows like BuildAdpGeneralOutput and writes lines that start with the
        ''' home-school department instead of a company code, followed by the run date as MMddyy.
        ''' The grouping key never depends on InstallmentKey here, and every line is keyed by the
        ''' school-based lineKey.
        ''' </summary>
        Public Shared Function BuildAdpGeneralOutputEndeavor(ByRef timeCardSummary As System.ComponentModel.BindingList(Of TCSummaryHoursByPayCodeItem),
                                                             ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                                                             regionCode As String,
                                                             ByRef personSsnudfDict As Dictionary(Of System.Int32, SSN_Key),
                                                             ByRef paycodesDict As Dictionary(Of System.Int32, PayCode),
                                                             ByRef outputList As List(Of String),
                                                             ByRef outputDict As Dictionary(Of String, String),
                                                             ByVal employeeKey As String,
                                                             schoolsDict As Dictionary(Of Integer, School),
                                                             Optional ByVal specialBatch As String = "") As Boolean
            Try
                Dim regionCompanyCode As String = INI_SharedFileHander.RetrieveBaseValue("[ADPCompanyCode]", regionCode.ToLower, iniDictionary).Trim()
                Dim adpExtraHours As Dictionary(Of String, String) = iniDictionary("[ADPExtraHours]")
                'get hour format from ini file
                Dim temporaryString As String = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours3", iniDictionary).Trim()
                If temporaryString.Length > 0 AndAlso Not IsNumeric(temporaryString) Then
                    Throw New System.ArgumentException("Under [ADPFormat], Hours3 must have a numeric value of 0-99")
                End If
                Dim hours3 As Integer
                If temporaryString.Length = 0 Then
                    hours3 = 0
                Else
                    hours3 = Integer.Parse(temporaryString)
                End If
                temporaryString = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours4", iniDictionary).Trim()
                If temporaryString.Length > 0 AndAlso Not IsNumeric(temporaryString) Then
                    Throw New System.ArgumentException("Under [ADPFormat], hours4 must have a numeric value of 0-99")
                End If
                Dim hours4 As Integer
                If temporaryString.Length = 0 Then
                    hours4 = 0
                Else
                    hours4 = Integer.Parse(temporaryString)
                End If
                Dim total As AdpRecord
                Dim employeeKeyDict As New Dictionary(Of String, AdpRecord)
                Dim key As String

                'Get SkipDictionary
                Dim employeeSkipDictionary As Dictionary(Of String, String) = Nothing
                If iniDictionary.ContainsKey("[EmployeeSkip]") Then
                    employeeSkipDictionary = iniDictionary("[EmployeeSkip]")
                End If

                For Each timeRecord In timeCardSummary

                    If employeeSkipDictionary IsNot Nothing Then
                        If employeeSkipDictionary.ContainsKey(personSsnudfDict(timeRecord.PersonID).Key) Then
                            If String.Compare(employeeSkipDictionary(personSsnudfDict(timeRecord.PersonID).Key).Trim, "True", True) = 0 Then
                                Continue For
                            End If
                        End If
                    End If

                    ' The key is always PersonID, home school and worked school, such as 17_3_5,
                    ' whatever InstallmentKey holds.
                    key = String.Format("{0}_{1}_{2}", timeRecord.PersonID, timeRecord.PrimarySchoolID, timeRecord.SchoolID)
                    If employeeKeyDict.ContainsKey(key) Then
                        total = employeeKeyDict(key)
                        FillAdpHours(timeRecord, adpExtraHours, total, paycodesDict, iniDictionary)
                        employeeKeyDict(key) = total
                    Else
                        regionCompanyCode = INI_SharedFileHander.RetrieveBaseValue("[ADPCompanyCode]", regionCode.ToLower, iniDictionary).Trim()
                        employeeKeyDict.Add(key, BuildNewAdpRecord(hours3, hours4, regionCompanyCode, personSsnudfDict, timeRecord, employeeKey))
                        total = employeeKeyDict(key)
                        FillAdpHours(timeRecord, adpExtraHours, total, paycodesDict, iniDictionary)
                        employeeKeyDict(key) = total
                    End If
                Next

                Dim record As AdpRecord
                Dim line As String
                Dim lineKey As String

                For Each row In employeeKeyDict

                    record = row.Value
                    Dim hours As String = ""
                    For Each item In row.Value.HoursDict
                        If String.Compare(item.Key, "ST", True) = 0 OrElse
                            String.Compare(item.Key, "OT", True) = 0 Then
                            Continue For
                        End If
                        If String.Compare(item.Value.Code, "none", True) = 0 Then
                            hours += ",,"
                        Else
                            hours += String.Format(",{0},{1:#0.00}", item.Value.Code, item.Value.Amount)
                        End If
                    Next

                    ' Same lineKey as BuildAdpGeneralOutput, so two records with the same schools
                    ' and employee field collide in outputDict.Add.
                    lineKey = String.Format("{0,4}{1,10} {2}", schoolsDict(record.PrimarySchool).Code, record.EmplAdp, schoolsDict(record.SecondarySchool).Code)
                    Dim strPrimaryDepartmentCode As String = INI_SharedFileHander.RetrieveBaseValue("[ADPDepartmentCode]", schoolsDict(record.PrimarySchool).Code.ToLower, iniDictionary).Trim()
                    Dim strSecondaryDepartmentCode As String = INI_SharedFileHander.RetrieveBaseValue("[ADPDepartmentCode]", schoolsDict(record.SecondarySchool).Code.ToLower, iniDictionary).Trim()


                    ' Layout: home department or school code, the date from Date.Today, employee
                    ' field, ST, OT, worked-school department or empty, extra pairs. The date is
                    ' the day the export runs, so the same data exported on two different days
                    ' gives two different lines.
                    line = String.Format("{0},{1},{2},{3},{4},{5}{6}{7}", IIf(strPrimaryDepartmentCode.Trim.Length > 0, strPrimaryDepartmentCode.Trim, schoolsDict(record.PrimarySchool).Code),
                                         Date.Today.ToString("MMddyy"),
                                         record.EmplAdp,
                                         record.HoursDict("ST").Amount.ToString("#0.00"),
                                         record.HoursDict("OT").Amount.ToString("#0.00"),
                                         IIf(record.SecondarySchool = record.PrimarySchool, "", IIf(strSecondaryDepartmentCode.Trim.Length > 0, strSecondaryDepartmentCode.Trim, schoolsDict(record.SecondarySchool).Code)),
                                         hours,
                                         Environment.NewLine)

                    outputDict.Add(lineKey, line)
                    outputList.Add(lineKey)
                Next

            Catch ex As Exception
                Throw
            End Try
            Return True
        End Function


        ''' <summary>
        ''' Same grouping, skip rule and columns as BuildAdpGeneralOutputEndeavor, except that the
        ''' ST and OT columns are left empty when their total is zero instead of printing 0.00.
        ''' </summary>
        Public Shared Function BuildAdpGeneralOutputEndeavorADP4(ByRef timeCardSummary As System.ComponentModel.BindingList(Of TCSummaryHoursByPayCodeItem),
                                                             ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                                                             regionCode As String,
                                                             ByRef personSsnudfDict As Dictionary(Of System.Int32, SSN_Key),
                                                             ByRef paycodesDict As Dictionary(Of System.Int32, PayCode),
                                                             ByRef outputList As List(Of String),
                                                             ByRef outputDict As Dictionary(Of String, String),
                                                             ByVal employeeKey As String,
                                                             schoolsDict As Dictionary(Of Integer, School),
                                                             Optional ByVal specialBatch As String = "") As Boolean
            Try
                Dim regionCompanyCode As String = INI_SharedFileHander.RetrieveBaseValue("[ADPCompanyCode]", regionCode.ToLower, iniDictionary).Trim()
                Dim adpExtraHours As Dictionary(Of String, String) = iniDictionary("[ADPExtraHours]")
                'get hour format from ini file
                Dim temporaryString As String = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours3", iniDictionary).Trim()
                If temporaryString.Length > 0 AndAlso Not IsNumeric(temporaryString) Then
                    Throw New System.ArgumentException("Under [ADPFormat], Hours3 must have a numeric value of 0-99")
                End If
                Dim hours3 As Integer
                If temporaryString.Length = 0 Then
                    hours3 = 0
                Else
                    hours3 = Integer.Parse(temporaryString)
                End If
                temporaryString = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours4", iniDictionary).Trim()
                If temporaryString.Length > 0 AndAlso Not IsNumeric(temporaryString) Then
                    Throw New System.ArgumentException("Under [ADPFormat], hours4 must have a numeric value of 0-99")
                End If
                Dim hours4 As Integer
                If temporaryString.Length = 0 Then
                    hours4 = 0
                Else
                    hours4 = Integer.Parse(temporaryString)
                End If
                Dim total As AdpRecord
                Dim employeeKeyDict As New Dictionary(Of String, AdpRecord)
                Dim key As String

                'Get SkipDictionary
                Dim employeeSkipDictionary As Dictionary(Of String, String) = Nothing
                If iniDictionary.ContainsKey("[EmployeeSkip]") Then
                    employeeSkipDictionary = iniDictionary("[EmployeeSkip]")
                End If

                For Each timeRecord In timeCardSummary

                    If employeeSkipDictionary IsNot Nothing Then
                        If employeeSkipDictionary.ContainsKey(personSsnudfDict(timeRecord.PersonID).Key) Then
                            If String.Compare(employeeSkipDictionary(personSsnudfDict(timeRecord.PersonID).Key).Trim, "True", True) = 0 Then
                                Continue For
                            End If
                        End If
                    End If

                    ' Same skip filter and grouping key as BuildAdpGeneralOutputEndeavor.
                    key = String.Format("{0}_{1}_{2}", timeRecord.PersonID, timeRecord.PrimarySchoolID, timeRecord.SchoolID)
                    If employeeKeyDict.ContainsKey(key) Then
                        total = employeeKeyDict(key)
                        FillAdpHours(timeRecord, adpExtraHours, total, paycodesDict, iniDictionary)
                        employeeKeyDict(key) = total
                    Else
                        regionCompanyCode = INI_SharedFileHander.RetrieveBaseValue("[ADPCompanyCode]", regionCode.ToLower, iniDictionary).Trim()
                        employeeKeyDict.Add(key, BuildNewAdpRecord(hours3, hours4, regionCompanyCode, personSsnudfDict, timeRecord, employeeKey))
                        total = employeeKeyDict(key)
                        FillAdpHours(timeRecord, adpExtraHours, total, paycodesDict, iniDictionary)
                        employeeKeyDict(key) = total
                    End If
                Next

                Dim record As AdpRecord
                Dim line As String
                Dim lineKey As String

                For Each row In employeeKeyDict

                    record = row.Value
                    Dim hours As String = ""
                    For Each item In row.Value.HoursDict
                        If String.Compare(item.Key, "ST", True) = 0 OrElse
                            String.Compare(item.Key, "OT", True) = 0 Then
                            Continue For
                        End If
                        If String.Compare(item.Value.Code, "none", True) = 0 Then
                            hours += ",,"
                        Else
                            hours += String.Format(",{0},{1:#0.00}", item.Value.Code, item.Value.Amount)
                        End If
                    Next

                    lineKey = String.Format("{0,4}{1,10} {2}", schoolsDict(record.PrimarySchool).Code, record.EmplAdp, schoolsDict(record.SecondarySchool).Code)
                    Dim strPrimaryDepartmentCode As String = INI_SharedFileHander.RetrieveBaseValue("[ADPDepartmentCode]", schoolsDict(record.PrimarySchool).Code.ToLower, iniDictionary).Trim()
                    Dim strSecondaryDepartmentCode As String = INI_SharedFileHander.RetrieveBaseValue("[ADPDepartmentCode]", schoolsDict(record.SecondarySchool).Code.ToLower, iniDictionary).Trim()


                    line = String.Format("{0},{1},{2},{3},{4},{5}{6}{7}", IIf(strPrimaryDepartmentCode.Trim.Length > 0, strPrimaryDepartmentCode.Trim, schoolsDict(record.PrimarySchool).Code),
                                         Date.Today.ToString("MMddyy"),
                                         record.EmplAdp,
                                         IIf(record.HoursDict("ST").Amount <> 0, record.HoursDict("ST").Amount.ToString("#0.00"), ""),
                                         IIf(record.HoursDict("OT").Amount <> 0, record.HoursDict("OT").Amount.ToString("#0.00"), ""),
                                         IIf(record.SecondarySchool = record.PrimarySchool, "", IIf(strSecondaryDepartmentCode.Trim.Length > 0, strSecondaryDepartmentCode.Trim, schoolsDict(record.SecondarySchool).Code)),
                                         hours,
                                         Environment.NewLine)

                    outputDict.Add(lineKey, line)
                    outputList.Add(lineKey)
                Next

            Catch ex As Exception
                Throw
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Groups rows by a key that begins with the company code of each row's home school, and
        ''' uses that grouping key itself as lineKey. The second output field is specialBatch as
        ''' passed, so with the default it stays empty.
        ''' </summary>
        Public Shared Function BuildApdGeneralOutputFileBySchool(ByRef timeCardSummary As System.ComponentModel.BindingList(Of CorporateV10.Data.TCSummaryHoursByPayCodeItem), _
                                                                 ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), _
                                                                 regionCode As String, _
                                                                 ByRef personSsnudfDict As Dictionary(Of System.Int32, SSN_Key), _
                                                                 ByRef paycodesDict As Dictionary(Of System.Int32, PayCode), _
                                                                 ByRef outputList As List(Of String), _
                                                                 ByRef outputDict As Dictionary(Of String, String), _
                                                                 ByVal employeeKey As String, _
                                                                 schoolsDict As Dictionary(Of Integer, School), Optional ByVal specialBatch As String = "") As Boolean
            Try
                Dim regionCompanyCode As String
                Dim adpExtraHours As Dictionary(Of String, String) = iniDictionary("[ADPExtraHours]")
                'get hour format from ini file
                Dim temporaryString As String = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours3", iniDictionary).Trim()
                If temporaryString.Length > 0 AndAlso Not IsNumeric(temporaryString) Then
                    Throw New ArgumentException("Under [ADPFormat], Hours3 must have a numeric value of 0-99")
                End If
                Dim hours3 As Integer
                If temporaryString.Length = 0 Then
                    hours3 = 0
                Else
                    hours3 = Integer.Parse(temporaryString)
                End If
                temporaryString = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours4", iniDictionary).Trim()
                If temporaryString.Length > 0 AndAlso Not IsNumeric(temporaryString) Then
                    Throw New ArgumentException("Under [ADPFormat], hours4 must have a numeric value of 0-99")
                End If
                Dim hours4 As Integer
                If temporaryString.Length = 0 Then
                    hours4 = 0
                Else
                    hours4 = Integer.Parse(temporaryString)
                End If

                Dim total As AdpRecord
                Dim employeeKeyDict As New Dictionary(Of String, AdpRecord)
                Dim key As String

                ' This loop has no [EmployeeSkip] check, so every row in timeCardSummary adds to a
                ' group, including rows for people flagged there.
                For Each timeRecord In timeCardSummary
                    ' The company code comes from [ADPCompanyCode] keyed by the home school's
                    ' lowercased code rather than by a region; schoolsDict must contain every
                    ' PrimarySchoolID or this lookup throws. A resulting key looks like
                    ' C1_NAME_17_3_5.
                    regionCompanyCode = INI_SharedFileHander.RetrieveBaseValue("[ADPCompanyCode]", schoolsDict(timeRecord.PrimarySchoolID).Code.ToLower, iniDictionary).Trim()
                    key = String.Format("{0}_{1}_{2}_{3}_{4}", regionCompanyCode, timeRecord.PersonName, timeRecord.PersonID, timeRecord.PrimarySchoolID, timeRecord.SchoolID)
                    If employeeKeyDict.ContainsKey(key) Then
                        total = employeeKeyDict(key)
                        FillAdpHours(timeRecord, adpExtraHours, total, paycodesDict, iniDictionary)
                        employeeKeyDict(key) = total
                    Else
                        employeeKeyDict.Add(key, BuildNewAdpRecord(hours3, hours4, regionCompanyCode, personSsnudfDict, timeRecord, employeeKey))
                        total = employeeKeyDict(key)
                        FillAdpHours(timeRecord, adpExtraHours, total, paycodesDict, iniDictionary)
                        employeeKeyDict(key) = total
                    End If
                Next

                Dim record As AdpRecord
                Dim line As String
                Dim lineKey As String
                Dim department As String

                ' The extra-hours tail is built exactly as in BuildAdpGeneralOutput, as
                ' code/amount pairs.
                For Each row In employeeKeyDict
                    record = row.Value
                    Dim hours As String = ""
                    For Each item In row.Value.HoursDict
                        If String.Compare(item.Key, "ST", True) = 0 OrElse _
                            String.Compare(item.Key, "OT", True) = 0 Then
                            Continue For
                        End If
                        If String.Compare(item.Value.Code, "none", True) = 0 Then
                            hours += ",,"
                        Else
                            hours += String.Format(",{0},{1:#0.00}", item.Value.Code, item.Value.Amount)
                        End If
                    Next
                    ' The worked-school column also reads [ADPCompanyCode], here under the worked
                    ' school's code, and falls back to that school's code when the value is blank;
                    ' it is printed only when the worked school differs from the home school.
                    department = INI_SharedFileHander.RetrieveBaseValue("[ADPCompanyCode]", schoolsDict(record.SecondarySchool).Code.ToLower, iniDictionary).Trim()
                    line = String.Format("{0},{1},{2},{3},{4},{5}{6}{7}", record.Company,
                                         specialBatch,
                                         record.EmplAdp,
                                         record.HoursDict("ST").Amount.ToString("#0.00"),
                                         record.HoursDict("OT").Amount.ToString("#0.00"),
                                         If(record.SecondarySchool = record.PrimarySchool, "", IIf(department.Trim.Length > 0, department.Trim, schoolsDict(record.SecondarySchool).Code)),
                                         hours,
                                         Environment.NewLine)
                    ' The grouping key serves as lineKey, so it is unique within one call;
                    ' outputDict.Add can still throw if the caller's dictionary already holds that
                    ' key from an earlier call.
                    lineKey = row.Key
                    outputDict.Add(lineKey, line)
                    outputList.Add(lineKey)
                Next

            Catch ex As Exception
                Throw

            End Try
            Return True
        End Function

        ''' <summary>
        ''' Creates an empty record for one group: ST and OT slots, then hours3 slots named Hours31,
        ''' Hours32 and so on, and hours4 slots named Hours41 onwards, each with amount zero and
        ''' code none. With hours3 = 2 and hours4 = 1 the keys are ST, OT, Hours31, Hours32,
        ''' Hours41. FillAdpHours finds slots by these names, so each [ADPExtraHours] entry must
        ''' point at a slot within these counts.
        ''' </summary>
        Public Shared Function BuildNewAdpRecord(ByVal hours3 As Integer, _
                                                 ByVal hours4 As Integer, _
                                                 ByVal companyName As String, _
                                                 ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), _
                                                 ByRef timeCardInfo As TCSummaryHoursByPayCodeItem, _
                                                 ByVal employeeKey As String) As AdpRecord

            ' Slots are added in the order ST, OT, Hours3 slots, Hours4 slots; the output loops
            ' skip ST and OT by name and print the rest in enumeration order.
            Dim hoursDict As New Dictionary(Of String, AdpHoursRecord)
            hoursDict.Add("ST", New AdpHoursRecord("ST", 0))
            hoursDict.Add("OT", New AdpHoursRecord("OT", 0))
            ' For i = 1 To 0 runs no iterations, so a count of 0 adds no slots of that group.
            For i = 1 To hours3
                hoursDict.Add(String.Format("Hours3{0}", i), New AdpHoursRecord("none", 0))
            Next
            For i = 1 To hours4
                hoursDict.Add(String.Format("Hours4{0}", i), New AdpHoursRecord("none", 0))
            Next
            ' This compare ignores case. Only "ZalnevelSSN" puts the SSN in the
            ' employee field; any other value uses the key.
            If String.Compare(employeeKey.Trim(), "ZalnevelSSN", True) = 0 Then
                ' The record's PrimarySchool and SecondarySchool are the row's PrimarySchoolID and
                ' SchoolID, which the builders later look up in schoolsDict for codes and
                ' department mappings.
                Return New AdpRecord(companyName, personSsnudfDict(timeCardInfo.PersonID).SSN, timeCardInfo.PrimarySchoolID, timeCardInfo.SchoolID, hoursDict)
            Else
                Return New AdpRecord(companyName, personSsnudfDict(timeCardInfo.PersonID).Key, timeCardInfo.PrimarySchoolID, timeCardInfo.SchoolID, hoursDict)
            End If
        End Function

        ''' <summary>
        ''' Builds the same slot layout as BuildNewAdpRecord and picks the SSN or the key by the
        ''' same ZalnevelSSN rule. It also stores empLastFirst, which the builders fill with the
        ''' row's PersonName.
        ''' </summary>
        Public Shared Function BuildNewdominionRecord(ByVal hours3 As Integer, _
                                               ByVal hours4 As Integer, _
                                               ByVal companyName As String, _
                                               ByVal empLastFirst As String,
                                               ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), _
                                               ByRef timeCardInfo As TCSummaryHoursByPayCodeItem, _
                                               ByVal employeeKey As String) As DominionRecord

            Dim hoursDict As New Dictionary(Of String, AdpHoursRecord)
            hoursDict.Add("ST", New AdpHoursRecord("ST", 0))
            hoursDict.Add("OT", New AdpHoursRecord("OT", 0))
            For i = 1 To hours3
                hoursDict.Add(String.Format("Hours3{0}", i), New AdpHoursRecord("none", 0))
            Next
            For i = 1 To hours4
                hoursDict.Add(String.Format("Hours4{0}", i), New AdpHoursRecord("none", 0))
            Next
            If String.Compare(employeeKey.Trim(), "ZalnevelSSN", True) = 0 Then
                Return New DominionRecord(companyName, personSsnudfDict(timeCardInfo.PersonID).SSN, empLastFirst, timeCardInfo.PrimarySchoolID, timeCardInfo.SchoolID, hoursDict)
            Else
                Return New DominionRecord(companyName, personSsnudfDict(timeCardInfo.PersonID).Key, empLastFirst, timeCardInfo.PrimarySchoolID, timeCardInfo.SchoolID, hoursDict)
            End If
        End Function


        ''' <summary>
        ''' Groups by name, PersonID and both schools, whatever InstallmentKey holds, and writes
        ''' amount-only lines. The extra slots print just their hours without codes, and the line
        ''' carries the person's name instead of a company or department.
        ''' </summary>
        Public Shared Function BuildDominionGeneralOutput(ByRef timeCardSummary As System.ComponentModel.BindingList(Of CorporateV10.Data.TCSummaryHoursByPayCodeItem), _
                                                                ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), _
                                                                regionCode As String, _
                                                                ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), _
                                                ByRef paycodesDict As Dictionary(Of Integer, PayCode), _
                                                ByRef outputList As List(Of String), _
                                                ByRef outputDict As Dictionary(Of String, String), _
                                                ByVal employeeKey As String, _
                                                schoolsDict As Dictionary(Of Integer, School), Optional ByVal specialBatch As String = "") As Boolean
            Try
                Dim regionCompanyCode As String = INI_SharedFileHander.RetrieveBaseValue("[ADPCompanyCode]", regionCode.ToLower, iniDictionary).Trim()
                Dim adpExtraHours As Dictionary(Of String, String) = iniDictionary("[ADPExtraHours]")
                'get hour format from ini file
                Dim temporaryString As String = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours3", iniDictionary).Trim()
                If temporaryString.Length > 0 AndAlso Not IsNumeric(temporaryString) Then
                    Throw New System.ArgumentException("Under [ADPFormat], Hours3 must have a numeric value of 0-99")
                End If
                Dim hours3 As Integer
                If temporaryString.Length = 0 Then
                    hours3 = 0
                Else
                    hours3 = Integer.Parse(temporaryString)
                End If
                temporaryString = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours4", iniDictionary).Trim()
                If temporaryString.Length > 0 AndAlso Not IsNumeric(temporaryString) Then
                    Throw New System.ArgumentException("Under [ADPFormat], hours4 must have a numeric value of 0-99")
                End If
                Dim hours4 As Integer
                If temporaryString.Length = 0 Then
                    hours4 = 0
                Else
                    hours4 = Integer.Parse(temporaryString)
                End If

                Dim total As DominionRecord
                Dim employeeKeyDict As New Dictionary(Of String, DominionRecord)
                Dim key As String

                'Get SkipDictionary
                Dim employeeSkipDictionary As Dictionary(Of String, String) = Nothing
                If iniDictionary.ContainsKey("[EmployeeSkip]") Then
                    employeeSkipDictionary = iniDictionary("[EmployeeSkip]")
                End If

                ' Same [EmployeeSkip] rule as the other builders; the grouping key always carries
                ' the name, as in NAME_17_3_5.
                For Each timeRecord In timeCardSummary

                    If employeeSkipDictionary IsNot Nothing Then
                        If employeeSkipDictionary.ContainsKey(personSsnudfDict(timeRecord.PersonID).Key) Then
                            If String.Compare(employeeSkipDictionary(personSsnudfDict(timeRecord.PersonID).Key).Trim, "True", True) = 0 Then
                                Continue For
                            End If
                        End If
                    End If

                    key = String.Format("{0}_{1}_{2}_{3}", timeRecord.PersonName, timeRecord.PersonID, timeRecord.PrimarySchoolID, timeRecord.SchoolID)
                    If employeeKeyDict.ContainsKey(key) Then

                        total = employeeKeyDict(key)
                        FillDominionHours(timeRecord, adpExtraHours, total, paycodesDict, iniDictionary)
                        employeeKeyDict(key) = total
                    Else
                        regionCompanyCode = INI_SharedFileHander.RetrieveBaseValue("[ADPCompanyCode]", regionCode.ToLower, iniDictionary).Trim()
                        employeeKeyDict.Add(key, BuildNewdominionRecord(hours3, hours4, regionCompanyCode, timeRecord.PersonName, personSsnudfDict, timeRecord, employeeKey))
                        total = employeeKeyDict(key)

                        FillDominionHours(timeRecord, adpExtraHours, total, paycodesDict, iniDictionary)
                        employeeKeyDict(key) = total
                    End If
                Next

                Dim record As DominionRecord
                Dim line As String
                Dim lineKey As String

                For Each row In employeeKeyDict
                    record = row.Value
                    Dim hours As String = ""
                    For Each item In row.Value.HoursDict
                        If String.Compare(item.Key, "ST", True) = 0 OrElse
                            String.Compare(item.Key, "OT", True) = 0 Then
                            Continue For
                        End If
                        ' An unused slot adds one empty field and a used slot adds only its
                        ' amount, so Hours31 with 8 hours followed by an unused Hours32 gives
                        ' ,8.00, .
                        If String.Compare(item.Value.Code, "none", True) = 0 Then
                            hours += ","
                        Else
                            hours += String.Format(",{0:#0.00}", item.Value.Amount)
                        End If
                    Next
                    ' Same school-based lineKey as the other builders, so two groups that differ
                    ' only by name collide in outputDict.Add.
                    lineKey = String.Format("{0,4}{1,10} {2}", schoolsDict(record.PrimarySchool).Code, record.EmplAdp, schoolsDict(record.SecondarySchool).Code)
                    Dim strPrimaryDepartmentCode As String = INI_SharedFileHander.RetrieveBaseValue("[ADPDepartmentCode]", schoolsDict(record.PrimarySchool).Code.ToLower, iniDictionary).Trim()
                    Dim strSecondaryDepartmentCode As String = INI_SharedFileHander.RetrieveBaseValue("[ADPDepartmentCode]", schoolsDict(record.SecondarySchool).Code.ToLower, iniDictionary).Trim()

                    ' Layout: employee field, name, an empty field, ST, OT immediately followed by
                    ' the extra amounts, then two trailing empty fields. With employee 1234, 8 ST,
                    ' 0 OT and the tail ,8.00, the line is 1234,NAME,,8.00,0.00,8.00,,, plus a
                    ' newline.
                    line = String.Format("{0},{1},{2},{3},{4}{5},{6},{7}{8}", record.EmplAdp,
                                         record.EmpLastFirst,
                                         "",
                                         record.HoursDict("ST").Amount.ToString("#0.00"),
                                         record.HoursDict("OT").Amount.ToString("#0.00"),
                                         hours,
                                         "",
                                         "",
                                         Environment.NewLine)
                    outputDict.Add(lineKey, line)
                    outputList.Add(lineKey)
                Next
            Catch ex As Exception
                Throw
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Groups by name and PersonID only, so a person's hours from every school merge into one
        ''' record whose schools are those of the first row seen. On output the stored name is split
        ''' at the comma into separate first-name and last-name columns.
        ''' </summary>
        Public Shared Function BuildRNPROutput(ByRef timeCardSummary As System.ComponentModel.BindingList(Of CorporateV10.Data.TCSummaryHoursByPayCodeItem), _
                                                                ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), _
                                                                regionCode As String, _
                                                                ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), _
                                                ByRef paycodesDict As Dictionary(Of Integer, PayCode), _
                                                ByRef outputList As List(Of String), _
                                                ByRef outputDict As Dictionary(Of String, String), _
                                                ByVal employeeKey As String, _
                                                schoolsDict As Dictionary(Of Integer, School), Optional ByVal specialBatch As String = "") As Boolean
            Try
                Dim regionCompanyCode As String = INI_SharedFileHander.RetrieveBaseValue("[ADPCompanyCode]", regionCode.ToLower, iniDictionary).Trim()
                Dim adpExtraHours As Dictionary(Of String, String) = iniDictionary("[ADPExtraHours]")
                'get hour format from ini file
                Dim temporaryString As String = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours3", iniDictionary).Trim()
                If temporaryString.Length > 0 AndAlso Not IsNumeric(temporaryString) Then
                    Throw New System.ArgumentException("Under [ADPFormat], Hours3 must have a numeric value of 0-99")
                End If
                Dim hours3 As Integer
                If temporaryString.Length = 0 Then
                    hours3 = 0
                Else
                    hours3 = Integer.Parse(temporaryString)
                End If
                temporaryString = INI_SharedFileHander.RetrieveBaseValue("[ADPFormat]", "hours4", iniDictionary).Trim()
                If temporaryString.Length > 0 AndAlso Not IsNumeric(temporaryString) Then
                    Throw New System.ArgumentException("Under [ADPFormat], hours4 must have a numeric value of 0-99")
                End If
                Dim hours4 As Integer
                If temporaryString.Length = 0 Then
                    hours4 = 0
                Else
                    hours4 = Integer.Parse(temporaryString)
                End If

                Dim total As DominionRecord
                Dim employeeKeyDict As New Dictionary(Of String, DominionRecord)
                Dim key As String

                'Get SkipDictionary
                Dim employeeSkipDictionary As Dictionary(Of String, String) = Nothing
                If iniDictionary.ContainsKey("[EmployeeSkip]") Then
                    employeeSkipDictionary = iniDictionary("[EmployeeSkip]")
                End If

                ' The skip check runs before grouping, so a skipped person contributes nothing to
                ' any record.
                For Each timeRecord In timeCardSummary

                    If employeeSkipDictionary IsNot Nothing Then
                        If employeeSkipDictionary.ContainsKey(personSsnudfDict(timeRecord.PersonID).Key) Then
                            If String.Compare(employeeSkipDictionary(personSsnudfDict(timeRecord.PersonID).Key).Trim, "True", True) = 0 Then
                                Continue For
                            End If
                        End If
                    End If

                    ' Example key: NAME_17. SchoolID is not part of the key, so rows worked at
                    ' schools 3 and 5 add into the same ST, OT and slot totals.
                    key = String.Format("{0}_{1}", timeRecord.PersonName, timeRecord.PersonID)
                    If employeeKeyDict.ContainsKey(key) Then

                        total = employeeKeyDict(key)
                        FillDominionHours(timeRecord, adpExtraHours, total, paycodesDict, iniDictionary)
                        employeeKeyDict(key) = total
                    Else
                        regionCompanyCode = INI_SharedFileHander.RetrieveBaseValue("[ADPCompanyCode]", regionCode.ToLower, iniDictionary).Trim()
                        employeeKeyDict.Add(key, BuildNewdominionRecord(hours3, hours4, regionCompanyCode, timeRecord.PersonName, personSsnudfDict, timeRecord, employeeKey))
                        total = employeeKeyDict(key)

                        FillDominionHours(timeRecord, adpExtraHours, total, paycodesDict, iniDictionary)
                        employeeKeyDict(key) = total
                    End If
                Next

                Dim record As DominionRecord
                Dim line As String
                Dim lineKey As String

                For Each row In employeeKeyDict
                    record = row.Value
                    Dim hours As String = ""
                    For Each item In row.Value.HoursDict
                        If String.Compare(item.Key, "ST", True) = 0 OrElse
                            String.Compare(item.Key, "OT", True) = 0 Then
                            Continue For
                        End If
                        If String.Compare(item.Value.Code, "none", True) = 0 Then
                            hours += ","
                        Else
                            hours += String.Format(",{0:#0.00}", item.Value.Amount)
                        End If
                    Next
                    lineKey = String.Format("{0,4}{1,10} {2}", schoolsDict(record.PrimarySchool).Code, record.EmplAdp, schoolsDict(record.SecondarySchool).Code)
                    Dim strPrimaryDepartmentCode As String = INI_SharedFileHander.RetrieveBaseValue("[ADPDepartmentCode]", schoolsDict(record.PrimarySchool).Code.ToLower, iniDictionary).Trim()
                    Dim strSecondaryDepartmentCode As String = INI_SharedFileHander.RetrieveBaseValue("[ADPDepartmentCode]", schoolsDict(record.SecondarySchool).Code.ToLower, iniDictionary).Trim()
                    Dim lstEmployeeName(2) As String
                    ' Split replaces the two-element array declared above: for Last,First element
                    ' 0 is Last and element 1 is First, and any space after the comma stays on the
                    ' first name. A name without a comma yields one element, and reading index 1
                    ' throws IndexOutOfRangeException.
                    lstEmployeeName = record.EmpLastFirst.Split(",")

                    ' Layout: employee field, empty, first name, last name, two empty fields, ST,
                    ' OT, empty, then the amount-only extras, so the first extra slot lands in the
                    ' tenth column.
                    line = String.Format("{0},{1},{2},{3},{4},{5},{6},{7},{8}{9}{10}",
                                        record.EmplAdp,
                                        "",
                                        lstEmployeeName(1),
                                        lstEmployeeName(0),
                                        "",
                                        "",
                                         record.HoursDict("ST").Amount.ToString("#0.00"),
                                         record.HoursDict("OT").Amount.ToString("#0.00"),
                                         "",
                                         hours,
                                         Environment.NewLine)
                    outputDict.Add(lineKey, line)
                    outputList.Add(lineKey)
                Next
            Catch ex As Exception
                Throw
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Adds one summary row's hours to a record. A pay code listed in [ADPExtraHours] under its
        ''' lowercased name goes to its configured slot as ST plus OT times the [ADPOTMultiplier]
        ''' factor. Any other pay code adds its ST and OT hours to the record's ST and OT slots
        ''' unchanged.
        ''' </summary>
        Public Shared Sub FillAdpHours(ByRef timeCard As TCSummaryHoursByPayCodeItem, _
                                        ByRef adpExtraHoursDict As Dictionary(Of String, String), _
                                        ByRef record As AdpRecord, _
                                        ByRef paycodesDict As Dictionary(Of Integer, CorporateV10.Data.PayCode), _
                                        ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)))
            ' paycodesDict must contain the row's pay code id; the name is lowercased to match the
            ' [ADPExtraHours] and [ADPOTMultiplier] keys.
            Dim strPayCodeName As String = paycodesDict(timeCard.Paycode).PayCodeName.ToLower
            If adpExtraHoursDict.ContainsKey(strPayCodeName) Then
                ' The value is split on /: part 0 is the slot group (3 or 4), part 1 the slot
                ' number and part 2 the code printed in the file, so 3/1/VAC gives slot Hours31
                ' with code VAC. A fourth part is accepted and ignored; any other part count
                ' throws the ArgumentException below.
                Dim extraHours() As String = Split(adpExtraHoursDict(strPayCodeName), "/")
                If extraHours.GetLength(0) = 3 OrElse extraHours.GetLength(0) = 4 Then
                    ' Only part 0 is trimmed, so 3/ 1/VAC builds the key 'Hours3 1', which no slot
                    ' has, and leads to the Paycode Key Error below.
                    Dim hoursKey As String = String.Format("Hours{0}{1}", extraHours(0).Trim, extraHours(1))
                    Dim multiplyString As String = INI_SharedFileHander.RetrieveBaseValue("[ADPOTMultiplier]", strPayCodeName.ToLower, iniDictionary).Trim
                    Dim multiplier As Decimal = 1
                    If multiplyString.Trim.Length > 0 Then
                        ' A blank multiplier means 1, and a non-numeric one makes Decimal.Parse
                        ' throw FormatException under the current culture. With multiplier 1.5, 8
                        ' ST hours and 2 OT hours add 8 + 3 = 11 to the slot.
                        multiplier = Decimal.Parse(multiplyString)
                    End If
                    Dim hours As Decimal = timeCard.STHours + (timeCard.OTHours * multiplier)
                    Dim adpHours As AdpHoursRecord
                    ' The Try turns a missing slot into an ArgumentException naming the pay code
                    ' and its setting. A slot number beyond hours3 or hours4, or a wrong group
                    ' digit, produces that missing slot.
                    Try
                        adpHours = record.HoursDict(hoursKey)
                    Catch ex As Exception
                        Throw New ArgumentException("Paycode Key Error for " & strPayCodeName & "=" & adpExtraHoursDict(strPayCodeName) & ".  This is normally due to a incorrect [ADPExtraHours] format or incorrect [ADPFormat] setting in the configuration file. ")
                    End Try
                    ' The code is overwritten on every row, so pay codes sharing a slot must name
                    ' the same code, which ValidateAdpExtraHours checks; their hours add up into
                    ' one amount.
                    adpHours.Code = (extraHours(2).Trim)
                    adpHours.Amount += hours
                    ' Writing the slot back keeps the change if AdpHoursRecord is a structure,
                    ' since HoursDict(hoursKey) then returns a copy.
                    record.HoursDict(hoursKey) = adpHours
                Else
                    Throw New ArgumentException(String.Format("[ADPExtraHours] for {0} is not correctly formated.  Please Correct.", strPayCodeName))
                End If
            Else
                ' Ordinary pay codes: ST and OT hours go to the ST and OT slots without any
                ' multiplier.
                Dim adpHours As AdpHoursRecord
                adpHours = record.HoursDict("ST")
                adpHours.Amount += timeCard.STHours
                record.HoursDict("ST") = adpHours
                adpHours = record.HoursDict("OT")
                adpHours.Amount += timeCard.OTHours
                record.HoursDict("OT") = adpHours
            End If
        End Sub

        ''' <summary>
        ''' Same slot rules, multiplier and errors as FillAdpHours, applied to a DominionRecord's
        ''' HoursDict.
        ''' </summary>
        Public Shared Sub FillDominionHours(ByRef timeCard As TCSummaryHoursByPayCodeItem, _
                                        ByRef adpExtraHoursDict As Dictionary(Of String, String), _
                                        ByRef record As DominionRecord, _
                                        ByRef paycodesDict As Dictionary(Of Integer, CorporateV10.Data.PayCode), _
                                        ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)))
            Dim strPayCodeName As String = paycodesDict(timeCard.Paycode).PayCodeName.ToLower
            If adpExtraHoursDict.ContainsKey(strPayCodeName) Then
                Dim extraHours() As String = Split(adpExtraHoursDict(strPayCodeName), "/")
                If extraHours.GetLength(0) = 3 OrElse extraHours.GetLength(0) = 4 Then
                    Dim hoursKey As String = String.Format("Hours{0}{1}", extraHours(0).Trim, extraHours(1))
                    Dim multiplyString As String = INI_SharedFileHander.RetrieveBaseValue("[ADPOTMultiplier]", strPayCodeName.ToLower, iniDictionary).Trim
                    Dim multiplier As Decimal = 1
                    If multiplyString.Trim.Length > 0 Then
                        multiplier = Decimal.Parse(multiplyString)
                    End If
                    Dim hours As Decimal = timeCard.STHours + (timeCard.OTHours * multiplier)
                    Dim adpHours As AdpHoursRecord
                    Try
                        adpHours = record.HoursDict(hoursKey)
                    Catch ex As Exception
                        Throw New ArgumentException("Paycode Key Error for " & strPayCodeName & "=" & adpExtraHoursDict(strPayCodeName) & ".  This is normally due to a incorrect [ADPExtraHours] format or incorrect [ADPFormat] setting in the configuration file. ")
                    End Try
                    adpHours.Code = (extraHours(2).Trim)
                    adpHours.Amount += hours
                    record.HoursDict(hoursKey) = adpHours
                Else
                    Throw New ArgumentException(String.Format("[ADPExtraHours] for {0} is not correctly formated.  Please Correct.", strPayCodeName))
                End If
            Else
                Dim adpHours As AdpHoursRecord
                adpHours = record.HoursDict("ST")
                adpHours.Amount += timeCard.STHours
                record.HoursDict("ST") = adpHours
                adpHours = record.HoursDict("OT")
                adpHours.Amount += timeCard.OTHours
                record.HoursDict("OT") = adpHours
            End If
        End Sub

        ''' <summary>
        ''' Checks [ADPExtraHours] and reports the first problem in a message box. Returns True when
        ''' the section is valid or absent and False otherwise, the reverse sense of the errorDict
        ''' checks. Each value must have exactly three /-separated parts, and two pay codes aimed at
        ''' the same slot must give the same code.
        ''' </summary>
        Public Shared Function ValidateAdpExtraHours(ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String))) As Boolean
            If Not iniDictionary.ContainsKey("[ADPExtraHours]") Then
                Return True
            End If
            ' tempDict maps each slot, written as group/number/, to the first code seen for it.
            Dim tempDict As New Dictionary(Of String, String)
            Dim extraHours() As String
            Dim key As String
            Dim value As String
            ' Entries are read in the section's order, so the first conflict met is the one
            ' reported and the check stops there.
            For Each extraRecord In iniDictionary("[ADPExtraHours]")
                extraHours = Split(extraRecord.Value, "/")
                ' Exactly three parts are required: 3/1/VAC passes, while 3/1 or 3/1/VAC/X shows a
                ' message box and returns False.
                If extraHours.Length <> 3 Then
                    MessageBox.Show(String.Format("[ADPExtraHours] value {0} is not properly formated in the CorporateV10.txt file.", extraRecord.Value), "[ADPExtraHours] Error ", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                    Return False
                End If
                ' The key is the slot with a trailing slash and the value is the code. 3/1/VAC and
                ' 3/1/vac agree because the compare trims and ignores case, while 3/1/VAC and
                ' 3/1/SICK conflict. Parts are not trimmed here, so 3/1 and 3 /1 count as
                ' different slots.
                key = extraHours(0) & "/" & extraHours(1) & "/"
                value = extraHours(2)
                If tempDict.ContainsKey(key) Then
                    If String.Compare(tempDict(key).Trim, value.Trim, True) = 0 Then
                        Continue For
                    End If
                    MessageBox.Show(String.Format("[ADPExtraHours] {0} conflicts with {1} in the CorporateV10.txt file", extraRecord.Value, key & tempDict(key).Trim), "[ADPExtraHours] Error ", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                    Return False
                End If
                tempDict.Add(key, value)
            Next

            Return True
        End Function

        ''' <summary>
        ''' Writes a punch file from raw time records: a header, then for each raw item a punch-in
        ''' line carrying the labor account and a punch-out line with that field empty. Lines are
        ''' grouped by employee key in ascending numeric order.
        ''' </summary>
        Public Shared Function BuildAdpPunchinPunchout(ByRef rawHours As BindingList(Of TimeCardRawDataItem),
                                                       ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                                                       ByRef paycodesDict As Dictionary(Of Integer, PayCode),
                                                       ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key),
                                                       useUdf As Boolean) As StringBuilder

            ' An initial capacity of a million characters only sizes the buffer; StringBuilder
            ' grows past it when needed.
            Dim output As New StringBuilder(1000000)
            ' Header row naming the four columns that every following line fills.
            output.AppendFormat("{0}{1}", "PERSONNUM,DATE,TIME,LABORACCOUNT", Environment.NewLine)

            Dim payCodeName As String
            Dim payCodeValue As String
            Dim personIdKeyDictionary As New Dictionary(Of Integer, List(Of TimeCardRawDataItem))
            Dim personIdKeys As New List(Of Integer)
            Dim personId As Integer

            Dim employeeSkipDictionary As Dictionary(Of String, String) = Nothing
            If iniDictionary.ContainsKey("[EmployeeSkip]") Then
                employeeSkipDictionary = iniDictionary("[EmployeeSkip]")
            End If

            For Each item In rawHours

                If employeeSkipDictionary IsNot Nothing Then
                    ' Here the person's key is trimmed and lowercased before the [EmployeeSkip]
                    ' lookup, whereas the summary builders use it as stored.
                    If employeeSkipDictionary.ContainsKey(personSsnudfDict(item.PersonID).Key.Trim.ToLower) Then
                        If String.Compare(employeeSkipDictionary(personSsnudfDict(item.PersonID).Key.Trim.ToLower).Trim(), "True", True) = 0 Then
                            Continue For
                        End If
                    End If
                End If

                ' The key must parse as an Int32, or Integer.Parse throws FormatException and ends
                ' the build; keys 07 and 7 both parse to 7 and so share one group.
                personId = Integer.Parse(personSsnudfDict(item.PersonID).Key)
                If personIdKeyDictionary.ContainsKey(personId) Then
                    personIdKeyDictionary(personId).Add(item)
                Else
                    Dim list As New List(Of TimeCardRawDataItem)
                    list.Add(item)
                    personIdKeyDictionary.Add(personId, list)
                    ' personIdKeys records each number once, on its first row, so the numbers can
                    ' be sorted apart from the dictionary.
                    personIdKeys.Add(personId)
                End If
            Next

            ' A numeric sort puts key 9 before 12, where a text sort would put 12 first; within
            ' one person, rows keep their input order.
            personIdKeys.Sort()

            For Each personKey In personIdKeys
                Dim list As List(Of TimeCardRawDataItem) = personIdKeyDictionary(personKey)

                For Each item In list
                    ' paycodesDict must hold each row's PayCodeID; the trimmed name is lowercased
                    ' only for the [PayCode] lookup.
                    payCodeName = paycodesDict(item.PayCodeID).PayCodeName.Trim()
                    ' The labor account is the [PayCode] value for the lowercased pay code name,
                    ' upper-cased and trimmed.
                    payCodeValue = INI_SharedFileHander.RetrieveBaseValue("[PayCode]", payCodeName.ToLower, iniDictionary).ToUpper.Trim
                    Dim employeeKey As String = personSsnudfDict(item.PersonID).Key
                    If useUdf Then
                        ' Dates use ToShortDateString, so the current culture sets their form;
                        ' times use 24-hour HH:mm, for example 13:05. The first column is the
                        ' SSN_Key's Key as stored, not the parsed number used for ordering.
                        output.AppendFormat("{0},{1},{2},{3}{4}", employeeKey, item.PunchInDateTimeRound.ToShortDateString, item.PunchInDateTimeRound.ToString("HH:mm"), payCodeValue, Environment.NewLine)
                        output.AppendFormat("{0},{1},{2},{3}{4}", employeeKey, item.PunchOutDateTimeRound.ToShortDateString, item.PunchOutDateTimeRound.ToString("HH:mm"), "", Environment.NewLine)
                    Else
                        output.AppendFormat("{0},{1},{2},{3}{4}", employeeKey, item.PunchInDateTimeRound.ToShortDateString, item.PunchInDateTimeRound.ToString("HH:mm"), payCodeValue, Environment.NewLine)
                        output.AppendFormat("{0},{1},{2},{3}{4}", employeeKey, item.PunchOutDateTimeRound.ToShortDateString, item.PunchOutDateTimeRound.ToString("HH:mm"), "", Environment.NewLine)
                    End If
                Next
            Next

            Return output
        End Function

        ''' <summary>
        ''' Produces one fixed-width line per nonzero hours kind: a row with both ST and OT hours
        ''' gives two lines that differ only in the hours column, and a row with neither gives none.
        ''' The list is sorted before it is returned.
        ''' </summary>
        Public Shared Function BuildPayrollOutputFileForPayChex(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem),
                                                                  ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key),
                                                                  useUdf As Boolean,
                                                                  ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                                                                  schoolsDict As Dictionary(Of Integer, School)) As List(Of String)
            Dim output As New List(Of String)

            For Each item In timeCardSummary
                ' useUdf picks the first column: the SSN_Key's Key right-aligned, or below, the
                ' full SSN left-aligned.
                If useUdf Then
                    If item.STHours > 0 Then
                        ' Column widths: employee 6, blank 25, worked-school code 6, blank 12,
                        ' blank 1, the letter E, pay code 2, blank 9, hours 8. Alignment pads but
                        ' never truncates, so a value longer than its width pushes every later
                        ' column right. Hours of 7.5 print as '    7.50'.
                        output.Add(String.Format("{0,6}{1,25}{2,6}{3,12}{4,1}{5,1}{6,2}{7,9}{8,8}{9}", _
                                                  personSsnudfDict(item.PersonID).Key, _
                                                  "", _
                                                  IIf(item.PrimarySchoolID = item.SchoolID, "", INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", schoolsDict(item.SchoolID).Code.ToLower, iniDictionary).Trim()), _
                                                  "", _
                                                  "", _
                                                  "E", _
                                                  item.SecondaryPayCode, _
                                                  "", _
                                                  FormatNumber(item.STHours, 2), _
                                                  Environment.NewLine))
                    End If
                    If item.OTHours > 0 Then
                        output.Add(String.Format("{0,6}{1,25}{2,6}{3,12}{4,1}{5,1}{6,2}{7,9}{8,8}{9}", _
                                                 personSsnudfDict(item.PersonID).Key, _
                                                 "", _
                                                 IIf(item.PrimarySchoolID = item.SchoolID, "", INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", schoolsDict(item.SchoolID).Code.ToLower, iniDictionary).Trim()), _
                                                 "", _
                                                 "", _
                                                 "E", _
                                                 item.SecondaryPayCode, _
                                                 "", _
                                                 FormatNumber(item.OTHours, 2), _
                                                 Environment.NewLine))
                    End If
                Else

                    If item.STHours > 0 Then
                        ' Without useUdf the SSN fills the first column, left-aligned in 6
                        ' characters instead of right-aligned.
                        output.Add(String.Format("{0,-6}{1,25}{2,-6}{3,12}{4,1}{5,1}{6,2}{7,9}{8,8}{9}", _
                                                 personSsnudfDict(item.PersonID).SSN, _
                                                 "", _
                                                 IIf(item.PrimarySchoolID = item.SchoolID, "", INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", schoolsDict(item.SchoolID).Code.ToLower, iniDictionary).Trim()), _
                                                 "", _
                                                 "", _
                                                 "E", _
                                                 item.SecondaryPayCode, _
                                                 "", _
                                                 FormatNumber(item.STHours, 2), _
                                                 Environment.NewLine))
                    End If
                    If item.OTHours > 0 Then
                        output.Add(String.Format("{0,-6}{1,25}{2,-6}{3,12}{4,1}{5,1}{6,2}{7,9}{8,8}{9}", _
                                                 personSsnudfDict(item.PersonID).SSN, _
                                                 "", _
                                                 IIf(item.PrimarySchoolID = item.SchoolID, "", INI_SharedFileHander.RetrieveBaseValue("[SchoolCode]", schoolsDict(item.SchoolID).Code.ToLower, iniDictionary).Trim()), _
                                                 "", _
                                                 "", _
                                                 "E", _
                                                 item.SecondaryPayCode, _
                                                 "", _
                                                 FormatNumber(item.OTHours, 2), _
                                                 Environment.NewLine))
                    End If
                End If
            Next

            ' List.Sort with no comparer uses the current culture's string ordering, so lines
            ' group by their leading employee field; each entry already ends with a newline.
            output.Sort()

            Return output
        End Function

        ''' <summary>
        ''' Applies the same one-line-per-nonzero-hours rule as BuildPayrollOutputFileForPayChex,
        ''' but the lines are comma-separated and carry the caller's companyCode. The employee
        ''' column is always the SSN_Key's Key.
        ''' </summary>
        Public Shared Function BuildPayrollOutputFileForPayChexForCsv(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem),
                                                                      ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key),
                                                                      useUdf As Boolean,
                                                                      ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                                                                      schoolsDict As Dictionary(Of Integer, School),
                                                                      companyCode As String) As List(Of String)
            Dim output As New List(Of String)

            For Each item In timeCardSummary
                If item.STHours > 0 Then
                    ' Sixteen fields: company, key, two empty, pay code, two empty, hours, then
                    ' eight empty fields. For company C1, key 1234, pay code 01 and 8 hours the
                    ' line is C1,1234,,,01,,,8.00,,,,,,,, followed by a newline.
                    output.Add(String.Format("{0},{1},,,{2},,,{3},,,,,,,,{4}",
                                             companyCode,
                                             personSsnudfDict(item.PersonID).Key,
                                             item.SecondaryPayCode,
                                             FormatNumber(item.STHours, 2),
                                             Environment.NewLine))
                End If
                If item.OTHours > 0 Then
                    output.Add(String.Format("{0},{1},,,{2},,,{3},,,,,,,,{4}",
                                             companyCode,
                                             personSsnudfDict(item.PersonID).Key,
                                             item.SecondaryPayCode,
                                             FormatNumber(item.OTHours, 2),
                                             Environment.NewLine))

                End If
            Next

            output.Sort()

            Return output
        End Function

        ''' <summary>
        ''' Uses the same hours rule as BuildPayrollOutputFileForPayChexForCsv, but picks each row's
        ''' company code from [SchoolCodeMapping] by its home school's code, and each line carries
        ''' more trailing empty fields. Rows whose school is unknown or unmapped are left out and
        ''' logged in payrollErrorDict. A caller must therefore check that dictionary to know
        ''' whether the list is complete.
        ''' </summary>
        Public Shared Function BuildPayrollFullOutputFileForPayChexForCsv(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem),
                                                              ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key),
                                                              useUdf As Boolean,
                                                              ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)),
                                                              schoolsDict As Dictionary(Of Integer, School),
                                                              ByRef payrollErrorDict As Dictionary(Of PayrollError, List(Of String))) As List(Of String)
            Dim output As New List(Of String)
            ' The company lookup uses this freshly loaded list of all schools rather than the
            ' schoolsDict argument.
            Dim schoolDict As Dictionary(Of Integer, School) = Schools.LoadSchoolDetailsAllSchoolsDictionay()


            For Each item In timeCardSummary
                Dim strCompanyCode As String
                ' A home school missing from the full list is logged under Issue_Other with the
                ' school id in the school column, and the row is left out.
                If Not schoolDict.ContainsKey(item.PrimarySchoolID) Then
                    RecordPayrollError(PayrollError.Issue_Other, item.PrimarySchoolID.ToString, item.PersonName, $"School ID {item.PrimarySchoolID.ToString} is not a valid school ID", payrollErrorDict)
                    Continue For
                End If

                ' The mapped code is trimmed and lowercased, so a mapping of C1 prints as c1.
                strCompanyCode = INI_SharedFileHander.RetrieveBaseValue("[SchoolCodeMapping]", schoolDict(item.PrimarySchoolID).Code.ToLower, iniDictionary).Trim.ToLower
                ' An empty mapping is logged the same way and the row is left out.
                If String.IsNullOrEmpty(strCompanyCode) Then
                    RecordPayrollError(PayrollError.Issue_Other, item.PrimarySchoolID.ToString, item.PersonName, $"School Code {schoolDict(item.PrimarySchoolID).Code} is not mapped in CorporateV10.txt", payrollErrorDict)
                    Continue For
                End If
                If item.STHours > 0 Then
                    output.Add(String.Format("{0},{1},,,{2},,,{3},,,,,,,,,,,,,,,,,,,,,,,,,,,,,{4}", strCompanyCode, personSsnudfDict(item.PersonID).Key, item.SecondaryPayCode, FormatNumber(item.STHours, 2), Environment.NewLine))
                End If
                If item.OTHours > 0 Then
                    output.Add(String.Format("{0},{1},,,{2},,,{3},,,,,,,,,,,,,,,,,,,,,,,,,,,,,{4}", strCompanyCode, personSsnudfDict(item.PersonID).Key, item.SecondaryPayCode, FormatNumber(item.OTHours, 2), Environment.NewLine))
                End If
            Next

            output.Sort()

            Return output
        End Function

        ''' <summary>
        ''' Pre-creates an empty list for every PayrollError value, so every category is present
        ''' even when no error of that kind is recorded.
        ''' </summary>
        Public Shared Function CreateNewPayrollErrorDictionary() As Dictionary(Of PayrollError, List(Of String))
            Dim result As New Dictionary(Of PayrollError, List(Of String))

            For Each errorKey As PayrollError In [Enum].GetValues(GetType(PayrollError))
                result.Add(errorKey, New List(Of String))
            Next

            Return result
        End Function

        ''' <summary>
        ''' Reads a comma-separated verify file into importSsnKeyDictionary, SSN to key, and returns
        ''' True if it found a repeated SSN or key. Problems are recorded under Issue_Verify_File,
        ''' and reading continues to the end. Entries already in the caller's dictionary count as
        ''' earlier lines.
        ''' </summary>
        Public Shared Function LoadKeyPayrollImportFromCommaBasedVerifyFile(importSsnKeyDictionary As Dictionary(Of String, String),
                                                                            filePath As String,
                                                                            errorDict As Dictionary(Of PayrollError, List(Of String)),
                                                                            employeeKey As String) As Boolean
            Dim hasError As Boolean
            Dim ssn As String
            Dim key As String
            Dim crlf As New System.Text.RegularExpressions.Regex("\s+")
            Dim lstKey As New List(Of String)

            Using readFile As New System.IO.StreamReader(filePath)
                Try
                    Do While readFile.Peek <> -1
                        ' Every run of whitespace, tabs included, becomes one space before
                        ' splitting on commas, so the line 'A ,  B' gives the fields 'A ' and '
                        ' B'. Lines with fewer than two fields are ignored, and fields past the
                        ' second are not read.
                        Dim lst() As String = Split(crlf.Replace(readFile.ReadLine, " "), ",")
                        If lst.Length > 1 Then
                            ' The SSN field is stored untrimmed, so a space beside it in the file
                            ' becomes part of the key that ValidateUdfFileData looks up.
                            ssn = lst(0)
                            key = lst(1)
                            ' On a repeated SSN the first key is kept and the later line only logs
                            ' an error; the SSN and key go into the school and name columns of the
                            ' error line.
                            If importSsnKeyDictionary.ContainsKey(ssn) Then
                                hasError = True
                                RecordPayrollError(PayrollError.Issue_Verify_File, ssn, key, String.Format("The SSN {0} is duplicated in CorporateV10.txt file.", ssn), errorDict)
                            Else
                                importSsnKeyDictionary.Add(ssn, key)
                            End If
                            ' Keys are compared trimmed and case-sensitively, separately from the
                            ' SSN check, so one line can log both errors.
                            If lstKey.Contains(key.Trim()) Then
                                hasError = True
                                RecordPayrollError(PayrollError.Issue_Verify_File, ssn, key, String.Format("{0} {1} is duplicated in CorporateV10.txt file.", employeeKey, key), errorDict)
                            Else
                                lstKey.Add(key.Trim)
                            End If
                        End If
                    Loop
                Catch ex As Exception
                    Throw
                Finally
                    readFile.Close()
                End Try
            End Using

            Return hasError
        End Function

        ''' <summary>
        ''' Builds one SSN_Key per PersonID seen in the raw records, taken from that person's first
        ''' record. The full SSN comes from the confidential data and the key from the
        ''' identification data, each trimmed, or empty when the person has none. The builders index
        ''' this map, so it should be built from the same rows they will read.
        ''' </summary>
        Public Shared Function LoadPersonIdPersonIdToSsnKeyStructureDict(ByRef rawHours As System.ComponentModel.BindingList(Of CorporateV10.Data.TimeCardRawDataItem)) As Dictionary(Of Integer, SSN_Key)

            ' Both person tables are loaded in full on every call, then read only for PersonIDs
            ' that occur in rawHours.
            Dim personConfidentialDictByPersonId As Dictionary(Of Integer, PersonConfidential) = PersonConfidentials.LoadPersonConfidentialsDictionary()
            Dim personIdentificationDictByPersonId As Dictionary(Of Integer, String) = PersonIndentificationCollection.LoadPersonConfidentialsDictionary()

            Dim result As New Dictionary(Of Integer, SSN_Key)
            Dim ssn As String
            Dim key As String
            For Each timeRecord In rawHours
                ' Later records of the same person are passed over, so the name and home school
                ' come from that person's first record.
                If Not result.ContainsKey(timeRecord.PersonID) Then
                    If personConfidentialDictByPersonId.ContainsKey(timeRecord.PersonID) Then
                        ssn = personConfidentialDictByPersonId(timeRecord.PersonID).FullSSN.Trim
                    Else
                        ssn = ""
                    End If
                    If personIdentificationDictByPersonId.ContainsKey(timeRecord.PersonID) Then
                        key = personIdentificationDictByPersonId(timeRecord.PersonID).Trim
                    Else
                        key = ""
                    End If
                    result.Add(timeRecord.PersonID, New SSN_Key(ssn, key, timeRecord.EmployeeName, timeRecord.PrimarySchoolID))
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Same as the raw-record overload, but over summary rows, taking the name from PersonName;
        ''' 997 is only the initial capacity.
        ''' </summary>
        Public Shared Function LoadPersonIdPersonIdToSsnKeyStructureDict(ByRef timeCardSummary As System.ComponentModel.BindingList(Of CorporateV10.Data.TCSummaryHoursByPayCodeItem)) As Dictionary(Of Integer, SSN_Key)

            Dim personConfidentialDictByPersonId As Dictionary(Of Integer, PersonConfidential) = PersonConfidentials.LoadPersonConfidentialsDictionary()
            Dim personIdentificationDictByPersonId As Dictionary(Of Integer, String) = PersonIndentificationCollection.LoadPersonConfidentialsDictionary()

            Dim result As New Dictionary(Of Integer, SSN_Key)(997)
            Dim ssn As String
            Dim key As String
            For Each timeRecord In timeCardSummary
                If Not result.ContainsKey(timeRecord.PersonID) Then
                    If personConfidentialDictByPersonId.ContainsKey(timeRecord.PersonID) Then
                        ssn = personConfidentialDictByPersonId(timeRecord.PersonID).FullSSN.Trim
                    Else
                        ssn = ""
                    End If
                    If personIdentificationDictByPersonId.ContainsKey(timeRecord.PersonID) Then
                        key = personIdentificationDictByPersonId(timeRecord.PersonID).Trim
                    Else
                        key = ""
                    End If
                    result.Add(timeRecord.PersonID, New SSN_Key(ssn, key, timeRecord.PersonName, timeRecord.PrimarySchoolID))
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Works like LoadPersonIdPersonIdToSsnKeyStructureDict, except that the key is the
        ''' person's UDF value for employeeKey from PayrollUDFCollection.
        ''' </summary>
        Public Shared Function LoadPersonIdSsnUdfStructureDict(employeeKey As String, ByVal timeCardSummary As System.ComponentModel.BindingList(Of CorporateV10.Data.TCSummaryHoursByPayCodeItem)) As Dictionary(Of Integer, SSN_Key)

            Dim personConfidentialDictByPersonId As Dictionary(Of Integer, PersonConfidential) = PersonConfidentials.LoadPersonConfidentialsDictionary()
            Dim personIdUdfDictByPersonId As Dictionary(Of Integer, String) = PayrollUDFCollection.GetPersonUDFDictionary(employeeKey)

            Dim result As New Dictionary(Of Integer, SSN_Key)(997)
            Dim ssn As String
            Dim key As String
            For Each timeRecord In timeCardSummary
                If Not result.ContainsKey(timeRecord.PersonID) Then
                    If personConfidentialDictByPersonId.ContainsKey(timeRecord.PersonID) Then
                        ssn = personConfidentialDictByPersonId(timeRecord.PersonID).FullSSN.Trim
                    Else
                        ssn = ""
                    End If
                    If personIdUdfDictByPersonId.ContainsKey(timeRecord.PersonID) Then
                        key = personIdUdfDictByPersonId(timeRecord.PersonID).Trim
                    Else
                        key = ""
                    End If
                    result.Add(timeRecord.PersonID, New SSN_Key(ssn, key, timeRecord.PersonName, timeRecord.PrimarySchoolID))
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Raw-record form of LoadPersonIdSsnUdfStructureDict, taking the name from EmployeeName.
        ''' </summary>
        Public Shared Function LoadPersonIdSsnUdfStructureDict(employeeKey As String, ByRef rawHours As System.ComponentModel.BindingList(Of CorporateV10.Data.TimeCardRawDataItem)) As Dictionary(Of Integer, SSN_Key)

            Dim personConfidentialDictByPersonId As Dictionary(Of Integer, PersonConfidential) = PersonConfidentials.LoadPersonConfidentialsDictionary()
            Dim personIdUdfDictByPersonId As Dictionary(Of Integer, String) = PayrollUDFCollection.GetPersonUDFDictionary(employeeKey)

            Dim result As New Dictionary(Of Integer, SSN_Key)
            Dim ssn As String
            Dim key As String
            For Each timeRecord In rawHours
                If Not result.ContainsKey(timeRecord.PersonID) Then
                    If personConfidentialDictByPersonId.ContainsKey(timeRecord.PersonID) Then
                        ssn = personConfidentialDictByPersonId(timeRecord.PersonID).FullSSN.Trim
                    Else
                        ssn = ""
                    End If
                    If personIdUdfDictByPersonId.ContainsKey(timeRecord.PersonID) Then
                        key = personIdUdfDictByPersonId(timeRecord.PersonID).Trim
                    Else
                        key = ""
                    End If
                    result.Add(timeRecord.PersonID, New SSN_Key(ssn, key, timeRecord.EmployeeName, timeRecord.PrimarySchoolID))
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Maps each non-blank full SSN to the distinct PersonIDs that carry it, in first-seen
        ''' order; a list with more than one id shows several people sharing an SSN. The SSN is used
        ''' untrimmed as the key.
        ''' </summary>
        Public Shared Function LoadPersonIdListDictionaryBySsn(ByVal personConfidentialDictByPersonId As Dictionary(Of Integer, PersonConfidential), _
                                                               ByVal timeCardSummary As System.ComponentModel.BindingList(Of CorporateV10.Data.TCSummaryHoursByPayCodeItem)) As Dictionary(Of String, List(Of Integer))

            Dim dict As New Dictionary(Of String, List(Of Integer))

            For Each item In timeCardSummary
                Dim key As String
                Dim personId As Integer
                If personConfidentialDictByPersonId.ContainsKey(item.PersonID) AndAlso _
                  Not String.IsNullOrEmpty(personConfidentialDictByPersonId(item.PersonID).FullSSN) AndAlso _
                  personConfidentialDictByPersonId(item.PersonID).FullSSN.Trim.Length > 0 Then

                    key = personConfidentialDictByPersonId(item.PersonID).FullSSN
                    personId = item.PersonID

                    ' The linear scan keeps a PersonID from being listed twice when the same
                    ' person has several summary rows.
                    Dim foundPersonId As Boolean = False
                    If dict.ContainsKey(key) Then
                        For Each ssnPersonId In dict(key)
                            If ssnPersonId = personId Then
                                foundPersonId = True
                                Exit For
                            End If
                        Next
                        If Not foundPersonId Then
                            dict(key).Add(personId)
                        End If
                    Else
                        Dim newList As New List(Of Integer)
                        newList.Add(personId)
                        dict.Add(key, newList)
                    End If
                End If
            Next
            Return dict
        End Function

        ''' <summary>
        ''' Fills personIdUdfDictionary for the caller from the UDF data for employeeKey. Returns
        ''' full SSN to UDF value for people present in both sources.
        ''' </summary>
        Public Shared Function LoadSsnudfDictionary(employeeKey As String, _
                                        ByRef personIdUdfDictionary As Dictionary(Of Integer, String), _
                                        ByVal timeCardSummary As System.ComponentModel.BindingList(Of CorporateV10.Data.TCSummaryHoursByPayCodeItem), _
                                        ByVal personConfidentialDictByPersonId As Dictionary(Of Integer, PersonConfidential)) As Dictionary(Of String, String)

            Dim result As New Dictionary(Of String, String)
            ' The ByRef parameter is assigned a new dictionary, so the caller's variable ends up
            ' referring to the loaded UDF map, replacing whatever it referred to before.
            personIdUdfDictionary = PayrollUDFCollection.GetPersonUDFDictionary(employeeKey)
            Dim udfKey As String
            For Each item In timeCardSummary
                If personConfidentialDictByPersonId.ContainsKey(item.PersonID) AndAlso _
                    personIdUdfDictionary.ContainsKey(item.PersonID) Then

                    ' The SSN is used exactly as stored, untrimmed, and the first person found for
                    ' an SSN sets its UDF.
                    If Not result.ContainsKey(personConfidentialDictByPersonId(item.PersonID).FullSSN) Then
                        udfKey = personIdUdfDictionary(item.PersonID)
                        result.Add(personConfidentialDictByPersonId(item.PersonID).FullSSN, udfKey)
                    End If
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Writes the collected errors to a file through FileHelper.SaveErrorFile first and only
        ''' then shows msg in a modal box titled Payroll Run Aborted, so the file exists by the time
        ''' the user reads the message.
        ''' </summary>
        Public Shared Sub OutputErrorInformation(payrollErrorDict As Dictionary(Of PayrollError, List(Of String)),
                                                 extractFilePath As String,
                                                 msg As String)

            FileHelper.SaveErrorFile(payrollErrorDict, extractFilePath)
            MessageBox.Show(msg, "Payroll Run Aborted", MessageBoxButtons.OK, MessageBoxIcon.Hand)

        End Sub

        ''' <summary>
        ''' Adds one formatted line under errorKey unless the identical line is already there, so
        ''' checks that run once per time-card row report each person once per message. A missing
        ''' category is created on first use. With school AB, name NAME and note Missing UDF, the
        ''' line is AB plus three spaces, a tab, NAME padded to 20, a tab, then Missing UDF.
        ''' </summary>
        Public Shared Sub RecordPayrollError(ByVal errorKey As PayrollError,
                                            ByVal schoolCode As String,
                                            ByVal personName As String,
                                            ByVal note As String,
                                            ByRef errorDict As Dictionary(Of PayrollError, List(Of String)))

            If errorDict.ContainsKey(errorKey) Then
                ' Passing vbTab as argument 3 fills the {3} separators in ErrorOutputFormat; the
                ' note is trimmed, and a blank note leaves the last column empty.
                Dim msg As String = String.Format(ErrorOutputFormat, schoolCode, personName, If(note.Trim.Length > 0, note.Trim, ""), vbTab)
                If Not errorDict(errorKey).Contains(msg) Then
                    errorDict(errorKey).Add(msg)
                End If
            Else
                Dim lst As New List(Of String)
                lst.Add(String.Format(ErrorOutputFormat, schoolCode, personName, If(note.Trim.Length > 0, note.Trim, ""), vbTab))
                errorDict.Add(errorKey, lst)
            End If
        End Sub

        ''' <summary>
        ''' Removes summary rows whose pay code is flagged True, in any case, under [PayCodeSkip],
        ''' whose entries are keyed by the lowercased, trimmed pay code name. Without that section
        ''' nothing changes.
        ''' </summary>
        Public Shared Sub RemoveTimeCardsWithSkipFlagsInIni(ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), _
                                                    ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)))

            If iniDictionary.ContainsKey("[PayCodeSkip]") Then
                Dim paycodesDict As Dictionary(Of Integer, PayCode) = Paycodes.LoadPayCodeDictionary
                Dim skipDict As Dictionary(Of String, String) = iniDictionary("[PayCodeSkip]")
                Dim skipPayCodeIdList As New List(Of Integer)

                ' The ids to drop are collected from pay code names first, so the row loop only
                ' compares ids.
                For Each payCodeSet In paycodesDict
                    If skipDict.ContainsKey(payCodeSet.Value.PayCodeName.ToLower.Trim) Then
                        If String.Compare(skipDict(payCodeSet.Value.PayCodeName.ToLower.Trim), "True", True) = 0 Then
                            skipPayCodeIdList.Add(payCodeSet.Value.PayCodeId)
                        End If
                    End If
                Next

                ' Walking from the last index down leaves the indices still to visit unchanged
                ' when an item is removed.
                For i = timeCardSummary.Count - 1 To 0 Step -1
                    Dim timeRecord = timeCardSummary(i)
                    If skipPayCodeIdList.Contains(timeRecord.Paycode) Then
                        timeCardSummary.Remove(timeRecord)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Marks TCSummaryHoursByPayCodeItems that have employee's to remove in them.
        ''' The proper place to make sure the employee's UDF is correct. 
        ''' </summary>
        ''' <param name="timeCardSummary"></param>
        ''' <param name="zalnevelPersonSsnKeyDict"></param>
        ''' <param name="iniDictionary"></param>
        ''' <remarks></remarks>
        Public Shared Sub MarkRecordsForEmployeeSkip(ByVal timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), _
                                                    ByVal zalnevelPersonSsnKeyDict As Dictionary(Of Integer, SSN_Key), _
                                                     ByVal iniDictionary As Dictionary(Of String, _
                                                     Dictionary(Of String, String)))

            If iniDictionary.ContainsKey("[EmployeeSkip]") Then
                Dim employeeSkipDict As Dictionary(Of String, String) = iniDictionary("[EmployeeSkip]")
                ' An empty [EmployeeSkip] section marks nothing.
                If employeeSkipDict IsNot Nothing AndAlso employeeSkipDict.Count > 0 Then
                    Dim listOfEmployeesToSkipUdfLowercased As New List(Of String)
                    For Each key In employeeSkipDict.Keys
                        ' Keys starting with ; are comment lines and are passed over; the value
                        ' must equal true ignoring case, with no trimming, so 'True ' does not
                        ' count.
                        If Not key.StartsWith(";") AndAlso employeeSkipDict(key).ToLower.Equals("true") Then
                            listOfEmployeesToSkipUdfLowercased.Add(key)
                        End If
                    Next
                    For Each skipEmployeeUdf In listOfEmployeesToSkipUdfLowercased
                        For Each item In timeCardSummary
                            If zalnevelPersonSsnKeyDict.ContainsKey(item.PersonID) Then
                                ' Only the person's key is lowercased here, so a skip entry
                                ' matches only if its key is already lowercase. Every row of a
                                ' matched person gets EmployeeSkip set, and rows are flagged, not
                                ' removed.
                                If zalnevelPersonSsnKeyDict(item.PersonID).Key.ToLower.Equals(skipEmployeeUdf) Then
                                    item.EmployeeSkip = True
                                End If
                            End If
                        Next
                    Next

                End If
            End If
        End Sub

        ''' <summary>
        ''' Same filter as the [PayCodeSkip] one, for a section named by the caller. Section names
        ''' in iniDictionary keep their brackets, as every lookup in this class shows, so
        ''' iniSectionName must include them.
        ''' </summary>
        Public Shared Sub RemoveTimeCardsWithSkipFlagsInCustonSkipSection(ByVal iniSectionName As String, _
                                            ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), _
                                            ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)))
            If iniDictionary.ContainsKey(iniSectionName) Then

                Dim paycodesDict As Dictionary(Of Integer, PayCode) = Paycodes.LoadPayCodeDictionary
                Dim skipDict As Dictionary(Of String, String) = iniDictionary(iniSectionName)
                Dim skipPayCodeIdList As New List(Of Integer)

                For Each payCodeSet In paycodesDict
                    If skipDict.ContainsKey(payCodeSet.Value.PayCodeName.ToLower.Trim) Then
                        If String.Compare(skipDict(payCodeSet.Value.PayCodeName.ToLower.Trim), "True", True) = 0 Then
                            skipPayCodeIdList.Add(payCodeSet.Value.PayCodeId)
                        End If
                    End If
                Next

                For i = timeCardSummary.Count - 1 To 0 Step -1
                    Dim timeRecord = timeCardSummary(i)
                    If skipPayCodeIdList.Contains(timeRecord.Paycode) Then
                        timeCardSummary.Remove(timeRecord)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Raw-record form of the [PayCodeSkip] filter, comparing each row's PayCodeID.
        ''' </summary>
        Public Shared Sub RemoveTimeCardsWithSkipFlagsInIni(ByRef rawHours As System.ComponentModel.BindingList(Of CorporateV10.Data.TimeCardRawDataItem), _
                                                            ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)))

            If iniDictionary.ContainsKey("[PayCodeSkip]") Then
                Dim paycodesDict As Dictionary(Of Integer, PayCode) = Paycodes.LoadPayCodeDictionary
                Dim skipDict As Dictionary(Of String, String) = iniDictionary("[PayCodeSkip]")
                Dim skipPayCodeIdList As New List(Of Integer)

                For Each payCodeSet In paycodesDict
                    If skipDict.ContainsKey(payCodeSet.Value.PayCodeName.ToLower.Trim) Then
                        If String.Compare(skipDict(payCodeSet.Value.PayCodeName.ToLower.Trim), "True", True) = 0 Then
                            skipPayCodeIdList.Add(payCodeSet.Value.PayCodeId)
                        End If
                    End If
                Next

                For i = rawHours.Count - 1 To 0 Step -1
                    Dim timeRecord = rawHours(i)
                    If skipPayCodeIdList.Contains(timeRecord.PayCodeID) Then
                        rawHours.Remove(timeRecord)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Reports every person whose SSN is blank and every person whose trimmed SSN is shared
        ''' with another, including the first holder; returns True if any was found. With three
        ''' people where two share an SSN and the third has none, three lines are recorded.
        ''' schoolsDict must hold each SSN_Key's SchoolId.
        ''' </summary>
        Public Shared Function ValidateZalnevelPersonIdSsnKeyStructureDictForSsnErrors(ByRef personIdSsnudfStructureDict As Dictionary(Of Integer, SSN_Key), _
                                                                                      ByRef schoolsDict As Dictionary(Of Integer, School), _
                                                                                      ByRef errorDict As Dictionary(Of PayrollError, List(Of String))) As Boolean

            Dim hasError As Boolean
            Dim foundSsnNumbers As New List(Of String)
            Dim duplicateSsnNumbersDict As New Dictionary(Of String, List(Of SSN_Key))
            Dim ssnData As List(Of SSN_Key)

            For Each item In personIdSsnudfStructureDict
                If item.Value.SSN.Trim.Length = 0 Then
                    ' A blank SSN is reported and left out of the duplicate count.
                    RecordPayrollError(PayrollError.Issue_With_Social_Secuity_Number, schoolsDict(item.Value.SchoolId).Code, item.Value.Name, "Zalnevel SS Number is Blank", errorDict)
                    hasError = True
                Else
                    ' duplicateSsnNumbersDict collects everyone per SSN, and only lists longer
                    ' than one are reported in the second loop, so a single holder is never
                    ' flagged.
                    If foundSsnNumbers.Contains(item.Value.SSN.Trim) Then
                        duplicateSsnNumbersDict(item.Value.SSN.Trim).Add(item.Value)
                        hasError = True
                    Else
                        foundSsnNumbers.Add(item.Value.SSN.Trim)
                        ssnData = New List(Of SSN_Key)
                        ssnData.Add(item.Value)
                        duplicateSsnNumbersDict.Add(item.Value.SSN.Trim, ssnData)
                    End If
                End If
            Next

            For Each item In duplicateSsnNumbersDict
                If item.Value.Count > 1 Then
                    For Each item2 In item.Value
                        ' The nested interpolation yields 'Duplicate Zalnevel SS Number (' plus
                        ' the trimmed SSN plus ')'.
                        RecordPayrollError(PayrollError.Issue_With_Social_Secuity_Number, schoolsDict(item2.SchoolId).Code, item2.Name, $"{$"Duplicate Zalnevel SS Number ({item2.SSN.Trim}"})", errorDict)
                        hasError = True
                    Next
                End If
            Next

            Return hasError
        End Function


        ''' <summary>
        ''' Checks each person's key for employeeKey: blank, longer than maxSize characters after
        ''' trimming, or held in the same trimmed form by more than one person, in which case all
        ''' holders are reported. Returns True if any problem was recorded. The duplicate compare is
        ''' case-sensitive.
        ''' </summary>
        Public Shared Function ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey As String,
                                                                                      personIdSsnudfStructureDict As Dictionary(Of Integer, SSN_Key),
                                                                                      ByRef schoolsDict As Dictionary(Of Integer, School),
                                                                                      ByRef errorDict As Dictionary(Of PayrollError, List(Of String)),
                                                                                      Optional maxSize As Integer = 1000) As Boolean
            Dim hasError As Boolean
            Dim foundSsnNumbers As New List(Of String)
            Dim duplicateSsnNumbersDict As New Dictionary(Of String, List(Of SSN_Key))
            Dim ssnData As List(Of SSN_Key)

            For Each item In personIdSsnudfStructureDict
                If item.Value.Key.Trim.Length = 0 Then
                    RecordPayrollError(PayrollError.Issue_With_Social_Secuity_Number, schoolsDict(item.Value.SchoolId).Code, item.Value.Name, $"Zalnevel {employeeKey} is Blank", errorDict)
                    hasError = True
                ElseIf item.Value.Key.Trim.Length > maxSize Then
                    RecordPayrollError(PayrollError.Issue_With_Social_Secuity_Number, schoolsDict(item.Value.SchoolId).Code, item.Value.Name, String.Format("Zalnevel {0}({1}) is greater then the maximum allowed size of {2} characters", employeeKey, item.Value.Key.Trim, maxSize), errorDict)
                    hasError = True
                Else
                    ' The first holder is stored when first seen, so it is reported too once a
                    ' second holder appears.
                    If foundSsnNumbers.Contains(item.Value.Key.Trim) Then
                        duplicateSsnNumbersDict(item.Value.Key.Trim).Add(item.Value)
                        hasError = True
                    Else
                        foundSsnNumbers.Add(item.Value.Key.Trim)
                        ssnData = New List(Of SSN_Key)
                        ssnData.Add(item.Value)
                        duplicateSsnNumbersDict.Add(item.Value.Key.Trim, ssnData)
                    End If
                End If
            Next

            ' Every holder of a repeated key is reported, each with its own school and name.
            For Each item In duplicateSsnNumbersDict
                If item.Value.Count > 1 Then
                    For Each item2 In item.Value
                        RecordPayrollError(PayrollError.Issue_With_Social_Secuity_Number, schoolsDict(item2.SchoolId).Code, item2.Name, $"{String.Format("Duplicate Zalnevel " & employeeKey & " {0}", item2.Key.Trim())}", errorDict)
                        hasError = True
                    Next
                End If
            Next

            Return hasError

        End Function

        ''' <summary>
        ''' Same checks as ValidateZalnevelPersonIdSsnKeyStructureDictForKeyErrors, except that
        ''' duplicates are counted per key and home school: K1 at schools 3 and 5 gives K1_3 and
        ''' K1_5 and passes, while two people with K1 at school 3 are both reported.
        ''' </summary>
        Public Shared Function ValidateADP4ZalnevelPersonIdSsnKeyStructureDictForKeyErrors(employeeKey As String,
                                                                                      personIdSsnudfStructureDict As Dictionary(Of Integer, SSN_Key),
                                                                                      ByRef schoolsDict As Dictionary(Of Integer, School),
                                                                                      ByRef errorDict As Dictionary(Of PayrollError, List(Of String)),
                                                                                      Optional maxSize As Integer = 1000) As Boolean
            Dim hasError As Boolean
            Dim foundSsnNumbers As New List(Of String)
            Dim duplicateSsnNumbersDict As New Dictionary(Of String, List(Of SSN_Key))
            Dim ssnData As List(Of SSN_Key)

            For Each item In personIdSsnudfStructureDict
                If item.Value.Key.Trim.Length = 0 Then
                    RecordPayrollError(PayrollError.Issue_With_Social_Secuity_Number, schoolsDict(item.Value.SchoolId).Code, item.Value.Name, $"Zalnevel {employeeKey} is Blank", errorDict)
                    hasError = True
                ElseIf item.Value.Key.Trim.Length > maxSize Then
                    RecordPayrollError(PayrollError.Issue_With_Social_Secuity_Number, schoolsDict(item.Value.SchoolId).Code, item.Value.Name, String.Format("Zalnevel {0}({1}) is greater then the maximum allowed size of {2} characters", employeeKey, item.Value.Key.Trim, maxSize), errorDict)
                    hasError = True
                Else
                    ' Key and home school id are joined with an underscore, so K1 at school 3
                    ' becomes K1_3.
                    If foundSsnNumbers.Contains(item.Value.Key.Trim & "_" & item.Value.SchoolId) Then
                        duplicateSsnNumbersDict(item.Value.Key.Trim & "_" & item.Value.SchoolId).Add(item.Value)
                        hasError = True
                    Else
                        foundSsnNumbers.Add(item.Value.Key.Trim & "_" & item.Value.SchoolId)
                        ssnData = New List(Of SSN_Key)
                        ssnData.Add(item.Value)
                        duplicateSsnNumbersDict.Add(item.Value.Key.Trim & "_" & item.Value.SchoolId, ssnData)
                    End If
                End If
            Next

            For Each item In duplicateSsnNumbersDict
                If item.Value.Count > 1 Then
                    For Each item2 In item.Value
                        RecordPayrollError(PayrollError.Issue_With_Social_Secuity_Number, schoolsDict(item2.SchoolId).Code, item2.Name, $"{String.Format("Duplicate Zalnevel " & employeeKey & " {0}", item2.Key.Trim())}", errorDict)
                        hasError = True
                    Next
                End If
            Next

            Return hasError

        End Function

        ''' <summary>
        ''' Applies the same rules as ValidateADP4ZalnevelPersonIdSsnKeyStructureDictForKeyErrors: a
        ''' key may repeat across home schools but not within one.
        ''' </summary>
        Public Shared Function ValidateZalnevelPersonIdSsnKeyStructureDictForSchoolSpecificKeyErrors(employeeKey As String,
                                                                                                    personIdSsnudfStructureDict As Dictionary(Of Integer, SSN_Key),
                                                                                                    ByRef schoolsDict As Dictionary(Of Integer, School),
                                                                                                    ByRef errorDict As Dictionary(Of PayrollError, List(Of String)),
                                                                                                    Optional maxSize As Integer = 1000) As Boolean
            Dim hasError As Boolean
            Dim foundSsnNumbers As New List(Of String)
            Dim duplicateSsnNumbersDict As New Dictionary(Of String, List(Of SSN_Key))
            Dim ssnData As List(Of SSN_Key)

            For Each item In personIdSsnudfStructureDict
                If item.Value.Key.Trim.Length = 0 Then
                    RecordPayrollError(PayrollError.Issue_With_Social_Secuity_Number, schoolsDict(item.Value.SchoolId).Code, item.Value.Name, $"Zalnevel {employeeKey} is Blank", errorDict)
                    hasError = True
                ElseIf item.Value.Key.Trim.Length > maxSize Then
                    RecordPayrollError(PayrollError.Issue_With_Social_Secuity_Number, schoolsDict(item.Value.SchoolId).Code, item.Value.Name, String.Format("Zalnevel {0}({1}) is greater then the maximum allowed size of {2} characters", employeeKey, item.Value.Key.Trim, maxSize), errorDict)
                    hasError = True
                Else
                    If foundSsnNumbers.Contains(item.Value.Key.Trim & "_" & item.Value.SchoolId) Then
                        duplicateSsnNumbersDict(item.Value.Key.Trim & "_" & item.Value.SchoolId).Add(item.Value)
                        hasError = True
                    Else
                        foundSsnNumbers.Add(item.Value.Key.Trim & "_" & item.Value.SchoolId)
                        ssnData = New List(Of SSN_Key)
                        ssnData.Add(item.Value)
                        duplicateSsnNumbersDict.Add(item.Value.Key.Trim & "_" & item.Value.SchoolId, ssnData)
                    End If
                End If
            Next

            For Each item In duplicateSsnNumbersDict
                If item.Value.Count > 1 Then
                    For Each item2 In item.Value
                        RecordPayrollError(PayrollError.Issue_With_Social_Secuity_Number, schoolsDict(item2.SchoolId).Code, item2.Name, $"{String.Format("Duplicate Zalnevel " & employeeKey & " {0}", item2.Key.Trim())}", errorDict)
                        hasError = True
                    Next
                End If
            Next

            Return hasError

        End Function


        ''' <summary>
        ''' Compares each person's key with the verify-file key recorded for their SSN and returns
        ''' True on a mismatch, an SSN missing from the file, or a verify key shared between SSNs.
        ''' People with an empty SSN or key are passed over silently. The loop runs once per raw
        ''' record, and RecordPayrollError's duplicate filter keeps each message single.
        ''' </summary>
        Public Shared Function ValidateUdfFileData(ByVal employeeKey As String, _
                                                   ByRef rawHours As BindingList(Of TimeCardRawDataItem), _
                                                   ByRef importSsnKeyDictionary As Dictionary(Of String, String), _
                                                   ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key), _
                                                   ByRef schoolsDict As Dictionary(Of Integer, School), _
                                                   ByRef errorDict As Dictionary(Of PayrollError, List(Of String)), _
                                                   Optional ByVal centerSsnSeparator As String = "-") As Boolean

            ' The word none, in any case, means the SSN's dashes are removed; any other value
            ' replaces each dash. With none, AAA-BB-CCCC becomes AAABBCCCC, and with the default
            ' dash it stays unchanged.
            If String.Compare(centerSsnSeparator, "none", True) = 0 Then
                centerSsnSeparator = ""
            End If

            ' Maps each verify-file key already matched to the SSN that first used it.
            Dim usedKeyDict As New Dictionary(Of String, String)
            Dim ssn As String
            Dim zalnevelSSN As String
            Dim key As String
            Dim verifyKey As String
            Dim hasError As Boolean = False

            For Each timeRecord In rawHours

                Dim personData As SSN_Key
                If personSsnudfDict.ContainsKey(timeRecord.PersonID) Then

                    ' Rows whose person is absent from personSsnudfDict are passed over without an
                    ' error.
                    personData = personSsnudfDict(timeRecord.PersonID)
                    ssn = personData.SSN
                    key = personData.Key

                    If ssn.Length = 0 Or key.Length = 0 Then
                        Continue For
                    End If

                    zalnevelSSN = Replace(personData.SSN, "-", centerSsnSeparator)

                    If ssn.Length Then
                        ' An SSN missing from the verify file ends that row's checks after one
                        ' error.
                        If Not importSsnKeyDictionary.ContainsKey(zalnevelSSN) Then
                            RecordPayrollError(PayrollError.Issue_With_UDF_Key, _
                                               schoolsDict(timeRecord.SchoolID).Code, _
                                               timeRecord.EmployeeName, _
                                               String.Format("Zalnevel SS Number {0} not in Verify File", zalnevelSSN), _
                                               errorDict)
                            hasError = True
                            Continue For
                        End If
                        ' The verify key is trimmed here, while the person's key is compared as
                        ' stored.
                        verifyKey = importSsnKeyDictionary(zalnevelSSN).Trim
                        ' The same SSN coming back on later rows passes; a different SSN with the
                        ' same verify key is reported and skips the mismatch test below.
                        If usedKeyDict.ContainsKey(verifyKey) Then
                            If String.Compare(usedKeyDict(verifyKey), zalnevelSSN, True) <> 0 Then
                                RecordPayrollError(PayrollError.Issue_With_UDF_Key, _
                                                   schoolsDict(timeRecord.SchoolID).Code, _
                                                   timeRecord.EmployeeName, _
                                                   String.Format("Duplicate UDF in Verify {0}", verifyKey), _
                                                   errorDict)
                                hasError = True
                                Continue For
                            End If
                        Else
                            usedKeyDict.Add(verifyKey, zalnevelSSN)
                        End If

                        ' The final test ignores case, so keys K1 and k1 agree and only a real
                        ' difference is reported as a mismatch.
                        If Not String.IsNullOrEmpty(key) AndAlso _
                                           Not String.IsNullOrEmpty(verifyKey) AndAlso _
                                           String.Compare(key, verifyKey, True) <> 0 Then
                            hasError = True
                            RecordPayrollError(PayrollError.Issue_With_UDF_Key, _
                                               schoolsDict(timeRecord.SchoolID).Code, _
                                               timeRecord.EmployeeName, _
                                               String.Format("Mismatch {0} Zalnevel: {1} Verify File: {2}  ", employeeKey, key, verifyKey), _
                                               errorDict)
                        End If
                    End If
                End If

            Next

            Return hasError
        End Function

        ''' <summary>
        ''' Summary-row form of the check above, naming people by PersonName instead of
        ''' EmployeeName.
        ''' </summary>
        Public Shared Function ValidateUdfFileData(ByVal employeeKey As String,
                                                   ByRef timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem),
                                                   ByRef importSsnKeyDictionary As Dictionary(Of String, String),
                                                   ByRef personSsnudfDict As Dictionary(Of Integer, SSN_Key),
                                                   ByRef schoolsDict As Dictionary(Of Integer, School),
                                                   ByRef errorDict As Dictionary(Of PayrollError, List(Of String)),
                                                   Optional ByVal centerSsnSeparator As String = "-") As Boolean

            If String.Compare(centerSsnSeparator, "none", True) = 0 Then
                centerSsnSeparator = ""
            End If

            Dim usedKeyDict As New Dictionary(Of String, String)
            Dim ssn As String
            Dim zalnevelSSN As String
            Dim key As String
            Dim verifyKey As String
            Dim hasError As Boolean = False

            For Each timeRecord In timeCardSummary

                Dim personData As SSN_Key
                If personSsnudfDict.ContainsKey(timeRecord.PersonID) Then

                    personData = personSsnudfDict(timeRecord.PersonID)
                    ssn = personData.SSN
                    key = personData.Key

                    If ssn.Length = 0 Or key.Length = 0 Then
                        Continue For
                    End If

                    zalnevelSSN = Replace(personData.SSN, "-", centerSsnSeparator)

                    If ssn.Length Then
                        If Not importSsnKeyDictionary.ContainsKey(zalnevelSSN) Then
                            RecordPayrollError(PayrollError.Issue_With_UDF_Key, _
                                               schoolsDict(timeRecord.SchoolID).Code, _
                                               timeRecord.PersonName, _
                                               String.Format("Zalnevel SS Number {0} not in Verify File", zalnevelSSN), _
                                               errorDict)
                            hasError = True
                            Continue For
                        End If
                        verifyKey = importSsnKeyDictionary(zalnevelSSN).Trim
                        If usedKeyDict.ContainsKey(verifyKey) Then
                            If String.Compare(usedKeyDict(verifyKey), zalnevelSSN, True) <> 0 Then
                                RecordPayrollError(PayrollError.Issue_With_UDF_Key, _
                                                   schoolsDict(timeRecord.SchoolID).Code, _
                                                   timeRecord.PersonName, _
                                                   String.Format("Duplicate UDF in Verify {0}", verifyKey), _
                                                   errorDict)
                                hasError = True
                                Continue For
                            End If
                        Else
                            usedKeyDict.Add(verifyKey, zalnevelSSN)
                        End If

                        If Not String.IsNullOrEmpty(key) AndAlso _
                                           Not String.IsNullOrEmpty(verifyKey) AndAlso _
                                           String.Compare(key, verifyKey, True) <> 0 Then
                            hasError = True
                            RecordPayrollError(PayrollError.Issue_With_UDF_Key, _
                                               schoolsDict(timeRecord.SchoolID).Code, _
                                               timeRecord.PersonName, _
                                               String.Format("Mismatch {0} Zalnevel: {1} Verify File: {2}  ", employeeKey, key, verifyKey), _
                                               errorDict)
                        End If
                    End If
                End If

            Next

            Return hasError
        End Function

        ''' <summary>
        ''' Checks the UDF map against the summary: a row whose person has no UDF entry is reported
        ''' as missing, and a UDF value held by a second PersonID is reported on that second
        ''' person's rows. Returns True if anything was recorded.
        ''' </summary>
        Public Shared Function ValidateUdfZalnevel(ByVal timeCardSummary As BindingList(Of TCSummaryHoursByPayCodeItem), _
                                                  ByRef personIdUdfDictionary As Dictionary(Of Integer, String), _
                                                  ByRef schoolsDict As Dictionary(Of Integer, School), _
                                                  ByRef errorDict As Dictionary(Of PayrollError, List(Of String))) As Boolean

            Dim hasError As Boolean = False
            Dim udfKey As String
            Dim usedUdfKey As New Dictionary(Of String, Integer)

            For Each item In timeCardSummary
                If personIdUdfDictionary.ContainsKey(item.PersonID) Then
                    udfKey = personIdUdfDictionary(item.PersonID).ToLower
                    ' Values are compared lowercased, so ABC and abc count as the same UDF; a
                    ' PersonID meeting its own value again on a later row is fine.
                    If usedUdfKey.ContainsKey(udfKey) Then
                        If usedUdfKey(udfKey) <> item.PersonID Then
                            RecordPayrollError(PayrollError.Issue_With_UDF_Key, _
                                                schoolsDict(item.SchoolID).Code, _
                                                item.PersonName, _
                                                String.Format("Duplicated UDF in Zalnevel  ({0})", udfKey), _
                                                errorDict)
                            hasError = True
                        End If
                    Else
                        usedUdfKey.Add(udfKey, item.PersonID)
                    End If

                Else
                    ' A person without a UDF is reported on each of their rows, but
                    ' RecordPayrollError keeps only one identical line.
                    RecordPayrollError(PayrollError.Issue_With_UDF_Key, _
                                        schoolsDict(item.SchoolID).Code, _
                                        item.PersonName, _
                                        "Missing UDF in Zalnevel", _
                                        errorDict)
                    hasError = True
                End If
            Next

            Return hasError
        End Function

    End Class


End Namespace
