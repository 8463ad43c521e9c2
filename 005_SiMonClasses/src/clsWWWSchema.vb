' Holds a record of ID, sName, bHTML and bez that raises PropertyChanged on every property set and
' implements IDevOpsChangeable and ISavable. sName is the identifier: GetIdentifier returns it,
' SetIdentifier writes it and GetIdentifierProperties names it, so these three must change
' together. Comparison is handed to ShallowCompareHelper, and the save type is always HTML.
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports SiMon.Logging

Public Class clsWWWSchema
    Implements INotifyPropertyChanged, IDevOpsChangeable(Of clsWWWSchema), ISavable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' By the INotifyPropertyChanged convention, a Nothing property name tells listeners that all
    ''' properties may have changed. Every setter calls it this way, even when it assigns the same
    ''' value.
    ''' </summary>
    Private Sub NotifyPropertyChanged(Optional ByVal info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Public Function GetIdentifier() As String Implements IDevOpsChangeable(Of clsWWWSchema).GetIdentifier
        GetIdentifier = sName
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable(Of clsWWWSchema).SetIdentifier
        ' Only the first value is used. Extra values are ignored, and an empty or missing array
        ' leaves sName unchanged.
        If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then Exit Sub

        sName = identifierValues(0)
    End Sub

    Public Function ShallowEquals(other As clsWWWSchema) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsWWWSchema).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable(Of clsWWWSchema).GetDevOpsSaveType
        Return DevOpsSaveType.HTML
    End Function

    ''' <summary>
    ''' Excluded from Newtonsoft, System.Text.Json and XML serialization, so it is never written out
    ''' with the record. None of the setters here set it.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <Xml.Serialization.XmlIgnore>
    Public Property HasUnsavedChanges As Boolean Implements ISavable.HasUnsavedChanges

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable(Of clsWWWSchema).GetIdentifierProperties
        ' NameOf keeps this string in step with any rename of sName.
        Return {NameOf(sName)}
    End Function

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

    Private m_sName As String
    Public Property sName As String
        Get
            Return m_sName
        End Get
        Set(value As String)
            m_sName = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private m_bHTML As String
    <ShallowEqualProperty(True, True)>
    Public Property bHTML As String
        Get
            Return m_bHTML
        End Get
        Set(value As String)
            m_bHTML = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private m_bez As String
    <ShallowEqualProperty(True, False)>
    Public Property bez As String
        Get
            Return m_bez
        End Get
        Set(value As String)
            m_bez = value
            NotifyPropertyChanged()
        End Set
    End Property

End Class
