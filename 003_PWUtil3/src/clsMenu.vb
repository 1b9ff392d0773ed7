''' <summary>
''' Holds menu items keyed by each item's descriptor id and serves them through the menu interface.
''' Item takes either a 1-based position or an id string, and a lookup that fails is reported and
''' returns Nothing.
''' </summary>
Public Class clsMenu
    Inherits clsPWBase
    Implements PWID.IPACTwareMenu

    Private m_Col As New Collection

    Public Sub Add(ByVal menuitem As clsMenuItem)
        ' The id is the collection key, so adding two items with the same id throws.
        m_Col.Add(menuitem, CType(menuitem, PWID.IPACTwareDescriptor).id)

    End Sub

    Public ReadOnly Property Count() As Long Implements PWID.IPACTwareMenu.Count
        Get
            Return m_Col.Count
        End Get
    End Property

    Public Function Item(ByVal index) As PWID.IPACTwareMenuItem Implements PWID.IPACTwareMenu.Item
        Try
            TraceIn()
            Item = m_Col.Item(index)
            TraceOut()
        Catch ex As Exception
            ShowExeption(ex)
        End Try
    End Function
End Class
