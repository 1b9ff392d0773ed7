''' <summary>
''' Reads and writes the device catalogue file PACTWARE.CAT under PACTware.Path and keeps the loaded
''' catalogue nodes keyed by descriptor id. LoadCatalogue opens the XML, accepts only catalogue
''' version 4, and opens a progress window with itself as the event sink. The window's OnLoad then
''' runs ReadCatalogue, which rebuilds the nodes from their blobs while reporting progress and
''' finally closes the window. SaveCatalogue writes every held node back with its id, version,
''' owning device object id and persisted data blob. m_LoadStarted keeps the window from closing
''' until reading has finished.
''' </summary>
Public Class clsCatalogueNodeCollection
    ' ===================================================================
    ' Ist Collection von Catalogueninhalten und ein Objekt das einen
    ' Katalog lesen und schreiben kann...
    ' ===================================================================
    Inherits PWUtil3.clsPWBase
    Implements PWID.IPACTwareCatalogueNodeCollection
    Implements PWID.IPACTwareWindowEvents

    ''' <summary>
    ''' This value is written into each saved catalogue. LoadCatalogue compares against the literal
    ''' "4", so the two must stay equal for saved files to load again.
    ''' </summary>
    Private Const CCATALOGUE_VERSION As String = "4"
    ' ===================================================================
    ' Konstante Namen für den Katalog im XML-File
    Private Const CCAT_ROOT As String = "PACTwareCatalogue"
    Private Const CCAT_MAIN As String = "PACTware"
    Private Const CCAT_VERSION As String = "Version"
    Private Const CCAT_CREATORVERSION As String = "CreatorVersion"
    Private Const CCAT_CREATOR As String = "Creator"

    ' ===================================================================
    ' Xml-Namen für den CatalogueNodeCollection-Katalog
    Private Const CXML_DEVICEOBJECTID As String = "DeviceObjectId"


    Private m_CatalogueNodeCol As PWUtil3.clsCollection
    Private m_PWWindow As PWID.IPACTwareWindow
    Private m_Xml As PWUtil3.clsXml     ' Xml-Interface zum Katalog
    Private m_MaxVal As Long            ' Maximale Fortschrittanzeige
    Private m_Cancel As Boolean         ' Fortschrittanzeige abgebrochen
    Private m_LoadStarted As Boolean    ' Eigendlicher Ladeprozess hat angefangen

    Public Sub New()
        MyBase.New()
        m_CatalogueNodeCol = New PWUtil3.clsCollection
    End Sub

    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim RetVal As Boolean = False
        RetVal = True

        If RetVal Then
            m_CatalogueNodeCol = Nothing
        End If


        Return RetVal
    End Function

    ' ===================================================================
    ' Diverse Eigenschaften
    Public Overrides ReadOnly Property IPACTwareDescriptor_id() As String
        Get
            ' Fixed identifier for this class, returned in place of the base descriptor id.
            IPACTwareDescriptor_id = "{3BB26ABA-F49F-4264-B610-39E402402986}"
        End Get
    End Property

    Public ReadOnly Property Count() As Integer Implements PWID.IPACTwareCatalogueNodeCollection.Count
        Get
            Return Me.m_CatalogueNodeCol.Count
        End Get
    End Property
    Public Function Item(ByVal index As Object) As PWID.IPACTwareCatalogueNode Implements PWID.IPACTwareCatalogueNodeCollection.Item
        Return Me.m_CatalogueNodeCol.Item(index, Nothing)
    End Function

    ''' <summary>
    ''' Denominator for the percentage in SetState. ReadCatalogue sets it to the child count of
    ''' Nodes before the first progress step.
    ''' </summary>
    Private WriteOnly Property Max() As Long
        Set(ByVal Value As Long)
            m_MaxVal = Value
        End Set
    End Property
    Private Function SetState(ByRef Value As Long, ByRef statestr As String) As Boolean
        ' ===================================================================
        ' Setzt den Prozessstand um eine Fortschrittanzeige anzuzeigen
        '
        If m_Cancel Then
            ' Once cancelled, every later call returns False at once without touching the window.
            Return False
        End If
        If Not (m_PWWindow Is Nothing) Then
            ' Progress is sent as a percentage: item 3 of 12 gives 3 / 12 * 100 = 25. A False
            ' answer from the window means the user cancelled. With no window the load counts as
            ' cancelled.
            m_Cancel = Not m_PWWindow.OnProgress(CType(Value / m_MaxVal * 100, Single), statestr)
        Else
            m_Cancel = True
        End If
        ' Pumps pending window messages so the progress window repaints and a cancel click is seen
        ' between items.
        System.Windows.Forms.Application.DoEvents()

        Return Not m_Cancel
    End Function

    Private Sub ReadCatalogue()
        Try
            ' ===================================================================
            ' Ließt den Katalog ein
            Dim i As Long
            Dim ndeviceobjectid As String
            Dim dnels As System.Xml.XmlElement
            Dim curblob As String
            Dim dodev As PWID.IPACTwareDeviceInt
            Dim docol As PWID.IPACTwareDeviceCollection
            Dim node As PWID.IPACTwareCatalogueNode
            Dim nodeels As System.Xml.XmlElement
            Dim curel As System.Xml.XmlElement

            TraceIn()
            ' Clears a cancel left over from an earlier read. Device objects are then fetched
            ' once, and each catalogue node is matched to its device object by id.
            m_Cancel = False
            '
            docol = PWBOInt.DeviceObjects()
            ' Alle Knoten löschen...
            m_CatalogueNodeCol = New PWUtil3.clsCollection
            ' Beginnen die Knoten ab zu suchen.
            nodeels = m_Xml.GetFirstElement("PACTwareCatalogue/Nodes", Nothing)
            ' Reads m_Xml, which LoadCatalogue clears once ShowProgressWindow returns, so this
            ' method depends on OnLoad being called before that return.
            Me.Max = nodeels.ChildNodes.Count
            curel = m_Xml.GetFirstChildElement(nodeels)
            i = 0
            While Not (curel Is Nothing)
                i += 1
                SetState(i, "")
                ' ===================================================================
                ' Glück gehabt ein Catalogueknoten!!!!
                ndeviceobjectid = m_Xml.GetInformationByElement(curel, CXML_DEVICEOBJECTID, "")
                ' Jetzt versuchen das richtige DeviceObjekt zu bekommen
                Try
                    ' A device object id that the collection cannot resolve either throws or
                    ' yields Nothing. In both cases the node is skipped and reading goes on with
                    ' the next element.
                    dodev = CType(docol.Item(ndeviceobjectid), PWID.IPACTwareDeviceInt)
                Catch ex As Exception
                    dodev = Nothing
                End Try
                If Not (dodev Is Nothing) Then
                    ' Ok... es ist voll Ok... daten aus dem Xml lesen
                    dnels = m_Xml.GetFirstElement("NodeData", curel)
                    ' The Data string is the one SaveCatalogue wrote from the node's persisted
                    ' data. The device object rebuilds the node from it.
                    curblob = m_Xml.GetInformation("Data", dnels, "")
                    ' Jetzt müssen wir einen neunn CatalogueNode erzeugen...
                    node = dodev.CreateCatalogueNodeFromBlob(curblob)
                    ' If the device object cannot build a node, nothing is added for this element.
                    If Not (node Is Nothing) Then
                        ' Jetzt sollte es gehen....
                        Add(node)
                    End If
                End If
                curel = m_Xml.GetNextElement(curel)
            End While
            ' The flag is cleared before Unload so that UnloadValid lets the window close.
            m_LoadStarted = False
            m_PWWindow.Unload()
            TraceOut(Nothing)
        Catch ex As Exception
            ' On any error the exception is shown and the window is still closed, with errors from
            ' that close ignored, so a failed read does not leave the progress window open.
            ShowExeption(ex)
            Try
                m_LoadStarted = False
                m_PWWindow.Unload()
            Catch exi As Exception
            End Try
        End Try
    End Sub

    Friend Sub Add(ByVal CatalogueNode As PWID.IPACTwareCatalogueNode)
        Dim Desc As PWID.IPACTwareDescriptor = CatalogueNode

        m_CatalogueNodeCol.Add(CatalogueNode, Desc.id, Nothing, Nothing)
    End Sub

    Friend Sub Remove(ByVal CatalogueNode As PWID.IPACTwareCatalogueNode)
        Dim Desc As PWID.IPACTwareDescriptor = CatalogueNode

        m_CatalogueNodeCol.Remove(Desc.id)
    End Sub

    Friend Sub SaveCatalogue()
        Dim xml As New System.Xml.XmlDocument
        Dim pwm As PWID.IPACTwareDescriptor
        Dim cnode As PWID.IPACTwareCatalogueNode
        Dim tmppers As PWID.IPACTwarePersistentData
        Dim blob As String
        Dim attr As System.Xml.XmlAttribute
        Dim dnels As System.Xml.XmlElement
        Dim curel As System.Xml.XmlElement
        Dim ndel As System.Xml.XmlElement

        Dim N As Long

        ' The header takes its Id and CreatorVersion from the PWBO descriptor.
        pwm = PWBO
        ' The file is overwritten at the same path LoadCatalogue reads, indented by two spaces per
        ' level.
        Dim wr As New System.Xml.XmlTextWriter(PACTware.Path & "PACTWARE.CAT", Nothing)
        wr.Formatting = System.Xml.Formatting.Indented
        wr.Indentation = 2

        ' Neues Dokument erzeugen
        curel = xml.CreateElement(CCAT_ROOT)
        xml.AppendChild(curel)
        dnels = xml.CreateElement(CCAT_MAIN)
        attr = xml.CreateAttribute("Id")
        attr.Value = pwm.id
        dnels.Attributes.Append(attr)
        attr = xml.CreateAttribute(CCAT_CREATORVERSION)
        attr.Value = pwm.version
        dnels.Attributes.Append(attr)
        attr = xml.CreateAttribute(CCAT_VERSION)
        attr.Value = CCATALOGUE_VERSION
        dnels.Attributes.Append(attr)
        curel.AppendChild(dnels)
        dnels = xml.CreateElement("Nodes")
        curel.AppendChild(dnels)
        curel = dnels
        ' Nodes are written as Node1, Node2 and so on in collection order. ReadCatalogue walks the
        ' child elements in order and does not use these names.
        For N = 1 To m_CatalogueNodeCol.Count
            ' Jetzt die geöffneten Knoten durchlaufen
            cnode = CType(Me.m_CatalogueNodeCol.Item(N, Nothing), PWID.IPACTwareCatalogueNode)
            pwm = cnode
            dnels = xml.CreateElement("Node" & Trim(Str(N)))
            curel.AppendChild(dnels)
            attr = xml.CreateAttribute("Id")
            attr.Value = pwm.id
            dnels.Attributes.Append(attr)
            attr = xml.CreateAttribute(CCAT_VERSION)
            attr.Value = pwm.version
            dnels.Attributes.Append(attr)
            ' The owning device object's id is stored so that ReadCatalogue can find the device
            ' that recreates this node.
            pwm = cnode.DeviceObject
            attr = xml.CreateAttribute(CXML_DEVICEOBJECTID)
            attr.Value = pwm.id
            dnels.Attributes.Append(attr)
            ' ===================================================================
            ' Am Schluss jetzt die eigendlichen Kontendaten sichern
            ' ===================================================================
            tmppers = CType(cnode, PWID.IPACTwarePersistentData)
            ' Every catalogue node must also implement IPACTwarePersistentData. Its GetData string
            ' is stored as the Data attribute of a NodeData child.
            blob = tmppers.GetData()
            ' jetzt Blob speichern...
            ndel = xml.CreateElement("NodeData")
            attr = xml.CreateAttribute("Data")
            attr.Value = blob
            ndel.Attributes.Append(attr)
            dnels.AppendChild(ndel)
        Next N
        xml.Save(wr)
        wr.Close()
    End Sub

    Friend Function LoadCatalogue() As Boolean
        ' ===================================================================
        ' Lädt den Katalog
        Dim RetVal As Boolean
        Dim catstr As String
        Dim chstr As String

        RetVal = True

        m_Xml = New PWUtil3.clsXml
        ' A missing or unreadable file makes the load return False instead of raising.
        Try
            m_Xml.Load(PACTware.Path & "PACTWARE.CAT")
        Catch ex As Exception
            RetVal = False
        End Try

        If RetVal Then
            chstr = m_Xml.GetInformation("PACTwareCatalogue/PACTware/Version", Nothing, "")
            RetVal = (chstr = "4")
        End If

        ' Opening the progress window with Me as the sink leads to OnLoad, which performs the
        ' actual read. An empty return string is taken as failure.
        If RetVal Then
            ' Fortschrittanzeige starten
            catstr = PWPOUiKernel.ShowProgressWindow(Me, "Lade Gerätekatalog")
            m_LoadStarted = True
            RetVal = (catstr <> "")
        End If

        m_Xml = Nothing

        Return RetVal
    End Function

    Public Sub OnLoad(ByVal wnd As PWID.IPACTwareWindow) Implements PWID.IPACTwareWindowEvents.OnLoad
        m_PWWindow = wnd
        ReadCatalogue()
    End Sub

    Public Sub OnUnload(ByVal wnd As PWID.IPACTwareWindow) Implements PWID.IPACTwareWindowEvents.OnUnload
        ' Dropping the window makes any further SetState call count as cancelled.
        m_PWWindow = Nothing
    End Sub

    Public Function UnloadValid(ByVal wnd As PWID.IPACTwareWindow) As Boolean Implements PWID.IPACTwareWindowEvents.UnloadValid
        ' The window may not be unloaded while a read is in progress. The flag is set in
        ' LoadCatalogue and cleared in ReadCatalogue.
        If Not m_LoadStarted Then
            Return True
        End If

        Return False
    End Function
End Class
