' Brings the user store to a state where a System-type user carries the configured admin name,
' password and full rights. AssureSystemAdministratorUser drives the sequence: it picks an
' existing System user (or a new clsUser) through CheckSystemAdministratorUserExists, overwrites
' its fields and writes it through _DB in UpdateAdminUser, then has RemoveSystemAdministratorUsers
' delete the other cached System users. The steps must run in that order, because the removal
' keeps the user that was just updated. Every failure is logged and reported as False instead of
' being thrown.
Imports SIMON
Imports SiMon_Classes

Public Class AdministratorUserService
    Implements IAdministratorUserService

    Private ReadOnly _Cache As clsCache
    Private ReadOnly _DB As IDBHandler

    Public Sub New(cache As clsCache, dbHandler As IDBHandler)
        _Cache = cache
        _DB = dbHandler
    End Sub

    Public Function AssureSystemAdministratorUser() As Boolean Implements IAdministratorUserService.AssureSystemAdministratorUser
        Try
            Dim adminUser As clsUser = Nothing
            ' Falls back to a fresh clsUser when no System user was found, so UpdateAdminUser
            ' always receives an object to fill.
            If Not CheckSystemAdministratorUserExists(adminUser) OrElse adminUser Is Nothing Then
                adminUser = New clsUser()
            End If

            If Not UpdateAdminUser(adminUser) Then Return False

            ' Runs only after the write succeeded, so existing System users are not deleted while
            ' their replacement is still unsaved.
            If Not RemoveSystemAdministratorUsers(adminUser) Then Return False
            Return True
        Catch ex As Exception
            LogError(ex)

            Return False
        End Try
    End Function

    Public Function CheckSystemAdministratorUserExists(ByRef foundUser As clsUser) As Boolean Implements IAdministratorUserService.CheckSystemAdministratorUserExists
        Try
            ' This is a lazy query over the cache, and it is enumerated twice below, once for each
            ' FirstOrDefault.
            Dim users As IEnumerable(Of clsUser) = _Cache.CachedUser.Where(Function(x) x.rightConfigView = clsUser.UserTyp.System)
            Dim cachedAdminName = SecureStrings.ConvertToUnsecureString(AdminUsername)

            foundUser = users.FirstOrDefault(Function(user) user.Benutzername.Equals(cachedAdminName))

            If foundUser IsNot Nothing Then
                Return True
            End If

            ' With no exact name match, any System user is taken, such as one left with an older
            ' name; UpdateAdminUser later renames it, so the result is True whenever at least one
            ' System user exists.
            foundUser = users.FirstOrDefault()

            Return foundUser IsNot Nothing
        Catch ex As Exception
            LogError(ex)
        End Try

        Return False
    End Function

    Friend Function RemoveSystemAdministratorUsers(except As clsUser) As Boolean
        Try
            ' ToList takes a fixed copy of the matches before any delete happens, so the loop does
            ' not walk the live cache query.
            Dim users = _Cache.CachedUser.Where(Function(x) x.rightConfigView = clsUser.UserTyp.System).ToList()

            For Each user As clsUser In users
                ' Uses the shared Object.Equals, so which user is kept depends on how clsUser
                ' compares. The first failed delete stops the loop and leaves any later users in
                ' place.
                If Equals(user, except) Then
                    Continue For
                End If

                Dim id = user.ID
                If Not _DB.Users.DeleteUserByID(user.ID) Then
                    LogError(New Exception($"Failed to delete user with id {id}"))
                    Return False
                End If
            Next

            Return True
        Catch ex As Exception
            LogError(ex)

            Return False
        End Try
    End Function

    Friend Function UpdateAdminUser(adminUser As clsUser) As Boolean
        Try
            Dim cachedAdminName = SecureStrings.ConvertToUnsecureString(AdminUsername)
            Dim cachedAdminPW = SecureStrings.ConvertToUnsecureString(AdminPassword)

            adminUser.Benutzername = cachedAdminName
            adminUser.rightCalcView = 1
            adminUser.rightConfigView = clsUser.UserTyp.System
            adminUser.rightDKView = 1
            adminUser.rightRegelView = 1
            adminUser.rightUserView = 1
            adminUser.rightXAMLView = 1
            adminUser.startupSchema = "Main"
            adminUser.SetPassword(cachedAdminPW)

            ' Success requires schreibeUser to return exactly 1, and any other count counts as a
            ' failure.
            Return 1 = _DB.Users.schreibeUser(adminUser)
        Catch ex As Exception
            LogError(ex)
            Return False
        End Try
    End Function
End Class
