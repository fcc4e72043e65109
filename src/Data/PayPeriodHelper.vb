Imports CorporateV10.Data.Collections
Namespace Data
''' <summary>
''' All state is Shared: one set of settings and one list for every caller and region. Each public
''' method reloads both for its region before reading them.
''' </summary>
Public NotInheritable Class PayPeriodHelper

#Region "Private Fields"

    Private Shared _PayPeriodList As List(Of String)
    Private Shared _PayPeriodType As String = String.Empty
    Private Shared _PayPeriodStart1 As String = String.Empty
    Private Shared _PayPeriodStart2 As String = String.Empty
#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Gets the database values as strings
    ''' </summary>
    ''' <param name="regionID"></param>
    ''' <remarks></remarks>
    Private Shared Sub GetDatabaseValues(ByVal regionID As Integer)
        ' Type "0" means custom periods; "24", "52", "26" and "13" are fixed cycles; anything else
        ' is monthly.
        _PayPeriodType = OptionsRegion.Load_Value_ByDescriptionRegion("PR_PayPeriodType", regionID)
        ' For custom types the start anchors keep whatever an earlier call left.
        If _PayPeriodType <> "0" Then
            _PayPeriodStart1 = OptionsRegion.Load_Value_ByDescriptionRegion("PR_PayPeriodStart1", regionID)
            _PayPeriodStart2 = OptionsRegion.Load_Value_ByDescriptionRegion("PR_PayPeriodStart2", regionID)
        End If
    End Sub

    ''' <summary>
    ''' Gets the custom paypoints only
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetCustomPayPeriods(regionID As Integer, dateInput As DateTime, endDateRange As DateTime) As List(Of String)
        Dim customPayPeriods As CustomPayPeriodCollection = CorporateV10.Data.Collections.CustomPayPeriodCollection.LoadByRegionID(regionID)
        If customPayPeriods.Count = 0 Then Return FillBlankList(dateInput, endDateRange)

        Dim payPeriodList As New List(Of String)
        Dim orderedPayPeriods As New SortedList(Of DateTime, Integer)    ' Key could be a StartDate or an automatically created 1st of month Start Date.  Value tags StartDate entries from automatically generated ones.
        Dim testDate As DateTime = dateInput

        ' Item 0 is taken as the earliest start; months from dateInput fill the gap before it.
        While testDate < customPayPeriods(0).StartDate
            orderedPayPeriods.Add(testDate, 0)
            testDate = testDate.AddMonths(1)
        End While

        For Each payPeriodItem As CustomPayPeriod In customPayPeriods
            ' A repeated StartDate, or one equal to a generated month, throws ArgumentException
            ' from SortedList.Add.
            orderedPayPeriods.Add(payPeriodItem.StartDate, 0)  '0 means created from a datarow, not automatically generated
            testDate = payPeriodItem.StartDate
        Next

        ' Moves to the 1st of the month after the last start: 15 Mar gives 15 Apr, then 1 Apr.
        testDate = testDate.AddMonths(1)
        testDate = testDate.AddDays(-(testDate.Day - 1))
        If orderedPayPeriods.Keys(orderedPayPeriods.Count - 1) < testDate Then orderedPayPeriods.Add(testDate, 1)   ' 1 means auto generated, not from a datarow.
        ' Runs one month past endDateRange so the last period has a next key to close it.
        While testDate <= endDateRange
            testDate = testDate.AddMonths(1)
            orderedPayPeriods.Add(testDate, 1)
        End While

        ' Each period ends the day before the next key: keys 1 Jan, 15 Jan, 1 Feb give 01–14 Jan
        ' and 15–31 Jan.
        For i As Integer = 0 To orderedPayPeriods.Count - 2
            payPeriodList.Add(orderedPayPeriods.Keys(i).ToString("dd MMM yyyy") & "|" & orderedPayPeriods.Keys(i + 1).AddDays(-1).ToString("dd MMM yyyy"))
            If orderedPayPeriods.Keys(i + 1) > endDateRange Then Exit For
        Next

        Return payPeriodList
    End Function

    Private Shared Function FillBlankList(dateInput As DateTime, endDateRange As DateTime) As List(Of String)
        Dim payPeriodList As New List(Of String)
        While dateInput < endDateRange
            payPeriodList.Add(dateInput.ToString("dd MMM yyyy") & "|" & dateInput.AddMonths(1).AddDays(-1).ToString("dd MMM yyyy"))
            ' Steps from the previous start, so a clamped day stays clamped: 31 Jan, then 29 Feb
            ' in a leap year, then 29 Mar.
            dateInput = dateInput.AddMonths(1)
        End While
        Return payPeriodList
    End Function

    ''' <summary>
    ''' Returns the fixed-cycle period holding dateInput as one "start|end" entry; GetPayperiodRange
    ''' uses it as the seed.
    ''' </summary>
    Private Shared Function GetPayperiodSingle(regionID As Integer, dateInput As DateTime, endDateRange As DateTime) As List(Of String)
        Dim payPeriod As New List(Of String)

        If _PayPeriodType = "0" Then
            GetCustomPayPeriods(regionID, dateInput, endDateRange)
            Return payPeriod
        End If

        'Current algorithm computes the first pay period based on earliest start date
        'and first pay period of final date
        '
        'The StartDate/EndDate routine expects a contiguous block of
        'pay period date ranges.  This won't work with the old XXX.
        'Therefore, I need to calculate two dates: StartDate and EndDate

        Dim firstPayPeriodStartDate As DateTime = DateTime.Parse(_PayPeriodStart1)
        ' The anchor moves back 22 years because stepping below only goes forward; dateInput must
        ' fall after the moved anchor.
        firstPayPeriodStartDate = firstPayPeriodStartDate.AddYears(-22)
        Dim firstPayPeriodEndDate As DateTime

        Select Case _PayPeriodType
            Case "24"  '24 pay periods
                ' Start1 and Start2 alternate: with 1 Jan and 16 Jan the periods are 1–15 Jan,
                ' 16–31 Jan, then 1–15 Feb.
                firstPayPeriodEndDate = DateTime.Parse(_PayPeriodStart2).AddYears(-22)
                firstPayPeriodEndDate = firstPayPeriodEndDate.AddDays(-1)   '  <-- Need to subtract one date as this will be used later to calculate addin pay periods

                ' This loop ends only if dateInput is on or after the moved Start1.
                While firstPayPeriodStartDate > dateInput OrElse firstPayPeriodEndDate < dateInput
                    Dim temp As DateTime = firstPayPeriodStartDate
                    firstPayPeriodStartDate = firstPayPeriodEndDate.AddDays(1)
                    firstPayPeriodEndDate = temp.AddMonths(1)
                    firstPayPeriodEndDate = firstPayPeriodEndDate.AddDays(-1)
                End While

            Case "52"  '52 pay periods
                While firstPayPeriodStartDate <= dateInput   'Need to locate the correct pay period
                    firstPayPeriodStartDate = firstPayPeriodStartDate.AddDays(7)
                End While

                '  The above statement puts us past the date range.  Need to subtract one pay period.
                firstPayPeriodStartDate = firstPayPeriodStartDate.AddDays(-7)
                firstPayPeriodEndDate = firstPayPeriodStartDate.AddDays(6)
            Case "26" ' 26 pay periods
                While firstPayPeriodStartDate <= dateInput
                    firstPayPeriodStartDate = firstPayPeriodStartDate.AddDays(14)
                End While

                firstPayPeriodStartDate = firstPayPeriodStartDate.AddDays(-14)
                firstPayPeriodEndDate = firstPayPeriodStartDate.AddDays(13)
            Case "13" '13 pay periods
                While firstPayPeriodStartDate <= dateInput
                    firstPayPeriodStartDate = firstPayPeriodStartDate.AddDays(28)
                End While

                firstPayPeriodStartDate = firstPayPeriodStartDate.AddDays(-28)
                firstPayPeriodEndDate = firstPayPeriodStartDate.AddDays(27)
            Case Else ' 12 pay periods
                While firstPayPeriodStartDate <= dateInput
                    firstPayPeriodStartDate = firstPayPeriodStartDate.AddMonths(1)
                End While
                firstPayPeriodStartDate = firstPayPeriodStartDate.AddMonths(-1)
                ' Ends the day before the same day next month: a start of 15 Jan ends 14 Feb.
                firstPayPeriodEndDate = firstPayPeriodStartDate.AddMonths(1)
                firstPayPeriodEndDate = firstPayPeriodEndDate.AddDays(-1)
        End Select

        payPeriod.Add(firstPayPeriodStartDate.ToString("dd MMM yyyy") & "|" & firstPayPeriodEndDate.ToString("dd MMM yyyy"))
        Return payPeriod
    End Function

    Private Shared Function GetPayperiodRange(ByVal regionID As Integer, ByVal startDateRange As DateTime, ByVal endDateRange As DateTime) As List(Of String)
        Dim payPeriodStartDate As DateTime
        Dim payPeriodEndDate As DateTime

        GetDatabaseValues(regionID)

        If _PayPeriodType = "0" Then Return GetCustomPayPeriods(regionID, startDateRange, endDateRange)

        'Get the first parameter using the enddate routine so we can use the same algorithm to get the next periods
        Dim payPeriod As List(Of String) = GetPayperiodSingle(regionID, startDateRange, endDateRange)

        'Get the settings for the system pay period_
        If startDateRange > endDateRange Then endDateRange = startDateRange

        'If startdate and enddate are the same, then return that pay period
        'obviously by this point you've already got the payperiod string calculated
        ParsePayPeriodString(payPeriod(0), payPeriodStartDate, payPeriodEndDate)
        ' payPeriod already holds the seed, so Count > 0 is always true and each pass steps past
        ' the seed instead of adding it again.
        Select Case _PayPeriodType
            Case "24" '24 payperiods
                Do
                    'Using the payPeriodStartDate from the previous loop,
                    'increment it by the number of pay periods
                    Dim temp As DateTime = payPeriodStartDate
                    If payPeriod.Count > 0 Then
                        payPeriodStartDate = payPeriodEndDate.AddDays(1)
                    End If
                    payPeriodEndDate = temp.AddMonths(1)
                    payPeriodEndDate = payPeriodEndDate.AddDays(-1)

                    ' Stops before the first period ending after endDateRange, so only whole
                    ' periods follow the seed.
                    If payPeriodEndDate > endDateRange Then Exit Do
                    payPeriod.Add(payPeriodStartDate.ToString("dd MMM yyyy") & "|" & payPeriodEndDate.ToString("dd MMM yyyy"))
                Loop
            Case "52" '52 pay periods
                Do
                    'Using the payPeriodStartDate from the previous loop,
                    'increment it by the number of pay periods
                    If payPeriod.Count > 0 Then payPeriodStartDate = payPeriodStartDate.AddDays(7)
                    payPeriodEndDate = payPeriodStartDate.AddDays(6)

                    If payPeriodEndDate > endDateRange Then Exit Do
                    payPeriod.Add(payPeriodStartDate.ToString("dd MMM yyyy") & "|" & payPeriodEndDate.ToString("dd MMM yyyy"))
                Loop
            Case "26" '26 pay periods
                Do
                    'Using the payPeriodStartDate from the previous loop,
                    'increment it by the number of pay periods
                    If payPeriod.Count > 0 Then payPeriodStartDate = payPeriodStartDate.AddDays(14)
                    payPeriodEndDate = payPeriodStartDate.AddDays(13)

                    If payPeriodEndDate > endDateRange Then Exit Do
                    payPeriod.Add(payPeriodStartDate.ToString("dd MMM yyyy") & "|" & payPeriodEndDate.ToString("dd MMM yyyy"))
                Loop
            Case "13" '13 pay periods
                Do
                    'Using the payPeriodStartDate from the previous loop,
                    'increment it by the number of pay periods
                    If payPeriod.Count > 0 Then payPeriodStartDate = payPeriodStartDate.AddDays(28)
                    payPeriodEndDate = payPeriodStartDate.AddDays(27)

                    If payPeriodEndDate > endDateRange Then Exit Do
                    payPeriod.Add(payPeriodStartDate.ToString("dd MMM yyyy") & "|" & payPeriodEndDate.ToString("dd MMM yyyy"))
                Loop
            Case Else ' 12 pay periods
                Do
                    'use the payPeriodStartDate from the previous loop,
                    'increment it by the pay period
                    If payPeriod.Count > 0 Then payPeriodStartDate = payPeriodStartDate.AddMonths(1)
                    payPeriodEndDate = payPeriodStartDate.AddMonths(1)
                    payPeriodEndDate = payPeriodEndDate.AddDays(-1)

                    If payPeriodEndDate > endDateRange Then Exit Do
                    payPeriod.Add(payPeriodStartDate.ToString("dd MMM yyyy") & "|" & payPeriodEndDate.ToString("dd MMM yyyy"))
                Loop
        End Select

        Return payPeriod
    End Function

    ''' <summary>
    ''' Gets default pay period based on current dates
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub GetPayPeriods(ByVal regionID As Integer)
        ' In year Y the window is 1 Jan of Y-2 to 31 Dec of Y+2.
        Dim startDateRange As DateTime = DateTime.Parse(String.Format("1 Jan {0}", Date.Today.Date.AddYears(-2).Year))
        Dim endDateRange As DateTime = DateTime.Parse(String.Format("31 Dec {0}", Date.Today.Date.AddYears(2).Year))
        _PayPeriodList = GetPayperiodRange(regionID, startDateRange, endDateRange)

    End Sub

    Private Shared Function FindSinglePayPeriod(ByVal regionID As Integer, ByVal startDateRange As DateTime) As List(Of String)
        Dim payPeriodStartDate As DateTime
        Dim payPeriodEndDate As DateTime

        Dim returnList As New List(Of String)

        'make sure that the pay period hasn't been started for earlier dates
        If _PayPeriodList IsNot Nothing Then _PayPeriodList.Clear()
        ' Rebuilds the list for this region, so a list left by another region is never searched.
        GetPayPeriods(regionID)

        For Each payperiod As String In _PayPeriodList
            ParsePayPeriodString(payperiod, payPeriodStartDate, payPeriodEndDate)

            If startDateRange >= payPeriodStartDate And startDateRange <= payPeriodEndDate Then
                returnList.Add(payperiod)
                Exit For
            Else
                payPeriodStartDate = Nothing
                payPeriodEndDate = Nothing
            End If
        Next

        If returnList.Count = 0 Then
            returnList.Add(startDateRange.ToString("dd MMM yyyy") & "|" & startDateRange.ToString("dd MMM yyyy"))
        End If

        Return returnList
    End Function

    ''' <summary>
    ''' Rebuilds only when the list is empty, so it relies on the caller having built it for this
    ''' region.
    ''' </summary>
    Private Shared Function FindRangePayPeriod(ByVal regionID As Integer, ByVal startDate As DateTime, ByVal endDate As DateTime) As List(Of String)
        Dim returnList As New List(Of String)

        'make sure that the pay period hasn't been started for earlier dates
        If _PayPeriodList.Count = 0 Then GetPayPeriods(regionID)

        Dim startDateDatabase As DateTime
        Dim endDateDatabase As DateTime
        For Each r As String In _PayPeriodList
            ParsePayPeriodString(r, startDateDatabase, endDateDatabase)

            'deciding pay point whether it's between start date and end date
            If startDate <= startDateDatabase And startDateDatabase <= endDate Then
                returnList.Add(startDateDatabase.ToString("dd MMM yyyy") & "|" & endDateDatabase.ToString("dd MMM yyyy"))
            ElseIf startDate <= endDateDatabase And endDateDatabase <= endDate Then
                returnList.Add(startDateDatabase.ToString("dd MMM yyyy") & "|" & endDateDatabase.ToString("dd MMM yyyy"))
            ElseIf startDateDatabase <= startDate And endDate <= endDateDatabase Then
                returnList.Add(startDateDatabase.ToString("dd MMM yyyy") & "|" & endDateDatabase.ToString("dd MMM yyyy"))
            End If
        Next

        Return returnList
    End Function

#End Region

#Region "Public Shared Methods"

    ''' <summary>
    ''' This function is different from the function in Helpers in a programatic way.  If
    ''' an upper and lower date are not specified (ie they are equal to the datevalue
    ''' </summary>
    ''' <param name="regionID"></param>
    ''' <param name="startDateRange"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetPayPeriodByRegionID(ByVal regionID As Integer, ByVal startDateRange As DateTime, Optional ByVal endDateRange As DateTime = #12/31/2070#) As List(Of String)
        GetPayPeriods(regionID)
        ' The default end date marks a single-date lookup; passing that exact date also takes this
        ' path.
        If endDateRange = #12/31/2070# Then
            Return FindSinglePayPeriod(regionID, startDateRange)
        End If

        Return FindRangePayPeriod(regionID, startDateRange, endDateRange)
    End Function

    ''' <summary>
    ''' Gets last, this, and next pay period from a given date
    ''' </summary>
    ''' <param name="regionID"></param>
    ''' <param name="dateInput"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetLastThisNextPayPeriodByRegionID(ByVal regionID As Integer, ByVal dateInput As DateTime) As List(Of String)
        Dim returnlist As New List(Of String)(3)
        Dim startDate As DateTime
        Dim endDate As DateTime

        ' Order is this period, the previous, then the next, found from the day before its start
        ' and the day after its end.
        returnlist.Add(FindSinglePayPeriod(regionID, dateInput)(0))

        ParsePayPeriodString(returnlist(0), startDate, endDate)

        returnlist.Add(FindSinglePayPeriod(regionID, startDate.AddDays(-1))(0))
        returnlist.Add(FindSinglePayPeriod(regionID, endDate.AddDays(1))(0))

        Return returnlist
    End Function

    ''' <summary>
    ''' Parses StartDate and EndDate from STring
    ''' </summary>
    ''' <param name="payPeriodString"></param>
    ''' <param name="startDate"></param>
    ''' <param name="endDate"></param>
    ''' <remarks></remarks>
    Public Shared Sub ParsePayPeriodString(ByVal payPeriodString As String, ByRef startDate As DateTime, ByRef endDate As DateTime)
        ' Expects "start|end"; without '|' tempDate(1) throws. Parsing uses the current culture,
        ' which must match the one that formatted the string.
        Dim tempDate() As String = Split(payPeriodString, "|")
        startDate = DateTime.Parse(tempDate(0))
        endDate = DateTime.Parse(tempDate(1))
    End Sub

    ''' <summary>
    ''' Clears the settings only; _PayPeriodList stays until the next public call rebuilds it.
    ''' </summary>
    Public Shared Sub ResetValues()
        _PayPeriodType = String.Empty
        _PayPeriodStart1 = String.Empty
        _PayPeriodStart2 = String.Empty
    End Sub

    ''' <summary>
    ''' Finds the betwen two and three pay periods from a keydate.
    ''' </summary>
    ''' <param name="regionID"></param>
    ''' <param name="keyDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FindSixPayPeriod(ByVal regionID As Integer, ByVal keyDate As DateTime) As List(Of String)
        ' Returns five entries: three periods before the one holding keyDate, that period, and the
        ' one after.
        Dim returnList As New List(Of String)

        'make sure that the pay period hasn't been started for earlier dates
        _PayPeriodList = GetPayperiodRange(regionID, New DateTime(keyDate.Year - 2, 1, 1), New DateTime(keyDate.Year + 2, 12, 31))

        Dim counter As Integer = 0
        Dim payperiodStartDate As DateTime
        Dim payperiodEndDate As DateTime
        ' counter ends as the index of the period holding keyDate, or the list count if none does.
        For Each payperiod As String In _PayPeriodList
            ParsePayPeriodString(payperiod, payperiodStartDate, payperiodEndDate)

            'deciding pay point whether it's between start date and end date
            If keyDate >= payperiodStartDate And keyDate <= payperiodEndDate Then
                Exit For
            Else
                counter += 1
            End If
        Next

        ' The window spans two years either side of keyDate's year, so three periods before it
        ' and one after lie inside it.
        For i As Integer = counter - 3 To counter + 1

            ParsePayPeriodString(_PayPeriodList(i), payperiodStartDate, payperiodEndDate)
            returnList.Add(payperiodStartDate.ToString("dd MMM yyyy") & "|" & payperiodEndDate.ToString("dd MMM yyyy"))
        Next

        Return returnList
    End Function

#End Region

End Class
End Namespace
