''' <summary>
''' The list view of the frame's windows.
''' </summary>
Public Class ctrlListView
    Inherits ListView
End Class
