' Shared settings and helper routines for the export and import runs. Public shared fields hold
' run-wide state such as the configuration file path, user id, demo flag, center name and a
' sort-order counter. The helpers read those fields and work against the INI configuration, the
' database and Excel automation. ConfigurationFilePath must be set before LoadCenterNameOnStartup
' or IsCurrentConfigurationAlreadyInDatabase runs, and UserId before GetMostRecentDate. An Excel
' session opened by SetupGenericExcelWorkbook is handed as the same three references to
' CleanupExcelComObjectAfterError when a later step fails.
Imports CorporateV10.DataAccess
Imports System.Data.SqlClient

Imports CorporateV10.Support
Imports CorporateV10.Data
Imports CorporateV10.Data.Collections

Imports Microsoft.Office.Interop
Imports System.IO
Imports System.ComponentModel
Namespace BusinessLayer
''' <summary>
''' Holds no instance state: every member is Shared, so all callers in the process see and change
''' the same values.
''' </summary>
Friend Class EtlSharedClass

    ''' <summary>
    ''' Starts at -1 and is never changed in this class.
    ''' </summary>
    Public Shared UdfTypeId As Integer = -1
    ''' <summary>
    ''' Counter behind GetNextSortOrder. Starting at -1 makes the first number handed out 0, and
    ''' resetting it to -1 restarts the numbering.
    ''' </summary>
    Public Shared Sortorder As Integer = -1
    ''' <summary>
    ''' Path of the INI file read by LoadCenterNameOnStartup and
    ''' IsCurrentConfigurationAlreadyInDatabase. The empty default gives them no file to read until
    ''' it is set.
    ''' </summary>
    Public Shared ConfigurationFilePath As String = ""
    ''' <summary>
    ''' 1900-01-01 serves as the starting value before any configuration date has been stored here.
    ''' </summary>
    Public Shared LastConfigDate As DateTime = New DateTime(1900, 1, 1) 'shared date for all sections

    ''' <summary>
    ''' Region lookups by code and by id. They are declared without New, so they are Nothing until
    ''' an instance is assigned, and reading them earlier fails.
    ''' </summary>
    Public Shared RegionInfoDictionaryByCode As Dictionary(Of String, RegionBriefInfo)
    Public Shared RegionInfoDictionaryById As Dictionary(Of Integer, RegionBriefInfo)

    'Holds all config information from file when reading it in beginning of exports/imports.
    Public Shared IsDemo As Boolean
    ''' <summary>
    ''' Key compared against the fixed list in LoadCenterNameOnStartup to pick CenterName and
    ''' sometimes set IsDemo.
    ''' </summary>
    Public Shared InstallmentKey As String
    Public Shared PayrollExportID As String
    Public Shared GeneralLedgerExportID As String
    Public Shared OperationsExportID As String
    Public Shared CenterName As String
    ''' <summary>
    ''' Not set or read by any method here.
    ''' </summary>
    Public Shared CorpOrgUserAndTimeStamp As OptionsDefault

    Public Shared UserId As Integer
    Public Shared ConnString As String

    Public Shared LoginSchool As Integer
    Public Shared CniOppsExcelFolderPath As String

    ''' <summary>
    ''' Pre-increments the shared counter and returns the new value, so successive calls give 0, 1,
    ''' 2 and so on after a reset to -1. Nothing guards the shared field, so concurrent callers
    ''' could get the same number.
    ''' </summary>
    Public Shared Function GetNextSortOrder() As Integer
        Sortorder += 1
        Return Sortorder
    End Function

    ''' <summary>
    ''' Sets CenterName, and for some keys IsDemo, from InstallmentKey. An INI setting can route it
    ''' to the name stored in the file instead. It only ever sets IsDemo to True, never back to
    ''' False.
    ''' </summary>
    Public Shared Sub LoadCenterNameOnStartup()

        Dim iniDictionary As New Dictionary(Of String, Dictionary(Of String, String))

        ' Works on a local copy so that InstallmentKey itself stays unchanged when the INI
        ' override replaces the key below.
        Dim instKey = InstallmentKey

        ' Loads the whole file as section name to key/value dictionary. The section names keep
        ' their brackets, which is why "[Options]" is used as the lookup key.
        iniDictionary = INI_SharedFileHander.LoadINIDictionary(ConfigurationFilePath)
        Dim isDemoString = INI_SharedFileHander.RetrieveBaseValue("[Options]", "isdemo", iniDictionary)
        ' The override applies only when isdemo is "false" after lowercasing and trimming. "False
        ' " qualifies, but any other value, such as "no" or "0", leaves the installment key in
        ' charge.
        If isDemoString.ToLower.Trim.Equals("false") Then
            instKey = "NotDemo"
        End If

        Select Case instKey

            Case "NotDemo" ' No Reason to have these checks, will never have in Corporate.
                ' The Dictionary indexer throws KeyNotFoundException if the file has no [Options]
                ' section. The name falls back to "Unknown" when the cname key is absent or empty.
                ' For example, cname=Main gives "Main", while cname= gives "Unknown".
                If iniDictionary("[Options]").ContainsKey("cname") Then
                    If iniDictionary("[Options]").Item("cname") <> "" Then
                        CenterName = iniDictionary("[Options]").Item("cname")
                    Else
                        CenterName = "Unknown"
                    End If
                Else
                    CenterName = "Unknown"
                End If
            ' Each remaining Case maps exact installment key strings to a fixed center name. The
            ' match is case-sensitive and uses no trimming, so a key with extra spaces drops to
            ' Case Else.
            Case "000-000-0000"
                CenterName = "Dev Sandbox 1"
            Case "000-000-0001"
                CenterName = "Dev Sandbox 2"
            Case "000-000-0005"
                CenterName = "Dev Sandbox 3"
            Case "100-183-4215"
                CenterName = "Bluebird Nursery"
            Case "100-550-0053"
                CenterName = "Harborview Nurseries Co."
            Case "104-100-0042"
                CenterName = "Amber Hollow"
            Case "104-110-0049"
                ' This key also switches the shared IsDemo flag on. The flag stays on for the rest
                ' of the process, because nothing here resets it.
                IsDemo = True
                CenterName = "Westbrook Tots Academy"
            Case "106-130-0081"
                CenterName = "Sunridge Academy"
            Case "106-408-1151"
                CenterName = "Pinecone Playhouse"
            Case "107-690-0047"
                CenterName = "Meadowlark Growth - Head Office"
            Case "108-590-0053"
                CenterName = "Seashell Nursery"
            Case "109-934-8634"
                CenterName = "Community Club of Elm Valley"
            Case "113-840-0089"
                CenterName = "Tiny Steps #12"
            Case "115-810-0086"
                CenterName = "Juniper Lane Schools"
            Case "120-270-0072"
                CenterName = "Copperfield Playland"
            Case "121-000-0026"
                CenterName = "Lark - Regional Headquarters"
            Case "129-030-0019"
                CenterName = "Cedar Hill Nursery - Northgate"
            Case "129-270-0053"
                CenterName = "Faithway Nurseries - Acorn Campus"
            Case "129-690-0079"
                CenterName = "Sunbeam Junction"
            ' Two different keys share one name here. Separate Case lines also repeat some names
            ' for different keys, so CenterName alone does not identify a key.
            Case "135-530-0005", "456-508-8119"
                CenterName = "Maplewood Nurseries Co."
            Case "140-110-0041"
                CenterName = "Garnet Avenue Nursery"
            Case "144-670-0034"
                CenterName = "Stonebridge Parish"
            Case "146-310-0001"
                CenterName = "Bright Sparks"
            Case "148-057-0429"
                CenterName = "Lark - Willow Bend"
            Case "148-410-0022"
                CenterName = "Ashford Nursery Group"
            Case "152-960-0025"
                CenterName = "Kindred Nurseries Co."
            Case "152-970-0032"
                CenterName = "Tot Alliance Co."
            Case "155-799-3271"
                CenterName = "Clover Field Nursery"
            Case "190-430-0099"
                CenterName = "Sunny Days Nursery"
            Case "197-090-0092"
                CenterName = "Brookhaven Academies"
            Case "210-329-3561"
                CenterName = "Little Acorns Nursery"
            Case "209-251-4691"
                CenterName = "Lark - Hilltop"
            Case "220-809-3355"
                CenterName = "Lark - Fernwood"
            Case "226-384-4522"
                CenterName = "Tandem Associates"
                ' The order does not matter: both assignments happen whenever this key matches.
                IsDemo = True
            Case "230-619-7810"
                CenterName = "Forever Young Nursery"
            Case "234-406-2356"
                CenterName = "Lark - Dawnfield"
            Case "237-585-7241"
                CenterName = "Riverton Academies"
            Case "240-770-0004"
                CenterName = "Hollister Nurseries"
            Case "268-520-5385"
                CenterName = "Community Club Nurseries East/North"
            Case "287-410-9178"
                CenterName = "Lark - Greenfield"
            Case "294-347-2867"
                CenterName = " Northport Baby Nursery"
            Case "299-057-7718"
                CenterName = "Golden Crest Nurseries Co."
            Case "299-110-0060"
                CenterName = "Jungle Tots - Head Branch"
            Case "310-741-6527"
                CenterName = "Heritage Academies Group"
            Case "323-500-0065"
                CenterName = "Zalnevel Internal Testing"
            Case "323-523-2226"
                CenterName = "Zalnevel Demo"
            Case "363-022-8676"
                CenterName = "Oakdale Unified Education Board"
            Case "360-903-0861"
                CenterName = "Sprouting Space Nursery"
            Case "378-699-8979"
                CenterName = "Lark - Bayside"
            Case "401-241-7734"
                CenterName = "Lark - Skyview"
            Case "411-086-0145"
                CenterName = "Byte Builders"
            Case "424-479-0646"
                CenterName = "Lark - Route 17"
            Case "433-010-2722"
                CenterName = "Whitmore Academy"
            Case "437-918-3653"
                CenterName = "Summit Nurseries Co."
            Case "440-129-5702"
                CenterName = "University Infant Studies Lab"
            Case "445-070-0034"
                CenterName = "Beacon Tots"
            Case "448-986-2269"
                CenterName = "Harborview Annex Two"
            Case "449-838-5702"
                CenterName = "Lakeside Community Nursery"
            Case "454-279-9581"
                CenterName = "Bridgeway Therapy Services"
            Case "463-998-7385"
                CenterName = "Lark - Canal Point"
            Case "483-989-9414"
                CenterName = "Orchard Nurseries"
            Case "487-358-2053"
                CenterName = "Harmony Hall Academy"
            Case "492-086-2865"
                CenterName = "Lark - Freedom Park"
            Case "490-413-8366"
                CenterName = "St. Albans Parish School"
            Case "494-250-0052"
                CenterName = "Brightwater Nurseries - Head Office"
            Case "510-662-2541"
                CenterName = "Everything Education Co. - Head Office"
            Case "509-267-1438"
                CenterName = "Women's Club of Pine Harbor"
            Case "511-368-1592"
                CenterName = "Lark - Marshfield"
            Case "512-874-7719"
                CenterName = "Lark - Camelot"
            Case "515-767-9234"
                CenterName = "Chapelside Nursery"
            Case "522-045-3671"
                CenterName = "Lark - Mill Lane"
            Case "523-430-4643"
                CenterName = "Lark - Sandy Shore"
            Case "529-570-0074"
                CenterName = "Continental Method Nurseries Co."
            Case "556-080-0060"
                CenterName = "Simply Tots"
            Case "587-894-2598"
                CenterName = "Beaver Nursery"
            Case "604-849-5109"
                CenterName = "QRS Central"
            Case "621-420-0067"
                CenterName = "Z's Nursery Head Office"
            Case "633-642-8482"
                CenterName = "Lark - Osprey Point"
            Case "644-761-2595"
                CenterName = "Dreamscape Nursery"
            Case "652-760-0034"
                CenterName = "Golden Hour Nurseries"
            Case "660-400-0072"
                CenterName = "Brookstone School Co."
            Case "666-999-2740"
                CenterName = "Lark - Meadowbrook"
            Case "675-360-0063"
                CenterName = "Tiny Seedlings Nursery Co."
            Case "697-926-8170"
                CenterName = "Busy Bees Nursery Co."
            Case "702-885-2070"
                CenterName = "Stacking Cubes Crestview - Tiny Seedlings"
            Case "491-936-6753"
                CenterName = "Stacking Cubes Ashby - Tiny Seedlings"
            Case "535-416-6507"
                CenterName = "Stacking Cubes Nursery - Tiny Seedlings"
            Case "183-714-2698"
                CenterName = "Stacking Cubes Dunmore - Tiny Seedlings"
            Case "527-691-2951"
                CenterName = "Kindlecraft Makerspace Co."
            Case "698-319-4818"
                CenterName = "Birchwood School"
            Case "694-622-2180"
                CenterName = "Lark - Twin Brook"
            Case "699-881-2485"
                CenterName = "Lark - Westmoor"
            Case "711-304-4101"
                CenterName = "Marsh Meadows"
            Case "729-307-5217"
                CenterName = "XPN"
            Case "742-870-5055"
                CenterName = "BQV Co."
            Case "757-509-5244"
                CenterName = "Riverbend Community Club"
            Case "758-360-0079"
                CenterName = "Southern Hills School"
            Case "791-260-0041"
                CenterName = "Footpath Academy"
            Case "764-953-0088"
                CenterName = "Proptrend Holdings Co."
            Case "775-081-8004"
                CenterName = "Lark - Ridgemont"
            Case "777-946-1045"
                CenterName = "Lark - Sandy Shore"
            Case "780-360-0028"
                CenterName = "Hollow Nursery & Tutoring Co."
            Case "787-408-4678"
                CenterName = "Kinship Household Services Nursery"
            Case "792-847-4457"
                CenterName = "Lark - Elmhurst"
            Case "794-125-0731"
                CenterName = "Sunbeam Junction East"
            Case "798-841-8255"
                CenterName = "Lark Fawn & 2 Pines"
            Case "802-410-2930"
                CenterName = "Mercy Parish After-Hours Nursery"
            Case "804-906-7169"
                CenterName = "Lark - Licensing Desk"
            Case "810-190-0097"
                CenterName = "Tots Nationwide"
            Case "825-871-9313"
                CenterName = "Harlow Tots Link - Baxter Primary"
            Case "841-839-3096"
                CenterName = "Lark - Redford (2)"
            Case "868-019-9809"
                CenterName = "Lark - Hayden"
            Case "885-292-6458"
                CenterName = "Orchard Method Academy"
            Case "907-554-0832"
                CenterName = "Gentle Days Nursery Group"
            Case "910-950-7124"
                CenterName = "Lark - Ridgeway"
            Case "922-807-6820"
                CenterName = "Lark - Nursery by the Fawn"
            Case "933-310-0091"
                CenterName = "Foremost School"
            Case "950-039-0713"
                CenterName = "Venture Academies"
            Case "960-079-4225"
                CenterName = "Sunbeam Junction - Westgate"
            Case "969-137-0679"
                CenterName = "Rapid Nursery & Pre-K Co."
            Case "987-460-0000"
                CenterName = "Just the Tots"
            Case "875-550-0824"
                CenterName = "Beth Haven Nursery"
            Case "100-820-0041"
                CenterName = "Pineview Academy"
            Case "642-350-0008"
                CenterName = "Budding Corner"
            Case "582-080-0045"
                CenterName = "Harmony Hall Academy"
            Case "658-360-0076"
                CenterName = "Abbeyford Rise"
            Case "129-710-0026"
                CenterName = "Haven Hands Nursery"
            Case "595-007-7756"
                CenterName = "Pemberton Nursery Services"
            Case "586-939-3819"
                CenterName = "42nd & Gravel Bay Nursery"
            Case "369-234-3753"
                CenterName = "Lesser Lane Tots Home"
            Case "771-977-6571"
                CenterName = "State College Nursery-Holly Hamlet"
            Case "547-863-2326"
                CenterName = "College Nursery - Ashdown Yard"
            Case "988-087-2294"
                CenterName = "East Quad Nursery"
            Case "737-159-3033"
                CenterName = "The Tot Globe Nursery"
            Case "330-857-4599"
                CenterName = "Tots School by Mere Harbor"
            Case "483-922-8399"
                CenterName = "Square K Nursery"
            Case "134-609-4506"
                CenterName = "Northstar Nursery"
            Case "364-520-0016"
                CenterName = "Faith Method School"
            Case "231-252-5438"
                CenterName = "Tiny Tots Nursery"
            Case "957-070-0074"
                CenterName = "The Tot Spot - East Dorset"
            Case "475-120-0023"
                CenterName = "Grantham Nursery & Schooling"
            Case "130-550-0074"
                CenterName = "Tot Territory"
            Case "384-998-1387"
                CenterName = "B-Merrygo - Administration"
            Case "314-336-6589"
                CenterName = "Tots Hamlet"
            Case "470-856-0616"
                CenterName = "Whitfield Nursery Academy"
            Case "112-540-0071"
                CenterName = "Nurturewell School"
            Case "947-301-1902"
                CenterName = "Springtide Charitable Trust"
            Case "973-497-6708"
                CenterName = "Foremost Infant Schooling"
            Case "371-148-1073"
                CenterName = "Great Green Globe School"
            Case "618-031-3785"
                CenterName = "Cherished Cherubs Nursery"
            Case "813-410-3307"
                CenterName = "XYZ Tot Yard"
            Case Else 'No Match Found
                ' Any key not listed, including an empty one, runs in demo mode under the generic
                ' demo name.
                IsDemo = True
                CenterName = "Zalnevel v10 Corporate Demo"
        End Select

    End Sub
    ''' <summary>
    ''' Looks up an option value for a region and description through a stored procedure. It returns
    ''' String.Empty unless exactly one row comes back, so both no match and several matches give an
    ''' empty string.
    ''' </summary>
    Public Shared Function LoadValueByDescriptionRegionId(description As String, regionId As Integer) As String
        Dim val As String = String.Empty
        Using da As New DataAccess.SqlDataAccessLayer
            ' Uses the connection string from DatabaseHelper rather than the shared ConnString
            ' field.
            da.CreateConnection(DataAccess.DatabaseHelper.GetConnectionString)
            da.Query = "G_OptionsRegion_Value_ByRegionAndDescription"
            da.AddParameter("@Description", description)
            da.AddParameter("@RegionID", regionId)
            Using dt As DataTable = da.ExecuteDataTable
                If dt IsNot Nothing AndAlso dt.Rows.Count = 1 Then
                    ' DirectCast needs a real String in the Value column, so a DBNull value raises
                    ' InvalidCastException rather than returning empty.
                    val = DirectCast(dt.Rows(0).Item("Value"), String)
                End If
            End Using
        End Using
        Return val
    End Function
    ''' <summary>
    ''' Checks the system catalog for a user table (xtype 'U') named Corp_Configurations. It returns
    ''' True only when the count is exactly 1.
    ''' </summary>
    Public Shared Function DoesCorpOrgConfigTableExist() As Boolean
        Try
            Using da As New DataAccess.SqlDataAccessLayer
                da.CreateConnection(DataAccess.DatabaseHelper.GetConnectionString)
                da.Query = "select count(*) from sysobjects where name='Corp_Configurations' and xtype='U'"
                Dim exists As Integer = da.ExecuteScalarInt
                If exists = 1 Then
                    Return True
                Else
                    Return False
                End If

            End Using
        Catch ex As Exception

            ' Rethrows with the original stack trace, so callers see the database error unchanged.
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Asks the stored procedure for the latest configuration date for the shared UserId. The
    ''' scalar result must be a DateTime, or the DirectCast fails and the error reaches the caller.
    ''' </summary>
    Public Shared Function GetMostRecentDate() As DateTime
        Try
            Using da As New DataAccess.SqlDataAccessLayer
                da.CreateConnection(DataAccess.DatabaseHelper.GetConnectionString)
                da.Query = "Corp_Configurations_LastConfigDate"
                da.AddParameter("@UserID", UserId)
                Return DirectCast(da.ExecuteScalar, DateTime)
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Decides whether the INI file's current configuration text matches any configuration already
    ''' stored. It returns False when there are no stored configurations or the file text is blank.
    ''' </summary>
    Public Shared Function IsCurrentConfigurationAlreadyInDatabase() As Boolean
        Try
            Dim listConfigs As ComponentModel.BindingList(Of Data.Configuration) = Data.Collections.ConfigurationCollections.LoadConfigurationList()
            If listConfigs Is Nothing OrElse listConfigs.Count = 0 Then
                Return False
            End If
            Dim currentConfig As String = Support.INI_SharedFileHander.LoadCurrentConfigurationString(ConfigurationFilePath)
            If currentConfig Is Nothing OrElse currentConfig.Trim.Length = 0 Then
                Return False
            End If

            For Each config As Data.Configuration In listConfigs
                ' Both sides are trimmed and compared ignoring case. So "A=1" in the file matches
                ' " a=1 " stored, but any difference in spacing inside the text, line breaks
                ' included, counts as a mismatch.
                If String.Compare(config.Data.Trim, currentConfig.Trim, True) = 0 Then
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes the new ledger posting date for the region, but only when the INI setting
    ''' updateledgerpostinglimit is "true".
    ''' </summary>
    Public Shared Sub UpdateLedgerPostingLimit(regionId As Integer, newDate As DateTime, iniDictionary As Dictionary(Of String, Dictionary(Of String, String)))
        ' The region's own section name is built from the id, so region 7 reads "[GLRegion7]",
        ' with "[GLRegionMaster]" passed as the second section. The comparison ignores case but
        ' not spaces, so "TRUE" enables the update and "true " does not.
        If String.Compare(Support.INI_SharedFileHander.RetrieveHierarchicalValue(String.Format("[GLRegion{0}]", regionId.ToString), "[GLRegionMaster]", "updateledgerpostinglimit", iniDictionary), "true", True) = 0 Then
            'OK, we need to update the ledger posting date options
            Using da As New DataAccess.SqlDataAccessLayer
                da.CreateConnection(DataAccess.DatabaseHelper.GetConnectionString, Nothing)
                da.Query = "G_Options_SetLedgerPostDate"
                da.AddParameter("@RegionIDInput", regionId)
                da.AddParameter("@LedgerPostDate", newDate)
                da.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Best-effort teardown after an Excel failure. Any of the three references may be Nothing.
    ''' </summary>
    Public Shared Sub CleanupExcelComObjectAfterError(ByRef xlObj As Excel.Application, ByRef xlWorkBook As Excel.Workbook, ByRef xlSheet As Excel.Worksheet)
        If xlWorkBook IsNot Nothing Then
            Try
                ' Close can itself fail on a broken session. Its error is ignored so that the COM
                ' references below are still released.
                xlWorkBook.Close()
            Catch
                'swallow the exception
            End Try
        End If
        ' Releases the sheet first, then the workbook, then the application, so each dependent
        ' object goes before the object that owns it.
        ReleaseObject(CObj(xlSheet))
        ReleaseObject(CObj(xlWorkBook))
        ReleaseObject(CObj(xlObj))
        ' Forces a collection so that wrappers not released explicitly are finalized now rather
        ' than at some later garbage collection.
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Releases one COM wrapper without letting any failure escape.
    ''' </summary>
    Private Shared Sub ReleaseObject(ByRef obj As Object)
        If obj Is Nothing Then Return
        Try
            ' ReleaseComObject throws ArgumentException for objects that are not COM wrappers. The
            ' empty Catch absorbs that.
            Runtime.InteropServices.Marshal.ReleaseComObject(obj)
        Catch
            'swallow the exception
        Finally
            ' Runs on both success and failure, so the ByRef argument always ends as Nothing.
            obj = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Starts a hidden Excel instance and opens the workbook at extractFilePath, or creates a new
    ''' workbook if the file does not exist. Both objects go back through ByRef. It returns True on
    ''' success and throws on any failure.
    ''' </summary>
    Public Shared Function SetupGenericExcelWorkbook(ByRef xlObj As Excel.Application, ByRef xlWorkBook As Excel.Workbook, ByRef extractFilePath As String) As Boolean
        ' Records how far setup got, so the Catch can report which stage failed.
        Dim currentTask As Integer
        Try
            currentTask = 0
            xlObj = CType(CreateObject("Excel.Application"), Excel.Application)
            ' Turning off alerts keeps Excel from stopping on dialogs that no one could answer
            ' while the window is hidden.
            xlObj.DisplayAlerts = False
            xlObj.Visible = False

            currentTask = 1
            If File.Exists(extractFilePath) Then
                xlWorkBook = xlObj.Workbooks.Open(extractFilePath)
            Else
                ' With no file at the path, a blank workbook is created instead. Saving it to that
                ' path is left to the caller.
                xlWorkBook = xlObj.Workbooks.Add()
            End If
            ' Unprotect is called without a password, so a password-protected workbook fails here.
            ' currentTask is still 1 at that point, so it is reported as an open failure.
            xlWorkBook.Unprotect()
            currentTask = 2
        Catch ex As Exception
            Dim msg As String
            Select Case currentTask
                Case 0
                    msg = String.Format("Unable to create an Excel Object.{0}Error message: {1}", Environment.NewLine, ex.Message)
                Case 1
                    ' Placeholder {2} puts the file path after the message text, even though it is
                    ' the third argument.
                    msg = String.Format("Unable to open Excel Workbook {2}.{0}Error message: {1}", Environment.NewLine, ex.Message, extractFilePath)
                Case Else
                    msg = String.Format("Unexpected Error with Excel Object.{0}Error message: {1}", Environment.NewLine, ex.Message)
            End Select
            ' The new exception carries only the formatted message text, not the original
            ' exception. The Excel objects created before the failure stay in the ByRef arguments
            ' for the caller to clean up.
            Throw New Exception(msg)
        End Try
        Return True
    End Function
End Class
End Namespace
