Imports System.ComponentModel
Imports CorporateV10.DataAccess
Imports CorporateV10.BusinessLayer
Namespace Data.Collections
Public Class ConfigurationCollections

    ''' <summary>
    ''' Loads only the configurations belonging to EtlSharedClass.UserId, in the order the procedure
    ''' returns them.
    ''' </summary>
    Public Shared Function LoadConfigurationList() As BindingList(Of Configuration)

        ' The Catch only uses Throw, which rethrows the same exception with its stack trace, so
        ' callers see query and cast failures unchanged.
        Try
            Dim configItems As New BindingList(Of Configuration)

            Dim configItem As Configuration

            Using dal As New SqlDataAccessLayer
                dal.CreateConnection(DatabaseHelper.GetConnectionString)
                dal.Query = "Corp_Configurations_LoadAllByUserID"
                ' EtlSharedClass.UserId is read at call time, so it must already hold the intended
                ' user before this runs; a different value yields a different list.
                dal.AddParameter("@UserID", EtlSharedClass.UserId)

                Using dt As DataTable = dal.ExecuteDataTable

                    For loopCounter = 0 To dt.Rows.Count - 1
                        configItem = New Configuration()

                        configItem.ConfigID = CType(dt.Rows(loopCounter)("ConfigID"), Integer)
                        configItem.UserID = CType(dt.Rows(loopCounter)("UserID"), Integer)
                        configItem.ConfigDate = CType(dt.Rows(loopCounter)("ConfigDate"), DateTime)

                        ' A NULL in Notes, Data or any other column read here throws
                        ' InvalidCastException.
                        configItem.Notes = CType(dt.Rows(loopCounter)("Notes"), String)
                        configItem.Data = CType(dt.Rows(loopCounter)("Data"), String)

                        ' An item is added only after all five fields are set, so a cast failure
                        ' partway through stops the load and no list is returned.
                        configItems.Add(configItem)

                    Next
                End Using
            End Using

            Return configItems

        Catch ex As Exception
            Throw
        End Try

    End Function
End Class
End Namespace
