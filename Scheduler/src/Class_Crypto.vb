Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
''' <summary>
''' Routes string encryption and decryption for the rest of the program. Values made by EncryptData
''' always carry the "HSENC2" prefix and are built by HSCompWebTable. DecryptData also accepts an
''' older format, which goes through the CryptoAPI RC4 path in EncryptDecrypt.
''' </summary>
Public Module CryptoAPI

    Public Const JED2 As String = "ory 'bout a Man Named Jed"

    '   INTERNAL GLOBAL VARIABLES
    '       SERVICE_PROVIDER  = Choose MS_STRONG_PROV for the other service
    '           provider.
    '       KEY_CONTAINER     = The key container name.

    Private Const SERVICE_PROVIDER As String = "Microsoft Base Cryptographic Provider v1.0"
    ''' <summary>
    ''' Both GetCSPDetails and EncryptDecrypt open this same named key container.
    ''' </summary>
    Private Const KEY_CONTAINER As String = "Metallica"

    ''' <summary>
    ''' Handles are marshalled as 32-bit Integer, and Declare without a charset modifier passes
    ''' strings as ANSI.
    ''' </summary>
    Private Declare Function CryptAcquireContext Lib "advapi32.dll" Alias "CryptAcquireContextA" (ByRef phProv As Integer, ByVal pszContainer As String, ByVal pszProvider As String, ByVal dwProvType As Integer, ByVal dwFlags As Integer) As Integer
    Private Declare Function CryptGetProvParam Lib "advapi32.dll" (ByVal hProv As Integer, ByVal dwParam As Integer, ByRef pbData As String, ByRef pdwDataLen As Integer, ByVal dwFlags As Integer) As Integer
    ''' <summary>
    ''' Same CryptGetProvParam export, declared with a byte array marked In/Out so the text the
    ''' provider writes is copied back into pbData.
    ''' </summary>
    Private Declare Function CryptGetProvParamBytes Lib "advapi32.dll" Alias "CryptGetProvParam" (ByVal hProv As Integer, ByVal dwParam As Integer, <MarshalAs(UnmanagedType.LPArray), [In], Out> ByVal pbData() As Byte, ByRef pdwDataLen As Integer, ByVal dwFlags As Integer) As Integer
    Private Declare Function CryptCreateHash Lib "advapi32.dll" (ByVal hProv As Integer, ByVal Algid As Integer, ByVal hKey As Integer, ByVal dwFlags As Integer, ByRef phHash As Integer) As Integer
    Private Declare Function CryptHashData Lib "advapi32.dll" (ByVal hHash As Integer, ByVal pbData As String, ByVal dwDataLen As Integer, ByVal dwFlags As Integer) As Integer
    Private Declare Function CryptDeriveKey Lib "advapi32.dll" (ByVal hProv As Integer, ByVal Algid As Integer, ByVal hBaseData As Integer, ByVal dwFlags As Integer, ByRef phKey As Integer) As Integer
    Private Declare Function CryptDestroyHash Lib "advapi32.dll" (ByVal hHash As Integer) As Integer
    Private Declare Function CryptEncrypt Lib "advapi32.dll" (ByVal hKey As Integer, ByVal hHash As Integer, ByVal Final As Integer, ByVal dwFlags As Integer, ByVal pbData As String, ByRef pdwDataLen As Integer, ByVal dwBufLen As Integer) As Integer
    Private Declare Function CryptDestroyKey Lib "advapi32.dll" (ByVal hKey As Integer) As Integer
    Private Declare Function CryptReleaseContext Lib "advapi32.dll" (ByVal hProv As Integer, ByVal dwFlags As Integer) As Integer
    Private Declare Function CryptDecrypt Lib "advapi32.dll" (ByVal hKey As Integer, ByVal hHash As Integer, ByVal Final As Integer, ByVal dwFlags As Integer, ByVal pbData As String, ByRef pdwDataLen As Integer) As Integer

    Private Const PROV_RSA_FULL As Integer = 1
    Private Const PP_NAME As Integer = 4
    Private Const PP_CONTAINER As Integer = 6
    Private Const CRYPT_NEWKEYSET As Integer = 8
    ''' <summary>
    ''' Worked values: 3*8192 = 24576 (0x6000) and 4*8192 = 32768 (0x8000); with stream type 2048
    ''' (0x800), CALG_RC4 = 0x6801 and CALG_MD5 = 0x8003, the standard CryptoAPI algorithm
    ''' identifiers.
    ''' </summary>
    Private Const ALG_CLASS_DATA_ENCRYPT As Integer = (3 * 8192)
    Private Const ALG_CLASS_HASH As Integer = (4 * 8192)
    Private Const ALG_TYPE_ANY As Integer = 0
    Private Const ALG_TYPE_STREAM As Integer = (4 * 512)
    Private Const ALG_SID_RC4 As Integer = 1
    Private Const ALG_SID_MD5 As Integer = 3
    Private Const CALG_MD5 As Integer = (ALG_CLASS_HASH Or ALG_TYPE_ANY Or ALG_SID_MD5)
    Private Const CALG_RC4 As Integer = (ALG_CLASS_DATA_ENCRYPT Or ALG_TYPE_STREAM Or ALG_SID_RC4)

    Private Const ENCRYPT_ALGORITHM As Integer = CALG_RC4
    ''' <summary>
    ''' Offset table for EncryptNumber and DecryptNumber: each of its first eight character codes is
    ''' shifted by one decimal digit.
    ''' </summary>
    Private Const NUMBER_ENCRYPT_PASSWORD As String = "´o¸sçPQ]"

    ''' <summary>
    ''' With password, salt and IV all blank, it encrypts with the values stored in HSCompWebTable;
    ''' otherwise it uses the caller's values. An exception is logged and yields "", as does a blank
    ''' password with a non-blank salt or IV, since HSCompWebTable.Encrypt then exits early.
    ''' </summary>
    Public Function EncryptData(ByVal data As String, ByVal Password As String, Optional ByVal SaltPhrase As String = "", Optional ByVal InitVector As String = "") As String

        Dim res As String

        ' Nulls become "" so the Trim calls below cannot throw.
        If Password Is Nothing Then Password = ""
        If SaltPhrase Is Nothing Then SaltPhrase = ""
        If InitVector Is Nothing Then InitVector = ""

        If SaltPhrase.Trim = "" And InitVector.Trim = "" And Password.Trim = "" Then
            Dim hres As String
            Try
                hres = HSCompWebTable.Encrypt_Real(data)
            Catch ex As Exception
                Global_Utils.WriteMon("Error", "Exception in E2: " & ex.Message, "", 0, "HomeSeer", 0, True)
                hres = ""
            End Try

            Return hres

        End If

        Try
            res = HSCompWebTable.Encrypt(data, Password, SaltPhrase, InitVector)
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Exception in E2: " & ex.Message, "", 0, "HomeSeer", 0, True)
            res = ""
        End Try

        Return res

    End Function

    ''' <summary>
    ''' Null or empty input gives "". Prefixed input is decrypted with AES-style Rijndael; anything
    ''' else is treated as the legacy RC4 format.
    ''' </summary>
    Public Function DecryptData(ByVal data As String, ByVal Password As String, Optional ByVal SaltPhrase As String = "", Optional ByVal InitVector As String = "") As String

        Dim res As String
        If String.IsNullOrEmpty(data) Then Return ""

        If Password Is Nothing Then Password = ""
        If SaltPhrase Is Nothing Then SaltPhrase = ""
        If InitVector Is Nothing Then InitVector = ""

        ' The prefix test ignores case and matches the marker that Encrypt_RealX prepends.
        If data.ToUpper.StartsWith("HSENC2") Then
            ' Uses the same all-blank test as EncryptData, so a value encrypted with the stored
            ' defaults decrypts with them too.
            If Password.Trim = "" And SaltPhrase.Trim = "" And InitVector.Trim = "" Then
                Return HSCompWebTable.Decrypt_Real(data)
            Else
                Return HSCompWebTable.Decrypt(data, Password, SaltPhrase, InitVector)
            End If
        End If

        ' old methodology
        Dim EncNum As Integer
        res = ""
        Dim MyPass As String = ""
        Try
            ' Legacy layout: the first eight characters encode a number, which is appended to the
            ' password (password "abc" with number 42 gives key text "abc42"). The text from
            ' character nine on is then RC4-decrypted; any exception gives "".
            EncNum = DecryptNumber(Mid(data, 1, 8))
            MyPass = Password & EncNum
            res = EncryptDecrypt(Mid(data, 9), MyPass, False)
        Catch
            res = ""
        End Try

        Return res

    End Function

    ''' <summary>
    ''' Opens the container only with CRYPT_NEWKEYSET, so it returns "" when the container already
    ''' exists, unlike EncryptDecrypt, which retries without the flag.
    ''' </summary>
    Public Function GetCSPDetails() As String

        Dim Result As Integer
        Dim hProv As Integer
        GetCSPDetails = ""
        Result = CryptAcquireContext(hProv, KEY_CONTAINER, SERVICE_PROVIDER, PROV_RSA_FULL, CRYPT_NEWKEYSET)

        If Result = 0 Then
            HandleError("Error during CryptAcquireContext for a new key container." & vbCrLf & "A container with this name probably already exists.")
            GetCSPDetails = ""
            Return GetCSPDetails
        End If
        Dim pbData() As Byte
        Dim pdwDataLen As Integer
        ' ReDim with upper bound 1000 makes 1001 bytes, and 1000 is the size offered; on success
        ' the provider overwrites pdwDataLen with the length it wrote, which ByteToStr uses.
        pdwDataLen = 1000
        ReDim pbData(pdwDataLen)
        Result = CryptGetProvParamBytes(hProv, PP_NAME, pbData, pdwDataLen, 0)

        ' Result is an Integer here, so any nonzero value counts as success.
        If Result Then
            GetCSPDetails = "Cryptographic Service Provider name: " & ByteToStr(pbData, pdwDataLen)
        End If

        ' Must be reset because the previous call replaced it with the name's length, which would
        ' otherwise cap the container-name read.
        pdwDataLen = 1000
        ReDim pbData(pdwDataLen)
        Result = CryptGetProvParamBytes(hProv, PP_CONTAINER, pbData, pdwDataLen, 0)

        If Result Then GetCSPDetails = GetCSPDetails & vbCrLf & "Key Container name: " & ByteToStr(pbData, pdwDataLen)

        ' Releases the context only when a handle was obtained.
        If hProv Then Result = CryptReleaseContext(hProv, 0)
        Return GetCSPDetails

    End Function

    ''' <summary>
    ''' Acquires the container (creating it, or opening it if that fails), hashes the password with
    ''' MD5, and derives an RC4 key from that hash. It then encrypts or decrypts the text in one
    ''' final call and finally destroys the key, then the hash, then the context.
    ''' </summary>
    Private Function EncryptDecrypt(ByVal data As String, ByVal Password As String, ByVal Encrypt As Boolean) As String

        Dim hProv As Integer
        Dim hHash As Integer
        Dim hKey As Integer

        Dim Result As Integer
        Dim Buffer As String = ""
        Dim BufferLen As Integer
        EncryptDecrypt = ""
        'Get handle to user default provider
        Result = CryptAcquireContext(hProv, KEY_CONTAINER, SERVICE_PROVIDER, PROV_RSA_FULL, CRYPT_NEWKEYSET)
        ' A zero result from the create attempt is retried as a plain open of the existing
        ' container.
        If Result = 0 Then
            Result = CryptAcquireContext(hProv, KEY_CONTAINER, SERVICE_PROVIDER, PROV_RSA_FULL, 0)
            If Result = 0 Then
                HandleError("Error during CryptAcquireContext for a new key container." & vbCrLf & "A container with this name probably already exists.")
                ' Jumps past the cleanup because nothing has been acquired yet; the function then
                ' returns "".
                GoTo exit_routine
            End If
        End If
        'Create hash object
        Result = CryptCreateHash(hProv, CALG_MD5, 0, 0, hHash)
        ' HandleError has an empty body, so after any failed step execution continues with
        ' whatever handle values are present.
        If Result = 0 Then
            HandleError("Error during CryptCreateHash!")
        End If

        'Hash password string.
        Result = CryptHashData(hHash, Password, Len(Password), 0)
        If Result = 0 Then HandleError("Error during CryptHashData.")
        'Create block cipher session key based on hash of the password.
        Result = CryptDeriveKey(hProv, ENCRYPT_ALGORITHM, hHash, 0, hKey)
        If Result = 0 Then HandleError("Error during CryptDeriveKey!")

        Buffer = data
        BufferLen = Len(data)

        If Encrypt Then
            ' Final = 1 makes this the only block. The buffer size equals the data length, which
            ' RC4 as a stream cipher keeps unchanged.
            Result = CryptEncrypt(hKey, 0, 1, 0, Buffer, BufferLen, BufferLen)

            If Result = 0 Then
                HandleError("Error during CryptEncrypt.")
            End If
        Else 'Decrypt
            Result = CryptDecrypt(hKey, 0, 1, 0, Buffer, BufferLen)

            If Result = 0 Then
                HandleError("Error during CryptDecrypt.")
            End If

        End If

        ' Trims the result to the length the call reported back in BufferLen.
        EncryptDecrypt = Mid(Buffer, 1, BufferLen)

        If hKey Then Result = CryptDestroyKey(hKey)

        If hHash Then Result = CryptDestroyHash(hHash)

        If hProv Then Result = CryptReleaseContext(hProv, 0)

exit_routine:
    End Function

    ''' <summary>
    ''' Empty body: every message passed here is discarded, so callers see failures only through the
    ''' strings returned.
    ''' </summary>
    Private Sub HandleError(ByVal Error_Renamed As String)

    End Sub

    ''' <summary>
    ''' Converts lLength bytes, starting at the array's lower bound, to characters with Chr; for
    ''' example a 1001-byte buffer with lLength 5 yields its first five bytes.
    ''' </summary>
    Private Function ByteToStr(ByRef ByteArray() As Byte, ByVal lLength As Integer) As String

        Dim IngCounter As Integer
        ByteToStr = ""
        For IngCounter = LBound(ByteArray) To LBound(ByteArray) + lLength - 1
            ByteToStr = ByteToStr & Chr(ByteArray(IngCounter))
        Next

    End Function

    ''' <summary>
    ''' Formats the number to eight zero-padded digits (42 becomes "00000042") and adds each digit
    ''' to the code of the matching table character. A number with more than eight digits keeps only
    ''' its first eight.
    ''' </summary>
    Private Function EncryptNumber(ByVal lNumber As Integer) As String
        Dim snumber As String = ""
        Dim i As Integer
        snumber = Format(lNumber, "00000000")
        EncryptNumber = ""
        For i = 1 To 8
            EncryptNumber = EncryptNumber & Chr(Asc(Mid(NUMBER_ENCRYPT_PASSWORD, i, 1)) + Val(Mid(snumber, i, 1)))
        Next
    End Function

    ''' <summary>
    ''' Reverses EncryptNumber: each character's offset from the table is one digit, built up in
    ''' base 10, so offsets 0,0,0,0,0,0,4,2 give 42.
    ''' </summary>
    Private Function DecryptNumber(ByVal sNumber As String) As Integer
        Dim i As Integer
        DecryptNumber = 0
        Try
            For i = 1 To 8
                DecryptNumber = (10 * DecryptNumber) + (Asc(Mid(sNumber, i, 1)) - Asc(Mid(NUMBER_ENCRYPT_PASSWORD, i, 1)))
            Next
        Catch
            ' Input shorter than eight characters makes Asc throw, so the text is then parsed as a
            ' plain number; if that also fails, the exception reaches DecryptData, which returns
            ' "".
            DecryptNumber = CInt(sNumber)
        End Try
    End Function

