' Checks a username and password against Azure AD (asynchronously), LDAP or the database, or
' through the general Authorize. The database and general variants return the matched clsUser
' ByRef.
Imports SiMon_Classes
#Disable Warning IDE1006 ' Naming Styles
Public Interface IUserAuthorization

    Function AuthorizeAzureAD(Username As String, Password As String) As Task(Of Boolean)
    Function AuthorizeDB(Username As String, Password As String, ByRef UserObj As clsUser) As Boolean
    Function AuthorizeLDAP(Username As String, Password As String) As Boolean
    Function Authorize(Username As String, Password As String, ByRef UserObj As clsUser) As Boolean

End Interface
#Enable Warning IDE1006 ' Naming Styles
