Imports CorporateV10.DataAccess

Namespace Data
Public Class PersonConfidential
    ' Private fields
    Friend _personID As Integer
    Friend _visibleSSN As String = ""
    Friend _encryptedSSN As Byte()

    Public ReadOnly Property PersonId As Integer
        Get
            Return _personID
        End Get
    End Property

    ''' <summary>
    ''' DEPRECATED
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property VisibleSSN As String
        Get
            Return _visibleSSN
        End Get
    End Property

    ''' <summary>
    ''' Notice: This function will decrypt the value of the SSN.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property FullSSN As String
        Get
            ' Nothing or zero bytes means no stored number; an empty string returns without
            ' decrypting.
            If _encryptedSSN Is Nothing OrElse _encryptedSSN.Length = 0 Then Return ""

            ' Decrypts again on every read, passing _personID, so the id must be set before this
            ' is read.
            Return EncryptionHelper.Decrypt(_encryptedSSN, _personID)
        End Get
    End Property

End Class
End Namespace
