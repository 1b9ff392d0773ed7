''' <summary>
''' A user control for editing a pattern string. A text box holds the pattern, and a button opens a
''' context menu whose items insert pattern tokens at the caret, wrap the current selection in
''' brackets, or group it before a repeat operator. SetLanguage fills the menu captions from a
''' language table. The Text property reads and writes the text box directly. Valid lets the host
''' mark the pattern as bad by turning the box red, and any change to the text, including a menu
''' insertion, sets Valid back to True.
''' </summary>
Public Class ctrlRegExEditor
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Backing field for Valid; it starts True so a fresh control is not marked as invalid.
    ''' </summary>
    Private m_bValid As Boolean = True

    Public Sub New()
        MyBase.New()

        ' Dieser Aufruf ist für Windows Form-Designer erforderlich.
        InitializeComponent()

    End Sub

    Public Sub SetLanguage(ByVal mlanguage As PWUtil3.clsLanguage)
        ' The runtime class name is the section key for every lookup, and each menu item's own
        ' name is the key within it; each call also passes a built-in German caption.
        Dim mCurrentClass As String = TypeName(Me)
        Me.mnRegExAnySingleChar.Text = mlanguage.GetString(mCurrentClass, "mnRegExAnySingleChar", ".  Ein beliebiges einzelnes Zeichen")
        Me.mnRegExZeroOrMore.Text = mlanguage.GetString(mCurrentClass, "mnRegExZeroOrMore", "*  Grösser oder gleich Null")
        Me.mnRegExOneOrMore.Text = mlanguage.GetString(mCurrentClass, "mnRegExOneOrMore", "+  Grösser oder gleich Eins")
        Me.mnRegExLineBegin.Text = mlanguage.GetString(mCurrentClass, "mnRegExLineBegin", "^  Zeilenanfang")
        Me.mnRegExLineEnd.Text = mlanguage.GetString(mCurrentClass, "mnRegExLineEnd", "$  Zeilenende")
        Me.mnRegExWordBegin.Text = mlanguage.GetString(mCurrentClass, "mnRegExWordBegin", "<  Wortanfang")
        Me.mnRegExWordEnd.Text = mlanguage.GetString(mCurrentClass, "mnRegExWordEnd", ">  Wortende")
        Me.mnRegExLineBreak.Text = mlanguage.GetString(mCurrentClass, "mnRegExLineBreak", "\n  Zeilenumbruch")
        Me.mnRegExAnyCharInSet.Text = mlanguage.GetString(mCurrentClass, "mnRegExAnyCharInSet", "[ ]  Ein beliebiges Zeichen im Zeichensatz")
        Me.mnRegExAnyCharNotInSet.Text = mlanguage.GetString(mCurrentClass, "mnRegExAnyCharNotInSet", "[^ ]  Ein beliebiges Zeichen, das nicht im Zeichensatz ist")
        Me.mnRegExOr.Text = mlanguage.GetString(mCurrentClass, "mnRegExOr", "|  Oder")
        Me.mnRegExEscapeSpecChar.Text = mlanguage.GetString(mCurrentClass, "mnRegExEscapeSpecChar", "\  Escape-Sonderzeichen")
        Me.mnRegExTagExpr.Text = mlanguage.GetString(mCurrentClass, "mnRegExTagExpr", "{ }  Tagausdruck")
        Me.mnRegExCIdentifier.Text = mlanguage.GetString(mCurrentClass, "mnRegExCIdentifier", ":i  C/C++-Bezeichner")
        Me.mnRegExQuotStr.Text = mlanguage.GetString(mCurrentClass, "mnRegExQuotStr", ":q  Zeichenfolge mit Anführungszeichen")
        Me.mnRegExSpaceTab.Text = mlanguage.GetString(mCurrentClass, "mnRegExSpaceTab", ":b  Leerstelle oder Tabstopp")
        Me.mnRegExInteger.Text = mlanguage.GetString(mCurrentClass, "mnRegExInteger", ":z  Ganze Zahl")
    End Sub

    ''' <summary>
    ''' Overrides the control's own text so hosts read and write the pattern in the inner text box,
    ''' not the control's caption.
    ''' </summary>
    Overrides Property Text() As String
        Get
            Return Me.txtRegEx.Text
        End Get
        Set(ByVal Value As String)
            Me.txtRegEx.Text = Value
        End Set
    End Property

    Property Valid() As Boolean
        Get
            Return m_bValid
        End Get
        Set(ByVal Value As Boolean)
            m_bValid = Value
            ' A red background flags an invalid pattern; setting True restores the normal window
            ' colour.
            Me.txtRegEx.BackColor = IIf(m_bValid, SystemColors.Window, Color.Red)
        End Set
    End Property

    Private Sub btRegEx_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btRegEx.Click
        ' Opens the menu with its top-left corner at the button's top-right edge, given in the
        ' button's own coordinates.
        Me.RegExContextMenu.Show(Me.btRegEx, New Point(Me.btRegEx.Width, 0))
    End Sub

    ''' <summary>
    ''' One handler serves all menu items, and the sender picks the token. Items with a single token
    ''' replace the current selection, or insert at the caret when nothing is selected.
    ''' </summary>
    Private Sub mnRegEx_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _
        mnRegExAnySingleChar.Click, _
        mnRegExZeroOrMore.Click, _
        mnRegExOneOrMore.Click, _
        mnRegExLineBegin.Click, _
        mnRegExLineEnd.Click, _
        mnRegExWordBegin.Click, _
        mnRegExWordEnd.Click, _
        mnRegExLineBreak.Click, _
        mnRegExAnyCharInSet.Click, _
        mnRegExAnyCharNotInSet.Click, _
        mnRegExOr.Click, _
        mnRegExEscapeSpecChar.Click, _
        mnRegExTagExpr.Click, _
        mnRegExCIdentifier.Click, _
        mnRegExQuotStr.Click, _
        mnRegExSpaceTab.Click, _
        mnRegExInteger.Click

        ' Length of the selection before any edit; later steps use it to jump over the original
        ' text once an opening bracket has been inserted in front of it.
        Dim nLen As Integer = Me.txtRegEx.SelectionLength
        If sender Is Me.mnRegExAnySingleChar Then : Me.txtRegEx.SelectedText = "."
        ElseIf sender Is Me.mnRegExZeroOrMore Then
            ' A selection is grouped first so the operator applies to all of it. With "ab"
            ' selected at 0, "(" gives "(ab" with the caret at 1; the caret moves to 1+2=3, ")"
            ' gives "(ab)" with the caret at 4, and "*" yields "(ab)*".
            If nLen > 0 Then
                Me.txtRegEx.Select(Me.txtRegEx.SelectionStart, 0)
                Me.txtRegEx.SelectedText = "("
                Me.txtRegEx.Select(Me.txtRegEx.SelectionStart + nLen, 0)
                Me.txtRegEx.SelectedText = ")"
            End If
            Me.txtRegEx.SelectedText = "*"
        ElseIf sender Is Me.mnRegExOneOrMore Then
            ' Same grouping as for the zero-or-more item, ending with "+".
            If nLen > 0 Then
                Me.txtRegEx.Select(Me.txtRegEx.SelectionStart, 0)
                Me.txtRegEx.SelectedText = "("
                Me.txtRegEx.Select(Me.txtRegEx.SelectionStart + nLen, 0)
                Me.txtRegEx.SelectedText = ")"
            End If
            Me.txtRegEx.SelectedText = "+"
        ElseIf sender Is Me.mnRegExLineBegin Then : Me.txtRegEx.SelectedText = "^"
        ElseIf sender Is Me.mnRegExLineEnd Then : Me.txtRegEx.SelectedText = "$"
        ElseIf sender Is Me.mnRegExWordBegin Then : Me.txtRegEx.SelectedText = "<"
        ElseIf sender Is Me.mnRegExWordEnd Then : Me.txtRegEx.SelectedText = ">"
        ElseIf sender Is Me.mnRegExLineBreak Then : Me.txtRegEx.SelectedText = "\n"
        ElseIf sender Is Me.mnRegExAnyCharInSet Then
            ' The brackets are placed even when the selection is empty, giving "[]".
            Me.txtRegEx.Select(Me.txtRegEx.SelectionStart, 0)
            Me.txtRegEx.SelectedText = "["
            Me.txtRegEx.Select(Me.txtRegEx.SelectionStart + nLen, 0)
            Me.txtRegEx.SelectedText = "]"
            ' Moves the caret back to just after "[". With "ab" selected at 0, "[ab]" leaves the
            ' caret at 4, and 4-2-1 = 1.
            Me.txtRegEx.Select(Me.txtRegEx.SelectionStart - nLen - 1, 0)
        ElseIf sender Is Me.mnRegExAnyCharNotInSet Then
            Me.txtRegEx.Select(Me.txtRegEx.SelectionStart, 0)
            Me.txtRegEx.SelectedText = "[^"
            Me.txtRegEx.Select(Me.txtRegEx.SelectionStart + nLen, 0)
            Me.txtRegEx.SelectedText = "]"
            ' Steps back only over "]", so the caret ends after the wrapped text. For example,
            ' "[^ab]" moves the caret from 5 to 4, or leaves it between "^" and "]" when nothing
            ' was selected.
            Me.txtRegEx.Select(Me.txtRegEx.SelectionStart - 1, 0)
        ElseIf sender Is Me.mnRegExOr Then : Me.txtRegEx.SelectedText = "|"
        ElseIf sender Is Me.mnRegExEscapeSpecChar Then : Me.txtRegEx.SelectedText = "\"
        ElseIf sender Is Me.mnRegExTagExpr Then
            ' Braces wrap the selection like the set item, and the caret returns to just after
            ' "{".
            Me.txtRegEx.Select(Me.txtRegEx.SelectionStart, 0)
            Me.txtRegEx.SelectedText = "{"
            Me.txtRegEx.Select(Me.txtRegEx.SelectionStart + nLen, 0)
            Me.txtRegEx.SelectedText = "}"
            Me.txtRegEx.Select(Me.txtRegEx.SelectionStart - nLen - 1, 0)
        ElseIf sender Is Me.mnRegExCIdentifier Then : Me.txtRegEx.SelectedText = ":i"
        ElseIf sender Is Me.mnRegExQuotStr Then : Me.txtRegEx.SelectedText = ":q"
        ElseIf sender Is Me.mnRegExSpaceTab Then : Me.txtRegEx.SelectedText = ":b"
        ElseIf sender Is Me.mnRegExInteger Then : Me.txtRegEx.SelectedText = ":z"
        End If
        ' Collapses any remaining selection to its end so the next insertion does not overwrite
        ' text.
        Me.txtRegEx.Select(Me.txtRegEx.SelectionStart + Me.txtRegEx.SelectionLength, 0)
        ' Gives focus back to the text box after the menu so typing can continue at the caret.
        Me.txtRegEx.Focus()
    End Sub

    Private Sub txtRegEx_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtRegEx.TextChanged
        ' Any edit clears the red marking, so the host must set Valid to False again after
        ' checking the new text.
        Me.Valid = True
    End Sub
End Class
