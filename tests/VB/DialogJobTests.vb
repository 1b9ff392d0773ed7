Imports PWID
Imports PWTests.ProgramRun

''' <summary>
''' Dialog buttons that carry a DialogResult, in the program as its start joins it: their Click
''' handlers run before the frame's window closes (user administration, save question, catalogue
''' administration, add device, info), and only that window closes.
''' </summary>
<Collection("Kernel")> Public Class DialogJobTests
    Implements IDisposable

    ''' <summary>
    ''' The stored passwords are read before any test changes them, and Dispose writes them back so
    ''' later starts log in as before.
    ''' </summary>
    Private ReadOnly m_Passwords As String() = {Password(CPLANNINGENGINEER), Password(CADMINISTRATOR)}
    Private m_Run As New ProgramRun
    ''' <summary>
    ''' The password windows are kept so the test can check afterwards that each one was disposed.
    ''' </summary>
    Private ReadOnly m_PasswordWindows As New List(Of Form)

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Run.Dispose()
        Password(CPLANNINGENGINEER, m_Passwords(0))
        Password(CADMINISTRATOR, m_Passwords(1))
    End Sub

    ''' <summary>Queues the action for the next modal window; closed tells whether the window was closed right after it.</summary>
    Private Function OnModal(ByVal act As Action(Of Form)) As Func(Of Boolean)
        ' closed is shared by both lambdas. It is set inside the modal window right after the
        ' action and read by the caller once the menu call returns.
        Dim closed As Boolean = False
        m_Run.Modal.Enqueue(Sub(f)
                                act(f)
                                ' Hidden counts as closed, because a modal window may be hidden
                                ' rather than disposed when it closes.
                                closed = f.IsDisposed OrElse Not f.Visible
                            End Sub)
        Return Function() closed
    End Function

    ''' <summary>Clicks the role's password button and types the password twice into the window it opens, then OK.</summary>
    Private Sub NewPassword(ByVal wnd As Form, ByVal button As String, ByVal text As String)
        Dialogs(Sub() Click(wnd, button), Sub(f)
                                              m_PasswordWindows.Add(f)
                                              ' Both boxes get the same text, since the window
                                              ' takes the password only when they match.
                                              Find(Of TextBox)(f, "txtPassword0").Text = text
                                              Find(Of TextBox)(f, "txtPassword1").Text = text
                                              Click(f, "btOk")
                                          End Sub)
    End Sub

    <Fact> Public Sub UserAdministrationSetsPasswordsTheNextLoginAsksFor()
        Dim closed As Func(Of Boolean) = OnModal(Sub(f)
                                                     ' Both password windows open from inside the modal
                                                     ' user administration, so they are nested modal
                                                     ' windows.
                                                     NewPassword(f, "btPassword3", "planer1")
                                                     NewPassword(f, "btPassword4", "admin1")
                                                     Click(f, "btOK")
                                                 End Sub)
        m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_EXTRAS, "User administration...")
        Assert.True(closed())
        ' the password windows are disposed: none is left to a finalizer, which under Mono can end the program
        Assert.Equal(2, m_PasswordWindows.Where(Function(f) f.IsDisposed).Count())
        Dim saved As String() = {Password(CPLANNINGENGINEER), Password(CADMINISTRATOR)}
        ' The planning engineer's stored value must differ from CEMPTYPASSWORD, and the
        ' administrator's must no longer be empty.
        Assert.NotEqual(CEMPTYPASSWORD, saved(0))
        Assert.NotEqual("", saved(1))
        m_Run.Dispose()

        ' The next start offers the administrator; wrong passwords are refused, the right one taken.
        Password(CPLANNINGENGINEER, saved(0))
        Password(CADMINISTRATOR, saved(1))
        Dim refused As New List(Of Boolean)
        ' The action drives the login window of the new start.
        m_Run = New ProgramRun(CADMINISTRATOR, Sub(f)
                                                   ' Answer queues the reply for the message the
                                                   ' refused login shows.
                                                   Answer("OK")
                                                   LogIn(f, CPLANNINGENGINEER, "")
                                                   ' A window that is still visible means the login was
                                                   ' refused.
                                                   refused.Add(f.Visible)
                                                   Answer("OK")
                                                   LogIn(f, CADMINISTRATOR, "planer1")
                                                   refused.Add(f.Visible)
                                                   ' The right password closes the login window, so no
                                                   ' third entry is added.
                                                   LogIn(f, CADMINISTRATOR, "admin1")
                                               End Sub)
        Assert.Equal({True, True}, refused)
        Assert.Equal(PACTwareEnumUserRole.ID_USER_ADMINISTRATOR, m_Run.Kernel.UserRole)

        ' As administrator the catalogue offers its hidden entries.
        Dim entry As IPACTwareCatalogueNode = CatalogueEntry(m_Run.Kernel, "standindevice")
        entry.Visible = False
        ' Finally makes the entry visible again even if an assert fails.
        Try
            Dim c As Form = CatalogueTests.View(m_Run)
            Assert.True(Find(Of Control)(c, "pnlShowHidden").Visible)
            ' The box is unchecked first, so the test starts from hidden entries being left out.
            If Find(Of CheckBox)(c, "chkShowHidden").Checked Then Click(c, "chkShowHidden")
            Assert.DoesNotContain("standindevice", CatalogueTests.Rows(c))
            Click(c, "chkShowHidden")
            Assert.Contains("standindevice", CatalogueTests.Rows(c))
            ' The click leaves the box unchecked again.
            Click(c, "chkShowHidden")
        Finally
            entry.Visible = True
        End Try
    End Sub

    <Fact> Public Sub SaveQuestionCancelKeepsTheProjectNoDropsTheChangesYesSavesThem()
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".PW3")
        Dim nodes As Integer = m_Run.Kernel.Project.Collection.Count
        ' The project is saved first, so it has a name and a file to reopen.
        Assert.True(CType(m_Run.Kernel, IPACTwareAction).SaveProject(file))
        Try
            m_Run.AddNode("standinbusmaster")
            Dim closed As Func(Of Boolean) = OnModal(Sub(f) Click(f, "btCancel"))
            m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_FILE, "New")
            Assert.True(closed())
            ' Cancel keeps the project: same name, the added node, and still changed.
            Assert.Equal(file, m_Run.Kernel.Project.Name)
            Assert.Equal(nodes + 1, m_Run.Kernel.Project.Collection.Count)
            Assert.True(m_Run.Kernel.Project.Changed)

            ' No asks whether the changes are really dropped.
            closed = OnModal(Sub(f)
                                 ' The Yes answer is queued for the confirmation that No asks for
                                 ' before the changes are dropped.
                                 Answer("Yes")
                                 Click(f, "btNo")
                             End Sub)
            m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_FILE, "New")
            Assert.True(closed())
            ' New leaves an unnamed, empty project.
            Assert.Equal("", m_Run.Kernel.Project.Name)
            Assert.Equal(nodes, m_Run.Kernel.Project.Collection.Count)

            Assert.True(CType(m_Run.Kernel, IPACTwareAction).OpenProject(file, PACTwareEnumSaveMode.ID_SAVE_NO))
            m_Run.AddNode("standinbusmaster")
            ' Yes saves the changes to the file before New. Reopening the file shows the added
            ' node.
            closed = OnModal(Sub(f) Click(f, "btYes"))
            m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_FILE, "New")
            Assert.True(closed())
            Assert.Equal(nodes, m_Run.Kernel.Project.Collection.Count)
            Assert.True(CType(m_Run.Kernel, IPACTwareAction).OpenProject(file, PACTwareEnumSaveMode.ID_SAVE_NO))
            Assert.Equal(nodes + 1, m_Run.Kernel.Project.Collection.Count)
        Finally
            ' The temporary project file is deleted even when an assert fails.
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact> Public Sub CancelInCatalogueAdministrationAndAddDeviceAndInfoOkCloseOnlyTheirWindow()
        Dim nodes As Integer = m_Run.Kernel.Project.Collection.Count
        Dim windows As Integer = m_Run.UI.Count
        ' Cancel drops what was changed: no entry is hidden.
        Dim closed As Func(Of Boolean) = OnModal(Sub(f)
                                                     ' Unchecking all would hide every entry if the
                                                     ' dialog were confirmed, so Cancel must undo it.
                                                     Click(f, "btUncheckAll")
                                                     Click(f, "btCancel")
                                                 End Sub)
        m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_EXTRAS, "Catalogue administration...")
        Assert.True(closed())
        Assert.True(CatalogueEntry(m_Run.Kernel, "standinbusmaster").Visible)

        closed = OnModal(Sub(f) Click(f, "btCancel"))
        m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_DEVICE, "Add device...")
        Assert.True(closed())
        Assert.Equal(nodes, m_Run.Kernel.Project.Collection.Count)
        ' The window count is unchanged, so the picker's frame window was removed from the UI's
        ' list.
        Assert.Equal(windows, m_Run.UI.Count)

        Dim c As Form = CatalogueTests.View(m_Run)
        CatalogueTests.SelectRow(c, "standindevice")
        closed = OnModal(Sub(f) Click(f, "btOk"))
        CatalogueTests.Item(c, "mnModuleInfo").PerformClick()
        Assert.True(closed())
        ' Only the catalogue view was added; the info window is gone and the main window stays up.
        Assert.Equal(windows + 1, m_Run.UI.Count)
        Assert.True(m_Run.Main.Visible)
    End Sub

End Class
