' Builds a catalogue of DTM components registered as subkeys of a Components registry key, and
' passes project-node events on to registered sinks. GetCatalogueNodes starts a progress action
' whose callback, ScanDtmsCallback, runs the whole scan. For each subkey it creates the COM class
' and reads localized texts, type flags, an icon and protocol interfaces, then reports the
' collected clsCatalogueNode objects through DoOnGetCatalogueNodesCallback. Requests to create or
' delete nodes, including creation from blobs, are checked and queued as clsActionData on m_Action
' instead of being run at once. Initialise must run first because it sets the shared kernel, log,
' database and language globals that the scan and SetLanguage read. Terminate clears those globals
' and releases the COM references gathered by AddObjGarbagePtr.
Imports PWID
Imports PWUtil3
Imports PACTwareHelper
Imports PACTwareDTM
Imports PWDO_PWIDL.clsActionData
Imports PWDO_PWIDL.clsCatalogueNode
Imports PWDO_PWIDL.clsCatalogueNodeCollection
Imports System.Threading
Imports System.Resources

Public Class clsPWDO
    Inherits clsPWBase

    Implements IPACTwareDevice
    Implements IPACTwareDevice2
    Implements IPACTwareDeviceInt
    Implements IPACTwareControlInformation


    ''' <summary>
    ''' Language description file name handed to clsLanguage in Initialise.
    ''' </summary>
    Private Const LANGDESFILE As String = "PWPWILNG"

    ''' <summary>
    ''' Dispose aborts this thread when one is set and then clears the field.
    ''' </summary>
    Private m_CreateCatalogueThread As Thread = Nothing

    ''' <summary>
    ''' Sinks registered through IPACTwareDevice.AddEventSink, keyed by their descriptor id; they
    ''' are told only about operations that succeeded.
    ''' </summary>
    Private m_CallbackCol As New clsCollection
    ''' <summary>
    ''' Sinks registered through IPACTwareDevice2, keyed the same way; they get every event together
    ''' with its success flag.
    ''' </summary>
    Private m_CallbackCol2 As New clsCollection

    ''' <summary>
    ''' True while the START branch of ScanDtmsCallback is running; STOPVALID asks the user for
    ''' confirmation only during that time.
    ''' </summary>
    Private m_ScanStarted As Boolean
    ''' <summary>
    ''' Created anew by each GetCatalogueNodes; the scan sets its Max and calls SetState once per
    ''' registry section.
    ''' </summary>
    Private m_ScanProgress As clsProgessAction
    ''' <summary>
    ''' Set when the user confirms a stop; GetCatalogueNodes resets it before each scan and turns it
    ''' into the scan's result.
    ''' </summary>
    Private m_ScanCancel As Boolean

    ''' <summary>
    ''' Queue for create and delete requests; the public methods return whatever AddAction returns.
    ''' </summary>
    Private m_Action As New clsAction

    ''' <summary>
    ''' IUnknown pointers gathered by AddObjGarbagePtr; created in the constructor and released one
    ''' by one in Terminate.
    ''' </summary>
    Private m_ObjPtrCol As clsCollection

    ''' <summary>
    ''' Sends a delete outcome to both sink lists: sinks of the first interface hear only of
    ''' successes, while sinks of the second interface always get the flag. The Nothing checks cover
    ''' calls made after Dispose has cleared the lists.
    ''' </summary>
    Friend Sub DoOnDeleteNodeCallback(ByVal node As IPACTwareProjectNode, ByVal success As Boolean)
        Dim ob As Object
        If success And Not m_CallbackCol Is Nothing Then
            For Each ob In m_CallbackCol
                Dim ev As IPACTwareDeviceEvents = ob
                ev.OnDeleteNode(node)
            Next ob
        End If
        If Not m_CallbackCol2 Is Nothing Then
            For Each ob In m_CallbackCol2
                Dim ev As IPACTwareDeviceEvents2 = ob
                ev.OnDeleteNode(node, success)
            Next ob
        End If
    End Sub
    ''' <summary>
    ''' Same two-level notification as for deletes; the second interface also receives the parent
    ''' node.
    ''' </summary>
    Friend Sub DoOnCreateNodeCallback(ByVal parent As IPACTwareProjectNode, ByVal node As IPACTwareProjectNode, ByVal success As Boolean)
        Dim ob As Object
        If success And Not m_CallbackCol Is Nothing Then
            For Each ob In m_CallbackCol
                Dim ev As IPACTwareDeviceEvents = ob
                ev.OnCreateNode(node)
            Next ob
        End If
        If Not m_CallbackCol2 Is Nothing Then
            For Each ob In m_CallbackCol2
                Dim ev As IPACTwareDeviceEvents2 = ob
                ev.OnCreateNode(parent, node, success)
            Next ob
        End If
    End Sub
    ''' <summary>
    ''' Same two-level notification for moves, passing both the new and the old parent node.
    ''' </summary>
    Friend Sub DoOnMoveNodeCallback(ByVal node As IPACTwareProjectNode, ByVal newparentnode As IPACTwareProjectNode, ByVal oldparentnode As IPACTwareProjectNode, ByVal success As Boolean)
        Dim ob As Object
        If success And Not m_CallbackCol Is Nothing Then
            For Each ob In m_CallbackCol
                Dim ev As IPACTwareDeviceEvents = ob
                ev.OnMoveNode(node, newparentnode, oldparentnode)
            Next ob
        End If
        If Not m_CallbackCol2 Is Nothing Then
            For Each ob In m_CallbackCol2
                Dim ev As IPACTwareDeviceEvents2 = ob
                ev.OnMoveNode(node, newparentnode, oldparentnode, success)
            Next ob
        End If
    End Sub
    ''' <summary>
    ''' Delivers a catalogue collection; ScanDtmsCallback calls this once, after its section loop,
    ''' with success True.
    ''' </summary>
    Friend Sub DoOnGetCatalogueNodesCallback(ByVal nodes As IPACTwareCatalogueNodeCollection, ByVal success As Boolean)
        Dim ob As Object
        If success And Not m_CallbackCol Is Nothing Then
            For Each ob In m_CallbackCol
                Dim ev As IPACTwareDeviceEvents = ob
                ev.OnGetCatalogueNodes(nodes)
            Next ob
        End If
        If Not m_CallbackCol2 Is Nothing Then
            For Each ob In m_CallbackCol2
                Dim ev As IPACTwareDeviceEvents2 = ob
                ev.OnGetCatalogueNodes(nodes, success)
            Next ob
        End If
    End Sub

    ''' <summary>
    ''' Progress callback for clsProgessAction. GetCatalogueNodes passes Me as the data object, so
    ''' scanobject is this same instance. STOPVALID decides whether a stop may go ahead, and START
    ''' runs the whole scan synchronously. Any other state matches no Case and returns the default
    ''' False.
    ''' </summary>
    Private Function ScanDtmsCallback(ByVal state As clsProgessAction.CALLBACK_TYPE, ByVal dataobject As Object) As Boolean
        Dim scanobject As clsPWDO = dataobject

        Select Case state
            ' While a scan is running, message 1201 is shown with the second button as default.
            ' Any answer but Yes returns False; Yes records the cancel and returns True. When no
            ' scan is running, True is returned without asking.
            Case clsProgessAction.CALLBACK_TYPE.STOPVALID
                If scanobject.m_ScanStarted Then
                    If Not ShowMessage(1201S, PACTwareEnumMessageTypes.ID_MSG_QUESTION Or _
                                      PACTwareEnumMessageTypes.ID_MSG_YESNO Or _
                                      PACTwareEnumMessageTypes.ID_MSG_DEFAULTBUTTON2, 0, "") _
                                      = PACTwareEnumMessageReturn.ID_MSGRC_YES Then
                        Return False
                    Else
                        m_ScanCancel = True
                    End If
                End If
                Return True

            Case clsProgessAction.CALLBACK_TYPE.START
                scanobject.m_ScanStarted = True

                ' cnc collects the nodes; catcoll is the same object seen through the interface
                ' that the sinks receive.
                Dim cnc As New clsCatalogueNodeCollection
                Dim catcoll As IPACTwareCatalogueNodeCollection = cnc

                Dim sections As Collection

                ' Each subkey is one registered component. When the key is missing, an empty
                ' collection takes its place, so the loop runs zero times and an empty catalogue
                ' is still reported.
                sections = clsRegistry.EnumerateSections(Microsoft.Win32.Registry.LocalMachine, "Software\PACTware Edition 2\Components")
                If sections Is Nothing Then
                    sections = New Collection
                End If

                ' SetState gets a 1-based index, so with 3 sections the progress goes 1, 2, 3 of
                ' 3. If SetState returns False the loop stops, but the nodes gathered so far are
                ' still reported after the loop.
                scanobject.m_ScanProgress.Max = sections.Count
                For index As Integer = 1 To sections.Count
                    Dim sectionname As String = CType(sections.Item(index), String)
                    PWBOLog.Add(PWDO, PACTwareEnumLogTyp.ID_LOG_DEBUG, "PW-IDL DTM: " & sectionname)
                    If Not scanobject.m_ScanProgress.SetState(index, sectionname) Then
                        Exit For
                    End If

                    Dim vendor As String = clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, _
                                                                "Software\PACTware Edition 2\Components", _
                                                                sectionname, "Vendor", "")
                    ' A numeric vendor such as 42 becomes "<42>"; a blank or whitespace-only
                    ' vendor becomes a placeholder text.
                    If IsNumeric(vendor) Then
                        vendor = "<" & vendor & ">"
                    ElseIf Trim$(vendor) = "" Then
                        vendor = "<UNKONWN VENDOR>"
                    End If
                    Dim group As String = clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, _
                                                                "Software\PACTware Edition 2\Components", _
                                                                sectionname, "Group", "")
                    Dim dtm As PACTwareConfigDTM = Nothing
                    Dim dtmerror As String = ""
                    Dim id As String = ""
                    Dim DataDescriptor As String = ""
                    Dim DataCaption As String = ""
                    Dim DtmType As Long = 0
                    Dim new_icon As Icon = Nothing

                    ' The key's unnamed default value is the ProgID given to CreateObject. When it
                    ' is empty, nothing is created and descriptor, caption and icon keep their
                    ' empty values.
                    Dim classstring As String = clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, _
                                                                        "Software\PACTware Edition 2\Components", _
                                                                        sectionname, "", "")
                    PWBOLog.Add(PWDO, PACTwareEnumLogTyp.ID_LOG_DEBUG, " CASS: " & classstring)
                    If classstring <> "" Then
                        Try
                            dtm = CreateObject(classstring)
                        Catch ex As Exception
                            ' A creation failure is kept as "number - description" and later
                            ' becomes the caption of the error entry.
                            dtmerror = Trim(Str$(Err.Number)) & " - " & Err.Description
                        End Try

                        If Not dtm Is Nothing Then
                            With dtm
                                Try
                                    ' Each member access on the late-bound object has its own Try,
                                    ' so a component that lacks one member is still catalogued.
                                    .typename = sectionname
                                Catch
                                End Try
                                Try
                                    .SetDefaultParameters()
                                Catch
                                End Try

                                id = sectionname
                                ' An FDT DTM describes its device type itself (IDtmInformation); that
                                ' XML is then the entry's device type id, as catalogue and add-ins read it.
                                Try
                                    ' When GetInformation is missing or throws, id keeps the
                                    ' section name.
                                    id = CObj(dtm).GetInformation()
                                Catch
                                End Try

                                DataDescriptor = ""
                                DataCaption = ""
                                Dim lcid As Integer
                                ' For each loaded language the component is switched to that LCID
                                ' and asked for resource strings 201 and 202. Each entry is a
                                ' three-digit LCID, then the text, then "|". Example: LCID 1031
                                ' And 255 gives 7, so the text "Sensor" becomes "007Sensor|".
                                If MainLanguage.LanguageCount > 0 Then
                                    For jj As Short = 1 To MainLanguage.LanguageCount
                                        lcid = MainLanguage.GetLanguageLcid(jj - 1)
                                        ' Only the low byte of the LCID is kept and passed to the
                                        ' component.
                                        lcid = lcid And 255
                                        Try
                                            .Language = lcid
                                        Catch ex As Exception
                                        End Try

                                        Dim rp_string As String
                                        Try
                                            ' A missing string 201 falls back to the section name,
                                            ' so each language still has a descriptor entry; a
                                            ' missing 202 leaves that language out of the caption.
                                            rp_string = .LoadResString(201)
                                        Catch ex As Exception
                                            rp_string = sectionname
                                        End Try
                                        DataDescriptor = DataDescriptor & Format$(lcid, "000") & rp_string & "|"

                                        Try
                                            rp_string = .LoadResString(202)
                                            DataCaption = DataCaption & Format$(lcid, "000") & rp_string & "|"
                                        Catch ex As Exception
                                        End Try
                                    Next jj
                                Else
                                    ' With no languages loaded, one entry is written under "000";
                                    ' a missing caption string gives "000|".
                                    Dim rp_string As String
                                    Try
                                        rp_string = .LoadResString(201)
                                    Catch ex As Exception
                                        rp_string = sectionname
                                    End Try
                                    DataDescriptor = "000" & rp_string & "|"

                                    Try
                                        rp_string = .LoadResString(202)
                                    Catch ex As Exception
                                        rp_string = ""
                                    End Try
                                    DataCaption = "000" & rp_string & "|"
                                End If

                                ' A nonzero DTMType registry value is used as it is; only 0 starts
                                ' probing the component.
                                DtmType = clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, _
                                                                             "Software\PACTware Edition 2\Components", _
                                                                             sectionname, "DTMType", 0)
                                Dim checktyp As Integer
                                If DtmType = 0 Then
                                    ' The probe saves the current dtmtype, writes each candidate
                                    ' flag and ORs into DtmType those the component reads back
                                    ' unchanged, then restores the saved value. For j 9 and 10
                                    ' checktyp keeps the ID_EXTRA5 value. If the first read fails,
                                    ' _DTMTYPE stays 0 and 0 is written back.
                                    Dim _DTMTYPE As Integer
                                    Try
                                        _DTMTYPE = .dtmtype
                                    Catch ex As Exception
                                    End Try
                                    For j As Short = 0 To 10
                                        Select Case j
                                            Case 0 : checktyp = enumDTMType.ID_DEVICE
                                            Case 1 : checktyp = enumDTMType.ID_COMMUNICATION
                                            Case 2 : checktyp = enumDTMType.ID_NAVIGATION
                                            Case 3 : checktyp = enumDTMType.ID_DATA
                                            Case 4 : checktyp = enumDTMType.ID_EXTRA1
                                            Case 5 : checktyp = enumDTMType.ID_EXTRA2
                                            Case 6 : checktyp = enumDTMType.ID_EXTRA3
                                            Case 7 : checktyp = enumDTMType.ID_EXTRA4
                                            Case 8 : checktyp = enumDTMType.ID_EXTRA5
                                        End Select
                                        Try
                                            .dtmtype = checktyp
                                            If .dtmtype = checktyp Then
                                                DtmType = DtmType Or checktyp
                                            End If
                                        Catch ex As Exception
                                        End Try
                                    Next
                                    Try
                                        .dtmtype = _DTMTYPE
                                    Catch
                                    End Try
                                End If

                                new_icon = Nothing
                                Try
                                    Dim picture As Object
                                    picture = Nothing
                                    ' The picture at resource 101 is saved to temp.tmp in the
                                    ' application path and read back as an Icon. Any failure is
                                    ' logged and leaves new_icon Nothing, so the protocol-based
                                    ' default below applies.
                                    picture = .LoadResPicture(101, 1)
                                    If Not picture Is Nothing Then
                                        Dim picclass As clsPicture = New clsPictureClass
                                        picclass.SaveOlePicture(PACTware.Path & "temp.tmp", picture)
                                        Dim sr As New IO.StreamReader(PACTware.Path & "temp.tmp")
                                        new_icon = New Icon(sr.BaseStream)
                                        ' Closing the reader frees temp.tmp before the next
                                        ' component writes the same file.
                                        sr.Close()
                                    End If
                                Catch ex As Exception
                                    PWBOLog.Add(Me, PACTwareEnumLogTyp.ID_LOG_ERROR, "Icon not loadable. Error: " & ex.Message)
                                End Try
                            End With
                        Else
                            ' Creation failed: the entry shows the section name as descriptor and
                            ' the error text as caption, with an icon loaded from this assembly's
                            ' resources next to clsPWDO's type.
                            DataDescriptor = "000" & sectionname & "|"
                            DataCaption = "000" & dtmerror & "|"
                            new_icon = New Icon(dataobject.GetType(), "LOADERROR.ico")
                        End If
                    End If

                    ' Category defaults to 0 and DTMFeature to -1 when the registry values are
                    ' absent.
                    Dim category As Long = clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, _
                                                                   "Software\PACTware Edition 2\Components", _
                                                                   sectionname, "Category", 0S)
                    Dim devicefeature As Long = clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, _
                                                             "Software\PACTware Edition 2\Components", _
                                                             sectionname, "DTMFeature", -1)

                    ' Interfaces are read as numbered pairs: ParentInterface and ChildInterface,
                    ' then ParentInterface1 and ChildInterface1, and so on. Trim removes the
                    ' leading space Str$ adds, so index 2 gives "ParentInterface2". Parent codes
                    ' fill the supported list and child codes fill the required list.
                    Dim supported_protocolls As New clsProtocolCollection
                    Dim required_protocolls As New clsProtocolCollection
                    Dim ip_name As String
                    Dim interfaceindex As Short = 0
                    Do
                        Dim parent_interface As Integer = clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, _
                                                                   "Software\PACTware Edition 2\Components", _
                                                                   sectionname, "ParentInterface" & IIf(interfaceindex = 0, "", Trim(Str$(interfaceindex))), CShort(-1))
                        ' Only a missing parent value (-1) ends the loop; a missing child value
                        ' never does.
                        If parent_interface = CInt(-1) Then
                            Exit Do
                        End If
                        ' The code, formatted as eight hex digits, is looked up in the Protocols
                        ' section of PWIDL.INI. The ';'-delimited piece returned by NextString,
                        ' upper-cased, becomes the protocol name, and the whole entry goes to
                        ' clsProtocol.
                        Dim parent_protocol As String = clsInifile.GetSettingIni(PACTware.Path & "PWIDL.INI", "Protocols", clsStringUtil.FormatHexString(parent_interface, "00000000"), "")
                        If parent_protocol <> "" Then
                            ip_name = UCase$(clsStringUtil.NextString(parent_protocol, ";", "", False))
                            Dim new_protocol As New clsProtocol(ip_name, parent_protocol)
                            ' An Add failure is ignored, so one protocol problem does not drop the
                            ' component.
                            Try
                                supported_protocolls.Add(new_protocol)
                            Catch ex As Exception
                            End Try
                        Else
                            PWBOLog.Add(PWDO, PACTwareEnumLogTyp.ID_LOG_DEBUG, " PARENTINTERFACE <" & clsStringUtil.FormatHexString(parent_interface, "00000000") & "> not found!")
                        End If
                        Dim child_interface As Integer = clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, _
                                                               "Software\PACTware Edition 2\Components", _
                                                               sectionname, "ChildInterface" & IIf(interfaceindex = 0, "", Trim(Str$(interfaceindex))), CShort(-1))
                        Dim child_protocol As String = clsInifile.GetSettingIni(PACTware.Path & "PWIDL.INI", "Protocols", clsStringUtil.FormatHexString(child_interface, "00000000"), "")
                        If child_protocol <> "" Then
                            ip_name = UCase$(clsStringUtil.NextString(child_protocol, ";", "", False))
                            Dim new_protocol As New clsProtocol(ip_name, child_protocol)
                            Try
                                required_protocolls.Add(new_protocol)
                            Catch ex As Exception
                            End Try
                        Else
                            PWBOLog.Add(PWDO, PACTwareEnumLogTyp.ID_LOG_DEBUG, " CHILDINTERFACE <" & clsStringUtil.FormatHexString(child_interface, "00000000") & "> not found!")
                        End If
                        interfaceindex += 1S
                    Loop

                    ' Default icon when none was loaded: both lists filled gives GATEWAY, only
                    ' supported gives DEVICE, only required gives COMMUNICATION, and neither
                    ' leaves the node without an icon.
                    If new_icon Is Nothing Then
                        If supported_protocolls.Count > 0 Then
                            If required_protocolls.Count > 0 Then
                                new_icon = New Icon(scanobject.GetType(), "GATEWAY.ICO")
                            Else
                                new_icon = New Icon(scanobject.GetType(), "DEVICE.ICO")
                            End If
                        ElseIf required_protocolls.Count > 0 Then
                            new_icon = New Icon(scanobject.GetType(), "COMMUNICATION.ICO")
                        End If
                    End If

                    ' A node is added for every section that was processed, including sections
                    ' whose creation failed or whose class string is empty.
                    Dim node As New clsCatalogueNode(sectionname, classstring, _
                                                     DataDescriptor, DataCaption, _
                                                     vendor, group, _
                                                     new_icon, _
                                                     required_protocolls, supported_protocolls, _
                                                     devicefeature, _
                                                     category, DtmType, id)
                    cnc.Add(node)

                    Try
                        ' The component is asked through Escape to delete itself before the
                        ' reference is dropped. When dtm is Nothing the call throws and the
                        ' exception is swallowed.
                        dtm.Escape(dtm, "PACTWARE_DELETE_DTM", 0)
                    Catch ex As Exception
                    End Try
                    dtm = Nothing
                Next

                ' The collection is reported with True even after an early stop or a cancel; a
                ' cancel shows only in the return value.
                scanobject.DoOnGetCatalogueNodesCallback(catcoll, True)
                scanobject.m_ScanStarted = False
                If Not m_ScanCancel Then
                    Return True
                Else
                    Return False
                End If
        End Select

    End Function

    ''' <summary>
    ''' Reloads the menu captions from the language tables under this class's type name, with the
    ''' third argument as default text. It then has each clsProjectNode in the current project
    ''' refresh its own texts. Nodes of other types are skipped, and without a project only the menu
    ''' strings change.
    ''' </summary>
    Private Sub SetLanguage()
        Dim type As String = TypeName(Me)
        MenuParameterStr = MainLanguage.GetString(type, "MenuParameter", "Parameter")
        MenuOnlineStr = MainLanguage.GetString(type, "MenuOnline", "&Online Parameter")
        MenuOfflineStr = MainLanguage.GetString(type, "MenuOffline", "O&ffline Parameter")
        MenuMeasurementStr = MainLanguage.GetString(type, "MenuMeasurement", "&Messwert")
        MenuDiagnosisStr = MainLanguage.GetString(type, "MenuDiagnosis", "&Diagnose")
        MenuTrendStr = MainLanguage.GetString(type, "MenuTrend", "&Trend")
        MenuSimulateStr = MainLanguage.GetString(type, "MenuSimulate", "&Simulation")
        MenuServiceStr = MainLanguage.GetString(type, "MenuService", "Ser&vice")
        MenuSetValueStr = MainLanguage.GetString(type, "MenuSetValue", "&Sollwert")
        MenuAnalyseStr = MainLanguage.GetString(type, "MenuAnalyse", "&Gerätestruktur Upload")

        If PWBO.Project Is Nothing = False Then
            Dim coll As IPACTwareProjectNodeCollection = PWBO.Project.Collection
            Dim ii As Integer
            For ii = 1 To coll.Count
                Dim node As IPACTwareProjectNode = coll.Item(ii)
                If TypeOf node Is clsProjectNode Then
                    CType(node, clsProjectNode).SetLanguage()
                End If
            Next ii
        End If
    End Sub

    ''' <summary>
    ''' GetIUnknownForObject adds a COM reference that keeps obj alive until Terminate releases the
    ''' stored pointer. Exceptions are swallowed, for example after Terminate has set the list to
    ''' Nothing.
    ''' </summary>
    Friend Sub AddObjGarbagePtr(ByVal obj As Object)
        Try
            Dim ptr As IntPtr
            ptr = System.Runtime.InteropServices.Marshal.GetIUnknownForObject(obj)
            m_ObjPtrCol.Add(ptr, Nothing, Nothing, Nothing)
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Gives other classes in this assembly access to the list of first-interface sinks.
    ''' </summary>
    Friend ReadOnly Property aCallbackCol() As clsCollection
        Get
            Return m_CallbackCol
        End Get
    End Property

#Region "  Interfaces IPACTwareDevice, IPACTwareDevice2, IPACTwareDeviceInt"

#Region "  IPACTwareDescriptor"

    ''' <summary>
    ''' Fixed values this object reports through its descriptor interface.
    ''' </summary>
    Public Overrides ReadOnly Property IPACTwareInfomation_Name() As String
        Get
            Return "PWDO_PWIDL"
        End Get
    End Property

    Public Overrides ReadOnly Property IPACTwareDescriptor_id() As String
        Get
            Return "{F458DA44-A6FB-4e01-BF22-996C8918C143}"
        End Get
    End Property

    Public Overrides ReadOnly Property IPACTwareDescriptor_typ() As PWID.PACTwareEnumObjectTyp
        Get
            Return PWID.PACTwareEnumObjectTyp.ID_PWDO
        End Get
    End Property

