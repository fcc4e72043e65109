' Loads region records from G_Regions_GetInfoDetailAll in three shapes: a binding list, a
' dictionary by region ID and a dictionary by region code. It also reads the restricted-region
' list from a license file. Each loader opens its own connection and builds new RegionBriefInfo
' objects with trimmed names and codes. LoadRestrictedRegionsList replaces the shared
' RestrictedRegionsList on every call and returns the first line of the decrypted file, so it must
' run before that list is read.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports CorporateV10.DataAccess
Imports CorporateV10.BusinessLayer


Namespace Data.Collections

Public Class Regions

#Region "Regions Detail: Branch, Division or All"

    Public Shared Function LoadBriefInfoAllRegions() As BindingList(Of RegionBriefInfo)

        ' A BindingList keeps rows in the order the procedure returns them and can be bound
        ' directly to controls.
        Dim regionBriefInfoBindingList As New BindingList(Of RegionBriefInfo)

        Using sqlDal As New SqlDataAccessLayer()
            sqlDal.CreateConnection(DatabaseHelper.GetConnectionString(), Nothing)
            sqlDal.Query = "G_Regions_GetInfoDetailAll"

            Using dt As DataTable = sqlDal.ExecuteDataTable()
                ' A Nothing table yields an empty list rather than an error.
                If (dt IsNot Nothing) Then

                    For i As Integer = 0 To dt.Rows.Count - 1

                        Dim regionInfo As New RegionBriefInfo()

                        regionInfo._regionId = DirectCast(dt.Rows(i)("RegionID"), Integer)
                        regionInfo._regionName = DirectCast(dt.Rows(i)("RegionName"), String).Trim()
                        regionInfo._regionCode = DirectCast(dt.Rows(i)("Code"), String).Trim()

                        regionBriefInfoBindingList.Add(regionInfo)
                    Next
                End If
            End Using

        End Using

        Return regionBriefInfoBindingList

    End Function

    Public Shared Function LoadBriefInfoAllRegionsDictionaryWithRegionIDasKey() As Dictionary(Of Integer, RegionBriefInfo)

        Dim regionBriefInfoDictionary As New Dictionary(Of Integer, RegionBriefInfo)

        Using sqlDal As New SqlDataAccessLayer()
            sqlDal.CreateConnection(DatabaseHelper.GetConnectionString(), Nothing)
            sqlDal.Query = "G_Regions_GetInfoDetailAll"

            Using dt As DataTable = sqlDal.ExecuteDataTable()
                If (dt IsNot Nothing) Then

                    For i As Integer = 0 To dt.Rows.Count - 1

                        Dim regionInfo As New RegionBriefInfo()

                        regionInfo._regionId = DirectCast(dt.Rows(i)("RegionID"), Integer)
                        regionInfo._regionName = DirectCast(dt.Rows(i)("RegionName"), String).Trim()
                        regionInfo._regionCode = DirectCast(dt.Rows(i)("Code"), String).Trim()

                        ' A repeated RegionID makes Add throw.
                        regionBriefInfoDictionary.Add(regionInfo._regionId, regionInfo)
                    Next
                End If
            End Using

        End Using

        Return regionBriefInfoDictionary

    End Function


    Public Shared Function LoadBriefInfoAllRegionsDictionaryWithCodeAsKey() As Dictionary(Of String, RegionBriefInfo)

        Dim regionBriefInfoDictionary As New Dictionary(Of String, RegionBriefInfo)

        'Need to prep and fill the region dictionary with the MASTER Region
        Dim regionInfo As New RegionBriefInfo()
        ' The Master entry with ID 0 is added first, so a database region whose trimmed code is
        ' "Master" would collide with it and make Add throw.
        regionInfo._regionId = 0
        regionInfo._regionName = "All Regions"
        regionInfo._regionCode = "Master"

        regionBriefInfoDictionary.Add(regionInfo._regionCode, regionInfo)

        Using sqlDal As New SqlDataAccessLayer()
            sqlDal.CreateConnection(DatabaseHelper.GetConnectionString(), Nothing)
            sqlDal.Query = "G_Regions_GetInfoDetailAll"

            Using dt As DataTable = sqlDal.ExecuteDataTable()
                If (dt IsNot Nothing) Then

                    For i As Integer = 0 To dt.Rows.Count - 1
                        regionInfo = New RegionBriefInfo()
                        regionInfo._regionId = DirectCast(dt.Rows(i)("RegionID"), Integer)
                        regionInfo._regionName = DirectCast(dt.Rows(i)("RegionName"), String).Trim()
                        regionInfo._regionCode = DirectCast(dt.Rows(i)("Code"), String).Trim()

                        ' Codes are keyed after Trim with the default case-sensitive string
                        ' comparer, so "north" and "North" would be separate keys.
                        regionBriefInfoDictionary.Add(regionInfo._regionCode, regionInfo)
                    Next
                End If
            End Using

        End Using

        Return regionBriefInfoDictionary

    End Function

#End Region

    ''' <summary>
    ''' Nothing until LoadRestrictedRegionsList runs. Its entries are lower-cased lines from the
    ''' license file.
    ''' </summary>
    Public Shared RestrictedRegionsList As List(Of String)
    Public Shared LicenseRequired As Boolean = False
    ''' <summary>
    ''' Resolved against the application's directory, not the current working directory.
    ''' </summary>
    Public Shared RestrictedRegionsFileName As String = "License.V10"

    Public Shared Function LoadRestrictedRegionsList() As String
        RestrictedRegionsList = New List(Of String)
        Try
            Dim expirationDate As String = ""
            Dim licFilename As String = String.Format("{0}\{1}", My.Application.Info.DirectoryPath, RestrictedRegionsFileName)
            ' A missing file raises ArgumentException, which the Catch rethrows. By then
            ' RestrictedRegionsList has already been reset to an empty list.
            If Not IO.File.Exists(licFilename) Then Throw New ArgumentException("No File")
            ' Decrypt receives the raw file bytes and returns text expected to hold one entry per
            ' line.
            Dim text As String = EncryptionHelper.Decrypt(IO.File.ReadAllBytes(licFilename), 116)
            ' Newlines become "|", so both line breaks and "|" characters separate entries; "X" +
            ' NewLine + "A|B" gives X, A and B.
            Dim regionLines As String() = text.Replace(Environment.NewLine, "|").Split("|"c)
            RestrictedRegionsList = New List(Of String)
            For index = 0 To regionLines.GetUpperBound(0)
                ' The first entry is returned unparsed as the expiration date, and every later
                ' nonblank entry is a restricted region.
                If index = 0 Then
                    expirationDate = regionLines(index)
                Else
                    If regionLines(index).Trim.Length > 0 Then
                        ' Entries are lower-cased but not trimmed, so lookups against this list
                        ' need lower-case input with matching spacing.
                        RestrictedRegionsList.Add(regionLines(index).ToLower)
                    End If
                End If
            Next
            Return expirationDate
        Catch ex As Exception
            ' A bare Throw rethrows with the original stack trace intact, so callers see the
            ' exception exactly as raised.
            Throw
        End Try
    End Function

End Class
End Namespace
