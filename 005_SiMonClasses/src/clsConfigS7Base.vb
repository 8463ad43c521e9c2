' Holds the configuration tree for S7 connections: each clsConfigS7Base carries connection
' settings plus lists of write configs and read main configs, and each read main config carries
' its own list of read sub configs. The setters of most properties raise PropertyChanged, and all
' four classes implement IDevOpsChangeable, exposing an identifier string, the property names that
' form it, a save type and a shallow comparison handed to ShallowCompareHelper. Parent links point
' upward: write and read main configs point to the base, and sub configs point to their read main
' config. These links are excluded from XML, so SetS7ConfigParents must run over a loaded list
' before any code relies on Parent. Activity rolls upward: a base counts as active when any write
' config or read main config is, and a read main config when any of its sub configs is.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Reflection
Imports System.Xml.Serialization

''' <summary>
''' Root of one S7 connection; IP, Rack, Slot and ReadInterval sit beside the child read and write
''' lists that ShouldBeAktiv and SetS7ConfigParents walk.
''' </summary>
Public Class clsConfigS7Base
    Implements IDevOpsChangeable(Of clsConfigS7Base)
    Implements INotifyPropertyChanged


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises PropertyChanged with the given name; called without an argument the name is Nothing,
    ''' which INotifyPropertyChanged listeners read as every property having changed. Each class
    ''' below has its own copy of this helper.
    ''' </summary>
    Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    ''' <summary>
    ''' Public fields rather than properties, so replacing a whole list raises no PropertyChanged;
    ''' the collections themselves raise CollectionChanged when items are added or removed.
    ''' </summary>
    Public ReadConfigs As New ObservableCollection(Of clsConfigS7ReadMainConfig)
    Public WriteConfigs As New ObservableCollection(Of clsConfigS7WriteConfig)

    ''' <summary>
    ''' Each new instance gets a fresh GUID string at construction; the setter replaces it and,
    ''' unlike the other setters here, raises no PropertyChanged.
    ''' </summary>
    Private _MyGuid As String = Guid.NewGuid().ToString()
    <MemoryColumnAttribute>
    Public Property MyGuid As String
        Get
            Return _MyGuid
        End Get
        Set(value As String)
            _MyGuid = value
        End Set
    End Property
    <FormattedPropertyAttribute(FormatPropertyType.IP)>
    Public Property IP As String
        Get
            Return _IP
        End Get
        Set(ByVal value As String)
            _IP = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    Private _IP As String
    Public Property Rack As Integer
        Get
            Return _Rack
        End Get
        Set(ByVal value As Integer)
            _Rack = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    Private _Rack As Integer
    Public Property Slot As Integer
        Get
            Return _Slot
        End Get
        Set(ByVal value As Integer)
            _Slot = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    Private _Slot As Integer
    Public Property ReadInterval As Integer
        Get
            Return _ReadInterval
        End Get
        Set(ByVal value As Integer)
            _ReadInterval = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    Private _ReadInterval As Integer

    Public Property istAktiv As Integer
        Get
            Return _istAktiv
        End Get
        Set(ByVal value As Integer)
            _istAktiv = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    Private _istAktiv As Integer
    ''' <summary>
    ''' Derives activity from the children rather than from its own istAktiv: True if any write
    ''' config has istAktiv exactly 1 or any read main config reports ShouldBeAktiv. Example: no
    ''' active write configs and one read main config whose sub configs have istAktiv 0 and 1 gives
    ''' True; a base with no children at all gives False.
    ''' </summary>
    Public Function ShouldBeAktiv() As Boolean
        Try
            Return WriteConfigs.Where(Function(x) x.istAktiv = 1).Any OrElse ReadConfigs.Where(Function(x) x.ShouldBeAktiv).Any
        Catch ex As Exception
            ' If evaluating the children throws, the error is logged and control falls through to
            ' return its own istAktiv, which VB converts so that 0 is False and any other value is
            ' True.
            LogError(ex, True)
        End Try
        Return _istAktiv
    End Function
    Public Property ID As Long
        Get
            Return _ID
        End Get
        Set(ByVal value As Long)
            _ID = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    Private _ID As Long

    Public Property sName As String
        Get
            Return _sName
        End Get
        Set(ByVal value As String)
            _sName = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    Private _sName As String
    ''' <summary>
    ''' Shared lookup of a byte count per S7 type: Bit, Byte and Char give 1, Int and Word give 2,
    ''' DInt, DWord and Real give 4. Counter and Time map to 0, and so does any type not listed,
    ''' through the final Return.
    ''' </summary>
    Shared Function GetSizeByS7Type(ByVal myType As S7Types) As Integer
        Try
            Select Case myType
                Case S7Types._Bit
                    Return 1
                Case S7Types._Byte
                    Return 1
                Case S7Types._Char
                    Return 1
                Case S7Types._Counter
                    Return 0
                Case S7Types._DInt
                    Return 4
                Case S7Types._DWord
                    Return 4
                Case S7Types._Int
                    Return 2
                Case S7Types._Real
                    Return 4
                Case S7Types._Time
                    Return 0
                Case S7Types._Word
                    Return 2
            End Select
        Catch ex As Exception
            LogError(ex, True)
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' The base is identified by sName alone; GetIdentifierProperties names the same single
    ''' property.
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return sName
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        Return
    End Sub

    ''' <summary>
    ''' Each of the four classes returns its own DevOpsSaveType value, so callers can tell the kinds
    ''' apart.
    ''' </summary>
    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.S7Base
    End Function

    ''' <summary>
    ''' Delegates to ShallowCompareHelper; the result is either the OneOf True marker or an
    ''' UnequalPropertyValueInfo for a differing property.
    ''' </summary>
    Public Function ShallowEquals(other As clsConfigS7Base) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigS7Base).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return {NameOf(sName)}
    End Function

    ''' <summary>
    ''' Parent is XmlIgnore on all child classes, so XML deserialization leaves it Nothing; this
    ''' walks every base in the list and links its read configs (and their sub configs) and write
    ''' configs to their owners. Run it after loading or after adding children, before anything
    ''' reads Parent; an empty list does nothing.
    ''' </summary>
    Public Shared Sub SetS7ConfigParents(input As ObservableCollection(Of clsConfigS7Base))
        For Each s7Base In input
            SetS7ReadConfigParent(s7Base)
            SetS7WriteConfigParent(s7Base)
        Next
    End Sub

    Private Shared Sub SetS7WriteConfigParent(input As clsConfigS7Base)
        For Each writeConfig In input.WriteConfigs
            writeConfig.Parent = input
        Next
    End Sub


    Private Shared Sub SetS7ReadConfigParent(input As clsConfigS7Base)
        For Each readconfig In input.ReadConfigs
            readconfig.Parent = input

            ' Sub configs are linked to their read main config, not to the base, so a sub config
            ' reaches its base through Parent.Parent.
            SetS7SubReadParent(readconfig)
        Next
    End Sub

    Private Shared Sub SetS7SubReadParent(input As clsConfigS7ReadMainConfig)
        For Each subReadConfig In input.ReadSubConfigs
            subReadConfig.Parent = input
        Next
    End Sub
End Class

''' <summary>
''' One write entry of a clsConfigS7Base, addressed by DBNumber, Position, BitPosition and Typ, and
''' identified by refsName plus refDKsName.
''' </summary>
Public Class clsConfigS7WriteConfig
    Implements INotifyPropertyChanged
    Implements IDevOpsChangeable(Of clsConfigS7WriteConfig)

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
    ''' <summary>
    ''' übergibt event, sobald Datakonfig sich sich geändert hat bzw. Content geändert hat
    ''' </summary>
    Public Event DoSome(MyRef As clsConfigS7WriteConfig)

    ''' <summary>
    ''' Has the PropertyChangedEventHandler signature so it can be attached to another object's
    ''' PropertyChanged; it ignores sender and e and re-raises DoSome with this write config, so one
    ''' handler can tell which entry to act on.
    ''' </summary>
    Public Sub RaiseDKChanged(sender As Object, e As PropertyChangedEventArgs)
        RaiseEvent DoSome(Me)
    End Sub

    ''' <summary>
    ''' XmlIgnore keeps this back reference out of XML output, which would otherwise loop through
    ''' the base's WriteConfigs back to this object.
    ''' </summary>
    <XmlIgnore>
    Public Property Parent As clsConfigS7Base
        Get
            Return _Parent
        End Get
        Set(ByVal value As clsConfigS7Base)
            _Parent = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    <XmlIgnore>
    Private _Parent As clsConfigS7Base
    Public Property realDKRef As clsDataKonfig
        Get
            Return _realDKRef
        End Get
        Set(ByVal value As clsDataKonfig)
            _realDKRef = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    Private _realDKRef As clsDataKonfig
    Public Property DBNumber As Integer
        Get
            Return _DBNumber
        End Get
        Set(ByVal value As Integer)
            _DBNumber = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    Private _DBNumber As Integer
    Public Property Position As Integer
        Get
            Return _Position
        End Get
        Set(ByVal value As Integer)
            _Position = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    Private _Position As Integer
    Public Property BitPosition As Integer
        Get
            Return _BitPosition
        End Get
        Set(ByVal value As Integer)
            _BitPosition = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    Private _BitPosition As Integer
    Public Property Typ As S7Types
        Get
            Return _Typ
        End Get
        Set(ByVal value As S7Types)
            _Typ = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    Private _Typ As S7Types
    Public Property refDKsName As String
        Get
            Return _refDKsName
        End Get
        Set(ByVal value As String)
            _refDKsName = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    Private _refDKsName As String

    Public Property istAktiv As Integer
        Get
            Return _istAktiv
        End Get
        Set(ByVal value As Integer)
            _istAktiv = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    Private _istAktiv As Integer
    Public Property ID As Long
        Get
            Return _ID
        End Get
        Set(ByVal value As Long)
            _ID = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    Private _ID As Long

    Public Property refsName As String
        Get
            Return _refsName
        End Get
        Set(ByVal value As String)
            _refsName = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    Private _refsName As String

    ''' <summary>
    ''' Joins refsName and refDKsName with a hyphen, for example "A" and "B" give "A-B"; a Nothing
    ''' part becomes empty, as in "-B". GetIdentifierProperties lists the same two properties in the
    ''' same order.
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return $"{refsName}-{refDKsName}"
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        Return
    End Sub

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.S7WriteConfig
    End Function

    Public Function ShallowEquals(other As clsConfigS7WriteConfig) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigS7WriteConfig).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return {NameOf(refsName), NameOf(refDKsName)}
    End Function
End Class

''' <summary>
''' Groups read sub configs under one DBNumber and BufferSize; its activity comes from its sub
''' configs through ShouldBeAktiv.
''' </summary>
Public Class clsConfigS7ReadMainConfig
    Implements INotifyPropertyChanged
    Implements IDevOpsChangeable(Of clsConfigS7ReadMainConfig)

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    <XmlIgnore>
    Public Property Parent As clsConfigS7Base
        Get
            Return _Parent
        End Get
        Set(ByVal value As clsConfigS7Base)
            _Parent = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    <XmlIgnore>
    Private _Parent As clsConfigS7Base
    ''' <summary>
    ''' Public field holding the sub configs; each item's Parent points back here only after
    ''' SetS7ConfigParents has run.
    ''' </summary>
    Public ReadSubConfigs As New ObservableCollection(Of clsConfigS7ReadSubConfig)
    Public Property DBNumber As Integer
        Get
            Return _DBNumber
        End Get
        Set(ByVal value As Integer)
            _DBNumber = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    Private _DBNumber As Integer
    Public Property BufferSize As Integer
        Get
            Return _BufferSize
        End Get
        Set(ByVal value As Integer)
            _BufferSize = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    Private _BufferSize As Integer
    Public Property istAktiv As Integer
        Get
            Return _istAktiv
        End Get
        Set(ByVal value As Integer)
            _istAktiv = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    Private _istAktiv As Integer

    ''' <summary>
    ''' True when at least one sub config has istAktiv exactly 1, otherwise False, so its own
    ''' istAktiv plays no part on this path and a sub config with istAktiv 2 does not count. If the
    ''' query throws, the error is logged and its own istAktiv, converted to Boolean, is returned.
    ''' </summary>
    Public Function ShouldBeAktiv() As Boolean
        Try
            If ReadSubConfigs.Where(Function(x) x.istAktiv = 1).Count > 0 Then Return True
            Return False
        Catch ex As Exception
            LogError(ex, True)
        End Try
        Return _istAktiv
    End Function

    ''' <summary>
    ''' Identified by refsName only, matching the single name from GetIdentifierProperties.
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return refsName
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        Return
    End Sub

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.S7ReadConfig
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return {NameOf(refsName)}
    End Function

    Public Function ShallowEquals(other As clsConfigS7ReadMainConfig) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigS7ReadMainConfig).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Property ID As Long
        Get
            Return _ID
        End Get
        Set(ByVal value As Long)
            _ID = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    Private _ID As Long
    Public Property refsName As String
        Get
            Return _refsName
        End Get
        Set(ByVal value As String)
            _refsName = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    Private _refsName As String

