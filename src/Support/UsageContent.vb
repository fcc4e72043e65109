' Numbers four content areas 1 to 4: payroll, general ledger, operations, accounts payable.
Namespace Support
Public Enum UsageContent
    Payroll = 1
    General_Ledger = 2
    Operations = 3
    Accounts_Payable = 4
End Enum
End Namespace
