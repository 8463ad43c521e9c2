''' <summary>Diese Klasse kann verwendet werden, um Links zwischen zwei externen Simon zu beschreiben.
''' <para>Es können also Werte zwischen Simons gerichtet gesendet werden.</para>
''' <para>Diese Eigenschaft wird immer per Remote gesetzt, damit es einen Link gibt und damit Informationen per Websocket gesendet werden können.</para>
''' </summary>
Public Class clsFilterIN
    Implements ComponentModel.INotifyPropertyChanged
    Implements IDevOpsChangeable(Of clsFilterIN)

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Without CallerMemberName, every setter raises PropertyChanged with a Nothing name. Listeners
    ''' read that as a change to all properties rather than to the one that was set.
    ''' </summary>
    Private Sub NotifyPropertyChanged(Optional ByVal info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(info))
    End Sub

    ''' <summary>
    ''' ID is the only property here without ShallowEqualProperty; sourceSimon, sourceSName and
    ''' zielSName all carry it.
    ''' </summary>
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
    ''' The three string fields have no initializer, so sourceSimon, sourceSName and zielSName
    ''' return Nothing until set.
    ''' </summary>
    Private m_sourceSimon As String

    <ShallowEqualProperty>
    Public Property sourceSimon As String
        Get
            Return m_sourceSimon
        End Get
        Set(value As String)
            m_sourceSimon = value
            NotifyPropertyChanged()
        End Set
    End Property


    Private m_sourceSName As String

    <ShallowEqualProperty>
    Public Property sourceSName As String
        Get
            Return m_sourceSName
        End Get
        Set(value As String)
            m_sourceSName = value
            NotifyPropertyChanged()
        End Set
    End Property


    Private m_zielSName As String

    <ShallowEqualProperty>
    Public Property zielSName As String
        Get
            Return m_zielSName
        End Get
        Set(value As String)
            m_zielSName = value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        ' Identity comes from ID alone, so an object whose ID was never assigned reports "0", and
        ' two such objects share that identifier.
        Return ID.ToString
    End Function

    ''' <summary>
    ''' The body is empty, so any values passed are ignored and ID keeps its value. The identifier
    ''' changes only by setting the ID property.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier

    End Sub

    Public Function ShallowEquals(other As clsFilterIN) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsFilterIN).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Of clsFilterIN)(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.FilterIN
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        ' The literal "ID" has to match the property name by hand, because NameOf is not used here
        ' as it is in clsExportDataKonfigs.
        Return New String() {"ID"}
    End Function
End Class
