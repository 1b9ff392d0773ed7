' Wraps HART communication over an FDT channel. Requests are built by filling placeholders in
' fixed XML templates and handed to the channel. Replies come back through the
' IFdtCommunicationEvents handlers, which read one attribute from the response XML and raise it
' again as a simpler event, passing on the invoke id they received. A session runs in this order:
' ConnectRequest, then OnConnected supplies the communication reference, which TransactionRequest
' and DisconnectRequest then need. The remaining helpers decode a hex reply into a clsDevice, then
' use the values stored there as keys into an extra XML catalog of follow-up commands and sub
' device types.
Imports System.Xml
Imports Jigfdt.Fdt100

Public Class clsFdtCommunicationLayer
    Implements IFdtCommunicationEvents

    ''' <summary>
    ''' Raised by OnConnectResponse for every connect reply, even when parsing failed; bSuccess is
    ''' True only when a non-empty communication reference was read, and later requests must pass
    ''' that reference.
    ''' </summary>
    Public Event OnConnected(ByVal sInvokeId As String, ByVal sCommunicationReference As String, ByVal bSuccess As Boolean)
    Public Event OnDisconnected(ByVal sInvokeId As String)
    ''' <summary>
    ''' sOnlineData is the hex text of the reply's byteArray attribute, or Nothing when the reply
    ''' could not be parsed.
    ''' </summary>
    Public Event OnTransactionFinished(ByVal sInvokeId As String, ByVal sOnlineData As String)

    ''' <summary>
    ''' Placeholders in these templates are filled with String.Replace, and the values are not
    ''' XML-escaped, so callers must pass text that is already valid inside an attribute.
    ''' </summary>
    Private Const SXML_CONNECT_REQUEST As String = "<?xml version=""1.0""?><FDT xmlns=""x-schema:FDTHARTCommunicationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml""><ConnectRequest fdt:tag =""$(TAG)""><ShortAddress shortAddress=""$(ADDR)""/></ConnectRequest></FDT>"
    Private Const SXML_DISCONNECT_REQUEST As String = "<?xml version=""1.0""?><FDT xmlns=""x-schema:FDTHARTCommunicationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml""><DisconnectRequest communicationReference=""$(COMM_REF)""/></FDT>"
    ''' <summary>
    ''' $(COMM_DATA) is replaced by a whole CommunicationData element, or by nothing when there is
    ''' no payload.
    ''' </summary>
    Private Const SXML_DATAEXCHANGE_REQUEST As String = "<?xml version=""1.0""?><FDT xmlns=""x-schema:FDTHARTCommunicationSchema.xml"" xmlns:fdt=""x-schema:FDTDataTypesSchema.xml""><DataExchangeRequest commandNumber=""$(CMD)"" communicationReference=""$(COMM_REF)"">$(COMM_DATA)</DataExchangeRequest></FDT>"

    Public Sub OnAbort(ByVal communicationReference As String) Implements IFdtCommunicationEvents.OnAbort

    End Sub

    ''' <summary>
    ''' Reads the communicationReference attribute of the ConnectResponse element; any load or
    ''' lookup exception is swallowed so that OnConnected still fires, with bSuccess False.
    ''' </summary>
    Public Sub OnConnectResponse(ByVal invokeId As String, ByVal response As String) Implements IFdtCommunicationEvents.OnConnectResponse

        Dim bSuccess As Boolean
        Dim oChannel As IFdtCommunication
        Dim oXmlUtil As clsXml = New clsXml
        Dim oElement As XmlElement
        Dim sCommunicationRef As String

        Try
            bSuccess = False

            oXmlUtil.LoadXml(response)
            oElement = oXmlUtil.GetFirstElement("x:ConnectResponse")
            sCommunicationRef = oXmlUtil.GetInformationByElement(oElement, "communicationReference")

            ' In VB a Nothing string compares equal to "", so a failed lookup also leaves bSuccess
            ' False.
            If sCommunicationRef <> "" Then
                bSuccess = True
            End If

        Catch ex As Exception

        End Try

        oXmlUtil = Nothing
        oChannel = Nothing

        RaiseEvent OnConnected(invokeId, sCommunicationRef, bSuccess)

    End Sub

    Public Sub OnDisconnectResponse(ByVal invokeId As String, ByVal response As String) Implements IFdtCommunicationEvents.OnDisconnectResponse
        RaiseEvent OnDisconnected(invokeId)
    End Sub

    ''' <summary>
    ''' Reads the byteArray attribute from the CommunicationData child of DataExchangeResponse and
    ''' passes it on through OnTransactionFinished; the event fires whether or not parsing
    ''' succeeded.
    ''' </summary>
    Public Sub OnTransactionResponse(ByVal invokeId As String, ByVal response As String) Implements IFdtCommunicationEvents.OnTransactionResponse

        Dim bSuccess As Boolean
        Dim oChannel As IFdtCommunication
        Dim oXmlUtil As clsXml = New clsXml
        Dim oElement As XmlElement
        Dim strData As String = Nothing
        Try
            bSuccess = False

            oXmlUtil.LoadXml(response)
            oElement = oXmlUtil.GetFirstElement("x:DataExchangeResponse/fdt:CommunicationData")
            strData = oXmlUtil.GetInformationByElement(oElement, "byteArray")

            If strData <> "" Then
                bSuccess = True
            End If
        Catch ex As Exception

        End Try

        oXmlUtil = Nothing
        oChannel = Nothing

        RaiseEvent OnTransactionFinished(invokeId, strData)

    End Sub

    ''' <summary>
    ''' Builds a DataExchangeRequest for one command on an open connection and sends it. The result
    ''' only says whether the channel accepted the request; the reply arrives later via
    ''' OnTransactionResponse. Returns False if building or sending throws, since bRet keeps its
    ''' default.
    ''' </summary>
    Public Function TransactionRequest(ByVal sInvokeId As String, ByRef oChannel As IFdtChannel, ByRef sCommunicationRef As String, ByVal sCommand As String, ByVal sCommunicationData As String) As Boolean

        Dim bRet As Boolean
        Dim sRequest As String
        Dim sDataTag As String
        Dim oChannelBase As IFdtCommunication
        Dim oXmlUtil As clsXml = New clsXml

        Try
            sRequest = SXML_DATAEXCHANGE_REQUEST
            sRequest = sRequest.Replace("$(CMD)", sCommand)
            sRequest = sRequest.Replace("$(COMM_REF)", sCommunicationRef)

            sDataTag = ""
            ' Example: sCommand "0", empty data and reference "R1" give an empty
            ' DataExchangeRequest with commandNumber="0" and communicationReference="R1"; with
            ' data "0102" it gets a CommunicationData child with byteArray="0102".
            If sCommunicationData <> "" Then
                sDataTag = "<fdt:CommunicationData byteArray=""$(COMM_DATA)"" />"
                sDataTag = sDataTag.Replace("$(COMM_DATA)", sCommunicationData)
            End If

            sRequest = sRequest.Replace("$(COMM_DATA)", sDataTag)

            ' The channel is used through its IFdtCommunication interface; if the object does not
            ' implement it, the cast throws and the function returns False.
            oChannelBase = oChannel
            bRet = oChannelBase.TransactionRequest(sInvokeId, sRequest)
        Catch ex As Exception

            ex = Nothing
        End Try

        oChannelBase = Nothing
        TransactionRequest = bRet

    End Function

    ''' <summary>
    ''' Sends a connect request for one device short address; a Nothing channel returns False
    ''' without any call. The invoke id also becomes the fdt:tag of the request.
    ''' </summary>
    Public Function ConnectRequest(ByVal sInvokeId As String, ByVal sAddr As String, ByRef oChannel As IFdtChannel) As Boolean

        Dim bRet As Boolean
        Dim channelBase As IFdtCommunication

        Try
            'connect comm dtm to device
            If Not (oChannel Is Nothing) Then

                channelBase = oChannel

                Dim Req As String = SXML_CONNECT_REQUEST
                Req = Req.Replace("$(TAG)", sInvokeId)
                Req = Req.Replace("$(ADDR)", sAddr)

                ' Me is passed as the event sink, which is how replies reach the
                ' IFdtCommunicationEvents handlers of this class.
                bRet = channelBase.ConnectRequest(Me, sInvokeId, "036D1498-387B-11D4-86E1-00E0987270B9", Req)
            End If

        Catch ex As Exception
            bRet = False

        End Try

        channelBase = Nothing
        ConnectRequest = bRet

    End Function
    ''' <summary>
    ''' Closes the connection named by the reference from OnConnected. Like ConnectRequest, it
    ''' returns False on a Nothing channel or on any exception, and the reply is reported through
    ''' OnDisconnected.
    ''' </summary>
    Public Function DisconnectRequest(ByVal sInvokeId As String, ByVal sCommunicationReference As String, ByVal oChannel As IFdtChannel) As Boolean

        Dim bRet As Boolean
        Dim channelBase As IFdtCommunication

        Try
            'disconnect comm dtm from device
            If Not (oChannel Is Nothing) Then

                channelBase = oChannel

                Dim Req As String = SXML_DISCONNECT_REQUEST
                Req = Req.Replace("$(COMM_REF)", sCommunicationReference)

                bRet = channelBase.DisconnectRequest(sInvokeId, Req)
            End If

        Catch ex As Exception
            bRet = False

        End Try

        channelBase = Nothing
        DisconnectRequest = bRet

    End Function
    Public Function Abort() As Boolean

    End Function
    ''' <summary>
    ''' Decodes a hex string two characters per byte into the online scan fields of oDevice, in this
    ''' order: skipped byte, manufacturer, device type, skipped byte, command revision, device
    ''' revision level, software revision, hardware revision, skipped byte, then all remaining text
    ''' as the device id. No Try surrounds it, so a string too short for these reads makes Substring
    ''' throw to the caller.
    ''' </summary>
    Public Function ExtractCommandZeroData(ByVal sData As String, ByRef oDevice As clsDevice) As Boolean
        Dim iManuf As Integer
        Dim iDevType As Integer
        Dim iCmdRevision As Integer
        Dim iDeviceRevLevel As Integer
        Dim iSoftwareRevision As Integer
        Dim iHardwareRevision As Integer
        Dim sManuf As String
        Dim sDevType As String
        Dim sCmdRevision As String
        Dim sDeviceRevLevel As String
        Dim sSoftwareRevision As String
        Dim sHardwareRevision As String
        Dim sDeviceId As String
        Dim bRet

        bRet = False
        If Not (oDevice Is Nothing) Then

            sData = sData.Remove(0, 2)  'Remove first byte

            sManuf = sData.Substring(0, 2)
            sData = sData.Remove(0, 2)
            iManuf = Integer.Parse(sManuf, System.Globalization.NumberStyles.HexNumber)
            ' Example: "26" becomes "38  (0x26)"; GetAdditionalCommands and ExtractSubDeviceType
            ' read back the number before the first space.
            oDevice.OnlineScan_ManufacturerId = CStr(iManuf) & "  (0x" & sManuf & ")"

            sDevType = sData.Substring(0, 2)
            sData = sData.Remove(0, 2)
            iDevType = Integer.Parse(sDevType, System.Globalization.NumberStyles.AllowHexSpecifier)
            oDevice.OnlineScan_DeviceType = CStr(iDevType) & "  (0x" & sDevType & ")"

            sData = sData.Remove(0, 2)
            sCmdRevision = sData.Substring(0, 2)
            sData = sData.Remove(0, 2)
            iCmdRevision = Integer.Parse(sCmdRevision, System.Globalization.NumberStyles.HexNumber)
            oDevice.OnlineScan_UniversalCommandRevision = CStr(iCmdRevision)

            sDeviceRevLevel = sData.Substring(0, 2)
            sData = sData.Remove(0, 2)
            iDeviceRevLevel = Integer.Parse(sDeviceRevLevel, System.Globalization.NumberStyles.HexNumber)
            oDevice.OnlineScan_DeviceRevisionLevel = CStr(iDeviceRevLevel)

            sSoftwareRevision = sData.Substring(0, 2)
            sData = sData.Remove(0, 2)
            iSoftwareRevision = Integer.Parse(sSoftwareRevision, System.Globalization.NumberStyles.HexNumber)
            oDevice.OnlineScan_SoftwareRevision = CStr(iSoftwareRevision)

            sHardwareRevision = sData.Substring(0, 2)
            sData = sData.Remove(0, 2)
            ' Integer division by 8 keeps the upper five bits of the byte: "21" is 33, and 33 \ 8
            ' gives 4.
            iHardwareRevision = Integer.Parse(sHardwareRevision, System.Globalization.NumberStyles.HexNumber) \ 8
            oDevice.OnlineScan_HardwareRevision = CStr(iHardwareRevision)

            sData = sData.Remove(0, 2)
            ' Remaining text such as "123456" is stored as "0x123456".
            sDeviceId = sData
            oDevice.OnlineScan_DeviceId = "0x" & sDeviceId

        End If
        ' Success means both identity fields were set; a Nothing device returns False.
        If Not (oDevice Is Nothing) AndAlso (oDevice.OnlineScan_ManufacturerId <> "" And oDevice.OnlineScan_DeviceType <> "") Then
            bRet = True
        End If
        ExtractCommandZeroData = bRet
    End Function

    ''' <summary>
    ''' Looks up, in a caller-supplied XML catalog, the extra command and payload for the device
    ''' identified by ExtractCommandZeroData. sCommand and sData are cleared first and are
    ''' meaningful only when True is returned.
    ''' </summary>
    Public Function GetAdditionalCommands(ByVal sAdditionalXml As String, ByRef oDevice As clsDevice, ByRef sCommand As String, ByRef sData As String) As Boolean

        Dim bRet As Boolean = False
        Dim sDevType As String
        Dim sManuf As String
        Dim iPos As Integer

        Dim oXmlUtil As clsXml = New clsXml
        Dim oElement As XmlElement

        Dim sPath As String

        sCommand = ""
        sData = ""
        bRet = True
        Try
            oXmlUtil.LoadXml(sAdditionalXml)
        Catch ex As Exception
            bRet = False
        End Try

        If bRet Then
            bRet = False
            ' Takes the decimal part before the first space, e.g. "38" from "38  (0x26)"; a field
            ' without a space makes Substring throw, and this runs outside the Try.
            iPos = oDevice.OnlineScan_ManufacturerId.IndexOf(" ")
            sManuf = oDevice.OnlineScan_ManufacturerId.Substring(0, iPos)
            iPos = oDevice.OnlineScan_DeviceType.IndexOf(" ")
            sDevType = oDevice.OnlineScan_DeviceType.Substring(0, iPos)
            ' Example path for manufacturer 38 and type 5:
            ' /root/deviceIdentList[@manufacturerId='38']/deviceType[@DeviceTypeId='5']/DataExchangeRequest.
            sPath = "/root/deviceIdentList[@manufacturerId='" + sManuf + "']/deviceType[@DeviceTypeId='" + sDevType + "']/DataExchangeRequest"

            oElement = oXmlUtil.GetFirstElement(sPath)
            If Not oElement Is Nothing Then
                sCommand = oXmlUtil.GetInformationByElement(oElement, "commandNumber")

                oElement = oXmlUtil.GetFirstElement("CommunicationData", oElement)
                sData = oXmlUtil.GetInformationByElement(oElement, "byteArray")

                ' Both commandNumber and the byteArray of the nested CommunicationData must be
                ' non-empty for True.
                If sCommand <> "" And sData <> "" Then
                    bRet = True
                End If

            Else
                bRet = False
            End If
        End If


        oXmlUtil = Nothing
        GetAdditionalCommands = bRet
    End Function
    ''' <summary>
    ''' Matches the hex reply sData against the expected DataExchangeResponse payloads listed for
    ''' this device in the catalog; on a hit, it stores the SubDeviceTypeId of the enclosing subType
    ''' in oDevice.
    ''' </summary>
    Public Function ExtractSubDeviceType(ByVal sData As String, ByRef oDevice As clsDevice, ByVal sAdditionalXml As String) As Boolean

        Dim bRet As Boolean = False
        Dim sDevType As String
        Dim sManuf As String
        Dim iPos As Integer

        Dim oXmlUtil As clsXml = New clsXml
        Dim oElement As XmlElement
        Dim onode As XmlNode
        Dim sPath As String

        bRet = True
        Try
            oXmlUtil.LoadXml(sAdditionalXml)
        Catch ex As Exception
            bRet = False
        End Try

        If bRet Then
            bRet = False
            iPos = oDevice.OnlineScan_ManufacturerId.IndexOf(" ")
            sManuf = oDevice.OnlineScan_ManufacturerId.Substring(0, iPos)
            iPos = oDevice.OnlineScan_DeviceType.IndexOf(" ")
            sDevType = oDevice.OnlineScan_DeviceType.Substring(0, iPos)
            ' The reply text goes into the XPath literal unchanged, so only an exact byteArray
            ' string match finds a subType.
            sPath = "/root/deviceIdentList[@manufacturerId='" + sManuf + "']/deviceType[@DeviceTypeId='" + sDevType + "']/subDeviceList/subType/DataExchangeResponse/CommunicationData[@byteArray='" + sData + "']"

            oElement = oXmlUtil.GetFirstElement(sPath)
            If Not oElement Is Nothing Then
                ' Two steps up lead from CommunicationData through DataExchangeResponse to the
                ' subType element that carries SubDeviceTypeId.
                onode = oElement.ParentNode
                onode = onode.ParentNode
                sData = oXmlUtil.GetInformationByElement(onode, "SubDeviceTypeId")
                ' The field is written even when the attribute is empty, and in that case False is
                ' returned.
                oDevice.OnlineScan_SubDeviceType = sData
                If sData <> "" Then
                    bRet = True
                End If
            Else
                bRet = False
            End If
        End If


        oXmlUtil = Nothing
        ExtractSubDeviceType = bRet
    End Function
End Class
