' Holds a detached copy of a project node for the clipboard. The constructor reads the caption,
' tag name, type, icon, comment, visibility, catalogue node and persistent data from a live node.
' It gives the copy a fresh GUID and sets both dates, then links the copy under an optional
' clipboard parent. Passing a parent copy into each child's constructor makes the child call that
' parent's OnAddChild, so a copied subtree is built top down with both directions linked. Many
' interface members return fixed values without using this state. Terminate and Dispose drop the
' collection references that tie the copies together.
Option Strict Off
Option Explicit On
Imports PWID
Imports PWUtil3
Public Class clsProjectNodeClipboard 
    Inherits clsPWBase
    Implements PWID.IPACTwareProjectNode, _
                PWID.IPACTwarePersistentData, _
                PWID.IPACTwareProjectNodeTopology


    Private m_Caption As String
    ''' <summary>
    ''' Filled only through OnAddChild and emptied through OnRemoveChild; entries are keyed by each
    ''' child's descriptor id.
    ''' </summary>
    Private m_ChildsCol As clsProjectNodeCollection
    ''' <summary>
    ''' Holds at most the one clipboard parent given to the constructor; ParentNode reads its first
    ''' item.
    ''' </summary>
    Private m_ParentsCol As PWID.IPACTwareProjectNodeCollection
    Private m_Icon As System.Drawing.Icon
    Private m_CatalogueNode As PWID.IPACTwareCatalogueNode
    ''' <summary>
    ''' Event sinks keyed by their descriptor id, filled by AddEventSink and emptied by
    ''' RemoveEventSink.
    ''' </summary>
    Private m_CallbackCol As New clsCollection '- of PACTwareCallbackStruct
    Private m_CallbackIntCol As New clsCollection
    Private m_Tagname As String
    Private m_Typ As PWID.PACTwareEnumProjectNodeTyp
    ''' <summary>
    ''' Persistent data captured once in the constructor; GetData returns it as is, and SetData
    ''' leaves it unchanged.
    ''' </summary>
    Private m_Persdata As String
    ''' <summary>
    ''' Set to a new GUID in the constructor; the id getter falls back to the base id only while
    ''' this is still empty.
    ''' </summary>
    Private m_Id As String
    Private m_CreationDate As Date
    Private m_ChangeDate As Date
    Private m_Comment As String
    Private m_VisibleFlag As Boolean

    '****************************************************************** 
    '                   CALLBACKfunctions
    '****************************************************************** 
    Friend Sub Terminate()

        ' Drops both links so parent and child copies stop referencing each other; Parents and
        ' Childs then return Nothing, and ParentNode relies on m_ParentsCol, so it is only
        ' meaningful before this call.
        m_ParentsCol = Nothing
        m_ChildsCol = Nothing

    End Sub

    Public Overrides ReadOnly Property IPACTwareDescriptor_id() As String
        Get
            ' The id is fixed on first read and reused afterwards, so collections keyed by it stay
            ' consistent.
            If m_Id = "" Then
                m_Id = MyBase.IPACTwareDescriptor_id
            End If
            Return m_Id
        End Get
    End Property

    Public Overrides ReadOnly Property IPACTwareDescriptor_typ() As PWID.PACTwareEnumObjectTyp
        Get
            ' Reports the project node type whatever kind of node the source was.
            Return PACTwareEnumObjectTyp.ID_PWPROJECTNODE
        End Get
    End Property

    Public Function AddEventSink(ByVal sink As PWID.IPACTwareProjectNodeEvents) As Boolean Implements PWID.IPACTwareProjectNode.AddEventSink
        Dim ret As Boolean = False
        Try
            TraceIn()

            'Falls den Callback bereits vorliegt: append the callback
            'Add(Object, Key, [Before], [After])
            Dim sinkdescriptor As PWID.IPACTwareDescriptor = CType(sink, PWID.IPACTwareDescriptor)
            Try
                ' The sink must also implement IPACTwareDescriptor, because its id is the
                ' collection key; an exception inside Add is reported as False rather than raised.
                ret = m_CallbackCol.Add(sink, sinkdescriptor.id)
            Catch ex As Exception
                ret = False
            End Try

            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return ret
    End Function
    Public Function RemoveEventSink(ByVal sink As PWID.IPACTwareProjectNodeEvents) As Boolean Implements PWID.IPACTwareProjectNode.RemoveEventSink
        Dim ret As Boolean = False
        Try
            TraceIn()

            Dim sinkdescriptor As PWID.IPACTwareDescriptor = CType(sink, PWID.IPACTwareDescriptor)
            Try
                ' Removes by the same descriptor id AddEventSink used, so any object reporting
                ' that id removes the entry; an exception gives False.
                ret = m_CallbackCol.Remove(sinkdescriptor.id)
            Catch ex As Exception
                ret = False
            End Try

            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return ret
    End Function
    Public Function AddObjectCallbackObserver(ByVal sink As Object) As Boolean Implements PWID.IPACTwareProjectNode.AddObjectCallbackObserver
        Dim ret As Boolean = False
        Try
            TraceIn()
            ' Only traces the call; no observer is stored, and the result stays False.
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return ret
    End Function
    Public Function RemoveObjectCallbackObserver(ByVal sink As Object) As Boolean Implements PWID.IPACTwareProjectNode.RemoveObjectCallbackObserver
        Dim ret As Boolean = False
        Try
            TraceIn()
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return ret
    End Function

    Public ReadOnly Property CatalogueObject() As PWID.IPACTwareCatalogueNode Implements PWID.IPACTwareProjectNode.CatalogueObject
        Get
            Return m_CatalogueNode
        End Get
    End Property
    '****************************************************************** 
    '                   IPACTwarePersistentData INERFACE
    '****************************************************************** 
    Public Function GetPersistentData(ByVal descriptor As PWID.IPACTwareDescriptor) As String Implements PWID.IPACTwareProjectNode.GetPersistentData
        ' Returns an empty string for every descriptor; the captured data is served by GetData
        ' instead.
        Dim ret As String = ""
        Try
            TraceIn()
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return ret
    End Function

    Public Function SetPersistentData(ByVal descriptor As PWID.IPACTwareDescriptor, ByVal data As String) As Boolean Implements PWID.IPACTwareProjectNode.SetPersistentData
        Dim ret As Boolean = False
        Try
            TraceIn()
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return ret
    End Function

    '****************************************************************** 
    '                   IPACTwareProjectNode INERFACE
    '****************************************************************** 
    Public ReadOnly Property Caption() As String Implements PWID.IPACTwareProjectNode.Caption
        Get
            Return m_Caption
        End Get
    End Property
    Public ReadOnly Property ChangeState() As PWID.PACTwareEnumNodeChangeState Implements PWID.IPACTwareProjectNode.ChangeState
        Get
            Return PACTwareEnumNodeChangeState.ID_PSTATE_UNKNOWN
        End Get
    End Property

    Public ReadOnly Property Childs() As PWID.IPACTwareProjectNodeCollection Implements PWID.IPACTwareProjectNode.Childs
        Get
            ' The collection maintained by OnAddChild and OnRemoveChild; it is Nothing after
            ' Terminate or Dispose.
            Return m_ChildsCol
        End Get
    End Property
    Public Function GetPrintStream(ByVal type As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements PWID.IPACTwareProjectNode.GetPrintStream
        Dim ret As String = ""
        Try
            TraceIn()
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return ret
    End Function
    Public ReadOnly Property Icon() As System.Drawing.Icon Implements PWID.IPACTwareProjectNode.Icon
        Get
            ' Falls back to the catalogue node's icon when the source node gave none;
            ' m_CatalogueNode must then be set, or reading the property throws.
            If (m_Icon Is Nothing) Then
                Return m_CatalogueNode.Icon
            End If

            Return m_Icon
        End Get

    End Property
    Public ReadOnly Property ObjectPointer() As Object Implements PWID.IPACTwareProjectNode.ObjectPointer
        Get
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property OnlineState() As PWID.PACTwareEnumNodeOnlineState Implements PWID.IPACTwareProjectNode.OnlineState
        Get
            Return PACTwareEnumNodeOnlineState.ID_OSTATE_UNKNOWN
        End Get
    End Property

    Public ReadOnly Property Parents() As PWID.IPACTwareProjectNodeCollection Implements PWID.IPACTwareProjectNode.Parents
        Get
            Return m_ParentsCol
        End Get
    End Property
    Public ReadOnly Property Tagname() As String Implements PWID.IPACTwareProjectNode.Tagname
        Get
            Return m_Tagname
        End Get
    End Property

    Public ReadOnly Property Comment() As String Implements PWID.IPACTwareProjectNode.Comment
        Get
            Return m_Comment
        End Get
    End Property

    Public ReadOnly Property ChangeDate() As System.DateTime Implements PWID.IPACTwareProjectNode.ChangeDate
        Get
            Return m_ChangeDate
        End Get
    End Property

    Public ReadOnly Property CreationDate() As System.DateTime Implements PWID.IPACTwareProjectNode.CreationDate
        Get
            Return m_CreationDate
        End Get
    End Property
    Public Function ForceLoad() As Boolean Implements PWID.IPACTwareProjectNode.ForceLoad
    End Function
    Public ReadOnly Property Loaded() As Boolean Implements PWID.IPACTwareProjectNode.Loaded
        Get
            ' Reported as loaded because everything the copy holds was read in the constructor.
            Return True
        End Get
    End Property
    Public ReadOnly Property Typ() As PWID.PACTwareEnumProjectNodeTyp Implements PWID.IPACTwareProjectNode.Typ
        Get
            Return m_Typ
        End Get
    End Property

    Public Property Visible() As Boolean Implements PWID.IPACTwareProjectNode.Visible
        Get
            Return m_VisibleFlag
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property
    Public ReadOnly Property Changed() As Boolean Implements PWID.IPACTwarePersistentData.Changed
        Get
            Return False
        End Get
    End Property
    Public Function GetData() As String Implements PWID.IPACTwarePersistentData.GetData
        Dim ret As String = ""
        Try
            TraceIn()

            ' Returns the snapshot taken in the constructor, so later changes to the source node
            ' are not seen here.
            ret = m_Persdata

            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return ret
    End Function
    '#### reference counting overhead ####
    Public Function LockData() As Boolean Implements PWID.IPACTwarePersistentData.LockData
        Dim ret As Boolean = False
        Try
            TraceIn()

            ' Locking always reports success; no lock count is kept.
            ret = True

            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return ret
    End Function
    Public ReadOnly Property ParentNode() As PWID.IPACTwareDescriptor Implements PWID.IPACTwarePersistentData.ParentNode
        Get

            ' The collection is 1-based, so Item(1) is the clipboard parent; a root copy made
            ' without a parent yields Nothing.
            If m_ParentsCol.Count = 0 Then
                Return Nothing
            Else
                Return m_ParentsCol.Item(1)
            End If

        End Get
    End Property

    Public Sub SetData(ByVal data As String) Implements PWID.IPACTwarePersistentData.SetData
        Try
            TraceIn()
            ' The incoming data is discarded; m_Persdata keeps the value captured at construction.
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub
    Public Function UnlockData() As Boolean Implements PWID.IPACTwarePersistentData.UnlockData
        Try
            TraceIn()
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Function

    Public Function AddChildValid(ByVal node As PWID.IPACTwareCatalogueNode) As Boolean Implements PWID.IPACTwareProjectNodeTopology.AddChildValid
        Dim ret As Boolean = False
        Try
            TraceIn()
            ' Accepts every catalogue node; no type check is made before OnAddChild.
            ret = True
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return ret
    End Function
    Public Sub OnAddChild(ByVal node As PWID.IPACTwareProjectNode) Implements PWID.IPACTwareProjectNodeTopology.OnAddChild
        Try
            TraceIn()

            ' clsProjectNodeCollection.Add keys the child by its descriptor id; an exception, such
            ' as a child without that interface, is shown rather than passed on.
            m_ChildsCol.Add(node)

            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub
    Public Sub OnRemoveChild(ByVal node As PWID.IPACTwareProjectNode) Implements PWID.IPACTwareProjectNodeTopology.OnRemoveChild
        Try
            TraceIn()

            ' Removal goes by descriptor id, so the object passed only needs to report the same id
            ' as the stored child.
            m_ChildsCol.Remove(node)

            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub
    Public Function RemoveChildValid(ByVal node As PWID.IPACTwareProjectNode) As Boolean Implements PWID.IPACTwareProjectNodeTopology.RemoveChildValid
        Dim ret As Boolean = False
        Try
            TraceIn()

            ' Every child may be removed.
            ret = True

            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return ret
    End Function


    '#### clp-save-ptr
    Public Sub New(ByVal projnode As PWID.IPACTwareProjectNode, ByVal clipparentnode As PWID.IPACTwareProjectNode)

        ' A parent collection is created even for a root copy, so Parents and ParentNode do not
        ' see Nothing before Terminate.
        Dim parentnode As New clsProjectNodeCollection

        m_ParentsCol = parentnode
        If Not clipparentnode Is Nothing Then
            parentnode.Add(clipparentnode)
        End If

        m_ChildsCol = New clsProjectNodeCollection  '- of PACTwareProjectNode
        m_Caption = projnode.Caption
        m_Tagname = projnode.Tagname
        m_Typ = projnode.Typ
        'Icons verwenden, die bereits existieren !
        m_Icon = projnode.Icon
        ' Prefers IPACTwarePersistentDataInfo.GetData(False) when the source offers it; otherwise
        ' the source must implement IPACTwarePersistentData, or the cast throws and no copy is
        ' made.
        If TypeOf projnode Is PWID.IPACTwarePersistentDataInfo Then
            m_Persdata = CType(projnode, PWID.IPACTwarePersistentDataInfo).GetData(False)
        Else
            m_Persdata = CType(projnode, PWID.IPACTwarePersistentData).GetData
        End If
        ' A new GUID gives the copy its own id, so the copy and its source, or two copies of one
        ' node, do not collide in collections keyed by id.
        m_Id = clsGuid.GetGuid()
        ' Both dates are the moment of copying, not the source node's dates.
        m_CreationDate = Now
        m_ChangeDate = Now
        m_Comment = projnode.Comment

        m_CatalogueNode = projnode.CatalogueObject
        m_VisibleFlag = projnode.Visible

        'Childs
        If Not clipparentnode Is Nothing Then
            ' Registering with the parent comes last, after m_Id is set, because the parent's
            ' child collection keys this copy by that id; the parent must implement
            ' IPACTwareProjectNodeTopology.
            CType(clipparentnode, PWID.IPACTwareProjectNodeTopology).OnAddChild(Me)
        End If

    End Sub

    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim ret As Boolean
        Dim disposed As Boolean = False

        ' Forced to True, so the references are cleared whether or not disposing is set, and True
        ' is always returned.
        disposed = True

        If disposed Then
            m_CallbackIntCol = Nothing
            m_CallbackCol = Nothing
            m_ChildsCol = Nothing
            m_ParentsCol = Nothing
            m_CatalogueNode = Nothing
        End If

        ret = disposed

        Return ret
    End Function


End Class
