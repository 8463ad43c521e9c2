Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Xml.Serialization
Imports OneOf
Imports OneOf.Types

Public MustInherit Class clsHostWebsocketReadWriteBase
    Implements IDevOpsChangeable(Of clsHostWebsocketReadWriteBase)
    Implements INotifyPropertyChanged


    ''' <summary>
    ''' Excluded from XML serialization and, as a plain field, raises no PropertyChanged.
    ''' </summary>
    <XmlIgnore> Public RefDK As clsDataKonfig = Nothing

#Disable Warning BC42324 ' Die XML-Kommentaranalyse ignoriert das Attribut "PropertyChanged". Das Tag "cref" bezieht sich auf ein nicht vorhandenes Symbol.
#Disable Warning BC42319 ' Die XML-ID-String-Syntax beginnt mit einem ungültigen Typ. Gültige Typen sind E, F, M, N, P, T und !.
#Disable Warning BC42320 ' XML-Kommentar weist keine Syntax auf. Kommentare müssen gemäß Standard mit '''<text> beginnen.
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#Enable Warning BC42332 ' XML-Kommentar weist keine Syntax auf. Kommentare müssen gemäß Standard mit '''<text> beginnen.
#Enable Warning BC42319 ' Die XML-ID-String-Syntax beginnt mit einem ungültigen Typ. Gültige Typen sind E, F, M, N, P, T und !.
#Enable Warning BC42324 ' Die XML-Kommentaranalyse ignoriert das Attribut "PropertyChanged". Das Tag "cref" bezieht sich auf ein nicht vorhandenes Symbol.
    Private Sub NotifyPropertyChanged(<CallerMemberName> Optional info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    ''' <summary>
    ''' Each subclass returns its own save type so reads and writes are saved apart.
    ''' </summary>
    Public MustOverride Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType

    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        ' Example: refHost "H1" and refDKSName "Temp" give "H1-Temp"; a Nothing part becomes empty
        ' text.
        Return $"{refHost}-{refDKSName}"
    End Function

    ''' <summary>
    ''' Unlike the connector, given values are ignored and nothing is changed.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
    End Sub

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        ' Must list the same properties GetIdentifier joins, in the same order.
        Return {NameOf(refHost), NameOf(refDKSName)}
    End Function

    ''' <summary>
    ''' Takes the base type, so a read can be passed where a write is compared.
    ''' </summary>
    Public Function ShallowEquals(other As clsHostWebsocketReadWriteBase) As OneOf(Of [True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsHostWebsocketReadWriteBase).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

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

    Private _refHost As String
    Public Property refHost As String
        Get
            Return _refHost
        End Get
        Set(value As String)
            _refHost = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _refDKSName As String
    Public Property refDKSName As String
        Get
            Return _refDKSName
        End Get
        Set(value As String)
            _refDKSName = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _DKNewName As String
    Public Property DKNewName As String
        Get
            Return _DKNewName
        End Get
        Set(value As String)
            _DKNewName = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _Active As Boolean
    Public Property Active As Boolean
        Get
            Return _Active
        End Get
        Set(value As Boolean)
            _Active = value
            NotifyPropertyChanged()
        End Set
    End Property
End Class
