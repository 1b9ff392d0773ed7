Imports PWID
Imports PWTests.ProgramRun

''' <summary>
''' The add-ins of the error dialog (002), error monitor (005) and clipboard (011) in the program as
''' its start joins them. Windows the tests open are closed again, so the next start opens none.
''' </summary>
<Collection("Kernel")> Public Class AddinsTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets a fresh program run, and Dispose ends it. The field is not ReadOnly because a
    ''' test that restarts the program puts a new run here.
    ''' </summary>
    Private m_Run As New ProgramRun

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Run.Dispose()
        ' The reset runs after the run has ended, so the ended program's own saving of its open
        ' windows cannot overwrite the "0" written for each add-in window.
        For Each wnd As String In {"frmErrorMonitor", "frmClipboard"}
            PWUtil3.clsRegistry.SaveSettingExt("Software\PACTware\PACTware 3.5\", "Settings", wnd, "0")
        Next
    End Sub

    Private ReadOnly Property Errors As IPACTwareErrorHandler
        Get
            ' The kernel object itself takes errors as the error handler, so a test adds them as a
            ' device would report them.
            Return CType(m_Run.Kernel, IPACTwareErrorHandler)
        End Get
    End Property

    ''' <summary>The program parameter ShowDialogOnDeviceError.</summary>
    Private Sub ShowDialogOnError(ByVal show As Integer)
        ' The show value (1 or 0) is spliced in as the attribute of the parameter document that
        ' SetParameter reads.
        m_Run.UI.SetParameter("<PACTware xmlns=""x-schema:PWPOParameterSchema.xml""><Parameters><ShowDialogOnDeviceError showDialogOnDeviceError=""" & show & """/></Parameters></PACTware>")
    End Sub

    ''' <summary>The View menu's item of the add-in of that type.</summary>
    Private Function ViewItem(Of T As IPACTwareAddinKernel)() As IPACTwareMenuItem
        ' Single fails the test unless exactly one add-in of that type was loaded. Item(1) is the
        ' first item of that add-in's View menu.
        Return m_Run.UI.Addins.OfType(Of T)().Single().GetMenu(PACTwareEnumMenuTyp.ID_MENU_VIEW, Nothing).Item(1)
    End Function

    ''' <summary>Clicks the add-in's item of the View menu; gives the window last opened.</summary>
    Private Function View(Of T As IPACTwareAddinKernel)() As Form
        ' The menu is clicked by its caption with the access-key ampersand removed. The same call
        ' that opens the window closes it when the item is already checked.
        m_Run.Menu(PACTwareEnumMenuTyp.ID_MENU_VIEW, ViewItem(Of T)().Caption.Replace("&", ""))
        ' The UI's window list is read from 1 to Count, so Item(Count) is the window just opened.
        Return CType(m_Run.UI.Item(m_Run.UI.Count), Form)
    End Function

    <Fact> Public Sub ADeviceErrorOpensTheDialogWithTextAndSourceUntilTheSourceIsIgnored()
        Dim device As IPACTwareProjectNode = m_Run.AddNode("standinbusmaster")
        Dim seen As New List(Of String)
        ShowDialogOnError(1)
        ' The queued action runs inside the error dialog once it opens modally. Checking chkError
        ' before OK has the dialog ignore later errors of this source.
        m_Run.Modal.Enqueue(Sub(f)
                                seen.AddRange({Find(Of Control)(f, "txtMsg").Text, Find(Of Control)(f, "lblSource").Text})
                                Click(f, "chkError")
                                Click(f, "btOK")
                            End Sub)
        Errors.Add(CType(device, IPACTwareDescriptor), "Overflow")
        ' Pump lets the dialog open and the queued action finish before seen is checked.
        Pump()
        Assert.Equal({"Overflow", device.Caption}, seen)
        ' No dialog for the ignored source, nor with the parameter off; one for another source.
        m_Run.Modal.Enqueue(Sub(f) seen.Add(Find(Of Control)(f, "txtMsg").Text))
        ' Only one action is queued for the next three errors. If a dialog opened for "ignored" or
        ' "off", it would take that action, and seen would end in that text instead of "on".
        Errors.Add(CType(device, IPACTwareDescriptor), "ignored")
        ShowDialogOnError(0)
        Errors.Add(Nothing, "off")
        Pump()
        ShowDialogOnError(1)
        Errors.Add(Nothing, "on")
        Pump()
        Assert.Equal({"Overflow", device.Caption, "on"}, seen)
    End Sub

    <Fact> Public Sub ViewMenuOpensTheErrorMonitorThatListsAcknowledgesAndClearsErrors()
        ShowDialogOnError(0)
        Dim mon As Form = View(Of PWErrorMonitor.clsAddin)()
        Assert.True(ViewItem(Of PWErrorMonitor.clsAddin)().Checked)
        Errors.Add(Nothing, "one")
        Errors.Add(Nothing, "two")
        Pump()
        Dim ack As Button = Find(Of Button)(mon, "btAcknowledge")
        ' The colours are compared as ARGB because Color equality also compares names. The button
        ' turns red while errors wait for acknowledgement.
        Assert.Equal(Color.Red.ToArgb(), ack.BackColor.ToArgb())
        Click(mon, "btAcknowledge")
        Pump()
        Dim lsv As ListView = Find(Of ListView)(mon, "lsvData")
        ' Rows are listed newest first: the four-digit number is in Text and the message is in
        ' SubItems(3).
        Assert.Equal({"0002 two", "0001 one"}, lsv.Items.Cast(Of ListViewItem).Select(Function(i) i.Text & " " & i.SubItems(3).Text))
        Assert.False(ack.Enabled)
        Click(mon, "btClear")
        Pump()
        Assert.Equal(0, lsv.Items.Count)
        View(Of PWErrorMonitor.clsAddin)()
        ' The second click on the checked View item closes the monitor and disposes its form.
        Assert.True(mon.IsDisposed)
    End Sub

    <Fact> Public Sub ErrorMonitorCountsDetailsStepThroughAndItIsOpenAgainAtTheNextStart()
        ShowDialogOnError(0)
        Errors.Add(Nothing, "one")
        Dim mon As Form = View(Of PWErrorMonitor.clsAddin)()
        Errors.Add(Nothing, "two")
        Errors.Add(Nothing, "three")
        Pump()
        ' The count includes "one", which was added before the monitor opened.
        Assert.Equal("3 Gerätefehler", Find(Of Label)(mon, "lblError").Text)
        ' Acknowledged errors are listed; the count goes.
        Click(mon, "btAcknowledge")
        Pump()
        Assert.Equal("", Find(Of Label)(mon, "lblError").Text)
        ' The details dialog shows the selected row; Prev at the first row stays, Next moves on.
        Dim lsv As ListView = Find(Of ListView)(mon, "lsvData")
        lsv.Items(0).Selected = True
        Dim seen As New List(Of String)
        ' OnDoubleClick is protected, so it is invoked by reflection, as a double-click on the
        ' selected row would raise it. Dialogs hands the details window that opens to the action.
        Dialogs(Sub() GetType(ListView).GetMethod("OnDoubleClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(lsv, {EventArgs.Empty}),
                Sub(f)
                    Dim num As Control = Find(Of Control)(f, "txtNumber")
                    seen.Add(num.Text)
                    Click(f, "btPrev") : seen.Add(num.Text)
                    Click(f, "btNext") : seen.Add(num.Text)
                End Sub)
        ' Row 0 holds the newest error, 0003. Prev stays there, and Next moves on to the older
        ' 0002.
        Assert.Equal({"0003", "0003", "0002"}, seen)
        ' Ending the program with the monitor open opens it at the next start.
        m_Run.Dispose()
        m_Run = New ProgramRun
        Assert.True(ViewItem(Of PWErrorMonitor.clsAddin)().Checked)
    End Sub

    ''' <summary>A project node dragged onto the clipboard's tree.</summary>
    Private Shared Function Drop(ByVal clip As Form, ByVal node As IPACTwareProjectNode) As TreeView
        Dim tree As TreeView = Find(Of TreeView)(clip, "treeProject")
        ' The drag carries the node's id as plain text, the data the clipboard's tree reads from a
        ' drop.
        Dim e As New DragEventArgs(New DataObject(DataFormats.Text, CType(node, IPACTwareDescriptor).id), 0, 0, 0, DragDropEffects.Move, DragDropEffects.Move)
        ' OnDragDrop is protected and is invoked by reflection, so no real mouse drag is needed.
        GetType(TreeView).GetMethod("OnDragDrop", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(tree, {e})
        Pump()
        Return tree
    End Function

    <Fact> Public Sub ClipboardCopiesADroppedNodeWithItsChildrenAndPastesItUnderTheSelectedNode()
        Dim master As IPACTwareProjectNode = m_Run.AddNode("standinbusmaster")
        m_Run.AddNode("standindevice", master)
        m_Run.AddNode("standindevice", master)
        Dim clip As Form = View(Of PWClipboard.clsAddin)()
        ' The dropped master is the only root of the tree, and its two devices are copied as its
        ' children.
        Dim root As TreeNode = Assert.Single(Drop(clip, master).Nodes.Cast(Of TreeNode))
        Assert.Equal(2, root.Nodes.Count)
        ' With no node selected, the paste adds the copy to the project itself, next to the
        ' original master.
        m_Run.Kernel.SelectedProjectNode = Nothing
        Click(clip, "btPaste")
        Pump()
        Dim nodes As IPACTwareProjectNodeCollection = m_Run.Kernel.Project.Collection
        ' The project collection is read from 1 to Count and filtered by catalogue name.
        Dim masters As IPACTwareProjectNode() = Enumerable.Range(1, nodes.Count).Select(Function(i) nodes.Item(i)).Where(Function(n) n.CatalogueObject.Name = "standinbusmaster").ToArray()
        Assert.Equal(2, masters.Length)
        ' The second master found, the pasted copy, must have both devices.
        Assert.Equal(2, masters(1).Childs.Count)
        View(Of PWClipboard.clsAddin)()
    End Sub
End Class
