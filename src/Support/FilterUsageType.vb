' Numbers filter scopes 0 to 4: account, children, both, not applicable, employee.
Namespace Support
Public Enum FilterUsageType
    AccountAndChildren = 0
    Account = 1
    Children = 2
    DoesNotApply = 3
    Employee = 4
End Enum
End Namespace