#End Region


#Region "  IPACTwareDevice"

    ''' <summary>
    ''' The sink must also implement IPACTwareDescriptor, and its id is the key. Any call that
    ''' completes without an exception returns True; a failed cast or Add goes to ShowExeption and
    ''' returns False.
    ''' </summary>
    Public Function AddEventSink(ByVal sink As IPACTwareDeviceEvents2) As Boolean Implements PWID.IPACTwareDevice2.AddEventSink
        Dim bret As Boolean = False
        Try
            TraceIn()
            Dim ds As IPACTwareDescriptor = sink
            bret = m_CallbackCol2.Add(sink, ds.id, Nothing, Nothing)
            bret = True

            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return bret
    End Function

    ''' <summary>
    ''' Removal is by the sink's descriptor id; the result comes from the collection's Remove.
    ''' </summary>
    Public Function RemoveEventSink(ByVal sink As IPACTwareDeviceEvents2) As Boolean Implements PWID.IPACTwareDevice2.RemoveEventSink
        Dim bret As Boolean = False
        Try
            TraceIn()
            Dim ds As IPACTwareDescriptor = sink
            bret = m_CallbackCol2.Remove(ds.id)
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return bret
    End Function

    ''' <summary>
    ''' Exceptions while reading the id or adding are swallowed and the call still returns True;
    ''' only a failed cast to IPACTwareDescriptor returns False.
    ''' </summary>
    Public Function IPACTwareDevice_AddEventSink(ByVal sink As IPACTwareDeviceEvents) As Boolean Implements PWID.IPACTwareDevice.AddEventSink
        Dim bret As Boolean = False
        Try
            TraceIn()
            Dim ds As IPACTwareDescriptor = sink
            Try
                m_CallbackCol.Add(sink, ds.id, Nothing, Nothing)
            Catch ex As Exception
            End Try
            bret = True
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return bret
    End Function

    ''' <summary>
    ''' Returns True even when Remove throws, because that exception is swallowed; only a failed
    ''' cast returns False.
    ''' </summary>
    Public Function IPACTwareDevice_RemoveEventSink(ByVal sink As IPACTwareDeviceEvents) As Boolean Implements PWID.IPACTwareDevice.RemoveEventSink
        Dim bret As Boolean = False
        Try
            TraceIn()
            Dim ds As IPACTwareDescriptor = sink
            Try
                m_CallbackCol.Remove(ds.id)
                bret = True
            Catch ex As Exception
            End Try
            bret = True
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return bret
    End Function

    ''' <summary>
    ''' Takes the catalogue node directly or from the clipboard node. Before queuing a create action
    ''' it applies a placement rule on protocols; the result is AddAction's, or False when rejected
    ''' or when an exception occurs.
    ''' </summary>
    Public Function CreateNode(ByVal parent As PWID.IPACTwareProjectNode, ByVal clipboard As PWID.IPACTwareProjectNode, ByVal cataloguenode As PWID.IPACTwareCatalogueNode) As Boolean Implements PWID.IPACTwareDevice.CreateNode
        Dim bret As Boolean = False
        Try
            TraceIn()

            bret = True
            If bret = True Then
                ' With neither a catalogue node nor a clipboard node there is nothing to create
                ' from.
                If cataloguenode Is Nothing And clipboard Is Nothing Then
                    bret = False
                End If
            End If
            If bret = True Then
                If cataloguenode Is Nothing Then
                    cataloguenode = clipboard.CatalogueObject
                End If
            End If

            If Not parent Is Nothing Then
                If parent.CatalogueObject.DeviceObject Is PWDO Then
                    bret = True
                End If
            Else
                bret = True
            End If

            ' A root node (parent Nothing) is allowed only when it requires no protocol. Under a
            ' parent, at least one required protocol Id must equal a supported Id of the parent's
            ' catalogue entry. Example: required {HART} with a parent supporting {PROFIBUS, HART}
            ' matches on the second inner pass. An empty required list under a parent is rejected
            ' because the loop never runs.
            If bret = True Then
                If parent Is Nothing Then
                    If cataloguenode.RequiredProtocols.Count > 0 Then
                        bret = False
                    End If
                Else
                    bret = False
                    For ii As Integer = 1 To cataloguenode.RequiredProtocols.Count
                        Dim RequiredProtocol As IPACTwareProtocol = cataloguenode.RequiredProtocols.Item(ii)
                        For kk As Integer = 1 To parent.CatalogueObject.SupportedProtocols.Count
                            Dim SupportedProtocol As IPACTwareProtocol = parent.CatalogueObject.SupportedProtocols.Item(kk)
                            If SupportedProtocol.Id = RequiredProtocol.Id Then
                                bret = True
                                Exit For
                            End If
                        Next
                        If bret = True Then
                            Exit For
                        End If
                    Next
                End If
            End If

            If bret = True Then

                Dim adata As New clsActionData(clsActionData.PWIDL_ACTION_ITEM.ID_CREATE_NODE, parent, cataloguenode, clipboard, Nothing, "", Nothing)
                bret = m_Action.AddAction(adata)

            End If

            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return bret
    End Function

    Public Function DeleteNode(ByVal node As PWID.IPACTwareProjectNode, ByVal deletepermanent As Boolean) As Boolean Implements PWID.IPACTwareDevice.DeleteNode
        Dim bret As Boolean = False
        Try
            TraceIn()

            bret = True


            ' The node is queued for deletion with no checks here; the result is AddAction's.
            Dim adata As New clsActionData(clsActionData.PWIDL_ACTION_ITEM.ID_DELETE_NODE, Nothing, Nothing, Nothing, node, "", Nothing)
            bret = m_Action.AddAction(adata)

            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return bret
    End Function

    ''' <summary>
    ''' Starts the scan in a progress dialog titled by the localized "Search" text. The nodes arrive
    ''' through DoOnGetCatalogueNodesCallback, not through the return value. The result is True only
    ''' when Start succeeds and the user did not confirm a cancel.
    ''' </summary>
    Public Function GetCatalogueNodes() As Boolean Implements PWID.IPACTwareDevice.GetCatalogueNodes
        Dim bret As Boolean = False
        Try
            TraceIn()

            ' Resetting the flag first keeps a cancel from an earlier scan from failing this one.
            m_ScanCancel = False
            Dim dialogstr As String = MainLanguage.GetString("clsPWDO", "Search", "Suche PW-IDL DTMs ...")
            m_ScanProgress = New clsProgessAction(AddressOf ScanDtmsCallback, Me, dialogstr)
            If m_ScanProgress.Start() Then
                bret = True
            End If
            If bret = True Then
                bret = Not m_ScanCancel
            End If
            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return bret
    End Function

    ''' <summary>
    ''' The getter reads the selected LCID; the setter switches the language tables and then
    ''' reapplies menu and project-node texts through SetLanguage.
    ''' </summary>
    Public Property Language() As Integer Implements PWID.IPACTwareDevice.Language
        Get
            Return MainLanguage.SelectedLCID
        End Get
        Set(ByVal Value As Integer)
            MainLanguage.SetLanguageLcid(Value, False) '  paint language in menus or daughter windows
            SetLanguage()
        End Set
    End Property


