' Holds shared constant values grouped by region: null and boundary dates, date format patterns,
' printer and font setting names, purge limits, a documents directory name and default
' chart-of-account names.
Namespace Support


''' <summary>
''' Utility class to hold system wide constants
''' </summary>
Public NotInheritable Class Constants

#Region "Null Values"
    ''' <summary>
    ''' Each Const is fixed at compile time and copied into the code that uses it, so changing a
    ''' value means rebuilding every project that reads it.
    ''' </summary>
    Public Const NULL_STRING As String = Nothing
    ''' <summary>
    ''' NULL_DATE and MIN_DATE hold the same date, and VB date literals are written month/day/year.
    ''' </summary>
    Public Const NULL_DATE As DateTime = #1/1/1900#
    Public Const MIN_DATE As DateTime = #1/1/1900#
    Public Const MAX_DATE As DateTime = #12/31/2069#
#End Region

#Region "Date Formats"
    ''' <summary>
    ''' Custom DateTime patterns: MMM gives the abbreviated month name, MMMM the full name, dd a
    ''' two-digit day and yyyy a four-digit year, with names from the current culture.
    ''' </summary>
    Public Const SHORT_DATE_ONLY_FORMAT As String = "MMM dd, yyyy"
    Public Const LONG_DATE_ONLY_FORMAT As String = "MMMM dd, yyyy"
    Public Const UNIVERSAL_DATE_FORMAT As String = "dd MMM yyyy"
#End Region

#Region "Printer Settings"
    ''' <summary>
    ''' The default is use the Windows Default Printer
    ''' </summary>
    Public Const USE_DEFAULT_PRINTER As String = "Use Default Printer"
    Public Const LEDGER_RECEIPT_PRINTER_NAME As String = "LedgerReceiptPrinterName"
    Public Const LEDGER_RECEIPT_FONT_NAME As String = "LedgerReceiptFontName"
    Public Const PAYCHECK_PRINTER_NAME As String = "PaycheckPrinterName"
    Public Const PAYCHECK_FONT_NAME As String = "PaycheckFontName"
    Public Const LETTERS_PRINTER_NAME As String = "LettersPrinterName"
    Public Const LETTERS_FONT_NAME As String = "LettersFontName"

#End Region

#Region "Purge Settings"
    Public Const ROWCOUNT As Integer = 500
    Public Const MAX_DAYS As Integer = 90

#End Region

#Region "Documents Directory"
    Public Const DEFAULT_DOCS_DIRECTORY As String = "DefaultDocsDirectory"
#End Region

#Region "Chart of Account Default Accounts"
    Public Const GL_AR_ACCOUNT As String = "GL_AR_Account"
    Public Const GL_PAND_L_ACCOUNT As String = "GL_PandL_Account"
    Public Const GL_AP_ACCOUNT As String = "GL_AP_Account"
    Public Const GL_PP_ACCOUNT As String = "GL_PP_Account"

#End Region

End Class

End Namespace
