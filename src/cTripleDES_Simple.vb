Module cTripleDES_Simple
    '##################################################################################################
    '
    '   URL Encryption/Decryption
    '
    Friend Function SimpleEncrypt(ByVal Data As String, ByVal Passphrase As String) As String
        On Error GoTo L0
        '   Simple, enc string function
        Dim DES As cTripleDES
        DES = New cTripleDES(Passphrase)
        SimpleEncrypt = DES.EncryptToAlphaNum(Data)
        Exit Function
        '
L0:
        SimpleEncrypt = ""
    End Function

    Friend Function SimpleDecrypt(ByVal Data As String, ByVal Passphrase As String) As String
        On Error GoTo L0
        '   Simple, dec string function
        Dim DES As cTripleDES
        DES = New cTripleDES(Passphrase)
        SimpleDecrypt = DES.DecryptFrAlphaNum(Data)
        Exit Function
        '
L0:
        SimpleDecrypt = ""
    End Function

    Friend Function SimpleEncrypt_URLSafe(ByVal Data As String, ByVal Passphrase As String,
            Optional ByVal ExpiresAfter As Date = Nothing) As String
        On Error GoTo L0
        '   Simple, enc string function
        Dim DES As cTripleDES = New cTripleDES(Passphrase)
        Dim Hash As String
        Dim i As Integer

        '   Add Expiration
        If ExpiresAfter <> Nothing Then
            Data = Format(ExpiresAfter, "d MMM yyyy HH:mm:ss") & "|" & Data
        Else
            '   Use just seperator
            Data = "|" & Data
        End If

        '   This piece will allow the user to continue using a URL while preserving expiration, they don't need to worry about expiration
        '       It doesn't extend expiration so they could at most get an additional Expiration time in. No risk of tampering substantial.
        '       Important thing is if THEY try to tamper it should NOT decrypt at all.
        Dim r As String = ""
        Hash = ""
        For i = 0 To 50
            '   Try encryption with current hash
            r = _SimpleEncryptInt(Data, Hash & Passphrase)
            If Len(r) > 0 Then Exit For
            '   Try next hash
            Hash = Hash & _GetRndAlphabet()
        Next
        SimpleEncrypt_URLSafe = Hash & "|" & r
        Exit Function

L0:
        SimpleEncrypt_URLSafe = ""
    End Function

    Private Function _SimpleEncryptInt(ByVal Data As String, ByVal Passphrase As String) As String
        On Error GoTo L0
        '   Simple, enc string function
        Dim DES As cTripleDES = New cTripleDES(Passphrase)
        Dim r As String

        r = MakeURLSafe(DES.EncryptToB64(Data))
        '   Test the result to make sure it can be decoded
        If DES.DecryptFrB64(ReverseURLSafe(r)) = Data Then
            _SimpleEncryptInt = r
        Else
            _SimpleEncryptInt = ""
        End If
        Exit Function

L0:
        _SimpleEncryptInt = ""
    End Function

    Private Function _SimpleDecryptInt(ByVal EncStr As String, ByVal Passphrase As String) As String
        On Error GoTo L0
        '   Simple, Dec string function
        Dim DES As cTripleDES = New cTripleDES(Passphrase)

        _SimpleDecryptInt = DES.DecryptFrB64(ReverseURLSafe(EncStr))
        Exit Function

L0:
        _SimpleDecryptInt = ""

    End Function

    Private Function _GetRndAlphabet() As String
        '   Pick a rand letter
        Dim r As System.Random
        Dim Letters As String = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ"

        r = New Random
        Return Letters.Chars(r.Next(0, Letters.Length - 1))
    End Function

    Friend Function SimpleDecrypt_URLSafe(ByVal Data As String, ByVal Passphrase As String) As String
        On Error GoTo L0
        '   Simple, Dec string function
        '   Check for salt
        Dim i As Integer = InStr(Data, "|")
        Dim Salt As String = Left(Data, i - 1)
        Data = Mid(Data, i + 1)

        '   Passphrase = Salt + Passphrase
        Dim DES As cTripleDES = New cTripleDES(Salt & Passphrase)
        Dim Decrypted As String = DES.DecryptFrB64(ReverseURLSafe(Data))

        Dim expires As String
        Dim s As String

        '   Split off the expiration date and check whether it has been reached
        Dim p As Integer = InStr(Decrypted, "|")
        expires = Left(Decrypted, p - 1)
        s = Mid(Decrypted, p + 1)
        If Len(expires) > 0 Then
            '   Check for expired
            If IsDate(expires) Then
                If Now() <= expires Then
                    Return s
                End If
            End If
        Else
            Return s
        End If