End Class

''' <summary>
''' Single sub entry of a clsConfigS7ReadMainConfig; Position, BitPosition and Typ describe it, and
''' its identifier combines three reference values.
''' </summary>
Public Class clsConfigS7ReadSubConfig
    Implements INotifyPropertyChanged
    Implements IDevOpsChangeable(Of clsConfigS7ReadSubConfig)
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub


    ''' <summary>
    ''' Joins three parts with hyphens, with refDBNumber formatted as a number: refsName "A",
    ''' refDKsName "B" and refDBNumber 12 give "A-B-12". A Nothing name contributes an empty part,
    ''' giving for example "-B-12".
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return $"{refsName}-{refDKsName}-{refDBNumber}"
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        Return
    End Sub

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.S7ReadSubConfig
    End Function

    ''' <summary>
    ''' Same three properties, in the same order GetIdentifier joins them.
    ''' </summary>
    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return {NameOf(refsName), NameOf(refDKsName), NameOf(refDBNumber)}
    End Function

    Public Function ShallowEquals(other As clsConfigS7ReadSubConfig) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigS7ReadSubConfig).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    ''' <summary>
    ''' Points to the owning read main config rather than to the base; SetS7ConfigParents sets it,
    ''' and XmlIgnore keeps it out of XML output.
    ''' </summary>
    <XmlIgnore>
    Public Property Parent As clsConfigS7ReadMainConfig
        Get
            Return _Parent
        End Get
        Set(ByVal value As clsConfigS7ReadMainConfig)
            _Parent = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    <XmlIgnore>
    Private _Parent As clsConfigS7ReadMainConfig
    Public Property Position As Integer
        Get
            Return _Position
        End Get
        Set(ByVal value As Integer)
            _Position = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    Private _Position As Integer
    Public Property BitPosition As Integer
        Get
            Return _BitPosition
        End Get
        Set(ByVal value As Integer)
            _BitPosition = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    Private _BitPosition As Integer
    Public Property Typ As S7Types
        Get
            Return _Typ
        End Get
        Set(ByVal value As S7Types)
            _Typ = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    Private _Typ As S7Types
    Public Property refDKsName As String
        Get
            Return _refDKsName
        End Get
        Set(ByVal value As String)
            _refDKsName = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    Private _refDKsName As String
    Public Property refDK As clsDataKonfig
        Get
            Return _refDK
        End Get
        Set(ByVal value As clsDataKonfig)
            _refDK = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    Private _refDK As clsDataKonfig
    Public Property istAktiv As Integer
        Get
            Return _istAktiv
        End Get
        Set(ByVal value As Integer)
            _istAktiv = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    Private _istAktiv As Integer
    Public Property ID As Long
        Get
            Return _ID
        End Get
        Set(ByVal value As Long)
            _ID = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    Private _ID As Long
    Public Property refsName As String
        Get
            Return _refsName
        End Get
        Set(ByVal value As String)
            _refsName = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    Private _refsName As String
    ''' <summary>
    ''' Declared as Long, whereas the main config's DBNumber is Integer; its value forms the last
    ''' part of GetIdentifier.
    ''' </summary>
    Public Property refDBNumber As Long
        Get
            Return _refDBNumber
        End Get
        Set(ByVal value As Long)
            _refDBNumber = value
            NotifyPropertyChanged(MethodBase.GetCurrentMethod().Name)
        End Set
    End Property
    Private _refDBNumber As Long
End Class
