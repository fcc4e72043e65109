' Stands in for Microsoft Excel's interop assembly (Microsoft.Office.Interop.Excel): a range of
' cells and its Font, read and written through NPOI.
Imports System.Globalization
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util

Namespace Microsoft.Office.Interop.Excel

    Public Class Range
        Friend ReadOnly Ws As Worksheet
        Friend ReadOnly R1, C1, R2, C2 As Integer ' 0-based, inclusive

        Friend Sub New(ws As Worksheet, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer)
            Me.Ws = ws
            Me.R1 = r1 : Me.C1 = c1 : Me.R2 = r2 : Me.C2 = c2
        End Sub

        Private ReadOnly Property AllColumns As Boolean ' whole rows
            Get
                Return C1 = 0 AndAlso C2 = Ws.LastColumn
            End Get
        End Property

        Private ReadOnly Property AllRows As Boolean ' whole columns
            Get
                Return R1 = 0 AndAlso R2 = Ws.LastRow
            End Get
        End Property

        ''' <summary>Cells(row, col): the cell at that 1-based place in the range; setting it sets
        ''' the cell's value.</summary>
        Default Public Property Item(RowIndex As Object, ColumnIndex As Object) As Object
            Get
                Dim r As Integer = R1 + CInt(RowIndex) - 1
                Dim c As Integer = C1 + CInt(ColumnIndex) - 1
                Return New Range(Ws, r, c, r, c)
            End Get
            Set(value As Object)
                CType(Item(RowIndex, ColumnIndex), Range).Value = value
            End Set
        End Property

        ''' <summary>A single cell's value (Double, String, Boolean, Date or Nothing); a larger
        ''' range gives a 1-based two-dimensional array. Setting it sets every cell.</summary>
        Public Property Value As Object
            Get
                Return GetValue(True)
            End Get
            Set(value As Object)
                SetValue(value)
            End Set
        End Property

        ''' <summary>As Value, but dates come back as Double serial numbers.</summary>
        Public Property Value2 As Object
            Get
                Return GetValue(False)
            End Get
            Set(value As Object)
                SetValue(value)
            End Set
        End Property

        Public Property NumberFormat As Object
            Get
                ' Only the first cell is read; Excel gives a null value when the range's cells
                ' have different formats.
                Dim c = FirstCell()
                Return If(c Is Nothing, "General", c.CellStyle.GetDataFormatString())
            End Get
            Set(value As Object)
                Dim fmt As String = CStr(value)
                Dim idx As Short = Ws.Parent.Book.CreateDataFormat().GetFormat(fmt)
                ApplyStyle("fmt|" & fmt, Sub(s) s.DataFormat = idx)
            End Set
        End Property

        Public Property HorizontalAlignment As Object
            Get
                Dim c = FirstCell()
                If c IsNot Nothing AndAlso c.CellStyle.Alignment = NPOI.SS.UserModel.HorizontalAlignment.Left Then Return XlHAlign.xlHAlignLeft
                ' Centre, right and every other alignment also read as 1 here, where Excel gives
                ' each its own constant.
                Return 1 ' xlGeneral
            End Get
            Set(value As Object)
                ' Any value other than left alignment is stored as general alignment, unlike
                ' Excel, which applies centre, right and the rest.
                Dim a = If(CInt(value) = XlHAlign.xlHAlignLeft, NPOI.SS.UserModel.HorizontalAlignment.Left, NPOI.SS.UserModel.HorizontalAlignment.General)
                ApplyStyle("align|" & CInt(a), Sub(s) s.Alignment = a)
            End Set
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return New Font(Me)
            End Get
        End Property

        Public ReadOnly Property EntireColumn As Range
            Get
                Return New Range(Ws, 0, C1, Ws.LastRow, C2)
            End Get
        End Property

        Public ReadOnly Property EntireRow As Range
            Get
                Return New Range(Ws, R1, 0, R2, Ws.LastColumn)
            End Get
        End Property

        ''' <summary>Removes the cells' values and formats.</summary>
        Public Sub Clear()
            Dim sheet = Ws.Sheet
            If AllRows AndAlso AllColumns Then
                For Each row In ExistingRows()
                    sheet.RemoveRow(row)
                Next
                For i As Integer = sheet.NumMergedRegions - 1 To 0 Step -1
                    sheet.RemoveMergedRegion(i)
                Next
            Else
                ' Merged regions inside a part of the sheet are kept here, though Excel's Clear
                ' removes their merging along with the formats.
                For Each cell In ExistingCells()
                    cell.Row.RemoveCell(cell)
                Next
            End If
        End Sub

        ''' <summary>Fits the width of each used column of the range to its contents (NPOI measures
        ''' the text with the fonts the machine has).</summary>
        Public Sub AutoFit()
            Dim last As Integer = -1
            For Each row In ExistingRows()
                last = Math.Max(last, row.LastCellNum - 1)
            Next
            ' Only column widths are fitted: whole rows get no height fit, and a range that is
            ' neither whole rows nor whole columns raises no error, as it does in Excel.
            For c As Integer = C1 To Math.Min(C2, last)
                Ws.Sheet.AutoSizeColumn(c)
            Next
        End Sub

        ''' <summary>'Sheet'!$A$1:$G$4, as a defined name refers to it.</summary>
        Friend Function Address() As String
            If R1 = R2 AndAlso C1 = C2 Then
                Return New CellReference(Ws.Sheet.SheetName, R1, C1, True, True).FormatAsString()
            End If
            Return New CellRangeAddress(R1, R2, C1, C2).FormatAsString(Ws.Sheet.SheetName, True)
        End Function

        Friend Function FirstCell() As ICell
            Dim row = Ws.Sheet.GetRow(R1)
            Return If(row Is Nothing, Nothing, row.GetCell(C1))
        End Function

        Private Function ExistingRows() As List(Of IRow)
            Dim rows As New List(Of IRow)
            Dim e = Ws.Sheet.GetRowEnumerator()
            While e.MoveNext()
                Dim row = CType(e.Current, IRow)
                If row.RowNum >= R1 AndAlso row.RowNum <= R2 Then rows.Add(row)
            End While
            Return rows
        End Function

        Private Function ExistingCells() As List(Of ICell)
            Dim cells As New List(Of ICell)
            For Each row In ExistingRows()
                For Each cell In row.Cells
                    If cell.ColumnIndex >= C1 AndAlso cell.ColumnIndex <= C2 Then cells.Add(cell)
                Next
            Next
            Return cells
        End Function

        ''' <summary>The cells of a bounded range, made where missing; of whole rows or columns,
        ''' only the cells that exist.</summary>
        Private Function AllCells() As List(Of ICell)
            If AllRows OrElse AllColumns Then Return ExistingCells()
            Dim cells As New List(Of ICell)
            For r As Integer = R1 To R2
                For c As Integer = C1 To C2
                    cells.Add(GetOrCreateCell(r, c))
                Next
            Next
            Return cells
        End Function

        ''' <summary>A new cell takes its row's or column's format, as in Excel.</summary>
        Private Function GetOrCreateCell(r As Integer, c As Integer) As ICell
            Dim row = Ws.Sheet.GetRow(r)
            If row Is Nothing Then row = Ws.Sheet.CreateRow(r)
            Dim cell = row.GetCell(c)
            If cell Is Nothing Then
                cell = row.CreateCell(c)
                Dim style = If(row.RowStyle, Ws.Sheet.GetColumnStyle(c))
                If style IsNot Nothing Then cell.CellStyle = style
            End If
            Return cell
        End Function

        ''' <summary>Gives each cell (and whole rows' or columns' own format) a style with one change.
        ''' NPOI passes a row's or column's format on to its cells, so the cells are set last.</summary>
        Friend Sub ApplyStyle(key As String, change As Action(Of ICellStyle))
            Dim wb = Ws.Parent
            Dim cells = AllCells()
            Dim styles = cells.Select(Function(cell) wb.DeriveStyle(cell.CellStyle, key, change)).ToList()
            If AllColumns AndAlso Not AllRows Then
                For r As Integer = R1 To R2
                    Dim row = Ws.Sheet.GetRow(r)
                    If row Is Nothing Then row = Ws.Sheet.CreateRow(r)
                    row.RowStyle = wb.DeriveStyle(row.RowStyle, key, change)
                Next
            ElseIf AllRows AndAlso Not AllColumns Then
                For c As Integer = C1 To C2
                    Ws.Sheet.SetDefaultColumnStyle(c, wb.DeriveStyle(Ws.Sheet.GetColumnStyle(c), key, change))
                Next
            End If
            For i As Integer = 0 To cells.Count - 1
                cells(i).CellStyle = styles(i)
            Next
        End Sub

        Private Function GetValue(datesAsDates As Boolean) As Object
            If R1 = R2 AndAlso C1 = C2 Then Return CellValue(FirstCell(), datesAsDates)
            Dim arr = Array.CreateInstance(GetType(Object), New Integer() {R2 - R1 + 1, C2 - C1 + 1}, New Integer() {1, 1})
            For r As Integer = R1 To R2
                Dim row = Ws.Sheet.GetRow(r)
                For c As Integer = C1 To C2
                    arr.SetValue(CellValue(If(row Is Nothing, Nothing, row.GetCell(c)), datesAsDates), r - R1 + 1, c - C1 + 1)
                Next
            Next
            Return arr
        End Function

        Private Shared Function CellValue(cell As ICell, datesAsDates As Boolean) As Object
            If cell Is Nothing Then Return Nothing
            Dim type = If(cell.CellType = CellType.Formula, cell.CachedFormulaResultType, cell.CellType)
            Select Case type
                Case CellType.Numeric
                    If datesAsDates AndAlso DateUtil.IsCellDateFormatted(cell) Then Return cell.DateCellValue
                    Return cell.NumericCellValue
                Case CellType.String
                    Return cell.StringCellValue
                Case CellType.Boolean
                    Return cell.BooleanCellValue
                Case CellType.Error
                    ' This is NPOI's error code, not the integer Excel's interop returns for an
                    ' error value.
                    Return CInt(cell.ErrorCellValue)
                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' An array is not spread over the cells as Excel spreads it: every cell gets the same
        ''' value, and an array is stored as its type name text.
        ''' </summary>
        Private Sub SetValue(value As Object)
            Dim other = TryCast(value, Range)
            If other IsNot Nothing Then value = other.Value
            For Each cell In AllCells()
                SetCellValue(cell, value)
            Next
        End Sub

        ''' <summary>Stores a value as Excel does when it is given one: a string that reads as a
        ''' number or a date becomes one unless the cell is formatted as text ("@"); a date gets a
        ''' date format when the cell has none; "" and Nothing leave the cell empty.</summary>
        Private Sub SetCellValue(cell As ICell, value As Object)
            If value Is Nothing OrElse TypeOf value Is DBNull Then
                cell.SetBlank()
                Return
            End If
            Select Case Type.GetTypeCode(value.GetType())
                Case TypeCode.String, TypeCode.Char
                    Dim s As String = value.ToString()
                    If s.Length = 0 Then
                        cell.SetBlank()
                    ElseIf cell.CellStyle.GetDataFormatString() = "@" Then
                        cell.SetCellValue(s)
                    Else
                        Dim d As Double, dt As Date
                        If ReadsAsNumber(s, d) Then
                            cell.SetCellValue(d)
                        ElseIf s.Contains("/") AndAlso Date.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.AllowWhiteSpaces, dt) Then
                            SetDate(cell, dt)
                        Else
                            ' A string starting with = is stored as text here, whereas Excel makes
                            ' it a formula.
                            cell.SetCellValue(s)
                        End If
                    End If
                Case TypeCode.DateTime
                    SetDate(cell, CDate(value))
                Case TypeCode.Boolean
                    cell.SetCellValue(CBool(value))
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                     TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    cell.SetCellValue(Convert.ToDouble(value, CultureInfo.InvariantCulture))
                Case Else
                    cell.SetCellValue(value.ToString())
            End Select
        End Sub

        Private Shared Function ReadsAsNumber(s As String, ByRef d As Double) As Boolean
            Dim t As String = s.Trim()
            If t.Length = 0 OrElse Not t.Any(AddressOf Char.IsDigit) Then Return False
            If Double.TryParse(t, NumberStyles.Float, CultureInfo.CurrentCulture, d) Then Return True
            ' Thousands separators only in groups of three, e.g. 1,234.50.
            Dim nf = CultureInfo.CurrentCulture.NumberFormat
            Dim pattern As String = "^[-+]?\d{1,3}(" & Text.RegularExpressions.Regex.Escape(nf.NumberGroupSeparator) & "\d{3})+(" &
                                    Text.RegularExpressions.Regex.Escape(nf.NumberDecimalSeparator) & "\d+)?$"
            Return Text.RegularExpressions.Regex.IsMatch(t, pattern) AndAlso
                   Double.TryParse(t, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture, d)
        End Function

        Private Sub SetDate(cell As ICell, dt As Date)
            cell.SetCellValue(dt)
            If cell.CellStyle.DataFormat = 0 Then
                Dim fmt As Short = If(dt.TimeOfDay = TimeSpan.Zero, 14S, 22S) ' m/d/yy, m/d/yy h:mm
                cell.CellStyle = Ws.Parent.DeriveStyle(cell.CellStyle, "fmt#" & fmt, Sub(s) s.DataFormat = fmt)
            End If
        End Sub
    End Class

    Public Class Font
        Private ReadOnly _range As Range

        Friend Sub New(range As Range)
            _range = range
        End Sub

        Public Property Bold As Object
            Get
                ' Only the first cell is read; Excel gives a null value when the cells differ in
                ' boldness.
                Dim c = _range.FirstCell()
                Return c IsNot Nothing AndAlso c.CellStyle.GetFont(_range.Ws.Parent.Book).IsBold
            End Get
            Set(value As Object)
                Dim bold As Boolean = CBool(value)
                Dim wb = _range.Ws.Parent
                _range.ApplyStyle("bold|" & bold, Sub(s) s.SetFont(wb.DeriveFont(s.GetFont(wb.Book), "bold|" & bold, Sub(f) f.IsBold = bold)))
            End Set
        End Property

        ''' <summary>The colour as an OLE colour number (red + green * 256 + blue * 65536).</summary>
        Public Property Color As Object
            Get
                Dim c = _range.FirstCell()
                If c Is Nothing Then Return 0
                Dim rgb = BookConverter.FontRgb(_range.Ws.Parent.Book, c.CellStyle.GetFont(_range.Ws.Parent.Book))
                ' An indexed or theme colour of an .xlsx font reads as 0 too, where Excel gives
                ' that colour's value.
                Return If(rgb Is Nothing, 0, rgb(0) + rgb(1) * 256 + rgb(2) * 65536)
            End Get
            Set(value As Object)
                Dim ole As Integer = CInt(value)
                Dim rgb As Byte() = {CByte(ole And &HFF), CByte((ole >> 8) And &HFF), CByte((ole >> 16) And &HFF)}
                Dim wb = _range.Ws.Parent
                _range.ApplyStyle("color|" & ole, Sub(s) s.SetFont(wb.DeriveFont(s.GetFont(wb.Book), "color|" & ole, Sub(f) BookConverter.SetFontRgb(wb.Book, f, rgb))))
            End Set
        End Property
    End Class

End Namespace
