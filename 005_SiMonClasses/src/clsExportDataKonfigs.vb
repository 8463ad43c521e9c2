''' <summary>
''' Describes one entry of the kind kept in clsExport.TargetDataKonfigs, with ID, sName and
''' refExport as properties that raise PropertyChanged with a Nothing name when set. GetIdentifier
''' builds the identifier from ID alone, while GetIdentifierProperties reports both ID and
''' refExport. SetIdentifier has an empty body, so identity changes only through the properties
''' themselves, and comparison is delegated to ShallowCompareHelper.
''' </summary>
Public Class clsExportDataKonfigs
    Implements IDevOpsChangeable(Of clsExportDataKonfigs)
    Implements ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(Optional ByVal info As String = Nothing)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(info))
    End Sub


    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        ' CStr on a Long gives its decimal text, so an entry whose ID was never set yields "0".
        Return CStr(ID)
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
    End Sub

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.ExportDatakonfigs
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        ' NameOf keeps these two names in step with the properties if they are renamed.
        Return New String() {NameOf(ID), NameOf(refExport)}
    End Function

    ''' <summary>
    ''' None of this class's properties carries the ShallowEqualProperty marker that appears on
    ''' properties in the other classes here.
    ''' </summary>
    Public Function ShallowEquals(other As clsExportDataKonfigs) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsExportDataKonfigs).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Of clsExportDataKonfigs)(Me, other)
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

    ''' <summary>
    ''' m_sName and m_refExport have no initializer, so sName and refExport return Nothing until
    ''' they are assigned.
    ''' </summary>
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

    Private m_refExport As String

    Public Property refExport As String
        Get
            Return m_refExport
        End Get
        Set(value As String)
            m_refExport = value
            NotifyPropertyChanged()
        End Set
    End Property

End Class