End Module

''' <summary>
''' Its shared methods return "" until some instance has been constructed and has filled the shared
''' fields below.
''' </summary>
Public Class HSCompWebTable
    ''' <summary>
    ''' Used as the default passphrase by Encrypt_Real and Decrypt_Real.
    ''' </summary>
    Private Shared _UI_Sync_Table As String
    ''' <summary>
    ''' Default salt, used also when callers of Encrypt or Decrypt leave the salt blank.
    ''' </summary>
    Private Shared _UI_Sync_Row As String
    ''' <summary>
    ''' Default IV text, used also when callers leave the IV blank.
    ''' </summary>
    Private Shared _UI_Sync_Column As String
    Private Shared _Initialized As Boolean = False

    Sub New()
        ' Only a result with exactly three elements (upper bound 2) sets the fields; any other
        ' shape leaves them and _Initialized as they were.
        Dim x() As String = Global_Vars._UI_Sync_Array(35319249)
        If UBound(x) = 2 Then
            _UI_Sync_Table = x(0)
            _UI_Sync_Row = x(1)
            _UI_Sync_Column = x(2)
            _Initialized = True
        End If
    End Sub

    Friend Shared Function Encrypt_Real(ByVal plainText As String) As String
        Encrypt_Real = ""
        If Not (_Initialized) Then Exit Function
        If (plainText Is Nothing) Then Exit Function
        If plainText.Trim = "" Then Exit Function
        ' Every call uses SHA1 with 2 iterations and a 256-bit key, and Decrypt_Real must match
        ' these values to reverse the result.
        Return Encrypt_RealX(plainText, _UI_Sync_Table, _UI_Sync_Row, "SHA1", 2, _UI_Sync_Column, 256)
    End Function

    ''' <summary>
    ''' Unlike Decrypt, it logs a warning when not initialized; both return "" for a blank text or
    ''' passphrase.
    ''' </summary>
    Public Shared Function Encrypt(ByVal plainText As String, ByVal passPhrase As String, ByVal sa As String, ByVal ir As String) As String
        Encrypt = ""
        If Not (_Initialized) Then
            Global_Utils.WriteMon("Warning", "Attempt to Encrypt failed, not initialized", "", 0, "HomeSeer", 0, True)
            Exit Function
        End If
        If (plainText Is Nothing) Then Exit Function
        If plainText.Trim = "" Then Exit Function
        If (passPhrase Is Nothing) Then Exit Function
        If passPhrase.Trim = "" Then Exit Function
        Dim sat As String = sa
        Dim init As String = ir
        If (sat Is Nothing) Then sat = ""
        If (init Is Nothing) Then init = ""
        ' A blank salt or IV falls back to the stored values, so a caller that gives only a
        ' password shares salt and IV with the default path.
        If sat.Trim = "" Then sat = _UI_Sync_Row
        If init.Trim = "" Then init = _UI_Sync_Column
        Return Encrypt_RealX(plainText, passPhrase, sat, "SHA1", 2, init, 256)
    End Function

    Private Shared Function Encrypt_RealX(ByVal plainText As String, ByVal passPhrase As String, ByVal saltValue As String, ByVal hashAlgorithm As String, ByVal passwordIterations As Integer, ByVal initVector As String, ByVal keySize As Integer) As String
        Try
            ' The IV is forced to 16 characters, the 128-bit Rijndael default block: "abc" becomes
            ' "abc" followed by 13 '@', and longer text is cut to its first 16 characters.
            If initVector.Length <> 16 Then
                If initVector.Length < 16 Then
                    initVector = initVector.PadRight(16, "@"c)
                End If
                If initVector.Length > 16 Then
                    initVector = initVector.Substring(0, 16)
                End If
            End If
            ' ASCII encoding turns each non-ASCII character into '?', so such IVs or salts that
            ' differ only there give the same bytes.
            Dim iva() As Byte = System.Text.Encoding.ASCII.GetBytes(initVector)
            Dim salt() As Byte = System.Text.Encoding.ASCII.GetBytes(saltValue)
            Dim plainBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(plainText)
            Dim derivedPassword As PasswordDeriveBytes = New PasswordDeriveBytes(passPhrase, salt, hashAlgorithm, passwordIterations)
            ' 256 / 8 = 32 key bytes.
            Dim keyBytes() As Byte = derivedPassword.GetBytes(CInt(keySize / 8))
            Dim simmetric As RijndaelManaged = New RijndaelManaged
            simmetric.Mode = CipherMode.CBC
            Dim encryptor As ICryptoTransform = simmetric.CreateEncryptor(keyBytes, iva)
            Dim memoryStream As MemoryStream = New MemoryStream
            Dim cryptoStream As CryptoStream = New CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write)
            cryptoStream.Write(plainBytes, 0, plainBytes.Length)
            ' Writes the final padded block; without it the last partial block would be missing
            ' from the output.
            cryptoStream.FlushFinalBlock()
            Dim cipherTextBytes() As Byte = memoryStream.ToArray
            memoryStream.Close()
            cryptoStream.Close()
            Dim cipherText As String = Convert.ToBase64String(cipherTextBytes)
            ' The prefix is what lets DecryptData pick this format over the legacy one.
            Return "HSENC2" + cipherText
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "In Encrypt_RealX:" & ex.Message, "", 0, "HomeSeer", 0, True)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Mirror of Encrypt_Real with the same stored values and parameters.
    ''' </summary>
    Friend Shared Function Decrypt_Real(ByVal cipherText As String) As String
        Decrypt_Real = ""
        If Not (_Initialized) Then Exit Function
        If (cipherText Is Nothing) Then Exit Function
        If cipherText.Trim = "" Then Exit Function
        Return Decrypt_RealX(cipherText, _UI_Sync_Table, _UI_Sync_Row, "SHA1", 2, _UI_Sync_Column, 256)
    End Function

    ''' <summary>
    ''' Applies the same blank-salt and blank-IV fallbacks as Encrypt, but returns "" silently when
    ''' not initialized.
    ''' </summary>
    Public Shared Function Decrypt(ByVal cipherText As String, ByVal passPhrase As String, ByVal sa As String, ByVal ir As String) As String
        Decrypt = ""
        If Not (_Initialized) Then
            Exit Function
        End If
        If (cipherText Is Nothing) Then Exit Function
        If cipherText.Trim = "" Then Exit Function
        If (passPhrase Is Nothing) Then Exit Function
        If passPhrase.Trim = "" Then Exit Function
        Dim sat As String = sa
        Dim init As String = ir
        If (sat Is Nothing) Then sat = ""
        If (init Is Nothing) Then init = ""
        If sat.Trim = "" Then sat = _UI_Sync_Row
        If init.Trim = "" Then init = _UI_Sync_Column
        Return Decrypt_RealX(cipherText, passPhrase, sat, "SHA1", 2, init, 256)
    End Function

    Private Shared Function Decrypt_RealX(ByVal cipherText As String, ByVal passPhrase As String, ByVal saltValue As String, ByVal hashAlgorithm As String, ByVal passwordIterations As Integer, ByVal initVector As String, ByVal keySize As Integer) As String
        Try
            ' Strips the marker regardless of case, so unprefixed Base64 is also accepted.
            If (cipherText.ToUpper.StartsWith("HSENC2")) Then
                cipherText = cipherText.Substring(6)
            End If
            If initVector.Length <> 16 Then
                If initVector.Length < 16 Then
                    initVector = initVector.PadRight(16, "@"c)
                End If

                If initVector.Length > 16 Then
                    initVector = initVector.Substring(0, 16)
                End If
            End If
            Dim initVectorBytes() As Byte
            initVectorBytes = System.Text.Encoding.ASCII.GetBytes(initVector)
            Dim saltValueBytes() As Byte
            saltValueBytes = System.Text.Encoding.ASCII.GetBytes(saltValue)
            Dim cipherTextBytes() As Byte
            cipherTextBytes = Convert.FromBase64String(cipherText)
            Dim password As New PasswordDeriveBytes(passPhrase, saltValueBytes, hashAlgorithm, passwordIterations)
            Dim keyBytes() As Byte = password.GetBytes(CInt(keySize / 8))
            Dim symmetricKey As New RijndaelManaged
            symmetricKey.Mode = CipherMode.CBC
            Dim decryptor As ICryptoTransform = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes)
            Dim memoryStream As New MemoryStream(cipherTextBytes)
            Dim cryptoStream As New CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read)
            ' VB sizes the array to cipherTextBytes.Length + 1, which is at least the padded
            ' plaintext length.
            Dim plainTextBytes(cipherTextBytes.Length) As Byte
            ' Uses a single Read, and only the count it returns is decoded below.
            Dim decryptedByteCount As Integer = cryptoStream.Read(plainTextBytes, 0, plainTextBytes.Length)
            memoryStream.Close()
            cryptoStream.Close()
            Return System.Text.Encoding.UTF8.GetString(plainTextBytes, 0, decryptedByteCount)
        Catch
            Return ""
        End Try
    End Function

End Class
