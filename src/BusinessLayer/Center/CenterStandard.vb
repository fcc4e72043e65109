' Provides a sealed ETL class whose two constructors pass every argument unchanged to CenterBase:
' one takes a folder, a file name and optional data, and the other takes a workbook path, a
' worksheet name and a parent form.
Namespace BusinessLayer.Center

    Friend NotInheritable Class CenterStandard
        Inherits CenterBase
        Implements IEtl

        ''' <summary>
        ''' When omitted, the start and end dates default to 1/1/1900 and the region id to 0, and
        ''' the base receives these defaults as given.
        ''' </summary>
        Sub New(ByVal folder As String, ByVal filename As String, ByVal targetUsage As Support.UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), Optional ByVal startDate As Date = #1/1/1900#, Optional ByVal endDate As Date = #1/1/1900#, Optional regionid As Integer = 0, Optional ByVal optionalData As String = Nothing)

            MyBase.New(folder, filename, targetUsage, iniDictionary, startDate, endDate, regionid, optionalData)

        End Sub

        Sub New(ByVal workBookPath As String, ByVal workSheetName As String, ByVal targetUsage As Support.UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), ByRef parentForm As FrmGenericEtlOperations, Optional ByVal startDate As Date = #1/1/1900#, Optional ByVal endDate As Date = #1/1/1900#, Optional regionid As Integer = 0)

            MyBase.New(workBookPath, workSheetName, targetUsage, iniDictionary, parentForm, startDate, endDate, regionid)

        End Sub


    End Class

End Namespace
