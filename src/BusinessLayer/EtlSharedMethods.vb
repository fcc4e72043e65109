' Builds fixed-width payroll export text from time card summary rows, and defines three small data
' types used by other exports. Each public builder reads its settings sections from the nested
' dictionary and writes one header record. It then passes the rows to its matching private
' pre-processing function, which merges them per person and per mapped code and sorts them by key.
' From that merged list it writes detail records, summing regular, overtime and coded hours into a
' closing totals record. Any failure inside a builder is rethrown as a new Exception with a
' prefixed message.
Imports System.ComponentModel
Imports System.Text

Namespace BusinessLayer
    ''' <summary>
    ''' Holds only shared functions and no state, so all data moves through parameters and local
    ''' variables.
    ''' </summary>
    Public Class EtlSharedPayrollPaycorClass


        ''' <summary>
        ''' Writes the header, then one or more detail records per merged row, then a totals record,
        ''' and returns the builder to the caller. Pay code names are matched in lower case, so the
        ''' [CodedHours] keys must be lower case to match. A missing [CodedHours] section, a pay
        ''' code or person absent from the lookups, or a person key that is not an integer all
        ''' surface as the wrapped exception.
        ''' </summary>
        Public Shared Function CreatePayCorOutput(ByRef timeCardSummary As BindingList(Of CorporateV10.Data.TCSummaryHoursByPayCodeItem), ByRef deptsDict As Dictionary(Of Integer, CorporateV10.Data.Department), ByRef paycodesDict As Dictionary(Of Integer, CorporateV10.Data.PayCode), ByRef personSsnudfDict As Dictionary(Of Integer, CorporateV10.Data.SSN_Key), ByVal useUdf As Boolean, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), ByVal periodEndDate As Date) As StringBuilder

            Try

                ' The initial capacity only reserves room; the builder still grows past it for
                ' large runs.
                Dim paycorOutput As New StringBuilder(1000000)
                Dim codedHoursDict As Dictionary(Of String, String)
                ' These running sums feed the totals record. It uses real decimals rather than
                ' scaled integers, so 8.5 hours is written as 00000008.5000.
                Dim totalRegHours As Decimal = 0D
                Dim totalOtHours As Decimal = 0D
                Dim totalDtHours As Decimal = 0D
                Dim paycodeStr As String
                Dim ssn As String
                Dim percode As String
                Dim tCSummaryHoursByPayCodeItemListTemp As List(Of Data.TCSummaryHoursByPayCodeItem)

                ' Maps lower-cased pay code names to the text written in the code column. A pay
                ' code found here gets a single combined line instead of separate regular and
                ' overtime lines.
                codedHoursDict = iniDictionary("[CodedHours]")

                ' first do the headers
                paycorOutput.AppendFormat("HPAYCOR01{0}{1,-37}N{2}{3}", Date.Today.Date.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture), "ZALNEVEL PAYROLL", periodEndDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture), Environment.NewLine)

                ' pre process time card data
                tCSummaryHoursByPayCodeItemListTemp = CorporateV10.BusinessLayer.EtlSharedPayrollPaycorClass.PreProcessTimeCards(timeCardSummary, paycodesDict, personSsnudfDict, codedHoursDict)

                ' Rows arrive merged and sorted by key. A person's regular and overtime row (key
                ' is just the six-digit number) comes before their coded rows (key is the number
                ' plus the code), because a shorter prefix sorts first: 000123 precedes 000123X.
                For Each timeCardSummaryItem In tCSummaryHoursByPayCodeItemListTemp

                    ' After merging, a row carries the pay code of the first source row stored for
                    ' its key, so this name decides the branch for the whole merged row.
                    paycodeStr = paycodesDict(timeCardSummaryItem.Paycode).PayCodeName
                    ssn = personSsnudfDict(timeCardSummaryItem.PersonID).Key

                    ' Coded rows always produce a line, even at zero or negative hours. Both
                    ' straight and overtime hours go into the third total.
                    If codedHoursDict.ContainsKey(paycodeStr.ToLower) = True Then
                        percode = codedHoursDict(paycodeStr.ToLower)
                        totalDtHours += timeCardSummaryItem.STHours + timeCardSummaryItem.OTHours
                        ' The 24-character hours area holds straight time in its first 8 digits,
                        ' overtime in the next 7 and coded hours in the last 9; here only the last
                        ' field is filled. Hours are scaled to four implied decimals, so 7.5 hours
                        ' becomes 75000, written 000075000. The code is right-aligned in ten
                        ' characters, and {3,62} pads a single space out to 62 blanks.
                        paycorOutput.AppendFormat("A{0:000000} 000000000000000{1:000000000}{2,10}00000000{3,62}{4}", Integer.Parse(ssn), (timeCardSummaryItem.STHours + timeCardSummaryItem.OTHours) * 10000, percode, " ", Environment.NewLine)
                    Else
                        ' Regular and overtime lines are written only for positive hours, so zero
                        ' or negative values add nothing to the file or the totals.
                        If timeCardSummaryItem.STHours > 0 Then
                            totalRegHours = totalRegHours + timeCardSummaryItem.STHours
                            ' Straight time fills the first 8 digits: 8.5 hours gives 85000,
                            ' written 00085000, followed by 16 zeros for the other two fields and
                            ' ten blanks for the code. A value needing more digits widens the line
                            ' instead of being cut.
                            paycorOutput.AppendFormat("A{0:000000} {1:00000000}0000000000000000{2,10}00000000{3,62}{4}", Integer.Parse(ssn), timeCardSummaryItem.STHours * 10000, " ", " ", Environment.NewLine)
                        End If
                        If timeCardSummaryItem.OTHours > 0 Then
                            totalOtHours = totalOtHours + timeCardSummaryItem.OTHours
                            ' Overtime follows 8 zeros in a 7-digit field: 2.25 hours gives 22500,
                            ' written 0022500, then 9 zeros for the coded field.
                            paycorOutput.AppendFormat("A{0:000000} 00000000{1:0000000}000000000{2,10}00000000{3,62}{4}", Integer.Parse(ssn), timeCardSummaryItem.OTHours * 10000, " ", " ", Environment.NewLine)
                        End If
                    End If
                Next

                ' totals
                paycorOutput.AppendFormat("T{0:00000000.0000}{1:00000000.0000}{2:00000000.0000}00000000.00{3}", totalRegHours, totalOtHours, totalDtHours, Environment.NewLine)

                Return paycorOutput
            Catch ex As Exception
                ' Only the original message is carried into the new exception.
                Throw New Exception("CreatePayCorOutput Error: " + ex.Message)
            End Try


        End Function
        ''' <summary>
        ''' Merges rows that share a key and returns one row per key in sorted key order. The key is
        ''' the person's number formatted to at least six digits, plus the trimmed mapped code when
        ''' the pay code is in the coded section. All non-coded pay codes of one person therefore
        ''' collapse into one row, while each distinct code stays separate. For example, rows for
        ''' person 123 mapped to X, unmapped, and X again give keys 000123X and 000123, with the two
        ''' X rows summed.
        ''' </summary>
        Private Shared Function PreProcessTimeCards(ByVal timeCardSummary As BindingList(Of Data.TCSummaryHoursByPayCodeItem), ByRef paycodesDict As Dictionary(Of Integer, Data.PayCode), ByRef personSsnudfDict As Dictionary(Of Integer, Data.SSN_Key), ByRef codedHoursDict As Dictionary(Of String, String)) As List(Of Data.TCSummaryHoursByPayCodeItem)
            Try
                Dim returnVal As New List(Of Data.TCSummaryHoursByPayCodeItem)
                Dim sourceDict As New Dictionary(Of String, Data.TCSummaryHoursByPayCodeItem)
                Dim paycodeStr As String
                Dim hashString As String
                Dim percode As String
                Dim keyStringList As New List(Of String)
                Dim combinedkeyString As String
                Dim formattedSsn As String

                For Each timeCardSummaryItem In timeCardSummary
                    paycodeStr = paycodesDict(timeCardSummaryItem.Paycode).PayCodeName
                    ' Integer.Parse rejects non-numeric keys. The six-zero format pads short
                    ' values but never truncates longer ones.
                    formattedSsn = String.Format("{0:000000}", Integer.Parse(personSsnudfDict(timeCardSummaryItem.PersonID).Key))
                    ' coded code
                    If codedHoursDict.ContainsKey(paycodeStr.ToLower) = True Then
                        percode = codedHoursDict(paycodeStr.ToLower)
                        combinedkeyString = formattedSsn.Trim + percode.Trim
                        ' The first row stored for a key becomes the merge target. Later rows add
                        ' their hours onto it, while its other fields, including its pay code,
                        ' stay unchanged.
                        If sourceDict.ContainsKey(combinedkeyString) = True Then
                            ' already have record add hours to existing record
                            With sourceDict(combinedkeyString)
                                .STHours += timeCardSummaryItem.STHours
                                .OTHours += timeCardSummaryItem.OTHours
                            End With
                        Else
                            ' don't have reord so add it
                            sourceDict.Add(combinedkeyString, timeCardSummaryItem)
                            ' Keys are kept in a separate list so they can be sorted, since the
                            ' dictionary itself gives no order.
                            keyStringList.Add(combinedkeyString)
                        End If
                    Else
                        hashString = formattedSsn.Trim
                        If sourceDict.ContainsKey(hashString) = True Then
                            ' already have record add hours to existing record
                            With sourceDict(hashString)
                                .STHours += timeCardSummaryItem.STHours
                                .OTHours += timeCardSummaryItem.OTHours
                            End With
                        Else
                            ' dont' have record so add it
                            sourceDict.Add(hashString, timeCardSummaryItem)
                            keyStringList.Add(hashString)
                        End If
                    End If
                Next


                ' Uses the default string comparer, so ordering is by text. With six-digit padding
                ' 000099 precedes 000100, but a seven-digit value such as 1000000 would sort
                ' before 999999.
                keyStringList.Sort()
                For Each keystring In keyStringList
                    returnVal.Add(sourceDict(keystring))
                Next


                Return returnVal
            Catch ex As Exception
                Throw New Exception("Error in PreProcessTimeCards Method: " + ex.Message)
            End Try
        End Function
        ''' <summary>
        ''' Follows the same flow as the plain builder but writes D records and reads two extra
        ''' mapped sections plus a type code section. Pay codes in [SpecialCodeHoursReg] emit
        ''' separate straight and overtime lines in the coded field, each with its own code from the
        ''' Reg and OT sections. The special section is checked before [CodedHours], so a pay code
        ''' listed in both takes the special path. All four sections must exist, or the lookups at
        ''' the start fail.
        ''' </summary>
        Public Shared Function CreatePayCorOutputSpecial(ByRef timeCardSummary As BindingList(Of CorporateV10.Data.TCSummaryHoursByPayCodeItem), ByRef deptsDict As Dictionary(Of Integer, CorporateV10.Data.Department), ByRef paycodesDict As Dictionary(Of Integer, CorporateV10.Data.PayCode), ByRef personSsnudfDict As Dictionary(Of Integer, CorporateV10.Data.SSN_Key), ByVal useUdf As Boolean, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), ByVal periodEndDate As Date) As StringBuilder

            Try

                Dim paycorOutput As New StringBuilder(1000000)
                Dim codedHoursDict As Dictionary(Of String, String)
                Dim codedHoursSpecialRegDict As Dictionary(Of String, String)
                Dim codedHoursSpecialOtDict As Dictionary(Of String, String)
                Dim typeCodeDict As Dictionary(Of String, String)
                Dim totalRegHours As Decimal = 0D
                Dim totalOtHours As Decimal = 0D
                Dim totalDtHours As Decimal = 0D
                Dim paycodeStr As String
                Dim percode As String
                Dim ssn As String
                Dim typeCodeLookupValue As String
                Dim tCSummaryHoursByPayCodeItemListTemp As List(Of Data.TCSummaryHoursByPayCodeItem)

                codedHoursDict = iniDictionary("[CodedHours]")
                codedHoursSpecialRegDict = iniDictionary("[SpecialCodeHoursReg]")
                codedHoursSpecialOtDict = iniDictionary("[SpecialCodeHoursOT]")
                typeCodeDict = iniDictionary("[TypeCode]")

                ' first do the headers
                paycorOutput.AppendFormat("HPAYCOR01{0}{1,-37}N{2}{3}", Date.Today.Date.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture), "ZALNEVEL PAYROLL", periodEndDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture), Environment.NewLine)

                ' pre process time card data
                tCSummaryHoursByPayCodeItemListTemp = CorporateV10.BusinessLayer.EtlSharedPayrollPaycorClass.PreProcessTimeCardsSpecial(timeCardSummary, paycodesDict, personSsnudfDict, codedHoursDict, codedHoursSpecialRegDict)

                For Each timeCardSummaryItem In tCSummaryHoursByPayCodeItemListTemp

                    paycodeStr = paycodesDict(timeCardSummaryItem.Paycode).PayCodeName
                    ' Pay codes without a type code get a single space, keeping the column one
                    ' character wide; a longer configured value would shift the rest of the line.
                    ' The value is used only on special lines.
                    If typeCodeDict.ContainsKey(paycodeStr.ToLower) Then
                        typeCodeLookupValue = typeCodeDict(paycodeStr.ToLower)
                    Else
                        typeCodeLookupValue = " "
                    End If
                    ssn = personSsnudfDict(timeCardSummaryItem.PersonID).Key


                    If codedHoursSpecialRegDict.ContainsKey(paycodeStr.ToLower) Then


                        ' All special hours go into the third total, even when one part is zero
                        ' and no line is written for it.
                        totalDtHours += timeCardSummaryItem.STHours + timeCardSummaryItem.OTHours
                        If timeCardSummaryItem.STHours > 0 Then
                            percode = codedHoursSpecialRegDict(paycodeStr.ToLower)
                            paycorOutput.AppendFormat("D{0:000000}{1}000000000000000{2:000000000}{3,10}00000000{4,62}{5}", Integer.Parse(ssn), typeCodeLookupValue, timeCardSummaryItem.STHours * 10000, percode, " ", Environment.NewLine)

                        End If
                        If timeCardSummaryItem.OTHours > 0 Then
                            ' A pay code listed in the Reg section but not in the OT section fails
                            ' here only when the row has positive overtime.
                            percode = codedHoursSpecialOtDict(paycodeStr.ToLower)
                            paycorOutput.AppendFormat("D{0:000000}{1}000000000000000{2:000000000}{3,10}00000000{4,62}{5}", Integer.Parse(ssn), typeCodeLookupValue, timeCardSummaryItem.OTHours * 10000, percode, " ", Environment.NewLine)
                        End If
                    ElseIf codedHoursDict.ContainsKey(paycodeStr.ToLower) = True Then
                        percode = codedHoursDict(paycodeStr.ToLower)
                        totalDtHours += timeCardSummaryItem.STHours + timeCardSummaryItem.OTHours

                        paycorOutput.AppendFormat("D{0:000000} 000000000000000{1:000000000}{2,10}00000000{3,62}{4}", Integer.Parse(ssn), (timeCardSummaryItem.STHours + timeCardSummaryItem.OTHours) * 10000, percode, " ", Environment.NewLine)
                    Else
                        If timeCardSummaryItem.STHours > 0 Then
                            totalRegHours = totalRegHours + timeCardSummaryItem.STHours
                            paycorOutput.AppendFormat("D{0:000000} {1:00000000}0000000000000000{2,10}00000000{3,62}{4}", Integer.Parse(ssn), timeCardSummaryItem.STHours * 10000, " ", " ", Environment.NewLine)
                        End If
                        If timeCardSummaryItem.OTHours > 0 Then
                            totalOtHours = totalOtHours + timeCardSummaryItem.OTHours
                            paycorOutput.AppendFormat("D{0:000000} 00000000{1:0000000}000000000{2,10}00000000{3,62}{4}", Integer.Parse(ssn), timeCardSummaryItem.OTHours * 10000, " ", " ", Environment.NewLine)
                        End If
                    End If
                Next

                ' totals
                paycorOutput.AppendFormat("T{0:00000000.0000}{1:00000000.0000}{2:00000000.0000}00000000.00{3}", totalRegHours, totalOtHours, totalDtHours, Environment.NewLine)

                Return paycorOutput
            Catch ex As Exception
                Throw New Exception("CreatePayCorOutput Error: " + ex.Message)
            End Try


        End Function
        ''' <summary>
        ''' Merges rows the same way as the plain pre-processing, except the special Reg section is
        ''' consulted first. Only the Reg code forms the key, so the detail loop later reads the OT
        ''' code by pay code name from the row kept for that key.
        ''' </summary>
        Private Shared Function PreProcessTimeCardsSpecial(ByVal timeCardSummary As BindingList(Of Data.TCSummaryHoursByPayCodeItem), ByRef paycodesDict As Dictionary(Of Integer, Data.PayCode), ByRef personSsnudfDict As Dictionary(Of Integer, Data.SSN_Key), ByRef codedHoursDict As Dictionary(Of String, String), ByRef codedHoursSpecialRegDict As Dictionary(Of String, String)) As List(Of Data.TCSummaryHoursByPayCodeItem)
            Try
                Dim returnVal As New List(Of Data.TCSummaryHoursByPayCodeItem)
                Dim sourceDict As New Dictionary(Of String, Data.TCSummaryHoursByPayCodeItem)
                Dim paycodeStr As String
                Dim hashString As String
                Dim percode As String
                Dim keyStringList As New List(Of String)
                Dim combinedkeyString As String
                Dim formattedSsn As String

                For Each timeCardSummaryItem In timeCardSummary
                    paycodeStr = paycodesDict(timeCardSummaryItem.Paycode).PayCodeName
                    formattedSsn = String.Format("{0:000000}", Integer.Parse(personSsnudfDict(timeCardSummaryItem.PersonID).Key))
                    ' coded code
                    If codedHoursSpecialRegDict.ContainsKey(paycodeStr.ToLower) = True Then
                        percode = codedHoursSpecialRegDict(paycodeStr.ToLower)
                        combinedkeyString = formattedSsn.Trim + percode.Trim
                        If sourceDict.ContainsKey(combinedkeyString) = True Then
                            ' already have record add hours to existing record
                            With sourceDict(combinedkeyString)
                                .STHours += timeCardSummaryItem.STHours
                                .OTHours += timeCardSummaryItem.OTHours
                            End With
                        Else
                            ' don't have reord so add it
                            sourceDict.Add(combinedkeyString, timeCardSummaryItem)
                            keyStringList.Add(combinedkeyString)
                        End If
                    ElseIf codedHoursDict.ContainsKey(paycodeStr.ToLower) = True Then

                        percode = codedHoursDict(paycodeStr.ToLower)
                        combinedkeyString = formattedSsn.Trim + percode.Trim
                        If sourceDict.ContainsKey(combinedkeyString) = True Then
                            ' already have record add hours to existing record
                            With sourceDict(combinedkeyString)
                                .STHours += timeCardSummaryItem.STHours
                                .OTHours += timeCardSummaryItem.OTHours
                            End With
                        Else
                            ' don't have reord so add it
                            sourceDict.Add(combinedkeyString, timeCardSummaryItem)
                            keyStringList.Add(combinedkeyString)
                        End If
                    Else
                        hashString = formattedSsn.Trim
                        If sourceDict.ContainsKey(hashString) = True Then
                            ' already have record add hours to existing record
                            With sourceDict(hashString)
                                .STHours += timeCardSummaryItem.STHours
                                .OTHours += timeCardSummaryItem.OTHours
                            End With
                        Else
                            ' dont' have record so add it
                            sourceDict.Add(hashString, timeCardSummaryItem)
                            keyStringList.Add(hashString)
                        End If
                    End If
                Next


                ' This sort fixes the order of detail lines in the output file.
                keyStringList.Sort()
                For Each keystring In keyStringList
                    returnVal.Add(sourceDict(keystring))
                Next


                Return returnVal
            Catch ex As Exception
                Throw New Exception("Error in PreProcessTimeCards Method: " + ex.Message)
            End Try
        End Function

    End Class
    ''' <summary>
    ''' A plain holder for one payroll line: employee, school, date and pay code as text, with
    ''' decimal hours; it has no behaviour of its own.
    ''' </summary>
    Public Class PayComPayrollItem
        Public Property EmployeeId As String
        Public Property School As String
        Public Property PayrollDate As String
        Public Property Paycode As String
        Public Property Hours As Decimal
    End Class

    Public Class SageGlItem

        Public Property Account As String
        Public Property Amount As Decimal
        Public Property Description As String

        ''' <summary>
        ''' Sets all three values in one call; the properties remain publicly writable afterwards.
        ''' </summary>
        Public Sub New(ByVal acct As String,
                       ByVal amt As Decimal,
                       ByVal desc As String)

            Account = acct
            Amount = amt
            Description = desc

        End Sub

    End Class

    Public Class SagePayrollItem

        Public Property EmployeeFileNumber As String
        Public Property Paycode As String
        Public Property Hours As Decimal
        Public Property IsAccural As Boolean

        ''' <summary>
        ''' Overloads the inherited ToString by signature, leaving the parameterless version
        ''' unchanged. It builds a comma-separated line: the constant 2, the file number, the
        ''' yyyyMMdd end date, the file number again, the sequence number, 1 for accrual or 2
        ''' otherwise, the pay code, and the hours at two decimals. For example, file number E1,
        ''' sequence 3, not accrual, code REG and 7.456 hours gives 2,E1, the date, then
        ''' ,E1,3,2,REG,7.46. Date and number formatting follow the current culture.
        ''' </summary>
        Public Overloads Function ToString(ByVal seqNumber As Integer, ByVal payPeriodEndDate As Date) As String
            Return String.Format("2,{0},{1},{0},{2},{3},{4},{5:F2}",
                                 EmployeeFileNumber,
                                 payPeriodEndDate.ToString("yyyyMMdd"),
                                 seqNumber,
                                 IIf(IsAccural, 1, 2),
                                 Paycode,
                                 Hours
                                 )
        End Function

    End Class

End Namespace
