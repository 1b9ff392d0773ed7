Imports PWUtil3

Public Class PWUtil3LanguageTests
    ''' <summary>
    ''' The form and label names are the section and key the language file uses, so the helper can
    ''' find their texts.
    ''' </summary>
    Private Class frmLangTest
        Inherits Form
        Public lblInfo As New Label
        Public Sub New()
            Name = "frmLangTest"
            Text = "Titel"
            lblInfo.Name = "lblInfo"
            lblInfo.Text = "Hinweis"
            Controls.Add(lblInfo)
        End Sub
    End Class

    <Fact> Public Sub TextsFromFileFallBackToDefaults()
        ' The program's folder, as its start writes it, where no earlier start has.
        If clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, "Software\PACTware\PACTware 3.5\", "", "PATH", "") = "" Then
            ' clsPACTware takes its Path from this value; when it is missing, the test folder is
            ' used.
            clsRegistry.SetRegValue(Microsoft.Win32.Registry.LocalMachine, "Software\PACTware\PACTware 3.5\", "", "PATH", AppDomain.CurrentDomain.BaseDirectory)
        End If
        Dim pw As New clsPACTware
        Dim file As String = IO.Path.Combine(pw.Path.Replace("\"c, IO.Path.DirectorySeparatorChar), "PWU3TST.ENG")
        Try
            IO.File.WriteAllLines(file, {"[Main]", "Language=English", "File=PWU3TST.ENG", "LCID=409", "Help=PWU3ENG.CHM",
                                         "[Errors]", "500=Device %s has no parameters", "[frmLangTest]", "lblInfo=Note"})
            ' The English file makes a second language beside the built-in German.
            Dim lang As New clsLanguage(pw, "PWU3TST", "PWU3GER.CHM", "GER", "Deutsch", 1031)
            Assert.Equal(2, lang.LanguageCount)
            ' No English is selected yet, so the default is given back.
            Assert.Equal("Programmfehler", lang.GetString("Errors", "500", "Programmfehler"))
            Dim frm As New frmLangTest
            Dim helper As New clsControlLanguageHelper(lang, frm, Nothing)

            ' 2057 has no file of its own. The English file's LCID=409, read as hexadecimal, is
            ' the 1033 selected.
            lang.SetLanguageLcid(2057, False)
            Assert.Equal(1033, lang.SelectedLCID)
            Assert.Equal("PWU3ENG.CHM", lang.Helpfile)
            Assert.Equal("Device %s has no parameters", lang.GetString("Errors", LTrim(Str(500)), ""))
            Assert.Equal("Default", lang.GetString("Errors", "501", "Default"))
            helper.Update()
            Assert.Equal("Note", frm.lblInfo.Text)
            ' The file has no key for the title, so it stays.
            Assert.Equal("Titel", frm.Text)

            ' With True, the same request ends on the built-in 1031.
            lang.SetLanguageLcid(2057, True)
            Assert.Equal(1031, lang.SelectedLCID)
            helper.Update()
            Assert.Equal("Hinweis", frm.lblInfo.Text)
        Finally
            ' Deleted even when an assertion fails, so the next run finds only two languages.
            IO.File.Delete(file)
        End Try
    End Sub
End Class
