Imports Microsoft.Win32

''' <summary>
''' The start: applies the settings file, makes the main window and the UI kernel, initialises the
''' kernel with it (login, database, device objects, catalogue), loads the add-ins and runs.
''' </summary>
Public Module modMain

    ''' <summary>The settings file in the program folder holding the registry entries of the parts.</summary>
    Public Const CSETTINGSFILE As String = "PWPO.settings"
    Private Const CHKLM As String = "HKEY_LOCAL_MACHINE\"

    ''' <summary>Folder where the running program takes the command lines of later starts.</summary>
    Private ReadOnly CINSTANCEPATH As String = IO.Path.Combine(IO.Path.GetTempPath(), "PWPO")
    ''' <summary>The running program's process id.</summary>
    Private ReadOnly CINSTANCEFILE As String = IO.Path.Combine(CINSTANCEPATH, "instance")

    <STAThread()> _
    Public Sub Main()
        Dim main As frmMain
        Dim ui As clsUIKernel

        ' One program runs: a later start hands its command line over and ends.
        If HandOver(Environment.CommandLine) Then Exit Sub
        Application.EnableVisualStyles()
        ApplySettings(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, CSETTINGSFILE), AppDomain.CurrentDomain.BaseDirectory)
        main = New frmMain
        ui = New clsUIKernel(main)
        main.UIKernel = ui
        If Not ui.Start(New PWBO.clsPWBO) Then
            MessageBox.Show("The kernel could not be initialised; the program ends.", "PWPO", MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Exit Sub
        End If
        TakeOverStarts(ui)
        Application.Run(main)
    End Sub

    ''' <summary>
    ''' Leaves the command line for the running program (whose process id its "instance" file
    ''' holds); False when no program runs.
    ''' </summary>
    Public Function HandOver(ByVal cmdline As String) As Boolean
        Try
            ' A process started after the file was written only took over a gone program's id.
            Using running As Process = Process.GetProcessById(CInt(IO.File.ReadAllText(CINSTANCEFILE)))
                If running.StartTime > IO.File.GetLastWriteTime(CINSTANCEFILE) Then Return False
            End Using
        Catch
            Return False
        End Try
        IO.File.WriteAllText(IO.Path.Combine(CINSTANCEPATH, Guid.NewGuid().ToString("N") & ".cmd"), cmdline)
        Return True
    End Function

    ''' <summary>Makes this the running program: the command lines later starts leave go to the UI kernel.</summary>
    Public Sub TakeOverStarts(ByVal ui As clsUIKernel)
        Dim timer As New Timer With {.Interval = 500}

        IO.Directory.CreateDirectory(CINSTANCEPATH)
        IO.File.WriteAllText(CINSTANCEFILE, CStr(Process.GetCurrentProcess().Id))
        AddHandler timer.Tick, Sub()
                                   ' Once the program has ended (the kernel is let go) it takes none.
                                   If ui.PACTwareKernel() Is Nothing Then
                                       timer.Dispose()
                                       Return
                                   End If
                                   For Each file As String In IO.Directory.GetFiles(CINSTANCEPATH, "*.cmd")
                                       Dim cmdline As String = IO.File.ReadAllText(file)
                                       IO.File.Delete(file)
                                       ui.OnSingleInstanceReloaded(cmdline)
                                   Next
                               End Sub
        timer.Start()
    End Sub

    ''' <summary>
    ''' Writes the file's entries below HKLM\Software\PACTware\PACTware 3.5\: "[key]" opens a key
    ''' ("[]" the root, "[HKEY_LOCAL_MACHINE\...]" a key outside it), "name=value" sets a value at
    ''' every start ("=value" the key's default value), "name?=value" only where the value is missing
    ''' (so what the program changes stays). $(ProgramPath) is the program folder; lines starting
    ''' with ";" are comments. The root keeps its trailing "\" as the parts spell it (Mono keeps one
    ''' copy of a key per spelling of its path).
    ''' </summary>
    Public Sub ApplySettings(ByVal filename As String, ByVal programpath As String)
        Dim key As RegistryKey = Nothing
        Dim line, name, value As String
        Dim p As Integer

        If Not programpath.EndsWith(IO.Path.DirectorySeparatorChar) Then programpath &= IO.Path.DirectorySeparatorChar
        For Each line In IO.File.ReadAllLines(filename)
            line = line.Trim()
            If line = "" OrElse line.StartsWith(";") Then Continue For
            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                If key IsNot Nothing Then key.Close()
                name = line.Substring(1, line.Length - 2)
                If name.StartsWith(CHKLM, StringComparison.OrdinalIgnoreCase) Then
                    name = name.Substring(CHKLM.Length)
                Else
                    name = clsUIKernel.CREGPATH & name
                End If
                key = Registry.LocalMachine.CreateSubKey(name)
            Else
                p = line.IndexOf("="c)
                name = line.Substring(0, p).Trim()
                value = line.Substring(p + 1).Trim().Replace("$(ProgramPath)", programpath)
                If name.EndsWith("?") Then
                    name = name.TrimEnd("?"c).Trim()
                    If key.GetValue(name) IsNot Nothing Then Continue For
                End If
                key.SetValue(name, value)
            End If
        Next
        If key IsNot Nothing Then key.Close()
    End Sub

End Module
