' Stands in for Microsoft Excel's interop assembly (Microsoft.Office.Interop.Excel): the Excel
' application object and its Workbooks collection. No Excel runs: CreateObject("Excel.Application")
' finds this class by its ProgId, and workbooks are read and written through NPOI.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Excel

    <ProgId("Excel.Application")>
    Public Class Application
        Private ReadOnly _workbooks As New Workbooks()

        Public Property DisplayAlerts As Boolean = True
        Public Property Visible As Boolean

        Public ReadOnly Property Workbooks As Workbooks
            Get
                Return _workbooks
            End Get
        End Property
    End Class

    Public Class Workbooks
        ''' <summary>Reads an .xls or .xlsx file (told apart by its content). As in Excel, a file
        ''' that is marked read-only or cannot be opened for writing opens read-only.</summary>
        Public Function Open(Filename As String) As Workbook
            Dim isReadOnly As Boolean = (File.GetAttributes(Filename) And FileAttributes.ReadOnly) = FileAttributes.ReadOnly
            If Not isReadOnly Then
                Try
                    Using New FileStream(Filename, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                    End Using
                Catch ex As IOException
                    isReadOnly = True
                Catch ex As UnauthorizedAccessException
                    isReadOnly = True
                End Try
            End If
            Return Workbook.Load(Filename, isReadOnly)
        End Function

        ''' <summary>A new workbook with one sheet, "Sheet1", as Excel makes it.</summary>
        Public Function Add(Optional Template As Object = Nothing) As Workbook
            Return Workbook.CreateNew()
        End Function
    End Class

End Namespace
