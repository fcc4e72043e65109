Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

Namespace DataAccess

    ''' <summary>
    ''' Symmetric encryption of byte data under a key derived from a positive integer; Encrypt and
    ''' Decrypt must stay mirror images, because both rebuild the key with DeriveKey and build the
    ''' IV the same way.
    ''' </summary>
    Friend NotInheritable Class EncryptionHelper

        ''' <summary>
        ''' Hashes a buffer holding the integer's BitConverter bytes followed by the salt bytes; MD5
        ''' yields 16 bytes, which RijndaelManaged takes as a 128-bit key; the bytes follow machine
        ''' byte order, and non-positive input is rejected.
        ''' </summary>
        Private Shared Function DeriveKey(password As Integer) As Byte()
            If password <= 0 Then
                Throw New ArgumentOutOfRangeException("password")
            End If

            Dim passwordBytes() As Byte = BitConverter.GetBytes(password)
            Dim saltBytes() As Byte = New Byte() {0, 0, 0, 0, 0, 0, 0, 0, 0}
            Dim buffer(passwordBytes.Length + saltBytes.Length) As Byte

            Array.Copy(passwordBytes, buffer, passwordBytes.Length)
            Array.Copy(saltBytes, 0, buffer, passwordBytes.Length, saltBytes.Length)
            ClearBytes(saltBytes)

            Return New MD5CryptoServiceProvider().ComputeHash(buffer)
        End Function

        Friend Shared Function Encrypt(plainTextData() As Byte,
                                       key As Integer) As Byte()
            ' Empty input is treated like Nothing and reported as ArgumentNullException; both
            ' checks run outside the Try, so they are not wrapped in CryptographicException.
            If plainTextData Is Nothing OrElse plainTextData.Length = 0 Then
                Throw New ArgumentNullException("plainTextData")
            End If

            If key <= 0 Then
                Throw New ArgumentOutOfRangeException("key")
            End If

            Dim derivedKey() As Byte = Nothing
            Dim rijndael As RijndaelManaged = New RijndaelManaged()
            Try
                Using encryptedStream As MemoryStream = New MemoryStream()
                    derivedKey = DeriveKey(key)
                    Using encryptor As ICryptoTransform =
                          rijndael.CreateEncryptor(derivedKey,
                          New Byte(15) {})
                        Using cryptoStream As CryptoStream =
                              New CryptoStream(encryptedStream,
                              encryptor, CryptoStreamMode.Write)
                            ' The plaintext bytes are written as Base64 text, which is why Decrypt
                            ' reads a string and converts it back with FromBase64String.
                            Using streamWriter = New StreamWriter(cryptoStream)
                                streamWriter.Write(
                                  Convert.ToBase64String(plainTextData))
                                ' Closing the writer and then the crypto stream, in that order,
                                ' flushes the text and the final padded block into encryptedStream
                                ' before ToArray, which still works after the MemoryStream is
                                ' closed.
                                streamWriter.Close()
                            End Using
                            cryptoStream.Close()
                        End Using
                    End Using
                    encryptedStream.Close()

                    Return encryptedStream.ToArray()
                End Using
            Catch ex As Exception
                ' Any failure inside the Try surfaces as CryptographicException, with the original
                ' exception as InnerException.
                Throw(New CryptographicException(
                  "An unexpected error occurred encrypting data.", ex))
            Finally
                ' Runs after the return value is taken, so the derived key and the algorithm state
                ' are wiped on success and on failure alike.
                If derivedKey IsNot Nothing Then
                    ClearBytes(derivedKey)
                End If
                If rijndael IsNot Nothing Then
                    rijndael.Clear()
                End If
            End Try
        End Function

        Friend Shared Function Decrypt(encryptedData() As Byte,
                                       key As Integer) As String
            If encryptedData Is Nothing OrElse encryptedData.Length = 0 Then
                Throw New ArgumentNullException("encryptedData")
            End If
            If key <= 0 Then
                Throw New ArgumentOutOfRangeException("key")
            End If

            Dim derivedKey() As Byte = Nothing
            Dim rijndael As RijndaelManaged = New RijndaelManaged()
            Dim plainTextData() As Byte
            Try
                Using encryptedStream As MemoryStream =
                      New MemoryStream(encryptedData)
                    derivedKey = DeriveKey(key)
                    Using decryptor As ICryptoTransform =
                          rijndael.CreateDecryptor(derivedKey,
                          New Byte(15) {})
                        Using cryptoStream As CryptoStream =
                              New CryptoStream(encryptedStream,
                              decryptor, CryptoStreamMode.Read)
                            ' A wrong key typically makes the padding check or the Base64
                            ' conversion fail, and either failure is rethrown as
                            ' CryptographicException.
                            Using streamReader = New StreamReader(cryptoStream)
                                plainTextData = Convert.FromBase64String(
                                  streamReader.ReadToEnd())
                                streamReader.Close()
                            End Using
                            cryptoStream.Close()
                        End Using
                    End Using
                    encryptedStream.Close()
                End Using
            Catch ex As Exception
                Throw(New CryptographicException(
                  "An unexpected error occurred decrypting data.", ex))
            Finally
                If derivedKey IsNot Nothing Then
                    ClearBytes(derivedKey)
                End If
                If rijndael IsNot Nothing Then
                    rijndael.Clear()
                End If
            End Try

            ' The recovered bytes are decoded as ASCII, so the returned string matches the
            ' original data only for bytes below 128; other bytes become question marks.
            Return Encoding.ASCII.GetString(plainTextData)
        End Function

        ''' <summary>
        ''' Zeros every element in place; Nothing is ignored.
        ''' </summary>
        Friend Shared Sub ClearBytes(buffer() As Byte)
            If buffer IsNot Nothing Then
                For i As Integer = 0 To buffer.Length - 1
                    buffer(i) = 0
                Next
            End If
        End Sub

    End Class

End Namespace
