Imports Microsoft.Win32

''' <summary>The program's registry as its start writes it, for the tests that start the program.</summary>
Public Module ProgramSettings
    ''' <summary>The encrypted empty password.</summary>
    Public Const CEMPTYPASSWORD As String = "HDJIKPEPJLGAJQMGKLIJJKJHGPLHIFNJ"

    ''' <summary>Applies the settings file of program/ (found above the test folder) as the start does; gives that folder.</summary>
    Function ApplyProgramSettings() As String
        Dim program As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until IO.File.Exists(IO.Path.Combine(program, "program", PWPO.modMain.CSETTINGSFILE))
            program = IO.Path.GetDirectoryName(program.TrimEnd(IO.Path.DirectorySeparatorChar))
        Loop
        program = IO.Path.Combine(program, "program")
        PWPO.modMain.ApplySettings(IO.Path.Combine(program, PWPO.modMain.CSETTINGSFILE), program)
        Return program
    End Function

    ''' <summary>The kernel's catalogue entry of that name, or Nothing.</summary>
    Function CatalogueEntry(ByVal kernel As PWID.IPACTwareKernel, ByVal name As String) As PWID.IPACTwareCatalogueNode
        For i As Integer = 1 To kernel.Catalogue.Count
            If kernel.Catalogue.Item(i).Name = name Then Return kernel.Catalogue.Item(i)
        Next
        Return Nothing
    End Function

    ''' <summary>Written as the user administration reads it (Mono keeps one cache per spelling of a key path).</summary>
    Function Password(ByVal user As Integer, Optional ByVal value As String = Nothing) As String
        If value IsNot Nothing Then PWUtil3.clsRegistry.SetRegValue(Registry.LocalMachine, PWPO.clsUIKernel.CREGPATH, "Users", "Password" & user, value)
        Return CStr(PWUtil3.clsRegistry.GetRegValue(Registry.LocalMachine, PWPO.clsUIKernel.CREGPATH, "Users", "Password" & user, ""))
    End Function

    ''' <summary>
    ''' Runs action; the first dialog it shows outside the frame's windows (message boxes, the parts'
    ''' own dialogs) gets act; each one is closed if still open. Gives their number.
    ''' </summary>
    Function Dialogs(ByVal action As Action, Optional ByVal act As Action(Of Form) = Nothing) As Integer
        Dim seen As New HashSet(Of Form)
        Using t As New Timer With {.Interval = 50}
            AddHandler t.Tick, Sub()
                                   Dim f As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(x) x.Modal AndAlso x.Visible AndAlso Not TypeOf x Is PWPO.frmWindow AndAlso Not seen.Contains(x))
                                   If f Is Nothing Then Return
                                   seen.Add(f)
                                   Dim first As Boolean = seen.Count = 1
                                   ' Run outside the tick, so a dialog the act opens is handled too.
                                   f.BeginInvoke(Sub()
                                                     If act IsNot Nothing AndAlso first Then act(f)
                                                     If Not f.IsDisposed AndAlso f.Visible Then f.Close()
                                                 End Sub)
                               End Sub
            t.Start()
            action()
            ProgramRun.Pump()
        End Using
        Return seen.Count
    End Function
End Module
