''' <summary>
''' Defines user roles in ascending order, with 0 meaning no role, and an authentication contract
''' whose Login returns the granted role.
''' </summary>
Public Enum PACTwareEnumUserRole
    ID_USER_NOTHING = 0
    ID_USER_OBSERVER = 1
    ID_USER_OPERATOR = 2
    ID_USER_MAINTENANCE = 3
    ID_USER_PLANNINGENGINEER = 4
    ID_USER_ADMINISTRATOR = 5
End Enum
Public Interface IPACTwareUserAuthentication
    ' Methods
    Function Initialise(ByVal kernel As IPACTwareKernel) As Boolean

    ''' <summary>
    ''' name is passed ByRef, so Login can write a changed user name back into the caller's
    ''' variable.
    ''' </summary>
    Overloads Function Login(ByRef name As String, ByVal password As String, ByVal connect As String) As PACTwareEnumUserRole

    Sub Terminate()

    ' Properties
    Overloads Property Language() As Integer

    ReadOnly Property UserName() As String

    ReadOnly Property UserRole() As PACTwareEnumUserRole

    ReadOnly Property ExtendedSettings() As String

End Interface
