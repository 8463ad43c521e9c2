Imports System.IO
Imports SQLite
Imports Newtonsoft.Json
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization
Imports System.ComponentModel
''' <summary>
''' Stored image with metadata. Only LoadedImage, Dimensions, Bez, BinaryUpdate and
''' HasUnsavedChanges raise PropertyChanged; ID, pfad, Orgname, Binary and istOnline change
''' silently.
''' </summary>
Public Class clsBilder
    Implements IDevOpsChangeable(Of clsBilder)
    Implements INotifyPropertyChanged
    Implements ISavable

    ''' <summary>
    ''' Subdirectory under the common application data folder where realpfad resolves pfad.
    ''' </summary>
    Public Const myProgramDataSubDir As String = "SIMON"

    Private m_LoadedImage As Object

    <XmlIgnore>
    Public Property LoadedImage As Object
        Get
            Return m_LoadedImage
        End Get
        Set(value As Object)
            m_LoadedImage = value
            NotifyPropertyChanged("LoadedImage")
        End Set
    End Property

    Private m_Dimensions As String

    <XmlIgnore>
    Public Property Dimensions As String
        Get
            Return m_Dimensions
        End Get
        Set(value As String)
            m_Dimensions = value
            NotifyPropertyChanged("Dimensions")
        End Set
    End Property

    Private m_ID As Long

    Public Property ID As Long
        Get
            Return m_ID
        End Get
        Set(value As Long)
            m_ID = value
        End Set
    End Property

    Private m_pfad As String = ""

    Public Property pfad As String
        Get
            Return m_pfad
        End Get
        Set(value As String)
            m_pfad = value
        End Set
    End Property

    Public ReadOnly Property realpfad As String
        Get
            ' pfad is appended as a path relative to the SIMON subdirectory. An empty pfad yields
            ' the directory itself.
            Return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\\" & myProgramDataSubDir & "\\" & m_pfad
        End Get
    End Property

    Public ReadOnly Property dateiname As String
        Get
            ' Taken from pfad, not Orgname, so it can differ from the original file name.
            Return Path.GetFileName(m_pfad)
        End Get
    End Property

    Private m_Orgname As String

    Public Property Orgname As String
        Get
            Return m_Orgname
        End Get
        Set(value As String)
            m_Orgname = value
        End Set
    End Property

    Private m_Bez As String

    <MemoryColumn>
    <ShallowEqualProperty(True, False)>
    Public Property Bez As String
        Get
            Return m_Bez
        End Get
        Set(value As String)
            m_Bez = value
            NotifyPropertyChanged("Bez")
        End Set
    End Property

    Private m_Binary As Byte()

    Public Property Binary As Byte()
        Get
            Return m_Binary
        End Get
        Set(value As Byte())
            m_Binary = value
        End Set
    End Property

    Private m_BinaryUpdate As Boolean

    <XmlIgnore>
    <ShallowEqualProperty(True, False)>
    Public Property BinaryUpdate As Boolean
        Get
            Return m_BinaryUpdate
        End Get
        Set(value As Boolean)
            m_BinaryUpdate = value
            NotifyPropertyChanged("BinaryUpdate")
        End Set
    End Property

    Private m_istOnline As Long

    <MemoryColumn>
    Public Property istOnline As Long
        Get
            Return m_istOnline
        End Get
        Set(value As Long)
            m_istOnline = value
        End Set
    End Property

    Public Sub New()

    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(Optional info As String = Nothing)
        ' A Nothing name follows the INotifyPropertyChanged convention that all properties may
        ' have changed.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Private _HasUnsavedChanges As Boolean

    ''' <summary>
    ''' Flag indicating whether there are unsaved changes in the instance.
    ''' </summary>
    ''' <remarks>This property is not serialized for XML or JSON formats.</remarks>
    <Newtonsoft.Json.JsonIgnore>
    <System.Text.Json.Serialization.JsonIgnore>
    <XmlIgnore>
    Public Property HasUnsavedChanges As Boolean Implements ISavable.HasUnsavedChanges
        Get
            Return _HasUnsavedChanges
        End Get
        Set(value As Boolean)
            _HasUnsavedChanges = value
            NotifyPropertyChanged("HasUnsavedChanges")
        End Set
    End Property

    ''' <summary>
    ''' Retrieves the identifier for the current instance.
    ''' </summary>
    ''' <returns>The identifier for the current instance.</returns>
    ''' <remarks>This value is the original file name of the image.</remarks>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable(Of clsBilder).GetIdentifier
        ' Interpolation turns a Nothing Orgname into an empty string, so this never returns
        ' Nothing.
        Return $"{Orgname}"
    End Function

    ''' <summary>
    ''' Ignores its arguments because the identifier is derived from Orgname.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable(Of clsBilder).SetIdentifier
        'NOP
    End Sub

    ''' <summary>
    ''' Gets the type of DevOps save for the clsBilder class.
    ''' </summary>
    ''' <returns>A DevOpsSaveType enumeration value representing the type of DevOps save.</returns>
    ''' <remarks>This method is part of the IDevOpsChangeable interface.</remarks>
    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable(Of clsBilder).GetDevOpsSaveType
        Return DevOpsSaveType.Images
    End Function

    ''' <summary>
    ''' Gets the properties of an instance that make it unique in the list.
    ''' </summary>
    ''' <returns>An enumerable collection of strings representing the identifier properties.</returns>
    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable(Of clsBilder).GetIdentifierProperties
        ' Uniqueness in a list is by ID, while GetIdentifier uses Orgname. Two entries can share
        ' an identifier yet still count as distinct.
        Return {NameOf(ID)}
    End Function

    Public Function GetOrgNameWithoutExtension() As String
        ' An empty extension keeps the dot, for example "logo.png" becomes "logo.". A Nothing
        ' Orgname returns Nothing.
        Return Path.ChangeExtension(Orgname, "")
    End Function

    Public Function GetFileExtension() As String
        ' The result includes the dot, for example ".png". It is empty when Orgname has no
        ' extension.
        Return Path.GetExtension(Orgname)
    End Function

#Region "ShallowEqualsImplementation"
    ''' <summary>
    ''' Similar to Object.Equals(Object), but compares the own properties of two clsBilder entries. A string containing the different properties can be retrieved from the result.
    ''' </summary>
    Public Function ShallowEquals(other As clsBilder) As OneOf.OneOf(Of OneOf.Types.[True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsBilder).ShallowEquals
        ' Returns True when equal, otherwise info naming the properties that differ.
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function
#End Region
End Class
