' Pairs a field name with a report title; both are read-write and stay Nothing when built with the
' empty constructor.
Namespace Data

Public Class TitleInfo

    Property FieldName As String
    Property OpsRptTitle As String

    Public Sub New()

    End Sub

    Public Sub New(fieldname As String, opsRptTitle As String)

        Me.FieldName = fieldname
        Me.OpsRptTitle = opsRptTitle

    End Sub
End Class
End Namespace
