Imports PWPO

''' <summary>
''' The frame's start (019) writes the settings file into the registry: every job test starts from
''' what it writes, and a start must not undo what the user has changed since.
''' </summary>
<Collection("Kernel")> Public Class FrameTests

    <Fact> Public Sub SettingsSetPlainValuesAtEveryStartAndDefaultsOnlyWhereMissing()
        Dim file As String = IO.Path.GetTempFileName()
        Dim key As String = "HKEY_LOCAL_MACHINE\" & clsUIKernel.CREGPATH & "FrameTest"
        IO.File.WriteAllLines(file, New String() {"; comment", "[FrameTest]", "PATH=$(ProgramPath)x.dll", "User?=1"})
        Try
            modMain.ApplySettings(file, "/p")
            Microsoft.Win32.Registry.SetValue(key, "PATH", "old")
            Microsoft.Win32.Registry.SetValue(key, "User", "2")
            modMain.ApplySettings(file, "/p")
            Assert.Equal("/p/x.dll", Microsoft.Win32.Registry.GetValue(key, "PATH", ""))
            Assert.Equal("2", Microsoft.Win32.Registry.GetValue(key, "User", ""))
        Finally
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(clsUIKernel.CREGPATH & "FrameTest")
            IO.File.Delete(file)
        End Try
    End Sub
End Class
