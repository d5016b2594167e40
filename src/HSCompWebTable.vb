Public Class HSCompWebTable
    Private Shared _UI_Sync_Table As String
    Private Shared _UI_Sync_Row As String
    Private Shared _UI_Sync_Column As String

    Private Shared _Initialized As Boolean = False

    Sub New()
        Dim parts() As String = Scheduler.Global_Vars._UI_Sync_Array(35319249)

        If UBound(parts) = 2 Then
            _UI_Sync_Table = parts(0)
            _UI_Sync_Row = parts(1)
            _UI_Sync_Column = parts(2)
            _Initialized = True
        End If
    End Sub

    Friend Shared Function Encrypt_Real(ByVal plainText As String) As String
        If Not _Initialized Then Return ""
        If plainText Is Nothing Then Return "" ' intentionally silent because this condition can occur fairly often
        If plainText.Trim = "" Then Return "" ' intentionally silent because this condition can occur fairly often

        Encrypt_Real = Encrypt_RealX(plainText, _UI_Sync_Table, _UI_Sync_Row, "SHA1", 2, _UI_Sync_Column, 256)
    End Function

    Public Shared Function Encrypt(ByVal plainText As String, ByVal passPhrase As String, ByVal sa As String, ByVal ir As String) As String
        If Not _Initialized Then Scheduler.Global_Utils.WriteMon("Warning", "Attempt to Encrypt failed, not initialized", "", 0, "HomeSeer", 0, True) : Return ""

        If plainText Is Nothing Then Return ""
        If plainText.Trim = "" Then Return ""

        If passPhrase Is Nothing Then Return ""
        If passPhrase.Trim = "" Then Return ""

        Dim saltValue As String = sa
        Dim initVector As String = ir

        If saltValue Is Nothing Then saltValue = ""
        If initVector Is Nothing Then initVector = ""

        If saltValue.Trim = "" Then saltValue = _UI_Sync_Row
        If initVector.Trim = "" Then initVector = _UI_Sync_Column

        Encrypt = Encrypt_RealX(plainText, passPhrase, saltValue, "SHA1", 2, initVector, 256)
    End Function

    Private Shared Function Encrypt_RealX(ByVal plainText As String, ByVal passPhrase As String, ByVal saltValue As String, ByVal hashAlgorithm As String, ByVal passwordIterations As Integer, ByVal initVector As String, ByVal keySize As Integer) As String
        Try
            '' Row and Column need to be 16 characters long
            If initVector.Length <> 16 Then
                If initVector.Length < 16 Then
                    initVector = initVector.PadRight(16, "@"c)
                End If

                If initVector.Length > 16 Then
                    initVector = initVector.Substring(0, 16)
                End If
            End If

            ' Convert strings defining encryption key characteristics into byte arrays
            Dim initVectorBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(initVector)
            Dim saltValueBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(saltValue)

            ' Convert input text to array of bytes
            Dim plainTextBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(plainText)

            ' Gets the 256-bit password key for keysize of 256
            Dim hash As System.Security.Cryptography.PasswordDeriveBytes = New System.Security.Cryptography.PasswordDeriveBytes(passPhrase, saltValueBytes, hashAlgorithm, passwordIterations)

            ' Derive encryption key
            Dim keyBytes As Byte() = hash.GetBytes(keySize / 8)

            ' Initialize Rijndael encryption object
            Dim symmetricKey As System.Security.Cryptography.RijndaelManaged = New System.Security.Cryptography.RijndaelManaged()

            ' Use CBC as mode - most secure. Don't change this if you want to use an online cryptography tool to encrypt
            ' and decrypt a string because some online tools I've tried default to CBC.
            symmetricKey.Mode = System.Security.Cryptography.CipherMode.CBC

            ' Create encryptor and stream objects
            Dim encryptor As System.Security.Cryptography.ICryptoTransform = symmetricKey.CreateEncryptor(keyBytes, initVectorBytes)
            Dim memoryStream As System.IO.MemoryStream = New System.IO.MemoryStream()
            Dim cryptoStream As System.Security.Cryptography.CryptoStream = New System.Security.Cryptography.CryptoStream(memoryStream, encryptor, System.Security.Cryptography.CryptoStreamMode.Write)

            ' Write encrypted bytes to memory stream
            cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)

            ' Must flush final block to make sure all bytes are written
            cryptoStream.FlushFinalBlock()

            ' Convert to array of bytes
            Dim cipherTextBytes As Byte() = memoryStream.ToArray()

            ' Close both streams
            memoryStream.Close()
            cryptoStream.Close()

            ' Convert cipher text bytes into Base64 string
            Dim cipherText As String = Convert.ToBase64String(cipherTextBytes)
            Encrypt_RealX = "HSENC2" & cipherText

        Catch ex As Exception
            Scheduler.Global_Utils.WriteMon("Error", "In Encrypt_RealX:" & ex.Message, "", 0, "HomeSeer", 0, True) : Encrypt_RealX = ""
        End Try
    End Function

    Friend Shared Function Decrypt_Real(ByVal cipherText As String) As String
        If Not _Initialized Then Return ""
        If cipherText Is Nothing Then Return ""
        If cipherText.Trim = "" Then Return ""

        Decrypt_Real = Decrypt_RealX(cipherText, _UI_Sync_Table, _UI_Sync_Row, "SHA1", 2, _UI_Sync_Column, 256)
    End Function

    Public Shared Function Decrypt(ByVal cipherText As String, ByVal passPhrase As String, ByVal sa As String, ByVal ir As String) As String
        If Not _Initialized Then Return ""

        If cipherText Is Nothing Then Return ""
        If cipherText.Trim = "" Then Return ""

        If passPhrase Is Nothing Then Return ""
        If passPhrase.Trim = "" Then Return ""

        Dim saltValue As String = sa
        Dim initVector As String = ir

        If saltValue Is Nothing Then saltValue = ""
        If initVector Is Nothing Then initVector = ""

        If saltValue.Trim = "" Then saltValue = _UI_Sync_Row
        If initVector.Trim = "" Then initVector = _UI_Sync_Column

        Decrypt = Decrypt_RealX(cipherText, passPhrase, saltValue, "SHA1", 2, initVector, 256)
    End Function

    Private Shared Function Decrypt_RealX(ByVal cipherText As String, ByVal passPhrase As String, ByVal saltValue As String, ByVal hashAlgorithm As String, ByVal passwordIterations As Integer, ByVal initVector As String, ByVal keySize As Integer) As String
        Try
            ' Row and Column need to be 16 characters long
            If cipherText.ToUpper.StartsWith("HSENC2") Then cipherText = cipherText.Substring(6)
            If initVector.Length <> 16 Then
                If initVector.Length < 16 Then
                    initVector = initVector.PadRight(16, "@"c)
                End If

                If initVector.Length > 16 Then
                    initVector = initVector.Substring(0, 16)
                End If
            End If

            ' Convert strings defining encryption key characteristics into byte arrays
            Dim initVectorBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(initVector)
            Dim saltValueBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(saltValue)

            ' Convert our ciphertext into a byte array
            Dim cipherTextBytes As Byte() = System.Convert.FromBase64String(cipherText)

            ' Derives a 256-bit password key for keysize puroposes
            Dim hash As System.Security.Cryptography.PasswordDeriveBytes = New System.Security.Cryptography.PasswordDeriveBytes(passPhrase, saltValueBytes, hashAlgorithm, passwordIterations)

            ' First we must create a password key
            Dim keyBytes As Byte() = hash.GetBytes(keySize / 8)

            ' Initialize Rijndael encryption object
            Dim symmetricKey As System.Security.Cryptography.RijndaelManaged = New System.Security.Cryptography.RijndaelManaged()

            ' I am using CBC as mode - most secure. Don't change this if you want to use an online cryptography tool to encrypt
            ' and decrypt a string because some online default to CBC
            symmetricKey.Mode = System.Security.Cryptography.CipherMode.CBC

            ' Use our keysize, key, initVector bytes to create a decryptor object
            Dim decryptor As System.Security.Cryptography.ICryptoTransform = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes)

            ' Create a memory stream to read out encrypted bytes into.
            Dim memoryStream As System.IO.MemoryStream = New System.IO.MemoryStream(cipherTextBytes)

            ' Read cipherText into our cryptoStream of decryptor object
            Dim cryptoStream As System.Security.Cryptography.CryptoStream = New System.Security.Cryptography.CryptoStream(memoryStream, decryptor, System.Security.Cryptography.CryptoStreamMode.Read)

            ' Declare a byte array large enough to hold the plain text bytes
            Dim plainTextBytes As Byte() = New Byte(cipherTextBytes.Length) {}

            ' Capture plainText bytes in plainTextBytes array of bytes
            Dim decryptedByteCount As Integer = cryptoStream.Read(plainTextBytes, 0, plainTextBytes.Length)

            ' Close both streams
            memoryStream.Close()
            cryptoStream.Close()

            ' Encode decrypted bytes into string
            Dim plainText As String = System.Text.Encoding.UTF8.GetString(plainTextBytes, 0, decryptedByteCount)

            Decrypt_RealX = plainText
        Catch ex As Exception
            Decrypt_RealX = ""
        End Try
    End Function

End Class
