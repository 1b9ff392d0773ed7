' Shared constants: two identical PACTware 3.5 registry paths, a settings name, the
' CUIERRORMESSAGE marker string, and class GUIDs for the debug, add-in and base-control classes.
Option Explicit On
Option Strict On

Imports PWUtil3

Module modGlobalConsts

#Region "Pfade"

  Public Const REG_PACTWARE As String = "Software\PACTware\PACTware 3.5\"

#End Region

#Region "Consttants"
  Public Const CREGPATH As String = "Software\PACTware\PACTware 3.5\"
  Public Const CSETTINGS As String = "Settings"
#End Region

#Region "Konstanten"

  Public Const CUIERRORMESSAGE As String = "####ERRORMESSAGE####"

#End Region

#Region "Class Guids"

  Public Const CCLASSID_DEBUG As String = "{794D7D91-4621-4dc9-9752-BF536920B7B8}"
  Public Const CCLASSID_ADDIN As String = "{D9A8E21A-4043-49a9-86BC-2F14FBB2EA4D}"
  Public Const CCLASSID_BASE_CONTROL As String = "{0D591169-3649-45ef-A5AA-46D683F76504}"

#End Region

End Module
