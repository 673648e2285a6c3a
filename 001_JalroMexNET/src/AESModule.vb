' Encrypts and decrypts strings and byte arrays with AES in CBC mode with PKCS7 padding, keyed by
' the SHA-256 hash of a password. Each encrypt overload draws a fresh random IV and returns it in
' front of the ciphertext, and each decrypt overload splits the first 16 bytes back off as the IV.
' Output from one side works as input to the other only when the text form (raw, Base64 or hex),
' the password encoding and the plaintext encoding all match.
Imports System.Security.Cryptography
Imports System.Text

Public Module AESModule

    '=====================================================
    ' Intern
    '=====================================================


    Private Function GetFIPSKey(passBytes As Byte()) As Byte()
        Dim KeyB() As Byte = {}
        Try
            Using sha As New SHA256Cng()
                KeyB = sha.ComputeHash(passBytes)
            End Using
        Catch ex As Exception
        End Try
        Return KeyB
    End Function

    ''' <summary>
    ''' Builds the IV followed by the ciphertext in one new array; a 16-byte IV and 32-byte
    ''' ciphertext give 48 bytes, with the ciphertext starting at index 16.
    ''' </summary>
    Private Function PrependIV(iv As Byte(), data As Byte()) As Byte()
        Dim result(iv.Length + data.Length - 1) As Byte
        Array.Copy(iv, 0, result, 0, iv.Length)
        Array.Copy(data, 0, result, iv.Length, data.Length)
        Return result
    End Function

    ''' <summary>
    ''' Reverses PrependIV: the first 16 bytes become the IV and the rest the payload. At least 17
    ''' bytes are required, since an IV alone leaves nothing to decrypt; a 48-byte input gives a
    ''' 16-byte IV and a 32-byte payload (upper bound 48 - 17 = 31).
    ''' </summary>
    Private Sub ExtractIV(data As Byte(), ByRef IV As Byte(), ByRef Payload As Byte())
        If data.Length < 17 Then
            Throw New CryptographicException("Data too short to contain IV.")
        End If
        ReDim IV(15)
        ReDim Payload(data.Length - 17)
        Array.Copy(data, 0, IV, 0, 16)
        Array.Copy(data, 16, Payload, 0, Payload.Length)
    End Sub

    Private Sub DebugLog(label As String, bytes As Byte())
    End Sub


    '=====================================================
    ' Public Functions
    '=====================================================


    Public Function AES_Encrypt(input As String, pass As Byte()) As Byte()
        ' Pairs with AES_Decrypt(Byte(), Byte()): the password is used as raw bytes, the text is
        ' encoded as UTF-8, and the raw IV-plus-ciphertext array is returned.
        Dim Key() As Byte = GetFIPSKey(pass)
        Using aes As New AesCryptoServiceProvider()
            aes.Key = Key
            ' A new random IV on each call means the same text encrypted twice gives different
            ' output; the IV is read back from aes.IV when framing the result.
            aes.GenerateIV()
            aes.Mode = CipherMode.CBC
            aes.Padding = PaddingMode.PKCS7

            Dim inputBytes() As Byte = UTF8Encoding.UTF8.GetBytes(input)
            Using encryptor As ICryptoTransform = aes.CreateEncryptor()
                ' PKCS7 always adds 1 to 16 bytes of padding: 5 input bytes give 16 ciphertext
                ' bytes, 16 give 32, and an empty string still gives 16, so the framed output is
                ' at least 32 bytes.
                Dim result() As Byte = encryptor.TransformFinalBlock(inputBytes, 0, inputBytes.Length)
                Return PrependIV(aes.IV, result)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Encodes the password as ASCII and the text as UTF-8, then returns IV plus ciphertext as
    ''' uppercase hex with the dashes removed, two characters per byte, so a 48-byte result gives 96
    ''' characters; AES_DecryptFromHEX reads this form.
    ''' </summary>
    Public Function AES_Encrypt2HEX(input As String, pass As String) As String
        Dim Key() As Byte = GetFIPSKey(Encoding.ASCII.GetBytes(pass))

        Using aes As New AesCryptoServiceProvider()
            aes.Key = Key
            aes.GenerateIV()
            aes.Mode = CipherMode.CBC
            aes.Padding = PaddingMode.PKCS7

            Dim inputBytes() As Byte = UTF8Encoding.UTF8.GetBytes(input)
            Using encryptor As ICryptoTransform = aes.CreateEncryptor()
                Dim result() As Byte = encryptor.TransformFinalBlock(inputBytes, 0, inputBytes.Length)
                Return BitConverter.ToString(PrependIV(aes.IV, result)).Replace("-", "")
            End Using
        End Using
    End Function

    ''' <summary>
    ''' With DoUnicode set, both the password and the text are encoded as UTF-16 instead of ASCII
    ''' and UTF-8, so AES_Decrypt(String, String, DoUnicode) must get the same flag. The result is
    ''' Base64 of IV plus ciphertext.
    ''' </summary>
    Public Function AES_Encrypt(input As String, pass As String, Optional DoUnicode As Boolean = False) As String

        Dim Output As String = ""

        Dim Key() As Byte = GetFIPSKey(If(DoUnicode, Encoding.Unicode, Encoding.ASCII).GetBytes(pass))

        Using aes As New AesCryptoServiceProvider()
            aes.Key = Key
            aes.GenerateIV()
            aes.Mode = CipherMode.CBC
            aes.Padding = PaddingMode.PKCS7

            Dim inputBytes() As Byte = If(DoUnicode, UnicodeEncoding.Unicode, UTF8Encoding.UTF8).GetBytes(input)
            DebugLog("Key", Key)
            DebugLog("IV", aes.IV)
            DebugLog("Plaintext", inputBytes)
            Using encryptor As ICryptoTransform = aes.CreateEncryptor()
                Dim result() As Byte = encryptor.TransformFinalBlock(inputBytes, 0, inputBytes.Length)
                Output = Convert.ToBase64String(PrependIV(aes.IV, result))
                DebugLog("Encrypted", result)
            End Using
        End Using

        Return Output
    End Function

    ''' <summary>
    ''' Same encodings and IV framing as the Base64 overload above but returns raw bytes; with
    ''' DoUnicode False the result decrypts with AES_DecryptBA(Byte(), String), which yields the
    ''' UTF-8 bytes of the text.
    ''' </summary>
    Public Function AES_Encrypt_byteoutput(input As String, pass As String, Optional DoUnicode As Boolean = False) As Byte()
        Dim Key() As Byte = GetFIPSKey(If(DoUnicode, Encoding.Unicode, Encoding.ASCII).GetBytes(pass))
        Using aes As New AesCryptoServiceProvider()
            aes.Key = Key
            aes.GenerateIV()
            aes.Mode = CipherMode.CBC
            aes.Padding = PaddingMode.PKCS7
            Dim inputBytes() As Byte = If(DoUnicode, UnicodeEncoding.Unicode, UTF8Encoding.UTF8).GetBytes(input)
            Using encryptor As ICryptoTransform = aes.CreateEncryptor()
                Dim result() As Byte = encryptor.TransformFinalBlock(inputBytes, 0, inputBytes.Length)
                Return PrependIV(aes.IV, result)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Encrypts the bytes as given, with an ASCII-encoded password, and returns Base64;
    ''' AES_DecryptBA(String, String) gives the bytes back.
    ''' </summary>
    Public Function AES_Encrypt(input() As Byte, pass As String) As String
        Dim Key() As Byte = GetFIPSKey(Encoding.ASCII.GetBytes(pass))

        Using aes As New AesCryptoServiceProvider()
            aes.Key = Key
            aes.GenerateIV()
            aes.Mode = CipherMode.CBC
            aes.Padding = PaddingMode.PKCS7

            Using encryptor As ICryptoTransform = aes.CreateEncryptor()
                Dim result() As Byte = encryptor.TransformFinalBlock(input, 0, input.Length)
                Return Convert.ToBase64String(PrependIV(aes.IV, result))
            End Using
        End Using
    End Function

    Public Function AES_EncryptBA(input() As Byte, pass As String) As Byte()
        Dim Key() As Byte = GetFIPSKey(Encoding.ASCII.GetBytes(pass))

        Using aes As New AesCryptoServiceProvider()
            aes.Key = Key
            aes.GenerateIV()
            aes.Mode = CipherMode.CBC
            aes.Padding = PaddingMode.PKCS7

            Using encryptor As ICryptoTransform = aes.CreateEncryptor()
                Dim result() As Byte = encryptor.TransformFinalBlock(input, 0, input.Length)
                Return PrependIV(aes.IV, result)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Expects the raw array from AES_Encrypt(String, Byte()) and the same password bytes; the
    ''' plaintext is decoded as UTF-8.
    ''' </summary>
    Public Function AES_Decrypt(input() As Byte, pass() As Byte) As String
        Dim Key() As Byte = GetFIPSKey(pass)
        Dim IV() As Byte = {}
        Dim EncryptedData() As Byte = {}
        ExtractIV(input, IV, EncryptedData)

        Using aes As New AesCryptoServiceProvider()
            aes.Key = Key
            ' The IV must be the one the encrypting call wrote in front of the data; key, IV, mode
            ' and padding are all set before CreateDecryptor, which uses the values current at
            ' that moment.
            aes.IV = IV
            aes.Mode = CipherMode.CBC
            aes.Padding = PaddingMode.PKCS7

            Using decryptor As ICryptoTransform = aes.CreateDecryptor()
                ' With a wrong password or altered data, the PKCS7 padding check here usually
                ' fails with a CryptographicException; a payload whose length is not a multiple of
                ' 16 also throws.
                Dim result() As Byte = decryptor.TransformFinalBlock(EncryptedData, 0, EncryptedData.Length)
                Return UTF8Encoding.UTF8.GetString(result)
            End Using
        End Using
    End Function

    Public Function AES_DecryptFromHEX(inputHEX As String, pass As String) As String
        ' Each pair of hex digits becomes one byte, e.g. "0A1B" gives {10, 27}; integer division
        ' drops a trailing odd digit, and base 16 parsing accepts both letter cases.
        Dim input() As Byte = Enumerable.Range(0, inputHEX.Length \ 2).Select(Function(i) Convert.ToByte(inputHEX.Substring(i * 2, 2), 16)).ToArray()
        Dim Key() As Byte = GetFIPSKey(Encoding.ASCII.GetBytes(pass))

        Dim IV() As Byte = {}
        Dim EncryptedData() As Byte = {}
        ExtractIV(input, IV, EncryptedData)

        Using aes As New AesCryptoServiceProvider()
            aes.Key = Key
            aes.IV = IV
            aes.Mode = CipherMode.CBC
            aes.Padding = PaddingMode.PKCS7

            Using decryptor As ICryptoTransform = aes.CreateDecryptor()
                Dim result() As Byte = decryptor.TransformFinalBlock(EncryptedData, 0, EncryptedData.Length)
                Return UTF8Encoding.UTF8.GetString(result)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Takes the Base64 from AES_Encrypt(String, String, DoUnicode); the flag selects UTF-16 for
    ''' both the password and the decoded text, otherwise ASCII for the password and UTF-8 for the
    ''' text.
    ''' </summary>
    Public Function AES_Decrypt(input As String, pass As String, Optional DoUnicode As Boolean = False) As String
        Dim Output As String = ""
        Dim Enc As Encoding = If(DoUnicode, UnicodeEncoding.Unicode, Encoding.ASCII)
        ' Malformed Base64 throws a FormatException here, before the key is derived.
        Dim encryptedBytes As Byte() = Convert.FromBase64String(input)
        Dim Key() As Byte = GetFIPSKey(Enc.GetBytes(pass))

        Dim IV() As Byte = {}
        Dim EncryptedData() As Byte = {}
        ExtractIV(encryptedBytes, IV, EncryptedData)

        Using aes As New AesCryptoServiceProvider()
            aes.Key = Key
            aes.IV = IV
            aes.Mode = CipherMode.CBC
            aes.Padding = PaddingMode.PKCS7
            DebugLog("Key", Key)
            DebugLog("IV", aes.IV)
            DebugLog("Encrypted", EncryptedData)

            Using decryptor As ICryptoTransform = aes.CreateDecryptor()
                Dim result() As Byte = decryptor.TransformFinalBlock(EncryptedData, 0, EncryptedData.Length)
                Output = If(DoUnicode, UnicodeEncoding.Unicode, UTF8Encoding.UTF8).GetString(result)
                DebugLog("decrypted", result)
            End Using
        End Using

        Return Output
    End Function

    ''' <summary>
    ''' Decrypts Base64 from AES_Encrypt(Byte(), String) or from the string overload without
    ''' DoUnicode, and returns the plaintext bytes undecoded.
    ''' </summary>
    Public Function AES_DecryptBA(input As String, pass As String) As Byte()
        Dim encryptedBytes As Byte() = Convert.FromBase64String(input)
        Dim Key() As Byte = GetFIPSKey(Encoding.ASCII.GetBytes(pass))

        Dim IV() As Byte = {}
        Dim EncryptedData() As Byte = {}
        ExtractIV(encryptedBytes, IV, EncryptedData)

        Using aes As New AesCryptoServiceProvider()
            aes.Key = Key
            aes.IV = IV
            aes.Mode = CipherMode.CBC
            aes.Padding = PaddingMode.PKCS7

            Using decryptor As ICryptoTransform = aes.CreateDecryptor()
                Dim result() As Byte = decryptor.TransformFinalBlock(EncryptedData, 0, EncryptedData.Length)
                Return result
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Byte-array input with an ASCII password, the counterpart of AES_EncryptBA and of
    ''' AES_Encrypt_byteoutput without DoUnicode.
    ''' </summary>
    Public Function AES_DecryptBA(input() As Byte, pass As String) As Byte()
        Dim Key() As Byte = GetFIPSKey(Encoding.ASCII.GetBytes(pass))

        Dim IV() As Byte = {}
        Dim EncryptedData() As Byte = {}
        ExtractIV(input, IV, EncryptedData)


        Using aes As New AesCryptoServiceProvider()
            aes.Key = Key
            aes.IV = IV
            aes.Mode = CipherMode.CBC
            aes.Padding = PaddingMode.PKCS7

            Using decryptor As ICryptoTransform = aes.CreateDecryptor()
                Dim result() As Byte = decryptor.TransformFinalBlock(EncryptedData, 0, EncryptedData.Length)
                Return result
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Uses the password bytes directly, matching AES_Encrypt(String, Byte()), but returns the
    ''' decrypted bytes undecoded, which for that call are the UTF-8 bytes of the text.
    ''' </summary>
    Public Function AES_DecryptBA(input() As Byte, pass() As Byte) As Byte()
        Dim Key() As Byte = GetFIPSKey(pass)

        Dim IV() As Byte = {}
        Dim EncryptedData() As Byte = {}
        ExtractIV(input, IV, EncryptedData)

        Using aes As New AesCryptoServiceProvider()
            aes.Key = Key
            aes.IV = IV
            aes.Mode = CipherMode.CBC
            aes.Padding = PaddingMode.PKCS7

            Using decryptor As ICryptoTransform = aes.CreateDecryptor()
                Dim result() As Byte = decryptor.TransformFinalBlock(EncryptedData, 0, EncryptedData.Length)
                Return result
            End Using
        End Using
    End Function

End Module
