' Declares two plain record shapes holding hour totals per category. Every property has a default,
' so a fresh record holds no Nothing values: text fields start empty or "0", and each total starts
' at zero.
Namespace Data
Public Class DominionPayRecord
    Public Property EmpNum As String = ""
    Public Property Division As String = "0"
    Public Property Deparment As String = "0"
    Public Property Name As String = ""
    ''' <summary>
    ''' Decimal keeps fractional hours such as 7.5 exact when added, without binary rounding.
    ''' </summary>
    Public Property H01_Hours As Decimal = 0.0
    Public Property H02_Hours As Decimal = 0.0
    Public Property H03_Hours As Decimal = 0.0
    Public Property H04_Hours As Decimal = 0.0
    Public Property H22_Hours As Decimal = 0.0
End Class

Public Class DominionPayRecordBrivalin
    Public Property Key As String = ""
    Public Property Division As String = "0"
    Public Property Name As String = "0"
    Public Property STHours As Decimal = 0.0
    Public Property OTHours As Decimal = 0.0
    Public Property PTOHours As Decimal = 0.0
    Public Property HolidayHours As Decimal = 0.0
    Public Property Covid As Decimal = 0.0
    Public Property Birthday As Decimal = 0.0
    Public Property FloatingHoliday As Decimal = 0.0
    Public Property Bereavement As Decimal = 0.0
End Class
End Namespace
