' Represents one node of the plant tree and saves it as ResX XML. GetData writes the version, id,
' dates, caption, icon, the ids of the project node, parent and previous sibling, and numbered
' DataIdN/DataN pairs. SetData reads them back after rejecting any entry that is not plain text or
' a byte array. Links loaded by SetData stay as ids until the Parent, Previous or ProjectNode
' getter first resolves them through the plant or the project. Other components store data strings
' per descriptor id and register event sinks, which are told about caption, icon, project node and
' change-flag changes. Every change marks the node and then the plant as changed, and GetData
' clears the node's flag again.
Imports System.ComponentModel
Imports System.Resources
Imports System.IO
Imports PWID


Public Class clsPlantNode
    Inherits PWUtil3.clsPWBase
    Implements IPACTwarePlantNode3, IPACTwarePersistentData

    ''' <summary>
    ''' Format version written by GetData. SetData keeps the stored value in m_DataVersion, and a
    ''' value of "1" or "2" makes the Previous getter rewrite the loaded previous link.
    ''' </summary>
    Private Const CAKTVERSION As String = "3"
    ''' <summary>
    ''' Keys of the ResX entries. DataId and Data get a running number appended, so the first pair
    ''' is stored as DataId1 and Data1.
    ''' </summary>
    Private Const CNODE_VERSION As String = "Version"
    Private Const CNODE_ID As String = "Id"
    Private Const CNODE_PROJECTNODE As String = "ProjectNode"
    Private Const CNODE_DATAID As String = "DataId"
    Private Const CNODE_DATA As String = "Data"
    Private Const CNODE_CREATIONDATE As String = "CreationDate"
    Private Const CNODE_CHANGEDATE As String = "ChangeDate"
    Private Const CNODE_CAPTION As String = "Caption"
    Private Const CNODE_ICON As String = "Icon"
    Private Const CNODE_PARENT As String = "Parent"
    Private Const CNODE_PREVIOUS As String = "Previous"

    'Actaware entries
    Private m_Id As String = ""
    Private m_ProjectNode As IPACTwareProjectNode
    ''' <summary>
    ''' Id read by SetData and not yet resolved. The ProjectNode getter looks it up once and then
    ''' clears it, even when the lookup returns Nothing. m_ParentId and m_PreviousId follow the same
    ''' rule with the Parent and Previous getters.
    ''' </summary>
    Private m_ProjectNodeId As String
    Private m_ChildNodeCol As clsPlantNodeCollection
    Private m_ParentId As String = ""
    Private m_PreviousId As String = ""
    Private m_Parent As IPACTwarePlantNode3
    Private m_Previous As IPACTwarePlantNode3
    ''' <summary>
    ''' Persistent data strings of other components, held as clsDataSet entries keyed by the owner's
    ''' descriptor id. GetData writes them in collection order, starting at 1.
    ''' </summary>
    Private m_PersDataCol As PWUtil3.clsCollection
    ''' <summary>
    ''' Registered event sinks keyed by their descriptor id, walked from 1 to Count whenever a
    ''' notification is sent.
    ''' </summary>
    Private m_CallbackCol As PWUtil3.clsCollection
    'Program entries
    Private m_Changed As Boolean = False
    ''' <summary>
    ''' Stamped with Now by SetChangeFlag on every real flip of the flag, in either direction, and
    ''' restored from the stored data by SetData.
    ''' </summary>
    Private m_ChangeDate As Date
    Private m_CreationDate As Date
    'Node entries
    Private m_Icon As System.Drawing.Icon = Nothing
    Private m_Caption As String = ""
    'Versiondata
    Private m_DataVersion As String = CAKTVERSION
    '---------------------------- Helper functions ------------------------
    Function GetEntry(ByVal resxml As System.Resources.ResXResourceReader, ByVal key As String, Optional ByVal defval As Object = Nothing) As Object
        ' Scans all entries on every lookup and returns the value of the first entry whose key
        ' matches, otherwise defval. SetData relies on the Nothing default to find the end of the
        ' numbered data entries.
        Dim imenum As IDictionaryEnumerator = resxml.GetEnumerator
        Do While imenum.MoveNext
            Dim res As DictionaryEntry = CType(imenum.Current, DictionaryEntry)
            If res.Key = key Then
                Return res.Value
            End If
        Loop
        Return defval
    End Function
    ''' <summary>
    ''' Returns True when any element carries a mimetype other than the byte-array one, or a data
    ''' entry without mimetype names a type that IsPlainValueType refuses. Plain string entries
    ''' have no mimetype and byte arrays pass. DTDs are ignored and no resolver is set, so only
    ''' the given text is read. Malformed XML throws from Read, and SetData's catch reports it.
    ''' </summary>
    Private Shared Function ContainsSerializedObjects(ByVal data As String) As Boolean
        Dim settings As New System.Xml.XmlReaderSettings()
        settings.DtdProcessing = System.Xml.DtdProcessing.Ignore
        settings.XmlResolver = Nothing
        ' The string is turned into UTF-8 bytes the same way SetData feeds ResXResourceReader, so
        ' the check and the load read the same bytes.
        Using reader As System.Xml.XmlReader = System.Xml.XmlReader.Create(New MemoryStream(System.Text.UTF8Encoding.UTF8.GetBytes(data)), settings)
            Do While reader.Read()
                If reader.NodeType = System.Xml.XmlNodeType.Element Then
                    Dim mimeType As String = reader.GetAttribute("mimetype")
                    If Not String.IsNullOrEmpty(mimeType) AndAlso mimeType <> ResXResourceWriter.ByteArraySerializedObjectMimeType Then
                        Return True
                    End If
                    ' Example: a data element named Caption with no type attribute passes. One
                    ' with type System.Int32 and no mimetype is refused, because that type is not
                    ' in IsPlainValueType's list.
                    If (reader.LocalName = "data" OrElse reader.LocalName = "metadata") AndAlso String.IsNullOrEmpty(mimeType) AndAlso Not IsPlainValueType(reader.GetAttribute("type")) Then
                        Return True
                    End If
                End If
            Loop
        End Using
        Return False
    End Function
    ''' <summary>
    ''' True for no type, or one that GetData writes as plain text: text, the dates, and the null
    ''' reference of a node without icon.
    ''' </summary>
    Private Shared Function IsPlainValueType(ByVal typeName As String) As Boolean
        If typeName Is Nothing Then Return True
        ' Only the part before the first comma counts, so "System.String, mscorlib" compares as
        ' "System.String".
        Dim baseName As String = typeName.Split(","c)(0).Trim()
        Return baseName = "System.String" OrElse baseName = "System.DateTime" OrElse baseName = "System.Resources.ResXNullRef"
    End Function
    ''' <summary>
    ''' Acts only when the flag actually flips. It stamps m_ChangeDate, then tells each sink through
    ''' OnChanged inside its own Try, so one failing sink neither stops the others nor reaches the
    ''' caller. When the flag turns True it also marks the whole plant changed. Clearing the node's
    ''' flag leaves the plant's flag as it is.
    ''' </summary>
    Private Sub SetChangeFlag(ByVal flag As Boolean)
        'Check for change
        If (m_Changed = flag) Then Exit Sub
        'Seth change
        m_Changed = flag
        ' The stamp is also taken when the flag is cleared, so GetData's reset moves ChangeDate
        ' past the value it has just written, if the node was marked changed.
        m_ChangeDate = Now()
        'Call callbacks
        Dim i As Integer
        Dim cb As IPACTwarePlantNodeEvents3
        Dim ex As Exception
        For i = 1 To m_CallbackCol.Count
            cb = CType(m_CallbackCol.Item(i), IPACTwarePlantNodeEvents3)
            Try
                cb.OnChanged(Me, m_Changed)
            Catch ex
                ShowData(PROT_ERROR, "Error in callback IPACTwarePlantNodeEvents3->OnChange. Error: " & ex.Message)
            End Try
        Next
        ' PlantChanged
        If flag = True Then
            CType(PWBO3.Plant, clsPlant).SetChangeFlag(True)
        End If
    End Sub
    '-------------------- functions for parent or previous node -----------------------

    Public Function IsParent(node As IPACTwarePlantNode3) As Boolean
        'Declarations
        Dim MyParent As IPACTwarePlantNode3

        'Check all parents
        IsParent = False ' Assyme false
        ' Walks the ancestor chain through the Parent getter, so pending parent ids are resolved
        ' on the way. The node itself does not count, and a node without a parent returns False.
        MyParent = Me.Parent
        Do Until MyParent Is Nothing
            If MyParent Is node Then
                IsParent = True
                Exit Do
            Else
                MyParent = MyParent.Parent
            End If
        Loop
    End Function

    ''' <summary>
    ''' Only stores the reference. Nothing is resolved, no sink is notified and the node is not
    ''' marked changed.
    ''' </summary>
    Public Sub SetPrevious(previous As IPACTwarePlantNode3)
        'If previous is not nothing then
        If Not previous Is Nothing Then
            If Not previous.Previous Is Me Then
            Else
            End If
        End If
        'Seth
        m_Previous = previous
    End Sub

    ''' <summary>
    ''' No child collection is updated here. AddChild and RemoveChild on the parent do that
    ''' separately.
    ''' </summary>
    Public Sub SetParent(parent As IPACTwarePlantNode3)
        m_Parent = parent
    End Sub

    Public Sub AddChild(node As PWID.IPACTwarePlantNode3)
        ' Does nothing once Dispose has cleared the collection. The child is keyed by its
        ' descriptor id, so it has to implement IPACTwareDescriptor.
        If Not m_ChildNodeCol Is Nothing Then
            m_ChildNodeCol.Add(node)
        End If
    End Sub
    Public Sub RemoveChild(node As IPACTwarePlantNode3) 'Change Collection
        If Not m_ChildNodeCol Is Nothing Then
            m_ChildNodeCol.Remove(node)
        End If
    End Sub

    '--------------------------IPACTwareDescriptor members-------------------------
    Public Overloads Overrides ReadOnly Property IPACTwareDescriptor_typ() As PACTwareEnumObjectTyp
        Get
            Return PACTwareEnumObjectTyp.ID_PLANTVIEWNODE
        End Get
    End Property
    Public Overloads Overrides ReadOnly Property IPACTwareDescriptor_id() As String
        Get
            ' The id is fixed on first read. SetData may set it from stored data before that;
            ' otherwise the base class supplies it, and it is kept from then on.
            If m_Id = "" Then
                m_Id = MyBase.IPACTwareDescriptor_id
            End If
            Return m_Id
        End Get
    End Property
    '--------------------------IPACTwarePlantNode members---------------------------
    Public ReadOnly Property Children() As IPACTwarePlantNodeCollection3 Implements IPACTwarePlantNode3.Children
        Get
            ' Returns Nothing after Dispose.
            Return m_ChildNodeCol
        End Get
    End Property
    Public ReadOnly Property CreationDate() As Date Implements IPACTwarePlantNode3.CreationDate
        Get
            Return m_CreationDate
        End Get
    End Property
    Public ReadOnly Property Changed() As Boolean Implements IPACTwarePlantNode3.Changed
        Get
            Return m_Changed
        End Get
    End Property
    Public ReadOnly Property ChangeDate() As Date Implements IPACTwarePlantNode3.ChangeDate
        Get
            Return m_ChangeDate
        End Get
    End Property
    Public Function GetPersistentData(ByVal Descriptor As PWID.IPACTwareDescriptor) As String Implements PWID.IPACTwarePlantNode3.GetPersistentData
        'Declarations
        Dim data As String = ""

        Try
            'Check method entry
            TraceIn()
            'Reactivate object
            Dim d As clsDataSet = Nothing
            Try
                ' A missing entry ends up as an empty string, because the failed lookup is
                ' swallowed. The key is the caller's descriptor id, the same one SetPersistentData
                ' used.
                d = CType(m_PersDataCol.Item(Descriptor.id), clsDataSet)
            Catch
                ' Do nothing
            End Try
            If Not d Is Nothing Then
                data = CStr(d.Data)
            End If
            'Check method exit
            TraceOut()
        Catch ex As Exception
            'Show exception 
            ShowExeption(ex)
        End Try
        Return data
    End Function
    Public ReadOnly Property ParentNode() As IPACTwareDescriptor Implements PWID.IPACTwarePersistentData.ParentNode
        Get
            If m_Parent Is Nothing Then
                Return CType(PWBO, IPACTwareDescriptor)
            Else
                Return CType(m_Parent, IPACTwareDescriptor)
            End If
        End Get
    End Property
    Public Function GetPrintStream(ByVal type As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements PWID.IPACTwarePlantNode3.GetPrintStream
        'Declarations
        Dim data As String = ""

        Try
            'Check method entry
            TraceIn()
            'Check method exit
            TraceOut()
        Catch ex As Exception
            'Show exception 
            ShowExeption(ex)
        End Try
        Return data
    End Function
    ''' <summary>
    ''' Returns False without storing anything once the node is disposed. Otherwise any earlier
    ''' string of the same descriptor is replaced, and the node and plant are marked changed.
    ''' </summary>
    Public Function SetPersistentData(ByVal Descriptor As PWID.IPACTwareDescriptor, ByVal data As String) As Boolean Implements PWID.IPACTwarePlantNode3.SetPersistentData
        'Declarations
        Dim ret As Boolean = False

        Try
            'Check method entry
            TraceIn()
            'Check if node si diposed
            If Not IsDisposed Then
                'Remove from collection if 
                Try
                    ' Removing first turns the Add below into a replace. The error when nothing is
                    ' stored under this id yet is ignored.
                    m_PersDataCol.Remove(Descriptor.id)
                Catch ex As Exception
                    'Nothing yet
                End Try
                'Set data
                Dim d As New clsDataSet(Descriptor.id, data)
                m_PersDataCol.Add(d, Descriptor.id)
                'Set changeflag
                SetChangeFlag(True)
                'Set return value
                ret = True
            End If
            'Check method exit
            TraceOut()
        Catch ex As Exception
            'Show exception 
            ShowExeption(ex)
        End Try
        Return ret
    End Function

    Public Function AddEventSink(ByVal sink As PWID.IPACTwarePlantNodeEvents3) As Boolean Implements PWID.IPACTwarePlantNode3.AddEventSink
        'Declarations
        Dim ret As Boolean = True

        Try
            'Iniation
            TraceIn()
            ' The sink is keyed by its descriptor id. A second sink with the same id is refused
            ' with ret False and an error message, whether the collection signals this by
            ' returning False or by throwing.
            Dim desc As IPACTwareDescriptor = CType(sink, IPACTwareDescriptor)
            Try
                ret = m_CallbackCol.Add(sink, desc.id)
            Catch ex As Exception
                ret = False
            End Try
            If ret = False Then
                ShowData(PROT_ERROR, "Eventsink already defined! (" & desc.id & ")")
            End If
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return ret
    End Function
    Public Function RemoveEventSink(ByVal sink As PWID.IPACTwarePlantNodeEvents3) As Boolean Implements PWID.IPACTwarePlantNode3.RemoveEventSink
        'Declarations
        Dim ret As Boolean = False

        Try
            'Iniation
            TraceIn()
            'test if project is disposed then return true
            If Me.IsDisposed = True Then
                ' After Dispose the sink collection is gone, so removal is reported as done.
                ret = True
            Else
                Dim desc As IPACTwareDescriptor = CType(sink, IPACTwareDescriptor)
                Try
                    ' An unknown id makes Remove fail and leaves the result False.
                    m_CallbackCol.Remove(desc.id)
                    ret = True
                Catch ex As Exception
                    ' nothing to do here
                End Try
            End If
            ' exit sub
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return ret
    End Function

    Public Property Previous() As IPACTwarePlantNode3 Implements IPACTwarePlantNode3.Previous
        Get
            ' Resolves the stored id once through the plant and clears it, so a node that is not
            ' found is not looked up again.
            If m_Previous Is Nothing And Not m_PreviousId = "" Then
                m_Previous = PWBO3.Plant.GetPlantNode(m_PreviousId)
                m_PreviousId = ""
                'Version 0.1 changed Parent and previous
                If (m_DataVersion = "1" Or m_DataVersion = "2") Then
                    ' Data of format 1 or 2 is corrected here, but only when m_Parent is already
                    ' set, either by assignment or by an earlier Parent read. A previous equal to
                    ' the parent becomes Nothing. A previous that is not among the parent's
                    ' children is replaced by its own parent. Example: parent P has children A and
                    ' B, and the stored previous is C, a child of A; C is not found among P's
                    ' children, so Previous becomes A.
                    If Not m_Previous Is Nothing And Not m_Parent Is Nothing Then
                        Dim plncol As IPACTwarePlantNodeCollection3
                        Dim found As Boolean = False
                        If m_Previous Is Parent Then
                            m_Previous = Nothing
                        ElseIf Not Parent Is Nothing Then
                            'Search in parent children
                            plncol = m_Parent.Children
                            If Not plncol Is Nothing Then
                                found = False
                                Dim i As Integer
                                For i = 1 To plncol.Count
                                    If plncol.Item(i) Is m_Previous Then
                                        found = True
                                        Exit For
                                    End If
                                Next
                                If found = False Then
                                    m_Previous = m_Previous.Parent
                                End If
                            End If
                        ElseIf Not m_Previous.Parent Is Nothing Then
                            Do While Not m_Previous.Parent Is Nothing
                                m_Previous = m_Previous.Parent
                            Loop
                        End If
                    End If
                End If
            End If
            Return m_Previous
        End Get
        Set(ByVal Value As IPACTwarePlantNode3)
            ' Sets the link without notifying sinks or marking the node changed.
            m_Previous = Value
        End Set
    End Property
    Public Property Parent() As IPACTwarePlantNode3 Implements IPACTwarePlantNode3.Parent
        Get
            ' Same one-shot lookup as Previous: the id is cleared even if GetPlantNode finds
            ' nothing.
            If m_Parent Is Nothing And Not m_ParentId = "" Then
                m_Parent = PWBO3.Plant.GetPlantNode(m_ParentId)
                m_ParentId = ""
            End If
            Return m_Parent
        End Get
        Set(ByVal Value As IPACTwarePlantNode3)
            'Set new parent
            m_Parent = Value
        End Set
    End Property

    Public Property Icon() As System.Drawing.Icon Implements IPACTwarePlantNode3.Icon
        Get
            Return m_Icon
        End Get
        Set(ByVal Value As System.Drawing.Icon)
            'Check if change
            If Not m_Icon Is Value Then
                'Set it
                m_Icon = Value
                'Call callbacks
                Dim i As Integer
                ' Sinks are called before the change flag is set, with no catch around each call.
                ' An exception from OnIcon therefore skips the remaining sinks and SetChangeFlag,
                ' and reaches the caller.
                Dim cb As IPACTwarePlantNodeEvents3
                For i = 1 To m_CallbackCol.Count
                    cb = CType(m_CallbackCol.Item(i), IPACTwarePlantNodeEvents3)
                    cb.OnIcon(Me, m_Icon)
                Next
                'Set changeflag
                SetChangeFlag(True)
            End If
        End Set
    End Property
    Public Property Caption() As String Implements IPACTwarePlantNode3.Caption
        Get
            Return m_Caption
        End Get
        Set(ByVal Value As String)
            ' The comparison is by string value. A sink that throws in OnCaption stops the loop
            ' before SetChangeFlag, and the outer catch reports the exception instead of passing
            ' it on.
            Try
                'Check method entry
                TraceIn()
                'Check if change
                If Not m_Caption = Value Then
                    'Set it
                    m_Caption = Value
                    'Call callbacks
                    Dim i As Integer
                    Dim cb As IPACTwarePlantNodeEvents3
                    For i = 1 To m_CallbackCol.Count
                        cb = CType(m_CallbackCol.Item(i), IPACTwarePlantNodeEvents3)
                        cb.OnCaption(Me, m_Caption)
                    Next
                    'Set changeflag
                    SetChangeFlag(True)
                End If
                'Check method exit
                TraceOut()
            Catch ex As Exception
                'Show exception 
                ShowExeption(ex)
            End Try
        End Set
    End Property

    Public Property ProjectNode() As IPACTwareProjectNode Implements IPACTwarePlantNode3.ProjectNode
        Get
            ' The id is resolved through the project, not the plant as for Parent and Previous,
            ' and is cleared after the single lookup.
            If m_ProjectNode Is Nothing And Not m_ProjectNodeId = "" Then
                m_ProjectNode = PWBO.Project.GetProjectNode(m_ProjectNodeId)
                m_ProjectNodeId = ""
            End If
            Return m_ProjectNode
        End Get
        Set(ByVal Value As IPACTwareProjectNode)
            Try
                'Check method entry
                TraceIn()
                'Check if the same, too
                If Not m_ProjectNode Is Value Then
                    'Set new value
                    m_ProjectNode = Value
                    'Call callbacks
                    Dim i As Integer
                    Dim cb As IPACTwarePlantNodeEvents3
                    For i = 1 To m_CallbackCol.Count
                        cb = CType(m_CallbackCol.Item(i), IPACTwarePlantNodeEvents3)
                        cb.OnProjectNode(Me, m_ProjectNode)
                    Next
                    'Set changeflag
                    SetChangeFlag(True)
                End If
                'Check method exit
                TraceOut()
            Catch ex As Exception
                'Show exception 
                ShowExeption(ex)
            End Try
        End Set
    End Property

    '----------------------IPACTwarePersistentData----------------------------
    'PWID.IPACTwarePersistentData
    Private ReadOnly Property Changed1() As Boolean Implements PWID.IPACTwarePersistentData.Changed
        Get
            ' Same flag as Changed, exposed separately for IPACTwarePersistentData.
            Return m_Changed
        End Get
    End Property
    Public Function GetData() As String Implements PWID.IPACTwarePersistentData.GetData
        Dim ret As String = ""

        Try
            'Check method entry
            TraceIn()
            Dim d As clsDataSet
            Dim idx As Long
            'Get data as Blob
            Dim ms As New MemoryStream
            Dim reswriter As New Resources.ResXResourceWriter(ms)
            'Set new version
            m_DataVersion = CAKTVERSION
            reswriter.AddResource(CNODE_VERSION, CAKTVERSION)
            'Set id
            reswriter.AddResource(CNODE_ID, CType(Me, PWID.IPACTwareDescriptor).id)
            'Set all misc data
            reswriter.AddResource(CNODE_CHANGEDATE, m_ChangeDate)
            reswriter.AddResource(CNODE_CREATIONDATE, m_CreationDate)
            reswriter.AddResource(CNODE_CAPTION, m_Caption)
            ' A node without an icon writes a null reference, which IsPlainValueType lets through
            ' on load.
            reswriter.AddResource(CNODE_ICON, m_Icon)
            'Set misc ids
            If m_ProjectNode Is Nothing Then
                reswriter.AddResource(CNODE_PROJECTNODE, "")
            Else
                reswriter.AddResource(CNODE_PROJECTNODE, CType(m_ProjectNode, PWID.IPACTwareDescriptor).id)
            End If
            ' Links are written from the fields. A missing link is stored as an empty string,
            ' which SetData reads back as no pending id.
            If m_Parent Is Nothing Then
                reswriter.AddResource(CNODE_PARENT, "")
            Else
                reswriter.AddResource(CNODE_PARENT, CType(m_Parent, PWID.IPACTwareDescriptor).id)
            End If
            If m_Previous Is Nothing Then
                reswriter.AddResource(CNODE_PREVIOUS, "")
            Else
                reswriter.AddResource(CNODE_PREVIOUS, CType(m_Previous, PWID.IPACTwareDescriptor).id)
            End If
            'Set persdata
            For idx = 1 To m_PersDataCol.Count
                d = CType(m_PersDataCol.Item(idx), clsDataSet)
                ' Str puts a leading space before positive numbers, so Trim is needed: Str(2)
                ' gives " 2", and the keys become DataId2 and Data2.
                reswriter.AddResource(CNODE_DATAID & Trim(Str(idx)), d.Key)
                reswriter.AddResource(CNODE_DATA & Trim(Str(idx)), d.Data)
            Next
            'Close writer and get content
            reswriter.Close()
            'Set new changeflag
            SetChangeFlag(False)
            ' Read only after Close, which writes the pending XML into ms. ToArray still works on
            ' the closed stream.
            ret = System.Text.Encoding.UTF8.GetString(ms.ToArray)
            'Check method exit
            TraceOut()
        Catch ex As Exception
            'Show exception 
            ShowExeption(ex)
        End Try
        Return ret
    End Function

    Public Sub SetData(ByVal data As String) Implements PWID.IPACTwarePersistentData.SetData
        Try
            'Check method entry
            TraceIn()
            'Accept only entries that are stored as text or byte arrays
            If ContainsSerializedObjects(data) Then
                ' Checked before the reader is built, so rejected data changes no field of the
                ' node. The exception is reported by the catch below.
                Throw New InvalidDataException("Plant node data contains unsupported serialized entries.")
            End If
            'Make datastream
            Dim ms As New MemoryStream(System.Text.UTF8Encoding.UTF8.GetBytes(data))
            'Add data and close reader
            Dim resxml As ResXResourceReader = New ResXResourceReader(ms)
            'Transform XMLdata
            m_DataVersion = CType(GetEntry(resxml, CNODE_VERSION, ""), String)
            ' Missing dates keep their current values, while missing text entries fall back to
            ' empty strings.
            m_CreationDate = CType(GetEntry(resxml, CNODE_CREATIONDATE, m_CreationDate), Date)
            m_ChangeDate = CType(GetEntry(resxml, CNODE_CHANGEDATE, m_ChangeDate), Date)
            m_Caption = CType(GetEntry(resxml, CNODE_CAPTION, ""), String)
            m_ParentId = CType(GetEntry(resxml, CNODE_PARENT, ""), String)
            m_PreviousId = CType(GetEntry(resxml, CNODE_PREVIOUS, ""), String)
            m_ProjectNodeId = CType(GetEntry(resxml, CNODE_PROJECTNODE, ""), String)
            m_Icon = CType(GetEntry(resxml, CNODE_ICON, Nothing), System.Drawing.Icon)
            ' The stored id replaces m_Id, so IPACTwareDescriptor_id returns the saved id from now
            ' on. Data without an Id entry leaves m_Id empty, and the next read takes the base id
            ' again.
            m_Id = CType(GetEntry(resxml, CNODE_ID, ""), String)
            'Create internal data collection
            m_PersDataCol = New PWUtil3.clsCollection
            Dim id As String
            Dim persData As String
            Dim idx As Long = 1
            'Create all persitent data
            Do
                ' Numbering must be contiguous, because reading stops at the first missing DataId.
                ' With DataId1, DataId2 and DataId4, only the first two entries are loaded. A
                ' DataId without a matching Data entry gets an empty string.
                id = CType(GetEntry(resxml, CNODE_DATAID & Trim(Str(idx))), String)
                If id Is Nothing Then Exit Do
                persData = CType(GetEntry(resxml, CNODE_DATA & Trim(Str(idx)), ""), String)
                m_PersDataCol.Add(New clsDataSet(id, persData), id)
                idx += 1
            Loop
            'Force a reload
            PWDB.RemovePersistentObject(CType(Me, PWID.IPACTwareDescriptor))
            ' Re-registers the node with PWDB after its id has been replaced.
            PWDB.AddPersistentObject(CType(Me, PWID.IPACTwareDescriptor))
            'Set changeflag
            m_Changed = False
            'Check method exit
            TraceOut()
        Catch ex As Exception
            'Show exception 
            ShowExeption(ex)
        End Try
    End Sub

    Public Function LockData() As Boolean Implements PWID.IPACTwarePersistentData.LockData
        ' Always reports the lock as granted.
        Return True
    End Function

    Public Function UnlockData() As Boolean Implements PWID.IPACTwarePersistentData.UnlockData
        Return Nothing
    End Function

    '---------------------------Class members---------------------------
    Public Sub New()
        'Create internal eventsink handler
        m_CallbackCol = New PWUtil3.clsCollection
        'Create internal data collection
        m_PersDataCol = New PWUtil3.clsCollection()
        ' Create Child Collection
        m_ChildNodeCol = New clsPlantNodeCollection
        'Change state
        m_ChangeDate = Now()
        m_CreationDate = Now()
        ' A fresh empty node counts as unchanged. It is registered with PWDB only when SetData
        ' loads data into it.
        m_Changed = False
    End Sub

    ''' <summary>
    ''' Builds a complete new node. It is marked changed directly, without SetChangeFlag, so no sink
    ''' and no plant flag is touched, and it is registered with PWDB. The parent's Children is not
    ''' updated here.
    ''' </summary>
    Public Sub New(ByVal parent As IPACTwarePlantNode3, ByVal previous As IPACTwarePlantNode3, _
                    ByVal caption As String, ByVal icon As System.Drawing.Icon, ByVal projnode As IPACTwareProjectNode)
        'Create internal eventsink handler
        m_CallbackCol = New PWUtil3.clsCollection
        'Create internal data collection
        m_PersDataCol = New PWUtil3.clsCollection()
        ' Create Child Collection
        m_ChildNodeCol = New clsPlantNodeCollection
        'Set parent, previous and positiondata
        m_Parent = parent
        m_Previous = previous
        m_Caption = caption
        m_Icon = icon
        m_ProjectNode = projnode

        'Change state
        m_ChangeDate = Now()
        m_CreationDate = Now()
        m_Changed = True
        'Add node to persdb
        PWDB.AddPersistentObject(CType(Me, IPACTwareDescriptor))
    End Sub

    '-----------------------------------IDisposable methods-----------------------------
    Protected Overloads Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        'Declarations
        Dim ret As Boolean = False

        ' Only a disposing call removes the node from PWDB. If that removal fails, the references
        ' are kept and False is returned.
        If disposing Then
            'Remove object from cache
            Try
                PWDB.RemovePersistentObject(CType(Me, PWID.IPACTwareDescriptor))
                ret = True
            Catch ex As Exception
                'Show error
                ShowExeption(ex)
            End Try
        Else
            ret = True
        End If
        'Cleanup
        If ret = True Then
            ' AddChild, RemoveChild and RemoveEventSink test for this cleared state and skip their
            ' work.
            m_CallbackCol = Nothing
            m_ChildNodeCol = Nothing
            m_PersDataCol = Nothing
            m_Parent = Nothing
            m_Previous = Nothing
            m_ProjectNode = Nothing
        End If
        Return ret
    End Function

    Public Delegate Sub AddProjectNodeDelegate(ByVal refid As String, ByVal node As IPACTwareProjectNode)
    Public Delegate Sub RemoveProjectNodeDelegate(ByVal refid As String, ByVal node As IPACTwareProjectNode)

End Class
