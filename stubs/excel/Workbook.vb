' Stands in for Microsoft Excel's interop assembly (Microsoft.Office.Interop.Excel): a workbook,
' its Sheets collection and its Names, held as an NPOI workbook.
Imports System.IO
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel

Namespace Microsoft.Office.Interop.Excel

    Public Class Workbook
        Friend Book As IWorkbook
        Private _path As String
        Private _readOnly As Boolean
        Private ReadOnly _styles As New Dictionary(Of String, ICellStyle)
        Private ReadOnly _fonts As New Dictionary(Of String, IFont)

        Private Sub New(book As IWorkbook, path As String, isReadOnly As Boolean)
            Me.Book = book
            _path = path
            _readOnly = isReadOnly
        End Sub

        Friend Shared Function Load(path As String, isReadOnly As Boolean) As Workbook
            ' Read whole into memory so no file handle is kept while the workbook is open.
            Dim ms As New MemoryStream(File.ReadAllBytes(path))
            Return New Workbook(WorkbookFactory.Create(ms), System.IO.Path.GetFullPath(path), isReadOnly)
        End Function

        Friend Shared Function CreateNew() As Workbook
            Dim book As New XSSFWorkbook()
            book.CreateSheet("Sheet1")
            Return New Workbook(book, Nothing, False)
        End Function

        Public ReadOnly Property [ReadOnly] As Boolean
            Get
                Return _readOnly
            End Get
        End Property

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return New Sheets(Me)
            End Get
        End Property

        Public ReadOnly Property Sheets As Sheets
            Get
                Return New Sheets(Me)
            End Get
        End Property

        Public ReadOnly Property Names As Names
            Get
                Return New Names(Me)
            End Get
        End Property

        ''' <summary>Closes without saving (as Excel does with alerts off).</summary>
        Public Sub Close(Optional SaveChanges As Object = Nothing, Optional Filename As Object = Nothing, Optional RouteWorkbook As Object = Nothing)
            Book = Nothing
            _styles.Clear()
            _fonts.Clear()
        End Sub

        ''' <summary>Locks the workbook structure (.xlsx; NPOI has no structure lock for .xls).</summary>
        Public Sub Protect(Optional Password As Object = Nothing, Optional [Structure] As Object = Nothing, Optional Windows As Object = Nothing)
            Dim x = TryCast(Book, XSSFWorkbook)
            If x IsNot Nothing Then x.LockStructure()
        End Sub

        Public Sub Unprotect(Optional Password As Object = Nothing)
            Dim x = TryCast(Book, XSSFWorkbook)
            If x IsNot Nothing Then x.UnlockStructure()
        End Sub

        ''' <summary>Writes the workbook in the format given (xlWorkbookNormal: .xls, xlOpenXMLWorkbook:
        ''' .xlsx; none: the format it has), to Filename or else where it was opened.</summary>
        Public Sub SaveAs(Optional Filename As Object = Nothing, Optional FileFormat As Object = Nothing, Optional Password As Object = Nothing,
                          Optional WriteResPassword As Object = Nothing, Optional ReadOnlyRecommended As Object = Nothing,
                          Optional CreateBackup As Object = Nothing, Optional AccessMode As XlSaveAsAccessMode = XlSaveAsAccessMode.xlNoChange)
            Dim target As String = If(Filename Is Nothing, _path, CStr(Filename))
            If String.IsNullOrEmpty(target) Then Throw New ArgumentException("SaveAs needs a file name for a new workbook.")
            If FileFormat IsNot Nothing Then
                Dim wantXlsx As Boolean
                Select Case CInt(FileFormat)
                    Case XlFileFormat.xlWorkbookNormal : wantXlsx = False
                    Case XlFileFormat.xlOpenXMLWorkbook : wantXlsx = True
                    Case Else : Throw New ArgumentException(String.Format("FileFormat {0} is not supported.", FileFormat))
                End Select
                If wantXlsx <> TypeOf Book Is XSSFWorkbook Then
                    Book = BookConverter.Convert(Book, wantXlsx)
                    _styles.Clear()
                    _fonts.Clear()
                End If
            End If
            Using fs As New FileStream(target, FileMode.Create, FileAccess.Write)
                Book.Write(fs, True)
            End Using
            _path = System.IO.Path.GetFullPath(target)
            _readOnly = False
        End Sub

        ''' <summary>A style like baseStyle with one change, made once per (base, change) so the
        ''' workbook's style table stays small.</summary>
        Friend Function DeriveStyle(baseStyle As ICellStyle, key As String, change As Action(Of ICellStyle)) As ICellStyle
            ' A cell's default format: in .xls the first 15 formats are cell styles, the 16th is the default.
            If baseStyle Is Nothing Then baseStyle = Book.GetCellStyleAt(If(TypeOf Book Is HSSFWorkbook, 15S, 0S))
            Dim k As String = baseStyle.Index & "|" & key
            Dim s As ICellStyle = Nothing
            If Not _styles.TryGetValue(k, s) Then
                s = Book.CreateCellStyle()
                s.CloneStyleFrom(baseStyle)
                change(s)
                _styles(k) = s
            End If
            Return s
        End Function

        ''' <summary>A font like baseFont with one change, made once per (base, change).</summary>
        Friend Function DeriveFont(baseFont As IFont, key As String, change As Action(Of IFont)) As IFont
            Dim k As String = baseFont.Index & "|" & key
            Dim f As IFont = Nothing
            If Not _fonts.TryGetValue(k, f) Then
                f = Book.CreateFont()
                f.FontName = baseFont.FontName
                f.FontHeight = baseFont.FontHeight
                f.IsBold = baseFont.IsBold
                f.IsItalic = baseFont.IsItalic
                f.Underline = baseFont.Underline
                f.IsStrikeout = baseFont.IsStrikeout
                f.TypeOffset = baseFont.TypeOffset
                Dim rgb = BookConverter.FontRgb(Book, baseFont)
                If rgb IsNot Nothing Then BookConverter.SetFontRgb(Book, f, rgb) Else f.Color = baseFont.Color
                change(f)
                _fonts(k) = f
            End If
            Return f
        End Function
    End Class

    Public Class Sheets
        Implements IEnumerable

        Private ReadOnly _wb As Workbook

        Friend Sub New(wb As Workbook)
            _wb = wb
        End Sub

        ''' <summary>A sheet by name (case does not matter, as in Excel) or by 1-based number.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                Dim book = _wb.Book
                If TypeOf Index Is String Then
                    For i As Integer = 0 To book.NumberOfSheets - 1
                        If String.Compare(book.GetSheetName(i), CStr(Index), StringComparison.OrdinalIgnoreCase) = 0 Then
                            Return New Worksheet(_wb, book.GetSheetAt(i))
                        End If
                    Next
                Else
                    Dim n As Integer = CInt(Index)
                    If n >= 1 AndAlso n <= book.NumberOfSheets Then Return New Worksheet(_wb, book.GetSheetAt(n - 1))
                End If
                Throw New System.Runtime.InteropServices.COMException("Invalid index.", &H8002000B)
            End Get
        End Property

        ''' <summary>As Excel: a new sheet "SheetN" before the active sheet, which it becomes.</summary>
        Public Function Add(Optional Before As Object = Nothing, Optional After As Object = Nothing, Optional Count As Object = Nothing, Optional Type As Object = Nothing) As Object
            Dim book = _wb.Book
            Dim n As Integer = book.NumberOfSheets + 1
            While book.GetSheetIndex("Sheet" & n) >= 0
                n += 1
            End While
            Dim active As Integer = book.ActiveSheetIndex
            Dim sheet = book.CreateSheet("Sheet" & n)
            book.SetSheetOrder(sheet.SheetName, active)
            Dim ws As New Worksheet(_wb, sheet)
            ws.Activate()
            Return ws
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim list As New List(Of Worksheet)
            For i As Integer = 0 To _wb.Book.NumberOfSheets - 1
                list.Add(New Worksheet(_wb, _wb.Book.GetSheetAt(i)))
            Next
            Return list.GetEnumerator()
        End Function
    End Class

    Public Class Names
        Private ReadOnly _wb As Workbook

        Friend Sub New(wb As Workbook)
            _wb = wb
        End Sub

        ''' <summary>A workbook-level name for the range; an existing one of that name is replaced.</summary>
        Public Sub Add(Name As String, RefersTo As Range)
            Dim book = _wb.Book
            Dim n As IName = Nothing
            For Each existing In book.GetNames(Name)
                If existing.SheetIndex = -1 Then n = existing
            Next
            If n Is Nothing Then
                n = book.CreateName()
                n.NameName = Name
            End If
            n.RefersToFormula = RefersTo.Address()
        End Sub
    End Class

End Namespace
