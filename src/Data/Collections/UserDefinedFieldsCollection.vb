' Builds the collection of user-defined fields for one extension type ID and records the highest
' sort order among them in a shared field. The stored procedure returns every field, so the rows
' are filtered here by comparing UserDefinedExTId with the argument. Each match becomes a
' UserDefinedField added in row order.
Imports CorporateV10.BusinessLayer
Imports CorporateV10.DataAccess
Imports CorporateV10.Support

Namespace Data.Collections
Public NotInheritable Class UserDefinedFieldsCollection
    Inherits EditableCollection(Of UserDefinedField)

    Public Shared Function LoadByUserDefinedExTID(ByVal userDefinedExTID As Integer) As UserDefinedFieldsCollection
        Dim returnList As New UserDefinedFieldsCollection
        Dim sortOrder As Integer

        Using dal As New SqlDataAccessLayer
            dal.CreateConnection(DatabaseHelper.GetConnectionString)
            dal.Query = "G_UserDefinedField_GetInfo"

            ' Resetting before the query means a missing table leaves Sortorder at 0 rather than a
            ' value from a previous call.
            EtlSharedClass.Sortorder = 0
            Using dt As DataTable = dal.ExecuteDataTable
                If dt IsNot Nothing Then
                    Dim fieldItem As UserDefinedField

                    Dim itemSortOrder As Integer

                    For loopCounter = 0 To dt.Rows.Count - 1
                        If CType(dt.Rows(loopCounter)("UserDefinedExTId"), Integer) = userDefinedExTID Then
                            fieldItem = New UserDefinedField()

                            fieldItem.UserDefinedFieldId = CType(dt.Rows(loopCounter)("UserDefinedFieldId"), Integer)
                            fieldItem.UserDefinedExTId = CType(dt.Rows(loopCounter)("UserDefinedExTId"), Integer)
                            ' A DBNull in any of these columns throws InvalidCastException.
                            fieldItem.Description = CType(dt.Rows(loopCounter)("Description"), String)
                            fieldItem.DataClass = CType(dt.Rows(loopCounter)("DataClass"), String)
                            itemSortOrder = CType(dt.Rows(loopCounter)("SortOrder"), Integer)
                            fieldItem.SortOrder = itemSortOrder
                            fieldItem.ToolTip = CType(dt.Rows(loopCounter)("ToolTip"), String)
                            fieldItem.Active = CType(dt.Rows(loopCounter)("Active"), Boolean)

                            ' This is a running maximum starting at 0: sort orders 3, 7, 5 give 7,
                            ' and no matches or only negative values give 0.
                            If itemSortOrder > sortOrder Then
                                sortOrder = itemSortOrder
                            End If

                            returnList.Add(fieldItem)

                        End If

                    Next
                    EtlSharedClass.Sortorder = sortOrder
                End If
            End Using
        End Using

        Return returnList
    End Function

End Class
End Namespace
