' Numbers payroll error kinds 1 to 5, from number issues to non-numeric IDs.
Namespace Support
Public Enum PayrollError
    Issue_With_Social_Secuity_Number = 1
    Issue_With_UDF_Key = 2
    Issue_Verify_File = 3
    Issue_Other = 4
    Employee_Workday_ID_Is_Not_Numeric = 5
End Enum
End Namespace
