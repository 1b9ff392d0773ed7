Module modMessage
    Public NoWarningCol As New Collection   'Messages for que no warning box will be shown

    Private Const MSG_START As Integer = 1000

    Public Const MSG_NO_USERINFO As Short = 1000
    Public Const MSG_INV_PASSWORD As Short = 1001
    Public Const MSG_PASSWORD_NOT_MATCH As Short = 1002
    Public Const MSG_CHG_MACHINEREG_NOT_ALLOWED As Short = 1003

    Public Sub PrintLangFile()
        Dim i As Short

        For i = MSG_START To 2000
            Dim m As String
            m = GetMessage(i)
            If m <> "" Then
                MainLanguage.GetString("Errors", LTrim(Str(i)), m)
            End If
        Next

    End Sub

    'Get message from langfile. If message is not available, a message is taken from module msg.bas
    Public Function GetMessage(ByRef id As Short) As String
        GetMessage = MainLanguage.GetString("Errors", LTrim(Str(id)), "")
        If GetMessage <> "" Then Exit Function

        'No Message in Langfile
        Select Case id
            Case MSG_CHG_MACHINEREG_NOT_ALLOWED
                GetMessage = "Änderungen in den PACTware Benutzerdaten können nicht gespeichert werden.\nIhr Windows Benutzerkonto erlaubt keinen schreibenden Zugriff auf maschinen globale Einstellungen."
            Case MSG_NO_USERINFO
                GetMessage = "PACTware konnte keine Benutzerinformationen finden. Bitte installieren Sie das Programm mit der Option ""Default Password"" neu."
            Case MSG_INV_PASSWORD
                GetMessage = "Ungültiges Passwort!"
            Case MSG_PASSWORD_NOT_MATCH
                GetMessage = "Passwort und Passwort Bestätigung stimmen nicht überein!"
            Case Else
        End Select
    End Function

    'Displays Message
    'Parameters:
    '   id          - MessageId which is used to lookup for message string in language file
    '   Buttons     - Buttons which should be showed
    '   helpid      - Help context id
    '   fstr        - Parameters which should be filled in the message
    'Return Value
    '   Idb_Yes, Idb_No, Idb_Cancel, Idb_Retry, Idb_Ok
    Public Function ShowMessage(ByRef id As Short, _
                                Optional ByRef buttons As PWID.PACTwareEnumMessageTypes = PWID.PACTwareEnumMessageTypes.ID_MSG_INFORMATION, _
                                Optional ByRef helpid As Long = 0, _
                                Optional ByRef fstr As String = "") As PWID.PACTwareEnumMessageReturn

        Dim Title As String
        Dim msgstr As String

        Title = MainLanguage.GetString("frmMessage", "frmMessage", "PACTware")
        msgstr = GetMessage(id)

        If msgstr = "" Then
            msgstr = MainLanguage.GetString("Errors", "Default", "Programmfehler! Fehlernummer")
            msgstr = msgstr & Str(id)
        End If

        msgstr = PWUtil3.clsStringUtil.FillString(msgstr, fstr)
        msgstr = PWUtil3.clsStringUtil.FormatString(msgstr)

        ShowMessage = PWPOUiKernel.ShowMessageBox(Nothing, msgstr, Title, buttons)

    End Function

End Module
