Namespace Support
''' <summary>
''' Rounds punch times given as minutes after midnight. Each instance loads one school's in and out
''' rounding settings from the database when it is constructed.
''' </summary>
Public NotInheritable Class TimeCardRounder
    Private _noRoundingApplied As Boolean              'True indicates that both rounding increments are zero, so no rounding applies.
    Private _schoolID As Integer
    Private _roundInMinutes As Integer                 'This is the interval or increment the rounding uses.  It therefore takes the interval or increment as AN INTEGER value.
    Private _roundOutMinutes As Integer
    Private _roundInMethod As String                   'This is whether the rounding is to be forward, closest, or backward which is taken into the class as TEXT.
    Private _roundOutMethod As String
    Private _isNotIrregular As Boolean                 'This indicates whether or not the combination of punch out times and in times falls in a black or white area.  Or, is the actual combination of punch out and punch in times "irregular?"
    Private _isChildTimeCard As Boolean

    Public ReadOnly Property NoRoundingApplied As Boolean
        Get
            Return _noRoundingApplied
        End Get
    End Property
    Public ReadOnly Property RoundingInToString As String
        Get
            ' E.g. "Closest, 15".
            Return _roundInMethod & ", " & _roundInMinutes
        End Get
    End Property
    Public ReadOnly Property RoundingOutToString As String
        Get
            Return _roundOutMethod & ", " & _roundOutMinutes
        End Get
    End Property

    'This is the constructor.
    Public Sub New(schoolId As Integer, isChildTimeCard As Boolean)
        ' Constructing runs a database query and throws if any of the four settings is missing.
        _schoolID = schoolId
        _isChildTimeCard = isChildTimeCard
        'Upon instantiating the class, set the local field variables for the rounding increments/interval and the rounding directions.
        InitializeRoundingFields()
        _isNotIrregular = True
    End Sub

