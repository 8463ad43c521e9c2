''' <summary>
''' Holds one export definition as a bindable object, and also provides the identity and comparison
''' hooks of IDevOpsChangeable. Each property setter stores its backing field and then raises
''' PropertyChanged. Identity is sName in both directions: GetIdentifier reads it and SetIdentifier
''' writes it. ShallowEquals hands the comparison of two exports to ShallowCompareHelper for this
''' type. TargetDataKonfigs is a public field that holds clsExportDataKonfigs entries alongside the
''' scalar settings.
''' </summary>
Public Class clsExport
    Implements ComponentModel.INotifyPropertyChanged, IDevOpsChangeable(Of clsExport)
    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The setters call this without an argument, so info stays Nothing. By the
    ''' INotifyPropertyChanged convention, a Nothing property name tells listeners that any property
    ''' of the object may have changed, not one named property.
    ''' </summary>
    Private Sub NotifyPropertyChanged(Optional ByVal info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(info))
    End Sub

    Public Sub New()

    End Sub

    Public TargetDataKonfigs As New ObjectModel.ObservableCollection(Of clsExportDataKonfigs)

    Private m_ID As Long

    Private m_DateiTyp As String = ""

    Private m_Typ As enumExportTyp

    ''' <summary>
    ''' Unlike the other string fields, m_Vorlage has no initializer, so Vorlage returns Nothing
    ''' rather than an empty string until it is assigned.
    ''' </summary>
    Private m_Vorlage As String

    Private m_sName As String = ""

    Private m_von As String = ""

    Private m_bis As String = ""

    Private m_singleFile As Long

    Private m_pfad As String = ""

    Private m_filename As String = ""

    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return sName
    End Function

    ''' <summary>
    ''' A Nothing or empty array leaves sName unchanged. Only the first value is used, so
    ''' SetIdentifier("A", "B") sets sName to "A" and ignores "B".
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        If IsNothing(identifierValues) Then Exit Sub
        If identifierValues.Length = 0 Then Exit Sub

        sName = identifierValues.First
    End Sub

    Public Function ShallowEquals(other As clsExport) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsExport).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Of clsExport)(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.Exports
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        ' The name is a string literal, not NameOf, so it must be kept equal to the sName property
        ' by hand if that property is renamed.
        Return New String() {"sName"}
    End Function

    ''' <summary>
    ''' ID and sName carry no ShallowEqualProperty marker, unlike DateiTyp, Typ, Vorlage, von, bis,
    ''' singleFile, pfad and filename.
    ''' </summary>
    Public Property ID As Long
        Get
            Return m_ID
        End Get
        Set(value As Long)
            m_ID = value
            NotifyPropertyChanged()
        End Set
    End Property

    <ShallowEqualProperty>
    Public Property DateiTyp As String
        Get
            Return m_DateiTyp
        End Get
        Set(value As String)
            m_DateiTyp = value
            NotifyPropertyChanged()
        End Set
    End Property

    <ShallowEqualProperty>
    Public Property Typ As enumExportTyp
        Get
            Return m_Typ
        End Get
        Set(value As enumExportTyp)
            m_Typ = value
            NotifyPropertyChanged()
        End Set
    End Property

    <ShallowEqualProperty>
    Public Property Vorlage As String
        Get
            Return m_Vorlage
        End Get
        Set(value As String)
            m_Vorlage = value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property sName As String
        Get
            Return m_sName
        End Get
        Set(value As String)
            m_sName = value
            NotifyPropertyChanged()
        End Set
    End Property

    <ShallowEqualProperty>
    Public Property von As String
        Get
            Return m_von
        End Get
        Set(value As String)
            m_von = value
            NotifyPropertyChanged()
        End Set
    End Property

    <ShallowEqualProperty>
    Public Property bis As String
        Get
            Return m_bis
        End Get
        Set(value As String)
            m_bis = value
            NotifyPropertyChanged()
        End Set
    End Property

    <ShallowEqualProperty>
    Public Property singleFile As Long
        Get
            Return m_singleFile
        End Get
        Set(value As Long)
            m_singleFile = value
            NotifyPropertyChanged()
        End Set
    End Property

    <ShallowEqualProperty>
    Public Property pfad As String
        Get
            Return m_pfad
        End Get
        Set(value As String)
            m_pfad = value
            NotifyPropertyChanged()
        End Set
    End Property

    <ShallowEqualProperty>
    Public Property filename As String
        Get
            Return m_filename
        End Get
        Set(value As String)
            m_filename = value
            NotifyPropertyChanged()
        End Set
    End Property

End Class
