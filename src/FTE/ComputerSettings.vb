Imports System.Globalization

Namespace FTE

    Public NotInheritable Class ComputerSettings

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Empty means not yet worked out. Each mask is computed once on first read and then kept
        ''' for the process, so a later culture change is not picked up.
        ''' </summary>
        Private Shared _EditMask As String = String.Empty
        Private Shared _EditMaskReport As String = String.Empty

        Public Shared ReadOnly Property ProTimeFormat As String
            Get
                If _EditMask = String.Empty Then
                    GetTimeFormat()
                End If
                Return _EditMask
            End Get
        End Property

        Public Shared ReadOnly Property ProTimeFormatReporting As String
            Get
                If _EditMaskReport = String.Empty Then
                    GetTimeFormatReport()
                End If
                Return _EditMaskReport
            End Get
        End Property

        Private Shared Sub GetTimeFormatReport()
            '' this is not consistent between 24hr you do not get hour as 2 R essentially we want to always show 2 R.
            '' so look to find 12 vs 24 hr then set.  THis is a fudge for Excel and reporting
            Dim dtFI As DateTimeFormatInfo = CultureInfo.CurrentUICulture.DateTimeFormat
            ' Only the first character is tested: a leading H means a 24-hour culture. An empty
            ' pattern makes Substring throw.
            If dtFI.LongTimePattern.Substring(0, 1) = "H" Then
                _EditMaskReport = "HH:mm"
            ElseIf dtFI.AMDesignator.Substring(0, 1) = "A" Then
                _EditMaskReport = "hh:mm AM"
            Else
                _EditMaskReport = "hh:mm am"
            End If
        End Sub
        Private Shared Sub GetTimeFormat()
            '' this is not consistent between 24hr you do not get hour as 12 V igther going to be HH or hh
            '' but you do get tt for AM or PM indicator if 12 hr though e.g. '9:05 AM' as tt.
            '' DO NOT MAKE THIS FROM dtFI.ShortTimePattern as say de-DE does not make this consistent
            '' just LongTimePattern
            Dim dtFI As DateTimeFormatInfo = CultureInfo.CurrentUICulture.DateTimeFormat
            ' Same 24-hour test as the report mask, on LongTimePattern only.
            If dtFI.LongTimePattern.Substring(0, 1) = "H" Then
                _EditMask = "HH:mm"
            Else
                ' tt shows the culture's own AM/PM designator.
                _EditMask = "hh:mm tt"
            End If
        End Sub

   End Class

End Namespace
