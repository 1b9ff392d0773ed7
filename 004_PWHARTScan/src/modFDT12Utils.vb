' Module-wide state and helpers for FDT device handling. Init fills lookup tables and paths once:
' standard application ids with labels, print placeholders with default texts, interface names
' from PWFDT.INI, and schema and template folders from the registry. DeInit clears them, so Init
' can run again. Template helpers read files from the template folder and replace $(...)
' placeholders. GetStatusFlags turns a menu element's Status attributes into flags. Most helpers
' need Init to have run, because the collections, arrays and paths are empty before it.
Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.Resources
Imports System.Reflection
Imports PWID

Module modFDT12Utils
    Public Structure FDT_FUNCTION
        Dim label As String
        Dim funcid As Long
    End Structure

    Public Const CCHANNELNUMBER As String = "ChannelNumber"
    Public Const CFDT_PWPARAMETER As String = "pwParameter"

    Public Const ID_FDT_PRINTWND As String = "FDTPRINTWINDOW_"
    Public Const ID_FDT_USERWND As String = "FDTUSERWINDOW_"
    Public Const ID_FDT_PRINTPREFIX As String = "FDTPRINTMENU"
    Public Const ID_FDT_SCANWND As String = "FDTSCANWINDOW"
    Public Const ID_FDT_CHANNELWND As String = "FDTCHANNELWINDOW_"
    Public Const ID_FDT_CHANNELWND_SEP As String = "##FDT##"
    Public Const ID_FDT_ACTION_SCAN As Integer = 1
    ''' <summary>
    ''' First dummy tag. GetDummyTag counts down from here, giving -1, then -2, and so on.
    ''' </summary>
    Public Const CFDTDUMMYTAG As Integer = -1
    Public Const COPERATIONSTATETEMPLATE As String = "PWOperationPhase.xml"
    Public Const COPERATIONPHASE As String = "FDT12OPERATIONPHASE"

    Public Const TBL_FDT_FUNCTIONS As String = "FDT_FUNCTIONS"
    Public Const CFDT_F_ID As String = "ID"
    Public Const CFDT_F_NICNAME As String = "NICNAME"
    Public Const CFDT_F_TYP As String = "TYPE"
    Public Const CFDT_F_INFORMATION As String = "DTMINFORMATION"
    Public Const CFDT_F_FULLINFORMATION As String = "DTMFULLINFORMATION"
    Public Const CFDT_F_FDTVERSION As String = "FDTVERSION"

    ''' <summary>
    ''' Filled from index 1 by Init, with StdAppIds(i) paired to StdAppIdsLabel(i).
    ''' StdAppIdsLabelDef keeps a copy of the labels as first set.
    ''' </summary>
    Public StdAppIds() As String
    Public StdAppIdsLabel() As String
    Public StdAppIdsLabelDef() As String
    Public ScanMenueStr As String
    Public ChannelStr As String
    Public ChannelsStr As String
    Public FDTInterfaceNames As Collection
    ''' <summary>
    ''' Print placeholders run from index 1 to XslDictCount. Index 0 is not used.
    ''' </summary>
    Private XslDict(100) As XmlDictionary
    Private Structure XmlDictionary
        Dim placeholder As String
        Dim deftext As String
    End Structure
    Private XslDictCount As Long
    Public GUIIDCol As Collection
    Public AppCol As Collection
    Public ScanCol As Collection
    Public DummyDtmCol As Collection
    Public DummyDtmNextTag As Long
    Public FDTSchemaPath As String
    Public XMLTemplatePath As String
    Public XSLTemplatePath As String

    Public Sub GetStatusFlags(ByRef xml As clsXml, ByRef element As XmlElement, ByRef showonlyprintables As Boolean, _
                            ByRef nodename As String, _
                            ByRef caption As String, _
                            ByRef enabled As Boolean, _
                            ByRef checked As Boolean, _
                            ByRef printable As Boolean, _
                            ByRef hidden As Boolean)

        Dim value As String

        ' Paths such as "x:Status/enabled" name the Status child element in the document's default
        ' namespace (bound to prefix x by clsXml) and its attribute. With element Nothing, the
        ' lookup starts at the document.
        value = xml.GetInformation("x:Status/enabled", element, "")
        ' Enabled unless the attribute is exactly "0". A missing attribute reads as "" and so
        ' counts as enabled.
        enabled = IIf(value = "0", False, True)

        value = xml.GetInformation("x:Status/checked", element, "")
        ' Checked only when the attribute is exactly "1".
        checked = IIf(value = "1", True, False)
        ' In printables mode, hidden is forced False and printable depends on the node kind.
        ' Otherwise printable is left as the caller passed it and only hidden is read.
        If showonlyprintables Then
            Select Case nodename
                Case "StandardFunction"
                    'Standard Funktion sind printable
                    printable = True
                Case "Function"
                    'Für Funktionen muß das printable Flag beachtet werden
                    value = xml.GetInformation("printable", element, "0")
                    printable = IIf(value = "1", True, False)
                Case Else
                    printable = False
            End Select
            hidden = False
        Else
            value = xml.GetInformation("x:Status/hidden", element, "")
            hidden = IIf(value = "1", True, False)
        End If

        value = xml.GetInformation("x:Status/separator", element)
        ' A separator item gets the caption "-", replacing whatever the caller passed.
        If value = "1" Then caption = "-"

    End Sub

    Public Function LoadXslFile(ByVal File As String, ByVal name As String, Optional ByVal notfoundiserror As Boolean = True) As String
        Dim xsl As String
        Dim i As Long

        ' The file name is used as given, not joined to the XML template folder.
        xsl = LoadXmlFile(File, notfoundiserror, False)
        xsl = ResolveString(xsl, "$(DTMNAME)", AnsiToHtml(name))
        For i = 1 To XslDictCount
            ' Each placeholder, for example $(Manufacturer), is replaced by the text from the
            ' "Print" section, with the German default passed along. Both the DTM name and these
            ' texts go through AnsiToHtml before they are put into the stylesheet.
            xsl = ResolveString(xsl, "$(" & XslDict(i).placeholder & ")", AnsiToHtml(MainLanguage.GetString("Print", XslDict(i).placeholder, XslDict(i).deftext)))
        Next i
        LoadXslFile = xsl
    End Function

    Public Function TransformPrintDoc(ByVal printXML As String, ByVal stylefile As String, Optional ByVal fdtstyle As Boolean = True) As String
        Dim xml As New clsXml
        Dim styles As System.Xml.XmlNodeList
        Dim style As System.Xml.XmlNode
        Dim iserror As Boolean
        Dim element As System.Xml.XmlNode
        Dim container As System.Xml.XmlNode
        Dim dtmstyle As System.Xml.XmlNode
        Dim xslt As New clsXml


        xml.InnerXml = printXML

        'Auswertung DTM Stylesheet
        iserror = False
        If fdtstyle Then
            ' Collects the DTM's style fragments, which are the children of
            ' DTMStyleForCompleteDocument.
            styles = xml.SelectNodes("FDT/DTMStyleForCompleteDocument/*")
            For Each style In styles
                ' A child that is itself an xsl:stylesheet means the DTM supplies a whole
                ' stylesheet. The scan stops at the first such child.
                If style.Name = "xsl:stylesheet" Then
                    iserror = True
                    Exit For
                End If
            Next
        End If


        If Not iserror Then
            ' stylefile holds stylesheet markup, not a file name, since it is passed to LoadXml.
            xslt.LoadXml(stylefile)
            dtmstyle = xslt.SelectSingleNode("/xsl:stylesheet")
            If fdtstyle Then
                container = xslt.SelectSingleNode("/xsl:stylesheet/xsl:template[@match='FDT/DTMStyleForCompleteDocument']")
                For Each element In styles
                    ' ImportNode copies each fragment into the stylesheet's document, because a
                    ' node from one XmlDocument cannot be appended to another.
                    If element.Name <> "xsl:stylesheet" Then container.AppendChild(container.OwnerDocument.ImportNode(element, True))
                Next element
            End If

        Else
            'Stylesheet bereits als ganzes Dokument vorhanden
            dtmstyle = xml.SelectSingleNode("FDT/DTMStyleForCompleteDocument/xsl:stylesheet")
        End If

        TransformPrintDoc = ""
    End Function

    Public Function GetDummyTag(ByVal objstr As String) As String
        ' Str of a negative number has no leading space, so the tags read "-1", "-2", and so on.
        ' The tag then serves as the key under which objstr is stored.
        GetDummyTag = Str(DummyDtmNextTag)
        DummyDtmNextTag = DummyDtmNextTag - 1
        DummyDtmCol.Add(objstr, GetDummyTag)
    End Function
    Private FdtTemplate As String

    Public Function GetFDTFunctionCall(ByVal id As Long) As String
        ' The template is read once and cached. If the file is missing or empty, the cache stays
        ' "" and the file is read again on the next call.
        If FdtTemplate = "" Then FdtTemplate = LoadXmlFile("PWFunctionCall.xml")
        ' Trim removes the space Str puts before positive numbers, so id 42 becomes "42".
        GetFDTFunctionCall = ResolveString(FdtTemplate, "$(FUNCID)", Trim(Str(id)))
    End Function

    Public Function GetStdAppLabel(ByVal appstr As String) As String
        Dim i As Integer
        appstr = Trim(appstr)
        ' The scan starts at index 0, which Init never fills. The arrays must already exist, so
        ' Init has to have run first.
        For i = 0 To UBound(StdAppIdsLabel)
            If appstr = StdAppIds(i) Then
                GetStdAppLabel = StdAppIdsLabel(i)
                Exit Function
            End If
        Next i
        GetStdAppLabel = ""
    End Function

    Public Function GetTag(ByVal id As Long) As String
        ' Str(7) gives " 7", and Trim makes it "7". GetId reverses this.
        GetTag = Trim(Str(id))
    End Function

    Public Function GetId(ByVal Tag As String) As Long
        ' Val reads the leading number, so a tag with no digits gives 0.
        GetId = Val(Tag)
    End Function

    Public Sub DeInit()
        GUIIDCol = Nothing
        AppCol = Nothing
        DummyDtmCol = Nothing
        ScanCol = Nothing
        ' Shrinking the arrays to one slot keeps GetStdAppLabel's loop valid after DeInit.
        ReDim StdAppIds(0)
        ReDim StdAppIdsLabel(0)
        ReDim StdAppIdsLabelDef(0)
        FDTInterfaceNames = Nothing
        ' Collecting and then waiting for finalizers makes objects released by the lines above
        ' finish their cleanup before DeInit returns.
        System.GC.Collect()
        System.GC.WaitForPendingFinalizers()
    End Sub
    Public Sub Init()
        Dim i As Integer, s As String
        Dim tmp As String, sec As String, ky As String, def As String
        Dim eof As Boolean, interfacename As String, interfaceid As String
        ' GUIIDCol acts as the "already initialised" flag. Init does nothing until DeInit clears
        ' it.
        If Not GUIIDCol Is Nothing Then Exit Sub
        GUIIDCol = New Collection
        AppCol = New Collection
        DummyDtmCol = New Collection
        ScanCol = New Collection
        DummyDtmNextTag = CFDTDUMMYTAG
        ' Slots 1 to 13 get ids and labels. Slots 0 and 14 stay unset.
        ReDim StdAppIds(14)
        ReDim StdAppIdsLabel(14)
        ReDim StdAppIdsLabelDef(14)
        i = 1
        StdAppIds(i) = CFDT_PWPARAMETER : StdAppIdsLabel(i) = "Parameter" : i += 1
        StdAppIds(i) = "fdtAdjustSetValue" : StdAppIdsLabel(i) = "Sollwert" : i += 1
        StdAppIds(i) = "fdtAssetManagement" : StdAppIdsLabel(i) = "Asset Management" : i += 1
        StdAppIds(i) = "fdtAuditTrail" : StdAppIdsLabel(i) = "Audit Trail" : i += 1
        StdAppIds(i) = "fdtConfiguration" : StdAppIdsLabel(i) = "Konfiguration" : i += 1
        StdAppIds(i) = "fdtDiagnosis" : StdAppIdsLabel(i) = "Diagnose" : i += 1
        StdAppIds(i) = "fdtForce" : StdAppIdsLabel(i) = "Simulation" : i += 1
        StdAppIds(i) = "fdtManagement" : StdAppIdsLabel(i) = "Management" : i += 1
        StdAppIds(i) = "fdtObserve" : StdAppIdsLabel(i) = "Messwert" : i += 1
        StdAppIds(i) = "fdtOfflineCompare" : StdAppIdsLabel(i) = "Offline Vergleich" : i += 1
        StdAppIds(i) = "fdtOfflineParameterize" : StdAppIdsLabel(i) = "Offline Parametrierung" : i += 1
        StdAppIds(i) = "fdtOnlineCompare" : StdAppIdsLabel(i) = "Online Vergleich" : i += 1
        StdAppIds(i) = "fdtOnlineParameterize" : StdAppIdsLabel(i) = "Online Parametrierung"
        For i = 1 To UBound(StdAppIdsLabel)
            StdAppIdsLabelDef(i) = StdAppIdsLabel(i)
        Next i
        ' The schema folder defaults to the current folder when the registry has no value.
        FDTSchemaPath = GetRegValue(Microsoft.Win32.Registry.LocalMachine, "Software\PACTware Edition 2", "", "XmlSchemaPath", CurDir)
        FDTSchemaPath = AddDirSep(FDTSchemaPath)
        s = GetRegValue(Microsoft.Win32.Registry.LocalMachine, "Software\PACTware Edition 2", "", "PATH", CurDir)
        s = AddDirSep(s)
        ' Both template folders lie below the installation folder, which also defaults to the
        ' current folder.
        XMLTemplatePath = s & "XmlData\"
        XSLTemplatePath = s & "XslData\"

        ' Entries are numbered from 1, which ends with XslDictCount at 10. LoadXslFile walks
        ' exactly this range.
        XslDictCount = 1
        i = XslDictCount
        XslDict(i).placeholder = "DeviceDescription"
        XslDict(i).deftext = "Geräte Beschreibung"

        XslDictCount += 1
        i = XslDictCount
        XslDict(i).placeholder = ""
        XslDict(i).deftext = ""

        XslDictCount += 1
        i = XslDictCount
        XslDict(i).placeholder = "Manufacturer"
        XslDict(i).deftext = "Hersteller"

        XslDictCount += 1
        i = XslDictCount
        XslDict(i).placeholder = "Device"
        XslDict(i).deftext = "Gerät"

        XslDictCount += 1
        i = XslDictCount
        XslDict(i).placeholder = "Description"
        XslDict(i).deftext = "Beschreibung"

        XslDictCount += 1
        i = XslDictCount
        XslDict(i).placeholder = "ProjectPath"
        XslDict(i).deftext = "Projekt Pfad"

        XslDictCount += 1
        i = XslDictCount
        XslDict(i).placeholder = "Unit"
        XslDict(i).deftext = "Einheit"

        XslDictCount += 1
        i = XslDictCount
        XslDict(i).placeholder = "Range"
        XslDict(i).deftext = "Bereich"

        XslDictCount += 1
        i = XslDictCount
        XslDict(i).placeholder = "LowerValue"
        XslDict(i).deftext = "Untere Grenze"

        XslDictCount += 1
        i = XslDictCount
        XslDict(i).placeholder = "UpperValue"
        XslDict(i).deftext = "Obere Grenze"

        FDTInterfaceNames = New Collection

        i = 1
        ' Reads keys CAT1, CAT2, and so on from PWFDT.INI in the current folder. The loop tests s,
        ' which ends up holding the last field of the entry, so the scan also stops at an entry
        ' with no last field.
        Do
            'tmp contains the name at the moment
            tmp = AddDirSep(CurDir()) & "PWFDT.INI"
            sec = "FDTCATEGORIES" : ky = "CAT" & Trim(Str(i)) : def = ""
            s = GetSettingIni(tmp, sec, ky, def)
            If s <> "" Then
                'now let's decode the info
                def = ";" : ky = "" : eof = False
                ' The three NextString calls with ";" give, in order, the interface name, its id
                ' and the last field, which is read as hex.
                interfacename = NextString(s, def, ky, eof)
                def = ";" : ky = "" : eof = False
                interfaceid = NextString(s, def, ky, eof)
                def = ";" : ky = "" : eof = False
                s = NextString(s, def, ky, eof)
                On Error Resume Next
                ' The key is "#" plus the decimal value of that hex field, so "1A" becomes "#26".
                ' A duplicate key is skipped through Resume Next rather than raising an error.
                FDTInterfaceNames.Add(interfacename, "#" & Trim(Str(Val("&H" & s))))
                On Error GoTo 0
            End If
            i += 1
        Loop Until s = ""



    End Sub

    ''' <summary>
    ''' Numeric codes for the lifecycle states of an FDT object, from not loaded to zombie.
    ''' </summary>
    Public Const CFDT_STATE_NOTLOADED As Integer = 0
    Public Const CFDT_STATE_NEWCREATED As Integer = 1
    Public Const CFDT_STATE_EXISTINGCREATED As Integer = 2
    Public Const CFDT_STATE_NEWENABLED As Integer = 3
    Public Const CFDT_STATE_RUNNING As Integer = 4
    Public Const CFDT_STATE_CONFIGURED As Integer = 5
    Public Const CFDT_STATE_COMMUNICATIONSET As Integer = 6
    Public Const CFDT_STATE_GOINGONLINE As Integer = 7
    Public Const CFDT_STATE_ONLINE As Integer = 8
    Public Const CFDT_STATE_GOINGOFFLINE As Integer = 9
    Public Const CFDT_STATE_DESTROYED As Integer = 10
    Public Const CFDT_STATE_ZOMBIE As Integer = 11
    Public Function LoadXmlFile(ByVal File As String, Optional ByVal notfoundiserror As Boolean = False, Optional ByVal usetemplatepath As Boolean = True) As String
        Dim size As Integer
        Dim Ff As Integer
        On Error GoTo ErrHandler
        LoadXmlFile = ""
        ' By default the name is taken relative to the XML template folder, which Init sets.
        If usetemplatepath Then File = XMLTemplatePath & File
        If FileExist(File) Then
            Ff = FreeFile()
            FileOpen(Ff, File, OpenMode.Binary)
            size = LOF(Ff)
            ' A buffer of the file's byte length is filled by FileGet, so the whole file is read
            ' in one call. A missing file gives "".
            LoadXmlFile = Space(size)
            FileGet(Ff, LoadXmlFile)
            FileClose(Ff)
        End If
        Exit Function
ErrHandler:
    End Function

    Private Declare Function CoCreateGuid Lib "OLE32.DLL" (ByVal pGuid As Guid) As Long

End Module
