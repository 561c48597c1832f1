Imports System.IO, System.Text, System.Security.Cryptography

Public Class clsEncryption

    Dim TripleDes As New TripleDESCryptoServiceProvider

    'Hash creation for truncating it to 24 byte need for triple DES
    Private Function TruncateHash(key As String, length As Integer) As Byte()

        Dim sha1 As New SHA1CryptoServiceProvider

        ' Hash the key  
        Dim byt As Byte() = Encoding.Unicode.GetBytes(key)
        Dim hash As Byte() = sha1.ComputeHash(byt)

        ' Truncate or pad the hash  
        ReDim Preserve hash(length - 1)
        Return hash
    End Function

    'Konstruktor mit Übergabe des Schlüssels
    Public Sub New(ByVal key As String)
        'Initialization Vector für den Verschlüsselungsalgorithmus
        TripleDes.Key = TruncateHash(key, TripleDes.KeySize \ 8)
        TripleDes.IV = TruncateHash("", TripleDes.BlockSize \ 8)
    End Sub

    Public Function EncryptData(ByVal plaintext As String) As String
        'Convert strings into byte arrays.   
        Dim byt As Byte() = Encoding.Unicode.GetBytes("!Example00000Sampletown=" & plaintext)
        'Create uninitialized Cryptostream object
        Dim cryptostream As CryptoStream

        'Setup a data stream.
        Dim ms As New MemoryStream
        'Create a ICryptoTransform from the provider.
        cryptostream = New CryptoStream(ms, TripleDes.CreateEncryptor, CryptoStreamMode.Write)

        'Use the CryptoStream to write the byte array to the date stream.
        cryptostream.Write(byt, 0, byt.Length)
        'Finalize the encrypted byte
        cryptostream.FlushFinalBlock()

        'Return encrypted string
        Return Convert.ToBase64String(ms.ToArray)
    End Function

    Public Function DecryptData(ByVal encryptedtext As String) As String
        'Create uninitialized Cryptostream object
        Dim cryptostream As CryptoStream

        'Convert Base64 encoded string into a byte array.
        Dim encryptedbytes As Byte() = Convert.FromBase64String(encryptedtext)

        'Setup a data stream.
        Dim ms As New MemoryStream

        'Create a ICryptoTransform from the provider.
        cryptostream = New CryptoStream(ms, TripleDes.CreateDecryptor, CryptoStreamMode.Write)

        'Write the byte array to the data stream.
        cryptostream.Write(encryptedbytes, 0, encryptedbytes.Length)
        'Finalize the Decoding
        cryptostream.FlushFinalBlock()

        'Store Decoded Arry in a String 
        Dim DecodedString As String = Encoding.Unicode.GetString(ms.ToArray)
        'Return String without Token
        DecodedString = DecodedString.Replace("!Example00000Sampletown=", "")
        Return DecodedString
    End Function

End Class
