''' <summary>
''' What a device object's project node answers for the child nodes under it, so a child's
''' caption, menu, views and communication parent can come from its parent node. Implemented by
''' the project nodes of PWDO_PWIDL and PWDO_TCI.
''' </summary>
Public Interface IPWFDTConnector
    Function GetCommunicationParent(ByVal node As PWID.IPACTwareProjectNode) As Object
    Function GetUserInterfaceProgId(ByVal node As PWID.IPACTwareProjectNode, ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As String
    Function GetMenu(ByVal node As PWID.IPACTwareProjectNode, ByVal type As PWID.PACTwareEnumMenuTyp) As PWID.IPACTwareMenu
    Function GetCaption(ByVal node As PWID.IPACTwareProjectNode, ByVal text As String) As String
    Sub AddNode(ByVal node As PWID.IPACTwareProjectNode, ByVal fromdatabase As Boolean)
End Interface
