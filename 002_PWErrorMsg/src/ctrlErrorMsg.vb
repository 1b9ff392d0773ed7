Public Class ctrlErrorMsg
  Inherits PWUtil3.ctrlPWBase

#Region "Private Member"
  Private m_PWWindow As PWID.IPACTwareWindow
  Private m_PWEvent As PWID.IPACTwareControlEvents
  Private m_Source As clsAddin
  Private m_ErrorSrcId As String
  Private m_Language As PWUtil3.clsControlLanguageHelper

#End Region

#Region "Languagemodul"

  ''' <summary>
  ''' Set the language in the controls.
  ''' </summary>
  ''' <remarks></remarks>
  Private Sub SetLanguage()
    Dim name As String

    name = TypeName(Me)
    m_Language.Update()
    ' Needs m_PWWindow and m_Source, so SetLanguage may only run after both are assigned.
    m_PWWindow.Caption = m_Source.MainLanguage.GetString(name, name, "Fehler")
  End Sub
#End Region

#Region "Implementation of PWID - UI - Components"

  ''' <summary>
  ''' Initialisation of the Control
  ''' </summary>
  ''' <param name="eventsink"></param>
  ''' <param name="srcobj">the Addin object</param>
  ''' <param name="typ">the ui typ</param>
  ''' <param name="typinfo">only for button</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Overrides Function IPACTwareControl_Initialise(ByVal eventsink As PWID.IPACTwareControlEvents, ByVal srcobj As PWID.IPACTwareDescriptor, ByVal typ As PWID.PACTwareEnumUserinterfaceType, ByVal typinfo As String) As Boolean
    Dim retval As Boolean = False
    Dim errobj As PWID.IPACTwareErrorDescriptor
    Dim ctrlorg As String
    Dim name As String
    Dim proj As PWID.IPACTwareProjectNode
    Dim info As PWID.IPACTwareInfomation


    Try
      TraceIn()

      m_PWEvent = eventsink
      ' Throws if eventsink is not also an IPACTwareWindow or srcobj is not a clsAddin; the Catch
      ' then makes this return False.
      m_PWWindow = CType(eventsink, PWID.IPACTwareWindow)
      m_Source = CType(srcobj, clsAddin)

      m_Language = New PWUtil3.clsControlLanguageHelper(m_Source.MainLanguage, Me, Nothing)
      SetLanguage()

      ctrlorg = typinfo
      name = PWUtil3.clsStringUtil.NextString(ctrlorg, "|", "", False)

      ' PWBOError must be set here; if it is Nothing, initialisation fails through the Catch.
      errobj = PWBOError.ErrorItem(ctrlorg)

      'Test Error over Handler
      If Not errobj Is Nothing Then
        Me.txtMsg.Text = errobj.Description
        ' An error without a source has no id to ignore, so the box is disabled as below.
        If errobj.Source Is Nothing Then chkError.Enabled = False Else m_ErrorSrcId = errobj.Source.id
      Else
        m_ErrorSrcId = ""
        ' With no error item the source id is empty, and disabling the box stops the user ignoring
        ' an empty id.
        chkError.Enabled = False
        Me.txtMsg.Text = "Undefined error item: " & ctrlorg
      End If
      ' Leaves no text selected and the caret at the start.
      Me.txtMsg.Select(0, 0)

      'Icon Source
      If Not errobj Is Nothing Then
        If TypeOf errobj.Source Is PWID.IPACTwareProjectNode Then
          proj = CType(errobj.Source, PWID.IPACTwareProjectNode)
          Me.lblSource.Text = proj.Caption
          If proj.Icon Is Nothing = False Then
            ' Only one image is added per initialisation, so index 0 is the one just added; the
            ' list scales it to 32x32.
            Me.imgListTemp.Images.Add(proj.Icon)
            Me.imgSource.Image = Me.imgListTemp.Images(0)
          End If
          proj = Nothing
        Else
          If TypeOf errobj.Source Is PWID.IPACTwareInfomation Then
            info = CType(errobj.Source, PWID.IPACTwareInfomation)
            Me.lblSource.Text = info.Name
            If info.Icon Is Nothing = False Then
              Me.imgListTemp.Images.Add(info.Icon)
              Me.imgSource.Image = Me.imgListTemp.Images(0)
            End If
            info = Nothing
          Else
            ' Other sources show only their type name and keep the designer's default icon.
            Me.lblSource.Text = TypeName(errobj.Source)
          End If
        End If
      End If

      ' True only when every step above succeeded.
      retval = True
      TraceOut()
    Catch exp As Exception
      ShowExeption(exp)
    End Try
    Return retval
  End Function

  ''' <summary>
  ''' Destructor of the control
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Overrides Function IPACTwareControl_Unload() As Boolean

    Dim retval As Boolean = False
    Try
      TraceIn()

      ' The framework is told before the references are cleared. After this, btOK_Click would fail
      ' on m_Source and m_PWWindow.
      m_PWEvent.OnUnload()

      m_PWEvent = Nothing
      m_PWWindow = Nothing
      m_Source = Nothing

      retval = True
      TraceOut()
    Catch exp As Exception
      ShowExeption(exp)
    End Try
    Return retval
  End Function

#End Region

#Region "Constructor"

  Public Sub New()

    ' This call is required by the Windows Form Designer.
    InitializeComponent()

  End Sub

#End Region

#Region "Overrides"
  ''' <summary>
  ''' Set the button OK as standart button
  ''' </summary>
  ''' <param name="e"></param>
  ''' <remarks></remarks>
  Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
    Try
      TraceIn()

      ' OK serves as both accept and cancel button, so Enter and Esc both run btOK_Click and
      ' honour the checkbox. If ParentForm is Nothing the Catch handles it, and MyBase.OnLoad
      ' still runs.
      Me.ParentForm.AcceptButton = btOK
      Me.ParentForm.CancelButton = btOK

      TraceOut()
    Catch exp As Exception
      ShowExeption(exp)
    End Try
    MyBase.OnLoad(e)
  End Sub
#End Region

#Region "User Interface Button handling of the Frames"

  ''' <summary>
  ''' Close of the Control and Window clicked the Button OK
  ''' </summary>
  ''' <param name="sender"></param>
  ''' <param name="e"></param>
  ''' <remarks></remarks>
  Private Sub btOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btOK.Click
    Try
      TraceIn()

      ' The ignore entry is added only when the box is ticked, and before the window unloads.
      If CBool(PWUtil3.clsCheckbox.GetCheckbox(chkError, True, False)) = True Then
        m_Source.AddIgnoreSource(m_ErrorSrcId)
      End If


      m_PWWindow.Unload()
      TraceOut()
    Catch exp As Exception
      ShowExeption(exp)
    End Try
  End Sub
#End Region

End Class
