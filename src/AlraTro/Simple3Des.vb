Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace AlraTro

    ''' <summary>
    ''' Simple3Des: A class that provides a simple wrapper interface to triple des encryption and decryption
    ''' </summary>
    ''' <remarks></remarks>
    Public NotInheritable Class Simple3Des
#Region " Private Members & Methods"


        ' Define the triple des provider.
        Private TripleDes As New TripleDESCryptoServiceProvider

        ' Truncates the provided key to the required length.
        Private Function TruncateHash(ByVal key As String, ByVal length As Integer) As Byte()
            ' Initialise the crypto provider with a hash.
            Dim sha1 As New SHA1CryptoServiceProvider

            ' Hash the key.	
            Dim keyBytes As Byte() = Encoding.Unicode.GetBytes(key)
            Dim hash As Byte() = sha1.ComputeHash(keyBytes)

            ' Truncate the key if needed.
            ReDim Preserve hash(length - 1)
            Return hash
        End Function


#End Region

#Region " Public Members & Methods"

        ' Constructor generates crypto provider based on the key
        ' provided by the user.
        Public Sub New(ByVal key As String)
            ' Initialise the triple des crypto provider
            ' with a key based on the one provided.
            TripleDes.Key = TruncateHash(key, TripleDes.KeySize \ 8)
            ' Initialise the triple des initialisation vector.
            TripleDes.IV = TruncateHash("", TripleDes.BlockSize \ 8)
        End Sub

        ' Encrypt a string into a string.
        Public Function EncryptData(ByVal plaintext As String) As String
            Dim plaintextBytes As Byte() = Encoding.Unicode.GetBytes(plaintext)

            'encryption
            Dim ms As New MemoryStream
            Dim encStream As New CryptoStream(ms, TripleDes.CreateEncryptor(), CryptoStreamMode.Write)
            encStream.Write(plaintextBytes, 0, plaintextBytes.Length)
            encStream.FlushFinalBlock()
            Return Convert.ToBase64String(ms.ToArray)

        End Function

        'Decrypts the input string
        Public Function DecryptData(ByVal encryptedtext As String) As String

            'decryption
            Dim encryptedBytes As Byte() = Convert.FromBase64String(encryptedtext)
            Dim ms As New MemoryStream
            Dim decStream As New CryptoStream(ms, TripleDes.CreateDecryptor(), CryptoStreamMode.Write)
            decStream.Write(encryptedBytes, 0, encryptedBytes.Length)
            decStream.FlushFinalBlock()
            Return Encoding.Unicode.GetString(ms.ToArray)

        End Function
#End Region
    End Class
End Namespace
