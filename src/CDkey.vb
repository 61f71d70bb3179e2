Option Compare Text
Option Explicit On
Imports System.Runtime.InteropServices

''' <summary>
''' Produces and checks 17-digit numeric keys. The first five digits are a sound code of the
''' encrypted value plus the expiry date's serial day number. The next eight digits are two random
''' four-digit groups. The last four are one random digit and three check digits, chosen so that the
''' weighted digit sum is a multiple of Modulus.
''' </summary>
Friend Class CDkey
    Dim oCrypto As CryptoX
    ''' <summary>
    ''' Milliseconds that Status sleeps before returning. It is kept per instance, so repeated
    ''' tampered checks on one object wait longer each time, and any other result resets it to 2.
    ''' </summary>
    Dim SLEEP_INTERVAL As Integer
    Private Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)

    Private KEYFMT As Integer

    Private Const BASE_DATE As Integer = 36891
    Private Const HIGH_DATE As Integer = 99999
    Private Const PART_LENGTH As Integer = 4
    Private Const PART1_LENGTH As Integer = 5
    Private Const KEY_LENGTH As Integer = 17
    ''' <summary>
    ''' Weights for key positions 1 to 17, used by GetCheckSum. Positions 15, 16 and 17 weigh 14, 9
    ''' and 1, and GenerateKey relies on those three weights when it turns the remaining checksum
    ''' into the last three digits.
    ''' </summary>
    Private Const POS_01_MULTIPLIER As Integer = 17
    Private Const POS_02_MULTIPLIER As Integer = 12
    Private Const POS_03_MULTIPLIER As Integer = 10
    Private Const POS_04_MULTIPLIER As Integer = 8
    Private Const POS_05_MULTIPLIER As Integer = 4
    Private Const POS_06_MULTIPLIER As Integer = 15
    Private Const POS_07_MULTIPLIER As Integer = 7
    Private Const POS_08_MULTIPLIER As Integer = 5
    Private Const POS_09_MULTIPLIER As Integer = 3
    Private Const POS_10_MULTIPLIER As Integer = 13
    Private Const POS_11_MULTIPLIER As Integer = 11
    Private Const POS_12_MULTIPLIER As Integer = 6
    Private Const POS_13_MULTIPLIER As Integer = 2
    Private Const POS_14_MULTIPLIER As Integer = 16
    Private Const POS_15_MULTIPLIER As Integer = 14
    Private Const POS_16_MULTIPLIER As Integer = 9
    Private Const POS_17_MULTIPLIER As Integer = 1

    Public Enum CDStatus
        CDOkay
        CDTampered
        CDExpired
    End Enum

    Private mModulus As Integer
    Private arrPrimes() As Integer

    ''' <summary>
    ''' Any value that IsPrime rejects, including every even number, is replaced by 231. KeyOK
    ''' accepts a key only when its weighted sum divides evenly by this value, so a key made under
    ''' one modulus can fail under another.
    ''' </summary>
    Public Property Modulus() As Integer
        Get
            Return mModulus
        End Get
        Set(ByVal Value As Integer)
            If IsPrime(Value) Then
                mModulus = Value
            Else
                mModulus = 231
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only the first five digits depend on the inputs. The rest change on every call because
    ''' GenerateKey draws random digits.
    ''' </summary>
    Public Function MakeKeyCode(ByRef mKeyValue As String, ByRef mExpireDate As Date, ByRef EncryptKey As String) As String
        Dim sData As String
        Dim sPart2 As String

        oCrypto.Keyword = EncryptKey
        sData = oCrypto.Encrypt(mKeyValue)
        ' SoundsLike returns a letter plus five digits, so Right keeps the digits, which convert
        ' to an Integer. For example, a code of R16300 gives 16300, and an expiry serial of 45000
        ' makes the part 61300.
        sPart2 = ZeroPad(GetDateCode(Right(SoundsLike(sData), 5), mExpireDate), 5)
        MakeKeyCode = GenerateKey(sPart2)

    End Function

    Public Function Status(ByVal mKeyValue As String, ByRef sKey As String, ByRef mExpireDate As Date, ByRef EncryptKey As String) As CDStatus
        Dim sData As String
        Dim sPart2 As String

        oCrypto.Keyword = EncryptKey
        sData = oCrypto.Encrypt(mKeyValue)
        ' sKey is ByRef, so the caller's string also loses its dashes, spaces, dots and plus
        ' signs.
        sKey = Replace(sKey, "-", "")
        sKey = Replace(sKey, " ", "")
        sKey = Replace(sKey, ".", "")
        sKey = Replace(sKey, "+", "")

        ' The result starts as tampered, so a prefix mismatch or a failed KeyOK falls through to
        ' that result.
        Status = CDStatus.CDTampered
        sPart2 = ZeroPad(GetDateCode(Right(SoundsLike(sData), 5), mExpireDate), 5)
        If Left(sKey, 5) = sPart2 Then
            If KeyOK(sKey) Then
                ' Expiry is judged from the date passed in. A different date than the one the key
                ' was made with already fails the prefix match above.
                If mExpireDate <= Now Then
                    Status = CDStatus.CDExpired
                Else
                    Status = CDStatus.CDOkay
                End If
            End If
        End If

        ' Each tampered result squares the delay before sleeping: 2 becomes 4, then 16, 256 and
        ' 65536 ms, where it stays because 65536 is no longer below the limit.
        If Status = CDStatus.CDTampered Then
            'MAKE SURE THIS DOESN'T GET TOO HIGH, CAUSE IT'LL OVERFLOW!
            If SLEEP_INTERVAL < 32000 Then
                SLEEP_INTERVAL = SLEEP_INTERVAL * SLEEP_INTERVAL
            End If
        Else
            SLEEP_INTERVAL = 2
        End If
        Sleep(SLEEP_INTERVAL)

    End Function

    ''' <summary>
    ''' Adds the capped serial day number to the sound code and wraps sums over 99999 by subtracting
    ''' 99999. For example, 60000 plus 45000 is 105000, which gives 5001, and ZeroPad turns that
    ''' into 05001.
    ''' </summary>
    Private Function GetDateCode(ByVal SndX As Integer, ByVal ChkDate As Date) As Integer

        Dim x As Integer
        Dim dC As Integer

        ' ToOADate returns a Double, so assigning it to an Integer rounds away the time of day,
        ' and a time past noon moves the count to the next day.
        dC = ChkDate.ToOADate
        If dC > HIGH_DATE Then dC = HIGH_DATE

        x = SndX + dC

        If x > HIGH_DATE Then
            GetDateCode = x - HIGH_DATE
        Else
            GetDateCode = x
        End If

    End Function

    ''' <summary>
    ''' Rejects a group made of one repeated digit or the runs 1234 and 4321, and accepts everything
    ''' else that reaches the Select. Either being four characters long or passing IsNumeric is
    ''' enough to reach it.
    ''' </summary>
    Private Function PartOK(ByVal sPart As String) As Boolean

        Dim sToFour As String

        sToFour = "1234567890"
        PartOK = False
        sPart = Trim(sPart)
        If Len(sPart) = PART_LENGTH Or IsNumeric(sPart) Then
            Select Case sPart
                Case New String("1"c, 4), New String("2"c, 4), New String("3"c, 4)
                Case New String("4"c, 4), New String("5"c, 4), New String("6"c, 4)
                Case New String("7"c, 4), New String("8"c, 4), New String("9"c, 4)
                ' The last two entries expand to 1234 and 4321.
                Case New String("0"c, 4), Left(sToFour, 4), Left(StrReverse(Left(sToFour, 4)), 4)
                    'BOGUS
                Case Else
                    'NOTICE - ASSUME NOT BOGUS UNLESS OTHERWISE
                    PartOK = True
            End Select
        End If
    End Function

    ''' <summary>
    ''' Invalid input raises an error that the L0 handler catches, so the function returns seventeen
    ''' nines instead of throwing. That string fails KeyOK because its groups are one repeated
    ''' digit.
    ''' </summary>
    Private Function GenerateKey(ByVal sPart1 As String) As String
        On Error GoTo L0
        Dim i As Integer
        Dim sTemp As String
        Dim SumKey As Integer
        Dim Remainder As Integer
        Dim Quotent As Integer
        Dim sPart2 As String
        Dim sPart3 As String
        Dim sPart4 As String
        Dim sFullKey As String

        If Len(sPart1) <> PART1_LENGTH Then
            Err.Raise(&H80044006, , "Part 1 must be " & PART1_LENGTH & " characters")
            Exit Function
        End If
        If Not IsNumeric(sPart1) Then
            Err.Raise(&H80044006, , "Part 1 must be numeric")
            Exit Function
        End If

        For i = 1 To Len(sPart1)
            If Not IsNumeric(Mid(sPart1, i, 1)) Then
                Err.Raise(&H80044006, , "Part 1 must be a whole positive numeric number")
                Exit Function
            End If
        Next i

        ' Seeds Rnd from the timer so that successive runs draw different groups.
        Randomize()
        Do
            Do
                sPart2 = ""
                For i = 1 To 4
                    sPart2 = sPart2 & (Int((10 * Rnd())))
                Next i
            Loop Until PartOK(sPart2)

            Do
                sPart3 = ""
                For i = 1 To 4
                    sPart3 = sPart3 & (Int((10 * Rnd())))
                Next i
            Loop Until PartOK(sPart3)

            ' sPart4 starts as one random digit. The checksum below covers only these 14 digits,
            ' because GetCheckSum skips positions 15 to 17 when the string is shorter than 17.
            sPart4 = (Int((10 * Rnd())))

            ' SumKey, from 1 to Modulus, is what is still needed to reach the next multiple of
            ' Modulus, spread over weights 14, 9 and 1 with each digit capped at 9. For example, a
            ' sum of 500 with modulus 231 leaves 193, giving digits 9, 7 and 4 (126 + 63 + 4), and
            ' 693 is 3 × 231.
            SumKey = Modulus - (GetCheckSum(sPart1 & sPart2 & sPart3 & sPart4) Mod Modulus)
            Quotent = SumKey \ POS_15_MULTIPLIER
            If Quotent > 9 Then Quotent = 9
            sPart4 = sPart4 & Quotent
            SumKey = SumKey - (Quotent * POS_15_MULTIPLIER)
            Quotent = SumKey \ 9
            If Quotent > 9 Then Quotent = 9
            sPart4 = sPart4 & Quotent
            SumKey = SumKey - (Quotent * 9)
            ' The remainder becomes the last digit. If it exceeds 9, as with a SumKey above 216,
            ' the key grows past 17 characters, KeyOK rejects it and the loop draws new groups.
            Quotent = SumKey \ 1
            sPart4 = sPart4 & Quotent
            sFullKey = sPart1 & sPart2 & sPart3 & sPart4

        Loop Until KeyOK(sFullKey)

        GenerateKey = sFullKey
        Exit Function
L0:
        GenerateKey = "99999999999999999"
    End Function

    ''' <summary>
    ''' Requires exactly 17 digits after trimming, requires the three groups after the first five to
    ''' pass PartOK, and requires the full weighted sum to divide by Modulus. The first five digits
    ''' are compared by Status instead.
    ''' </summary>
    Private Function KeyOK(ByVal sKey As String) As Boolean
        Dim ChkNum As Integer
        Dim i As Integer
        Dim sPart2 As String
        Dim sPart3 As String
        Dim sPart4 As String

        KeyOK = False
        sKey = Trim(sKey)
        If Len(sKey) <> KEY_LENGTH Then
            KeyOK = False
            Exit Function
        End If
        If Not IsNumeric(sKey) Then
            KeyOK = False
            Exit Function
        End If

        ' Each character is tested separately because IsNumeric on the whole string also accepts
        ' signs, decimal points and exponents.
        For i = 1 To Len(sKey)
            If Not IsNumeric(Mid(sKey, i, 1)) Then
                KeyOK = False
                Exit Function
            End If
        Next i

        sPart2 = Mid(sKey, 6, 4)
        sPart3 = Mid(sKey, 10, 4)
        sPart4 = Mid(sKey, 14, 4)

        If Not PartOK(sPart4) Then
            KeyOK = False
            Exit Function
        End If
        If Not PartOK(sPart3) Then
            KeyOK = False
            Exit Function
        End If
        If Not PartOK(sPart2) Then
            KeyOK = False
            Exit Function
        End If

        ChkNum = GetCheckSum(sKey)
        If (ChkNum Mod Modulus) = 0 Then
            KeyOK = True
        Else
            KeyOK = False
        End If

    End Function

    ''' <summary>
    ''' Multiplies each digit by its position weight through implicit string-to-number conversion,
    ''' so callers must pass digits only. The largest possible sum, all nines, is 9 × 153 = 1377.
    ''' </summary>
    Private Function GetCheckSum(ByRef sKey As String) As Integer
        Dim mCheckSum As Integer

        mCheckSum = 0
        mCheckSum = mCheckSum + (POS_01_MULTIPLIER * Mid(sKey, 1, 1))
        mCheckSum = mCheckSum + (POS_02_MULTIPLIER * Mid(sKey, 2, 1))
        mCheckSum = mCheckSum + (POS_03_MULTIPLIER * Mid(sKey, 3, 1))
        mCheckSum = mCheckSum + (POS_04_MULTIPLIER * Mid(sKey, 4, 1))
        mCheckSum = mCheckSum + (POS_05_MULTIPLIER * Mid(sKey, 5, 1))
        mCheckSum = mCheckSum + (POS_06_MULTIPLIER * Mid(sKey, 6, 1))
        mCheckSum = mCheckSum + (POS_07_MULTIPLIER * Mid(sKey, 7, 1))
        mCheckSum = mCheckSum + (POS_08_MULTIPLIER * Mid(sKey, 8, 1))
        mCheckSum = mCheckSum + (POS_09_MULTIPLIER * Mid(sKey, 9, 1))
        mCheckSum = mCheckSum + (POS_10_MULTIPLIER * Mid(sKey, 10, 1))
        mCheckSum = mCheckSum + (POS_11_MULTIPLIER * Mid(sKey, 11, 1))
        mCheckSum = mCheckSum + (POS_12_MULTIPLIER * Mid(sKey, 12, 1))
        mCheckSum = mCheckSum + (POS_13_MULTIPLIER * Mid(sKey, 13, 1))
        mCheckSum = mCheckSum + (POS_14_MULTIPLIER * Mid(sKey, 14, 1))

        If Len(sKey) = KEY_LENGTH Then
            mCheckSum = mCheckSum + (POS_15_MULTIPLIER * Mid(sKey, 15, 1))
            mCheckSum = mCheckSum + (POS_16_MULTIPLIER * Mid(sKey, 16, 1))
            mCheckSum = mCheckSum + (POS_17_MULTIPLIER * Mid(sKey, 17, 1))
        End If
        GetCheckSum = mCheckSum
    End Function

    ''' <summary>
    ''' Builds a Soundex-style code: the first character of the word, then pAccuracy − 1 consonant
    ''' codes padded with zeros. For example, ROBERT maps to 601063; dropping the first code and the
    ''' zeros leaves 163, and the result is R16300.
    ''' </summary>
    Private Function SoundsLike(ByVal pWord As String, Optional ByRef pAccuracy As Byte = 6) As String
        On Error GoTo L0
        Dim prevLetter As String
        Dim letterCode As String
        Dim i As Short

        If pAccuracy > 9 Then pAccuracy = 9 Else If pAccuracy < 4 Then pAccuracy = 4
        pAccuracy = pAccuracy - 1
        pWord = UCase(pWord)

        For i = 1 To Len(pWord)
            ' Anything outside A to Z, including digits and spaces, becomes @. It separates equal
            ' codes in the duplicate pass and is removed afterwards.
            If Asc(Mid(pWord, i, 1)) < 65 Or Asc(Mid(pWord, i, 1)) > 90 Then Mid(pWord, i, 1) = "@"
        Next i

        pWord = Trim(pWord)
        letterCode = pWord

        letterCode = Replace(letterCode, "A", "0") 'replace vowels with '0'
        letterCode = Replace(letterCode, "E", "0")
        letterCode = Replace(letterCode, "I", "0")
        letterCode = Replace(letterCode, "O", "0")
        letterCode = Replace(letterCode, "U", "0")
        letterCode = Replace(letterCode, "Y", "0")
        letterCode = Replace(letterCode, "H", "0") 'replace 'H's and 'W's with '0' (discard)
        letterCode = Replace(letterCode, "W", "0")

        letterCode = Replace(letterCode, "B", "1") 'replace labials with '1'
        letterCode = Replace(letterCode, "P", "1")
        letterCode = Replace(letterCode, "F", "1")
        letterCode = Replace(letterCode, "V", "1")

        letterCode = Replace(letterCode, "C", "2") 'replace gutturals and sibillants with '2'
        letterCode = Replace(letterCode, "S", "2")
        letterCode = Replace(letterCode, "G", "2")
        letterCode = Replace(letterCode, "J", "2")
        letterCode = Replace(letterCode, "K", "2")
        letterCode = Replace(letterCode, "Q", "2")
        letterCode = Replace(letterCode, "X", "2")
        letterCode = Replace(letterCode, "Z", "2")

        letterCode = Replace(letterCode, "D", "3") 'replace dentals with '3'
        letterCode = Replace(letterCode, "T", "3")

        letterCode = Replace(letterCode, "L", "4") 'replace liquids with '4'

        letterCode = Replace(letterCode, "M", "5") 'replace 'M's and 'N's with '5'
        letterCode = Replace(letterCode, "N", "5")

        letterCode = Replace(letterCode, "R", "6") 'replace 'R's with '6'

        prevLetter = Left(letterCode, 1)

        ' Each code is compared against the last kept code, so a run such as 222 keeps only its
        ' first 2.
        For i = 2 To Len(letterCode)
            If Mid(letterCode, i, 1) = prevLetter Then
                Mid(letterCode, i, 1) = "@"
            Else
                prevLetter = Mid(letterCode, i, 1)
            End If
        Next i

        letterCode = Replace(letterCode, "@", "")

        ' Drops the leading letter's code. When the word starts with a non-letter, its @ is
        ' already gone, so this drops the next letter's code instead.
        letterCode = Mid(letterCode, 2)
        letterCode = Replace(letterCode, "0", "")

        ' Empty input yields only these zeros, so the date code then depends on the date alone.
        letterCode = letterCode & New String("0"c, pAccuracy)

        SoundsLike = Left(pWord, 1) & Left(letterCode, pAccuracy)
        Exit Function
L0:
        SoundsLike = letterCode
    End Function

    ''' <summary>
    ''' Left-pads with zeros, then keeps the rightmost pLength characters, so 5001 becomes 05001 and
    ''' a longer number loses its leading digits.
    ''' </summary>
    Private Function ZeroPad(ByRef pNumber As Integer, ByRef pLength As Integer) As String
        Dim PadStr
        If IsNumeric(pNumber) And IsNumeric(pLength) Then
            PadStr = New String("0"c, pLength)
            ZeroPad = PadStr & pNumber
            ZeroPad = Right(ZeroPad, pLength)
        Else
            ZeroPad = pNumber
        End If
    End Function

    ''' <summary>
    ''' Trial division by odd divisors, stopping once the divisor reaches TestPrime \ Divisor. Every
    ''' even number, including 2, returns False, and 1 returns True. For example, 97 is tested
    ''' against 3, 5, 7 and 9 before 11 exceeds 97 \ 9 = 10.
    ''' </summary>
    Public Function IsPrime(ByRef TestPrime As Integer) As Boolean
        Dim Divisor As Integer
        Dim sqr As Integer

        If TestPrime Mod 2 = 0 Then Exit Function
        Divisor = 3 : sqr = TestPrime
        While sqr > Divisor
            If TestPrime Mod Divisor = 0 Then Exit Function
            sqr = TestPrime \ Divisor
            Divisor = Divisor + 2
        End While

        IsPrime = True
    End Function

    ''' <summary>
    ''' Creates the CryptoX instance, sets the 2 ms delay that Status starts from, and sets modulus
    ''' 231.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        oCrypto = New CryptoX
        SLEEP_INTERVAL = 2
        KEYFMT = CInt("1" & New String("0"c, PART1_LENGTH))
        Modulus = 231
    End Sub
    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        oCrypto = Nothing
    End Sub
End Class