#End Region


#Region "  IPACTwareDevice2"

    Public Function MoveNode(ByVal node As PWID.IPACTwareProjectNode, ByVal newparentnode As PWID.IPACTwareProjectNode) As Boolean Implements PWID.IPACTwareDevice.MoveNode
        Dim bret As Boolean = False
        Try
            TraceIn()

            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return bret
    End Function

    ''' <summary>
    ''' Stores the same kernel object in several globals typed by role (log, errors, UI, window
    ''' collection), then creates the shared event, path and language helpers. It must run before
    ''' scanning or blob creation, which use PWBO, PACTware.Path and MainLanguage.
    ''' </summary>
    Public Function Initialise(ByVal kernel As PWID.IPACTwareKernel) As Boolean Implements PWID.IPACTwareDeviceInt.Initialise
        Dim bret As Boolean = False
        Try
            TraceIn()

            PWBO = kernel
            PWBOLog = kernel
            PWBOError = kernel
            PWPOUiKernel = PWBO.UserInterface
            PWPOWindowCol = PWBO.UserInterface
            PWDB = PWBO.Database
            PWDO = Me

            PWIDLEvent = New clsPACTwareEvent

            PACTware = New clsPACTware
            MainLanguage = New clsLanguage(PACTware, LANGDESFILE, "PWHLPGER.CHM", "GER", "Deutsch", 1031)

            ' Setting Language already calls SetLanguage, so the Else branch applies the texts
            ' only when no switch took place; either way they are applied exactly once.
            If CType(Me, IPACTwareDevice).Language <> kernel.Language Then
                CType(Me, IPACTwareDevice).Language = kernel.Language
            Else
                SetLanguage()
            End If

            bret = True

            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return bret
    End Function

    ''' <summary>
    ''' Clears the globals set by Initialise and releases the stored COM pointers.
    ''' </summary>
    Public Sub Terminate() Implements PWID.IPACTwareDeviceInt.Terminate
        Try
            TraceIn()

            PWBO = Nothing
            PWBOLog = Nothing
            PWBOError = Nothing
            PWPOUiKernel = Nothing
            PWPOWindowCol = Nothing
            PWDB = Nothing
            PWDO = Nothing

            PACTware = Nothing

            MainLanguage = Nothing

            PWIDLEvent = Nothing


            ' Each stored pointer is released once, for the reference AddObjGarbagePtr took;
            ' references other holders took stay theirs.
            Dim ptr As IntPtr
            ' The collection is 1-based. A failed Release is ignored so the remaining pointers are
            ' still released.
            For ii As Integer = 1 To m_ObjPtrCol.Count()
                ptr = m_ObjPtrCol.Item(ii, Nothing)
                Try
                    System.Runtime.InteropServices.Marshal.Release(ptr)
                Catch
                End Try
            Next
            m_ObjPtrCol = Nothing

            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Sub

#End Region

#End Region

#Region "  Interface IPACTwareControlInformation"

    ''' <summary>
    ''' Rebuilds a catalogue node from persisted data through its IPACTwarePersistentData interface.
    ''' If SetData throws, the exception is reported and Nothing is returned.
    ''' </summary>
    Public Function CreateCatalogueNodeFromBlob(ByVal data As String) As IPACTwareCatalogueNode Implements IPACTwareDeviceInt.CreateCatalogueNodeFromBlob
        Dim bret As IPACTwareCatalogueNode = Nothing
        Try
            TraceIn()

            Dim tempnode As New clsCatalogueNode
            Dim daten As IPACTwarePersistentData = tempnode
            daten.SetData(data)
            bret = tempnode

            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return bret
    End Function

    Public Function CreateNodeFromBlob(ByVal parentnode As IPACTwareDescriptor, ByVal data As String) As Boolean Implements IPACTwareDeviceInt.CreateNodeFromBlob
        Dim bret As Boolean = False
        Try
            TraceIn()

            ' The blob is a ResX document, encoded as UTF-8 into a stream and read for the Id,
            ' Vendor and Nicname entries.
            Dim ms As New IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(data))
            Dim read As New ResXResourceReader(ms)
            Dim id As String = GetEntry(read, "Id", "")
            Dim vendorname As String = GetEntry(read, "Vendor", "")
            Dim nicname As String = GetEntry(read, "Nicname", "")

            ' Catalogue Node suchen
            Dim CatCol As IPACTwareCatalogueNodeCollection = PWBO.Catalogue
            Dim ii As Integer

            ' Each catalogue entry of this assembly's node type whose Nicname and Vendor both
            ' match gets its own create action, carrying the stored id and the reader for later
            ' use. With several matches the last AddAction result is returned; with none the
            ' result is False.
            For ii = 1 To CatCol.Count
                Dim intcatnode As IPACTwareCatalogueNode = CatCol.Item(ii)
                If TypeOf intcatnode Is clsCatalogueNode Then
                    Dim catnode As clsCatalogueNode = intcatnode
                    If catnode.Nicname = nicname Then
                        If CType(catnode, IPACTwareCatalogueNode).Vendor = vendorname Then
                            Dim adata As New clsActionData(clsActionData.PWIDL_ACTION_ITEM.ID_CREATE_NODE_FROMBLOB, parentnode, catnode, Nothing, Nothing, id, read)
                            bret = m_Action.AddAction(adata)
                        End If
                    End If
                End If
            Next ii

            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return bret
    End Function

    Public Function CreateNodeFromClipboardBlob(ByVal parentnode As IPACTwareDescriptor, ByVal data As String) As String Implements IPACTwareDeviceInt.CreateNodeFromClipboardBlob
        Dim bret As String = ""
        Try
            TraceIn()

            Dim ms As New IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(data))
            Dim read As New ResXResourceReader(ms)
            ' A new GUID replaces any stored id, so the node created from the clipboard gets an id
            ' of its own.
            Dim id As String = clsGuid.GetGuid
            Dim vendorname As String = GetEntry(read, "Vendor", "")
            Dim nicname As String = GetEntry(read, "Nicname", "")

            ' Catalogue Node suchen
            Dim CatCol As IPACTwareCatalogueNodeCollection = PWBO.Catalogue
            Dim ii As Integer

            For ii = 1 To CatCol.Count
                Dim intcatnode As IPACTwareCatalogueNode = CatCol.Item(ii)
                If TypeOf intcatnode Is clsCatalogueNode Then
                    Dim catnode As clsCatalogueNode = intcatnode
                    If catnode.Nicname = nicname Then
                        If CType(catnode, IPACTwareCatalogueNode).Vendor = vendorname Then
                            Dim adata As New clsActionData(clsActionData.PWIDL_ACTION_ITEM.ID_CREATE_NODE_FROMBLOB, parentnode, catnode, Nothing, Nothing, id, read)
                            bret = m_Action.AddAction(adata)
                        End If
                    End If
                End If
            Next ii
            ' The new id is returned whether or not a matching catalogue entry was found; an
            ' exception leaves the empty string.
            bret = id

            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return bret
    End Function

    ''' <summary>
    ''' The properties UI type maps to "ctrlProperties"; every other value, including unknown ones,
    ''' maps to "ctrlParameter".
    ''' </summary>
    Public Function GetUserInterfaceProgId(ByVal typ As PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String Implements IPACTwareControlInformation.GetUserInterfaceProgId
        Dim bret As String = ""
        Try
            TraceIn()


            Select Case typ
                Case PACTwareEnumUserinterfaceType.PW_FRM_PROPERTIES
                    bret = "ctrlProperties"
                Case Else
                    bret = "ctrlParameter"
            End Select

            TraceOut(Nothing)
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        Return bret
    End Function

#End Region


#Region "  Constructors / Destructors / Cleanup / Reset"

    Public Sub New()
        MyBase.New()
        ' The pointer list is created here, while the other collections are created in their
        ' declarations; Terminate sets it to Nothing.
        m_ObjPtrCol = New clsCollection
    End Sub

    ''' <summary>
    ''' When disposing, a set catalogue thread is aborted first. If Abort throws, the exception is
    ''' reported, False is returned and the fields stay as they are. Otherwise the thread, both sink
    ''' lists and the action queue are cleared, after which the DoOn callbacks skip their loops.
    ''' </summary>
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim bret As Boolean = False
        If disposing Then
            Try
                If Not m_CreateCatalogueThread Is Nothing Then
                    m_CreateCatalogueThread.Abort(Nothing)
                End If
                bret = True
            Catch ex As Exception
                ShowExeption(ex)
            End Try
        Else
            bret = True
        End If
        If bret Then
            m_CreateCatalogueThread = Nothing
            m_CallbackCol = Nothing
            m_CallbackCol2 = Nothing
            m_Action = Nothing
        End If

        Return bret
    End Function


#End Region


End Class
