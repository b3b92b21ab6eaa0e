Imports System.Security.Cryptography
Imports System.Text

' Encryption of the service's token parts (EncryptData/DecryptData) and of the INI file's secret values (BQDecrypt).
' Both are AES-256-CBC with PKCS7 padding over the UTF-8 text, each with its own key. A token part is written in hex
' (never "|]", nor the "=" and "&" that a query-string value may not hold); an INI value in Base64, made with
'   printf '%s' 'secret' | openssl enc -aes-256-cbc -base64 -K <IniKey hex> -iv <IniIV hex>
Public Module Encryption

    Private ReadOnly TokenKey As Byte() = HexBytes("5B7D3A9C1E4F6A2B8C0D5E7F91A3B4C6D8E0F21436587A9CBDEF021346587ACE")
    Private ReadOnly TokenIV As Byte() = HexBytes("0F1E2D3C4B5A69788796A5B4C3D2E1F0")
    Private ReadOnly IniKey As Byte() = HexBytes("42513157454249533230313353455454494E475350415353574F52444B455931")
    Private ReadOnly IniIV As Byte() = HexBytes("494E49564543544F5242515745423133")

    Public Function EncryptData(ByVal pPlainText As String) As String
        Using aes As Aes = NewAes(TokenKey, TokenIV)
            Dim plain As Byte() = Encoding.UTF8.GetBytes(If(pPlainText, ""))
            Return BitConverter.ToString(aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)).Replace("-", "")
        End Using
    End Function

    Public Function DecryptData(ByVal pCipherText As String) As String
        Return Decrypt(HexBytes(pCipherText), TokenKey, TokenIV)
    End Function

    ' Decrypts a secret value of the INI file (PWD, ProdCode); an empty value stays empty.
    Public Function BQDecrypt(ByVal pCipherText As String) As String
        If String.IsNullOrEmpty(pCipherText) Then Return ""
        Return Decrypt(Convert.FromBase64String(pCipherText), IniKey, IniIV)
    End Function

    Private Function Decrypt(ByVal cipher As Byte(), ByVal pKey As Byte(), ByVal pIV As Byte()) As String
        Using aes As Aes = NewAes(pKey, pIV)
            Return Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(cipher, 0, cipher.Length))
        End Using
    End Function

    Private Function NewAes(ByVal pKey As Byte(), ByVal pIV As Byte()) As Aes
        Dim aes As Aes = Aes.Create()
        aes.Mode = CipherMode.CBC
        aes.Padding = PaddingMode.PKCS7
        aes.Key = pKey
        aes.IV = pIV
        Return aes
    End Function

    Private Function HexBytes(ByVal pHex As String) As Byte()
        Dim bytes(pHex.Length \ 2 - 1) As Byte
        For i As Integer = 0 To bytes.Length - 1
            bytes(i) = Convert.ToByte(pHex.Substring(i * 2, 2), 16)
        Next
        Return bytes
    End Function

End Module
