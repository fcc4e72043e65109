' Holds one person's time-card summary: an id, a name, and a two-level dictionary of
' TCSummaryHoursByPayCodeItem entries keyed first by one integer and then by another.
Namespace Data

    Public Class TCPersonSummary

        Private _PersonID As Integer
        Private _EmployeeName As String
        Private _DeptOrWorkAreaDictionary As Dictionary(Of Integer, Dictionary(Of Integer, TCSummaryHoursByPayCodeItem))

        Public Property PersonID As Integer
            Get
                Return _PersonID
            End Get
            Set(value As Integer)
                _PersonID = value
            End Set
        End Property

        Public Property EmployeeName As String
            Get
                Return _EmployeeName
            End Get
            Set(value As String)
                _EmployeeName = value
            End Set
        End Property

        Public Property DeptOrWorkAreaDictionary As Dictionary(Of Integer, Dictionary(Of Integer, TCSummaryHoursByPayCodeItem))
            Get
                Return _DeptOrWorkAreaDictionary
            End Get
            Set(value As Dictionary(Of Integer, Dictionary(Of Integer, TCSummaryHoursByPayCodeItem)))
                _DeptOrWorkAreaDictionary = value
            End Set
        End Property

        ''' <summary>
        ''' Only the outer dictionary is created here. Each outer key needs its own inner dictionary
        ''' before items can be added under it.
        ''' </summary>
        Public Sub New()
            DeptOrWorkAreaDictionary = New Dictionary(Of Integer, Dictionary(Of Integer, TCSummaryHoursByPayCodeItem))
        End Sub

        Public Sub New(personID As Integer, personName As String)
            ' Chaining to New() first guarantees the outer dictionary exists before the id and
            ' name are assigned.
            Me.New()

            Me.PersonID = personID
            Me.EmployeeName = personName
        End Sub

    End Class

End Namespace