L0:
        Return ""
    End Function

    Private Function MakeURLSafe(ByVal Base64 As String) As String
        '   Convert a base64 string to a URL safe string
        '       Converts the final/extra/tail = to * and reverse in the ReveseURLSafe function
        '   Docs:
        '       <OSUtils::SimpleEncrypt = B64String>false (because the = is an invalid TAG character)
        Return Replace(Replace(Replace(Base64, "+", "-"), "/", "_"), "=", "*")
    End Function

    Private Function ReverseURLSafe(ByVal URLSafeBase64 As String) As String
        '   Convert a URL safe string back to a base64 string
        '       Converts the * back to the final/extra/tail =
        Return Replace(Replace(Replace(URLSafeBase64, "-", "+"), "_", "/"), "*", "=")
    End Function

End Module

Friend Class cTripleDES
    Private m_des As New System.Security.Cryptography.TripleDESCryptoServiceProvider
    Private m_utf8 As New System.Text.UTF8Encoding
    Private m_key() As Byte
    Private m_iv() As Byte

    Public Sub New(ByVal Key() As Byte, ByVal iv() As Byte)
        m_key = Key
        m_iv = iv
    End Sub

    Public Sub New(ByVal Key As String, ByVal iv As String)

        'use this constructor if you have only  a key and iv string
        '  which may or may not contain alphanumeric values  
        '  providing a base64 string for a key might look something like this:
        '
        '  "BASE64_KEY_PLACEHOLDER="
        '
        '  an alphnumeric string of any length could look something like this:
        '
        '  "PleaseAllowMeToIntroduceMyself"
        '  this constructor will attempt to clean the string up before generating the key
        '  and iv byte arrays
        '

        'make byte arrays from alphanumeric key and iv strings
        On Error GoTo L0
        m_key = ConvToBytLen(ConvFromAN(Key), 24)
        m_iv = ConvToBytLen(ConvFromAN(iv), 8)
        Exit Sub
L0:

        'make byte arrays from alphabetic key and iv strings
        m_key = ConvToBytLen(m_utf8.GetBytes(Key), 24)
        m_iv = ConvToBytLen(m_utf8.GetBytes(iv), 8)

    End Sub

    Public Sub New(ByVal Passphrase As String)
        '   Simplify things by just having a passphrase
        '       Pad it out
        While Len(Passphrase) < 32 : Passphrase = Passphrase & Passphrase
        End While
        m_key = ConvToBytLen(m_utf8.GetBytes(Left(Passphrase, 24)), 24)
        m_iv = ConvToBytLen(m_utf8.GetBytes(Right(Passphrase, 8)), 8)
    End Sub

    Public Function Encrypt(ByVal input() As Byte) As Byte()
        On Error GoTo L0
        Return Transform(input, m_des.CreateEncryptor(m_key, m_iv))
L0:
        Call ModuleLog("cTripleDES.Encrypt Err " & Err.Number & ": " & Err.Description, modLogging.SeverityLvl.ErrorNotify, False, False)
    End Function

    Public Function Decrypt(ByVal input() As Byte) As Byte()
        On Error GoTo L0
        Return Transform(input, m_des.CreateDecryptor(m_key, m_iv))
L0:
        Call ModuleLog("cTripleDES.Decrypt Err " & Err.Number & ": " & Err.Description, modLogging.SeverityLvl.ErrorNotify, False, False)
    End Function

    Public Function EncryptToB64(ByVal text As String) As String
        Dim bytes() As Byte
        bytes = m_utf8.GetBytes(text)
        Return (Convert.ToBase64String(Encrypt(bytes)))
    End Function

    Public Function DecryptFrB64(ByVal text As String) As String
        Dim bytes() As Byte
        bytes = Convert.FromBase64String(text)
        Return (m_utf8.GetString(Decrypt(bytes)))
    End Function

    Public Function EncryptToAlphaNum(ByVal text As String) As String
        Dim bytes() As Byte
        bytes = m_utf8.GetBytes(text)
        Return (ConvToAN(Encrypt(bytes)))
    End Function

    Public Function DecryptFrAlphaNum(ByVal text As String) As String
        Dim bytes() As Byte
        bytes = ConvFromAN(text)
        Return (m_utf8.GetString(Decrypt(bytes)))
    End Function

    '   PRIVATE METHODS:
    Private Function Transform(ByVal input() As Byte, ByVal CryptoTransform As System.Security.Cryptography.ICryptoTransform) As Byte()
        On Error GoTo L0
        Dim cs As System.Security.Cryptography.CryptoStream
        Dim ms As New System.IO.MemoryStream

        cs = New System.Security.Cryptography.CryptoStream(ms, CryptoTransform, System.Security.Cryptography.CryptoStreamMode.Write)

        cs.Write(input, 0, input.Length)
        cs.FlushFinalBlock()

        ms.Position = 0

        Dim output(CInt(ms.Length - 1)) As Byte
        ms.Read(output, 0, output.Length)
        ms.Close()
        cs.Close()

        Return output
