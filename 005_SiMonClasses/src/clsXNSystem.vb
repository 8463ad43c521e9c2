' An abstract base holds the value record ID, BEZ, WERTTEXT, WERTNR and IsCrypted, raising
' PropertyChanged on every set, and two subclasses expose it through IDevOpsChangeable. Both
' subclasses use BEZ as their only identifier and hand comparison to ShallowCompareHelper. They
' differ only in save type: clsXNSystemHistory always reports XNSystemHistory, while clsXNSystem
' picks CommonMacroCode or XNSystem from BEZ.
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports SiMon.Logging
Imports System.Text.Json.Serialization

Public MustInherit Class clsXNSystemBase
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Passing no name signals that all properties may have changed. It fires even when a setter
    ''' assigns the same value.
    ''' </summary>
    Private Sub NotifyPropertyChanged(Optional ByVal info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    ' Andere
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

    ''' <summary>
    ''' Starts as an empty string rather than Nothing, though the setter can still assign Nothing.
    ''' </summary>
    Private m_BEZ As String = ""
    Public Property BEZ As String
        Get
            Return m_BEZ
        End Get
        Set(value As String)
            m_BEZ = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private m_WERTTEXT As String = ""
    <ShallowEqualProperty(True, True)>
    Public Property WERTTEXT As String
        Get
            Return m_WERTTEXT
        End Get
        Set(value As String)
            m_WERTTEXT = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private m_WERTNR As Long
    Public Property WERTNR As Long
        Get
            Return m_WERTNR
        End Get
        Set(value As Long)
            m_WERTNR = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _IsCrypted As Boolean = False
    <MemoryColumn>
    Public Property IsCrypted As Boolean
        Get
            Return _IsCrypted
        End Get
        Set(value As Boolean)
            _IsCrypted = value
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy that keeps the runtime type, so callers cast the result
    ''' back to clsXNSystem or clsXNSystemHistory. Because the event field is copied too, the clone
    ''' shares the original's PropertyChanged subscribers.
    ''' </summary>
    Public Function Clone() As clsXNSystemBase
        Return MemberwiseClone()
    End Function
End Class

Public Class clsXNSystem
    Inherits clsXNSystemBase
    Implements IDevOpsChangeable(Of clsXNSystem)

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable(Of clsXNSystem).SetIdentifier
        ' Only the first value becomes BEZ, and an empty or missing array changes nothing.
        If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then Exit Sub

        BEZ = identifierValues(0)
    End Sub

    Public Function GetIdentifier() As String Implements IDevOpsChangeable(Of clsXNSystem).GetIdentifier
        Return BEZ
    End Function

    Public Function ShallowEquals(other As clsXNSystem) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsXNSystem).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable(Of clsXNSystem).GetDevOpsSaveType
        ' The match ignores case but not spaces: "MacroCode" gives CommonMacroCode, while
        ' "macrocode " with a trailing space, or Nothing, gives XNSystem.
        If Not String.IsNullOrWhiteSpace(BEZ) AndAlso
           String.Equals(BEZ, "macrocode", StringComparison.InvariantCultureIgnoreCase) Then
            Return DevOpsSaveType.CommonMacroCode
        Else
            Return DevOpsSaveType.XNSystem
        End If
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable(Of clsXNSystem).GetIdentifierProperties
        ' Must name the same property that GetIdentifier and SetIdentifier use, and NameOf follows
        ' renames of BEZ.
        Return {NameOf(BEZ)}
    End Function
End Class

Public Class clsXNSystemHistory
    Inherits clsXNSystemBase
    Implements IDevOpsChangeable(Of clsXNSystemHistory)

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable(Of clsXNSystemHistory).SetIdentifier
        If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then Exit Sub

        BEZ = identifierValues(0)
    End Sub

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable(Of clsXNSystemHistory).GetDevOpsSaveType
        ' History entries always use this save type whatever BEZ holds, even "macrocode".
        Return DevOpsSaveType.XNSystemHistory
    End Function

    Public Function GetIdentifier() As String Implements IDevOpsChangeable(Of clsXNSystemHistory).GetIdentifier
        Return BEZ
    End Function

    Public Function ShallowEquals(other As clsXNSystemHistory) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsXNSystemHistory).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable(Of clsXNSystemHistory).GetIdentifierProperties
        Return {NameOf(BEZ)}
    End Function
End Class
