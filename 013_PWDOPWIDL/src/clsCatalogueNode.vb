' Implements a device-catalogue node that exposes a localized name and description, protocol
' lists, feature flags and per-component persistent data, and notifies registered event sinks
' whenever its visibility or persistent data change. State lives in member fields; GetData
' serializes all of them into a ResX text block, and SetData rebuilds them from such a block after
' first screening its XML for entries that are neither plain values nor byte arrays. The Changed
' flag links the two: mutating calls set it, and a serialize or a successful load clears it.
' Localized strings are chosen by the low byte of the Language value.
Option Explicit On
Imports PWUtil3

Public Class clsCatalogueNode
    Inherits clsPWBase
    Implements PWID.IPACTwareCatalogueNode
    Implements PWID.IPACTwarePersistentData
    Implements PWID.IPACTwareControlInformation


    ''' <summary>
    ''' GetData writes this under the Version key, but SetData does not read that entry back.
    ''' </summary>
    Const CAKTVERSION As String = "1"   'variable for version to be written to data-block

    Const CCAT_VERSION As String = "Version"        'xml-description for version-number of data-block

    Const CCAT_VISIBLE As String = "Visible"        'xml-description for visibility
    Const CCAT_VENDOR As String = "Vendor"          'xml-description for vendor
    Const CCAT_DESCRIPTION As String = "Description"    'xml-description for node-description
    Const CCAT_DEVICETYPEID As String = "DeviceTypeId"  'xml-description for devicetype-id
    Const CCAT_GROUP As String = "Group"            'xml-description for group
    Const CCAT_ICON As String = "Icon"              'xml-description for icon
    Const CCAT_NAME As String = "Name"              'xml-description for node-name
    Const CCAT_DTMFEATURE As String = "DtmFeature"  'xml-description for supported dtm-features
    Const CCAT_NICNAME As String = "Nicname"        'xml-description for nic name
    Const CCAT_CLASSNAME As String = "Classname"    'xml-description for classname
    Const CCAT_CATEGORY As String = "Category"      'xml-description for categroy of catalogue node
    Const CCAT_DTMTYPE As String = "DtmType"        'xml-description for catalogue node
    Const CCAT_DATAID As String = "DataId"          'xml-description for catalogue node
    Const CCAT_DATA As String = "Data"              'xml-description for catalogue node
    Const CCAT_SUPPPROTOCOL As String = "SupportedProtocol" 'xml-description for supported protocol
    Const CCAT_SUPPPROTOCOLNAME As String = "SupportedProtocolName" 'xml-description for supported protocol-name
    Const CCAT_REQPROTOCOL As String = "RequiredProtocol" 'xml-description for required protocol
    Const CCAT_REQPROTOCOLNAME As String = "RequiredProtocolName" 'xml-description for required protocol-name

    ''' <summary>
    ''' SetPersistentData and the Visible setter set this flag; GetData and a successful SetData
    ''' clear it.
    ''' </summary>
    Private m_Changed As Boolean                'flag to indicate changes in Data-Block
    ''' <summary>
    ''' Event sinks are keyed by their descriptor id, so a second sink with the same id is not
    ''' added.
    ''' </summary>
    Private m_CallbackCol As New Collection
    ''' <summary>
    ''' Holds clsDataSet entries keyed by the caller's descriptor id; GetData writes them as
    ''' numbered DataId/Data pairs.
    ''' </summary>
    Private m_PersDataCol As New Collection
    'member variables for public properties of clsCatalogueNode
    Private m_Description As String
    Private m_DeviceTypeid As String
    Private m_Group As String
    Private m_Icon As System.Drawing.Icon
    ''' <summary>
    ''' Holds the full language value as set; m_BaseLanguage keeps only its low byte, which is the
    ''' value used for text lookups.
    ''' </summary>
    Private m_Language As Integer
    Private m_BaseLanguage As Integer
    Private m_Name As String
    Private m_RequiredProtocols As PWID.IPACTwareProtocolCollection
    Private m_SupportedProtocols As PWID.IPACTwareProtocolCollection
    Private m_Vendor As String
    Private m_Visible As Boolean
    'member variables for internal properties of clsCatalogueNode
    Private m_DTMFeature As Long
    Private m_Nicname As String
    Private m_Classname As String
    ''' <summary>
    ''' A value of 0 marks the node as private (see PrivateNode).
    ''' </summary>
    Private m_Category As Long
    Private m_DtmType As Long
    ''' <summary>
    ''' Picks one language's text from a multi-language string by searching for the id written as
    ''' three digits. For example, Language 1031 (&amp;H407) gives a base id of 7 and a search for
    ''' "007"; if it is found, the text after those digits is cut at the next "|" by
    ''' clsStringUtil.NextString. If the code is absent, the first segment is used instead, after
    ''' skipping three leading characters when they are numeric.
    ''' </summary>
    Public Function GetStringById(ByRef id As Integer, ByVal lngstr As String) As String
        Dim idx As String
        Dim RetVal As String
        Dim lpos As Integer
        lpos = InStr(lngstr, Format(id, "000"))
        If lpos > 0 Then
            RetVal = Mid(lngstr, lpos + 3)
            idx = clsStringUtil.NextString(RetVal, "|", "", False)
        Else
            ' Fallback when the wanted language is missing: the first entry's own three-digit
            ' prefix must not appear in the result.
            If IsNumeric(Left(lngstr, 3)) Then
                idx = clsStringUtil.NextString(Mid(lngstr, 4), "|", "", False)
            Else
                idx = clsStringUtil.NextString(lngstr, "|", "", False)
            End If
        End If

        GetStringById = idx
    End Function
    '##ModelId=3D9144B50344
    Friend ReadOnly Property DTMFeature() As Long
        Get
            DTMFeature = m_DTMFeature
        End Get
    End Property

    '##ModelId=3D9144B503EA
    Friend ReadOnly Property Nicname() As String
        Get
            Nicname = m_Nicname
        End Get
    End Property

    '##ModelId=3D9144B5038E
    Friend ReadOnly Property Classname() As String
        Get
            Classname = m_Classname
        End Get
    End Property

    '##ModelId=3D9144B60029
    Friend ReadOnly Property DtmType() As Long
        Get
            DtmType = m_DtmType
        End Get
    End Property


    '##ModelId=3D91323001A0
    Public Function GetUserInterfaceProgId(ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String _
Implements PWID.IPACTwareControlInformation.GetUserInterfaceProgId
        Dim RetVal As String = ""
        Try
            modDebug.TraceIn()
            ' Only the About form type yields a control id; every other type returns the empty
            ' string.
            Select Case typ
                Case PWID.PACTwareEnumUserinterfaceType.PW_FRM_ABOUT
                    RetVal = "ctrlAbout"
            End Select
            modDebug.TraceOut(Nothing)
        Catch exc As Exception
            modDebug.ShowExeption(exc)
        End Try
        GetUserInterfaceProgId = RetVal
    End Function

    '##ModelId=3D9144B50241
    Public Function AddEventSink(ByVal sink As PWID.IPACTwareCatalogueNodeEvents) As Boolean _
Implements PWID.IPACTwareCatalogueNode.AddEventSink
        Dim RetVal As Boolean
        Dim desc As PWID.IPACTwareDescriptor
        Try
            modDebug.TraceIn()
            ' The sink must also implement IPACTwareDescriptor, because its id becomes the
            ' collection key. If it does not, the cast throws, the outer Catch reports the error,
            ' and the method returns False.
            desc = sink
            '--- add sink
            Try
                ' A duplicate id makes Collection.Add throw. That error is swallowed, so
                ' re-registering the same sink still returns True.
                m_CallbackCol.Add(sink, desc.id)
            Catch exc As Exception
            End Try
            RetVal = True
            modDebug.TraceOut(Nothing)
        Catch exc As Exception
            modDebug.ShowExeption(exc)
        End Try
        AddEventSink = RetVal
    End Function

    '##ModelId=3D9144B50251
    Public Function RemoveEventSink(ByVal sink As PWID.IPACTwareCatalogueNodeEvents) As Boolean _
Implements PWID.IPACTwareCatalogueNode.RemoveEventSink
        Dim RetVal As Boolean
        Dim desc As PWID.IPACTwareDescriptor
        Try
            modDebug.TraceIn()
            RetVal = False
            desc = sink
            '--- remove sink
            Try
                ' Removing an id that was never registered throws here, which leaves the result
                ' False.
                m_CallbackCol.Remove(desc.id)
                RetVal = True
            Catch exc As Exception
            End Try
            modDebug.TraceOut(Nothing)
        Catch exc As Exception
            modDebug.ShowExeption(exc)
        End Try
        RemoveEventSink = RetVal
    End Function

    '##ModelId=3D9144B50302
    Public Function GetPersistentData(ByVal Descriptor As PWID.IPACTwareDescriptor) As String _
Implements PWID.IPACTwareCatalogueNode.GetPersistentData
        Dim RetVal As String = ""
        Dim datset As clsDataSet
        Try
            modDebug.TraceIn()
            datset = Nothing
            Try
                ' A lookup of an unknown id throws and is ignored, so a missing entry makes the
                ' method return the empty string.
                datset = m_PersDataCol.Item(Descriptor.id)
            Catch exc As Exception
            End Try
            If Not datset Is Nothing Then
                RetVal = datset.Data
            End If
            modDebug.TraceOut(Nothing)
        Catch exc As Exception
            modDebug.ShowExeption(exc)
        End Try
        GetPersistentData = RetVal
    End Function

    '##ModelId=3D9144B50310
    Public Function SetPersistentData(ByVal Descriptor As PWID.IPACTwareDescriptor, ByVal data As String) As Boolean _
Implements PWID.IPACTwareCatalogueNode.SetPersistentData
        Dim RetVal As Boolean
        Dim callback As PWID.IPACTwareCatalogueNodeEvents
        Dim datset As clsDataSet
        Dim idx As Integer
        Try
            modDebug.TraceIn()
            Try
                ' Any earlier entry under the same id is removed first, so that the Add below does
                ' not fail on a duplicate key. This gives the call replace semantics.
                m_PersDataCol.Remove(Descriptor.id)
            Catch exc As Exception
            End Try
            datset = New clsDataSet(Descriptor.id, data)
            m_PersDataCol.Add(datset, Descriptor.id)
            '--- call event callback
            For idx = 1 To m_CallbackCol.Count
                callback = m_CallbackCol.Item(idx)
                callback.OnChange(Me)
            Next
            m_Changed = True
            RetVal = True
            modDebug.TraceOut(Nothing)
        Catch exc As Exception
            modDebug.ShowExeption(exc)
        End Try
        SetPersistentData = RetVal
    End Function

    '##ModelId=3D9144B40274
    Public ReadOnly Property Description() As String _
Implements PWID.IPACTwareCatalogueNode.Description
        Get
            ' Both Description and Name are resolved through GetStringById, using the low byte of
            ' the current language.
            Description = GetStringById(m_BaseLanguage, m_Description)
        End Get
    End Property

    '##ModelId=3D91323001CF
    Public ReadOnly Property DeviceObject() As PWID.IPACTwareDevice _
Implements PWID.IPACTwareCatalogueNode.DeviceObject
        Get
            DeviceObject = PWDO
        End Get
    End Property

    '##ModelId=3D91323002E3
    Public ReadOnly Property DeviceTypeid() As String _
Implements PWID.IPACTwareCatalogueNode.DeviceTypeid
        Get
            DeviceTypeid = m_DeviceTypeid
        End Get
    End Property

    '##ModelId=3D91323002C7
    Public ReadOnly Property Group() As String _
Implements PWID.IPACTwareCatalogueNode.Group
        Get
            Group = m_Group
        End Get
    End Property

    '##ModelId=3D91323002F1
    Public ReadOnly Property Icon() As System.Drawing.Icon _
Implements PWID.IPACTwareCatalogueNode.Icon
        Get
            Icon = m_Icon
        End Get
    End Property

    '##ModelId=3D9144B40272
    Public Property Language() As Integer _
Implements PWID.IPACTwareCatalogueNode.Language
        Get
            Language = m_Language
        End Get
        Set(ByVal Value As Integer)
            m_Language = Value
            ' For example, 1031 (&H407) And &HFF gives 7. Only this base-language byte selects the
            ' localized text, so regional variants of one language share the same strings.
            m_BaseLanguage = m_Language And &HFF
        End Set
    End Property

    '##ModelId=3D9144B40250
    Public ReadOnly Property Name() As String _
Implements PWID.IPACTwareCatalogueNode.Name
        Get
            Name = GetStringById(m_BaseLanguage, m_Name)
        End Get
    End Property

    '##ModelId=3D913230028B
    Public ReadOnly Property RequiredProtocols() As PWID.IPACTwareProtocolCollection _
Implements PWID.IPACTwareCatalogueNode.RequiredProtocols
        Get
            RequiredProtocols = m_RequiredProtocols
        End Get
    End Property

    '##ModelId=3D913230026D
    Public ReadOnly Property SupportedProtocols() As PWID.IPACTwareProtocolCollection _
Implements PWID.IPACTwareCatalogueNode.SupportedProtocols
        Get
            SupportedProtocols = m_SupportedProtocols
        End Get
    End Property

    '##ModelId=3D91323002E4
    Public ReadOnly Property Vendor() As String _
Implements PWID.IPACTwareCatalogueNode.Vendor
        Get
            Vendor = m_Vendor
        End Get
    End Property

    '##ModelId=3D91323002C7
    Public Property Visible() As Boolean _
Implements PWID.IPACTwareCatalogueNode.Visible
        Get
            Visible = m_Visible
        End Get
        Set(ByVal Value As Boolean)
            Dim callback As PWID.IPACTwareCatalogueNodeEvents
            Dim idx As Integer

            Try
                modDebug.TraceIn()
                ' The new value is stored before the sinks run, so any sink that reads Visible
                ' back sees the new value.
                m_Visible = Value
                '--- call event callback
                For idx = 1 To m_CallbackCol.Count
                    callback = m_CallbackCol.Item(idx)
                    callback.OnChange(Me)
                    callback.OnVisible(Me, Value)
                Next
                m_Changed = True
                modDebug.TraceOut(Nothing)
            Catch exc As Exception
                modDebug.ShowExeption(exc)
            End Try
        End Set
    End Property

    '##ModelId=3D9144B50176
    Public ReadOnly Property PrivateNode() As Boolean Implements PWID.IPACTwareCatalogueNode.PrivateNode
        Get
            ' Category 0 is the only value that makes the node private.
            PrivateNode = (m_Category = 0)
        End Get
    End Property

    '##ModelId=3D9144B5039E
    Public Function UseCaseSupported(ByVal usecase As PWID.PACTwareEnumDeviceUseCase) As Boolean _
Implements PWID.IPACTwareCatalogueNode.UseCaseSupported
        Dim RetVal As Boolean
        Try
            modDebug.TraceIn()
            RetVal = False
            Select Case usecase
                ' For example, if m_DTMFeature is 5 (bits 1 and 4), upload and compare are
                ' allowed, and import and export are refused.
                Case PWID.PACTwareEnumDeviceUseCase.ID_IMPORT, PWID.PACTwareEnumDeviceUseCase.ID_EXPORT
                    RetVal = ((m_DTMFeature And &H2I) <> 0)
                Case PWID.PACTwareEnumDeviceUseCase.ID_COMPARE
                    RetVal = ((m_DTMFeature And &H4I) <> 0)
                Case PWID.PACTwareEnumDeviceUseCase.ID_UPLOAD
                    RetVal = ((m_DTMFeature And &H1I) <> 0)
                ' Any use case that is not listed here is always treated as supported.
                Case Else
                    RetVal = True
            End Select
            modDebug.TraceOut(Nothing)
        Catch exc As Exception
            modDebug.ShowExeption(exc)
        End Try
        UseCaseSupported = RetVal
    End Function

    '##ModelId=3D9144B5025F
    Public ReadOnly Property Changed() As Boolean _
Implements PWID.IPACTwarePersistentData.Changed
        Get
            Changed = m_Changed
        End Get
    End Property

    '##ModelId=3D9144B50345
    Public Function GetData() As String _
Implements PWID.IPACTwarePersistentData.GetData
        Dim RetVal As String = ""
        Dim idx As Integer
        Dim dataset As clsDataSet
        Dim stmMem As System.IO.MemoryStream
        Dim rsxW As System.Resources.ResXResourceWriter
        Dim reqprot As PWID.IPACTwareProtocol
        Dim suppprot As PWID.IPACTwareProtocol

        Try
            modDebug.TraceIn()
            stmMem = New System.IO.MemoryStream
            ' The ResX writer produces XML into the memory stream. It is turned into text only
            ' after Close, below, has flushed the document.
            rsxW = New System.Resources.ResXResourceWriter(stmMem)

            '------------------------------------------------------------------------
            'Increase Format-Number in "Blocknr_Version" format
            '                           123456789012345678901234567890
            '                           Blocknr_Version
            '-----------------------------------------------------------------------------
            rsxW.AddResource(CCAT_VERSION, CAKTVERSION)
            rsxW.AddResource(CCAT_VISIBLE, m_Visible)
            rsxW.AddResource(CCAT_VENDOR, m_Vendor)
            rsxW.AddResource(CCAT_DESCRIPTION, m_Description)
            rsxW.AddResource(CCAT_DEVICETYPEID, m_DeviceTypeid)
            rsxW.AddResource(CCAT_GROUP, m_Group)
            rsxW.AddResource(CCAT_ICON, m_Icon)
            rsxW.AddResource(CCAT_NAME, m_Name)
            'Add required protocol-descriptions
            For idx = 1 To m_RequiredProtocols.Count
                reqprot = m_RequiredProtocols.Item(idx)
                rsxW.AddResource(CCAT_REQPROTOCOL & Trim(Str(idx)), reqprot.Id)
                rsxW.AddResource(CCAT_REQPROTOCOLNAME & Trim(Str(idx)), reqprot.Name)
            Next
            'Add supported protocol-descriptions
            For idx = 1 To m_SupportedProtocols.Count
                suppprot = m_SupportedProtocols.Item(idx)
                rsxW.AddResource(CCAT_SUPPPROTOCOL & Trim(Str(idx)), suppprot.Id)
                rsxW.AddResource(CCAT_SUPPPROTOCOLNAME & Trim(Str(idx)), suppprot.Name)
            Next
            rsxW.AddResource(CCAT_DTMFEATURE, m_DTMFeature)
            rsxW.AddResource(CCAT_NICNAME, m_Nicname)
            rsxW.AddResource(CCAT_CLASSNAME, m_Classname)
            rsxW.AddResource(CCAT_CATEGORY, m_Category)
            rsxW.AddResource(CCAT_DTMTYPE, m_DtmType)
            'Add added catalogue-node persistent data
            For idx = 1 To m_PersDataCol.Count
                dataset = m_PersDataCol(idx)
                rsxW.AddResource(CCAT_DATAID & Trim(Str(idx)), dataset.Key)
                rsxW.AddResource(CCAT_DATA & Trim(Str(idx)), dataset.Data)
            Next

            rsxW.Close()
            ' Serializing counts as saving, so the Changed flag is cleared here; if the writer
            ' fails, it stays set and the empty string is returned.
            m_Changed = False
            ' Decoding the stream keeps the byte order mark the writer emits, which is why
            ' HasSerializedObjectEntries strips a leading U+FEFF.
            RetVal = System.Text.Encoding.UTF8.GetString(stmMem.ToArray())
            modDebug.TraceOut(Nothing)
        Catch exc As Exception
            modDebug.ShowExeption(exc)
        End Try
        GetData = RetVal
    End Function

    '##ModelId=3D91323002B4
    Public Sub SetData(ByVal data As String) _
Implements PWID.IPACTwarePersistentData.SetData
        Dim stmMem As System.IO.MemoryStream
        Dim rsxR As System.Resources.ResXResourceReader
        Dim suppprotcol As clsProtocolCollection
        Dim reqptotcol As clsProtocolCollection
        Dim idx As Integer
        Dim protid As String
        Dim protname As String
        Dim dataid As String
        Dim data_data As String

        Try
            modDebug.TraceIn()
            modDebug.TraceOut(Nothing)
            ' Any data or metadata element with a mimetype other than the byte-array one, or with
            ' a type that IsPlainValueType refuses, rejects the whole block. The throw lands in the
            ' Catch below before any field is touched, so the node keeps its previous values.
            If HasSerializedObjectEntries(data) Then
                Throw New System.ArgumentException("Unsupported resource data format.", "data")
            End If
            stmMem = New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(data))
            rsxR = New System.Resources.ResXResourceReader(stmMem)
            ' Each GetEntry call passes a per-key default for data that lacks the entry, so a
            ' block from an older writer can still load.
            m_Visible = GetEntry(rsxR, CCAT_VISIBLE, True)
            m_Vendor = GetEntry(rsxR, CCAT_VENDOR, "<UNKNOWN>")
            m_Description = GetEntry(rsxR, CCAT_DESCRIPTION, "")
            m_DeviceTypeid = GetEntry(rsxR, CCAT_DEVICETYPEID, "")
            m_Group = GetEntry(rsxR, CCAT_GROUP, "")
            m_Icon = GetEntry(rsxR, CCAT_ICON, Nothing)
            m_Name = GetEntry(rsxR, CCAT_NAME, "")
            'Read supported protocol-descriptions
            idx = 1
            suppprotcol = New clsProtocolCollection
            ' The loop stops at the first index whose protocol id comes back as Nothing, so a gap
            ' in numbering drops every later protocol.
            Do
                protid = GetEntry(rsxR, CCAT_SUPPPROTOCOL & Trim(Str(idx)), Nothing)
                If protid Is Nothing Then
                    Exit Do
                End If
                protname = GetEntry(rsxR, CCAT_SUPPPROTOCOLNAME & Trim(Str(idx)), "")
                Call suppprotcol.Add(New PWUtil3.clsProtocol(protid, protname))
                idx = idx + 1
            Loop
            m_SupportedProtocols = suppprotcol
            'Read required protocol-descriptions
            idx = 1
            reqptotcol = New clsProtocolCollection
            Do
                protid = GetEntry(rsxR, CCAT_REQPROTOCOL & Trim(Str(idx)), Nothing)
                If protid Is Nothing Then
                    Exit Do
                End If
                protname = GetEntry(rsxR, CCAT_REQPROTOCOLNAME & Trim(Str(idx)), "")
                Call reqptotcol.Add(New PWUtil3.clsProtocol(protid, protname))
                idx = idx + 1
            Loop
            m_RequiredProtocols = reqptotcol

            m_DTMFeature = GetEntry(rsxR, CCAT_DTMFEATURE, 0)
            m_Nicname = GetEntry(rsxR, CCAT_NICNAME, "")
            m_Classname = GetEntry(rsxR, CCAT_CLASSNAME, "")
            ' 0S is a Short literal, but the value is stored into the Long m_Category field.
            m_Category = GetEntry(rsxR, CCAT_CATEGORY, 0S)
            m_DtmType = GetEntry(rsxR, CCAT_DTMTYPE, 0)
            'Read persistent data description
            idx = 1
            ' The persistent-data collection is replaced rather than cleared. A duplicate DataId
            ' makes the keyed Add throw, and in that case the fields assigned above keep their new
            ' values, the collection is left partly filled, and Changed is left unchanged.
            m_PersDataCol = New Collection
            Do
                dataid = GetEntry(rsxR, CCAT_DATAID & Trim(Str(idx)), Nothing)
                If dataid Is Nothing Then
                    Exit Do
                End If
                data_data = GetEntry(rsxR, CCAT_DATA & Trim(Str(idx)), "")
                Call m_PersDataCol.Add(New clsDataSet(dataid, data_data), dataid)
                idx = idx + 1
            Loop
            m_Changed = False
        Catch exc As Exception
            modDebug.ShowExeption(exc)
        End Try
    End Sub

    ''' <summary>
    ''' Scans the raw ResX XML before any deserialization happens. It returns True as soon as a data
    ''' or metadata element either has no mimetype and a type that IsPlainValueType rejects, or has
    ''' a mimetype other than the byte-array one. Malformed XML makes the reader throw, and that
    ''' error propagates to the Catch in SetData.
    ''' </summary>
    Private Shared Function HasSerializedObjectEntries(ByVal data As String) As Boolean
        Dim settings As New System.Xml.XmlReaderSettings
        ' DTDs are ignored and no resolver is set, so the scan never loads external content.
        settings.DtdProcessing = System.Xml.DtdProcessing.Ignore
        settings.XmlResolver = Nothing
        ' GetData's text starts with the byte order mark the resource writer puts first.
        Using reader As System.Xml.XmlReader = System.Xml.XmlReader.Create(New System.IO.StringReader(data.TrimStart(ChrW(&HFEFF))), settings)
            While reader.Read()
                If reader.NodeType = System.Xml.XmlNodeType.Element AndAlso _
                   (reader.LocalName = "data" OrElse reader.LocalName = "metadata") Then
                    Dim mimetype As String = reader.GetAttribute("mimetype")
                    If mimetype Is Nothing AndAlso Not IsPlainValueType(reader.GetAttribute("type")) Then
                        Return True
                    End If
                    If mimetype IsNot Nothing AndAlso _
                       Not String.Equals(mimetype, System.Resources.ResXResourceWriter.ByteArraySerializedObjectMimeType, StringComparison.Ordinal) Then
                        Return True
                    End If
                End If
            End While
        End Using
        Return False
    End Function

    ''' <summary>
    ''' True when an entry without mimetype names no type, one of the simple value types that
    ''' GetData writes as plain text, or the null reference it writes for a node without icon.
    ''' </summary>
    Private Shared Function IsPlainValueType(ByVal typeName As String) As Boolean
        If typeName Is Nothing Then
            Return True
        End If
        ' An assembly-qualified name such as "System.String, mscorlib, ..." is cut at the first
        ' comma, which leaves "System.String" for the comparison.
        Dim baseName As String = typeName.Split(","c)(0).Trim()
        Return baseName = "System.String" OrElse baseName = "System.Boolean" OrElse _
               baseName = "System.Int16" OrElse baseName = "System.Int32" OrElse baseName = "System.Int64" OrElse _
               baseName = "System.Resources.ResXNullRef"
    End Function

    '##ModelId=3D9144B602E4
    Public Function LockData() As Boolean _
Implements PWID.IPACTwarePersistentData.LockData
        Dim RetVal As Boolean
        Try
            modDebug.TraceIn()
            ' Locking always succeeds; the method does no other work.
            RetVal = True
            modDebug.TraceOut(Nothing)
        Catch exc As Exception
            modDebug.ShowExeption(exc)
        End Try
        LockData = RetVal
    End Function

    Public ReadOnly Property ParentNode() As PWID.IPACTwareDescriptor _
Implements PWID.IPACTwarePersistentData.ParentNode
        Get
            ' The persistent data's parent descriptor is the same device object that DeviceObject
            ' returns.
            ParentNode = PWDO
        End Get
    End Property

    '##ModelId=3D9144B602F2
    Public Function UnlockData() As Boolean _
Implements PWID.IPACTwarePersistentData.UnlockData
        UnlockData = True
        Try
            modDebug.TraceIn()
            modDebug.TraceOut(Nothing)
        Catch exc As Exception
            modDebug.ShowExeption(exc)
        End Try
    End Function

    '##ModelId=3D9144B400C3
    Public Sub New()
        MyBase.New()
        ' A new node starts visible, with empty protocol lists. Setting Language through the
        ' property also derives m_BaseLanguage, so Name and Description resolve straight away.
        m_Visible = True
        m_SupportedProtocols = New clsProtocolCollection
        m_RequiredProtocols = New clsProtocolCollection
        Language = MainLanguage.SelectedLCID
    End Sub

    '##ModelId=3D91323101B4
    Public Sub New(ByVal nicname As String, _
                    ByVal classname As String, _
                    ByVal name As String, _
                    ByVal description As String, _
                    ByVal vendor As String, _
                    ByVal group As String, _
                    ByVal icon As Drawing.Icon, _
                    ByVal suppcol As PWID.IPACTwareProtocolCollection, _
                    ByVal reqcol As PWID.IPACTwareProtocolCollection, _
                    ByVal dtmfeature As Long, _
                    ByVal category As Long, _
                    ByVal dtmtype As Long, _
                    ByVal devicetypid As String)

        ' The default constructor runs first. The assignments below then replace its protocol
        ' collections with the caller's collections, and the callback and persistent-data
        ' collections are recreated empty.
        Me.New()
        Language = MainLanguage.SelectedLCID
        m_Nicname = nicname
        m_Classname = classname
        m_DTMFeature = dtmfeature
        m_Category = category
        m_DtmType = dtmtype
        m_DeviceTypeid = devicetypid
        m_Name = name
        m_Description = description
        m_Vendor = vendor
        m_Group = group
        m_Icon = icon
        m_SupportedProtocols = suppcol
        m_RequiredProtocols = reqcol
        m_CallbackCol = New Collection
        m_PersDataCol = New Collection
        m_Visible = True
    End Sub

End Class
