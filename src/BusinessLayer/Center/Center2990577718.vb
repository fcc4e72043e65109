Namespace BusinessLayer.Center

    ''' <summary>
    ''' Thin sealed wrapper over CenterBaseOnDemand for key 299-057-7718.
    ''' The constructor does not run the export; ProcessExtract does.
    ''' No layout of its own is known, so this is CenterBase's standard region export.
    ''' The standard export finds the region by regionid, so regionCode is not used.
    ''' </summary>
    Friend NotInheritable Class Center2990577718
        Inherits CenterBaseOnDemand

        Sub New(ByVal folder As String, ByVal filename As String, ByVal targetUsage As Support.UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), ByVal regionCode As String, ByVal startDate As Date, ByVal endDate As Date, ByVal regionid As Integer)

            MyBase.New(folder, filename, targetUsage, iniDictionary, startDate, endDate, regionid)

        End Sub

    End Class

End Namespace
