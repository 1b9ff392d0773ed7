' Holds the add-in's shared constants: a protocol GUID, registry key paths, setting section names,
' a window-position file name, a window name, a UI marker string and braced class IDs for the
' debug, add-in and base-control components.
Option Strict Off
Option Explicit On

Module modGlobalConsts

#Region "GUID's"

  Public Const PROTOCOL_HART As String = "036D1498-387B-11D4-86E1-00E0987270B9"

#End Region

#Region "strings"

  ''' <summary>
  ''' Ends with a backslash, so GetRegValue is given "" as subsection to avoid a doubled separator.
  ''' </summary>
  Public Const REG_QUANEVEL As String = "Software\QuaneVel\QuaneVel 3.0\"

  ''' <summary>
  ''' Same value as REG_QUANEVEL, trailing backslash included.
  ''' </summary>
  Public Const CREGPATH As String = "Software\QuaneVel\QuaneVel 3.0\"
  Public Const CWINDOWDEFAULT As String = "QUANEVELWNDPOS.DEF"
  Public Const CSETTINGS As String = "Settings"
  Public Const CADDINSETTINGS As String = "HartScanSettings"
  Public Const CWINDOW_NAME As String = "frmHARTScan"
  Public Const REG_QUANEVEL_ROOT As String = "Software\QuaneVel Edition 2"
  Public Const REG_QUANEVEL_COMP As String = "Software\QuaneVel Edition 2\Components"

  Public Const CUIHARTSCAN As String = "####HART_SCAN####"

#End Region

#Region "ProgramID"

  Public Const CCLASSID_DEBUG As String = "{7AFF7D22-7478-4a03-832A-98E9595D0369}"
  Public Const CCLASSID_ADDIN As String = "{1595CDAE-B828-438b-96C3-731627ED702D}"
  Public Const CCLASSID_BASE_CONTROL As String = "{8A01BA1F-46A9-4c77-9174-CD5978C58AC9}"

#End Region

End Module
