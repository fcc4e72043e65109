' Stands in for Microsoft Excel's interop assembly (Microsoft.Office.Interop.Excel): what Excel does
' when a workbook is saved in the other file format (.xls <-> .xlsx), done with NPOI by copying
' sheets, values, formats, column widths, merged cells, protection and names; and font colours.
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel

Namespace Microsoft.Office.Interop.Excel

    Friend NotInheritable Class BookConverter

        Friend Shared Function Convert(src As IWorkbook, toXlsx As Boolean) As IWorkbook
            Dim dst As IWorkbook = If(toXlsx, CType(New XSSFWorkbook(), IWorkbook), New HSSFWorkbook())
            Dim styles As New Dictionary(Of Short, ICellStyle)
            Dim version = dst.SpreadsheetVersion
            For i As Integer = 0 To src.NumberOfSheets - 1
                Dim s = src.GetSheetAt(i)
                Dim d = dst.CreateSheet(s.SheetName)
                Dim maxCol As Integer = -1
                Dim e = s.GetRowEnumerator()
                While e.MoveNext()
                    Dim row = CType(e.Current, IRow)
                    If row.RowNum > version.LastRowIndex Then Continue While
                    Dim nr = d.CreateRow(row.RowNum)
                    If row.RowStyle IsNot Nothing Then nr.RowStyle = MapStyle(src, dst, row.RowStyle, styles)
                    If row.Height <> s.DefaultRowHeight Then nr.Height = row.Height
                    For Each cell In row.Cells
                        If cell.ColumnIndex > version.LastColumnIndex Then Continue For
                        maxCol = Math.Max(maxCol, cell.ColumnIndex)
                        Dim nc = nr.CreateCell(cell.ColumnIndex)
                        nc.CellStyle = MapStyle(src, dst, cell.CellStyle, styles)
                        CopyValue(cell, nc)
                    Next
                End While
                ' Widths and column formats are copied only up to the last column holding a copied
                ' cell, so a wider or formatted empty column further right gets the default,
                ' unlike Excel, which keeps it.
                For c As Integer = 0 To Math.Min(maxCol, version.LastColumnIndex)
                    d.SetColumnWidth(c, s.GetColumnWidth(c))
                    Dim cs = s.GetColumnStyle(c)
                    If cs IsNot Nothing Then d.SetDefaultColumnStyle(c, MapStyle(src, dst, cs, styles))
                Next
                For m As Integer = 0 To s.NumMergedRegions - 1
                    d.AddMergedRegion(s.GetMergedRegion(m))
                Next
                If s.Protect Then Call New Worksheet(Nothing, d).Protect()
            Next
            For Each n In src.GetAllNames()
                Try
                    Dim nn = dst.CreateName()
                    nn.NameName = n.NameName
                    If n.SheetIndex >= 0 Then nn.SheetIndex = n.SheetIndex
                    nn.RefersToFormula = n.RefersToFormula
                Catch ex As Exception
                    ' A name the other format cannot hold is dropped, as Excel drops it.
                End Try
            Next
            If src.NumberOfSheets > 0 Then
                dst.SetActiveSheet(src.ActiveSheetIndex)
                dst.SetSelectedTab(src.ActiveSheetIndex)
            End If
            Return dst
        End Function

        Private Shared Sub CopyValue(cell As ICell, nc As ICell)
            Select Case cell.CellType
                Case CellType.Numeric : nc.SetCellValue(cell.NumericCellValue)
                Case CellType.String : nc.SetCellValue(cell.StringCellValue)
                Case CellType.Boolean : nc.SetCellValue(cell.BooleanCellValue)
                Case CellType.Error : nc.SetCellErrorValue(cell.ErrorCellValue)
                Case CellType.Formula
                    Try
                        nc.SetCellFormula(cell.CellFormula)
                    Catch ex As Exception
                        ' A formula NPOI cannot write in the target format falls back to its
                        ' cached number, text or boolean, and a cached error leaves the cell
                        ' empty; Excel keeps the formula.
                        Select Case cell.CachedFormulaResultType
                            Case CellType.Numeric : nc.SetCellValue(cell.NumericCellValue)
                            Case CellType.String : nc.SetCellValue(cell.StringCellValue)
                            Case CellType.Boolean : nc.SetCellValue(cell.BooleanCellValue)
                        End Select
                    End Try
            End Select
        End Sub

        ''' <summary>
        ''' Only the number format, alignment, wrapping, lock flag and font are copied; borders and
        ''' fill colours, which Excel keeps when it saves in the other format, are lost.
        ''' </summary>
        Private Shared Function MapStyle(src As IWorkbook, dst As IWorkbook, s As ICellStyle, map As Dictionary(Of Short, ICellStyle)) As ICellStyle
            Dim d As ICellStyle = Nothing
            If map.TryGetValue(s.Index, d) Then Return d
            d = dst.CreateCellStyle()
            d.DataFormat = dst.CreateDataFormat().GetFormat(s.GetDataFormatString())
            d.Alignment = s.Alignment
            d.VerticalAlignment = s.VerticalAlignment
            d.WrapText = s.WrapText
            d.IsLocked = s.IsLocked
            Dim sf = s.GetFont(src)
            Dim f = dst.CreateFont()
            f.FontName = sf.FontName
            f.FontHeight = sf.FontHeight
            f.IsBold = sf.IsBold
            f.IsItalic = sf.IsItalic
            f.Underline = sf.Underline
            f.IsStrikeout = sf.IsStrikeout
            f.TypeOffset = sf.TypeOffset
            Dim rgb = FontRgb(src, sf)
            If rgb IsNot Nothing Then SetFontRgb(dst, f, rgb)
            d.SetFont(f)
            map(s.Index) = d
            Return d
        End Function

        ''' <summary>The font's colour as red, green, blue; Nothing for the automatic colour.</summary>
        Friend Shared Function FontRgb(book As IWorkbook, font As IFont) As Byte()
            Dim hf = TryCast(font, HSSFFont)
            If hf IsNot Nothing Then
                If hf.Color = NPOI.HSSF.Util.HSSFColor.Automatic.Index Then Return Nothing
                Dim c = hf.GetHSSFColor(CType(book, HSSFWorkbook))
                If c Is Nothing Then Return Nothing
                Return c.RGB
            End If
            Dim xf = TryCast(font, XSSFFont)
            If xf IsNot Nothing Then
                Dim c = xf.GetXSSFColor()
                If c Is Nothing OrElse Not c.IsRGB Then Return Nothing ' automatic, indexed or theme colour
                Return c.RGB
            End If
            Return Nothing
        End Function

        Friend Shared Sub SetFontRgb(book As IWorkbook, font As IFont, rgb As Byte())
            Dim hb = TryCast(book, HSSFWorkbook)
            If hb IsNot Nothing Then
                Dim palette = hb.GetCustomPalette()
                Dim c = If(palette.FindColor(rgb(0), rgb(1), rgb(2)), palette.FindSimilarColor(rgb(0), rgb(1), rgb(2)))
                font.Color = c.Indexed
            Else
                CType(font, XSSFFont).SetColor(New XSSFColor(rgb))
            End If
        End Sub
    End Class

End Namespace
