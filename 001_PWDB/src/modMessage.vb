''' <summary>
''' Looks up message texts by numeric id and shows them in a message box. GetMessage prefers the
''' language file's "Errors" entry and falls back to built-in English texts for ids 700 to 706.
''' ShowMessage adds a localized title, fills the %s markers and shows the result through
''' PWPOUiKernel. Both use MainLanguage, so it and PWPOUiKernel must be set before any call.
''' </summary>
Module modMessage

    ''' <summary>
    ''' The database's messages; the ids are keys in the "Errors" section of the language file,
    ''' whose text wins over the built-in one.
    ''' </summary>
    Public Function GetMessage(ByVal id As Int16) As String
        Dim msg As String

        ' Str gives positive numbers a leading space, which LTrim removes, so 706 becomes the key
        ' "706".
        msg = MainLanguage.GetString("Errors", LTrim(Str(id)), "")
        ' An empty language entry also falls through to these texts; any other id leaves msg
        ' empty.
        If msg = "" Then
            Select Case id
                Case 700
                    msg = "The project file has a version this program cannot read."
                Case 701
                    msg = "The file is not a PACTware 2.x project."
                Case 702
                    msg = "The project file <%s> could not be opened.\n\nError: %s"
                Case 703
                    msg = "The project has not been saved yet. Save the whole project first."
                Case 704
                    msg = "Your user role may not overwrite an existing project file."
                Case 705
                    msg = "The project node <%s> could not be created."
                Case 706
                    msg = "The project file could not be written.\n\nError: %s"
            End Select
        End If
        GetMessage = msg
    End Function

    ''' <summary>
    ''' fstr holds the values for the %s markers, separated by "|".
    ''' </summary>
    Public Function ShowMessage(ByVal id As Int16, _
                                Optional ByVal buttons As PWID.PACTwareEnumMessageTypes = PWID.PACTwareEnumMessageTypes.ID_MSG_OKONLY, _
                                Optional ByVal helpid As Long = 0, _
                                Optional ByVal fstr As String = "") As PWID.PACTwareEnumMessageReturn
        Dim msg As String
        Dim title As String

        title = MainLanguage.GetString("frmMessage", "frmMessage", "PACTware")
        msg = GetMessage(id)
        If msg = "" Then
            ' Str keeps its leading space here, so id 999 gives "Programmfehler! Fehlernummer
            ' 999".
            msg = MainLanguage.GetString("Errors", "Default", "Programmfehler! Fehlernummer") & Str(id)
        End If
        ' Values are filled in before FormatString runs, so the filled values pass through it too.
        msg = PWUtil3.clsStringUtil.FillString(msg, fstr)
        msg = PWUtil3.clsStringUtil.FormatString(msg)
        ShowMessage = PWPOUiKernel.ShowMessageBox(Nothing, msg, title, buttons)
    End Function

End Module
