' Exposes three read-only Win32 registry keys: main, add-ins and settings.
Imports Microsoft.Win32
Public Interface IPACTwareRegistry
    ' Properties
    ReadOnly Property KeyMain() As RegistryKey

    ReadOnly Property KeyAddins() As RegistryKey

    ReadOnly Property KeySettings() As RegistryKey

End Interface
