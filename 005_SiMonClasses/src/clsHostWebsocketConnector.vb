Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization
Imports OneOf
Imports OneOf.Types

''' <summary>
''' Enterprise config for DK-S
''' </summary>
Public Class clsHostWebsocketConnector
    Implements INotifyPropertyChanged
    Implements IDevOpsChangeable(Of clsHostWebsocketConnector)

#Disable Warning BC42324 ' Die XML-Kommentaranalyse ignoriert das Attribut "PropertyChanged". Das Tag "cref" bezieht sich auf ein nicht vorhandenes Symbol.
#Disable Warning BC42319 ' Die XML-ID-String-Syntax beginnt mit einem ungültigen Typ. Gültige Typen sind E, F, M, N, P, T und !.
#Disable Warning BC42320 ' XML-Kommentar weist keine Syntax auf. Kommentare müssen gemäß Standard mit '''<text> beginnen.
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#Enable Warning BC42332 ' XML-Kommentar weist keine Syntax auf. Kommentare müssen gemäß Standard mit '''<text> beginnen.
#Enable Warning BC42319 ' Die XML-ID-String-Syntax beginnt mit einem ungültigen Typ. Gültige Typen sind E, F, M, N, P, T und !.
#Enable Warning BC42324 ' Die XML-Kommentaranalyse ignoriert das Attribut "PropertyChanged". Das Tag "cref" bezieht sich auf ein nicht vorhandenes Symbol.
    ''' <summary>
    ''' CallerMemberName fills in the calling property's name, so setters pass no argument.
    ''' </summary>
    Private Sub NotifyPropertyChanged(<CallerMemberName> Optional info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Private _ID As Long
    ''' <summary>
    ''' Setters raise PropertyChanged on every assignment, even when the value is unchanged.
    ''' </summary>
    Public Property ID As Long
        Get
            Return _ID
        End Get
        Set(value As Long)
            _ID = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _sName As String
    <ShallowEqualPropertyAttribute(True)>
    Public Property sName As String
        Get
            Return _sName
        End Get
        Set(value As String)
            _sName = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _Target As String
    <ShallowEqualPropertyAttribute(True)>
    Public Property Target As String
        Get
            Return _Target
        End Get
        Set(value As String)
            _Target = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _IsRemoteConnection As Boolean
    <ShallowEqualPropertyAttribute(True)>
    Public Property IsRemoteConnection As Boolean
        Get
            Return _IsRemoteConnection
        End Get
        Set(value As Boolean)
            _IsRemoteConnection = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _Active As Boolean
    <ShallowEqualPropertyAttribute(True)>
    Public Property Active As Boolean
        Get
            Return _Active
        End Get
        Set(value As Boolean)
            _Active = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _Port As Integer
    <ShallowEqualPropertyAttribute(True)>
    Public Property Port As Integer
        Get
            Return _Port
        End Get
        Set(value As Integer)
            _Port = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _Channel As String
    <ShallowEqualPropertyAttribute(True)>
    Public Property Channel As String
        Get
            Return _Channel
        End Get
        Set(value As String)
            _Channel = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _Network As String
    <ShallowEqualPropertyAttribute(True)>
    Public Property Network As String
        Get
            Return _Network
        End Get
        Set(value As String)
            _Network = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _ForceRouter As Boolean
    <ShallowEqualPropertyAttribute(True)>
    Public Property ForceRouter As Boolean
        Get
            Return _ForceRouter
        End Get
        Set(value As Boolean)
            _ForceRouter = value
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty collection, but the setter accepts Nothing; the Is...Any checks handle
    ''' that.
    ''' </summary>
    Private _Reads As New ObservableCollection(Of clsHostWebsocketRead)
    <ShallowEqualPropertyAttribute(True)>
    Public Property Reads As ObservableCollection(Of clsHostWebsocketRead)
        Get
            Return _Reads
        End Get
        Set(value As ObservableCollection(Of clsHostWebsocketRead))
            ' Only replacing the collection raises PropertyChanged; adding or removing items only
            ' raises the collection's own CollectionChanged.
            _Reads = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _Writes As New ObservableCollection(Of clsHostWebsocketWrite)
    <ShallowEqualPropertyAttribute(True)>
    Public Property Writes As ObservableCollection(Of clsHostWebsocketWrite)
        Get
            Return _Writes
        End Get
        Set(value As ObservableCollection(Of clsHostWebsocketWrite))
            _Writes = value
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' A read or write counts as "all" only when both refDKSName and DKNewName equal this wildcard.
    ''' </summary>
    Private Const WildcardCharacter As String = "*"

    ''' <summary>
    ''' Returns True if an active read for all (wildcard) exists
    ''' </summary>
    Public Function IsReadAll() As Boolean
        ' Also guards against a Nothing collection before searching it.
        If IsReadAny() = False Then Return False

        ' A wildcard in only one of the two names, or an inactive wildcard entry, does not count.
        Dim myReadAll = Reads.
            FirstOrDefault(Function(x) x.refDKSName = WildcardCharacter AndAlso
                                    x.DKNewName = WildcardCharacter AndAlso
                                    x.Active)

        Return myReadAll IsNot Nothing
    End Function

    ''' <summary>
    ''' Returns True if an active write for all (wildcard) exists
    ''' </summary>
    Public Function IsWriteAll() As Boolean
        If IsWriteAny() = False Then Return False

        Dim myWriteAll = Writes.
            FirstOrDefault(Function(x) x.refDKSName = WildcardCharacter AndAlso
                                    x.DKNewName = WildcardCharacter AndAlso
                                    x.Active)

        Return myWriteAll IsNot Nothing
    End Function

    ''' <summary>
    ''' Returns True if any active read exists
    ''' </summary>
    Public Function IsReadAny() As Boolean
        If Reads Is Nothing Then Return False

        ' An empty collection or one with only inactive entries returns False.
        If Not Reads.Where(Function(x) x.Active).Any Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns true if any active write exists
    ''' </summary>
    Public Function IsWriteAny() As Boolean
        If Writes Is Nothing Then Return False

        If Not Writes.Where(Function(x) x.Active).Any Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' The identifier is sName alone; keep GetIdentifierProperties in step with it.
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return sName
    End Function

    ''' <summary>
    ''' Only the first value is used; Nothing or an empty array leaves sName unchanged.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        If identifierValues Is Nothing OrElse
            identifierValues.Length = 0 Then Return

        sName = identifierValues(0)
    End Sub

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.HostWebSocketConnector
    End Function

    Public Function ShallowEquals(other As clsHostWebsocketConnector) As OneOf(Of [True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsHostWebsocketConnector).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    ''' <summary>
    ''' Must list the same property that GetIdentifier returns.
    ''' </summary>
    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return {NameOf(sName)}
    End Function
End Class
