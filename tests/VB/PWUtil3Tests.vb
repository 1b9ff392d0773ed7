Imports Microsoft.Win32
Imports PWUtil3

Public Class PWUtil3StringUtilTests
    <Fact> Public Sub NextStringSplitsAtSeparatorAndKeepsRest()
        Dim a As String = "ab,cd", sep As String = ""
        Assert.Equal("ab", clsStringUtil.NextString(a, "", sep))
        Assert.Equal("cd", a) : Assert.Equal(",", sep)
        a = " x /TCI=y"
        Assert.Equal("x", clsStringUtil.NextString(a, "/TCI=", sep, True))
        Assert.Equal("y", a)
        Assert.Equal("y", clsStringUtil.NextString(a, "|", sep))
        Assert.Equal("", a) : Assert.Equal("", sep)
    End Sub

    <Fact> Public Sub FillAndFormatString()
        Assert.Equal("3 of 7", clsStringUtil.FillString("%s of %s", "3|7"))
        Assert.Equal("a  b", clsStringUtil.FillString("a %s b", ""))
        Assert.Equal("l1" & Chr(13) & "l2", clsStringUtil.FormatString("l1\nl2"))
        Assert.Equal("10000001", clsStringUtil.FormatHexString(&H10000001, "00000000"))
        Assert.Equal("00FF", clsStringUtil.FormatHexString(255, "0000"))
    End Sub
End Class

Public Class PWUtil3RegistryTests
    Private Const ROOT As String = "Software\PWUtil3Tests"

    <Fact> Public Sub SetGetWithDefaultAndEnumerateSections()
        Try
            Assert.True(clsRegistry.SaveSettingExt(ROOT, "Settings", "ColWidth", "12|30"))
            Assert.True(clsRegistry.SetRegValue(Registry.CurrentUser, ROOT, "Other", "X", "1"))
            Assert.Equal("12|30", clsRegistry.GetSettingExt(ROOT, "Settings", "ColWidth", "0"))
            Assert.Equal("0", clsRegistry.GetSettingExt(ROOT, "Settings", "Missing", "0"))
            Assert.Equal("d", clsRegistry.GetRegValue(Registry.CurrentUser, ROOT & "\Nowhere", "", "X", "d"))
            Dim sections As Collection = clsRegistry.EnumerateSections(Registry.CurrentUser, ROOT)
            Assert.Equal(2, sections.Count)
            ' Mono's registry keeps key names in lower case.
            Assert.Contains("settings", sections.Cast(Of String).Select(Function(n) n.ToLower))
        Finally
            Registry.CurrentUser.DeleteSubKeyTree(ROOT, False)
        End Try
    End Sub
End Class

Public Class PWUtil3CollectionTests
    <Fact> Public Sub KeyAndIndexAccess()
        Dim col As New clsCollection
        Assert.True(col.Add("A", "{ID-A}"))
        Assert.True(col.Add("B", "{ID-B}"))
        Assert.False(col.Add("A2", "{id-a}"))
        Assert.True(col.Add("C", , 1))
        Assert.Equal(3, col.Count)
        Assert.Equal("C", col.Item(1))
        Assert.Equal("A", col.Item("{ID-A}"))
        Assert.Equal("{ID-B}", col.Key(3))
        Assert.True(col.Remove("{ID-A}"))
        Assert.Equal("B", col.Item(2))
        Dim copy As clsCollection = CType(col.Clone(), clsCollection)
        col.Remove(1)
        Assert.Equal(2, copy.Count)
        For Each o As Object In copy
            copy.Remove(1)
        Next
        Assert.Equal(0, copy.Count)
    End Sub

    <Fact> Public Sub MissingKeyOrIndexGivesDefault()
        Dim col As New clsCollection
        col.Add("A", "k")
        Assert.Null(col.Item("x"))
        Assert.Equal("", col.Item("x", ""))
        Assert.Equal("", col.Item(2, ""))
        Assert.False(col.Remove("x"))
    End Sub
End Class

Public Class PWUtil3XmlTests
    <Fact> Public Sub LookupsByPathAndAttribute()
        Dim xml As New clsXml
        xml.XmlStream = "<PACTware xmlns=""urn:pw""><Parameters><ShowDialogOnDeviceError showDialogOnDeviceError=""0""/></Parameters><Nodes><Node id=""1""/><Node id=""2""/></Nodes></PACTware>"
        Assert.Equal("0", xml.GetInformation("x:PACTware/x:Parameters/x:ShowDialogOnDeviceError/showDialogOnDeviceError", Nothing, ""))
        Assert.Equal("0", xml.GetInformation("x:Parameters/x:ShowDialogOnDeviceError/showDialogOnDeviceError"))
        Assert.Equal("", xml.GetInformation("x:PACTware/x:Missing/attr"))
        Dim nodes As Xml.XmlElement = xml.GetFirstElement("x:PACTware/x:Nodes")
        Dim n As Xml.XmlElement = xml.GetFirstChildElement(nodes)
        Assert.Equal("2", xml.GetInformation("id", xml.GetNextElement(n)))
        Dim added As Xml.XmlElement = xml.AddElement(nodes, "Node")
        xml.AddAttribute(added, "id", "3")
        Assert.Equal("3", xml.GetInformation("x:PACTware/x:Nodes/x:Node[3]/id"))
        Assert.Contains("id=""3""", xml.XmlStream)
    End Sub
End Class

Public Class PWUtil3LanguageTests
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
            clsRegistry.SetRegValue(Microsoft.Win32.Registry.LocalMachine, "Software\PACTware\PACTware 3.5\", "", "PATH", AppDomain.CurrentDomain.BaseDirectory)
        End If
        Dim pw As New clsPACTware
        Dim file As String = IO.Path.Combine(pw.Path.Replace("\"c, IO.Path.DirectorySeparatorChar), "PWU3TST.ENG")
        Try
            IO.File.WriteAllLines(file, {"[Main]", "Language=English", "File=PWU3TST.ENG", "LCID=409", "Help=PWU3ENG.CHM",
                                         "[Errors]", "500=Device %s has no parameters", "[frmLangTest]", "lblInfo=Note"})
            Dim lang As New clsLanguage(pw, "PWU3TST", "PWU3GER.CHM", "GER", "Deutsch", 1031)
            Assert.Equal(2, lang.LanguageCount)
            Assert.Equal("Programmfehler", lang.GetString("Errors", "500", "Programmfehler"))
            Dim frm As New frmLangTest
            Dim helper As New clsControlLanguageHelper(lang, frm, Nothing)

            lang.SetLanguageLcid(2057, False)
            Assert.Equal(1033, lang.SelectedLCID)
            Assert.Equal("PWU3ENG.CHM", lang.Helpfile)
            Assert.Equal("Device %s has no parameters", lang.GetString("Errors", LTrim(Str(500)), ""))
            Assert.Equal("Default", lang.GetString("Errors", "501", "Default"))
            helper.Update()
            Assert.Equal("Note", frm.lblInfo.Text)
            Assert.Equal("Titel", frm.Text)

            lang.SetLanguageLcid(2057, True)
            Assert.Equal(1031, lang.SelectedLCID)
            helper.Update()
            Assert.Equal("Hinweis", frm.lblInfo.Text)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub
End Class
