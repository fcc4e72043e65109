' Loads a school's enrollment rows for a date range through a stored procedure and expands each
' row into one entry per calendar day it covers, grouped by child-school ID. Every entry the
' caller gets back is set to False.
Imports CorporateV10.DataAccess
Imports CorporateV10.Data

Namespace FTE
    Public NotInheritable Class EnrollmentCollection

        Public Sub New()
        End Sub

        Public Shared Function GetEnrollmentDictionary(schoolID As Integer, startDate As DateTime, endDate As DateTime) As Dictionary(Of Integer, Dictionary(Of Date, Boolean))

            Dim dictDictionary As New Dictionary(Of Integer, Dictionary(Of Date, Boolean))

            ' Type-table ID of the Enrolled status, passed so the procedure can filter on it.
            Dim enrolledID As Integer = CorporateV10.Data.TypesTable.GetTypesTableID("EnrollmentStatus", "Enrolled")

            Using de As New SqlDataAccessLayer
                de.CreateConnection(DatabaseHelper.GetConnectionString, Nothing)
                de.Query = "AR_Enrollment_LoadAllBySchoolID"
                de.AddParameter("@SchoolID", schoolID)
                de.AddParameter("@EnrolledTID", enrolledID)
                de.AddParameter("@StartDate", startDate)
                de.AddParameter("@EndDate", endDate)

                ' If no table comes back, the empty dictionary is returned.
                Using dt As DataTable = de.ExecuteDataTable
                    If dt IsNot Nothing Then
                        Dim childSchoolID As Integer
                        Dim enrollmentStartDate As Date
                        Dim enrollmentEndDate As Date
                        Dim currentCalendarDate As Date

                        For i = 0 To dt.Rows.Count - 1

                            childSchoolID = CInt(dt.Rows(i)("ChildSchoolID"))
                            enrollmentStartDate = CDate(dt.Rows(i)("StartDate"))
                            enrollmentEndDate = CDate(dt.Rows(i)("EndDate"))

                            ' Walks each day from startDate through endDate inclusive. For
                            ' example, a 1–5 March range with an enrollment of 3–10 March adds 3,
                            ' 4 and 5 March.
                            currentCalendarDate = startDate
                            Do While currentCalendarDate <= endDate
                                If currentCalendarDate >= enrollmentStartDate AndAlso currentCalendarDate <= enrollmentEndDate Then
                                    ' The inner dictionary is created only when a child has at
                                    ' least one covered day, so children with none are absent.
                                    If Not dictDictionary.ContainsKey(childSchoolID) Then
                                        dictDictionary.Add(childSchoolID, New Dictionary(Of Date, Boolean))
                                    End If
                                    ' Add throws if the date is already there, as when two rows
                                    ' for the same child overlap.
                                    dictDictionary(childSchoolID).Add(currentCalendarDate, False)
                                End If


                                currentCalendarDate = currentCalendarDate.AddDays(1)
                            Loop

                        Next

                    End If
                End Using

            End Using

            Return dictDictionary

        End Function

    End Class

End Namespace
