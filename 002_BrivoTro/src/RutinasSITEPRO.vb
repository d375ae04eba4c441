Imports System.Security.Cryptography

''' <summary>
''' Support routines for the HARDKey exchange: the random prefix, the 200-character cipher and the
''' reply check.
''' </summary>
Module RutinasSITEPRO
    Public Function CalculaRandom() As String
        Dim random As String = ""
        Dim valor(0) As Byte

        Using generador As RandomNumberGenerator = RandomNumberGenerator.Create()
            For h As Integer = 1 To 10
                Do
                    generador.GetBytes(valor)
                Loop While valor(0) >= 250
                ' Produces letters "A" to "Y" only. A byte of 137 gives 137 Mod 25 = 12, and
                ' Chr(77) = "M".
                random = random & Chr(valor(0) Mod 25 + 65)
            Next
        End Using

        Return random

    End Function

    Public Sub EncriptaString(ByRef buffer As String, ByVal password As String)
        Dim passkey, msgencrypt, pendingcrypt As Integer
        Dim h, ppassw As Integer
        Dim encrypted As String

        pendingcrypt = 0
        encrypted = ""
        ' Exactly 200 characters are processed. A shorter buffer makes Asc("") throw; a longer one
        ' is cut to 200.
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
            ' Each character is chained to the previous cipher character; the first one uses
            ' sBox1(0).
            pendingcrypt = msgencrypt
            encrypted = encrypted & Chr(msgencrypt)
        Next
        buffer = encrypted

    End Sub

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
            ' Chains on the incoming cipher character, mirroring EncriptaString, which chains on
            ' the character it produced.
            pendingcrypt = Asc(Mid(buffer, passkey + 1, 1))
            encrypted = encrypted & Chr(msgencrypt)
        Next
        buffer = encrypted

    End Sub

    ''' <summary>
    ''' buffer is ByVal, so decoding the first 10 characters here does not change HARDKeyBuffer in
    ''' the caller.
    ''' </summary>
    Public Function ValidaBufferHARDKey(ByVal buffer As String, ByVal random As String) As Boolean
        'recupera random from encrypted random
        For h As Integer = 1 To 10
            Mid(buffer, h, 1) = Chr(sBox2(Asc(Mid(buffer, h, 1))))
        Next

        'valida random
        Dim ValidaBuffer As Boolean = True
        ' Every check runs without early exit. The reply must echo the random prefix, carry spaces
        ' at 1-based positions 11, 20 and 26, and have "-" at 31.
        For h As Integer = 1 To 10
            If Mid(buffer, h, 1) <> Mid(random, h, 1) Then
                ValidaBuffer = False
            End If
        Next
        'verifica marcas del buffer
        If Mid(buffer, 11, 1) <> " " Then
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