#Region "Main Public Class Method Variants"
    ''' <summary>
    ''' Returns False when the rounded in time falls after the rounded out time. When the out punch
    ''' is not rounded, it returns before that check.
    ''' </summary>
    Public Function GetRoundedAllValues(inDate As Date, inMinutes As Integer, outDate As Date, outMinutes As Integer, ByRef retInDate As Date, ByRef retInMinutes As Integer, ByRef retOutDate As Date, ByRef retOutMinutes As Integer, isPunchInRounded As Boolean, isPunchOutRounded As Boolean) As Boolean
        ' Reset on each call, since the field outlives earlier calls.
        _isNotIrregular = True

        If Me.NoRoundingApplied Then
            'The values come in as is in the input and come out as is in the output.
            retInDate = inDate
            retInMinutes = inMinutes
            retOutDate = outDate
            retOutMinutes = outMinutes
            Return _isNotIrregular
        End If

        If isPunchInRounded Then
            ProcessInData(inDate, inMinutes, retInDate, retInMinutes)
        Else
            retInDate = inDate
            retInMinutes = inMinutes
        End If

        If isPunchOutRounded Then
            ProcessOutData(outDate, outMinutes, retOutDate, retOutMinutes)
        Else
            retOutDate = outDate
            retOutMinutes = outMinutes
            Return _isNotIrregular
        End If

        ' -1 means there is no out time yet. ProcessOutData passes it through and the pair is
        ' treated as regular.
        If outMinutes = -1 Then
            _isNotIrregular = True
        ElseIf retInDate > retOutDate Then
            _isNotIrregular = False
        ElseIf retInDate.ToShortDateString = retOutDate.ToShortDateString And retInMinutes > retOutMinutes Then
            _isNotIrregular = False
        End If

        Return _isNotIrregular
    End Function

    ''' <summary>
    ''' Returns True whenever rounding runs. Irregularity is checked only in GetRoundedAllValues.
    ''' </summary>
    Public Function GetRoundedInValues(inDate As Date, inMinutes As Integer, ByRef retInDate As Date, ByRef retInMinutes As Integer, isRounded As Boolean) As Boolean
        If Me.NoRoundingApplied OrElse Not isRounded Then
            'The value comes in as is in the input and comes out as is in the output.
            retInDate = inDate
            retInMinutes = inMinutes
            _isNotIrregular = True
            Return _isNotIrregular
        Else
            ProcessInData(inDate, inMinutes, retInDate, retInMinutes)
            Return True
        End If
    End Function

    Public Function GetRoundedOutValues(outDate As Date, outMinutes As Integer, ByRef retOutDate As Date, ByRef retOutMinutes As Integer, inDate As Date, isRounded As Boolean) As Boolean
        If Me.NoRoundingApplied OrElse Not isRounded Then
            'The value comes in as is in the input and comes out as is in the output.
            retOutDate = outDate
            retOutMinutes = outMinutes
            _isNotIrregular = True
            Return _isNotIrregular
        Else
            ProcessOutData(outDate, outMinutes, retOutDate, retOutMinutes)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Reads the school's settings on every call, so it needs no instance. Passing Neither throws.
    ''' </summary>
    Public Shared Function GetRoundedDateTime(rawDateTime As DateTime, schoolID As Integer, inOrOut As CheckInOut) As DateTime
        If inOrOut = CheckInOut.Neither Then
            Throw New NotImplementedException()
        End If

        Dim roundTimeIn As String = "1"
        Dim roundTypeIn As String = "Forward"
        Select Case inOrOut
            Case CheckInOut.CheckIn
                roundTimeIn = Data.OptionsSchool.Load_Value_ByDescriptionSchoolID("AR_RoundTimeIn", schoolID)
                roundTypeIn = Data.OptionsSchool.Load_Value_ByDescriptionSchoolID("AR_RoundTypeIn", schoolID)
            Case CheckInOut.CheckOut
                roundTimeIn = Data.OptionsSchool.Load_Value_ByDescriptionSchoolID("AR_RoundTimeOut ", schoolID)
                roundTypeIn = Data.OptionsSchool.Load_Value_ByDescriptionSchoolID("AR_RoundTypeOut", schoolID)
            Case CheckInOut.Neither
                Return rawDateTime
        End Select

        ' Zero would divide by zero in the Mod loop. An interval of 1 leaves the minute unchanged
        ' and only drops the seconds.
        If roundTimeIn = "0" Then
            roundTimeIn = "1"
        End If

        Dim increment As Integer

        If roundTypeIn.Equals("Forward", StringComparison.OrdinalIgnoreCase) Then
            increment = 1
        ElseIf roundTypeIn.Equals("Closest", StringComparison.OrdinalIgnoreCase) Then
            ' The closest direction is decided against the interval's grid. E.g. with interval 15, 8:07 is 487 minutes,
            ' and Fix(32.47 + 0.5) * 15 = 480, which is below 487, so it steps back. 8:08 gives
            ' 495 and steps forward.
            Dim ts As TimeSpan = New TimeSpan(rawDateTime.Hour, rawDateTime.Minute, 0)

            If CInt(Fix(ts.TotalMinutes / Int32.Parse(roundTimeIn) + 0.5)) * Int32.Parse(roundTimeIn) >= ts.TotalMinutes Then
                increment = 1
            Else
                increment = -1
            End If
        ElseIf roundTypeIn.StartsWith("Back", StringComparison.OrdinalIgnoreCase) Then
            increment = -1
        End If

        ' Steps one minute at a time until the minute is a multiple of the interval. Int32.Parse
        ' throws if the interval text is not numeric. E.g. with interval 15, forward from 8:07
        ' reaches 8:15.
        While rawDateTime.Minute Mod Int32.Parse(roundTimeIn) <> 0
            rawDateTime = rawDateTime.AddMinutes(increment)
        End While

        ' Rebuilding through text drops seconds and milliseconds. The round trip uses the current
        ' culture's date format.
        rawDateTime = Date.Parse(rawDateTime.Date & " " & rawDateTime.Hour & ":" & rawDateTime.Minute & ":0")

        Return rawDateTime
    End Function

#End Region

