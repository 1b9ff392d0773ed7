' Database component for a project: it keeps registered event sinks and persistent objects keyed
' by their descriptor ids, runs project loading and writes project files. Initialise must come
' first; it stores the kernel's interfaces in shared globals and registers this object as an
' asynchronous action provider. LoadData only records a file name, asking through a dialog when
' none is given. StartAction then picks a loader by file extension, runs it, and reports the
' result through the events object. SaveData delegates whole-project writes to a save object,
' while SaveSingleProjectNode edits one node in the project file on disk. Terminate unregisters
' this object and drops the kernel references.
Imports System.Xml
Imports PWID
Imports PWUtil3


Public Class clsPWDB
	Inherits PWUtil3.clsPWBase
	Implements IPACTwareDatabase
	Implements IPACTwareDatabaseInt
	Implements IPACTwareAsyncActionProvider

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
	Private Const CPROJ_DATAELEMENT As String = "NodeData"
	Private Const CPROJ_DATAATTRIBUTE As String = "Data"

	' die Sprachdefinition
    Private Const LANGDESFILE As String = "PWDBLNG"

	''' <summary>
	''' Sinks keyed by their descriptor id; the loader walks this collection by index and calls
	''' OnLoadData on each sink after a load.
	''' </summary>
	Private m_CallbackCol As clsCollection
	''' <summary>
	''' Objects keyed by their descriptor id; the loader looks them up by node id and hands them the
	''' node's data through SetData.
	''' </summary>
	Private m_PersistentCol As clsCollection
    ' Ladeklasse
    Private m_LoadProject As clsLoadProject
    ''' <summary>
    ''' Created on the first save and reused for later saves.
    ''' </summary>
    Private m_SaveProject As clsSaveProject
    ''' <summary>
    ''' Set by LoadData and read by StartAction and Caption.
    ''' </summary>
    Private m_Filename As String

	Private Sub SetLanguage()
		Dim classname As String
		classname = TypeName(Me)
	End Sub

	Friend ReadOnly Property CallbackCol() As clsCollection
		Get
			CallbackCol = m_CallbackCol
		End Get
	End Property

	Friend ReadOnly Property PersistentCol() As clsCollection
		Get
			PersistentCol = m_PersistentCol
		End Get
	End Property

    Public Overrides ReadOnly Property IPACTwareDescriptor_id() As String
		Get
			' The loader compares this id with the CreatorId of a project file, so files carrying
			' a different id are refused.
			IPACTwareDescriptor_id = "{6F92D6C2-94CF-4fd9-A51C-2C99219CE706}"
		End Get
	End Property

	Public Overrides ReadOnly Property IPACTwareDescriptor_typ() As PWID.PACTwareEnumObjectTyp
		Get
			IPACTwareDescriptor_typ = PACTwareEnumObjectTyp.ID_PWDB
		End Get
	End Property

	''' <summary>
	''' Any error from Add is swallowed and True is still returned; False comes only from the outer
	''' block, for example when the sink cannot be treated as a descriptor.
	''' </summary>
	Public Function AddEventSink(ByVal sink As PWID.IPACTwareDatabaseEvents) As Boolean Implements IPACTwareDatabase.AddEventSink
		Dim ok As Boolean
		Dim db As IPACTwareDescriptor

		ok = False
		Try
			TraceIn()
			db = sink
			Try
				m_CallbackCol.Add(sink, db.id)
			Catch ex As Exception
			End Try
			ok = True
			TraceOut()

		Catch ex As Exception

			ShowExeption(ex)

		End Try

		AddEventSink = ok
	End Function

	''' <summary>
	''' A sink whose id is not registered is ignored and True is still returned.
	''' </summary>
	Public Function RemoveEventSink(ByVal sink As PWID.IPACTwareDatabaseEvents) As Boolean Implements IPACTwareDatabase.RemoveEventSink
		Dim ok As Boolean
		Dim db As IPACTwareDescriptor

		ok = False
		Try
			TraceIn()
			db = sink
			Try
				m_CallbackCol.Remove(db.id)
				ok = True
			Catch ex As Exception
			End Try
			ok = True
			TraceOut()

		Catch ex As Exception

			ShowExeption(ex)

		End Try

		RemoveEventSink = ok
	End Function

    Public Function LockData(ByVal srcobj As PWID.IPACTwareDescriptor, ByVal destobj As PWID.IPACTwareDescriptor) As Boolean Implements IPACTwareDatabase.LockData
		Dim ok As Boolean

		ok = False
		Try
			TraceIn()
			TraceOut()

		Catch ex As Exception

			ShowExeption(ex)

		End Try

		LockData = ok
	End Function

	Public Function UnLockData(ByVal srcobj As PWID.IPACTwareDescriptor, ByVal destobj As PWID.IPACTwareDescriptor) As Boolean Implements IPACTwareDatabase.UnLockData
		Dim ok As Boolean

		ok = False
		Try
			TraceIn()
			TraceOut()

		Catch ex As Exception

			ShowExeption(ex)

		End Try

		UnLockData = ok
	End Function

	''' <summary>
	''' Registers an object by its id so that the loader can give it the stored data of the node
	''' with the same id; errors from Add are swallowed.
	''' </summary>
	Public Function AddPersistentObject(ByVal data As IPACTwareDescriptor) As Boolean Implements IPACTwareDatabase.AddPersistentObject
		Dim ok As Boolean

		ok = False
		Try
			TraceIn()
			Try
				m_PersistentCol.Add(data, data.id)
			Catch ex As Exception
			End Try
			ok = True
			TraceOut()

		Catch ex As Exception

			ShowExeption(ex)

		End Try

		AddPersistentObject = ok
	End Function

	''' <summary>
	''' Removes by id; an id that is not present is ignored and the result is still True.
	''' </summary>
	Public Function RemovePersistentObject(ByVal data As IPACTwareDescriptor) As Boolean Implements IPACTwareDatabase.RemovePersistentObject
		Dim ok As Boolean

		ok = False
		Try
			TraceIn()
			Try
                m_PersistentCol.Remove(data.id)
			Catch ex As Exception
			End Try
			ok = True
			TraceOut()

		Catch ex As Exception

			ShowExeption(ex)

		End Try

		RemovePersistentObject = ok
	End Function

	Public Function Initialise(ByVal kernel As IPACTwareKernel) As Boolean Implements IPACTwareDatabaseInt.Initialise
		Dim ok As Boolean

		ok = False
		Try
			TraceIn()
			PACTware = New clsPACTware

			' The language object is built with German defaults and then switched to the kernel's
			' language.
			MainLanguage = New clsLanguage(PACTware, LANGDESFILE, "PWHLPGER.CHM", "GER", "Deutsch", 1031)
			MainLanguage.SetLanguageLcid(kernel.Language, False)

            PWBO = kernel
            ' Each cast fails if the kernel lacks that interface; the exception is caught, so
            ' Initialise returns False.
            PWBO3 = DirectCast(kernel, IPACTwareKernel3)
            PWBOError = DirectCast(kernel, IPACTwareErrorHandler)
            PWBOLog = DirectCast(kernel, IPACTwareLog)
            PWBOInt = DirectCast(kernel, IPACTwareKernelInt)
            ' Registering as an action provider lets the kernel call StartAction, Caption and
            ' CancelAction on this object.
            DirectCast(PWBO, IPACTwareLoadAction).AddActionProvider(Me)
			PWPOUiKernel = PWBO.UserInterface
			PWPOWindowCol = PWBO.UserInterface

			ok = True
			TraceOut()

		Catch ex As Exception

			ShowExeption(ex)

		End Try

		Initialise = ok
	End Function

	''' <summary>
	''' Undoes Initialise and drops the load and save objects; the sink and persistent-object
	''' collections are kept.
	''' </summary>
	Public Sub Terminate() Implements IPACTwareDatabaseInt.Terminate
		Try
			TraceIn()

			If Not PWBO Is Nothing Then DirectCast(PWBO, IPACTwareLoadAction).RemoveActionProvider(Me)
			PWBO = Nothing
			PWBO3 = Nothing
            PWBOError = Nothing
            PWBOLog = Nothing
            PWBOInt = Nothing
			PWPOUiKernel = Nothing
			PWPOWindowCol = Nothing

			m_LoadProject = Nothing
			m_SaveProject = Nothing

			TraceOut()

		Catch ex As Exception

			ShowExeption(ex)

		End Try

	End Sub

	Public Property Language() As Integer Implements IPACTwareDatabaseInt.Language
		Get
			Language = MainLanguage.SelectedLCID
		End Get
		Set(ByVal Value As Integer)
			MainLanguage.SetLanguageLcid(Value, False)
		End Set
	End Property

	Public Function LoadData(ByVal name As String) As Boolean Implements IPACTwareDatabaseInt.LoadData
		Dim dialog As Windows.Forms.OpenFileDialog
		Dim ok As Boolean

		ok = False
		Try
			TraceIn()

			' An empty name opens a dialog that offers both file formats; the chosen name is
			' stored even when the dialog is cancelled, but False is returned.
			If name = "" Then
				dialog = New Windows.Forms.OpenFileDialog
				With dialog
					.Filter = "PACTware 3.x Files (*.PW3)|*.PW3|PACTware 2.0 Files (*.PW)|*.PW"
					If .ShowDialog = Windows.Forms.DialogResult.OK Then
						ok = True
					End If
					m_Filename = .FileName
				End With
			Else
				m_Filename = name
				ok = True
			End If

			TraceOut()

		Catch ex As Exception

			ShowExeption(ex)

		End Try

		LoadData = ok
	End Function

	Public Function SaveData(ByVal name As String) As Boolean Implements IPACTwareDatabaseInt.SaveData
		Dim dialog As Windows.Forms.SaveFileDialog
		Dim filename As String
		Dim ok As Boolean

		ok = False
		Try
			TraceIn()

			' A dialog is shown when no name is given or when the name has the older "PW"
			' extension, because saving only writes the newer format.
			If (name = "") Or (String.Compare(clsFile.GetExtension(name), "PW", True) = 0) Then
				dialog = New Windows.Forms.SaveFileDialog
				With dialog
					.Filter = "PACTware 3.x Dateien (*.PW3)|*.PW3"
					.FilterIndex = 0
					If String.Compare(clsFile.GetExtension(name), "PW", True) = 0 Then
						' Example: "plant.PW" is offered as "plant.PW3".
						.FileName = name & "3"
					End If
					If .ShowDialog = Windows.Forms.DialogResult.OK Then
						ok = True
					End If
					If ok Then
						filename = .FileName
						If String.Compare(clsFile.GetExtension(filename), "PW3", True) <> 0 Then
							' Example: "plant" chosen in the dialog becomes "plant.PW3".
							filename = filename & ".PW3"
						End If
						' Users with a role value at or below maintenance may not overwrite an
						' existing file through the dialog.
						If PWBO.UserRole <= PACTwareEnumUserRole.ID_USER_MAINTENANCE Then
							If clsFile.FileExist(filename) Then
								ShowMessage(704, PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, "")
								ok = False
							End If
						End If
					End If
				End With
			Else
				' A name passed in with any other extension is saved exactly as given, with no
				' dialog.
				filename = name
				ok = True
			End If

			If ok Then
                If m_SaveProject Is Nothing Then m_SaveProject = New clsSaveProject(Me)
                ok = m_SaveProject.SaveProject(filename)
			End If

            TraceOut()

		Catch ex As Exception

			ShowExeption(ex)

		End Try

		SaveData = ok
	End Function

    ''' <summary>
    ''' Writes or replaces one node element in the project file on disk, whose path is the project
    ''' name. The file must exist and have version "2". A parent that is a project node must already
    ''' be in the file; if it is missing, it is saved first by recursion and the file is reloaded.
    ''' The node's attributes and data are then written and the whole file is rewritten.
    ''' </summary>
    Public Function SaveSingleProjectNode(ByVal node As PWID.IPACTwareProjectNode) As Boolean Implements IPACTwareDatabaseInt.SaveSingleProjectNode
        Dim ok As Boolean = False
        Dim xmle As XmlElement
        Dim xmlc As XmlElement
        Dim xmln As XmlElement
        Dim pidv As Object
        Dim pidn As String
        Dim nidn As String
        Dim pidc As IPACTwareProjectNode
        Dim project As String
        Dim ver As String
        Dim xml As clsXml
        Dim writer As XmlTextWriter
        Try
            TraceIn()
            xml = New clsXml
            xml.XmlResolver = Nothing

            If Not node Is Nothing Then
                nidn = node.id
                project = PWBO.Project.Name
                ok = (project <> "")
                If ok Then ok = clsFile.FileExist(project)
                If ok = False Then
                    ' Datei nicht vorhanden,...
                    ShowMessage(703, PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, "")
                Else
                    ' ... Datei vorhanden, öffnen
                    Try
                        xml.Load(project)
                    Catch ex As Exception
                        ShowMessage(702, PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, project & "|" & ex.Message)
                        ok = False
                    End Try
                End If

                If ok Then
                    If ok Then
                        ver = xml.GetInformation(CPROJ_HEAD & "/" & CPROJ_MAIN & "/" & CPROJ_VERSION)
                        ok = (ver = "2")
                    End If
                    If ok = False Then
                        ShowMessage(700, PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, "")
                    End If
                End If

                If ok Then
                    Try
                        xmle = xml.GetFirstElement(CPROJ_HEAD & "/" & CPROJ_NODES)

                        ' Parent aufsuchen
                        pidv = DirectCast(node, IPACTwarePersistentData).ParentNode
                        ' A parent that is not a project node, such as a root, needs no check.
                        If TypeOf (pidv) Is IPACTwareProjectNode Then
                            pidc = DirectCast(pidv, IPACTwareProjectNode)
                        Else
                            pidc = Nothing
                        End If
                        If Not pidc Is Nothing Then

                            pidn = pidc.id
                            xmlc = Nothing
                            xmln = xml.GetFirstChildElement(xmle)
                            While Not xmln Is Nothing
                                If pidn = xml.GetInformation(CPROJ_NODEID, xmln) Then
                                    xmlc = xmln
                                    Exit While
                                End If

                                xmln = xml.GetNextElement(xmln)
                            End While

                            If xmlc Is Nothing Then
                                ' Write parent object
                                ok = SaveSingleProjectNode(pidc)
                                If ok Then
                                    xml.Load(project)
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        ShowMessage(706, PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, ex.Message)
                        ok = False
                        Try
                            writer.Close()
                        Catch
                        End Try
                    End Try
                End If

                If ok Then
                    Try
                        xmle = xml.GetFirstElement(CPROJ_HEAD & "/" & CPROJ_NODES)
                        xmlc = Nothing
                        xmln = xml.GetFirstChildElement(xmle)
                        While Not xmln Is Nothing
                            If nidn = xml.GetInformation(CPROJ_NODEID, xmln) Then
                                xmlc = xmln
                                Exit While
                            End If

                            xmln = xml.GetNextElement(xmln)
                        End While
                        ' A node not yet in the file is appended to the node list; an existing
                        ' element is reused in place.
                        If xmlc Is Nothing Then
                            ' Knoten neu in XML Datei eintragen
                            xmlc = xml.AddElement(xmle, CPROJ_NODE)
                        Else
                            ' Attribut und unterknoten entfernen
                            xmlc.Attributes.RemoveAll()
                            xmln = DirectCast(xmlc.FirstChild, XmlElement)
                            While Not xmln Is Nothing
                                xmlc.RemoveChild(xmln)
                                xmln = DirectCast(xmln.NextSibling, XmlElement)
                            End While
                        End If
                        ' These are the attributes and data element that the version 2 loader
                        ' reads back.
                        xml.AddAttribute(xmlc, CPROJ_NODEID, nidn)
                        xml.AddAttribute(xmlc, CPROJ_NODETYPE, CStr(CType(node, IPACTwareDescriptor).typ))
                        xml.AddAttribute(xmlc, CPROJ_NODEBASETYPE, DirectCast(node.CatalogueObject.DeviceObject, IPACTwareDescriptor).id)
                        xml.AddAttribute(xmlc, CPROJ_PARENTNODE, DirectCast(node, IPACTwarePersistentData).ParentNode.id)

                        xmln = xml.AddElement(xmlc, CPROJ_DATAELEMENT)
                        xml.AddAttribute(xmln, CPROJ_DATAATTRIBUTE, DirectCast(node, IPACTwarePersistentData).GetData())

                        ' A Nothing encoding makes the writer produce UTF-8; the whole document
                        ' replaces the file.
                        writer = New XmlTextWriter(project, Nothing)
                        writer.Formatting = Formatting.Indented
                        writer.Indentation = 2

                        xml.Save(writer)
                        writer.Close()
                    Catch ex As Exception
                        ShowMessage(706, PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, ex.Message)
                        ok = False
                        Try
                            writer.Close()
                        Catch
                        End Try
                    End Try
                End If
            End If

            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        SaveSingleProjectNode = ok
    End Function

    Public Sub CancelAction(ByVal refid As String) Implements IPACTwareAsyncActionProvider.CancelAction
        ' Only a load in progress can be cancelled; refid is not used.
        If Not m_LoadProject Is Nothing Then m_LoadProject.SetCancel()
    End Sub

    Public ReadOnly Property Caption() As String Implements IPACTwareAsyncActionProvider.Caption
        Get
            ' The folder part is cut to its first 12 characters so that the caption stays short,
            ' followed by " ... \" and the file name.
            Caption = MainLanguage.GetString("clsLoadProject", "LoadDatafile", "Lade Datendatei") & " <" & Mid(clsFile.GetPath(m_Filename), 1, 12) & " ... \" & clsFile.StripPath(m_Filename) & ">"
        End Get
    End Property

    Public Function StartAction(ByVal refid As String, ByVal events As IPACTwareAsyncActionEvents) As Boolean Implements IPACTwareAsyncActionProvider.StartAction
        Dim ok As Boolean = False
        Dim fc As Boolean
        Dim ext As String = UCase(clsFile.GetExtension(m_Filename))

        ' The extension check ignores case; "PW" selects the older loader and every other
        ' extension, including an empty one, selects the version 2 loader.
        If ext = "PW" Then
            m_LoadProject = New clsLoadProjectPW2(Me)
        Else
            m_LoadProject = New clsLoadProjectPW3(Me)
        End If

        ' The load runs to completion inside this call.
        ok = m_LoadProject.LoadProject(m_Filename, events, refid)
        ' Clearing the loader after the load means a later CancelAction does nothing.
        m_LoadProject = Nothing
        events.OnEndAction(refid, ok)
        ' The load result goes to the events object; the function itself returns True after every
        ' load.
        StartAction = True
    End Function

	Public Sub New()
		MyBase.New()

		' The collections are created here, so sinks and persistent objects can be registered
		' before Initialise.
		m_CallbackCol = New clsCollection
		m_PersistentCol = New clsCollection

		SetLanguage()
	End Sub

End Class
