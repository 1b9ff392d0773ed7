' Shows the details of the row selected in a ListView that the caller owns and passes in, copying
' its cells into text boxes. The next and previous buttons move the list's selection by one row
' and then reread it, so the form and the list stay in step. Each refill reads SelectedItems(0),
' so a row must be selected when the form loads or a button is pressed.
Option Strict Off
Option Explicit On
Friend Class frmErrorProperties

    Private m_LsvData As ListView

    Private m_Language As PWUtil3.clsControlLanguageHelper

    Public Sub New(ByVal LsvData As System.Windows.Forms.ListView, ByVal mlanguage As PWUtil3.clsLanguage)
        Call Me.InitializeComponent()
        Font = New System.Drawing.Font(System.Windows.Forms.SystemInformation.MenuFont, System.Drawing.FontStyle.Regular)
        m_LsvData = LsvData
        m_Language = New PWUtil3.clsControlLanguageHelper(mlanguage, Me, Nothing)
        m_Language.Update()

    End Sub

    Private Sub Fillform()
        With m_LsvData.SelectedItems(0)
            txtNumber.Text = .Text
            txtDate.Text = .SubItems(1).Text
            txtSource.Text = .SubItems(2).Text
            ' The description comes from the Tag of the fourth column rather than its shown text.
            txtDescription.Text = .SubItems(3).Tag

        End With

    End Sub

    Private Sub btClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btClose.Click
        Me.Close()
    End Sub

    Private Sub btNext_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btNext.Click
        ' At the last row, Items.Item(Count) throws and force stays Nothing; Resume Next skips
        ' both failing lines, so the selection is unchanged and Fillform shows the same row again.
        On Error Resume Next
        Dim test As System.Windows.Forms.ListViewItem
        Dim force As System.Windows.Forms.ListViewItem
        With m_LsvData
            test = .SelectedItems(0)
            force = .Items.Item(test.Index + 1)
            force.Selected = True

        End With

        On Error GoTo 0

        Call Fillform()

    End Sub

    Private Sub btPrev_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btPrev.Click
        On Error Resume Next
        Dim test As System.Windows.Forms.ListViewItem
        Dim force As System.Windows.Forms.ListViewItem
        With m_LsvData
            test = .SelectedItems(0)
            ' At the first row the index is -1, which fails the same way as running past the end
            ' in btNext_Click.
            force = .Items.Item(test.Index - 1)
            force.Selected = True

        End With

        On Error GoTo 0

        Call Fillform()
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Try
            TraceIn()
            Call Fillform()
            TraceOut(Nothing)
        Catch ex As Exception
            ' Errors from Fillform, such as no selected row, are reported here, and loading still
            ' continues.
            ShowExeption(ex)
        End Try

        MyBase.OnLoad(e)
    End Sub
End Class
