' Builds the CSV payroll text for the Darwinet layout from time-card hour summaries.
' PreProcessTimeCards first merges the cards into one item per SSN key, pay code, school and
' department, sorted by that key. CreateDarwinnetOutput then resolves each item through ini
' sections and lookup dictionaries into an employee ID, a department, a position and the pay
' codes, and writes one or two lines for it. A missing ini section or lookup key stops the whole
' run with a wrapped exception.
Imports System.ComponentModel

Namespace BusinessLayer
Public Class EtlSharedPayrollDARWINET

    Public Shared Function CreateDarwinnetOutput(ByRef timeCardSummary As BindingList(Of Data.TCSummaryHoursByPayCodeItem),
                                                 ByRef schoolsDict As Dictionary(Of Integer, Data.School),
                                                 ByRef deptsDict As Dictionary(Of Integer, Data.Department),
                                                 ByRef paycodesDict As Dictionary(Of Integer, Data.PayCode),
                                                 ByRef personSsnudfDict As Dictionary(Of Integer, Data.SSN_Key), ByVal useUdf As Boolean, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), ByVal periodEndDate As DateTime) As System.Text.StringBuilder

        Try

            Dim sbPayrollData As New System.Text.StringBuilder(1000000)

            ' "[CodedHours]" is only tested for membership. Its values are never read.
            Dim payCodeRatesDict As Dictionary(Of String, String) = iniDictionary("[CodedHours]")

            Dim empId As String,
                deptCode As String

            ' Data lines leave PAY RATE and the shift columns empty.
            sbPayrollData.AppendFormat("EMPLOYEE ID,DEPARTMENT,POSITION,PAY CODE,HOURS OR AMT,PAY RATE,SHIFT CODE,SHIFT CODE PREMIUM{0}", Environment.NewLine)
            Dim schoolKeysDict As Dictionary(Of String, String) = iniDictionary("[SchoolKeys]")
            Dim departmentsDict As Dictionary(Of String, String) = iniDictionary("[Departments]")
            Dim positionsDict As Dictionary(Of String, String) = iniDictionary("[Positions]")
            Dim standardPayCodeDict As Dictionary(Of String, String) = iniDictionary("[PayCodeST]")
            Dim overtimePayCodeDict As Dictionary(Of String, String) = iniDictionary("[PayCodeOT]")
            Dim darwinnetClientDict As Dictionary(Of String, String) = iniDictionary("[DarwinetClientID]")
            Dim darwinnetRegionDict As Dictionary(Of String, String) = iniDictionary("[DarwinetRegionID]")
            Dim regionCode As String
            Dim schoolCode As String
            Dim clientCode As String
            Dim regHours As Decimal
            Dim otHours As Decimal
            Dim ssn As String
            Dim positionId As String
            Dim paycode As String

            'Hours are consolidated per employee, pay code, school and department before output
            Dim preProcessedTimeCards = PreProcessTimeCards(timeCardSummary, personSsnudfDict)

            For Each timeCard As Data.TCSummaryHoursByPayCodeItem In preProcessedTimeCards

                ' Pay-code and department names are lower-cased before they are used as keys, so
                ' ini keys must match that case unless the section's dictionary ignores case.
                paycode = paycodesDict(timeCard.Paycode).PayCodeName.ToLower
                deptCode = deptsDict(timeCard.DepartmentID)._departmentName.ToLower
                ' The school's Code is mapped separately through "[SchoolKeys]",
                ' "[DarwinetRegionID]" and "[DarwinetClientID]", and each mapping must have an
                ' entry.
                schoolCode = schoolKeysDict(schoolsDict(timeCard.SchoolID).Code.ToLower)
                regionCode = darwinnetRegionDict(schoolsDict(timeCard.SchoolID).Code.ToLower)
                clientCode = darwinnetClientDict(schoolsDict(timeCard.SchoolID).Code.ToLower)
                positionId = positionsDict(paycode).ToUpper
                regHours = timeCard.STHours
                otHours = timeCard.OTHours

                ssn = personSsnudfDict(timeCard.PersonID).Key

                ' Region "r1", client "c2" and SSN key "x9" give the ID "R1C2X9".
                empId = (regionCode & clientCode & ssn).ToUpper
                ' A coded-hours pay code gives one line under the standard code with both hours
                ' added (6 ST plus 2 OT is written as 8), even when the total is zero. Any other
                ' pay code writes separate ST and OT lines, each only when its hours are positive.
                If payCodeRatesDict.ContainsKey(paycode.ToLower) Then
                    sbPayrollData.AppendFormat("{0},{1},{2},{3},{4},,,{5}", empId, (schoolCode & departmentsDict(deptCode)).ToUpper, positionId, standardPayCodeDict(paycode.ToLower).ToUpper, regHours + otHours, Environment.NewLine)
                Else
                    If (regHours > 0) Then
                        sbPayrollData.AppendFormat("{0},{1},{2},{3},{4},,,{5}", empId, (schoolCode & departmentsDict(deptCode)).ToUpper, positionId, standardPayCodeDict(paycode.ToLower).ToUpper, regHours, Environment.NewLine)
                    End If

                    If (otHours > 0) Then
                        sbPayrollData.AppendFormat("{0},{1},{2},{3},{4},,,{5}", empId, (schoolCode & departmentsDict(deptCode)).ToUpper, positionId, overtimePayCodeDict(paycode.ToLower).ToUpper, otHours, Environment.NewLine)
                    End If
                End If


            Next

            CreateDarwinnetOutput = sbPayrollData

        Catch ex As Exception
            ' The original exception's type and stack trace are dropped; only its message is
            ' carried into the new exception.
            Throw New Exception("CreateDarwinnetOutput Error: " & ex.Message)
        End Try

    End Function

    Private Shared Function PreProcessTimeCards(ByVal timeCardSummary As BindingList(Of Data.TCSummaryHoursByPayCodeItem), ByRef personSsnudfDict As Dictionary(Of Integer, Data.SSN_Key)) As List(Of Data.TCSummaryHoursByPayCodeItem)
        Try

            Dim finalList As New List(Of Data.TCSummaryHoursByPayCodeItem)
            Dim sumDictionary As New Dictionary(Of String, Data.TCSummaryHoursByPayCodeItem)
            Dim keyList As New List(Of String)

            Dim summaryKey As String
            Dim ssn As Data.SSN_Key

            For Each timeCard As Data.TCSummaryHoursByPayCodeItem In timeCardSummary

                ' A person without an entry in personSsnudfDict throws here, which ends the whole
                ' preprocessing.
                ssn = personSsnudfDict(timeCard.PersonID)
                ' The key is the trimmed SSN key plus the pay code, school and department, for
                ' example "X9|4|1|2", so cards from different schools or departments stay apart.
                summaryKey = ssn.Key.Trim & "|" & timeCard.Paycode & "|" & timeCard.SchoolID & "|" & timeCard.DepartmentID
                ' The first card for a key is stored itself, so later hours are added onto that
                ' item from the caller's list, which changes the input in place.
                If sumDictionary.ContainsKey(summaryKey) Then
                    sumDictionary(summaryKey).STHours += timeCard.STHours
                    sumDictionary(summaryKey).OTHours += timeCard.OTHours
                Else
                    sumDictionary.Add(summaryKey, timeCard)
                    keyList.Add(summaryKey)
                End If

            Next

            ' Keys are sorted as strings, so pay code 10 comes before pay code 4 for the same SSN
            ' key. Keys are unique because each is added only once.
            keyList.Sort()

            For Each key As String In keyList
                finalList.Add(sumDictionary(key))
            Next

            PreProcessTimeCards = finalList

        Catch ex As Exception
            Throw New Exception("Error in PreProcessTimeCards Method: " & ex.Message)
        End Try
    End Function

End Class
End Namespace
