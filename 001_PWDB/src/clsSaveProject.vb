Imports System.Xml
Imports PWID
Imports PWUtil3

''' <summary>
''' Saver for whole projects as .PW3 files. It writes every persistent object registered with the
''' database as one node, in the layout clsLoadProjectPW3 reads, then tells the event sinks.
''' </summary>
Friend Class clsSaveProject
	Inherits PWUtil3.clsPWBase

	''' <summary>
	''' These names must match those in clsLoadProjectPW3, which reads the file written here.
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

	Private m_PWDB As clsPWDB

	''' <summary>
	''' Writes the file and, on success, calls OnSaveData(filename) on every database event sink.
	''' Any failure gives message 706 and False; the sinks are then not called.
	''' </summary>
	Friend Function SaveProject(ByVal filename As String) As Boolean
		Dim ok As Boolean = False
		Dim xml As clsXml
		Dim xmlh As XmlElement
		Dim xmle As XmlElement
		Dim xmlc As XmlElement
		Dim xmln As XmlElement
		Dim obj As Object
		Dim pwd As IPACTwarePersistentData
		Dim parent As IPACTwareDescriptor
		Dim node As IPACTwareProjectNode
		Dim writer As XmlTextWriter = Nothing
		Dim i As Integer

		Try
			TraceIn()
			xml = New clsXml
			xml.XmlResolver = Nothing

			xmlh = xml.CreateElement(CPROJ_HEAD)
			xml.AppendChild(xmlh)
			xmle = xml.AddElement(xmlh, CPROJ_MAIN)
			xml.AddAttribute(xmle, CPROJ_VERSION, "2")
			xml.AddAttribute(xmle, CPROJ_CREATORID, DirectCast(m_PWDB, IPACTwareDescriptor).id)
			xml.AddAttribute(xmle, CPROJ_CREATOR, "PWDB")
			xml.AddAttribute(xmle, CPROJ_CREATORVERSION, GetType(clsSaveProject).Assembly.GetName().Version.ToString())

			xmle = xml.AddElement(xmlh, CPROJ_NODES)
			For i = 1 To m_PWDB.PersistentCol.Count
				obj = m_PWDB.PersistentCol.Item(i)
				' Only objects that can give their data are written.
				If TypeOf obj Is IPACTwarePersistentData Then
					pwd = DirectCast(obj, IPACTwarePersistentData)
					xmlc = xml.AddElement(xmle, CPROJ_NODE)
					xml.AddAttribute(xmlc, CPROJ_NODEID, DirectCast(obj, IPACTwareDescriptor).id)
					xml.AddAttribute(xmlc, CPROJ_NODETYPE, CStr(DirectCast(obj, IPACTwareDescriptor).typ))
					If TypeOf obj Is IPACTwareProjectNode Then
						node = DirectCast(obj, IPACTwareProjectNode)
						xml.AddAttribute(xmlc, CPROJ_NODEBASETYPE, DirectCast(node.CatalogueObject.DeviceObject, IPACTwareDescriptor).id)
						xml.AddAttribute(xmlc, CPROJ_NODECAPTION, node.Caption)
					End If
					' The loader reads only nodes with a parent id; an object without a parent
					' names the kernel, as plant nodes do.
					parent = pwd.ParentNode
					If parent Is Nothing Then parent = DirectCast(PWBO, IPACTwareDescriptor)
					xml.AddAttribute(xmlc, CPROJ_PARENTNODE, parent.id)

					xmln = xml.AddElement(xmlc, CPROJ_DATAELEMENT)
					xml.AddAttribute(xmln, CPROJ_DATAATTRIBUTE, pwd.GetData())
				End If
			Next

			' Written like a single node save: the whole document, indented by two spaces.
			writer = New XmlTextWriter(filename, Nothing)
			writer.Formatting = Formatting.Indented
			writer.Indentation = 2
			xml.Save(writer)
			writer.Close()
			ok = True

			For i = 1 To m_PWDB.CallbackCol.Count
				DirectCast(m_PWDB.CallbackCol.Item(i), IPACTwareDatabaseEvents).OnSaveData(filename)
			Next

			TraceOut()
		Catch ex As Exception
			ShowMessage(706, PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, ex.Message)
			ok = False
			Try
				If Not writer Is Nothing Then writer.Close()
			Catch
			End Try
		End Try

		SaveProject = ok
	End Function

	Public Sub New(ByVal pwdb As IPACTwareDatabase)
		MyBase.New()
		m_PWDB = CType(pwdb, clsPWDB)
	End Sub

End Class
