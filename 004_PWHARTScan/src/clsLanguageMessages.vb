' Provides localized UI texts from a Localization.xml file held in one shared XmlDocument. The
' constructor creates and loads that document, so an instance must exist before the shared lookups
' return real text, and Destroy drops it again. GetErrorMessage, GetMessage and GetMenuMessage
' each turn an enum value into an id such as "Message.TitleMain" and pass it to GetXmlParameter.
' GetXmlParameter picks the current UI language, falls back to &H409 when that language is absent,
' and substitutes line breaks and the assembly version into the text.
Option Strict Off
Option Explicit On
Imports System.Xml
Imports System.reflection

Public Class clsLanguageMessages
    ''' <summary>
    ''' The file name is appended directly to PWAddin.WorkDir, so WorkDir must end with a path
    ''' separator.
    ''' </summary>
    Private Const c_strLocalization_Xml As String = "Localization.xml"
    Private Const c_strXmlPathTemplate As String = "//Languages/LCID[@value=""$(LCID)""]/Text[@value=""$(ID)""]"
    ''' <summary>
    ''' Used only to test whether any entry exists for the current language.
    ''' </summary>
    Private Const c_strXmlLanguageTemplate As String = "//Languages/LCID[@value=""$(LCID)""]"
    Private Const c_iDefaultLanguage As Long = &H409 'default language is english
    ''' <summary>
    ''' Overwritten from PWPOUiKernel.Language on every GetXmlParameter call, so a value set through
    ''' LCID lasts only until the next lookup.
    ''' </summary>
    Private Shared m_Lcid As Long
    Public Shared Property LCID() As Long
        Get
            LCID = m_Lcid
        End Get
        Set(ByVal Value As Long)
            m_Lcid = Value
        End Set
    End Property
    ''' <summary>
    ''' Shared by all instances; each New replaces and reloads it.
    ''' </summary>
    Private Shared m_XmlLang As XmlDocument
    ''' <summary>
    ''' A load failure is reported through PWBOError and leaves an empty document, so every lookup
    ''' then returns the not-found text.
    ''' </summary>
    Private Function ReadXmlLang()
        Try
            m_XmlLang.Load(PWAddin.WorkDir & c_strLocalization_Xml)
        Catch ex As Exception
            modGlobalVariables.PWBOError.Add(Me, "Error reading ""Localization.xml"" file!")
        End Try
    End Function
    Public Enum enumErrorMessages
        InternalError
        ErrorTransaction
        ErrorConnection
        ErrorDisconnection
        ErrorCommDtmOnline
        ErrorStartScan
        ErrorLoadXml
        ErrorInfoScanStarted
        ErrorInfoScanStopped
    End Enum
    ''' <summary>
    ''' Example: ErrorConnection looks up "ErrorMessage.ErrorConnection".
    ''' </summary>
    Public Shared Function GetErrorMessage(ByVal ErrorMessage As enumErrorMessages) As String
        Dim strCatalog As String
        strCatalog = "ErrorMessage." & ErrorMessage.ToString
        GetErrorMessage = GetXmlParameter(strCatalog)
    End Function
    Public Enum enumMessages
        TitleDeveloper
        HelpFile
        HelpPageName
        ProgressFdtScan
        ProgressOnlineScan
        ProgressOnlineDeviceInfo
        CancelCurrentOperation
        CancelWait
        CreateDtm
        CreateDtmInfo
        ConfigAutoScan
        ConfigAutoConnectAfter
        ConfigAutoUpload
        ConfigAutoAddFound
        ConfigAutoCloseWindow
        ConfigAutoConnectBefore
        ConnectCommDtm
        ConnectCommDtmInfo
        ConnectFoundDtms
        ConnectFoundDtmsInfo
        UploadFoundDtms
        UploadFoundDtmsInfo
        ConfigMinimizeWindow
        ConfigSaveAs
        ConfigAdditionalScan
        ButtonLoadXml
        ButtonClearXml
        ButtonClearLog
        ButtonApplyScan
        ButtonStartScan
        ButtonStopScan
        ButtonMatch
        ButtonClose
        ButtonCancel
        ButtonTooltipApplyScan
        ButtonTooltipStartScan
        ButtonTooltipStopScan
        ButtonTooltipMinimize
        ButtonTooltipHelp
        ButtonTooltipMatch
        HeaderOnlineScanData
        HeaderDtmInfo
        HeaderScanInfo
        HeaderComments
        TabSettings
        TabTopology
        TabAdvanced
        TabAbout
        TabLog
        DTMInfoDeviceType
        DTMInfoManufacturerId
        DTMInfoName
        DTMInfoVendor
        DTMInfoDescription
        DTMInfoVersion
        DTMInfoSubDeviceType
        DTMInfoMatchCommentOk
        DTMInfoMatchCommentFail
        DTMInfoMatchCommentDtmNotFound
        DTMInfoMatchCommentDevNotFound
        DTMInfoMatchCommentDevRevLev
        MsgBoxSkipOperation
        MsgBoxSkipOperationTitle
        MsgBoxCancelAddOperation
        MsgBoxCancelAddOperationTitle
        TitleMain
        TitleGroupScan
        TitleGroupFound
        TitleGroupSave
        TitleGroupAbout
        TitleGroupLog
        TitleGroupAdditional
        TitleUnknownCommDtm
        TitleCopyrights
        TitleVersion
        TitleDescription
    End Enum
    Public Shared Function GetMessage(ByVal Message As enumMessages) As String
        Dim strCatalog As String

        strCatalog = "Message." & Message.ToString
        GetMessage = GetXmlParameter(strCatalog)
    End Function
    Public Enum enumMenu
        CommDtmEnabled
        CommDtmDelete
        CommDtmConnect
        CommDtmConnectStatus
        CommDtmDisconnectStatus
        CommDtmInstantiationStatus
        CommDtmDisconnect
        CommDtmScan
        CommDtmApply
        DeviceDelete
        DeviceConnect
        DeviceConnectStatus
        DeviceDisconnectStatus
        DeviceAddedStatus
        DeviceDisconnect
        DeviceApply
    End Enum
    Public Shared Function GetMenuMessage(ByVal Message As enumMenu) As String
        Dim strCatalog As String

        strCatalog = "Menu." & Message.ToString
        GetMenuMessage = GetXmlParameter(strCatalog)
    End Function
    ''' <summary>
    ''' Returns the not-found text when the document is Nothing, the id has no entry for the chosen
    ''' language, or any XPath error occurs, since the Catch is empty.
    ''' </summary>
    Private Shared Function GetXmlParameter(ByVal strId As String) As String
        Const strTextNotFound As String = "Text not found in ""Localization.xml""!"
        Dim strText As String
        Dim objXmlNode As XmlNode
        Dim objXmlString As Assembly
        Dim strXpath As String
        Dim lLcid As Long


        strText = strTextNotFound
        m_Lcid = PWPOUiKernel.Language
        lLcid = m_Lcid

        Try
            objXmlNode = m_XmlLang
            If Not (objXmlNode Is Nothing) Then
                strXpath = c_strXmlLanguageTemplate
                strXpath = strXpath.Replace("$(LCID)", CStr(lLcid))
                objXmlNode = objXmlNode.SelectSingleNode(strXpath)
                ' &H409 is 1033. A language with no LCID node at all uses the 1033 texts, but a
                ' language that exists and lacks just one id does not fall back and yields the
                ' not-found text.
                If objXmlNode Is Nothing Then
                    lLcid = c_iDefaultLanguage
                End If

                objXmlNode = m_XmlLang
                strXpath = c_strXmlPathTemplate
                strXpath = strXpath.Replace("$(LCID)", CStr(lLcid))
                strXpath = strXpath.Replace("$(ID)", strId)
                objXmlNode = objXmlNode.SelectSingleNode(strXpath)
                If Not (objXmlNode Is Nothing) Then
                    strText = objXmlNode.InnerText
                End If
            End If
        Catch
        End Try

        'Replace escaped characters
        strText = strText.Replace("[LF]", vbCrLf)

        'Replace dynamic parameters
        objXmlString = System.Reflection.Assembly.GetExecutingAssembly
        strText = strText.Replace("[VERSION]", objXmlString.GetName(False).Version.ToString)

        GetXmlParameter = strText
    End Function
    ''' <summary>
    ''' Creates the document that the shared lookups read, so it must run before they give real
    ''' text.
    ''' </summary>
    Public Sub New()
        m_XmlLang = New XmlDocument
        ReadXmlLang()
    End Sub
    ''' <summary>
    ''' After this, lookups return the not-found text until another instance is created.
    ''' </summary>
    Public Sub Destroy()
        m_XmlLang = Nothing
    End Sub
End Class
