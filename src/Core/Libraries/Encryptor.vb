Imports Core.Bals
Imports System.IO, System.Text, System.Security.Cryptography
Namespace Global.Core.Libraries
    Public Class Encryptor

        Private Shared _key1 As Byte() = {&H0, &H0, &H0, &H0, &H0, &H0, _
            &H0, &H0, &H0, &H0, &H0, &H0, _
            &H0, &H0, &H0, &H0}
        Private Shared _masterkey As String = "MASTER_KEY_HERE!"
        Private Shared _encryptedtextkey As String = "TEXT_KEY_HERE_01"

        Public Shared Function MD5Encrypt(ByVal plainText As String) As String
            '//get the byte representation of the string
            Dim byteString As Byte()

            'hashes the text using MD5
            Dim par As New MD5CryptoServiceProvider
            Dim encode As New UTF8Encoding
            byteString = encode.GetBytes(plainText)

            '//compute the hash of the byte representation of the string
            Dim hashValue As Byte() = par.ComputeHash(byteString)

            '//return the string representation of the hash value
            Return BitConverter.ToString(hashValue)


        End Function

        Public Shared Function DESEncrypt(ByVal plainText As String, ByVal strKey As String) As String
            '//get the byte representation of the string
            Dim byteString As Byte() = System.Text.Encoding.UTF8.GetBytes(plainText)

            '//create a memory stream
            Dim ms As New MemoryStream

            '//get the byte representation of the key
            Dim bytDESKey As Byte() = System.Text.Encoding.ASCII.GetBytes(strKey)

            '//create the DES encryption provider
            Dim desprovider As New DESCryptoServiceProvider

            '//the key is also used as the IV
            desprovider.Key = bytDESKey
            desprovider.IV = bytDESKey
            Dim crytostream As New CryptoStream(ms, desprovider.CreateEncryptor, CryptoStreamMode.Write)

            '//write the encrypted stream
            crytostream.Write(byteString, 0, byteString.Length)
            crytostream.FlushFinalBlock()

            '//convert the encrypted memory stream to a byte array
            Dim byteResult() As Byte = ms.ToArray

            '//convert the byte array to a string and return it
            Return Convert.ToBase64String(byteResult)
        End Function

        Public Shared Function DESDecrypt(ByVal plainText As String, ByVal strKey As String) As String
            '//grab the byte array representation of the encrypted string
            Dim byteResult() As Byte = Convert.FromBase64String(plainText)

            '//create a memorystream on the encrypted text
            Dim ms As New MemoryStream(byteResult, 0, byteResult.Length)

            '//get the byte representation of the key
            Dim bytDESKey As Byte() = System.Text.Encoding.ASCII.GetBytes(strKey)

            '//create the DES encryption provider
            Dim desprovider As New DESCryptoServiceProvider

            '//the key is also used as the IV
            desprovider.Key = bytDESKey
            desprovider.IV = bytDESKey
            Dim cryptostream As New CryptoStream(ms, desprovider.CreateDecryptor, CryptoStreamMode.Read)

            Dim reader As New StreamReader(cryptostream)

            '//return the decrypted value
            Return reader.ReadToEnd()
        End Function

        Public Shared Function AESEncrypt(ByVal plainText As String, ByVal strKey As String) As String
            Dim rijndaelAlg As SymmetricAlgorithm = Rijndael.Create()
            Dim data As Byte() = System.Text.Encoding.UTF8.GetBytes(plainText)
            rijndaelAlg.Key = System.Text.Encoding.UTF8.GetBytes(strKey)
            rijndaelAlg.IV = _key1
            Dim ms As New MemoryStream()
            Dim cs As New CryptoStream(ms, rijndaelAlg.CreateEncryptor(), CryptoStreamMode.Write)
            cs.Write(data, 0, data.Length)
            cs.FlushFinalBlock()
            Dim result As Byte() = ms.ToArray()
            cs.Close()
            ms.Close()
            Return Convert.ToBase64String(result)
        End Function

        Public Shared Function AESDecrypt(ByVal plainText As String, ByVal strKey As String) As String
            Dim data As Byte() = Convert.FromBase64String(plainText)
            Dim rijndaelAlg As SymmetricAlgorithm = Rijndael.Create()
            rijndaelAlg.Key = System.Text.Encoding.UTF8.GetBytes(strKey)
            rijndaelAlg.IV = _key1
            Dim decryptedData As Byte() = New Byte(data.Length - 1) {}
            Dim ms As New MemoryStream(data)
            Dim cs As New CryptoStream(ms, rijndaelAlg.CreateDecryptor(), CryptoStreamMode.Read)
            Dim readBytes As Integer = 0
            Dim n As Integer
            Do
                n = cs.Read(decryptedData, readBytes, decryptedData.Length - readBytes)
                readBytes += n
            Loop While n > 0 AndAlso readBytes < decryptedData.Length
            cs.Close()
            ms.Close()
            Return System.Text.Encoding.UTF8.GetString(decryptedData, 0, readBytes)
        End Function

        Public Shared Function EncryptText(ByVal text As String) As String
            Try
                Return AESEncrypt(text, _encryptedtextkey)
            Catch ex As Exception
                Return ""
            End Try
        End Function
        Public Shared Function DecryptText(ByVal encryptedtext As String) As String
            Try
                Return AESDecrypt(encryptedtext, _encryptedtextkey)
            Catch ex As Exception
                Return ""
            End Try
        End Function
        Public Shared Function EncryptSecureText(ByVal password As String, ByVal securekey As String) As String
            Try
                Dim key As String = AESDecrypt(securekey, _masterkey)
                Return AESEncrypt(password, key)
            Catch ex As Exception
                Throw
            End Try
        End Function
    End Class

End Namespace
