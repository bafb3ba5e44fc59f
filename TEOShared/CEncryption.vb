Imports System.Security.Cryptography
Imports System.IO

Public Class CEncryption

    ''' <summary>
    ''' Used only as the prefix of log titles and message box titles, so each owner can tag where
    ''' the messages came from.
    ''' </summary>
    Dim m_section As String

    Public Property Section() As String
        Get
            Section = m_section
        End Get
        Set(ByVal value As String)
            m_section = value
        End Set
    End Property

    ''' <summary>
    ''' Returns unprefixed Base64 of Rijndael ciphertext. If any step raises an error, it returns
    ''' EncryptTripleDES's output instead, which starts with "D3S" or "X64", so Decrypt can tell the
    ''' three formats apart.
    ''' </summary>
    Public Function Encrypt(ByVal rawKey As String) As String

        Dim salt(7) As Byte
        On Error GoTo ErrHnd

        ' lineNum records the last step reached, so the logged error says how far encryption got.
        Dim lineNum As Integer

        lineNum = 2
        Dim m As New MemoryStream

        Dim pass As String
        pass = "<encryption-password>"

        Dim r As New RNGCryptoServiceProvider()
        lineNum = 4
        r.GetBytes(salt)
        lineNum = 6
        Dim pdb As New PasswordDeriveBytes(pass, salt)
        lineNum = 8
        Dim key As Byte() = pdb.CryptDeriveKey("RC2", "SHA", 128, salt)
        Dim alg As New RijndaelManaged()
        alg.Key = key
        ' CryptDeriveKey was asked for 128 bits, which is 16 bytes, the Rijndael block size, so
        ' the same array is accepted as the IV.
        alg.IV = key
        lineNum = 10
        Dim cs As New CryptoStream(m, alg.CreateEncryptor(), CryptoStreamMode.Write)
        lineNum = 12
        Dim bw As New BinaryWriter(cs)
        lineNum = 14
        ' BinaryWriter writes the string's length before its UTF-8 bytes; BinaryReader.ReadString
        ' in Decrypt depends on that prefix to read it back.
        bw.Write(rawKey)
        lineNum = 16
        ' The last padded block is written only by FlushFinalBlock, so without it m.ToArray()
        ' would lack the end of the ciphertext.
        cs.FlushFinalBlock()
        lineNum = 18
        Dim encryptedData As Byte() = m.ToArray()
        lineNum = 20
        Encrypt = System.Convert.ToBase64String(encryptedData)

        Exit Function

ErrHnd:
        WriteToLog(m_section & ".E", "Error occurred at line " & lineNum & ".  Reason: " & Err.Description)
        Err.Clear()

        WriteToLog(m_section & ".E", "Trying D3S")
        Encrypt = EncryptTripleDES(rawKey)

        ' If the Base64 fallback also fails, the result is Nothing, which equals "" in this
        ' comparison, so the log records whether any fallback produced text.
        If Encrypt <> "" Then
            WriteToLog(m_section & ".E", "D3S succeeded")
        Else
            WriteToLog(m_section & ".E", "D3S failed")
        End If

        Exit Function
    End Function

    ''' <summary>
    ''' Follows the same steps as Encrypt but with TripleDES, and marks the output with "D3S". On
    ''' error it shows a message box and returns EncryptBase64's "X64" text instead.
    ''' </summary>
    Public Function EncryptTripleDES(ByVal rawkey As String) As String
        Dim salt(7) As Byte
        ' The fixed 8-byte IV matches the 64-bit TripleDES block size; DecryptTripleDES declares
        ' the same bytes.
        Dim iv() As Byte = {&H44, &H48, &H49, &H2D, &H37, &H3E, &H3B, &H4E}
        On Error GoTo ErrHnd

        Dim lineNum As Integer

        lineNum = 2
        Dim m As New MemoryStream

        Dim pass As String
        pass = "<encryption-password>"

        Dim r As New RNGCryptoServiceProvider()
        lineNum = 4
        r.GetBytes(salt)
        lineNum = 6
        Dim pdb As New PasswordDeriveBytes(pass, salt)
        lineNum = 8
        ' The 16-byte key is a length TripleDES accepts.
        Dim key As Byte() = pdb.CryptDeriveKey("RC2", "SHA", 128, salt)
        lineNum = 10
        Dim alg As New TripleDESCryptoServiceProvider
        alg.Key = key
        alg.IV = iv
        lineNum = 12
        Dim cs As New CryptoStream(m, alg.CreateEncryptor(), CryptoStreamMode.Write)
        lineNum = 14
        Dim bw As New BinaryWriter(cs)
        lineNum = 16
        bw.Write(rawkey)
        lineNum = 18
        cs.FlushFinalBlock()
        lineNum = 20
        Dim encryptedData As Byte() = m.ToArray()
        lineNum = 22

        Dim s As String
        s = Convert.ToBase64String(encryptedData)
        Return "D3S" & s

        Exit Function

ErrHnd:
        Dim msg As String
        Dim ty As MsgBoxResult
        Dim ti As String
        msg = "Error occurred at line " & lineNum & ".  Reason: " & Err.Description
        ty = MsgBoxResult.Ok
        ti = m_section & ".E3DES"
        SharedGlobals.YSUtil_MsgBox(msg, ty, ti)
        Err.Clear()

        WriteToLog(m_section & ".E3DES", "Trying X64")
        EncryptTripleDES = EncryptBase64(rawkey)

        Exit Function
    End Function

    ''' <summary>
    ''' Example: "hi" becomes UTF-8 bytes 68 69 and then "aGk=", so the result is "X64aGk=". On
    ''' error the handler assigns no result, so the function returns Nothing.
    ''' </summary>
    Public Function EncryptBase64(ByVal rawKey As String) As String

        On Error GoTo ErrHnd

        Dim byteData As Byte()
        byteData = System.Text.Encoding.UTF8.GetBytes(rawKey)

        Return "X64" & System.Convert.ToBase64String(byteData)

        Exit Function

ErrHnd:
        Dim msg As String
        Dim ty As MsgBoxResult
        Dim ti As String
        msg = "Error occurred.  Reason: " & Err.Description
        ty = MsgBoxResult.Ok
        ti = m_section & ".EX64"
        SharedGlobals.YSUtil_MsgBox(msg, ty, ti)

    End Function

    ''' <summary>
    ''' Chooses a decoder from the first three characters; text shorter than three characters takes
    ''' the unprefixed Rijndael path.
    ''' </summary>
    Public Function Decrypt(ByVal key As String) As String
        Dim salt(7) As Byte
        On Error GoTo ErrHnd
        Dim pref As String
        Dim data As String
        If key.Length >= 3 Then
            pref = key.Substring(0, 3)
        Else
            pref = ""
        End If

        If pref = "D3S" Then
            data = key.Substring(3, key.Length - 3)
            Return DecryptTripleDES(data)
        ElseIf pref = "X64" Then
            data = key.Substring(3, key.Length - 3)
            Return DecryptBase64(data)
        End If

        ' Unprefixed text is treated as Encrypt's Rijndael output. If decoding or decryption
        ' fails, the handler retries the same text as TripleDES, which in turn falls back to plain
        ' Base64.
        data = key

        Dim b As Byte() = System.Convert.FromBase64String(data)

        Dim m As New MemoryStream(b)

        Dim pass As String
        pass = "<encryption-password>"

        Dim r As New RNGCryptoServiceProvider()
        r.GetBytes(salt)
        Dim pdb As New PasswordDeriveBytes(pass, salt)
        Dim key1 As Byte() = pdb.CryptDeriveKey("RC2", "SHA", 128, salt)
        Dim alg As New RijndaelManaged()
        alg.Key = key1
        alg.IV = key1
        Dim cs As New CryptoStream(m, alg.CreateDecryptor(), CryptoStreamMode.Read)
        Dim br As New BinaryReader(cs)
        Decrypt = br.ReadString()

        Exit Function

ErrHnd:
        Dim lineNum As Integer
        Dim msg As String
        Dim ty As MsgBoxResult
        Dim ti As String
        msg = "Error occurred at line " & lineNum & ".  Reason: " & Err.Description
        ty = MsgBoxResult.Ok
        ti = m_section & ".D"
        SharedGlobals.YSUtil_MsgBox(msg, ty, ti)
        Err.Clear()

        WriteToLog(m_section & ".D", "Trying D3S")
        Decrypt = DecryptTripleDES(data)

        Exit Function

    End Function

    ''' <summary>
    ''' Accepts text with or without the "D3S" prefix. "X64" text goes whole to DecryptBase64, which
    ''' strips its own prefix.
    ''' </summary>
    Public Function DecryptTripleDES(ByVal key As String) As String

        Dim salt(7) As Byte
        Dim iv() As Byte = {&H44, &H48, &H49, &H2D, &H37, &H3E, &H3B, &H4E}
        On Error GoTo ErrHnd
        Dim data As String
        If key.StartsWith("X64") Then
            Return DecryptBase64(key)
        End If

        If key.StartsWith("D3S") Then
            data = key.Substring(3, key.Length - 3)
        Else
            data = key
        End If

        Dim lineNum As Integer

        lineNum = 2
        ' FromBase64String raises an error on malformed text, which sends control to the handler,
        ' and the handler then tries plain Base64 on the same text.
        Dim b As Byte() = System.Convert.FromBase64String(data)

        lineNum = 4
        Dim m As New MemoryStream(b)

        Dim pass As String
        pass = "<encryption-password>"
        Dim r As New RNGCryptoServiceProvider()
        lineNum = 6
        r.GetBytes(salt)
        lineNum = 8
        Dim pdb As New PasswordDeriveBytes(pass, salt)
        lineNum = 10
        Dim key1 As Byte() = pdb.CryptDeriveKey("RC2", "SHA", 128, salt)
        lineNum = 12
        Dim alg As New TripleDESCryptoServiceProvider()
        alg.Key = key1
        alg.IV = iv
        lineNum = 14
        Dim cs As New CryptoStream(m, alg.CreateDecryptor(), CryptoStreamMode.Read)
        lineNum = 16
        Dim br As New BinaryReader(cs)
        lineNum = 18
        DecryptTripleDES = br.ReadString()

        Exit Function

ErrHnd:
        Dim msg As String
        Dim ty As MsgBoxResult
        Dim ti As String
        msg = "Error occurred at line " & lineNum & ".  Reason: " & Err.Description
        ty = MsgBoxResult.Ok
        ti = m_section & ".D3DES"
        SharedGlobals.YSUtil_MsgBox(msg, ty, ti)
        Err.Clear()

        WriteToLog(m_section & ".D3DES", "Trying X64")
        DecryptTripleDES = DecryptBase64(data)

        Exit Function

    End Function

    ''' <summary>
    ''' Reverses EncryptBase64: "X64aGk=" becomes "aGk=" and then "hi". Invalid Base64 shows a
    ''' message box and returns Nothing.
    ''' </summary>
    Public Function DecryptBase64(ByVal key As String) As String

        On Error GoTo ErrHnd

        Dim byteData() As Byte
        Dim data As String
        If key.StartsWith("X64") Then
            data = key.Substring(3, key.Length - 3)
        Else
            data = key
        End If
        byteData = System.Convert.FromBase64String(data)

        Return System.Text.Encoding.UTF8.GetString(byteData)


        Exit Function

ErrHnd:
        Dim msg As String
        Dim ty As MsgBoxResult
        Dim ti As String
        msg = "Error occurred.  Reason: " & Err.Description
        ty = MsgBoxResult.Ok
        ti = m_section & ".DX64"
        SharedGlobals.YSUtil_MsgBox(msg, ty, ti)

    End Function

    ''' <summary>
    ''' A new CLog is made for each message; whether anything is written depends on CLog's settings.
    ''' </summary>
    Private Sub WriteToLog(ByVal functionName As String, ByVal msg As String)
        Dim L As New CLog
        L.SaveMessage(m_section & ".CEncryption", functionName, msg)
    End Sub
End Class
