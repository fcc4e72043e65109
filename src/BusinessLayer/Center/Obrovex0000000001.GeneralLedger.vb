Namespace BusinessLayer.Center
''' <summary>
''' General-ledger half of Obrovex0000000001: the shared GL and deposit writers, which add 1 and 2
''' to _glFileKey for the files they save.
''' </summary>
Partial Friend NotInheritable Class Obrovex0000000001

    Private Sub ProcessGeneralLedger()
        EtlSharedGeneralLedger.ProcessGeneralLedger(_regionId, _startDate, _endDate, _iniDictionary, _folderName, _filename, _glFileKey)
    End Sub

    Private Sub ProcessDepositReports()
        EtlSharedGeneralLedger.ProcessDepositReports(_regionId, _startDate, _endDate, _iniDictionary, _folderName, _filename, _glFileKey)
    End Sub

End Class
End Namespace
