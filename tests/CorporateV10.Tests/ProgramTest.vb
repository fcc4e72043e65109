Imports System.Data.SqlClient
Imports CorporateV10.BusinessLayer
Imports CorporateV10.Data

''' <summary>
''' What every test class starts from and puts back. Each test gets a fresh stand-in database
''' (TestDatabase.Reset), a folder of its own, and the program's shared start-up state as a fresh
''' start of the program leaves it (not a demo until its start-up code says so); afterwards
''' CorporateV10.txt and that state (installation key, demo flag, centre name, last saved
''' configuration date) are put back and the folder is removed. The helpers drive the main window,
''' set what its Load sets for a key, and read and change the stand-in's tables.
''' </summary>
Public MustInherit Class ProgramTest
    Implements IDisposable

    ''' <summary>CorporateV10.txt beside the program, as the main window resolves it.</summary>
    Protected Shared ReadOnly ConfigPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CorporateV10.txt")
    ''' <summary>The test's own folder for what the program writes.</summary>
    Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "cv10-" & Guid.NewGuid().ToString("N"))
    ''' <summary>The configuration file's text as the test found it.</summary>
    Protected ReadOnly Config As String = File.ReadAllText(ConfigPath)
    Private ReadOnly _key As String = EtlSharedClass.InstallmentKey
    Private ReadOnly _isDemo As Boolean = EtlSharedClass.IsDemo
    Private ReadOnly _centerName As String = EtlSharedClass.CenterName
    Private ReadOnly _lastConfigDate As Date = EtlSharedClass.LastConfigDate

    Protected Sub New()
        TestDatabase.Reset()
        Directory.CreateDirectory(Folder)
        ' As a fresh start of the program: only its start-up sets the demo flag.
        EtlSharedClass.IsDemo = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.WriteAllText(ConfigPath, Config)
        EtlSharedClass.InstallmentKey = _key
        EtlSharedClass.IsDemo = _isDemo
        EtlSharedClass.CenterName = _centerName
        EtlSharedClass.LastConfigDate = _lastConfigDate
        Directory.Delete(Folder, True)
    End Sub

    Protected Shared Sub WriteConfig(text As String)
        File.WriteAllText(ConfigPath, text)
    End Sub

    Protected Shared Function CurrentConfig() As String
        Return File.ReadAllText(ConfigPath)
    End Function

    ''' <summary>The lines of a file the program wrote into the test's folder.</summary>
    Protected Function ReadOutput(fileName As String) As String()
        Return File.ReadAllLines(Path.Combine(Folder, fileName))
    End Function

    ''' <summary>What the main window's Load sets before an extract opens, for the key given (the
    ''' program's own start-up code decides the demo flag and centre name from it), after writing
    ''' config, where given, as the configuration file.</summary>
    Protected Shared Sub BeginWithKey(key As String, Optional config As String = Nothing)
        If config IsNot Nothing Then WriteConfig(config)
        EtlSharedClass.ConfigurationFilePath = ConfigPath
        EtlSharedClass.InstallmentKey = key
        EtlSharedClass.IsDemo = False
        EtlSharedClass.LoadCenterNameOnStartup()
        EtlSharedClass.RegionInfoDictionaryByCode = Data.Collections.Regions.LoadBriefInfoAllRegionsDictionaryWithCodeAsKey()
        EtlSharedClass.RegionInfoDictionaryById = Data.Collections.Regions.LoadBriefInfoAllRegionsDictionaryWithRegionIDasKey()
    End Sub

    ''' <summary>Opens the program's main window the way the program starts it (constructor, then
    ''' Load through Show). Without an answerer, its start may show no message.</summary>
    Friend Shared Function OpenMainWindow(Optional answerer As DialogAnswerer = Nothing) As FrmCorporateV10Main
        Dim main As New FrmCorporateV10Main()
        If answerer IsNot Nothing Then
            main.Show()
        Else
            Using startAnswerer As New DialogAnswerer()
                main.Show()
                Assert.True(startAnswerer.Texts.Count = 0, "The main window's start showed: " & startAnswerer.AllText)
            End Using
        End If
        Application.DoEvents()
        Return main
    End Function

    ''' <summary>Opens the main window (see OpenMainWindow), lets work use it and closes it again
    ''' unless it is closed already.</summary>
    Friend Shared Sub WithMainWindow(work As Action(Of FrmCorporateV10Main), Optional answerer As DialogAnswerer = Nothing)
        Dim main = OpenMainWindow(answerer)
        Try
            work(main)
        Finally
            If Not main.IsDisposed Then main.Close()
        End Try
    End Sub

    ''' <summary>Runs an extract as a user does: opens the main window, lets prepare do more once it
    ''' has loaded, picks the extract in its list and presses Next (the extract's form goes to the
    ''' answerer's OnForm), then closes the window.</summary>
    Friend Shared Sub RunExtract(answerer As DialogAnswerer, extract As String, Optional prepare As Action(Of FrmCorporateV10Main) = Nothing)
        WithMainWindow(
            Sub(main)
                prepare?.Invoke(main)
                Dim index = main.ListAvailableItems.FindStringExact(extract)
                Assert.True(index >= 0, extract & " is not listed: " & answerer.AllText)
                main.ListAvailableItems.SelectedIndex = index
                main.BtnNext.PerformClick()
                Application.DoEvents()
            End Sub, answerer)
    End Sub

    ''' <summary>The CorpOrgStatus option's value (the single-user lock), read through the program's own loader.</summary>
    Protected Shared Function CorpOrgStatus() As String
        Return OptionsDefault.LoadDefaultOption_ByDescription("CorpOrgStatus").ValueData
    End Function

    ''' <summary>Pumps messages until the condition holds or the time is up; returns the condition.</summary>
    Protected Shared Function PumpUntil(condition As Func(Of Boolean), Optional seconds As Double = 10) As Boolean
        Dim deadline = Date.Now.AddSeconds(seconds)
        While Not condition() AndAlso Date.Now < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return condition()
    End Function

    ''' <summary>Runs SQL (with @-parameters) on the stand-in's database; returns the rows it changed.</summary>
    Protected Shared Function Execute(sql As String, ParamArray parameters As SqlParameter()) As Integer
        Return WithCommand(sql, parameters, Function(cmd) cmd.ExecuteNonQuery())
    End Function

    Protected Shared Function ScalarInt(sql As String) As Integer
        Return WithCommand(sql, {}, Function(cmd) CInt(cmd.ExecuteScalar()))
    End Function

    ''' <summary>The query's rows, each as its columns' values.</summary>
    Protected Shared Function Rows(sql As String) As List(Of Object())
        Return WithCommand(sql, {},
            Function(cmd)
                Dim list As New List(Of Object())
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        Dim values(r.FieldCount - 1) As Object
                        r.GetValues(values)
                        list.Add(values)
                    End While
                End Using
                Return list
            End Function)
    End Function

    Private Shared Function WithCommand(Of T)(sql As String, parameters As SqlParameter(), run As Func(Of SqlCommand, T)) As T
        Using cn As New SqlConnection(TestDatabase.ConnectionString), cmd As New SqlCommand(sql, cn)
            cmd.Parameters.AddRange(parameters)
            cn.Open()
            Return run(cmd)
        End Using
    End Function
End Class
