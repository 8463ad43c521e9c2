' Represents one formula with a short name, a description, its expression text and an activity
' flag. It also carries members marked XmlIgnore: an error list, an error colour, a temporary
' result, a Type and the collection of used data configurations. Every property setter except
' istOnline stores its field and raises PropertyChanged with the property's own name, which
' CallerMemberName supplies. HasUnsavedChanges is additionally excluded from both JSON
' serializers. For IDevOpsChangeable, identity is sName in both directions, and comparison is
' delegated to ShallowCompareHelper.
Imports System.Collections.ObjectModel
Imports System.Runtime.CompilerServices
Imports System.Xml.Serialization
Imports Newtonsoft.Json

''' <summary>
''' Mehrere Formel-Objekte können ein Array oder eine Collection bilden auf der Plattform einer Station.
''' </summary>
Public Class clsFormel
    Implements ComponentModel.INotifyPropertyChanged
    Implements IDevOpsChangeable(Of clsFormel)
    Implements ISavable

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' CallerMemberName fills info with the calling member's name. For example, the bez setter
    ''' raises PropertyChanged for "bez" without passing the name explicitly.
    ''' </summary>
    Private Sub NotifyPropertyChanged(<CallerMemberName> Optional ByVal info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(info))
    End Sub

    <XmlIgnore>
    Public CalcAssembly As Type

    ''' <summary>Zeigt auf alle verwendeten Datenkonfigurationen</summary>
    <XmlIgnore()>
    Public UsedDKColl As New ObjectModel.ObservableCollection(Of String)

    ''' <summary>
    ''' The field starts as an empty collection, so Fehler is not Nothing unless a caller assigns
    ''' Nothing through the setter. Replacing the collection raises PropertyChanged, but adding or
    ''' removing items only raises the collection's own CollectionChanged event.
    ''' </summary>
    Private m_Fehler As ObservableCollection(Of String) = New ObservableCollection(Of String)

    ''' <summary>Listet die Fehler auf, die mit dieser Formel zusammenhängen oder beim Berechnen aufgetreten sind</summary>
    <XmlIgnore>
    Public Property Fehler As ObservableCollection(Of String)
        Get
            Return m_Fehler
        End Get
        Set(value As ObservableCollection(Of String))
            m_Fehler = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private m_FehlerFarbe As String = "0"

    <XmlIgnore>
    Public Property FehlerFarbe As String
        Get
            Return m_FehlerFarbe
        End Get
        Set(value As String)
            m_FehlerFarbe = value
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>Eine fortlaufende ID</summary>
    Private m_ID As Long
    Public Property ID As Long
        Get
            Return m_ID
        End Get
        Set(value As Long)
            m_ID = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private m_TempErg As String
    <XmlIgnore>
    Public Property TempErg As String
        Get
            Return m_TempErg

        End Get
        Set(value As String)
            m_TempErg = value
            NotifyPropertyChanged()
        End Set
    End Property


    Private m_sName As String

    ''' <summary>Eindeutiger und identifizierender Kurzname</summary>
    Public Property sName As String
        Get
            Return m_sName
        End Get
        Set(value As String)
            m_sName = value
            NotifyPropertyChanged()
        End Set
    End Property


    Private m_bez As String

    ''' <summary>Eine redundante Beschreibung der Berechnung ohne Einheitenangabe</summary>
    <ShallowEqualProperty>
    Public Property bez As String
        Get
            Return m_bez
        End Get
        Set(value As String)
            m_bez = value
            NotifyPropertyChanged()
        End Set
    End Property


    Private m_formel As String

    ''' <summary>Sämtliche Condition oder Variablen beinhaltenden Ausdrücke ohne Relationen zu anderen
    ''' Objekten oder Eigenschaften einer Station</summary>
    <ShallowEqualProperty(True, True)>
    Public Property formel As String
        Get
            Return m_formel
        End Get
        Set(value As String)
            m_formel = value
            NotifyPropertyChanged()
        End Set
    End Property


    Private m_istOnline As Long


    ''' <summary>
    ''' The setter stores the value without calling NotifyPropertyChanged, so bound views are not
    ''' told when istOnline changes, unlike every other property in this class. It also carries no
    ''' ShallowEqualProperty marker.
    ''' </summary>
    <NotUsed>
    <MemoryColumn>
    Public Property istOnline As Long
        Get
            Return m_istOnline
        End Get
        Set(value As Long)
            m_istOnline = value
        End Set
    End Property


    Private m_IstAktiv As Long

    <ShallowEqualProperty>
    Public Property IstAktiv As Long
        Get
            Return m_IstAktiv
        End Get
        Set(value As Long)
            m_IstAktiv = value
            NotifyPropertyChanged()
        End Set
    End Property


    Private _HasUnsavedChanges As Boolean
    ''' <summary>
    ''' Excluded from XML, Newtonsoft and System.Text.Json serialization, so the flag is never
    ''' written with the formula, and a deserialized object starts with False.
    ''' </summary>
    <JsonIgnore>
    <XmlIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    Public Property HasUnsavedChanges As Boolean Implements ISavable.HasUnsavedChanges
        Get
            Return _HasUnsavedChanges
        End Get
        Set(value As Boolean)
            _HasUnsavedChanges = value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return sName
    End Function

    ''' <summary>
    ''' As in clsExport, a Nothing or empty array leaves sName unchanged, and only index 0 is used
    ''' when several values are passed.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        If IsNothing(identifierValues) Then Exit Sub
        If identifierValues.Length = 0 Then Exit Sub

        sName = identifierValues(0)
    End Sub

    Public Function ShallowEquals(other As clsFormel) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsFormel).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Of clsFormel)(Me, other)
    End Function

    ''' <inheritdoc cref="IDevOpsChangeable.GetDevOpsSaveType"/>
    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.Formulas
    End Function


    ''' <inheritdoc cref="IDevOpsChangeable.GetIdentifierProperties"/>
    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        ' The literal must equal the sName property name, because NameOf is not used.
        Return New String() {"sName"}
    End Function
End Class
