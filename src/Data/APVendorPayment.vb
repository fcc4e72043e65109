Namespace Data

''' <summary>
''' One accounts-payable check detail line as OPS_VendorPayment returns it.
''' </summary>
Public Class APVendorPayment

    ''' <summary>
    ''' Auto-properties start at their type defaults when a column is not filled: Integer 0 and
    ''' String Nothing.
    ''' </summary>
    Property SchoolID As Integer
    Property SchoolCodeLong As String
    Property SchoolCodeShort As String
    Property VendorAccNum As String

    Property CheckSummaryID As Integer
    Property CheckDetailID As Integer
    Property PaidToName As String
    Property PaidToAddress1 As String
    Property PaidToAddress2 As String
    Property PaidToCity As String
    Property PaidToRegion As String
    Property PaidToPostalCode As String

    ''' <summary>
    ''' Date is a value type, so an unset PostDate or InvoiceDate reads as Date.MinValue, not
    ''' Nothing.
    ''' </summary>
    Property PostDate As Date
    Property InvoiceDate As Date
    Property EntryNumber As Integer
    Property InvoiceType As String
    Property CheckAmount As Decimal
    Property InvoiceNumber As String
    Property Description As String

    Property GLNumber As String
    Property GLDescription As String
    ''' <summary>
    ''' Decimal avoids binary rounding. Unset, it reads as 0.
    ''' </summary>
    Property Amount As Decimal

End Class
End Namespace
