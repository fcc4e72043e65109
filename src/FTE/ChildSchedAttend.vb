' Three nested holders for schedule and attendance data. The per-child object keeps minute totals
' and a date-keyed dictionary of day records, and each day record keeps its own integer-keyed
' dictionary of classroom records. Statuses start as NoError, and text fields start as empty or
' space-filled strings.
Imports CorporateV10.Support

Namespace FTE

	Public NotInheritable Class ChildSchedAttend

		Public Property TotalAttendMinutes As Integer
		Public Property TotalSchedMinutes As Integer
		Public Property AttendDataStatus As AttendStatus = AttendStatus.NoError

		''' <summary>
		''' 37 is only the starting capacity, so the dictionary still grows past 37 days.
		''' </summary>
		Public Property DayDetailDictionary As Dictionary(Of Date, ChildSchedAttendDayDetail) = New Dictionary(Of Date, ChildSchedAttendDayDetail)(37)

		Public Property PrimaryClassroomID As Integer
		Public Property PrimaryClassroomName As String = String.Empty

	End Class

	Public NotInheritable Class ChildSchedAttendClassroomDetail

		Public Property WorkAreaName As String = String.Empty
		''' <summary>
		''' Each new instance gets its own strings of 1440 spaces, here and in the day record.
		''' </summary>
		Public Property AttendString As String = New String(" "c, 1440)
		Public Property SchedString As String = New String(" "c, 1440)
		Public Property AttendStatus As AttendStatus = AttendStatus.NoError
		Public Property SchedInOutTimes As String = String.Empty
		Public Property AttendInOutTimes As String = String.Empty
		Public Property WorkAreaSortOrder As Integer

	End Class

	Public NotInheritable Class ChildSchedAttendDayDetail

		Public Property DayTotalSched As String = New String(" "c, 1440)
		Public Property DayTotalAttend As String = New String(" "c, 1440)
		Public Property DayAttendStatus As AttendStatus = AttendStatus.NoError

		''' <summary>
		''' 3 is likewise only the starting capacity, not a limit on classrooms.
		''' </summary>
		Public Property ClassroomDetail As Dictionary(Of Integer, ChildSchedAttendClassroomDetail) = New Dictionary(Of Integer, ChildSchedAttendClassroomDetail)(3)

	End Class

End Namespace
