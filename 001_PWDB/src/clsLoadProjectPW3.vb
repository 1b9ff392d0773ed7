' Loads an XML project file into the running program and rebuilds its node tree.
' OpenProjectDatabase parses the file and checks that its creator id equals this database's
' descriptor id and that its version is "2". It then starts a new project through the kernel and
' passes each node element to LoadDataNode. LoadDataNode loads a node's parent first, so node
' elements may come in any order. Two collections keyed by node id record which nodes are done and
' which failed, so each node is handled once and a failure passes down to its children. Registered
' callbacks are told about the load once a new project exists.
Imports System.Xml
Imports PWID
Imports PWUtil3

Friend Class clsLoadProjectPW3
	Inherits clsLoadProject

	''' <summary>
	''' Element and attribute names of the project XML; element paths are built by joining them with
	''' "/".
	''' </summary>
	Private Const CPROJ_HEAD As String = "PACTwareProject"
	Private Const CPROJ_MAIN As String = "PACTware"
	Private Const CPROJ_VERSION As String = "Version"
	Private Const CPROJ_CREATORVERSION As String = "CreatorVersion"
	Private Const CPROJ_CREATOR As String = "Creator"
	Private Const CPROJ_CREATORID As String = "CreatorId"

	Private Const CPROJ_NODES As String = "ProjectNodes"
	Private Const CPROJ_NODE As String = "ProjectNode"
	Private Const CPROJ_NODEID As String = "NodeId"
	Private Const CPROJ_NODETYPE As String = "NodeTypeId"
	Private Const CPROJ_NODEBASETYPE As String = "BaseNodeTypeId"
	Private Const CPROJ_PARENTNODE As String = "ParentNode"
	Private Const CPROJ_NODECAPTION As String = "NodeCaption"
	Private Const CPROJ_DATAELEMENT As String = "NodeData"
	Private Const CPROJ_DATAATTRIBUTE As String = "Data"

    Protected Overrides Function OpenProjectDatabase(ByVal filename As String) As Boolean
		Dim pwcb As IPACTwareDatabaseEvents

		Dim ok As Boolean
		Dim hasdb As Boolean
		Dim childe As XmlElement
		Dim loadcol As clsCollection
		Dim cnum0 As Long
		Dim prog As Single
		Dim perc As Single
		Dim dataloadcol As clsCollection
		Dim cnum As Integer
		Dim nodecount As Integer
		Dim desc_load_project As String
		Dim desc_validate_file As String
		Dim xml As clsXml
		Dim datae As XmlElement
		Dim ver As String

		ok = False
		hasdb = False
		xml = New clsXml
		' With no resolver, the loader does not fetch external resources that the file refers to.
		xml.XmlResolver = Nothing
		dataloadcol = New clsCollection
		loadcol = New clsCollection

        desc_load_project = modGlobalVariables.MainLanguage.GetString("clsLoadProject", "ProjectLoadNode", "Lade Knoten")
        desc_validate_file = modGlobalVariables.MainLanguage.GetString("clsLoadProject", "ProjectValidateFile", "Überprüfe Projektdatei")

		' check file version and load it to object model
		prog = 1
		Try

			xml.Load(filename)
			ok = True

		Catch ex As Exception

			' The message text carries the file name and the exception text joined by "|".
			ShowMessage(702, PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, filename & "|" & ex.Message)
			ok = False

		End Try

		If ok Then
            prog = prog + 1
            ' OnProgress returning False cancels the load; every later step is gated on ok, so the
            ' steps after it are skipped.
            ok = OnProgress(prog, desc_validate_file)
		End If

        ' damit nicht aus Versehen eine falsche DB geladen wird:
		If ok Then
			ver = xml.GetInformation(CPROJ_HEAD & "/" & CPROJ_MAIN & "/" & CPROJ_CREATORID)
            ' A file written by another creator is rejected here without a message.
            ok = (ver = DirectCast(PWDB, IPACTwareDescriptor).id)
		End If

		If ok Then
			prog = prog + 1
            ok = OnProgress(prog, desc_validate_file)
		End If

		If ok Then
			ver = xml.GetInformation(CPROJ_HEAD & "/" & CPROJ_MAIN & "/" & CPROJ_VERSION)
            ' The version is compared as text, so only the exact string "2" is accepted.
            ok = (ver = "2")
            If Not ok Then ShowMessage(700, PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, "")
		End If

        If ok Then
            ' Geschafft -> Dateneinlesen
            datae = xml.GetFirstElement(CPROJ_HEAD & "/" & CPROJ_NODES)
            nodecount = datae.ChildNodes.Count
            ' One progress step is counted for starting the project, one for each node element and
            ' one for each registered callback.
            cnum0 = datae.ChildNodes.Count + 1 + PWDB.CallbackCol.Count
            ' Example: after the two validation steps prog is 3; with 10 nodes and 2 callbacks
            ' cnum0 is 13, so perc is 97/13, about 7.46, and 13 steps bring prog to 100.
            perc = (100 - prog) / cnum0
            prog = prog + perc
            ok = OnProgress(prog, desc_load_project)
            If ok Then
                ok = DirectCast(PWBO, IPACTwareAction).NewProject(filename, PACTwareEnumSaveMode.ID_SAVE_NO)
                ' hasdb is set whatever NewProject returns, so the callbacks below still run once
                ' a new project has been attempted.
                hasdb = True
            End If
        End If

		If ok Then
			childe = xml.GetFirstChildElement(datae)
			cnum = 0
            ' A node that fails clears ok but the loop carries on; only a cancel from OnProgress
            ' stops it.
            While Not childe Is Nothing
                prog = prog + perc
                cnum = cnum + 1
                If Not OnProgress(prog, desc_load_project & " " & cnum.ToString() & "/" & nodecount.ToString()) Then
                    ok = False
                    Exit While
                End If
                ' dataloadcol is passed as the set of loaded nodes and loadcol as the set of
                ' failed nodes.
                If Not LoadDataNode(xml, childe, dataloadcol, loadcol) Then ok = False
                childe = xml.GetNextElement(childe)
            End While
		End If

		' Callbacks run even when node loading failed or was cancelled, and their OnProgress
		' result is ignored, so they cannot cancel.
		If hasdb Then
			For cnum = 1 To PWDB.CallbackCol.Count
                prog = prog + perc
                OnProgress(prog, "")
				pwcb = PWDB.CallbackCol.Item(cnum)
				pwcb.OnLoadData(filename)
			Next
		End If

		OpenProjectDatabase = ok
	End Function

	''' <summary>
	''' Loads one node element, loading its parent first by recursion, and returns False when this
	''' node or an ancestor failed. loadcol holds the ids already handled and failcol the ids that
	''' failed; both are read by id as Boolean flags.
	''' </summary>
	Private Function LoadDataNode(ByVal xml As clsXml, ByVal element As XmlElement, ByVal loadcol As clsCollection, ByVal failcol As clsCollection) As Boolean

        Dim blob         As String
        Dim pwd          As IPACTwarePersistentData
        Dim isloaded     As Boolean
        Dim beingloaded  As Boolean
		Dim btyp         As Long
        Dim nid          As String
        Dim ppn          As IPACTwareProjectNode
        Dim pn3          As IPACTwarePlantNode3
        Dim childe       As XmlElement
        Dim bnid         As String
        Dim dtyp         As IPACTwareDeviceInt
        Dim ok           As Boolean = True

        nid = xml.GetInformation(CPROJ_NODEID, element)
        isloaded = loadcol.Item(nid, False)
        ' A node already handled, for example as the parent of an earlier node, is skipped and
        ' True is returned.
        If Not isloaded Then
            bnid = xml.GetInformation(CPROJ_PARENTNODE, element)

            ' An empty parent id marks a root node.
            If bnid <> "" Then
                ' A parent that already failed makes this node fail as well, and the node is
                ' recorded in failcol.
                ok = Not failcol.Item(bnid, False)
                If ok Then
                    beingloaded = loadcol.Item(bnid, False)
                    If Not beingloaded Then
                        ' The parent is found by its NodeId attribute anywhere under the node
                        ' list; if the file has no such element, bnid is cleared and the node is
                        ' created as a root.
                        childe = xml.GetFirstElement(CPROJ_HEAD & "/" & CPROJ_NODES & "/" & CPROJ_NODE & "[@" & CPROJ_NODEID & "='" & bnid & "']")
                        If Not childe Is Nothing Then
                            ok = LoadDataNode(xml, childe, loadcol, failcol)
                        Else
                            bnid = ""
                        End If
                    End If

                    ' Val turns the type attribute into a number; text that is not numeric gives 0
                    ' and falls through to the generic persistent-data path.
                    btyp = Val(xml.GetInformation(CPROJ_NODETYPE, element))

                    Select Case btyp
                        ' The parent of a plant view node must already exist as a plant node; the
                        ' outcome goes only into the two collections, and ok is left as it was.
                        Case PACTwareEnumObjectTyp.ID_PLANTVIEWNODE
                            isloaded = True
                            If bnid <> "" Then
                                pn3 = PWBO3.Plant.GetPlantNode(bnid)
                                isloaded = Not pn3 Is Nothing
                            End If
                            ' As for device nodes, a node whose parent was not created is not created
                            ' either, and a node that fails makes its children fail.
                            If isloaded Then
                                blob = xml.GetInformation(CPROJ_DATAELEMENT & "/" & CPROJ_DATAATTRIBUTE, element)
                                If DirectCast(PWBO3.Plant, IPACTwarePlantInt3).CreatePlantNodeFromBlob(blob) Then
                                    ' Recorded so that a child's recursion does not create this node twice.
                                    loadcol.Add(True, nid)
                                Else
                                    failcol.Add(True, nid)
                                End If
                            End If
                            ' Jumps past the generic persistent-data handling below.
                            GoTo quick_exit2

                        Case PACTwareEnumObjectTyp.ID_PWPROJECTNODE

                            Dim devtyp As String

                            devtyp = xml.GetInformation(CPROJ_NODEBASETYPE, element)
                            Try
                                ' The base type id selects the device object that builds the node;
                                ' if the lookup throws, the node is skipped and recorded in
                                ' neither collection.
                                dtyp = PWBOInt.DeviceObjects.Item(devtyp)
                            Catch
                                dtyp = Nothing
                            End Try

                            If Not dtyp Is Nothing Then
                                ppn = Nothing
                                isloaded = True
                                If bnid <> "" Then
                                    ppn = PWBO.Project.GetProjectNode(bnid)
                                    isloaded = Not ppn Is Nothing
                                End If
                                If isloaded Then
                                    blob = xml.GetInformation(CPROJ_DATAELEMENT & "/" & CPROJ_DATAATTRIBUTE, element)
                                    ' ppn stays Nothing for a root node, so the device object
                                    ' creates it at the top level.
                                    ok = dtyp.CreateNodeFromBlob(ppn, blob)
                                    If Not ok Then
                                        devtyp = xml.GetInformation(CPROJ_NODECAPTION, element)
                                        ' The caption names the node in the error message, with a
                                        ' placeholder when the caption is empty.
                                        If devtyp = "" Then devtyp = "<UNKNOWN>"
                                        ShowMessage(705, PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, devtyp)
                                        failcol.Add(True, nid)
                                    Else
                                        loadcol.Add(True, nid)
                                    End If
                                End If
                            End If
                            GoTo quick_exit2
                    End Select
                    ' Other node types hand their data to the registered persistent object with
                    ' the same id, if there is one; the node counts as loaded either way.
                    Try
                        pwd = PWDB.PersistentCol.Item(nid)
                    Catch
                        pwd = Nothing
                    End Try
                    If Not pwd Is Nothing Then
                        blob = xml.GetInformation(CPROJ_DATAELEMENT & "/" & CPROJ_DATAATTRIBUTE, element)
                        pwd.SetData(blob)
                    End If
                    loadcol.Add(True, nid)
                Else
                    failcol.Add(True, nid)
                End If
            End If
        End If

quick_exit2:
        LoadDataNode = ok
	End Function

	''' <summary>
	''' The database is handed to the base loader, which exposes it as PWDB.
	''' </summary>
	Public Sub New(ByVal pwdb As IPACTwareDatabase)
		MyBase.New(pwdb)
	End Sub

End Class
