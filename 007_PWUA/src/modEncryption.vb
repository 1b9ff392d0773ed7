Module modEncryption

    Private Const PW_ENCRYPTION_LENGTH_PW35 As Integer = 28
    Private Const PW_ENCRYPTION_LENGTH_PW30 As Integer = 20

    Private Const PW_LENGTH As Short = 9

    'Verschlüsselt ein String
    Public Function Encrypt(ByRef pstr As String) As String

        Dim i, cipher, fcha, scha As Short
        Dim [cstr] As String

        Dim n As Short
        Dim plainStr As Byte()
        Dim plaindata As Byte()

        ReDim plaindata(14)

        'Initialize the random-number generator with a seed based on the time.
        Randomize()

        'create byte array from string
        plainStr = System.Text.Encoding.UTF8.GetBytes(pstr)

        'save length of plain str
        plaindata(0) = CByte(plainStr.Length)

        'copy plain str into plain array
        For i = 0 To plainStr.Length - 1
            plaindata(i + 1) = plainStr(i)
        Next

        'fill rest of array with random values
        For i = plainStr.Length + 1 To plaindata.Length - 1
            plaindata(i) = CByte(65 + Int(26 * Rnd()))
        Next

        [cstr] = Chr(65 + Int(26 * Rnd())) 'Liefert eine Zahl im Bereich 0 bis 25
        n = Asc(Mid([cstr], 1, 1))
        Rnd(-1)
        Randomize(n)

        'Bilden des Strings
        For i = 0 To plaindata.Length - 1
            cipher = plaindata(i)  'Characterzahl des Original-Strings

            ' Kodierung des Original-Characters über 2 Characters
            n = Int(11 * Rnd())
            scha = 65 + n + (cipher And &HF)

            n = Int(11 * Rnd())
            fcha = 65 + n + (cipher \ 16)

            [cstr] = [cstr] & Chr(scha) & Chr(fcha)

        Next

        'Grösse des OrginalStrings als Character anhängen
        [cstr] = [cstr] & Chr(65 + Int(14 * Rnd()) + plainStr.Length)  'grösse des original-Strings kodieren

        Encrypt = [cstr]
    End Function

    'entschlüsselt String
    Public Function Decrypt(ByVal pstr As String, ByRef errorflag As Boolean) As String

        'errorflag = FALSE -> kein Fehler
        'errorflag = true -> Fehler

        If pstr.Length = PW_ENCRYPTION_LENGTH_PW30 Then
            Return DecryptPW30(pstr, errorflag)
        Else
            Return DecryptPW35(pstr, errorflag)
        End If

    End Function

    Public Function DecryptPW35(ByVal pstr As String, ByRef errorflag As Boolean) As String
        'errorflag = FALSE -> kein Fehler
        'errorflag = true -> Fehler

        Dim i, fcha, scha As Short
        Dim slen As Integer
        Dim n As Short
        Dim lstr As String
        Dim plaindata() As Byte

        DecryptPW35 = ""
        errorflag = True
        If pstr.Length < 32 Then Exit Function

        'Extract first character of string as initialisation characterand check it
        i = Asc(Left(pstr, 1))
        Rnd(-1)
        Randomize(i)

        'Überprüfen des Init-Strings
        n = i 'aktuelle Zufallszahl

        'get high nibble of password length
        n = Int(11 * Rnd())
        scha = Asc(Mid(pstr, 2, 1)) - n - 65

        n = Int(11 * Rnd())
        fcha = Asc(Mid(pstr, 3, 1)) - n - 65
        slen = fcha * 16 + scha

        ReDim plaindata(slen - 1)
        lstr = "" 'für spätere Überprüfung der richtigen Grösse des übrigen Strings

        'get all password characters
        For i = 0 To 13
            n = Int(11 * Rnd())
            scha = Asc(Mid(pstr, 4 + (2 * i), 1)) - n - 65

            n = Int(11 * Rnd())
            fcha = Asc(Mid(pstr, 3 + (2 * (i + 1)), 1)) - n - 65

            If i + 1 <= slen Then
                plaindata(i) = fcha * 16 + scha
            End If

        Next

        n = Asc(Mid(pstr, 32, 1)) - 65 - Int(14 * Rnd())

        'n = Grösse des extrahierten Strings
        If n <> slen Then Exit Function
        DecryptPW35 = System.Text.Encoding.UTF8.GetString(plaindata)
        errorflag = False
    End Function

    Public Function DecryptPW30(ByVal pstr As String, ByRef errorflag As Boolean) As String
        'errorflag = FALSE -> kein Fehler
        'errorflag = true -> Fehler

        Dim i, fcha, scha As Short
        Dim n As Short
        Dim ustr As String

        errorflag = True

        If Len(pstr) < PW_ENCRYPTION_LENGTH_PW30 Then
            DecryptPW30 = ""
            Exit Function
        End If

        'Extrahieren des Verschlüsselungs-Characters und überprüfen
        i = Asc(Left(pstr, 1))
        Rnd(-1)
        Randomize(i)

        'Überprüfen des Init-Strings
        n = i 'aktuelle Zufallszahl

        ustr = ""

        For i = 1 To PW_LENGTH
            n = Int(11 * Rnd())
            scha = Asc(Mid(pstr, 2 + (2 * (i - 1)), 1)) - n - 65

            n = Int(11 * Rnd())
            fcha = Asc(Mid(pstr, 1 + (2 * i), 1)) - n - 65

            ustr = ustr & Chr(fcha * 16 + scha)
        Next i

        n = Asc(Mid(pstr, PW_ENCRYPTION_LENGTH_PW30, 1)) - 65 - Int(14 * Rnd())

        'n = Grösse des extrahierten Strings
        If n <> PW_LENGTH Then
            DecryptPW30 = ""
        Else
            DecryptPW30 = Trim(Left(ustr, n))
            errorflag = False
        End If

    End Function
End Module
