Option Compare Text

Friend Class CryptoX

    'encryption type enumerations
    Enum EncryptionMethod
        ''' <summary>
        ''' Block selects RC2 and Stream selects RC4 in EncryptDecrypt. Encrypt and Decrypt refuse
        ''' any other value, including the 0 the field holds if the constructor's setup failed.
        ''' </summary>
        BlockEncryption = 1
        StreamEncryption = 2
    End Enum

    'error enumerations
    Enum CryptoErrors
        ''' <summary>
        ''' Each code is placed in front of its matching message text in ErrorMsg. Failures are
        ''' reported only through ErrorMsg and are never raised to the caller.
        ''' </summary>
        ErrorAquiringContext = -2147220448
        ErrorCreatingHash = -2147220447
        ErrorCreatingHashData = -2147220446
        ErrorDerivingKey = -2147220445
        ErrorEncryptingData = -2147220444
        ErrorDecryptingData = -2147220443
        ErrorInvalidHexString = -2147220442
        ErrorMissingParameter = -2147220441
        ErrorBadEncryptionType = -2147220440
    End Enum

    'error constants
    Private Const ERROR_AQUIRING_CONTEXT As String = "Could not acquire context"
    Private Const ERROR_CREATING_HASH As String = "Could not create hash"
    Private Const ERROR_CREATING_HASH_DATA As String = "Could not create hash data"
    Private Const ERROR_DERIVING_KEY As String = "Could not derive key"
    Private Const ERROR_ENCRYPTING_DATA As String = "Could not encrypt data"
    Private Const ERROR_DECRYPTING_DATA As String = "Could not decrypt data"
    Private Const ERROR_INVALID_HEX_STRING As String = "Not a valid hex string"
    Private Const ERROR_MISSING_PARAMETER As String = "Both a string and a key are required"
    Private Const ERROR_BAD_ENCRYPTION_TYPE As String = "Invalid encryption type specified"


    'windows crypo service provider constants
    Private Const CRYPTO_PROVIDER As String = "Microsoft Base Cryptographic Provider v1.0"
    ''' <summary>
    ''' Opens the provider without a key container, which is enough here because every key is
    ''' derived from the keyword on each call and never stored.
    ''' </summary>
    Private Const CRYPT_VERIFYCONTEXT As Integer = &HF0000000
    Private Const PROV_RSA_FULL As Integer = 1

    'windows crypto hashing constants
    Private Const ALG_CLASS_HASH As Integer = (4 * 8192)
    Private Const ALG_TYPE_ANY As Integer = 0
    Private Const ALG_SID_MD5 As Integer = 3
    ''' <summary>
    ''' Worked value: 32768 Or 0 Or 3 = 32771 (&amp;H8003).
    ''' </summary>
    Private Const CALG_MD5 As Integer = (ALG_CLASS_HASH Or ALG_TYPE_ANY Or ALG_SID_MD5)

    'windows crypto key derivation constants
    Private Const CRYPT_NO_SALT As Integer = &H10

    'windows crypto encryption constants
    Private Const ALG_CLASS_DATA_ENCRYPT As Integer = (3 * 8192)
    Private Const ALG_TYPE_BLOCK As Integer = (3 * 512)
    Private Const ALG_TYPE_STREAM As Integer = (4 * 512)
    Private Const ALG_SID_RC2 As Integer = 2
    Private Const ALG_SID_RC4 As Integer = 1
    ''' <summary>
    ''' Worked values: RC2 is 24576 Or 1536 Or 2 = 26114 (&amp;H6602), and RC4 is 24576 Or 2048 Or 1
    ''' = 26625 (&amp;H6801).
    ''' </summary>
    Private Const CALG_RC2 As Integer = (ALG_CLASS_DATA_ENCRYPT Or ALG_TYPE_BLOCK Or ALG_SID_RC2)
    Private Const CALG_RC4 As Integer = (ALG_CLASS_DATA_ENCRYPT Or ALG_TYPE_STREAM Or ALG_SID_RC4)

    'window crypto program declarations
    Private Declare Function CryptAcquireContext Lib "advapi32.dll" Alias "CryptAcquireContextA" (ByRef phProv As Integer, ByVal pszContainer As String, ByVal pszProvider As String, ByVal dwProvType As Integer, ByVal dwFlags As Integer) As Integer
    Private Declare Function CryptCreateHash Lib "advapi32.dll" (ByVal hProv As Integer, ByVal algID As Integer, ByVal hKey As Integer, ByVal dwFlags As Integer, ByRef phHash As Integer) As Integer
    Private Declare Function CryptDeriveKey Lib "advapi32.dll" (ByVal hProv As Integer, ByVal algID As Integer, ByVal hBaseData As Integer, ByVal dwFlags As Integer, ByRef phKey As Integer) As Integer
    Private Declare Function CryptDestroyHash Lib "advapi32.dll" (ByVal hHash As Integer) As Integer
    Private Declare Function CryptDestroyKey Lib "advapi32.dll" (ByVal hKey As Integer) As Integer
    ''' <summary>
    ''' pbData is a ByVal String, yet EncryptDecrypt relies on CryptEncrypt and CryptDecrypt writing
    ''' their output back into the string it passes.
    ''' </summary>
    Private Declare Function CryptEncrypt Lib "advapi32.dll" (ByVal hKey As Integer, ByVal hHash As Integer, ByVal Final As Integer, ByVal dwFlags As Integer, ByVal pbData As String, ByRef pdwDataLen As Integer, ByVal dwBufLen As Integer) As Integer
    Private Declare Function CryptDecrypt Lib "advapi32.dll" (ByVal hKey As Integer, ByVal hHash As Integer, ByVal Final As Integer, ByVal dwFlags As Integer, ByVal pbData As String, ByRef pdwDataLen As Integer) As Integer
    Private Declare Function CryptHashData Lib "advapi32.dll" (ByVal hHash As Integer, ByVal pbData As String, ByVal dwDataLen As Integer, ByVal dwFlags As Integer) As Integer
    Private Declare Function CryptReleaseContext Lib "advapi32.dll" (ByVal hProv As Integer, ByVal dwFlags As Integer) As Integer


    'local class variables
    Private m_lProvider As Integer
    Private mErrorMsg As String
    Private mKeyword As String
    ''' <summary>
    ''' Holds the last Encrypt result. Encrypt clears it at the start, so a failed call leaves it
    ''' empty.
    ''' </summary>
    Private mEncrypted As String
    Private mAsHex As Boolean
    Private mMethod As EncryptionMethod

    Public Property ErrorMsg() As String
        Get
            ErrorMsg = mErrorMsg
        End Get
        Set(ByVal Value As String)
            mErrorMsg = Value
        End Set
    End Property


    Public Property Keyword() As String
        Get
            Keyword = mKeyword
        End Get
        Set(ByVal Value As String)
            mKeyword = Value
        End Set
    End Property


    Public Property Encrypted() As String
        Get
            Encrypted = mEncrypted
        End Get
        Set(ByVal Value As String)
            mEncrypted = Value
        End Set
    End Property


    Public Property Method() As EncryptionMethod
        Get
            Method = mMethod
        End Get
        Set(ByVal Value As EncryptionMethod)
            mMethod = Value
        End Set
    End Property


    Public Property AsHex() As Boolean
        Get
            AsHex = mAsHex
        End Get
        Set(ByVal Value As Boolean)
            mAsHex = Value
        End Set
    End Property


    ''' <summary>
    ''' Returns an empty result on any failure, so callers must check ErrorMsg. Because the
    ''' parameter is ByRef, when AsHex is set the caller's variable is replaced by the hex-decoded
    ''' text.
    ''' </summary>
    Public Function Decrypt(ByRef Encrypted As String) As String
        ErrorMsg = ""
        If Method <> EncryptionMethod.BlockEncryption And Method <> EncryptionMethod.StreamEncryption Then
            ErrorMsg = CryptoErrors.ErrorBadEncryptionType & ": " & "Crypto.Decrypt - " & ERROR_BAD_ENCRYPTION_TYPE
            Exit Function
        End If
        If Encrypted = "" Or Keyword = "" Then
            ErrorMsg = CryptoErrors.ErrorMissingParameter & ": " & "Crypto.Decrypt - " & ERROR_MISSING_PARAMETER
            Exit Function
        End If
        ' Hex decoding has to come before decryption because Encrypt applies hex encoding after
        ' encrypting.
        If AsHex Then Encrypted = ConvertStringFromHex(Encrypted)
        Decrypt = EncryptDecrypt(Encrypted, Keyword, False, Method)
    End Function


    Public Function Encrypt(ByRef RawData As String) As String
        Dim sTemp As String
        ' ErrorMsg is reset on each call, so it describes only the most recent operation.
        ErrorMsg = ""
        Encrypted = ""
        If Method <> EncryptionMethod.BlockEncryption And Method <> EncryptionMethod.StreamEncryption Then
            ErrorMsg = CryptoErrors.ErrorBadEncryptionType & ": " & "Crypto.Encrypt - " & ERROR_BAD_ENCRYPTION_TYPE
            Exit Function
        End If
        If RawData = "" Or Keyword = "" Then
            ErrorMsg = CryptoErrors.ErrorMissingParameter & ": " & "Crypto.Encrypt - " & ERROR_MISSING_PARAMETER
            Exit Function
        End If
        ' The raw ciphertext may hold any character code, which is why AsHex offers a printable
        ' form.
        sTemp = EncryptDecrypt(RawData, Keyword, True, Method)
        If AsHex Then
            Encrypt = ConvertStringToHex(sTemp)
        Else
            Encrypt = sTemp
        End If

        Encrypted = Encrypt
    End Function


    ''' <summary>
    ''' Hashes the keyword with MD5, derives an RC2 or RC4 key from that hash, then encrypts or
    ''' decrypts the whole text in one final call. Decryption succeeds only with the keyword and
    ''' method used to encrypt.
    ''' </summary>
    Private Function EncryptDecrypt(ByVal sText As String, ByVal sKeyRoot As String, ByVal bEncrypt As Boolean, ByVal Method As EncryptionMethod) As String
        On Error GoTo Crypto_Error
        Dim lDataLen As Integer
        Dim lDataLenFinal As Integer
        Dim lEncryptionType As Integer
        Dim lKeyHashHandle As Integer
        Dim lKeyHandle As Integer
        Dim lSaltFlags As Integer
        Dim lTextLen As Integer
        Dim Retval As Integer
        Dim lErrNum As Integer
        Dim sErrDesc As String

        Retval = CryptCreateHash(m_lProvider, CALG_MD5, 0, 0, lKeyHashHandle)
        If Retval = 0 Then
            ErrorMsg = CryptoErrors.ErrorCreatingHash & ":" & "Crypto.EncryptDecrypt - " & ERROR_CREATING_HASH
            Exit Function
        End If
        ' Every character of the keyword goes into the hash, so keywords that differ in any
        ' character give different keys.
        lTextLen = Len(sKeyRoot)
        Retval = CryptHashData(lKeyHashHandle, sKeyRoot, lTextLen, 0)
        If Retval = 0 Then
            ErrorMsg = CryptoErrors.ErrorCreatingHashData & "Crypto.EncryptDecrypt - " & ERROR_CREATING_HASH_DATA
            Exit Function
        End If
        If Method = EncryptionMethod.BlockEncryption Then
            lEncryptionType = CALG_RC2
        Else
            lEncryptionType = CALG_RC4
        End If
        lSaltFlags = CRYPT_NO_SALT
        Retval = CryptDeriveKey(m_lProvider, lEncryptionType, lKeyHashHandle, lSaltFlags, lKeyHandle)
        If Retval = 0 Then
            ErrorMsg = CryptoErrors.ErrorDerivingKey & ": " & "Crypto.EncryptDecryptCould not derive key"
            Exit Function
        End If
        ' On encryption this is the plain length. On decryption it is the ciphertext length, which
        ' CryptDecrypt then lowers to the unpadded length.
        lDataLenFinal = Len(sText)
        If bEncrypt Then
            lDataLen = lDataLenFinal
            ' Passing no data asks only for the needed size. lDataLenFinal comes back as the
            ' padded length while lDataLen keeps the original length. Example with RC2: 5
            ' characters need 8, and 8 characters need 16 because a full padding block is added.
            ' With RC4 the size does not change.
            Retval = CryptEncrypt(lKeyHandle, 0, 1, 0, vbNullString, lDataLenFinal, lDataLen)
            'Pad the string with spaces ... CryptEncrypt gives the padded length
            sText = sText & Space(lDataLenFinal - lDataLen)
            ' The data length passed in is the original length and the buffer size is the padded
            ' length. The appended spaces only reserve room and are overwritten by the cipher's
            ' padding. In the 5-character example, 3 spaces are added and then replaced.
            Retval = CryptEncrypt(lKeyHandle, 0, 1, 0, sText, lDataLen, lDataLenFinal)
            If Retval = 0 Then
                ErrorMsg = CryptoErrors.ErrorEncryptingData & ": " & "Crypto.EncryptDecrypt - " & ERROR_ENCRYPTING_DATA
                Exit Function
            End If
        Else
            ' CryptDecrypt removes the padding and lowers lDataLenFinal to the true plain length.
            ' Left$ then trims the padding bytes, so decrypting those 8 bytes gives back the 5
            ' original characters.
            Retval = CryptDecrypt(lKeyHandle, 0, 1, 0, sText, lDataLenFinal)
            'lDataLenFinal is the length of the unpadded string!
            sText = Left$(sText, lDataLenFinal)
            If Retval = 0 Then
                ErrorMsg = CryptoErrors.ErrorDecryptingData & ": " & "Crypto.EncryptDecrypt - " & ERROR_DECRYPTING_DATA
                Exit Function
            End If
        End If
        ' A successful run falls through into CleanUp, so the handles are released on this path as
        ' well.
        EncryptDecrypt = sText
CleanUp:
        On Error Resume Next
        ' A handle is destroyed only if it is non-zero, that is, only if it was actually created.
        If lKeyHashHandle Then Retval = CryptDestroyHash(lKeyHashHandle)
        If lKeyHandle Then Retval = CryptDestroyKey(lKeyHandle)
        Call Err.Clear()
        ' lErrNum is set only when a runtime error reached Crypto_Error. In that case the function
        ' returns without a result.
        If lErrNum Then ErrorMsg = lErrNum & ": " & "Crypto Error! - " & sErrDesc
        Exit Function

Crypto_Error:
        ' The error is copied before Resume, because Resume and the Err.Clear in CleanUp both wipe
        ' the Err object.
        lErrNum = Err.Number
        sErrDesc = Err.Description
        Resume CleanUp
    End Function


    ''' <summary>
    ''' Each character becomes two uppercase hex digits, so the output is always twice as long as
    ''' the input. Example: a character with code 10 gives "0A" and one with code 200 gives "C8".
    ''' </summary>
    Private Function ConvertStringToHex(ByVal sText As String) As String
        Dim i As Integer
        Dim sHex As String
        Dim sResult As String
        Dim lTextLen As Integer
        lTextLen = Len(sText)
        For i = 1 To lTextLen
            sHex = Hex$(Asc(Mid$(sText, i, 1)))
            ' Adds a leading zero to codes below 16 so every character takes exactly two digits,
            ' which ConvertStringFromHex depends on.
            If Len(sHex) = 1 Then sHex = "0" & sHex
            sResult = sResult & sHex
        Next
        ConvertStringToHex = sResult
        Exit Function

    End Function


    Private Function ConvertStringFromHex(ByVal sText As String) As String
        Dim i As Integer
        Dim sHex As String
        Dim sSingleChar As String
        Dim sResult As String
        Dim lTextLen As Integer

        lTextLen = Len(sText)
        ' Hex text of odd length cannot be split into two-digit pairs. It is rejected with an
        ' empty result.
        If lTextLen Mod 2 Then
            ErrorMsg = CryptoErrors.ErrorInvalidHexString & ": " & "Crypo.ConvertStringFromHex - " & ERROR_INVALID_HEX_STRING
            Exit Function
        End If
        'Check string for improper data
        For i = 1 To lTextLen
            sSingleChar = Mid$(sText, i, 1)
            ' Under Option Compare Text these comparisons ignore case, so lowercase a to f also
            ' pass the check and are converted.
            If sSingleChar < "0" Or sSingleChar > "9" Then
                If sSingleChar < "A" Or sSingleChar > "F" Then
                    ErrorMsg = CryptoErrors.ErrorInvalidHexString & ": " & "Crypto.ConvertStringFromHex - " & ERROR_INVALID_HEX_STRING
                    Exit Function
                End If
            End If
        Next i
        'Do the conversion
        For i = 1 To lTextLen Step 2
            ' Each pair is read as one character code. Example: "4A42" gives two characters with
            ' codes 74 and 66.
            sResult = sResult & Chr(CInt("&H" & Mid$(sText, i, 2)))
        Next i
        ConvertStringFromHex = sResult
    End Function

    Private Sub Class_Initialize_Renamed()
        Dim Retval As Integer
        ' If the context cannot be acquired, Method is left at 0. Every later Encrypt or Decrypt
        ' call then stops with the bad encryption type error.
        Retval = CryptAcquireContext(m_lProvider, vbNullString, CRYPTO_PROVIDER, PROV_RSA_FULL, CRYPT_VERIFYCONTEXT)
        If Retval = 0 Then
            ErrorMsg = CryptoErrors.ErrorAquiringContext & ": " & "Crypto.Class_Initialize - " & ERROR_AQUIRING_CONTEXT
        Else
            Method = EncryptionMethod.BlockEncryption
            AsHex = True
        End If
    End Sub

    ''' <summary>
    ''' Construction acquires the provider and sets the defaults of RC2 block encryption with hex
    ''' output.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()

    End Sub


    Private Sub Class_Terminate_Renamed()
        Dim Retval As Integer
        ' The context is released only when a provider handle was acquired.
        If m_lProvider Then Retval = CryptReleaseContext(m_lProvider, 0)
    End Sub

End Class
