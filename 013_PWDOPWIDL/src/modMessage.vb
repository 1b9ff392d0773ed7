' Turns numeric message ids into user text and displays it. GetMessage first asks MainLanguage for
' the id under the "Errors" section and uses built-in German text only when that returns empty.
' ShowMessage passes the text through the string utilities, shows it with PWPOUiKernel and returns
' the user's choice. PrintLangFile walks ids 1 to 2000 and hands each known text to the language
' component as a default. MainLanguage must be set before any of these run, and PWPOUiKernel must
' also be set for ShowMessage.
Option Strict Off
Option Explicit On

Imports PWUtil3

Module modMessage
    ''' <summary>
    ''' Message ids 1200 to 1206; GetMessage has a built-in fallback text for each of these seven.
    ''' </summary>
    Public Const MSG_ADD_NOTPOSSIBLE As Short = 1200
    Public Const MSG_CANCEL_SCANDTMS As Short = 1201
    Public Const MSG_NO_ABOUTBOX_AVAILABLE As Short = 1202
    Public Const ERR_CTRL_LOAD As Integer = 1203

    Public Const MSG_NO_CONNECTION As Short = 1204
    Public Const MSG_CONNECT_ERR As Short = 1205

    Public Const MSG_SCANREQ_REJECTED As Short = 1206

    'used to list Id's of messages  which are not shown by the user
    Public NoWarningCol As New Collection

    Public Sub PrintLangFile()
        Dim msgid As Short
        Dim s As String

        ' Keys are LTrim(Str(id)), so 1204 becomes " 1204" and then "1204"; only ids with
        ' non-empty text are passed, with that text as the default.
        For msgid = 1 To 2000
            s = GetMessage(msgid)
            If s <> "" Then
                MainLanguage.GetString("Errors", LTrim(Str(msgid)), s)
            End If
        Next msgid

    End Sub

    Public Function GetMessage(ByRef id As Short) As String
        ' Gets error message from language component for id.
        Dim MessageText As String

        MessageText = MainLanguage.GetString("Errors", LTrim(Str(id)), "")
        ' The built-in text is used only when the language component returns an empty string; ids
        ' outside the list stay "".
        If MessageText = "" Then

            Select Case id
                Case MSG_NO_CONNECTION
                    MessageText = "Es besteht keine Verbindung zu %s. Soll die Verbindung aufgebaut werden?"
                Case MSG_ADD_NOTPOSSIBLE
                    MessageText = "Das Modul ""%s"" kann an dieser Stelle nicht eingefügt werden."
                Case MSG_CANCEL_SCANDTMS
                    MessageText = "Wollen Sie den Aufbau des Gerätekatalogs wirklich abbrechen? Durch den vorzeitigen Abbruch stehen Ihnen nicht alle Geräte zur Verfügung."
                Case MSG_NO_ABOUTBOX_AVAILABLE
                    MessageText = "Für diesen DTM steht keine Versionsinformation zur Verfügung"
                Case ERR_CTRL_LOAD
                    MessageText = "PACTware konnte das Benutzersteuerelement %s nicht laden!\n\nFehler: %s"
                Case MSG_CONNECT_ERR
                    MessageText = "Beim Verbindungsaufbau mit dem Gerät <%s> ist ein unerwarteter Fehler aufgetreten.\n\nFehler = %s"
                Case MSG_SCANREQ_REJECTED
                    MessageText = "Die Bus Teilnehmerliste kann nicht neu erzeugt werden, da der DTM die Aktion ablehnt."
            End Select
        End If

        GetMessage = MessageText
    End Function

    Public Function ShowMessage( _
    ByRef id As Short, _
    Optional ByRef buttons As PACTwareEnumMessageTypes = PACTwareEnumMessageTypes.ID_MSG_YESNO, _
    Optional ByRef helpid As Long = 0, _
    Optional ByRef fstr As String = "" _
    ) As PACTwareEnumMessageReturn


        Dim MsgText, sendcaption As String

        sendcaption = MainLanguage.GetString("frmMessage", "frmMessage", "PACTware")

        MsgText = modMessage.GetMessage(id)

        ' Unknown ids get a default text followed by Str(id), whose leading space separates the
        ' number; for example, id 42 gives "... Fehlernummer 42".
        If MsgText = "" Then
            MsgText = MainLanguage.GetString("Errors", "Default", "Programmfehler! Fehlernummer")
            MsgText = MsgText & Str(id)
        End If

        ' The fallback texts contain %s and \n sequences; the text and fstr go through FillString
        ' and then FormatString before display.
        MsgText = clsStringUtil.FillString(MsgText, fstr)
        MsgText = clsStringUtil.FormatString(MsgText)

        ' The result is whatever ShowMessageBox returns, typed as PACTwareEnumMessageReturn.
        ShowMessage = PWPOUiKernel.ShowMessageBox(Nothing, MsgText, sendcaption, buttons)

    End Function


End Module
