''' <summary>
''' Keeps the device-catalogue nodes in a collection keyed by their descriptor id and writes them to
''' the catalogue file. SaveCatalogue embeds each node's own ResX data block, as returned by
''' GetData, beneath an element for that node. LoadCatalogue only opens a progress window and marks
''' that loading has started.
''' </summary>
Public Class clsCatalogueNodeCollection
    Inherits PWUtil3.clsPWBase
    Implements PWID.IPACTwareCatalogueNodeCollection

    Const CXML_DEVICEOBJECTID As String = "DeviceObjectId" 'XML descriptor device object

    ''' <summary>
    ''' Entries are keyed by each node's descriptor id, so Item accepts either a 1-based position or
    ''' that id.
    ''' </summary>
    Private m_CatalogueNodeCol As New Collection
    Private m_PWWindow As PWID.IPACTwareWindow
    Private m_MaxVal As Long
    Private m_Cancel As Boolean
    Private m_LoadStarted As Boolean

    ''' <exclude/>
    '##ModelId=3D9144B50138
    Friend Sub Add(ByVal CatalogueNode As PWID.IPACTwareCatalogueNode)
        Dim desc As PWID.IPACTwareDescriptor

        desc = CatalogueNode
        ' A node whose id is already present makes Collection.Add throw, and that error is not
        ' caught here.
        m_CatalogueNodeCol.Add(CatalogueNode, desc.id)
    End Sub

    ''' <exclude/>
    '##ModelId=3D9144B50148
    Friend Sub Remove(ByVal CatalogueNode As PWID.IPACTwareCatalogueNode)
        Dim desc As PWID.IPACTwareDescriptor

        desc = CatalogueNode
        ' Removing a node that is not in the collection throws from Collection.Remove.
        m_CatalogueNodeCol.Remove(desc.id)

    End Sub

    ''' <exclude/>
    '##ModelId=3D9144B50158
    Friend Sub SaveCatalogue()
        Dim Attr As System.Xml.XmlAttribute
        Dim Element As System.Xml.XmlElement
        Dim RootElement As System.Xml.XmlElement
        Dim ChildElement As System.Xml.XmlElement
        Dim desc As PWID.IPACTwareDescriptor
        Dim CatNode As PWID.IPACTwareCatalogueNode
        Dim idx As Integer
        Dim XMLDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument
        Dim xmlW As System.Xml.XmlTextWriter
        Dim XMLDocDat As System.Xml.XmlDocument = New System.Xml.XmlDocument
        Dim NodeXML As System.Xml.XmlNode
        Dim ChildNode As System.Xml.XmlNode
        Dim PersistData As PWID.IPACTwarePersistentData
        Dim XMLSring As String

        ' With no resolver, loading each node's data block cannot fetch external resources.
        XMLDocDat.XmlResolver = Nothing
        desc = PWBO
        ' The writer opens the file before the Try, so the Finally can close it even if building
        ' or saving the document fails.
        xmlW = New System.Xml.XmlTextWriter(PACTware.Path & "PACTWARE.CAT", Nothing)
        Try
        xmlW.Formatting = Xml.Formatting.Indented
        xmlW.Indentation = 2

        'Create the root element
        RootElement = XMLDoc.CreateElement("PACTwareCatalogue")
        XMLDoc.AppendChild(RootElement)

        'Create pactware element
        Element = XMLDoc.CreateElement("PACTware")
        Attr = XMLDoc.CreateAttribute("Id")
        ' The PACTware element records the id and version of the descriptor taken from PWBO, ahead
        ' of the nodes.
        Attr.Value = desc.id
        Element.Attributes.Append(Attr)
        Attr = XMLDoc.CreateAttribute("Version")
        Attr.Value = desc.version
        Element.Attributes.Append(Attr)
        RootElement.AppendChild(Element)

        'Create node element
        Element = XMLDoc.CreateElement("Nodes")
        RootElement.AppendChild(Element)
        ' From here on, RootElement points at Nodes, so every node element is appended under it.
        RootElement = Element
        For idx = 1 To m_CatalogueNodeCol.Count
            CatNode = m_CatalogueNodeCol.Item(idx)
            desc = CatNode
            ' Element names are numbered from 1 (Node1, Node2 and so on). Trim removes the leading
            ' space that Str adds.
            Element = XMLDoc.CreateElement("Node" & Trim(Str(idx)))
            RootElement.AppendChild(Element)
            Attr = XMLDoc.CreateAttribute("Id")
            Attr.Value = desc.id
            Element.Attributes.Append(Attr)
            Attr = XMLDoc.CreateAttribute("Version")
            Attr.Value = desc.version
            Element.Attributes.Append(Attr)
            ' The descriptor variable is reused for the node's device object, whose id goes into
            ' the DeviceObjectId attribute.
            desc = CatNode.DeviceObject
            Attr = XMLDoc.CreateAttribute(CXML_DEVICEOBJECTID)
            Attr.Value = desc.id
            Element.Attributes.Append(Attr)
            'Add catalogue-node elements
            'Add node-data description
            PersistData = CatNode
            ' Calling GetData also clears each node's Changed flag, so saving the catalogue marks
            ' every node as unchanged.
            XMLSring = PersistData.GetData()
            ' The same scratch document is reused for every node; LoadXml replaces its content on
            ' each pass, and ImportNode copies the root into the catalogue document.
            XMLDocDat.LoadXml(XMLSring)
            NodeXML = XMLDoc.ImportNode(XMLDocDat.DocumentElement, True)
            ChildElement = XMLDoc.CreateElement("NodeData")
            Element.AppendChild(ChildElement)
            ChildElement.AppendChild(NodeXML)
        Next

        'Create xml-tree
        XMLDoc.Save(xmlW)
        Finally
            xmlW.Close()
        End Try
    End Sub

    ''' <exclude/>
    '##ModelId=3D9144B5016A
    Friend Sub LoadCatalogue()
        Dim windowId As String
        ' The collection passes itself to the progress window, and the flag then records that a
        ' load has begun.
        windowId = PWPOUiKernel.ShowProgressWindow(Me, "Lade Gerätekatalog")
        m_LoadStarted = True
    End Sub

    ''' <exclude/>
    '##ModelId=3D9144B5016B
    Public ReadOnly Property Count() As Integer _
Implements PWID.IPACTwareCatalogueNodeCollection.Count
        Get
            Count = m_CatalogueNodeCol.Count
        End Get
    End Property

    ''' <exclude/>
    '##ModelId=3D9144B50176
    Public Function Item(ByVal index As Object) As PWID.IPACTwareCatalogueNode _
Implements PWID.IPACTwareCatalogueNodeCollection.Item
        ' The index is passed on unchanged, so it may be a 1-based position or a descriptor-id
        ' key. An unknown key makes the collection throw.
        Item = m_CatalogueNodeCol.Item(index)
    End Function

End Class