#Region "Class Methods and Functions"
    ''' <summary>
    ''' Expects four result sets of one row each, with text in the first column: in minutes, out
    ''' minutes, in method, out method. Minutes are parsed as integers, so non-numeric text throws.
    ''' </summary>
    Private Sub InitializeRoundingFields()
        Using sdal As New DataAccess.SqlDataAccessLayer
            sdal.CreateConnection(DataAccess.DatabaseHelper.GetConnectionString)
            If _isChildTimeCard Then
                sdal.Query = "AR_Rounding_Initialization"
            Else
                sdal.Query = "PR_Rounding_Initialization"
            End If
            sdal.AddParameter("@SchoolID", SqlDbType.Int, 0, ParameterDirection.Input, _schoolID)
            Using reader As SqlClient.SqlDataReader = sdal.ExecuteReader()
                If Not reader.Read() Then
                    Throw New InvalidOperationException("RoundInMinutes not found in reader")
                End If
                _roundInMinutes = Integer.Parse(reader.GetString(0))

                If Not reader.NextResult OrElse Not reader.Read Then
                    Throw New InvalidOperationException("RoundOutMinutes not found in reader")
                End If
                _roundOutMinutes = Integer.Parse(reader.GetString(0))

                If Not reader.NextResult OrElse Not reader.Read Then
                    Throw New InvalidOperationException("RoundInMethod not found in reader")
                End If
                _roundInMethod = reader.GetString(0)

                If Not reader.NextResult OrElse Not reader.Read Then
                    Throw New InvalidOperationException("RoundOutMethod not found in reader")
                End If
                _roundOutMethod = reader.GetString(0)
            End Using
        End Using

        ' Rounding is turned off only when both intervals are zero. A single zero is handled again
        ' in ProcessInData or ProcessOutData.
        If _roundInMinutes = 0 And _roundOutMinutes = 0 Then
            _noRoundingApplied = True
        Else
            _noRoundingApplied = False
        End If
    End Sub


    Private Sub ProcessInData(inDate As Date, inMinutes As Integer, ByRef retInDate As Date, ByRef retInMinutes As Integer)
        'Get out of here fast in case it is all zero's.
        If _roundInMinutes = 0 Or inMinutes = 0 Then
            retInDate = inDate
            retInMinutes = inMinutes
            Exit Sub
        End If

        Dim arg1 As Double = (inMinutes / _roundInMinutes)

        ' Methods are matched by first letter: c is closest, b is back, and anything else rounds
        ' forward. E.g. 487 with 15 gives 480, 480 and 495. Math.Round rounds halves to even, so
        ' with interval 10, 25 gives 20 but 35 gives 40.
        If _roundInMethod.ToLower.StartsWith("c") Then
            retInMinutes = CInt(Math.Round(arg1) * _roundInMinutes)
        ElseIf _roundInMethod.ToLower.StartsWith("b") Then
            retInMinutes = CInt(Math.Floor(arg1) * _roundInMinutes)
        Else
            retInMinutes = CInt(Math.Ceiling(arg1) * _roundInMinutes)
        End If

        ' A result at or past midnight becomes minute 0 of the next day. E.g. 1435 forward by 15
        ' gives 1440, which becomes minute 0 of the next day.
        If retInMinutes >= 1440 Then
            retInDate = DateAdd(DateInterval.Day, 1, inDate)
            retInMinutes = 0
        Else
            retInDate = inDate
        End If
    End Sub

    Private Sub ProcessOutData(outDate As Date, outMinutes As Integer, ByRef retOutDate As Date, ByRef retOutMinutes As Integer)
        ' Below 1 covers 0 and the -1 no-out-time marker.
        If _roundOutMinutes = 0 Or outMinutes < 1 Then
            retOutDate = outDate
            retOutMinutes = outMinutes
            Exit Sub
        End If

        Dim arg1 As Double = (outMinutes / _roundOutMinutes)

        If _roundOutMethod.ToLower.StartsWith("c") Then
            retOutMinutes = CInt(Math.Round(arg1) * _roundOutMinutes)
        ElseIf _roundOutMethod.ToLower.StartsWith("b") Then
            retOutMinutes = CInt(Math.Floor(arg1) * _roundOutMinutes)
        Else
            retOutMinutes = CInt(Math.Ceiling(arg1) * _roundOutMinutes)
        End If

        ' A result at or past 1440 becomes minute 0 of the next day.
        If retOutMinutes >= 1440 Then
            retOutDate = DateAdd(DateInterval.Day, 1, outDate)
            retOutMinutes = 0
        Else
            retOutDate = outDate
        End If
    End Sub

#End Region
End Class
End Namespace
