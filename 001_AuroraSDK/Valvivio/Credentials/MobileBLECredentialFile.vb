Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Valvivio.Enums

''' <summary>
''' A file of mobile credentials made for this system. Layout: the AES-256 key and IV (32 + 16
''' bytes) encrypted with the system's RSA public key (RSA-OAEP, one block of the key's size),
''' then the entries encrypted with that AES key (CBC, PKCS7): UTF-8 text, one entry a line,
''' "OEM information" TAB "registration key".
''' </summary>
Public Class MobileBLECredentialFile

    Private ReadOnly _credentials As New List(Of MobileBLECredential)

    Private Sub New()
    End Sub

    Public ReadOnly Property Credentials As IEnumerable(Of MobileBLECredential)
        Get
            Return _credentials
        End Get
    End Property

    ''' <summary>Opens the file with the system's RSA key; a file that is not of this layout or key gives InvalidDataException.</summary>
    Public Shared Function DecryptMobileBLECredentialFile(mobileCredentialFile As Byte()) As MobileBLECredentialFile
        Dim keyXml = TryCast(Db.Scalar("SELECT key_xml FROM rsa_key WHERE id = 1"), String)
        If keyXml Is Nothing Then Throw New InvalidOperationException("No RSA key exists in the system.")
        Dim text As String
        Try
            Using keyPair As New RSACryptoServiceProvider()
                keyPair.FromXmlString(keyXml)
                Dim blockSize = keyPair.KeySize \ 8
                If mobileCredentialFile.Length <= blockSize Then Throw New InvalidDataException("The mobile credential file is too short.")
                Dim keyAndIV = keyPair.Decrypt(mobileCredentialFile.Take(blockSize).ToArray(), True)
                If keyAndIV.Length <> 48 Then Throw New InvalidDataException("The mobile credential file has no valid key.")
                Using cipher As Aes = Aes.Create()
                    cipher.Key = keyAndIV.Take(32).ToArray()
                    cipher.IV = keyAndIV.Skip(32).ToArray()
                    Using decryptor = cipher.CreateDecryptor()
                        text = Encoding.UTF8.GetString(decryptor.TransformFinalBlock(mobileCredentialFile, blockSize, mobileCredentialFile.Length - blockSize))
                    End Using
                End Using
            End Using
        Catch ex As CryptographicException
            Throw New InvalidDataException("The mobile credential file was not made for this system's key.", ex)
        End Try
        Dim file As New MobileBLECredentialFile()
        For Each line In text.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim parts = line.Split(ControlChars.Tab)
            If parts.Length <> 2 OrElse parts(0).Trim() = "" OrElse parts(1).Trim() = "" Then Throw New InvalidDataException("A mobile credential entry must be OEM information and a registration key.")
            file._credentials.Add(New MobileBLECredential(parts(0).Trim(), parts(1).Trim()))
        Next
        If file._credentials.Count = 0 Then Throw New InvalidDataException("The mobile credential file has no entries.")
        Return file
    End Function

End Class

''' <summary>One entry of a mobile credential file.</summary>
Public Class MobileBLECredential

    Friend Sub New(oemInfo As String, registrationKey As String)
        Me.OemInfo = oemInfo
        Me.RegistrationKey = registrationKey
    End Sub

    Public ReadOnly Property OemInfo As String
    Public ReadOnly Property RegistrationKey As String

    ''' <summary>True when a mobile credential with this OEM information or registration key is stored.</summary>
    Public ReadOnly Property Exists As Boolean
        Get
            Return Db.Scalar("SELECT 1 FROM credential WHERE type = @p0 AND (card_number = @p1 OR registration_key = @p2) LIMIT 1",
                             CredentialType.MobileAccess, OemInfo, RegistrationKey) IsNot Nothing
        End Get
    End Property

End Class

Partial Public Class AppSettings

    ''' <summary>True when the system has the RSA key that opens mobile credential files.</summary>
    Public ReadOnly Property RSAKeyExists As Boolean
        Get
            Return Db.Scalar("SELECT 1 FROM rsa_key WHERE id = 1") IsNot Nothing
        End Get
    End Property

End Class
