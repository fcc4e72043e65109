' Streams every row of G_PersonConfidential_All through a data reader into a dictionary keyed by
' person ID.
Imports CorporateV10.DataAccess
Imports System.Data.SqlClient
Imports CorporateV10.BusinessLayer

Namespace Data.Collections
Public Class PersonConfidentials


    Public Shared Function LoadPersonConfidentialsDictionary() As Dictionary(Of Integer, PersonConfidential)

        ' 997 is an initial capacity only, not a limit on how many rows are read.
        Dim personConfidentialDict As New Dictionary(Of Integer, PersonConfidential)(997)

        Using sqlDal As New SqlDataAccessLayer
            sqlDal.CreateConnection(DatabaseHelper.GetConnectionString(), Nothing)
            sqlDal.Query = "G_PersonConfidential_All"

            Dim confidentialItem As PersonConfidential


            Using dr As SqlDataReader = sqlDal.ExecuteReader()
                ' The Nothing check ends the loop at once if the data layer returns no reader.
                Do While Not dr Is Nothing AndAlso dr.Read()
                    confidentialItem = New PersonConfidential
                    ' Columns are read by position, so the procedure must return the ID, the text
                    ' column and the byte column in that order. GetInt32 and GetString throw on
                    ' DBNull.
                    confidentialItem._personID = dr.GetInt32(0)
                    confidentialItem._visibleSSN = dr.GetString(1)
                    ' The byte column is read through DatabaseHelper.ReadBytes rather than a typed
                    ' reader getter.
                    confidentialItem._encryptedSSN = DatabaseHelper.ReadBytes(dr, 2)
                    personConfidentialDict.Add(confidentialItem._personID, confidentialItem)
                Loop
            End Using
        End Using

        Return personConfidentialDict

    End Function

End Class
End Namespace
