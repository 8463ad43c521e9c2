Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Xml.Serialization
Imports Newtonsoft.Json

''' <summary>
''' A user. The password is kept as PBKDF2 hash (SiMonUserCrypt) with its salt and iterations.
''' </summary>
Public Class clsUser
    Implements IDevOpsChangeable(Of clsUser), ISavable

    ''' <summary>
    ''' Used by SetPassword only when HashIterations is zero or negative.
    ''' </summary>
    Public Const BasicIterations As Integer = 10000
    ''' <summary>
    ''' Length in bytes of a salt that SetPassword generates when none is stored.
    ''' </summary>
    Public Const BasicSaltLength As Integer = 16
    ''' <summary>
    ''' Length in bytes of the hash that SetPassword requests.
    ''' </summary>
    Public Const BasicHashLength As Integer = 32

    ''' <summary>Rights level (rightConfigView).</summary>
    Public Enum UserTyp
        ''' <summary>
        ''' Zero is the default, so a new user has rightConfigView None and IsAtLeastAdministrator
        ''' returns False.
        ''' </summary>
        None = 0
        MaximalRights = 1
        CollaborationProject = 2
        Admin = 3
        SuperAdmin = 4
        System = 5
    End Enum

    ''' <summary>
    ''' ID carries no ShallowEqualProperty mark, and neither do the password fields below.
    ''' </summary>
    Public Property ID As Integer
    <ShallowEqualProperty>
    Public Property Benutzername As String = ""
    ''' <summary>Plain password (import files only); SetPassword stores the hash.</summary>
    Public Property Passwort As String = ""
    Public Property PasswortHash As Byte()
    Public Property HashSalt As Byte()
    Public Property HashIterations As Integer
    <ShallowEqualProperty>
    Public Property startupSchema As String = ""
    <ShallowEqualProperty>
    Public Property UserXamlTag As String = ""
    <ShallowEqualProperty>
    Public Property rightConfigView As UserTyp
    <ShallowEqualProperty>
    Public Property rightCalcView As Integer
    <ShallowEqualProperty>
    Public Property rightDKView As Integer
    <ShallowEqualProperty>
    Public Property rightRegelView As Integer
    <ShallowEqualProperty>
    Public Property rightUserView As Integer
    <ShallowEqualProperty>
    Public Property rightXAMLView As Integer
    <XmlIgnore, JsonIgnore>
    Public Property HasUnsavedChanges As Boolean Implements ISavable.HasUnsavedChanges

    ''' <summary>
    ''' Only Admin, SuperAdmin and System (3, 4 and 5) count here; None, MaximalRights and
    ''' CollaborationProject give False.
    ''' </summary>
    Public ReadOnly Property IsAtLeastAdministrator As Boolean
        Get
            Return rightConfigView = UserTyp.Admin OrElse rightConfigView = UserTyp.SuperAdmin OrElse rightConfigView = UserTyp.System
        End Get
    End Property

    ''' <summary>Hashes the password with the user's salt and iterations (new ones when unset).</summary>
    Public Sub SetPassword(password As String)
        ' An existing salt is kept, so hashing the same password again with unchanged iterations
        ' gives the same hash.
        If HashSalt Is Nothing OrElse HashSalt.Length = 0 Then HashSalt = SiMonUserCrypt.GenerateSalt(BasicSaltLength)
        ' Salt and iterations are set before the hash is made because GenerateHash takes both as
        ' inputs.
        If HashIterations <= 0 Then HashIterations = BasicIterations
        ' A Nothing password is hashed as an empty string; the result replaces PasswortHash, and
        ' Passwort itself is not changed.
        PasswortHash = SiMonUserCrypt.GenerateHash(Text.Encoding.UTF8.GetBytes(If(password, "")), HashSalt, HashIterations, BasicHashLength)
    End Sub

    ''' <summary>Takes a hash that was made already.</summary>
    Public Sub SetPassword(passwordHash As Byte())
        ' HashSalt and HashIterations are left untouched and keep whatever values they had.
        PasswortHash = passwordHash
    End Sub

    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        ' The user is identified only by Benutzername.
        Return Benutzername
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        ' Only the first value is used; a Nothing or empty array leaves Benutzername unchanged.
        If identifierValues IsNot Nothing AndAlso identifierValues.Length > 0 Then Benutzername = identifierValues(0)
    End Sub

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.Users
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return {NameOf(Benutzername)}
    End Function

    Public Function ShallowEquals(other As clsUser) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsUser).ShallowEquals
        ' Returns either True or an UnequalPropertyValueInfo from
        ' ShallowCompareHelper.AreShallowEqual.
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function
End Class
