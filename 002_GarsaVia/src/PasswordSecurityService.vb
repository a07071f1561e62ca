Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Industry-Grade Password Security Service.
''' Uses AES-256-CBC with PBKDF2 (SHA-256, 100k iterations) and HMAC-SHA256 for integrity.
''' Passwords are stored in DB as: ENC256$BASE64(salt)$BASE64(iv)$BASE64(cipher)$BASE64(hmacSig)
''' </summary>
Public Class PasswordSecurityService

    ' Master secret key for the ERP: the installation's own in ERP_MASTER_SECRET; unset, the built-in
    ' one below, which the seeded users' stored passwords are encrypted with
    Private Shared ReadOnly Property MasterSecret As String
        Get
            Return If(Environment.GetEnvironmentVariable("ERP_MASTER_SECRET"), "YOUR_MASTER_SECRET_HERE")
        End Get
    End Property
    Private Const Pbkdf2Iterations As Integer = 100000
    Private Const Prefix As String = "ENC256$"

    ''' <summary>
    ''' Encrypts a plain text password using AES-256-CBC + PBKDF2 + HMAC-SHA256.
    ''' Returns the encrypted payload tagged with prefix.
    ''' </summary>
    Public Shared Function EncryptPassword(plainText As String) As String
        If String.IsNullOrEmpty(plainText) Then Return ""
        
        ' If already encrypted with new prefix, return it
        If plainText.StartsWith(Prefix) Then Return plainText
        
        ' Legacy passwords (SHA-256 hex) are NOT plain text, they cannot be encrypted here directly 
        ' as they require the salt. They should be converted during login.

        Try
            Dim salt(15) As Byte ' 16 bytes salt
            Dim iv(15) As Byte   ' 16 bytes IV
            
            Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
                rng.GetBytes(salt)
                rng.GetBytes(iv)
            End Using
            
            Dim encryptionKey(31) As Byte ' 32 bytes for AES-256 key
            Dim hmacKey(31) As Byte       ' 32 bytes for HMAC key
            
            Using pbkdf2 As New Rfc2898DeriveBytes(MasterSecret, salt, Pbkdf2Iterations, HashAlgorithmName.SHA256)
                encryptionKey = pbkdf2.GetBytes(32)
                hmacKey = pbkdf2.GetBytes(32)
            End Using
            
            Dim cipherBytes() As Byte
            Using aesAlg As Aes = Aes.Create()
                aesAlg.KeySize = 256
                aesAlg.Mode = CipherMode.CBC
                aesAlg.Padding = PaddingMode.PKCS7
                aesAlg.Key = encryptionKey
                aesAlg.IV = iv
                
                Using ms As New MemoryStream()
                    Using cs As New CryptoStream(ms, aesAlg.CreateEncryptor(), CryptoStreamMode.Write)
                        Dim plainBytes() As Byte = Encoding.UTF8.GetBytes(plainText)
                        cs.Write(plainBytes, 0, plainBytes.Length)
                        cs.FlushFinalBlock()
                    End Using
                    cipherBytes = ms.ToArray()
                End Using
            End Using
            
            Dim hmacSig() As Byte
            Using hmac As New HMACSHA256(hmacKey)
                hmac.TransformBlock(salt, 0, salt.Length, salt, 0)
                hmac.TransformBlock(iv, 0, iv.Length, iv, 0)
                hmac.TransformFinalBlock(cipherBytes, 0, cipherBytes.Length)
                hmacSig = hmac.Hash
            End Using
            
            Dim base64Salt As String = Convert.ToBase64String(salt)
            Dim base64Iv As String = Convert.ToBase64String(iv)
            Dim base64Cipher As String = Convert.ToBase64String(cipherBytes)
            Dim base64Hmac As String = Convert.ToBase64String(hmacSig)
            
            Return String.Format("{0}{1}${2}${3}${4}", Prefix, base64Salt, base64Iv, base64Cipher, base64Hmac)
        Catch ex As Exception
            System.Diagnostics.Debug.WriteLine(String.Format("Error encrypting password: {0}", ex.Message))
            Return plainText ' Fallback
        End Try
    End Function

    ''' <summary>
    ''' Decrypts an integrity-verified AES-256 password payload.
    ''' </summary>
    Public Shared Function DecryptPassword(encryptedText As String) As String
        If String.IsNullOrEmpty(encryptedText) Then Return ""
        If Not encryptedText.StartsWith(Prefix) Then Return encryptedText ' Legacy or plain
        
        Try
            Dim parts() As String = encryptedText.Substring(Prefix.Length).Split("$"c)
            If parts.Length < 4 Then Return encryptedText ' Corrupted format
            
            Dim salt() As Byte = Convert.FromBase64String(parts(0))
            Dim iv() As Byte = Convert.FromBase64String(parts(1))
            Dim cipherBytes() As Byte = Convert.FromBase64String(parts(2))
            Dim hmacSigExpected() As Byte = Convert.FromBase64String(parts(3))
            
            Dim encryptionKey(31) As Byte ' 32 bytes for AES-256
            Dim hmacKey(31) As Byte       ' 32 bytes for HMAC
            
            Using pbkdf2 As New Rfc2898DeriveBytes(MasterSecret, salt, Pbkdf2Iterations, HashAlgorithmName.SHA256)
                encryptionKey = pbkdf2.GetBytes(32)
                hmacKey = pbkdf2.GetBytes(32)
            End Using
            
            Using hmac As New HMACSHA256(hmacKey)
                hmac.TransformBlock(salt, 0, salt.Length, salt, 0)
                hmac.TransformBlock(iv, 0, iv.Length, iv, 0)
                hmac.TransformFinalBlock(cipherBytes, 0, cipherBytes.Length)
                Dim hmacSigActual() As Byte = hmac.Hash
                
                If Not FixedTimeEquals(hmacSigExpected, hmacSigActual) Then
                   System.Diagnostics.Debug.WriteLine("HMAC verification failed for encrypted password.")
                   Return encryptedText ' Reject payload securely without leaking info, returning raw un-decrypted payload
                End If
            End Using

            Using aesAlg As Aes = Aes.Create()
                aesAlg.KeySize = 256
                aesAlg.Mode = CipherMode.CBC
                aesAlg.Padding = PaddingMode.PKCS7
                aesAlg.Key = encryptionKey
                aesAlg.IV = iv
                
                Using ms As New MemoryStream(cipherBytes)
                    Using cs As New CryptoStream(ms, aesAlg.CreateDecryptor(), CryptoStreamMode.Read)
                        Using sr As New StreamReader(cs, Encoding.UTF8)
                            Return sr.ReadToEnd()
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            System.Diagnostics.Debug.WriteLine(String.Format("Error decrypting password: {0}", ex.Message))
            Return encryptedText
        End Try
    End Function

    ''' <summary>
    ''' Computes SHA-256 hash of a plain text password with a given salt.
    ''' Used for verification against legacy passwords.
    ''' Salt is concatenated to the password: Hash(Password + Salt)
    ''' </summary>
    Public Shared Function ComputeSha256(plainText As String, salt As String) As String
        If plainText Is Nothing Then plainText = ""
        If salt Is Nothing Then salt = ""
        Dim combined As String = plainText & salt
        Using sha As SHA256 = SHA256.Create()
            Dim bytes() As Byte = sha.ComputeHash(Encoding.UTF8.GetBytes(combined))
            Dim sb As New StringBuilder()
            For Each b As Byte In bytes
                sb.Append(b.ToString("x2"))
            Next
            Return sb.ToString()
        End Using
    End Function

    ''' <summary>
    ''' Generates a unique 8-byte random salt (returned as 16-char hex string).
    ''' </summary>
    Public Shared Function GenerateRandomSalt() As String
        Dim saltBytes(7) As Byte
        Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
            rng.GetBytes(saltBytes)
        End Using
        Dim sb As New StringBuilder()
        For Each b As Byte In saltBytes
            sb.Append(b.ToString("x2"))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Constant-time byte array comparison to prevent timing attacks.
    ''' </summary>
    Private Shared Function FixedTimeEquals(ByVal a() As Byte, ByVal b() As Byte) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return False
        If a.Length <> b.Length Then Return False
        Dim diff As Integer = 0
        For i As Integer = 0 To a.Length - 1
            diff = diff Or (a(i) Xor b(i))
        Next
        Return diff = 0
    End Function
End Class
