Imports System.Security.Cryptography
Imports System.IO
Imports System.Text


Public Class clsLicenseManager
    ''' <summary>
    ''' Shared, so constructing any manager with a key replaces the license set seen through every
    ''' instance's Licenses property.
    ''' </summary>
    Public Shared _licenses As clsLicenses
    Public licenseString As String
    Public licenseStringArray(,) As String

    Private _password As String
    Private _key As String

    ''' <summary>
    ''' Decodes the key with the given password, splits the result into the row table and builds the
    ''' shared license set, in that order since each step consumes the previous result.
    ''' </summary>
    Public Sub New(password As String, key As String)
        _password = password
        _key = key

        licenseString = DecodeLicenseKey(_key)
        licenseStringArray = SplitLicenseString(licenseString)

        LoadLicenses()
    End Sub

    ''' <summary>
    ''' Leaves the key and the row table empty; LoadLicenses called afterwards builds a license set
    ''' with no entries unless licenseStringArray was filled first.
    ''' </summary>
    Public Sub New(password As String)
        _password = password
    End Sub


    Public Sub LoadLicenses()
        _licenses = New clsLicenses(licenseStringArray)
    End Sub

    ''' <summary>
    ''' plaintext into ciphertext
    ''' </summary>
    Public Function EncodeLicenseKey(ByVal str As String, ByVal password As String)
        Dim rijndaelManaged As RijndaelManaged = New RijndaelManaged()
        Dim md5CryptoServiceProvider As MD5CryptoServiceProvider = New MD5CryptoServiceProvider()
        ' The UTF-8 password is hashed with MD5 into 16 bytes, which become a 128-bit AES key;
        ' DecodeLicenseKey derives its key from the stored password, so a round trip needs the
        ' same password on both sides.
        Dim byPassword() As Byte = md5CryptoServiceProvider.ComputeHash(Encoding.UTF8.GetBytes(password))

        'Zurücksetze den MD5 Verschlüsselungsdienstanbieter
        md5CryptoServiceProvider.Clear()

        'Verwende byte[] für den schlüssel in rijndaelmanaged
        rijndaelManaged.Key = byPassword
        ' A fresh random IV is written unencrypted before the ciphertext, so the output is the
        ' 16-byte IV followed by the encrypted text, all Base64-encoded.
        rijndaelManaged.GenerateIV()
        Dim byIV() As Byte = rijndaelManaged.IV

        Dim memoryStream As MemoryStream = New MemoryStream()
        memoryStream.Write(byIV, 0, byIV.Length)


        Dim cryptoStream As CryptoStream = New CryptoStream(memoryStream, rijndaelManaged.CreateEncryptor, CryptoStreamMode.Write)
        Dim byPlaintext() As Byte = Encoding.UTF8.GetBytes(str)
        cryptoStream.Write(byPlaintext, 0, byPlaintext.Length)
        ' FlushFinalBlock writes the padded last block, so the memory stream is complete before
        ' ToArray even though the crypto stream is closed later.
        cryptoStream.FlushFinalBlock()


        Dim output() As Byte = memoryStream.ToArray
        Dim ergebnis As String = Convert.ToBase64String(output)


        cryptoStream.Close()
        rijndaelManaged.Clear()

        Return ergebnis
    End Function


    Public Function DecodeLicenseKey(ByVal licenseCodeStr As String)

        Try
            Dim rijndaelManaged As RijndaelManaged = New RijndaelManaged()
            ' 16 bytes matches the default 128-bit block size used when encoding, so the first 16
            ' bytes of the decoded input are taken as the IV.
            Dim intIVLen As Integer = 16
            Dim md5CryptoServiceProvider As MD5CryptoServiceProvider = New MD5CryptoServiceProvider()
            Dim byPassword() As Byte = md5CryptoServiceProvider.ComputeHash(Encoding.UTF8.GetBytes((_password)))

            md5CryptoServiceProvider.Clear()

            Dim byIV(15) As Byte
            Dim byCodeString() As Byte
            Dim cryptoStream As CryptoStream
            Dim byTemp() As Byte

            Try

                ' Invalid Base64 throws here, and the method returns Nothing.
                byCodeString = Convert.FromBase64String(licenseCodeStr)
                Dim memoryStream As Object = New MemoryStream(byCodeString)

                memoryStream.Read(byIV, 0, intIVLen)
                rijndaelManaged.IV = byIV
                rijndaelManaged.Key = byPassword


                cryptoStream = New CryptoStream(memoryStream, rijndaelManaged.CreateDecryptor, CryptoStreamMode.Read)
                ' The buffer holds Length - 16 + 1 bytes, at least as many as the ciphertext,
                ' since the decrypted text is never longer than its padded ciphertext.
                ReDim byTemp(memoryStream.Length - intIVLen)
            Catch ex As Exception
                Return Nothing
            End Try


            Dim intCount As Integer = 0
            Try
                ' Only intCount bytes are turned into text, so the unused tail of the buffer is
                ' dropped; a wrong password normally fails the padding check, and the method
                ' returns Nothing.
                intCount = cryptoStream.Read(byTemp, 0, byTemp.Length)
                Dim verschlüsselt As String = Encoding.UTF8.GetString(byTemp, 0, intCount)


                ' Zurücksetzen
                cryptoStream.Close()
                rijndaelManaged.Clear()

                Return verschlüsselt


            Catch ex As Exception
                Return Nothing

            End Try

        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    '-----------------------------------------------------------------
    'splits whole license string into 2-dimensional array
    '-----------------------------------------------------------------
    Public Function SplitLicenseString(licenseStr As String) As String(,)

        Try
            If licenseStr IsNot Nothing Then

                ' Entries are separated by ";" and fields by ":" in the order module, expiry, type
                ' and profile count; the first entry carries the company header in its second
                ' field.
                Dim licStrArray() As String = licenseStr.Split(";")

                ' Sized one row larger than the entry count, which leaves the last row empty; the
                ' license constructor's loop bound relies on this.
                Dim licenses(licStrArray.Length, 3) As String
                Dim i As Integer = 0

                If licStrArray IsNot Nothing Then
                    For Each license As String In licStrArray


                        Dim singleLic() As String = license.Split(":")

                        licenses(i, 0) = singleLic(0)
                        ' An entry without ":", including an empty one after a trailing ";",
                        ' throws here, shows a message box and makes the whole string return
                        ' Nothing.
                        licenses(i, 1) = singleLic(1)

                        ' Columns 2 and 3 stay Nothing for entries with only two fields, such as
                        ' the header.
                        If singleLic.Length > 2 Then
                            licenses(i, 2) = singleLic(2)
                            licenses(i, 3) = singleLic(3)

                            Dim gueltigBis As Date
                            Date.TryParse(licenses(i, 1), gueltigBis)

                        End If

                        i += 1
                    Next

                    Return licenses

                End If

            End If

        Catch ex As Exception
            MsgBox("Fehler in SplitLicenseString: " & vbCrLf & ex.Message, MsgBoxStyle.Critical)
        End Try

        Return Nothing
    End Function

    Public ReadOnly Property Password As String
        Get
            Return _password
        End Get

    End Property

    Public ReadOnly Property Licenses As clsLicenses
        Get
            Return _licenses
        End Get
    End Property

    Public Property Key As String
        Get
            Return _key
        End Get
        Set(value As String)
            _key = value
        End Set
    End Property


End Class
