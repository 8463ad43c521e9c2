' Checks whether a system administrator user exists, handing it back ByRef, and makes sure one
' exists.
Imports SiMon_Classes
Imports SiMon_Classes.CSharp


Public Interface IAdministratorUserService
    Function CheckSystemAdministratorUserExists(ByRef foundUser As clsUser) As Boolean
    Function AssureSystemAdministratorUser() As Boolean
End Interface
