Namespace BusinessLayer.Center

    ''' <summary>
    ''' CenterBase for the extract classes whose callers run the export themselves: the constructors
    ''' only store the arguments, and ProcessExtract runs the export.
    ''' </summary>
    Friend MustInherit Class CenterBaseOnDemand
        Inherits CenterBase

        ''' <summary>
        ''' Passes every argument to CenterBase unchanged. Whether the export runs now depends on
        ''' ExtractOnConstruction, which stays False here.
        ''' </summary>
        Sub New(ByVal folder As String, ByVal filename As String, ByVal targetUsage As Support.UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), ByVal startDate As Date, ByVal endDate As Date, ByVal regionid As Integer)

            MyBase.New(folder, filename, targetUsage, iniDictionary, startDate, endDate, regionid)

        End Sub

        ''' <summary>
        ''' The workbook form takes the same path. parentForm goes on ByRef and nothing is kept in
        ''' this class.
        ''' </summary>
        Sub New(ByVal workBookPath As String, ByVal workSheetName As String, ByVal targetUsage As Support.UsageContent, ByRef iniDictionary As Dictionary(Of String, Dictionary(Of String, String)), ByRef parentForm As FrmGenericEtlOperations, ByVal startDate As Date, ByVal endDate As Date, ByVal regionid As Integer)

            MyBase.New(workBookPath, workSheetName, targetUsage, iniDictionary, parentForm, startDate, endDate, regionid)

        End Sub

        ''' <summary>
        ''' Returns a constant, so the override gives False even if CenterBase reads it from its own
        ''' constructor, before any derived field is set.
        ''' </summary>
        Protected Overrides ReadOnly Property ExtractOnConstruction As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Shadows makes this Public but hides the base member only by name. A call through a
        ''' CenterBase-typed reference reaches CenterBase's ProcessExtract, not this one.
        ''' </summary>
        Public Shadows Sub ProcessExtract()

            MyBase.ProcessExtract()

        End Sub

    End Class

End Namespace