L0:
        Call ModuleLog("cTripleDES.Transform Err " & Err.Number & ": " & Err.Description, modLogging.SeverityLvl.ErrorNotify, False, False)
    End Function

    Private Function ConvToBytLen(ByVal data() As Byte, ByVal Len As Integer) As Byte()
        'given byte array and length, make byte array of proper length 
        'note, if array larger than desired, wraps remainder back through the first, 
        'replacing bytes with xor'd byte 2
        Dim newdata(Len - 1) As Byte
        Dim i As Integer
        For i = LBound(data) To UBound(data)
            If i < Len Then
                newdata(i) = data(i)
            Else
                newdata(i Mod Len) = newdata(i Mod Len) Xor data(i)
            End If
        Next
        Return newdata
    End Function

    Private Function ConvToAN(ByVal Data() As Byte) As String
        Dim i As Integer
        Dim s As String
        ConvToAN = ""
        For i = LBound(Data) To UBound(Data)
            s = ConvLongToB62(Data(i))
            ConvToAN = ConvToAN & CStr(IIf(Len(s) Mod 2 > 0, "0", "")) & s
        Next
    End Function

    Private Function ConvFromAN(ByVal Data As String) As Byte()
        Dim OutData() As Byte
        Dim iLen As Integer
        Dim d As Integer
        iLen = Len(Data) \ 2 + Len(Data) Mod 2 - 1
        ReDim Preserve OutData(iLen)
        d = 0
        For iLen = 1 To Len(Data) Step 2
            OutData(d) = CByte(ConvB62ToLong(Mid(Data, iLen, 2)) Mod 256)
            d = d + 1
        Next
        Return OutData
    End Function

    Private Function ConvB62ToLong(ByVal s As String) As Long
        'from base62 string to long
        'note, assumes 0123456789 for the lowest 0 to 9, then 
        'A-Z for 10 to 35, then a-z for 36 to 61
        'to preserve more familiar ordering, should change order of letters in toB62 and fromB62
        'procedures to A-Za-z
        ConvB62ToLong = 0
        If Len(s) > 0 Then
            While Len(s) > 0
                ConvB62ToLong = ConvB62ToB10(Mid(s, 1, 1)) + (ConvB62ToLong * 62)
                s = Mid(s, 2)
            End While
        Else
            ConvB62ToLong = -1
        End If
    End Function

    Private Function ConvLongToB62(ByVal lng As Long) As String
        'from long to base62, as 0123456789 + A-Z + a-z for 0-61
        'to preserve more familiar ordering, should change order of letters in toB62 and fromB62
        'procedures to A-Za-z
        ConvLongToB62 = String.Empty
        If lng > 0 Then
            While lng > 0
                ConvLongToB62 = ConvB10ToB62(CInt((lng Mod 62))) & ConvLongToB62
                lng = lng \ 62
            End While
        ElseIf lng = 0 Then
            ConvLongToB62 = "0"
        Else
            ConvLongToB62 = "-1"
        End If
    End Function

    Private Function ConvB10ToB62(ByVal i As Integer) As String
        '   Converts a number from 0 to 61 to a single base62 digit
        Dim sHex As String
        sHex = ""
        If i >= 0 Then
            If i < 10 Then
                sHex = CStr(i)
            ElseIf i < 36 Then
                sHex = Chr(i + 55)
            ElseIf i < 62 Then
                sHex = Chr(i + 61)
            End If
        End If
        Return (sHex)
    End Function

    Private Function ConvB62ToB10(ByVal s As String) As Integer
        'convert from base 62 to base ten
        '0-9 are chars 48-57
        'A-Z are chars 65-90
        'a-z are chars 97-122
        ConvB62ToB10 = -1
        Dim iChar As Integer
        iChar = Asc(s)
        Select Case iChar
            Case 48 To 57 : ConvB62ToB10 = iChar - 48
            Case 65 To 90 : ConvB62ToB10 = iChar - 55
            Case 97 To 122 : ConvB62ToB10 = iChar - 61
        End Select
    End Function

End Class
