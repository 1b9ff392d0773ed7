' Keeps clsComboItem entries in combo boxes, each pairing display text with a numeric Id, and maps
' between those Ids and the selection.
Option Strict On
Imports PWID
Imports System.Windows.Forms
Module modComboBox
    Sub AddComboItem(ByRef cmb As ComboBox, ByRef data As String, ByRef item As Long)
        cmb.Items.Add(New clsComboItem(data, item))
    End Sub
    ''' <summary>
    ''' Returns the index of the first item whose Id equals value, or defindex if none matches. For
    ''' Ids 5, 7, 9 and value 7, it returns 1. If setflag is set and the list is not empty, it also
    ''' selects that index.
    ''' </summary>
    Function SetComboItemData(ByRef cmb As ComboBox, ByRef value As Long, Optional ByRef defindex As Long = 0, Optional ByRef setflag As Boolean = True) As Long
        Dim comboitem As clsComboItem
        Dim i As Long
        Dim index As Long
        index = defindex
        For i = 0 To cmb.Items.Count - 1
            comboitem = CType(cmb.Items.Item(CInt(i)), clsComboItem)
            If comboitem.Id = value Then
                index = i
                Exit For
            End If
        Next i
        If setflag Then
            If cmb.Items.Count > 0 Then
                cmb.SelectedIndex = CInt(index)
            End If
        End If
        SetComboItemData = index
    End Function
    Function GetComboItemData(ByRef cmb As ComboBox) As Long
        Dim comboitem As clsComboItem
        Try
            comboitem = CType(cmb.SelectedItem, clsComboItem)
            GetComboItemData = comboitem.Id
        Catch ex As Exception
            ' Nothing selected, or an item that is not a clsComboItem, ends here, so -1 means no
            ' usable Id.
            GetComboItemData = -1
        End Try
    End Function
End Module
