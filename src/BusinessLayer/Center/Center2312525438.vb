Namespace BusinessLayer.Center

    ''' <summary>
    ''' Thin sealed wrapper over CenterBase for key 231-252-5438.
    ''' The constructor runs the export, as CenterBase's does.
    ''' No layout of its own is known, so this is CenterBase's standard region export.
    ''' </summary>
    Friend NotInheritable Class Center2312525438
        Inherits CenterBase

        Sub New(ByVal folder As String, ByVal filename As String, ByVal targetUsage As Support.UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), ByVal startDate As Date, ByVal endDate As Date, ByVal regionid As Integer)

            MyBase.New(folder, filename, targetUsage, iniDictionary, startDate, endDate, regionid)

        End Sub


    End Class

End Namespace
