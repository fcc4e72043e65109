Namespace BusinessLayer.Center

    ''' <summary>
    ''' Thin sealed wrapper over CenterBaseOnDemand for key 644-761-2595,
    ''' general ledger only (no usage argument). The constructor does not run the export;
    ''' StartGlExport does.
    ''' No layout of its own is known, so this is CenterBase's standard region export.
    ''' </summary>
    Friend NotInheritable Class Center6447612595
        Inherits CenterBaseOnDemand

        Sub New(ByVal folder As String, ByVal filename As String, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), ByVal startDate As Date, ByVal endDate As Date, ByVal regionid As Integer)

            MyBase.New(folder, filename, Support.UsageContent.General_Ledger, iniDictionary, startDate, endDate, regionid)

        End Sub

        Public Sub StartGlExport()

            MyBase.ProcessExtract()

        End Sub

    End Class

End Namespace
