' Declares clsUser login and storage. UserLogin returns a Long for a clsUser, while
' UserLoginWithUserReturningWithDB takes a user name and password and returns a clsUser.
' schreibeUserIDRet is marked Obsolete in favour of schreibeUser.
Imports System.Collections.ObjectModel

Public Interface IDBHandlerUser

    Function UserLogin(USER As SiMon_Classes.clsUser) As Long
    Function UserLoginWithUserReturningWithDB(Benutzername As String, Passwort As String) As SiMon_Classes.clsUser
    Function schreibeUser(User As SiMon_Classes.clsUser) As Integer
    Function schreibeUserByUsername(User As SiMon_Classes.clsUser) As Integer
    Function DeleteUserByID(ID As Long) As Integer
    Function LoadUser(Optional Upload As Boolean = False) As ObservableCollection(Of SiMon_Classes.clsUser)
    <Obsolete("Should not be used, user scheibeUser instead")>
    Function schreibeUserIDRet(User As SiMon_Classes.clsUser) As Long
End Interface
