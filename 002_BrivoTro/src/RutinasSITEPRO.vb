' Provides the character cipher and reply check used for every exchange with the HARDKey routines
' in mHARDKEY. CalculaRandom makes the 10-letter nonce that opens each outgoing frame.
' EncriptaString turns the first 200 characters of a frame into 200 cipher characters before it is
' sent, and DesencriptaString is applied to the reply. ValidaBufferHARDKey then checks that the
' decrypted reply echoes the same nonce and has its field separators in place. The cipher routines
' index the two substitution tables below with character codes, so every character they handle
' must have a code from 0 to 255.
Imports System.Security.Cryptography

Module RutinasSITEPRO

    ''' <summary>
    ''' The cipher's substitution tables. They are this project's own choice, not the key maker's:
    ''' sBox1 is a permutation of 0 to 255 and sBox2 its inverse, so sBox2(sBox1(x)) = x.
    ''' </summary>
    Friend ReadOnly sBox1() As Integer = {
        62, 51, 127, 216, 227, 210, 229, 183, 156, 166, 254, 110, 158, 119, 43, 96,
        83, 13, 139, 145, 17, 176, 95, 177, 115, 31, 7, 190, 150, 94, 224, 46,
        246, 169, 6, 155, 29, 207, 75, 138, 103, 36, 130, 165, 129, 4, 242, 234,
        172, 117, 213, 151, 198, 106, 200, 189, 74, 2, 79, 154, 191, 128, 54, 24,
        194, 81, 64, 121, 218, 39, 48, 109, 40, 86, 253, 228, 222, 102, 159, 100,
        90, 9, 42, 208, 185, 173, 170, 195, 231, 85, 252, 108, 0, 50, 214, 226,
        58, 244, 5, 186, 239, 211, 232, 217, 122, 175, 153, 197, 57, 45, 251, 220,
        238, 61, 163, 202, 53, 160, 143, 97, 70, 209, 77, 19, 184, 32, 3, 88,
        180, 98, 21, 25, 179, 87, 205, 41, 120, 233, 55, 157, 12, 148, 1, 101,
        161, 26, 247, 92, 188, 201, 133, 35, 73, 10, 116, 237, 78, 52, 91, 241,
        112, 44, 71, 82, 132, 152, 104, 212, 33, 223, 8, 225, 76, 125, 199, 67,
        14, 69, 89, 171, 219, 18, 204, 221, 168, 28, 187, 126, 111, 20, 80, 47,
        230, 164, 56, 245, 60, 142, 107, 22, 93, 113, 147, 37, 174, 99, 118, 181,
        65, 49, 146, 178, 15, 250, 240, 235, 243, 248, 114, 38, 144, 123, 203, 105,
        192, 206, 149, 135, 167, 27, 196, 141, 255, 63, 11, 72, 137, 23, 66, 140,
        16, 215, 59, 193, 34, 236, 249, 136, 84, 162, 134, 131, 68, 124, 30, 182}

    Friend ReadOnly sBox2() As Integer = {
        92, 142, 57, 126, 45, 98, 34, 26, 170, 81, 153, 234, 140, 17, 176, 212,
        240, 20, 181, 123, 189, 130, 199, 237, 63, 131, 145, 229, 185, 36, 254, 25,
        125, 168, 244, 151, 41, 203, 219, 69, 72, 135, 82, 14, 161, 109, 31, 191,
        70, 209, 93, 1, 157, 116, 62, 138, 194, 108, 96, 242, 196, 113, 0, 233,
        66, 208, 238, 175, 252, 177, 120, 162, 235, 152, 56, 38, 172, 122, 156, 58,
        190, 65, 163, 16, 248, 89, 73, 133, 127, 178, 80, 158, 147, 200, 29, 22,
        15, 119, 129, 205, 79, 143, 77, 40, 166, 223, 53, 198, 91, 71, 11, 188,
        160, 201, 218, 24, 154, 49, 206, 13, 136, 67, 104, 221, 253, 173, 187, 2,
        61, 44, 42, 251, 164, 150, 250, 227, 247, 236, 39, 18, 239, 231, 197, 118,
        220, 19, 210, 202, 141, 226, 28, 51, 165, 106, 59, 35, 8, 139, 12, 78,
        117, 144, 249, 114, 193, 43, 9, 228, 184, 33, 86, 179, 48, 85, 204, 105,
        21, 23, 211, 132, 128, 207, 255, 7, 124, 84, 99, 186, 148, 55, 27, 60,
        224, 243, 64, 87, 230, 107, 52, 174, 54, 149, 115, 222, 182, 134, 225, 37,
        83, 121, 5, 101, 167, 50, 94, 241, 3, 103, 68, 180, 111, 183, 76, 169,
        30, 171, 95, 4, 75, 6, 192, 88, 102, 137, 47, 215, 245, 155, 112, 100,
        214, 159, 46, 216, 97, 195, 32, 146, 217, 246, 213, 110, 90, 74, 10, 232}

    ''' <summary>
    ''' Builds a 10-letter string from a cryptographic generator, drawing one byte per letter.
    ''' </summary>
    Public Function CalculaRandom() As String
        Dim random As String = ""
        Dim valor(0) As Byte

        Using generador As RandomNumberGenerator = RandomNumberGenerator.Create()
            For h As Integer = 1 To 10
                ' Bytes 250 to 255 are drawn again so the 250 kept values split evenly over 25
                ' letters, 10 values each; without the retry, 256 = 10×25 + 6 would make the first
                ' six letters slightly more frequent.
                Do
                    generador.GetBytes(valor)
                Loop While valor(0) >= 250
                ' Mod 25 + 65 gives codes 65 to 89, letters A through Y; for example a byte of 27
                ' gives 2 + 65 = 67, which is C.
                random = random & Chr(valor(0) Mod 25 + 65)
            Next
        End Using

        Return random

    End Function

    ''' <summary>
    ''' Works on exactly 200 characters and replaces buffer with a 200-character result. A longer
    ''' frame is cut, and a shorter one makes Asc fail on the empty Mid result. The password must
    ''' supply 16 characters. Each output character is chained to the previous one through
    ''' pendingcrypt, which starts at 0.
    ''' </summary>
    Public Sub EncriptaString(ByRef buffer As String, ByVal password As String)
        Dim passkey, msgencrypt, pendingcrypt As Integer
        Dim h, ppassw As Integer
        Dim encrypted As String

        pendingcrypt = 0
        encrypted = ""
        For passkey = 0 To 199
            msgencrypt = Asc(Mid(buffer, passkey + 1, 1))
            ' Negative codes from Asc are shifted up by 256, because every table index here has to
            ' fall between 0 and 255.
            If msgencrypt < 0 Then
                msgencrypt = msgencrypt + 256
            End If
            ' Chaining step: mixes in the table entry for the previous cipher character, so a
            ' change in one input character changes all later output.
            msgencrypt = msgencrypt Xor sBox1(pendingcrypt)
            ' Sixteen rounds, one per password character: odd rounds pair a key XOR with
            ' substitution through sBox2, even rounds with sBox1.
            For h = 0 To 15
                ppassw = Asc(Mid(password, h + 1, 1))
                If (h Mod 2) = 1 Then
                    msgencrypt = msgencrypt Xor sBox1(sBox2(ppassw))
                    msgencrypt = sBox2(msgencrypt)
                Else
                    msgencrypt = msgencrypt Xor sBox2(sBox1(ppassw))
                    msgencrypt = sBox1(msgencrypt)
                End If
            Next
            ' Position step, so equal characters at different positions encrypt differently even
            ' with the same chaining value.
            msgencrypt = msgencrypt Xor sBox1(passkey)
            pendingcrypt = msgencrypt
            encrypted = encrypted & Chr(msgencrypt)
        Next
        buffer = encrypted

    End Sub

    ''' <summary>
    ''' Runs the same 200-character loop, sixteen rounds and position step as EncriptaString; only
    ''' the chaining source differs.
    ''' </summary>
    Public Sub DesencriptaString(ByRef buffer As String, ByVal password As String)
        Dim passkey, msgencrypt, pendingcrypt As Integer
        Dim h, ppassw As Integer
        Dim encrypted As String

        pendingcrypt = 0
        encrypted = ""
        For passkey = 0 To 199
            msgencrypt = Asc(Mid(buffer, passkey + 1, 1))
            If msgencrypt < 0 Then
                msgencrypt = msgencrypt + 256
            End If
            msgencrypt = msgencrypt Xor sBox1(pendingcrypt)
            For h = 0 To 15
                ppassw = Asc(Mid(password, h + 1, 1))
                If (h Mod 2) = 1 Then
                    msgencrypt = msgencrypt Xor sBox1(sBox2(ppassw))
                    msgencrypt = sBox2(msgencrypt)
                Else
                    msgencrypt = msgencrypt Xor sBox2(sBox1(ppassw))
                    msgencrypt = sBox1(msgencrypt)
                End If
            Next
            msgencrypt = msgencrypt Xor sBox1(passkey)
            ' Chains on the received character rather than the produced one, so each output
            ' depends only on the incoming text at this position and the one before.
            pendingcrypt = Asc(Mid(buffer, passkey + 1, 1))
            encrypted = encrypted & Chr(msgencrypt)
        Next
        buffer = encrypted

    End Sub

    ''' <summary>
    ''' buffer is passed ByVal, so the substitutions below change only this copy; positions are
    ''' 1-based, as Mid uses them.
    ''' </summary>
    Public Function ValidaBufferHARDKey(ByVal buffer As String, ByVal random As String) As Boolean
        'recupera random from encrypted random
        For h As Integer = 1 To 10
            ' The reply carries the nonce substituted through sBox1; passing each of its first 10
            ' characters through sBox2 restores it for comparison.
            Mid(buffer, h, 1) = Chr(sBox2(Asc(Mid(buffer, h, 1))))
        Next

        'valida random
        Dim ValidaBuffer As Boolean = True
        ' Every position is checked even after a mismatch; the result stays True only if all 10
        ' letters and the four markers match.
        For h As Integer = 1 To 10
            If Mid(buffer, h, 1) <> Mid(random, h, 1) Then
                ValidaBuffer = False
            End If
        Next
        'verifica marcas del buffer
        If Mid(buffer, 11, 1) <> " " Then
            ' The space at 11 follows the nonce; with those at 20 and 26 it frames the connection
            ' number in 12–19 and the status in 21–25 that mHARDKEY reads.
            ValidaBuffer = False
        End If

        If Mid(buffer, 20, 1) <> " " Then
            ValidaBuffer = False
        End If

        If Mid(buffer, 26, 1) <> " " Then
            ValidaBuffer = False
        End If

        If Mid(buffer, 31, 1) <> "-" Then
            ValidaBuffer = False
        End If

        Return ValidaBuffer
    End Function

End Module
