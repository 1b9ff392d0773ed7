''' <summary>The add-in's About window: its name, version and assembly path, and OK.</summary>
Public Class ctrlAbout
    Inherits PWUtil3.ctrlAddinAbout
End Class
