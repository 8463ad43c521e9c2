' Checks a user's login against whichever back end the XNSystem configuration names: the database,
' an LDAP server or Azure AD. Authorize reads that setting, hands the credentials to the matching
' check, and turns any exception into a logged False. Only the database check yields a user
' object, so after a successful LDAP or Azure AD login Authorize builds a substitute user. The
' Azure AD client options, client and scopes are built on the first Azure call and kept in
' instance fields for every later call on the same instance.
Imports Microsoft.Identity.Client
Imports Newtonsoft.Json
Imports Novell.Directory.Ldap
Imports SiMon_Classes

Public Class UserAuthorization
    Implements IUserAuthorization

    ''' <summary>
    ''' Serves both purposes here: XNSystem configuration reads and the database user lookup.
    ''' </summary>
    Private ReadOnly _DB As SIMON.IDBHandler

    ''' <summary>
    ''' Stays Nothing until the first Azure AD login; after that the built client is reused.
    ''' </summary>
    Private _AzureADClient As IPublicClientApplication = Nothing
    Private _AzureADScopes As List(Of String) = Nothing
    Private _AzureConfig As PublicClientApplicationOptions = Nothing

    Sub New(databaseHandler As SIMON.IDBHandler)
        _DB = databaseHandler
    End Sub

    ''' <summary>
    ''' UserObj is ByRef so a caller can receive either the database user or the substitute built
    ''' below; False means any failure, including unreadable configuration.
    ''' </summary>
    Public Function Authorize(Username As String, Password As String, ByRef UserObj As SiMon_Classes.clsUser) As Boolean Implements IUserAuthorization.Authorize
        Dim RetVal As Boolean = False

        Try

            ' When no auth type is stored, the string form of dbAuth's number is the fallback, so
            ' database login is the default; a non-numeric stored value makes Convert.ToInt32
            ' throw, which ends in the Catch and returns False.
            Dim Authtype As SIMON.enumUserAuth = CType(System.Convert.ToInt32(_DB.XNSystem.ReadFromXNSystem(enumXNSysCfg.userauthtype.ToString("F"), CStr(SIMON.enumUserAuth.dbAuth))), SIMON.enumUserAuth)

            Select Case Authtype
                Case SIMON.enumUserAuth.dbAuth
                    ' check in database
                    RetVal = AuthorizeDB(Username, Password, UserObj)
                Case SIMON.enumUserAuth.ldapAuth
                    ' check in ldap
                    RetVal = AuthorizeLDAP(Username, Password)
                Case SIMON.enumUserAuth.azureAdAuth
                    ' check in azure AD
                    RetVal = AuthorizeAzureAD(Username, Password).GetAwaiter.GetResult
                Case SIMON.enumUserAuth.unknown
                    ' this should not happen
                    RetVal = False
                Case Else
                    RetVal = False
            End Select

            ' authorized with LDAP or AzureAD but no UserObject?
            If RetVal AndAlso SiMon_Classes.PortingFromFramework.IsNothing(UserObj) Then
                ' The interpolated enum gives its name, so an LDAP login yields a UserXamlTag of
                ' "authtype_ldapAuth"; Integer.MaxValue marks a user with no database row.
                UserObj = New clsUser With {
                    .Benutzername = $"{Username}",
                    .Passwort = $"{Password}",
                    .ID = Integer.MaxValue,
                    .startupSchema = "Main",
                    .UserXamlTag = $"authtype_{Authtype}"
                }
            End If

        Catch ex As Exception
            modLogWrapperHost.LogError(ex, False, False)
            RetVal = False
        End Try

        Return RetVal
    End Function

    Public Function AuthorizeDB(Username As String, Password As String, ByRef UserObj As SiMon_Classes.clsUser) As Boolean Implements IUserAuthorization.AuthorizeDB
        Dim retval As Boolean = False

        Try

            ' The lookup's result replaces whatever the caller passed in, so a failed lookup
            ' leaves UserObj as Nothing.
            UserObj = _DB.Users.UserLoginWithUserReturningWithDB(Username, Password)
            If Not SiMon_Classes.PortingFromFramework.IsNothing(UserObj) Then retval = True

        Catch ex As Exception
            modLogWrapperHost.LogError(ex, False, False)
            retval = False
        End Try

        Return retval
    End Function

    Public Function AuthorizeLDAP(Username As String, Password As String) As Boolean Implements IUserAuthorization.AuthorizeLDAP
        Dim retval As Boolean = False

        Try

            ' An LDAP simple bind with an empty password counts as an unauthenticated bind rather
            ' than a credential check, so it is refused before any connection is made.
            If String.IsNullOrEmpty(Password) Then Return False

            Using LDAPConnect As New LdapConnection
                Dim ldaphost As String = _DB.XNSystem.ReadFromXNSystem(enumXNSysCfg.ldaphost.ToString("F"))
                Dim ldapport As Integer = System.Convert.ToInt32(_DB.XNSystem.ReadFromXNSystem(enumXNSysCfg.ldapport.ToString("F")))
                LDAPConnect.Connect(ldaphost, ldapport)
                ' Bind throws on rejected credentials, so reaching the next line means the server
                ' accepted them; Using closes the connection on both paths.
                LDAPConnect.Bind(Username, Password)
                retval = True
            End Using

        Catch ex As Exception
            modLogWrapperHost.LogError(ex, False, False)
            retval = False
        End Try

        Return retval
    End Function

    Public Async Function AuthorizeAzureAD(Username As String, Password As String) As Task(Of Boolean) Implements IUserAuthorization.AuthorizeAzureAD

        Dim Retval As Boolean = False

        Try

            ' read config from XNSystem

            If _AzureADClient Is Nothing Then

                ' The parsed options are kept apart from the client, so if Build throws, the next
                ' call rebuilds the client without reading the JSON again.
                If _AzureConfig Is Nothing Then
                    Dim jsonstring As String = _DB.XNSystem.ReadFromXNSystem(enumXNSysCfg.azure_ad_configjson.ToString("F"))
                    ' Leaves before anything is cached, so a later call reads the configuration
                    ' again.
                    If String.IsNullOrEmpty(jsonstring) Then Return False
                    _AzureConfig = JsonConvert.DeserializeObject(Of PublicClientApplicationOptions)(jsonstring)
                End If

                _AzureADClient = PublicClientApplicationBuilder.CreateWithApplicationOptions(_AzureConfig).Build()

            End If

            If _AzureADScopes Is Nothing Then
                ' The stored value is expected to be a JSON array of scope strings; it is parsed
                ' once and reused.
                _AzureADScopes = JsonConvert.DeserializeObject(Of List(Of String))(_DB.XNSystem.ReadFromXNSystem(enumXNSysCfg.azure_ad_scopes.ToString("F")))
            End If

            Dim oBuilder = _AzureADClient.AcquireTokenByUsernamePassword(_AzureADScopes, Username, Password)
            ' The library reports a failed sign-in by throwing, so the returned token is not
            ' inspected; reaching the next line is the success signal.
            Dim authRes = Await oBuilder.ExecuteAsync()

            Retval = True

        Catch ex As Exception
            modLogWrapperHost.LogError(ex, False, False)
            Retval = False
        End Try

        Return Retval

    End Function

End Class
