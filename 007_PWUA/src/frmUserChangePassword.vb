''' <summary>
''' Shows a modal dialog that asks for a new password twice and hands it back only when the user
''' confirms. ShowDialog stores the description and presets the cancelled state. It then applies
''' language texts and blocks in the base ShowDialog. OnLoad fills the description into the caption.
''' The OK handler shows message 1002 and keeps the form open if the two boxes differ. Otherwise it
''' stores the password and clears the cancel flag. The ByRef password is written, and True
''' returned, only in that case.
''' </summary>
Friend Class frmUserChangePassword
	Inherits System.Windows.Forms.Form
    Private m_Cancel As Boolean
    Private m_Desc As String
    Private m_Password As String
    Private m_Language As PWUtil3.clsControlLanguageHelper
    Public Overloads Function ShowDialog(ByVal desc As String, ByRef password As String) As Boolean
        m_Desc = desc
        m_Cancel = True
        m_Language = New PWUtil3.clsControlLanguageHelper(PWUA.modGlobalVariables.MainLanguage, Me, Nothing)
        m_Language.Update()
        MyBase.ShowDialog()
        If Not m_Cancel Then
            password = m_Password
        End If
        ShowDialog = Not m_Cancel
    End Function
    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        Me.Font = New System.Drawing.Font(System.Windows.Forms.SystemInformation.MenuFont, System.Drawing.FontStyle.Regular)
    End Sub
    Private Sub btCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btCancel.Click
        Me.Close()
    End Sub
    Private Sub btOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btOk.Click
        If txtPassword0.Text <> txtPassword1.Text Then
            Call ShowMessage(1002, PWID.PACTwareEnumMessageTypes.ID_MSG_CRITICAL, 0, "")
            Exit Sub
        End If
        m_Password = txtPassword0.Text
        m_Cancel = False
        Me.Close()
    End Sub
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Try
            TraceIn()
            Me.Text = PWUtil3.clsStringUtil.FillString(Me.Text, m_Desc)
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
        MyBase.OnLoad(e)
    End Sub
End Class
