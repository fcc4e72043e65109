' Builds time-card hour summaries by folding raw time-card records into nested dictionaries, keyed
' by person, then by department, work area or school, then by pay code or a composite string key.
' The nested results are then flattened into BindingLists. Most public loaders fetch raw records
' through TimeCardRawDataItems for a region or a list of schools, then either call one of the two
' dictionary builders or aggregate inline. In most paths only straight and overtime hours are
' summed, and the other fields come from the first record that opened a bucket. The primary-school
' report takes the work-area loader's output and merges it again under a coarser key.
Imports System.ComponentModel

Namespace Data.Collections
''' <summary>
''' Holds only shared functions and no state, so each call builds its dictionaries and lists from
''' scratch.
''' </summary>
Public Class TimeCardsPersonsSummaries

    ''' <summary>
    ''' Groups records by person, then department, then pay code, and sums STHours and OTHours into
    ''' one TCSummaryHoursByPayCodeItem per leaf. Example: two in-range rows for person 5,
    ''' department 3, pay code 1 with 4 and 3 straight hours end as one item with STHours 7. The
    ''' first row that opens a leaf supplies every other field, including rates, salary hours and
    ''' PunchInDateTime. An empty list yields an empty dictionary.
    ''' </summary>
    Public Shared Function Load_PR_TC_PersonSummaryListByPersonIDDepartID(ByVal workList As BindingList(Of TimeCardRawDataItem), ByVal startDate As DateTime, ByVal enddate As DateTime) As Dictionary(Of Integer, TCPersonSummary)
        Dim pOutput As New Dictionary(Of Integer, TCPersonSummary) ' # PERSON | DEPARTMENT

        For Each r In workList
            ' Keeps only rows whose rounded punch-in date lies between startDate and enddate
            ' inclusive. Times of day are dropped on both sides, so a punch at any hour on enddate
            ' still counts.
            If r.PunchInDateTimeRound.Date < startDate.Date Or r.PunchInDateTimeRound.Date > enddate.Date Then
                Continue For
            End If


            ' Three cases follow: known person and department, known person only, and new person.
            ' Each case creates the missing path before adding, so no key is added twice.
            If pOutput.ContainsKey(r.PersonID) Then ' # PERSON
                With pOutput(r.PersonID)
                    If .DeptOrWorkAreaDictionary.ContainsKey(r.DepartmentID) Then ' # DEPT Hours
                        If .DeptOrWorkAreaDictionary(r.DepartmentID).ContainsKey(r.PayCodeID) Then  ' # PAYCODE
                            ' Existing leaf: only straight and overtime hours accumulate; the
                            ' salary hour figures are not added.
                            With .DeptOrWorkAreaDictionary(r.DepartmentID)(r.PayCodeID) ' ALL
                                .STHours += r.STHours
                                .OTHours += r.OTHours
                            End With
                        Else
                            ' The first row for this pay code under an existing department creates
                            ' the leaf, and its values become the starting totals.
                            Dim workHours As New TCSummaryHoursByPayCodeItem(r.PersonID, r.SchoolID, r.EmployeeSchoolID, r.EmployeeName, r.DepartmentID, r.PayCodeID, r.STHours, r.OTHours, r.PrimarySchoolID, r.WorkAreaID, r.Strate, r.Otrate, r.HalfOTRate, r.STHours_Salary, r.HOTHours_Salary, r.FOTHours_Salary, r.IsSalariedNonExempt, r.ContractHours, r.PunchInDateTime)
                            .DeptOrWorkAreaDictionary(r.DepartmentID).Add(r.PayCodeID, workHours)
                        End If
                    Else
                        ' The first row for this department gets a new pay-code dictionary holding
                        ' the row, which is then attached under DepartmentID.
                        Dim workHours As New TCSummaryHoursByPayCodeItem(r.PersonID, r.SchoolID, r.EmployeeSchoolID, r.EmployeeName, r.DepartmentID, r.PayCodeID, r.STHours, r.OTHours, r.PrimarySchoolID, r.WorkAreaID, r.Strate, r.Otrate, r.HalfOTRate, r.STHours_Salary, r.HOTHours_Salary, r.FOTHours_Salary, r.IsSalariedNonExempt, r.ContractHours, r.PunchInDateTime)
                        Dim wList As New Dictionary(Of Integer, TCSummaryHoursByPayCodeItem)
                        wList.Add(r.PayCodeID, workHours)
                        .DeptOrWorkAreaDictionary.Add(r.DepartmentID, wList)
                    End If
                End With
            Else
                ' The first row for this person builds the whole person, department, pay code
                ' chain in one go, naming the summary after this row's EmployeeName.
                Dim p As New TCPersonSummary(r.PersonID, r.EmployeeName)

                Dim workHours As New TCSummaryHoursByPayCodeItem(r.PersonID, r.SchoolID, r.EmployeeSchoolID, r.EmployeeName, r.DepartmentID, r.PayCodeID, r.STHours, r.OTHours, r.PrimarySchoolID, r.WorkAreaID, r.Strate, r.Otrate, r.HalfOTRate, r.STHours_Salary, r.HOTHours_Salary, r.FOTHours_Salary, r.IsSalariedNonExempt, r.ContractHours, r.PunchInDateTime)
                Dim wList As New Dictionary(Of Integer, TCSummaryHoursByPayCodeItem)
                wList.Add(r.PayCodeID, workHours)
                p.DeptOrWorkAreaDictionary.Add(r.DepartmentID, wList)
                pOutput.Add(r.PersonID, p)
            End If
        Next

        Return pOutput

    End Function


    ''' <summary>
    ''' Uses the same algorithm as the department builder, but the middle level is keyed by
    ''' WorkAreaID and stored in the same DeptOrWorkAreaDictionary property, so callers must know
    ''' which builder filled it. Rows for one person and pay code in two departments but the same
    ''' work area merge here, while the department builder keeps them apart; the DepartmentID kept
    ''' is the first row's.
    ''' </summary>
    Public Shared Function Load_PR_TC_PersonSummaryListByPersonIDWorkAreaID(ByVal workList As BindingList(Of TimeCardRawDataItem), ByVal startDate As DateTime, ByVal enddate As DateTime) As Dictionary(Of Integer, TCPersonSummary)
        Dim pOutput As New Dictionary(Of Integer, TCPersonSummary) ' # PERSON | WORK AREA

        For Each r In workList
            If r.PunchInDateTimeRound.Date < startDate.Date Or r.PunchInDateTimeRound.Date > enddate.Date Then
                Continue For
            End If
            If pOutput.ContainsKey(r.PersonID) Then ' # PERSON
                With pOutput(r.PersonID)
                    ' Work area replaces department as the second key; the leaf still records the
                    ' DepartmentID of its first row.
                    If .DeptOrWorkAreaDictionary.ContainsKey(r.WorkAreaID) Then ' # WORK AREA Hours
                        If .DeptOrWorkAreaDictionary(r.WorkAreaID).ContainsKey(r.PayCodeID) Then  ' # PAYCODE
                            With .DeptOrWorkAreaDictionary(r.WorkAreaID)(r.PayCodeID) ' ALL
                                .STHours += r.STHours
                                .OTHours += r.OTHours
                            End With
                        Else
                            Dim workHours As New TCSummaryHoursByPayCodeItem(r.PersonID, r.SchoolID, r.EmployeeSchoolID, r.EmployeeName, r.DepartmentID, r.PayCodeID, r.STHours, r.OTHours, r.PrimarySchoolID, r.WorkAreaID, r.Strate, r.Otrate, r.HalfOTRate, r.STHours_Salary, r.HOTHours_Salary, r.FOTHours_Salary, r.IsSalariedNonExempt, r.ContractHours, r.PunchInDateTime)
                            .DeptOrWorkAreaDictionary(r.WorkAreaID).Add(r.PayCodeID, workHours)
                        End If
                    Else
                        Dim workHours As New TCSummaryHoursByPayCodeItem(r.PersonID, r.SchoolID, r.EmployeeSchoolID, r.EmployeeName, r.DepartmentID, r.PayCodeID, r.STHours, r.OTHours, r.PrimarySchoolID, r.WorkAreaID, r.Strate, r.Otrate, r.HalfOTRate, r.STHours_Salary, r.HOTHours_Salary, r.FOTHours_Salary, r.IsSalariedNonExempt, r.ContractHours, r.PunchInDateTime)
                        Dim wList As New Dictionary(Of Integer, TCSummaryHoursByPayCodeItem)
                        wList.Add(r.PayCodeID, workHours)
                        .DeptOrWorkAreaDictionary.Add(r.WorkAreaID, wList)
                    End If
                End With
            Else
                Dim p As New TCPersonSummary(r.PersonID, r.EmployeeName)

                Dim workHours As New TCSummaryHoursByPayCodeItem(r.PersonID, r.SchoolID, r.EmployeeSchoolID, r.EmployeeName, r.DepartmentID, r.PayCodeID, r.STHours, r.OTHours, r.PrimarySchoolID, r.WorkAreaID, r.Strate, r.Otrate, r.HalfOTRate, r.STHours_Salary, r.HOTHours_Salary, r.FOTHours_Salary, r.IsSalariedNonExempt, r.ContractHours, r.PunchInDateTime)
                Dim wList As New Dictionary(Of Integer, TCSummaryHoursByPayCodeItem)
                wList.Add(r.PayCodeID, workHours)
                p.DeptOrWorkAreaDictionary.Add(r.WorkAreaID, wList)
                pOutput.Add(r.PersonID, p)
            End If
        Next

        Return pOutput

    End Function


    ''' <summary>
    ''' Flattens the department builder's result for one region into one row per person, department
    ''' and pay code. The raw load and the builder receive the same period, and the builder's date
    ''' filter drops any returned record whose rounded punch-in falls outside it.
    ''' </summary>
    Public Shared Function Load_PR_TC_PersonSummaryListEmployeeByDepartment(ByVal region As Integer, ByVal payPeriodStartDate As Date, ByVal payPeriodEnddate As Date) As BindingList(Of TCSummaryHoursByPayCodeItem)
        ' The "0" and 0 arguments pass unchanged to the loader, and their effect is decided there.
        Dim raw As BindingList(Of TimeCardRawDataItem) = TimeCardRawDataItems.LoadTCRawDataByRegionID(region, "0", payPeriodStartDate, payPeriodEnddate, 0)
        Dim output As New BindingList(Of TCSummaryHoursByPayCodeItem)

        Dim pDic As Dictionary(Of Integer, TCPersonSummary) = Load_PR_TC_PersonSummaryListByPersonIDDepartID(raw, payPeriodStartDate, payPeriodEnddate)
        ' Three nested loops walk person, department and pay code. Each leaf object is added as is
        ' rather than copied, so the returned rows are the same objects the builder summed into.
        For Each p In pDic
            Dim workDicts As Dictionary(Of Integer, Dictionary(Of Integer, TCSummaryHoursByPayCodeItem)) = p.Value.DeptOrWorkAreaDictionary
            For Each w In workDicts.Values
                For Each pc In w
                    output.Add(pc.Value)
                Next
            Next
        Next

        Return output

    End Function
    ''' <summary>
    ''' Matches the region variant except that raw records come from the given school IDs; the same
    ''' department grouping and flattening apply.
    ''' </summary>
    Public Shared Function Load_PR_TC_PersonSummaryListEmployeeByDepartmentSchoolID(ByVal schools As List(Of Integer), ByVal payPeriodStartDate As Date, ByVal payPeriodEnddate As Date) As BindingList(Of TCSummaryHoursByPayCodeItem)
        Dim raw As BindingList(Of TimeCardRawDataItem) = TimeCardRawDataItems.LoadTCRawDataBySchoolIDs(schools, "0", payPeriodStartDate, payPeriodEnddate, 0)
        Dim output As New BindingList(Of TCSummaryHoursByPayCodeItem)

        Dim pDic As Dictionary(Of Integer, TCPersonSummary) = Load_PR_TC_PersonSummaryListByPersonIDDepartID(raw, payPeriodStartDate, payPeriodEnddate)
        For Each p In pDic
            Dim workDicts As Dictionary(Of Integer, Dictionary(Of Integer, TCSummaryHoursByPayCodeItem)) = p.Value.DeptOrWorkAreaDictionary
            For Each w In workDicts.Values
                For Each pc In w
                    output.Add(pc.Value)
                Next
            Next
        Next

        Return output

    End Function
    ''' <summary>
    ''' Region variant that groups by work area instead of department, giving one row per person,
    ''' work area and pay code. Its output feeds the primary-school report further down.
    ''' </summary>
    Public Shared Function Load_PR_TC_PersonSummaryListEmployeeByWorkArea(ByVal region As Integer, ByVal payPeriodStartDate As Date, ByVal payPeriodEnddate As Date) As BindingList(Of TCSummaryHoursByPayCodeItem)
        Dim raw As BindingList(Of TimeCardRawDataItem) = TimeCardRawDataItems.LoadTCRawDataByRegionID(region, "0", payPeriodStartDate, payPeriodEnddate, 0)
        Dim output As New BindingList(Of TCSummaryHoursByPayCodeItem)

        Dim pDic As Dictionary(Of Integer, TCPersonSummary) = Load_PR_TC_PersonSummaryListByPersonIDWorkAreaID(raw, payPeriodStartDate, payPeriodEnddate)
        For Each p In pDic
            Dim workDicts As Dictionary(Of Integer, Dictionary(Of Integer, TCSummaryHoursByPayCodeItem)) = p.Value.DeptOrWorkAreaDictionary
            For Each w In workDicts.Values
                For Each pc In w
                    output.Add(pc.Value)
                Next
            Next
        Next

        Return output

    End Function
    ''' <summary>
    ''' Aggregates inline without the shared builders, using the second dictionary type: person,
    ''' then SchoolID, then a string key of school, work area and pay code. The leaves are
    ''' TCSummaryByHoursByPayCodeItem objects, which are copied field by field into
    ''' TCSummaryHoursByPayCodeItem rows at the end.
    ''' </summary>
    Public Shared Function Load_PR_TC_PersonSummaryListByWorkAreaPayCode(ByVal region As Integer, ByVal payPeriodStartDate As Date, ByVal payPeriodEnddate As Date) As BindingList(Of TCSummaryHoursByPayCodeItem)
        Dim Raw As BindingList(Of TimeCardRawDataItem) = TimeCardRawDataItems.LoadTCRawDataByRegionID(region, "0", payPeriodStartDate, payPeriodEnddate, 0)
        Dim pDic As New Dictionary(Of Integer, TCPersonSummaryByPaycodeWorkArea)
        Dim pStr As String
        For Each r In Raw
            ' Applies the inclusive date window on the rounded punch-in as a positive test instead
            ' of a Continue For.
            If r.PunchInDateTimeRound.Date >= payPeriodStartDate.Date And r.PunchInDateTimeRound.Date <= payPeriodEnddate.Date Then
                ' Example: school 12, work area 4 and pay code 7 give "12_4_7". The underscores
                ' keep 1 and 23 apart from 12 and 3. SchoolID is repeated in the key even though
                ' it is also the outer key.
                pStr = String.Format("{0}_{1}_{2}", r.SchoolID, r.WorkAreaID, r.PayCodeID)
                If pDic.ContainsKey(r.PersonID) Then
                    With pDic(r.PersonID)
                        If .DeptDictionary.ContainsKey(r.SchoolID) Then  ' # School
                            If .DeptDictionary(r.SchoolID).ContainsKey(pStr) Then  ' # WorkArea | PAYCODE
                                With .DeptDictionary(r.SchoolID)(pStr) ' ALL
                                    .STHours += r.STHours
                                    .OTHours += r.OTHours
                                End With
                            Else
                                ' The two zeros fill the constructor slots between OTHours and
                                ' PrimarySchoolID; no values from the row are passed for them.
                                .DeptDictionary(r.SchoolID).Add(pStr, New TCSummaryByHoursByPayCodeItem(r.PersonID, r.SchoolID, r.EmployeeSchoolID, r.EmployeeName, r.DepartmentID, r.PayCodeID,
                                                                                                        r.STHours, r.OTHours, 0, 0, r.PrimarySchoolID, r.WorkAreaID))
                            End If
                        Else
                            Dim newHour As New TCSummaryByHoursByPayCodeItem(r.PersonID, r.SchoolID, r.EmployeeSchoolID, r.EmployeeName, r.DepartmentID, r.PayCodeID, r.STHours, r.OTHours, 0, 0, r.PrimarySchoolID, r.WorkAreaID)
                            Dim strs As New Dictionary(Of String, TCSummaryByHoursByPayCodeItem)
                            strs.Add(pStr, newHour)
                            .DeptDictionary.Add(r.SchoolID, strs)

                        End If
                    End With
                Else
                    Dim p As New TCPersonSummaryByPaycodeWorkArea(r.PersonID, r.EmployeeName)
                    Dim newHour As New TCSummaryByHoursByPayCodeItem(r.PersonID, r.SchoolID, r.EmployeeSchoolID, r.EmployeeName, r.DepartmentID, r.PayCodeID, r.STHours, r.OTHours, 0, 0, r.PrimarySchoolID, r.WorkAreaID)
                    Dim strs As New Dictionary(Of String, TCSummaryByHoursByPayCodeItem)
                    strs.Add(pStr, newHour)
                    p.DeptDictionary.Add(r.SchoolID, strs)
                    pDic.Add(r.PersonID, p)
                End If
            End If
        Next
        ' Second pass: flattens the person, school and composite-key leaves into new row objects.
        Dim output As New BindingList(Of TCSummaryHoursByPayCodeItem)
        For Each p In pDic
            For Each w In p.Value.DeptDictionary.Values
                For Each pc In w
                    ' Only ten fields are copied. Rates, salary hours, contract hours and dates
                    ' are not set here, so they keep whatever the parameterless constructor gives
                    ' them. WorkAreaID maps to the WorkArea property.
                    Dim pcItem As New TCSummaryHoursByPayCodeItem
                    pcItem.PersonID = pc.Value.PersonID
                    pcItem.EmployeeSchoolID = pc.Value.EmployeeSchoolID
                    pcItem.DepartmentID = pc.Value.DepartmentID
                    pcItem.PersonName = pc.Value.PersonName
                    pcItem.PrimarySchoolID = pc.Value.PrimarySchoolID
                    pcItem.SchoolID = pc.Value.SchoolID
                    pcItem.Paycode = pc.Value.Paycode
                    pcItem.OTHours = pc.Value.OTHours
                    pcItem.STHours = pc.Value.STHours
                    pcItem.WorkArea = pc.Value.WorkAreaID
                    output.Add(pcItem)
                Next
            Next
        Next
        Return output
    End Function
    ''' <summary>
    ''' Same shape as the work-area pay-code report, but the leaf key is school and pay code only.
    ''' Rows from different work areas and departments at one school therefore fold into one total,
    ''' which keeps the first row's WorkAreaID and DepartmentID.
    ''' </summary>
    Public Shared Function Load_PR_TC_PersonSummaryListByPayCode(ByVal region As Integer, ByVal payPeriodStartDate As Date, ByVal payPeriodEnddate As Date) As BindingList(Of TCSummaryHoursByPayCodeItem)
        Dim Raw As BindingList(Of TimeCardRawDataItem) = TimeCardRawDataItems.LoadTCRawDataByRegionID(region, "0", payPeriodStartDate, payPeriodEnddate, 0)
        Dim pDic As New Dictionary(Of Integer, TCPersonSummaryByPaycodeWorkArea)
        Dim pStr As String
        For Each r In Raw
            If r.PunchInDateTimeRound.Date >= payPeriodStartDate.Date And r.PunchInDateTimeRound.Date <= payPeriodEnddate.Date Then
                ' Example: school 12 and pay code 7 give "12_7".
                pStr = String.Format("{0}_{1}", r.SchoolID, r.PayCodeID)
                If pDic.ContainsKey(r.PersonID) Then
                    With pDic(r.PersonID)
                        If .DeptDictionary.ContainsKey(r.SchoolID) Then  ' # School
                            If .DeptDictionary(r.SchoolID).ContainsKey(pStr) Then  ' # PAYCODE
                                With .DeptDictionary(r.SchoolID)(pStr) ' ALL
                                    .STHours += r.STHours
                                    .OTHours += r.OTHours
                                End With
                            Else
                                .DeptDictionary(r.SchoolID).Add(pStr, New TCSummaryByHoursByPayCodeItem(r.PersonID, r.SchoolID, r.EmployeeSchoolID, r.EmployeeName, r.DepartmentID, r.PayCodeID,
                                                                                                        r.STHours, r.OTHours, 0, 0, r.PrimarySchoolID, r.WorkAreaID))
                            End If
                        Else
                            Dim newHour As New TCSummaryByHoursByPayCodeItem(r.PersonID, r.SchoolID, r.EmployeeSchoolID, r.EmployeeName, r.DepartmentID, r.PayCodeID, r.STHours, r.OTHours, 0, 0, r.PrimarySchoolID, r.WorkAreaID)
                            Dim strs As New Dictionary(Of String, TCSummaryByHoursByPayCodeItem)
                            strs.Add(pStr, newHour)
                            .DeptDictionary.Add(r.SchoolID, strs)

                        End If
                    End With
                Else
                    Dim p As New TCPersonSummaryByPaycodeWorkArea(r.PersonID, r.EmployeeName)
                    Dim newHour As New TCSummaryByHoursByPayCodeItem(r.PersonID, r.SchoolID, r.EmployeeSchoolID, r.EmployeeName, r.DepartmentID, r.PayCodeID, r.STHours, r.OTHours, 0, 0, r.PrimarySchoolID, r.WorkAreaID)
                    Dim strs As New Dictionary(Of String, TCSummaryByHoursByPayCodeItem)
                    strs.Add(pStr, newHour)
                    p.DeptDictionary.Add(r.SchoolID, strs)
                    pDic.Add(r.PersonID, p)
                End If
            End If
        Next
        Dim output As New BindingList(Of TCSummaryHoursByPayCodeItem)
        For Each p In pDic
            For Each w In p.Value.DeptDictionary.Values
                For Each pc In w
                    Dim pcItem As New TCSummaryHoursByPayCodeItem
                    pcItem.PersonID = pc.Value.PersonID
                    pcItem.EmployeeSchoolID = pc.Value.EmployeeSchoolID
                    pcItem.DepartmentID = pc.Value.DepartmentID
                    pcItem.PersonName = pc.Value.PersonName
                    pcItem.PrimarySchoolID = pc.Value.PrimarySchoolID
                    pcItem.SchoolID = pc.Value.SchoolID
                    pcItem.Paycode = pc.Value.Paycode
                    pcItem.OTHours = pc.Value.OTHours
                    pcItem.STHours = pc.Value.STHours
                    pcItem.WorkArea = pc.Value.WorkAreaID
                    output.Add(pcItem)
                Next
            Next
        Next
        Return output
    End Function
    ''' <summary>
    ''' Same algorithm, but DepartmentID is the middle key instead of SchoolID, and the leaf key
    ''' combines school, department and pay code.
    ''' </summary>
    Public Shared Function Load_PR_TC_PersonSummaryListByDepartmentPayCode(ByVal region As Integer, ByVal payPeriodStartDate As Date, ByVal payPeriodEnddate As Date) As BindingList(Of TCSummaryHoursByPayCodeItem)
        Dim Raw As BindingList(Of TimeCardRawDataItem) = TimeCardRawDataItems.LoadTCRawDataByRegionID(region, "0", payPeriodStartDate, payPeriodEnddate, 0)
        Dim pDic As New Dictionary(Of Integer, TCPersonSummaryByPaycodeWorkArea)
        Dim pStr As String
        For Each r In Raw
            If r.PunchInDateTimeRound.Date >= payPeriodStartDate.Date And r.PunchInDateTimeRound.Date <= payPeriodEnddate.Date Then
                ' Including SchoolID keeps one department's hours at two schools in separate
                ' totals, such as "12_3_7" and "15_3_7".
                pStr = String.Format("{0}_{1}_{2}", r.SchoolID, r.DepartmentID, r.PayCodeID)
                If pDic.ContainsKey(r.PersonID) Then
                    With pDic(r.PersonID)
                        If .DeptDictionary.ContainsKey(r.DepartmentID) Then  ' # Department
                            If .DeptDictionary(r.DepartmentID).ContainsKey(pStr) Then  ' # PAYCODE
                                With .DeptDictionary(r.DepartmentID)(pStr) ' ALL
                                    .STHours += r.STHours
                                    .OTHours += r.OTHours
                                End With
                            Else
                                .DeptDictionary(r.DepartmentID).Add(pStr, New TCSummaryByHoursByPayCodeItem(r.PersonID, r.SchoolID, r.EmployeeSchoolID, r.EmployeeName, r.DepartmentID, r.PayCodeID,
                                                                                                            r.STHours, r.OTHours, 0, 0, r.PrimarySchoolID, r.WorkAreaID))
                            End If
                        Else
                            Dim newHour As New TCSummaryByHoursByPayCodeItem(r.PersonID, r.SchoolID, r.EmployeeSchoolID, r.EmployeeName, r.DepartmentID, r.PayCodeID, r.STHours, r.OTHours, 0, 0, r.PrimarySchoolID, r.WorkAreaID)
                            Dim strs As New Dictionary(Of String, TCSummaryByHoursByPayCodeItem)
                            strs.Add(pStr, newHour)
                            .DeptDictionary.Add(r.DepartmentID, strs)

                        End If
                    End With
                Else
                    Dim p As New TCPersonSummaryByPaycodeWorkArea(r.PersonID, r.EmployeeName)
                    Dim newHour As New TCSummaryByHoursByPayCodeItem(r.PersonID, r.SchoolID, r.EmployeeSchoolID, r.EmployeeName, r.DepartmentID, r.PayCodeID, r.STHours, r.OTHours, 0, 0, r.PrimarySchoolID, r.WorkAreaID)
                    Dim strs As New Dictionary(Of String, TCSummaryByHoursByPayCodeItem)
                    strs.Add(pStr, newHour)
                    p.DeptDictionary.Add(r.DepartmentID, strs)
                    pDic.Add(r.PersonID, p)
                End If
            End If
        Next
        Dim output As New BindingList(Of TCSummaryHoursByPayCodeItem)
        For Each p In pDic
            For Each w In p.Value.DeptDictionary.Values
                For Each pc In w
                    Dim pcItem As New TCSummaryHoursByPayCodeItem
                    pcItem.PersonID = pc.Value.PersonID
                    pcItem.EmployeeSchoolID = pc.Value.EmployeeSchoolID
                    pcItem.DepartmentID = pc.Value.DepartmentID
                    pcItem.PersonName = pc.Value.PersonName
                    pcItem.PrimarySchoolID = pc.Value.PrimarySchoolID
                    pcItem.SchoolID = pc.Value.SchoolID
                    pcItem.Paycode = pc.Value.Paycode
                    pcItem.OTHours = pc.Value.OTHours
                    pcItem.STHours = pc.Value.STHours
                    pcItem.WorkArea = pc.Value.WorkAreaID
                    output.Add(pcItem)
                Next
            Next
        Next
        Return output
    End Function
    ''' <summary>
    ''' Re-merges the work-area report by person, employee school, primary school, school and pay
    ''' code, which removes the work-area split. Example: rows for work areas 4 and 9 with 2 and 5
    ''' straight hours under the same five keys become one row with 7. Rows that differ only by
    ''' department merge as well.
    ''' </summary>
    Public Shared Function Load_PR_TC_PersonSummaryListEmployeeByPrimarySchoolSchoolWorkCode(ByVal region As Integer, ByVal payPeriodStartDate As Date, ByVal payPeriodEnddate As Date) As BindingList(Of TCSummaryHoursByPayCodeItem)
        Dim raw As BindingList(Of TCSummaryHoursByPayCodeItem) = Load_PR_TC_PersonSummaryListEmployeeByWorkArea(region, payPeriodStartDate, payPeriodEnddate)
        Dim rawDic As New Dictionary(Of String, TCSummaryHoursByPayCodeItem)
        Dim dicStr As String

        For Each r In raw
            ' Unlike the other string keys, this one starts with PersonID, because rawDic is flat
            ' rather than nested under a person.
            dicStr = String.Format("{0}_{1}_{2}_{3}_{4}", r.PersonID, r.EmployeeSchoolID, r.PrimarySchoolID, r.SchoolID, r.Paycode)
            If rawDic.ContainsKey(dicStr) Then
                rawDic(dicStr).STHours += r.STHours
                rawDic(dicStr).OTHours += r.OTHours
            Else
                ' Stores the incoming row object itself, so later additions change that object in
                ' place. The returned row is the same instance that came from the work-area
                ' loader.
                rawDic.Add(dicStr, r)
            End If
        Next

        Dim output As New BindingList(Of TCSummaryHoursByPayCodeItem)
        For Each r In rawDic
            output.Add(r.Value)
        Next

        Return output

    End Function

    ''' <summary>
    ''' Splits a pay period into two weekly buckets and sums hours per person, employee school,
    ''' primary school, school, pay code and week. Unlike the other aggregators it also sums the
    ''' three salary hour figures. It stamps each row with the end date of its week instead of a
    ''' punch time. No date filter is applied to the raw records here.
    ''' </summary>
    Public Shared Function Load_PR_TC_PersonSummaryListEmployeeByPrimarySchoolSchoolPayCodeByWeek(ByVal region As Integer, ByVal payPeriodStartDate As Date, ByVal payPeriodEnddate As Date) As BindingList(Of TCSummaryHoursByPayCodeItem)
        Dim output As New BindingList(Of TCSummaryHoursByPayCodeItem)
        ' 7919 is only the initial capacity; the dictionary still grows past it.
        Dim rawDic As New Dictionary(Of String, TCSummaryHoursByPayCodeItem)(7919)
        Dim dicStr As String

        ' Week one covers the start date and the six days after it. Example: if the period starts
        ' on a Monday, firstWeekEnd is the following Sunday.
        Dim firstWeekEnd As Date = payPeriodStartDate.AddDays(6)
        Dim week As Integer
        Dim weekEnddate As Date
        Dim raw As BindingList(Of TimeCardRawDataItem) = TimeCardRawDataItems.LoadTCRawDataByRegionID(region, "0", payPeriodStartDate, payPeriodEnddate, 0)
        For Each r In raw

            ' Uses the unrounded _punchInDateTime field instead of PunchInDateTimeRound, which the
            ' other date tests use. Anything after firstWeekEnd, however far past it, falls in
            ' week 2.
            If (r._punchInDateTime.Date <= firstWeekEnd.Date) Then
                week = 1
                weekEnddate = firstWeekEnd.Date
            Else
                ' Week 2 rows carry payPeriodEnddate as their end date, so in a period longer than
                ' two weeks every day past the first week lands here.
                week = 2
                weekEnddate = payPeriodEnddate.Date
            End If

            ' The week number is the last part of the key, so the same person and pay code produce
            ' separate rows, such as "5_12_12_12_7_1" and "5_12_12_12_7_2".
            dicStr = String.Format("{0}_{1}_{2}_{3}_{4}_{5}", r.PersonID, r.EmployeeSchoolID, r.PrimarySchoolID, r.SchoolID, r.PayCodeID, week)

            If rawDic.ContainsKey(dicStr) Then
                rawDic(dicStr).STHours += r.STHours
                rawDic(dicStr).OTHours += r.OTHours
                ' Salary hours accumulate here along with straight and overtime hours, while rates
                ' and ContractHours keep the first row's values.
                rawDic(dicStr).STHours_Salary += r.STHours_Salary
                rawDic(dicStr).HOTHours_Salary += r.HOTHours_Salary
                rawDic(dicStr).FOTHours_Salary += r.FOTHours_Salary
            Else
                ' The last constructor argument is the week end date, where the other builders
                ' pass the punch-in time.
                Dim newitem As New TCSummaryHoursByPayCodeItem(r.PersonID, r.SchoolID, r.EmployeeSchoolID, r.EmployeeName, r.DepartmentID, r.PayCodeID,
                                                               r.STHours, r.OTHours, r.PrimarySchoolID, r.WorkAreaID, r.Strate, r.Otrate, r.HalfOTRate, r.STHours_Salary, r.HOTHours_Salary, r.FOTHours_Salary, r.IsSalariedNonExempt, r.ContractHours,
                                                               weekEnddate)
                rawDic.Add(dicStr, newitem)
            End If
        Next

        For Each r In rawDic
            output.Add(r.Value)
        Next

        Return output

    End Function
    ''' <summary>
    ''' Returns one row per raw record with no date filter, grouping or summing. Each row copies the
    ''' record's fields, including PunchInDateTime.
    ''' </summary>
    Public Shared Function Load_PR_TC_PersonSummaryListByTCEntry(ByVal region As Integer, ByVal payPeriodStartDate As Date, ByVal payPeriodEnddate As Date) As BindingList(Of TCSummaryHoursByPayCodeItem)
        Dim raws As BindingList(Of TimeCardRawDataItem) = TimeCardRawDataItems.LoadTCRawDataByRegionID(region, "0", payPeriodStartDate, payPeriodEnddate, 0)
        Dim output As New BindingList(Of TCSummaryHoursByPayCodeItem)
        For Each r In raws
            Dim ot As New TCSummaryHoursByPayCodeItem(r.PersonID, r.SchoolID, r.EmployeeSchoolID, r.EmployeeName, r.DepartmentID, r.PayCodeID,
                                                    r.STHours, r.OTHours, r.PrimarySchoolID, r.WorkAreaID, r.Strate, r.Otrate, r.HalfOTRate, r.STHours_Salary, r.HOTHours_Salary, r.FOTHours_Salary, r.IsSalariedNonExempt, r.ContractHours, r.PunchInDateTime)
            output.Add(ot)
        Next
        Return output
    End Function

    ''' <summary>
    ''' Sums straight and overtime hours per person, employee school, primary school, school and pay
    ''' code directly from raw records, with no date filter. Salary hours, rates and contract hours
    ''' come from the first row for each key.
    ''' </summary>
    Public Shared Function Load_PR_TC_PersonSummaryListEmployeeByPrimarySchoolSchoolPayCode(ByVal region As Integer, ByVal payPeriodStartDate As Date, ByVal payPeriodEnddate As Date) As BindingList(Of TCSummaryHoursByPayCodeItem)
        Dim output As New BindingList(Of TCSummaryHoursByPayCodeItem)
        Dim rawDic As New Dictionary(Of String, TCSummaryHoursByPayCodeItem)
        Dim dicStr As String
        Dim minDate As Date

        Dim raw As BindingList(Of TimeCardRawDataItem) = TimeCardRawDataItems.LoadTCRawDataByRegionID(region, "0", payPeriodStartDate, payPeriodEnddate, 0)
        For Each r In raw
            ' Uses the same key layout as the merged work-area report, but built from PayCodeID on
            ' raw records instead of from rows that are already grouped.
            dicStr = String.Format("{0}_{1}_{2}_{3}_{4}", r.PersonID, r.EmployeeSchoolID, r.PrimarySchoolID, r.SchoolID, r.PayCodeID)

            If rawDic.ContainsKey(dicStr) Then
                rawDic(dicStr).STHours += r.STHours
                rawDic(dicStr).OTHours += r.OTHours
            Else
                Dim newitem As New TCSummaryHoursByPayCodeItem(r.PersonID, r.SchoolID, r.EmployeeSchoolID, r.EmployeeName, r.DepartmentID, r.PayCodeID,
                                                               r.STHours, r.OTHours, r.PrimarySchoolID, r.WorkAreaID, r.Strate, r.Otrate, r.HalfOTRate, r.STHours_Salary, r.HOTHours_Salary, r.FOTHours_Salary, r.IsSalariedNonExempt, r.ContractHours,
                                                               minDate)
                rawDic.Add(dicStr, newitem)
            End If
        Next

        ' Output order follows the dictionary's enumeration, which .NET does not document as
        ' insertion order.
        For Each r In rawDic
            output.Add(r.Value)
        Next

        Return output

    End Function

End Class
End Namespace
