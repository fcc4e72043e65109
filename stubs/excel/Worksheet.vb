' Stands in for Microsoft Excel's interop assembly (Microsoft.Office.Interop.Excel): a worksheet,
' held as an NPOI sheet.
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports NPOI.XSSF.UserModel

Namespace Microsoft.Office.Interop.Excel

    Public Class Worksheet
        Friend ReadOnly Parent As Workbook
        Friend ReadOnly Sheet As ISheet

        Friend Sub New(parent As Workbook, sheet As ISheet)
            Me.Parent = parent
            Me.Sheet = sheet
        End Sub

        Public Property Name As String
            Get
                Return Sheet.SheetName
            End Get
            Set(value As String)
                Parent.Book.SetSheetName(Parent.Book.GetSheetIndex(Sheet), value)
            End Set
        End Property

        Public Sub Activate()
            Dim i As Integer = Parent.Book.GetSheetIndex(Sheet)
            Parent.Book.SetActiveSheet(i)
            Parent.Book.SetSelectedTab(i)
        End Sub

        ''' <summary>All cells of the sheet.</summary>
        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, 0, 0, LastRow, LastColumn)
            End Get
        End Property

        ''' <summary>All columns of the sheet (the same cells as Cells).</summary>
        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Me, 0, 0, LastRow, LastColumn)
            End Get
        End Property

        ''' <summary>Range("A1"), Range("A1:G4"), Range("A1", "G4") or Range(Cells(r, c), Cells(r, c)).</summary>
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Dim a = ToRange(Cell1)
                If Cell2 Is Nothing Then Return a
                Dim b = ToRange(Cell2)
                Return New Range(Me, Math.Min(a.R1, b.R1), Math.Min(a.C1, b.C1), Math.Max(a.R2, b.R2), Math.Max(a.C2, b.C2))
            End Get
        End Property

        Private Function ToRange(cell As Object) As Range
            Dim r = TryCast(cell, Range)
            If r IsNot Nothing Then Return r
            Dim a = CellRangeAddress.ValueOf(CStr(cell))
            Return New Range(Me, a.FirstRow, a.FirstColumn, a.LastRow, a.LastColumn)
        End Function

        ''' <summary>Protects the sheet (contents, objects, scenarios), with no password unless one is given.</summary>
        Public Sub Protect(Optional Password As Object = Nothing)
            Dim xs = TryCast(Sheet, XSSFSheet)
            If Password Is Nothing AndAlso xs IsNot Nothing Then
                xs.EnableLocking()
                xs.LockObjects(True)
                xs.LockScenarios(True)
            Else
                Sheet.ProtectSheet(If(Password Is Nothing, "", CStr(Password)))
            End If
        End Sub

        Public Sub Unprotect(Optional Password As Object = Nothing)
            ' The Password argument is ignored and protection is always removed. Excel's Unprotect
            ' raises an error when the password does not match the one the sheet was protected
            ' with.
            Sheet.ProtectSheet(Nothing)
        End Sub

        Friend ReadOnly Property LastRow As Integer
            Get
                Return Parent.Book.SpreadsheetVersion.LastRowIndex
            End Get
        End Property

        Friend ReadOnly Property LastColumn As Integer
            Get
                Return Parent.Book.SpreadsheetVersion.LastColumnIndex
            End Get
        End Property
    End Class

End Namespace
