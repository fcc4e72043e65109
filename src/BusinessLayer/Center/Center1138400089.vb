Namespace BusinessLayer.Center

    ''' <summary>
    ''' Thin sealed wrapper over CenterBaseOnDemand for key 113-840-0089.
    ''' The constructor does not run the export; ProcessExtract does.
    ''' No layout of its own is known, so this is CenterBase's standard region export.
    ''' </summary>
    Friend NotInheritable Class Center1138400089
        Inherits CenterBaseOnDemand

        Sub New(ByVal folder As String, ByVal filename As String, ByVal targetUsage As Support.UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), ByVal startDate As Date, ByVal endDate As Date, ByVal regionid As Integer)

            MyBase.New(folder, filename, targetUsage, iniDictionary, startDate, endDate, regionid)

        End Sub

    End Class

End Namespace
