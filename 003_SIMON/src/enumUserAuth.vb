''' <summary>
''' Where a user is authenticated: database, LDAP, Azure AD, or unknown.
''' </summary>
Public Enum enumUserAuth
    unknown
    dbAuth
    ldapAuth
    azureAdAuth
End Enum
