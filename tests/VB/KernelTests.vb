Imports PWID
Imports PWTests.ProgramRun

''' <summary>
''' Every test class marked with the "Kernel" collection runs one at a time, never in parallel with
''' another class of the collection.
''' </summary>
<CollectionDefinition("Kernel", DisableParallelization:=True)> Public Class KernelCollection
End Class

''' <summary>
''' The kernel (012) with its database (001) and user administration (007) in the program as its
''' start joins them: Abbruch in the login window ending the start, the project kept in a file and
''' opened again.
''' </summary>
<Collection("Kernel")> Public Class KernelTests

    <Fact> Public Sub AbbruchInTheLoginWindowEndsTheStart()
        Dim closed As Boolean
        ' The logon handler clicks Cancel in the login window and records whether the window is
        ' hidden afterwards; the start then ends without a kernel or any add-in.
        Using run As New ProgramRun(logon:=Sub(f)
                                               Click(f, "btCancel")
                                               closed = Not f.Visible
                                           End Sub)
            Assert.True(closed)
            Assert.Null(run.Kernel)
            Assert.Empty(run.UI.Addins)
        End Using
    End Sub

    <Fact> Public Sub ProjectSavedAsPW3OpensAgainWithItsDevicesAndParameters()
        Using run As New ProgramRun
            Dim kernel As IPACTwareKernel = run.Kernel
            Dim action As IPACTwareAction = CType(kernel, IPACTwareAction)
            Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "kernel" & Guid.NewGuid().ToString("N") & ".PW3")
            ' The device sits under a bus master, and the tag set on its parameters is how it is
            ' found again after the reopen.
            Dim device As IPACTwareProjectNode = run.AddNode("standindevice", run.AddNode("standinbusmaster"))
            CType(device.ObjectPointer, PACTwareDTM.PACTwareConfigDTM).Parameter.Item("TAGNAME").value = "FT-101"
            Assert.True(action.SaveProject(file))
            ' Starting a new project without saving empties the collection, so the nodes checked
            ' later can only have come from the file.
            Assert.True(action.NewProject("", PACTwareEnumSaveMode.ID_SAVE_NO))
            Assert.Equal(0, kernel.Project.Collection.Count)
            Assert.True(action.OpenProject(file, PACTwareEnumSaveMode.ID_SAVE_NO))
            Pump()
            Assert.Equal(file, kernel.Project.Name)
            Dim nodes As IPACTwareProjectNodeCollection = kernel.Project.Collection
            ' Single fails if no node or more than one node carries the tag; the parent check
            ' shows the hierarchy came back with it.
            device = Enumerable.Range(1, nodes.Count).Select(Function(i) nodes.Item(i)).Single(Function(n) n.Tagname = "FT-101")
            Assert.Equal("standinbusmaster", device.Parents.Item(1).CatalogueObject.Name)
            IO.File.Delete(file)
        End Using
    End Sub

    <Fact> Public Sub OpeningAMissingOrDamagedProjectFileFails()
        Using run As New ProgramRun
            Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "bad" & Guid.NewGuid().ToString("N") & ".PW3")
            ' Each failure but the last is told in a message box.
            Dim open As Func(Of Integer, Boolean) = Function(boxes)
                                                        Dim opened As Boolean
                                                        Assert.Equal(boxes, Dialogs(Sub() opened = CType(run.Kernel, IPACTwareAction).OpenProject(file, PACTwareEnumSaveMode.ID_SAVE_NO)))
                                                        Return opened AndAlso run.Kernel.Project.Name = file
                                                    End Function
            ' No file exists yet, so the open fails with one box.
            Assert.False(open(1))
            IO.File.WriteAllText(file, "<PACTwareProject><PACTware")
            ' Cut-off XML also gives one box.
            Assert.False(open(1))
            ' A file of another version, and one written by another database.
            IO.File.WriteAllText(file, "<PACTwareProject><PACTware Version=""1"" CreatorId=""{6F92D6C2-94CF-4fd9-A51C-2C99219CE706}""/><ProjectNodes/></PACTwareProject>")
            Assert.False(open(1))
            IO.File.WriteAllText(file, "<PACTwareProject><PACTware Version=""2"" CreatorId=""{OTHER}""/><ProjectNodes/></PACTwareProject>")
            ' Version 2 from another creator fails with no box at all.
            Assert.False(open(0))
            IO.File.Delete(file)
        End Using
    End Sub
End Class
