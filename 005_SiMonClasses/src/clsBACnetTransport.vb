''' <summary>
''' Describes one named BACnet transport: its transport type, port, local address and BBMD setting.
''' These default to UDP, the standard BACnet/IP port, and empty strings. The name is the identifier
''' and can be replaced through SetIdentifier, and comparison goes to ShallowCompareHelper. The
''' properties only store values and raise no change notifications.
''' </summary>
Public Class clsBACnetTransport
    Implements IDevOpsChangeable(Of clsBACnetTransport)
    Implements IInputOutput

    Private _sname As String

    ''' <summary>
    ''' As the identifier, sname carries no ShallowEqualProperty attribute, unlike the other
    ''' properties.
    ''' </summary>
    Public Property sname As String
        Get
            Return Me._sname
        End Get
        Set(value As String)
            Me._sname = value
        End Set
    End Property


    Private _TransportTyp As BACNetTransportType = BACNetTransportType.UDP

    <ShallowEqualProperty(True, False)>
    Public Property TransportTyp As BACNetTransportType
        Get
            Return Me._TransportTyp
        End Get
        Set(value As BACNetTransportType)
            Me._TransportTyp = value
        End Set
    End Property


    Private _port As Integer = 47808

    <ShallowEqualProperty(True, False)>
    Public Property port As Integer
        Get
            Return Me._port
        End Get
        Set(value As Integer)
            Me._port = value
        End Set
    End Property


    Private _localIP As String = ""

    <ShallowEqualProperty(True, False)>
    Public Property localIP As String
        Get
            Return Me._localIP
        End Get
        Set(value As String)
            Me._localIP = value
        End Set
    End Property


    Private _BBMD As String = ""

    <ShallowEqualProperty(True, False)>
    Public Property BBMD As String
        Get
            Return Me._BBMD
        End Get
        Set(value As String)
            Me._BBMD = value
        End Set
    End Property

    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return Me.sname
    End Function

    ''' <summary>
    ''' A null or empty array leaves the name unchanged. Otherwise only the first value is used, so
    ''' SetIdentifier("T2", "x") sets sname to "T2".
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then Exit Sub
        Me.sname = identifierValues(0)
    End Sub

    Public Function ShallowEquals(other As clsBACnetTransport) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IShallowComparable(Of clsBACnetTransport).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.BACNetTransport
    End Function

    ''' <summary>
    ''' Lists sname, the one property GetIdentifier returns.
    ''' </summary>
    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return {NameOf(sname)}
    End Function
End Class
