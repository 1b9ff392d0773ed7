Imports System.Xml
''' <summary>
''' XmlDocument with lookups that map the root's default namespace to prefix "x", so paths must
''' write x:Name for such elements.
''' </summary>
Public Class clsXml
    Inherits XmlDocument

    '-----------------------------------------------------------------------------
    ' FUNCTION:     GetFirstElement
    '
    ' IN:           path      -   path
    '
    ' PURPOSE:      retrieves element by given path
    '-----------------------------------------------------------------------------
    Public Function GetFirstElement(ByVal Path As String, _
                                    Optional ByVal rootnode As System.Xml.XmlElement = Nothing) As XmlElement
        ' An empty path returns rootnode itself (the root element when Nothing); any error returns
        ' Nothing. Without a rootnode the path may start with the root element's name, as the
        ' parts write it, or below the root element.
        Try

            Dim ns As XmlNamespaceManager
            ns = GetNameSpace()
            If rootnode Is Nothing AndAlso Path <> "" Then
                GetFirstElement = SelectSingleNode(Path, ns)
                If Not GetFirstElement Is Nothing Then Exit Function
            End If
            If rootnode Is Nothing Then rootnode = DocumentElement
            If Path = "" Then
                GetFirstElement = rootnode
            Else
                GetFirstElement = rootnode.SelectSingleNode(Path, ns)
            End If

        Catch
        End Try

    End Function

    '-----------------------------------------------------------------------
    '   NAME: FindElements
    '
    '   PURPOSE:    Finds all elements with the given tag name.
    '-----------------------------------------------------------------------
    Public Function FindElements(ByRef Item As String, ByRef data As String) As XmlNodeList
        ' Needs a loaded document; it matches every descendant with that tag name, at any depth.
        Dim root As XmlElement
        root = Me.DocumentElement
        FindElements = root.GetElementsByTagName(Item)
        root = Nothing
        Exit Function
    End Function

    ''' <summary>
    ''' Skips non-element siblings; returns Nothing when no element follows.
    ''' </summary>
    Public Function GetNextElement(ByRef element As XmlElement) As XmlElement
        Dim node As XmlNode
        node = element.NextSibling
        Do While Not node Is Nothing
            If node.NodeType = XmlNodeType.Element Then Exit Do
            node = node.NextSibling
        Loop
        GetNextElement = node
    End Function

    ''' <summary>
    ''' Skips non-element children; returns Nothing when the element has no child element.
    ''' </summary>
    Public Function GetFirstChildElement(ByRef element As XmlElement) As XmlElement
        Dim node As XmlNode
        node = element.FirstChild
        Do While Not node Is Nothing
            If node.NodeType = XmlNodeType.Element Then Exit Do
            node = node.NextSibling
        Loop
        GetFirstChildElement = node
    End Function
    ''' <summary>
    ''' XPath has no default namespace, so the default xmlns is registered as "x". Only declarations
    ''' on the root element are seen. On error the manager is returned with whatever was added so
    ''' far.
    ''' </summary>
    Private Function GetNameSpace() As XmlNamespaceManager
        Dim ns As New XmlNamespaceManager(NameTable)
        Dim i As Long
        Dim prefix As String
        Dim attr As XmlAttribute
        Dim nskey As String
        Dim nsvalue As String
        Try
            If Not ns Is Nothing Then
                For i = 0 To DocumentElement.Attributes.Count - 1
                    attr = DocumentElement.Attributes.Item(i)
                    prefix = attr.Name()
                    nsvalue = attr.Value
                    If prefix = "xmlns" Then
                        ns.AddNamespace("x", nsvalue)
                    Else
                        nskey = prefix
                        prefix = prefix.Replace("xmlns:", "")
                        If prefix <> nskey Then ns.AddNamespace(prefix, nsvalue)
                    End If
                Next
            End If
        Catch
        End Try
        GetNameSpace = ns
    End Function
    ' Liefert den vorgegebenen Wert eines Elements
    Public Function GetInformation(ByVal Item As String, _
                                   Optional ByVal rootnode As System.Xml.XmlElement = Nothing, _
                                   Optional ByVal defval As String = "") As String
        ' Item is an element path followed by an attribute name. With neither a path nor a
        ' rootnode nothing is read and "" is returned; errors also give "".
        Dim nd As XmlElement
        Dim ns As XmlNamespaceManager

        ns = GetNameSpace()
        GetInformation = ""
        Dim path As String
        Dim info As String
        path = GetPath(Item)
        If Right(path, 1) = "/" Then path = Left(path, Len(path) - 1)
        info = StripPath(Item)
        Try
            nd = Nothing
            If rootnode Is Nothing Then
                ' The path may start with the root element's name or below the root element.
                If path <> "" Then nd = Me.SelectSingleNode(path, ns)
                If path <> "" AndAlso nd Is Nothing Then nd = Me.DocumentElement.SelectSingleNode(path, ns)
            Else
                If path <> "" Then
                    nd = rootnode.SelectSingleNode(path, ns)
                Else
                    nd = rootnode
                End If
            End If
            If Not nd Is Nothing Then
                GetInformation = GetInformationByElement(nd, info, defval)
            End If
        Catch
        End Try
    End Function

    ''' <summary>
    ''' defval is returned only if reading the value fails; a missing element or attribute gives "".
    ''' </summary>
    Public Function GetInformationByElement(ByVal element As XmlElement, _
                                            ByVal Item As String, _
                                            Optional ByVal defval As String = "") As String
        Dim attr As XmlAttribute
        GetInformationByElement = ""
        If element Is Nothing Then Exit Function
        attr = element.Attributes.GetNamedItem(Item)
        If attr Is Nothing Then Exit Function
        On Error GoTo ErrHandler
        GetInformationByElement = attr.Value
        Exit Function
ErrHandler:
        GetInformationByElement = defval
    End Function

    ''' <summary>
    ''' The document as text: setting it parses the string and replaces the document, reading it
    ''' gives the document's markup.
    ''' </summary>
    Public Property XmlStream() As String
        Get
            Return OuterXml
        End Get
        Set(ByVal Value As String)
            LoadXml(Value)
        End Set
    End Property

    ''' <summary>
    ''' Appends a new element of that name, in the parent's namespace, as the parent's last child
    ''' and returns it.
    ''' </summary>
    Public Function AddElement(ByVal parent As XmlElement, ByVal name As String) As XmlElement
        Dim element As XmlElement
        element = CreateElement(name, parent.NamespaceURI)
        parent.AppendChild(element)
        Return element
    End Function

    ''' <summary>
    ''' Sets the attribute, adding it when the element has none of that name.
    ''' </summary>
    Public Sub AddAttribute(ByVal element As XmlElement, ByVal name As String, ByVal value As String)
        element.SetAttribute(name, value)
    End Sub
End Class
