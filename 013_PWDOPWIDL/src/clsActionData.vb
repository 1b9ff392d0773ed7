''' <summary>
''' Holds the details of one pending node action: its kind, plus the parent, catalogue, clipboard
''' and project nodes, an id and a resource reader it may need. Everything is set once through the
''' constructor and then exposed only through read-only properties, so an instance never changes
''' after it is built.
''' </summary>
Public Class clsActionData
    ''' <summary>
    ''' The explicit values 1 to 3 make each action kind a stable integer code.
    ''' </summary>
    Public Enum PWIDL_ACTION_ITEM
        ID_CREATE_NODE = 1
        ID_DELETE_NODE = 2
        ID_CREATE_NODE_FROMBLOB = 3
    End Enum

    Private m_ActionType As PWIDL_ACTION_ITEM
    Private m_ParentNode As PWID.IPACTwareProjectNode
    Private m_CatalogueNode As PWID.IPACTwareCatalogueNode
    Private m_ClipboardNode As PWID.IPACTwareProjectNode
    Private m_ResXml As System.Resources.ResXResourceReader
    Private m_Id As String
    Private m_ProjectNode As PWID.IPACTwareProjectNode
    Public ReadOnly Property ActionType() As PWIDL_ACTION_ITEM
        Get
            Return m_ActionType
        End Get
    End Property
    Public ReadOnly Property ParentNode() As PWID.IPACTwareProjectNode
        Get
            Return m_ParentNode
        End Get
    End Property
    Public ReadOnly Property ClipboardNode() As PWID.IPACTwareProjectNode
        Get
            Return m_ClipboardNode
        End Get
    End Property
    Public ReadOnly Property CatalogueNode() As PWID.IPACTwareCatalogueNode
        Get
            Return m_CatalogueNode
        End Get
    End Property
    Public ReadOnly Property ProjectNode() As PWID.IPACTwareProjectNode
        Get
            Return m_ProjectNode
        End Get
    End Property
    Public ReadOnly Property ResXml() As System.Resources.ResXResourceReader
        Get
            Return m_ResXml
        End Get
    End Property
    Public ReadOnly Property Id() As String
        Get
            Return m_Id
        End Get
    End Property
    ''' <summary>
    ''' Only the action kind is required. Any argument left out stays Nothing, or the empty string
    ''' for the id, so a consumer reading a property must expect Nothing where that action kind
    ''' supplies no value.
    ''' </summary>
    Public Sub New(ByVal actiontype As PWIDL_ACTION_ITEM, _
                    Optional ByVal parentnode As PWID.IPACTwareProjectNode = Nothing, _
                    Optional ByVal cataloguenode As PWID.IPACTwareCatalogueNode = Nothing, _
                    Optional ByVal clipboardnode As PWID.IPACTwareProjectNode = Nothing, _
                    Optional ByVal projectnode As PWID.IPACTwareProjectNode = Nothing, _
                    Optional ByVal id As String = "", _
                    Optional ByVal resxml As System.Resources.ResXResourceReader = Nothing)

        m_ActionType = actiontype
        m_ParentNode = parentnode
        m_CatalogueNode = cataloguenode
        m_ClipboardNode = clipboardnode
        m_ProjectNode = projectnode
        m_ResXml = resxml
        m_Id = id
    End Sub
End Class
