''' <summary>
''' Resolves numbered user messages and shows them in the UI kernel's message box. GetMessage first
''' asks the language table, section "Errors", keyed by the number as text; only when that yields an
''' empty string does it fall back to built-in texts for the listed codes. ShowMessage adds a
''' localized title, substitutes a generic text plus the number when no text exists, fills
''' placeholders from fstr, formats the result and returns the button the user chose.
''' </summary>
Module modMessage

    Public Const MSG_IGNORE_CLOSE_DTM_ERR As Int16 = 200
    Public Const MSG_ADD_NOTPOSSIBLE As Int16 = 201
    Public Const MSG_REMOVE_MODULE As Int16 = 202
    Public Const MSG_DELETE_NOT_POSSIBLE As Int16 = 203
    Public Const MSG_STOP_CONNECT As Integer = 204
    Public Const MSG_NO_CONNECTION As Int16 = 205
    Public Const MSG_STOP_DOWNLOAD As Integer = 206
    Public Const MSG_KILL_NODE As Integer = 207
    Public Const ERR_NO_PWDO_FOUND As Integer = 208
    Public Const MSG_CONFIRM_NO_SAVE As Int16 = 209
    Public Const ERR_OBJ_NOT_FOUND As Integer = 210
    Public Const ERR_OBJ_LOAD As Integer = 211
    Public Const MSG_INIT_DEVICECATALOG_NOTPOSSIBLE As Integer = 212
    Public Const MSG_STOP_UPLOAD As Integer = 214
    Public Const MSG_STOP_DISCONNECT As Integer = 215


    Public Const MSG_UPDATE_DEVICECATALOG_NOTPOSSIBLE As Integer = 216
    Public Const MSG_CLOSE_WINDOW_NOT_POSSIBLE As Integer = 217
    Public Const MSG_DELETE_PLANTNODE_NOT_POSSIBLE As Short = 220

    Public NoWarningCol As New Collection


    Public Sub PrintLangFile()
        Dim msgText As String
        Dim i As Int16

        i = 1

        ' Walks ids 1 to 2000 and skips ids with no text in either source; an Int16 holds 2001, so
        ' the loop ends without overflow.
        Do Until i > 2000
            msgText = GetMessage(i)
            If msgText <> "" Then
                MainLanguage.GetString("Errors", LTrim(Str(i)), msgText)
            End If

            i += 1
        Loop

    End Sub

    Public Function GetMessage(ByRef id As Int16) As String
        Dim msg As String

        ' LTrim removes the leading space Str puts before positive numbers, so the key for id 5 is
        ' "5", not " 5".
        msg = MainLanguage.GetString("Errors", LTrim(Str(id)), "")

        If msg = "" Then

            'in dieser Funktion nur Nachrichten die fest sind und nicht runtergeladen werden.
            Select Case id
                Case MSG_CLOSE_WINDOW_NOT_POSSIBLE
                    msg = "It was not possible to close the window <%s>. Project can not be closed."
                Case MSG_DELETE_PLANTNODE_NOT_POSSIBLE
                    msg = "It was not possible to delete the plantview node <%s>."
                Case 200
                    msg = "Der Gerätetreiber <%s> konnte nicht geschlossen werden! Wollen Sie trotzdem fortfahren?"
                Case 201
                    msg = "Das Modul ""%s"" kann an dieser Stelle nicht eingefügt werden."
                Case 202
                    msg = "Wollen Sie das Modul ""%s"" wirklich entfernen?"
                Case 203
                    msg = "Das Gerät konnte nicht entfernt werden."
                Case 204
                    msg = "Wollen Sie den Verbindungsaufbau wirklich unterbrechen?"
                Case MSG_STOP_DISCONNECT
                    msg = "Wollen Sie den Verbindungsabbau wirklich unterbrechen? Verwenden Sie den Abbrechen-Knopf um die Verbindung zu schliessen ohne auf eine Rückmeldung das DTMs zu warten."
                Case 205
                    msg = "Es besteht keine Verbindung zu %s. Soll die Verbindung aufgebaut werden?"
                Case 206
                    msg = "Wollen Sie den Download abbrechen?"
                Case MSG_STOP_UPLOAD
                    msg = "Wollen Sie den Upload abbrechen?"
                Case 207
                    msg = "The device dtm is not fully unloaded. The Cancel button will force an unload. Continue?"
                Case 208
                    msg = "PACTware konnte die Gerätetreiber Instanz nicht laden!"
                Case 209
                    msg = "Wollen Sie die geänderten Daten wirklich verwerfen?"
                Case 210
                    ' The %s placeholders are left for ShowMessage, which hands the text and its
                    ' fstr argument to FillString; LoadObject supplies fstr as values joined by
                    ' "|".
                    msg = "PACTware konnte das %s Object <%s> nicht finden!"
                Case 211
                    msg = "PACTware konnte das %s Object <%s> nicht laden!\n\nFehler: %s"
                Case 212
                    msg = "Diese Funktion kann nur aufgerufen werden, wenn kein Projekt geöffnet ist."

                Case MSG_UPDATE_DEVICECATALOG_NOTPOSSIBLE
                    msg = "Der Gerätekatalog kann nicht aktualisiert werden, da der schreibende Zugriff auf die Katalogdatenbank nicht möglich ist."
            End Select
        End If


        GetMessage = msg
    End Function

    Public Function ShowMessage(ByRef id As Int16, _
                                Optional ByRef buttons As PWID.PACTwareEnumMessageTypes = PWID.PACTwareEnumMessageTypes.ID_MSG_OKONLY, _
                                Optional ByRef helpid As Long = 0, _
                                Optional ByRef fstr As String = "") As PWID.PACTwareEnumMessageReturn
        Dim msg As String
        Dim title As String

        Dim ret As PWID.PACTwareEnumMessageReturn

        title = MainLanguage.GetString("frmMessage", "frmMessage", "PACTware")

        msg = GetMessage(id)
        If msg = "" Then
            ' An id with no text gets the localized default followed by the number; Str adds a
            ' leading space, so id 999 gives "Programmfehler! Fehlernummer 999" when the table has
            ' no Default entry.
            msg = MainLanguage.GetString("Errors", "Default", "Programmfehler! Fehlernummer")
            msg = msg & Str(id)
        End If

        msg = PWUtil3.clsStringUtil.FillString(msg, fstr)
        msg = PWUtil3.clsStringUtil.FormatString(msg)
        ' The message box gets no owner window and the requested buttons; its result goes back to
        ' the caller unchanged.
        ret = PWPOUiKernel.ShowMessageBox(Nothing, msg, title, buttons)

        Return ret
    End Function

End Module
