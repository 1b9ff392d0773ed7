''' <summary>
''' Builds user messages by numeric id. GetMessage looks the id up in the "Errors" section of the
''' language object and, on an empty result, falls back to built-in text, present here only for
''' MSG_NO_PARAMETER. ShowMessage adds the localized caption and, when no text is found, uses a
''' generic text followed by the id. It then passes fstr to FillString for placeholders such as %s
''' and formats the result. It shows the message through the kernel's message box and returns that
''' box's result.
''' </summary>
Module modMessage

    Public NoWarningCol As New Collection

    Public Const MSG_NO_PARAMETER As Short = 500

    Public Function GetMessage(ByVal mlanguage As PWUtil3.clsLanguage, ByVal id As Short) As String

        Dim msg As String

        msg = mlanguage.GetString("Errors", LTrim(Str(id)), "")

        If msg = "" Then

            'now Message without language Module Number
            Select Case id
                Case MSG_NO_PARAMETER
                    msg = "Das Gerät %s hat keine einstellbaren Parameter."
            End Select

        End If

        GetMessage = msg

    End Function


    Public Function ShowMessage(ByVal mlanguage As PWUtil3.clsLanguage, ByVal kernel As PWID.IPACTwareUIKernel, ByRef id As Short, Optional ByRef buttons As PWID.PACTwareEnumMessageTypes = PWID.PACTwareEnumMessageTypes.ID_MSG_OKONLY Or PWID.PACTwareEnumMessageTypes.ID_MSG_INFORMATION, Optional ByRef helpid As Long = 0, Optional ByRef fstr As String = "") As PWID.PACTwareEnumMessageReturn

        Dim caption As String
        Dim msg As String

        caption = mlanguage.GetString("frmMessage", "frmMessage", "PACTware")
        msg = GetMessage(mlanguage, id)

        If msg = "" Then 'should never be
            msg = mlanguage.GetString("Errors", "Default", "Programmfehler! Fehlernummer")
            msg = msg & Str(id)
        End If

        msg = PWUtil3.clsStringUtil.FillString(msg, fstr)
        msg = PWUtil3.clsStringUtil.FormatString(msg)

        ShowMessage = kernel.ShowMessageBox(Nothing, msg, caption, buttons)


    End Function

End Module
