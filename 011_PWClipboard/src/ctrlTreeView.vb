Option Strict On
Option Explicit On

''' <summary>
''' Tree view whose child nodes can be sorted by visible text without the change and link markers,
''' and which swallows double-click notifications.
''' </summary>
Public Class ctrlTreeView
    Inherits System.Windows.Forms.TreeView

    ''' <summary>
    ''' Field order and sizes mirror the native TVITEM sent with TVM_SETITEM; reordering breaks the
    ''' message.
    ''' </summary>
    Private Structure TVITEM
        Dim mask As Integer
        Dim hItem As IntPtr
        Dim state As UInteger
        Dim stateMask As UInteger
        Dim pszText As IntPtr
        Dim cchTextMax As Integer
        Dim iImage As Integer
        Dim iSelectedImage As Integer
        Dim cChildren As Integer
        Dim lParam As IntPtr
    End Structure

    ''' <summary>
    ''' Passed by pointer with TVM_SORTCHILDRENCB; the delegate field is marshalled as the compare
    ''' callback.
    ''' </summary>
    Private Structure TVSORTCB
        Dim hParent As IntPtr
        Public lpfnCompare As DelegateCompareNodes
        Dim lParam As IntPtr
    End Structure

    Private Structure NMHDR
        Dim hwndFrom As IntPtr
        Dim idFrom As IntPtr
        Dim code As Integer
    End Structure

    Private Const CSEP As String = "##|##"
    ' API-Deklarations
    Private Const TV_FIRST As Integer = &H1100
    Private Const TVM_SETITEM As Long = TV_FIRST + 13
    Private Const TVM_SORTCHILDRENCB As Integer = TV_FIRST + 21
    ' TV Flags
    Private Const TVIF_TEXT As Integer = &H1
    Private Const TVIF_IMAGE As Integer = &H2
    Private Const TVIF_PARAM As Integer = &H4
    Private Const TVIF_STATE As Integer = &H8
    Private Const TVIF_HANDLE As Integer = &H10
    Private Const TVIF_SELECTED_IMAGE As Integer = &H20
    Private Const TVIF_CHILDREN As Integer = &H40
    Private Const TVIF_INTEGRAL As Integer = &H80
    Private Const TVIF_DI_SETITEM As Integer = &H1000

    ' Notification Parameters
    Private Const WM_NOTIFY As Integer = &H4E
    Private Const WM_USER As Integer = &H400
    Private Const OCM__BASE As Integer = (WM_USER + &H1C00)
    ''' <summary>
    ''' 0x400 + 0x1C00 + 0x4E = 0x204E, the WM_NOTIFY a parent reflects back to the control.
    ''' </summary>
    Private Const OCM_NOTIFY As Integer = (OCM__BASE + WM_NOTIFY)

    ' NM Notification messages
    Private Const NM_FIRST As Integer = 0
    Private Const NM_CLICK As Integer = (NM_FIRST - 2)
    Private Const NM_DBLCLK As Integer = (NM_FIRST - 3)

    Private Declare Function SendMessageTVITEM Lib "user32" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As TVITEM) As Integer

    Public Delegate Function DelegateCompareNodes(ByVal lParam1 As IntPtr, ByVal lParam2 As IntPtr, ByVal lParamSort As IntPtr) As Integer

    'required by designer
    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    'Wird vom Windows Form Designer benötigt.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()

    End Sub

    ''' <summary>
    ''' lParam1 and lParam2 are the 1-based positions stored by SortChildNodes, and lParamSort is
    ''' the joined text. Position 3 skips two chunks and takes the third. Equal texts return 0.
    ''' </summary>
    Private Function CompareNodes(ByVal lParam1 As IntPtr, ByVal lParam2 As IntPtr, ByVal lParamSort As IntPtr) As Integer
        Dim result As Integer = 0
        Dim lSPI As String = System.Runtime.InteropServices.Marshal.PtrToStringBSTR(lParamSort)
        'get the string for param1
        Dim step1 As String = lSPI
        For tx As Integer = 1 To lParam1.ToInt32() - 1
            PWUtil3.clsStringUtil.NextString(step1, CSEP, "", False)
        Next
        step1 = PWUtil3.clsStringUtil.NextString(step1, CSEP, "", False)

        Dim step2 As String = lSPI
        For tx As Integer = 1 To lParam2.ToInt32() - 1
            PWUtil3.clsStringUtil.NextString(step2, CSEP, "", False)
        Next
        step2 = PWUtil3.clsStringUtil.NextString(step2, CSEP, "", False)

        If step1 < step2 Then
            result = -1
        ElseIf step1 > step2 Then
            result = 1
        End If
        Return result
    End Function

    ''' <summary>
    ''' Numbers every child by its position, even when no sort follows. A child text
    ''' containing "##|##" adds a chunk and shifts the texts of the later positions.
    ''' </summary>
    Friend Sub SortChildNodes(ByVal node As System.Windows.Forms.TreeNode)

        ' sort items by getting the information from a string separated
        ' by "##|##" adding the item node text, replace the text with the
        ' index of the each item of the string and sort them using the
        ' same function.
        Dim x As Integer = 0
        Dim orderstr As String = ""
        ' Managed stand-in for the TVITEM lParam: position x is the index into this list plus 1.
        Dim tvi As New List(Of TreeNode)
        For Each tn As TreeNode In node.Nodes
            x += 1
            tvi.Add(tn)

            Dim szChunk As String = tn.Text

            ' Only the marker at the very start or end is removed, so "[ * ] Pump #" compares as
            ' "Pump".
            If szChunk.StartsWith(CCHANGESIGN) Then
                szChunk = szChunk.Substring(CCHANGESIGN.Length)
            End If

            If szChunk.EndsWith(CCONNECTSIGN) Then
                szChunk = szChunk.Remove(szChunk.Length - CCONNECTSIGN.Length, CCONNECTSIGN.Length)
            End If

            orderstr = orderstr & szChunk & CSEP
        Next

        ' Zero or one child needs no ordering.
        If x < 2 Then Exit Sub
        Dim strPointer As IntPtr = System.Runtime.InteropServices.Marshal.StringToBSTR(orderstr)

        ' Example: texts "B" and "A" give "B##|##A##|##" with positions 1 and 2, so the callback
        ' sorts A first.
        ' Managed sort in place of TVM_SORTCHILDRENCB: the positions are ordered through CompareNodes
        ' and the children are put back in that order. The text must stay allocated until then.
        Dim order As New List(Of Integer)(Enumerable.Range(1, x))
        order.Sort(Function(a, b) CompareNodes(New IntPtr(a), New IntPtr(b), strPointer))
        node.Nodes.Clear()
        For Each pos As Integer In order
            node.Nodes.Add(tvi(pos - 1))
        Next

        System.Runtime.InteropServices.Marshal.FreeBSTR(strPointer)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        ' A nonzero result on NM_DBLCLK tells the control the notification is handled, so default
        ' double-click handling does not run.
        If m.Msg = OCM_NOTIFY Then
            ' Get the information from the message

            Dim hdr As NMHDR = CType(m.GetLParam(GetType(NMHDR)), NMHDR)
            ' Check for NM_DBLCLK notifications

            If hdr.code = NM_DBLCLK Then
                ' Change the result
                m.Result = New IntPtr(1)
                Exit Sub
            End If
        End If
        MyBase.WndProc(m)

    End Sub

End Class
