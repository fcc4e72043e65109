' Stands in for Microsoft Excel's interop assembly (Microsoft.Office.Interop.Excel): the enum
' members the program names, with Excel's values.
Namespace Microsoft.Office.Interop.Excel

    Public Enum XlFileFormat
        xlWorkbookNormal = -4143
        xlOpenXMLWorkbook = 51
    End Enum

    Public Enum XlSaveAsAccessMode
        xlNoChange = 1
        xlExclusive = 3
    End Enum

    Public Enum XlHAlign
        xlHAlignLeft = -4131
    End Enum

End Namespace
