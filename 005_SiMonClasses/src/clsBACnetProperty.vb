' Holds the settings of one BACnet property entry as plain string and integer fields, plus a link
' to a clsDataKonfig object. It takes part in change tracking by building its identity from refDK
' and instance, and it hands field comparison to ShallowCompareHelper. Only the myDK setter raises
' PropertyChanged; the other setters just store their value.
Imports CommunityToolkit.Mvvm.ComponentModel

Public Class clsBACnetProperty
    Inherits ObservableObject
    Implements IDevOpsChangeable(Of clsBACnetProperty)

    <Xml.Serialization.XmlIgnore>
    Private _myDK As clsDataKonfig

    ''' <summary>
    ''' OnPropertyChanged called without an argument takes the caller's member name, so listeners
    ''' receive "myDK".
    ''' </summary>
    Public Property myDK As clsDataKonfig
        Get
            Return Me._myDK
        End Get
        Set(value As clsDataKonfig)
            Me._myDK = value
            MyBase.OnPropertyChanged()
        End Set
    End Property

    Private _subKey As String

    ''' <summary>
    ''' Marked XmlIgnore, so it is neither written to nor read back from XML.
    ''' </summary>
    <Xml.Serialization.XmlIgnore>
    Public Property subKey As String
        Get
            Return Me._subKey
        End Get
        Set(value As String)
            Me._subKey = value
        End Set
    End Property


    Private _refDK As String

    <ShallowEqualProperty(True, False)>
    Public Property refDK As String
        Get
            Return Me._refDK
        End Get
        Set(value As String)
            Me._refDK = value
        End Set
    End Property


    Private _ip As String

    <ShallowEqualProperty(True, False)>
    Public Property ip As String
        Get
            Return Me._ip
        End Get
        Set(value As String)
            Me._ip = value
        End Set
    End Property


    Private _instance As String

    <ShallowEqualProperty(True, False)>
    Public Property instance As String
        Get
            Return Me._instance
        End Get
        Set(value As String)
            Me._instance = value
        End Set
    End Property


    Private _interval As Integer

    <ShallowEqualProperty(True, False)>
    Public Property interval As Integer
        Get
            Return Me._interval
        End Get
        Set(value As Integer)
            Me._interval = value
        End Set
    End Property


    Private _device As String

    <ShallowEqualProperty(True, False)>
    Public Property device As String
        Get
            Return Me._device
        End Get
        Set(value As String)
            Me._device = value
        End Set
    End Property


    Private _rw As Integer

    <ShallowEqualProperty(True, False)>
    Public Property rw As Integer
        Get
            Return Me._rw
        End Get
        Set(value As Integer)
            Me._rw = value
        End Set
    End Property


    ''' <summary>
    ''' Joins refDK and instance with the separator "#~#~#", so refDK "A1" with instance "7" gives
    ''' "A1#~#~#7". The separator keeps pairs such as "A"+"17" and "A1"+"7" from producing the same
    ''' identifier.
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return $"{Me.refDK}#~#~#{Me.instance}"
    End Function

    ''' <summary>
    ''' Left empty, so the identifier changes only when refDK or instance is set directly.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        'Not needed, since we can't change the Identifier
    End Sub

    Public Function ShallowEquals(other As clsBACnetProperty) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IShallowComparable(Of clsBACnetProperty).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.BACNetProperty
    End Function

    ''' <summary>
    ''' Names the same two properties that GetIdentifier combines, in the same order.
    ''' </summary>
    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return {NameOf(refDK), NameOf(instance)}
    End Function
End Class
