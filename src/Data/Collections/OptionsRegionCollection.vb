' Loads the option rows for one region into an editable collection and reports whether any member
' is new or has changes.
Imports CorporateV10.Support
Imports CorporateV10.DataAccess

Namespace Data.Collections
    Public NotInheritable Class OptionsRegionCollection
        Inherits EditableCollection(Of OptionsRegion)

        ''' <summary>
        ''' Each call builds a fresh collection in which every row's columns are copied into a new
        ''' OptionsRegion in the procedure's row order. A Nothing table gives an empty collection.
        ''' </summary>
        Public Shared Overloads Function Load(ByVal regionID As Integer) As OptionsRegionCollection
            Dim optionsRegions As New OptionsRegionCollection()
            'Get All the Region Options Records for this region
            Using daLayer As New SqlDataAccessLayer
                daLayer.CreateConnection(DatabaseHelper.GetConnectionString)
                daLayer.Query = "G_OptionsRegion_ByRegion"
                daLayer.AddParameter("@RegionID", regionID)

                Using dt As DataTable = daLayer.ExecuteDataTable
                    If dt IsNot Nothing Then
                        Dim optionsRegion As OptionsRegion
                        For row As Integer = 0 To dt.Rows.Count - 1
                            optionsRegion = New OptionsRegion
                            optionsRegion.OptionsRegionId = dt.Rows(row)("OptionsRegionID")
                            optionsRegion.OptionsDefaultId = dt.Rows(row)("OptionsDefaultID")
                            optionsRegion.RegionId = dt.Rows(row)("RegionID")
                            optionsRegion.Value = dt.Rows(row)("Value")
                            optionsRegion.Sys = dt.Rows(row)("Sys")
                            optionsRegions.Add(optionsRegion)
                        Next
                    End If
                End Using
            End Using
            'Loads the collection with the search criteria so Regions can reference this function.
            Return optionsRegions
        End Function

        <ObsoleteAttribute("Since IsDirty works correctly now, is this needed?")> _
        Public ReadOnly Property IsAnyMemberDirty() As Boolean
            Get
                ' Returns True at the first member that is dirty or new. An empty collection, or
                ' one whose members are all unchanged and not new, returns False.
                For Each optionsRegion As OptionsRegion In Me
                    ' The non-short-circuit Or evaluates both IsDirty and IsNew for each member
                    ' before the test.
                    If optionsRegion.IsDirty Or optionsRegion.IsNew Then
                        Return True
                    End If
                Next
                Return False
            End Get
        End Property
    End Class
End Namespace
