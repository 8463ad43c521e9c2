' Configuration records for three kinds of setting: a CGI connection (address, credentials,
' interval) that carries its own HttpClient and BackgroundWorker, the data fields tied to it, and
' a Beckhoff network with lists of read and write blocks. Each type implements IDevOpsChangeable,
' so it reports a save category, an identifier and the property names forming it, and compares
' itself to another instance through ShallowCompareHelper, getting either True or an
' UnequalPropertyValueInfo. The Beckhoff types derive from ObservableObject and raise
' PropertyChanged from their setters. Several setters keep derived values (parsed hex numbers,
' byte and bit offsets, a CGI flag) in step with the text they store, and the network's comparison
' walks its block lists after its own properties.
Imports System.ComponentModel
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization
Imports CommunityToolkit.Mvvm.Collections
Imports CommunityToolkit.Mvvm.ComponentModel
Imports OneOf


Public Class clsConfigCMICGINET
    Implements IDevOpsChangeable(Of clsConfigCMICGINET)
    Implements IInputOutput
    Implements ISavable
    ''' <summary>
    ''' Runtime objects held per instance; XmlIgnore keeps the worker, the HTTP client and the
    ''' ShallCancel flag out of XML, and none of them is marked for the shallow comparison.
    ''' </summary>
    <XmlIgnore> Public CGI_Read_BackGroundWorker As New System.ComponentModel.BackgroundWorker
    <XmlIgnore> Public ReadOnly myHTTPclient As New System.Net.Http.HttpClient
    <XmlIgnore> Public ShallCancel As Boolean = False
    Private _ID As Integer
    <NotUsed> Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property
    Private _interval As Integer
    <ShallowEqualProperty> Property interval() As Integer
        Get
            Return _interval
        End Get
        Set(ByVal value As Integer)
            _interval = value
        End Set
    End Property
    Private _counter As Integer
    ''' <summary>
    ''' counter is excluded from XML and not marked for comparison, so its value is not written with
    ''' the configuration.
    ''' </summary>
    <XmlIgnore> Property counter() As Integer
        Get
            Return _counter
        End Get
        Set(ByVal value As Integer)
            _counter = value
        End Set
    End Property
    Private _bez As String
    <ShallowEqualProperty> Property bez() As String
        Get
            Return _bez
        End Get
        Set(ByVal value As String)
            _bez = value
        End Set
    End Property
    Private _ip As String
    <ShallowEqualProperty> Property ip() As String
        Get
            Return _ip
        End Get
        Set(ByVal value As String)
            _ip = value
        End Set
    End Property
    Private _cgi As String
    <ShallowEqualProperty> Property cgi() As String
        Get
            Return _cgi
        End Get
        Set(ByVal value As String)
            _cgi = value
            ' Keeps doXNETcgi derived from cgi: only the text xnet_simon.cgi sets it to 1,
            ' anything else, including Nothing or another file name, sets 0. A later direct set of
            ' doXNETcgi overrides this until cgi is assigned again.
            If _cgi = "xnet_simon.cgi" Then
                _doXNETcgi = 1
            Else
                _doXNETcgi = 0
            End If
        End Set
    End Property
    Private _doXNETcgi As Integer
    <MemoryColumn> <ShallowEqualProperty> Property doXNETcgi() As Integer
        Get
            Return _doXNETcgi
        End Get
        Set(ByVal value As Integer)
            _doXNETcgi = value
        End Set
    End Property
    Private _username As String
    <ShallowEqualProperty> Property username() As String
        Get
            Return _username
        End Get
        Set(ByVal value As String)
            _username = value
        End Set
    End Property
    Private _pass As String
    <ShallowEqualProperty> Property pass() As String
        Get
            Return _pass
        End Get
        Set(ByVal value As String)
            _pass = value
        End Set
    End Property


    ''' <summary>
    ''' Kept out of both JSON serializers and XML, so the unsaved-changes flag never travels with
    ''' the stored data.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore> <System.Text.Json.Serialization.JsonIgnore> <XmlIgnore> Public Property HasUnsavedChanges As Boolean Implements ISavable.HasUnsavedChanges

    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return ID.ToString()
    End Function

    ''' <summary>
    ''' Does nothing, so the identifier cannot be changed through IDevOpsChangeable.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        'no Id
    End Sub

    ''' <summary>
    ''' Delegates entirely to ShallowCompareHelper, which returns either True or an
    ''' UnequalPropertyValueInfo for the difference it found.
    ''' </summary>
    Public Function ShallowEquals(other As clsConfigCMICGINET) As OneOf.OneOf(Of OneOf.Types.[True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigCMICGINET).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.CMICGINet
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return New String() {NameOf(bez)}
    End Function
End Class

Public Class clsConfigCMICGIDATA
    Implements IDevOpsChangeable(Of clsConfigCMICGIDATA)
    Implements IInputOutput
    Implements ISavable


    Private _ID As Integer
    <NotUsed> Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property
    Private _divTag As String
    <ShallowEqualProperty> Property divTag() As String
        Get
            Return _divTag
        End Get
        Set(ByVal value As String)
            _divTag = value
        End Set
    End Property
    Private _RealDKRef As clsDataKonfig
    ''' <summary>
    ''' Unlike refSName, the object link RealDKRef carries no ShallowEqualProperty mark and no
    ''' serializer ignore attribute.
    ''' </summary>
    Public Property RealDKRef() As clsDataKonfig
        Get
            Return _RealDKRef
        End Get
        Set(ByVal value As clsDataKonfig)
            _RealDKRef = value
        End Set
    End Property
    Private _refSName As String
    <ShallowEqualProperty> Property refSName() As String
        Get
            Return _refSName
        End Get
        Set(ByVal value As String)
            _refSName = value
        End Set
    End Property


    <Newtonsoft.Json.JsonIgnore> <System.Text.Json.Serialization.JsonIgnore> <XmlIgnore> Public Property HasUnsavedChanges As Boolean Implements ISavable.HasUnsavedChanges

    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return ID.ToString()
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        'no ID
    End Sub

    Public Function ShallowEquals(other As clsConfigCMICGIDATA) As OneOf.OneOf(Of OneOf.Types.[True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigCMICGIDATA).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.CMICGIData
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return New String() {NameOf(divTag)}
    End Function
End Class

''' <summary>
''' Every setter raises PropertyChanged through ObservableObject for bindings; the hex text
''' properties also refresh a parsed UInt32 twin and notify for both names.
''' </summary>
Public Class clsConfigBeckhoffNet
    Inherits ObservableObject
    Implements IDevOpsChangeable(Of clsConfigBeckhoffNet)
    Implements IInputOutput
    Implements ISavable

    ''' <summary>
    ''' Both lists start empty rather than Nothing, so ShallowEquals can hand them to the helper on
    ''' a fresh instance; replacing a whole list raises no PropertyChanged.
    ''' </summary>
    Public Property ReadBlock As New List(Of clsConfigBeckhoffReadBlock)
    Public Property WriteBlock As New List(Of clsConfigBeckhoffWriteBlock)


    Private _Aktiv As Integer
    <MemoryColumn> Property Aktiv() As Integer
        Get
            Return _Aktiv
        End Get
        Set(ByVal value As Integer)
            _Aktiv = value
            OnPropertyChanged(NameOf(Aktiv))
        End Set
    End Property

    ''' <summary>
    ''' Starts as empty text rather than Nothing, so GetIdentifier has a string to return before a
    ''' name is assigned.
    ''' </summary>
    Private _sname As String = ""
    <ShallowEqualProperty> Property sName() As String
        Get
            Return _sname
        End Get
        Set(ByVal value As String)
            _sname = value
            OnPropertyChanged(NameOf(sName))
        End Set
    End Property
    Private _BeckhoffNetId As String = ""
    <ShallowEqualProperty> Property BeckhoffNetId() As String
        Get
            Return _BeckhoffNetId
        End Get
        Set(ByVal value As String)
            _BeckhoffNetId = value
            OnPropertyChanged(NameOf(BeckhoffNetId))
        End Set
    End Property

    Private _ReadPort As Integer
    <ShallowEqualProperty> Property ReadPort() As Integer
        Get
            Return _ReadPort
        End Get
        Set(ByVal value As Integer)
            _ReadPort = value
            OnPropertyChanged(NameOf(ReadPort))
        End Set
    End Property
    Private _WritePort As Integer
    <ShallowEqualProperty> Property WritePort() As Integer
        Get
            Return _WritePort
        End Get
        Set(ByVal value As Integer)
            _WritePort = value
            OnPropertyChanged(NameOf(WritePort))
        End Set
    End Property
    Private _ReadGrp As String = ""
    <ShallowEqualProperty> Property ReadGrp() As String
        Get
            Return _ReadGrp
        End Get
        Set(ByVal value As String)
            ' Stores the text first, then parses it as base 16 into ReadGrpUInt32, e.g. "1A" gives
            ' 26. Text that is not valid hex or exceeds UInt32 throws, leaving _ReadGrp updated
            ' but the UInt32 and both notifications unchanged.
            _ReadGrp = value
            'https://stackoverflow.com/questions/408185/in-net-how-to-convert-hex-string-to-unsigned-integer
            ReadGrpUInt32 = System.Convert.ToUInt32(_ReadGrp, 16)
            OnPropertyChanged(NameOf(ReadGrp))
            OnPropertyChanged(NameOf(ReadGrpUInt32))
        End Set
    End Property
    ''' <summary>
    ''' Ignored by all three serializers and rebuilt only through the ReadGrp setter; the initial
    ''' empty _ReadGrp is never parsed, so this stays 0 until ReadGrp is assigned.
    ''' </summary>
    <XmlIgnore> <Newtonsoft.Json.JsonIgnore> <System.Text.Json.Serialization.JsonIgnore> Public Property ReadGrpUInt32 As UInt32

    Private _WriteGrp As String = ""
    <ShallowEqualProperty> Property WriteGrp() As String
        Get
            Return _WriteGrp
        End Get
        Set(ByVal value As String)
            _WriteGrp = value
            ' Same hex parsing as ReadGrp: "FF" gives 255; invalid or too-large text throws after
            ' _WriteGrp is already stored.
            WriteGrpUInt32 = System.Convert.ToUInt32(_WriteGrp, 16)
            OnPropertyChanged(NameOf(WriteGrp))
            OnPropertyChanged(NameOf(WriteGrpUInt32))
        End Set
    End Property
    <XmlIgnore> <Newtonsoft.Json.JsonIgnore> <System.Text.Json.Serialization.JsonIgnore> Public Property WriteGrpUInt32 As UInt32

    Private _ReadOfs As String = ""
    <ShallowEqualProperty> Property ReadOfs() As String
        Get
            Return _ReadOfs
        End Get
        Set(ByVal value As String)
            _ReadOfs = value
            ' Same hex conversion, e.g. "100" gives 256.
            ReadOfsUInt32 = System.Convert.ToUInt32(_ReadOfs, 16)
            OnPropertyChanged(NameOf(ReadOfs))
            OnPropertyChanged(NameOf(ReadOfsUInt32))
        End Set
    End Property
    <XmlIgnore> <Newtonsoft.Json.JsonIgnore> <System.Text.Json.Serialization.JsonIgnore> Public Property ReadOfsUInt32 As UInt32

    Private _WriteOfs As String = ""
    <ShallowEqualProperty> Property WriteOfs() As String
        Get
            Return _WriteOfs
        End Get
        Set(ByVal value As String)
            _WriteOfs = value
            ' "0" gives 0; an exception here likewise leaves _WriteOfs changed while
            ' WriteOfsUInt32 keeps its old value.
            WriteOfsUInt32 = System.Convert.ToUInt32(_WriteOfs, 16)
            OnPropertyChanged(NameOf(WriteOfs))
            OnPropertyChanged(NameOf(WriteOfsUInt32))
        End Set
    End Property
    <XmlIgnore> <Newtonsoft.Json.JsonIgnore> <System.Text.Json.Serialization.JsonIgnore> Public Property WriteOfsUInt32 As UInt32

    Private _interval As Integer
    <ShallowEqualProperty> Property interval() As Integer
        Get
            Return _interval
        End Get
        Set(ByVal value As Integer)
            _interval = value
            OnPropertyChanged(NameOf(interval))
        End Set
    End Property

    Private _ReadCycle As Integer
    <ShallowEqualProperty> Property ReadCycle() As Integer
        Get
            Return _ReadCycle
        End Get
        Set(ByVal value As Integer)
            _ReadCycle = value
            OnPropertyChanged(NameOf(ReadCycle))
        End Set
    End Property
    Private _WriteCycle As Integer
    <ShallowEqualProperty> Property WriteCycle() As Integer
        Get
            Return _WriteCycle
        End Get
        Set(ByVal value As Integer)
            _WriteCycle = value
            OnPropertyChanged(NameOf(WriteCycle))
        End Set
    End Property
    ''' <summary>
    ''' Defaults to "rw"; like Aktiv it is not marked for the shallow comparison, unlike the port,
    ''' group, offset, interval and cycle settings.
    ''' </summary>
    Private _RWorder As String = "rw"
    <MemoryColumn> Property RWorder() As String
        Get
            Return _RWorder
        End Get
        Set(ByVal value As String)
            _RWorder = value
            OnPropertyChanged(NameOf(RWorder))
        End Set
    End Property


    <XmlIgnore> <Newtonsoft.Json.JsonIgnore> <System.Text.Json.Serialization.JsonIgnore> Public Property HasUnsavedChanges As Boolean Implements ISavable.HasUnsavedChanges

    ''' <summary>
    ''' Returns sName, the same property GetIdentifierProperties names and SetIdentifier writes, so
    ''' identifying, renaming and comparing agree.
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return sName
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        ' Nothing or an empty array leaves sName unchanged; only the first value is used and any
        ' further ones are ignored. Going through the property raises PropertyChanged for sName.
        If identifierValues Is Nothing OrElse identifierValues.Length = 0 Then
            Return
        End If

        sName = identifierValues(0)
    End Sub

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.BeckhoffNet
    End Function

    Public Function ShallowEquals(other As clsConfigBeckhoffNet) As OneOf.OneOf(Of OneOf.Types.[True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigBeckhoffNet).ShallowEquals
        ' Out targets for TryPickT0, which returns True and fills the first when the result is the
        ' True case, and otherwise returns False and fills the second.
        Dim triedShallowEquals As OneOf.Types.[True] = Nothing
        Dim unequalPropertyInfo As UnequalPropertyValueInfo = Nothing

        ' Compares this object's own properties first; the first difference found is returned at
        ' once and the block lists are not examined.
        If Not ShallowCompareHelper.AreShallowEqual(Me, other).TryPickT0(triedShallowEquals, unequalPropertyInfo) Then
            Return unequalPropertyInfo
        End If

        'Check read and write blocks
        If Not ShallowCompareHelper.AreShallowEqual(Of List(Of clsConfigBeckhoffReadBlock), clsConfigBeckhoffReadBlock)(ReadBlock, other.ReadBlock).TryPickT0(triedShallowEquals, unequalPropertyInfo) Then
            Return unequalPropertyInfo
        End If

        ' WriteBlock is compared only after ReadBlock matched, so at most one
        ' UnequalPropertyValueInfo is reported, for the first mismatch in the order properties,
        ' read blocks, write blocks.
        If Not ShallowCompareHelper.AreShallowEqual(Of List(Of clsConfigBeckhoffWriteBlock), clsConfigBeckhoffWriteBlock)(WriteBlock, other.WriteBlock).TryPickT0(triedShallowEquals, unequalPropertyInfo) Then
            Return unequalPropertyInfo
        End If

        ' Reached only when all three comparisons succeeded.
        Return New OneOf.Types.[True]
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return New String() {NameOf(sName)}
    End Function
End Class

Public Class clsConfigBeckhoffBlock
    Inherits ObservableObject
    Implements IDevOpsChangeable(Of clsConfigBeckhoffBlock)

    Public Enum eBeckhoffDevices As Integer
        undefined = 0
        KL2012 = 1
        KL4001 = 2
        KL2408 = 3
        KL4408 = 4
        KL2114 = 5
        KL1104 = 1001
        KL3208 = 1002
        KL1408 = 1003
        KL3468 = 1004
        KL3022 = 1005
        KL1002 = 1006
        KL1501 = 1007
        KL3208notrounded = 1008
    End Enum

    Private _RefBeckHoffNet As String = ""
    <ShallowEqualProperty> Property RefBeckhoffNet() As String
        Get
            Return _RefBeckHoffNet
        End Get
        Set(ByVal value As String)
            _RefBeckHoffNet = value
            OnPropertyChanged(NameOf(RefBeckhoffNet))
        End Set
    End Property
    Private _RefDK As String = ""
    <ShallowEqualProperty> Property RefDK() As String
        Get
            Return _RefDK
        End Get
        Set(ByVal value As String)
            _RefDK = value
            OnPropertyChanged(NameOf(RefDK))
        End Set
    End Property
    Private _realDKRef As clsDataKonfig
    ''' <summary>
    ''' The object link is ignored by both JSON serializers and XML, so only the RefDK text is kept;
    ''' after loading realDKRef stays Nothing until something assigns it.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore> <System.Text.Json.Serialization.JsonIgnore> <XmlIgnore> Public Property realDKRef() As clsDataKonfig
        Get
            Return _realDKRef
        End Get
        Set(value As clsDataKonfig)
            _realDKRef = value
            OnPropertyChanged(NameOf(realDKRef))
        End Set
    End Property

    Private _Offset As String = ""
    <ShallowEqualProperty> Property Offset() As String
        Get
            Return _Offset
        End Get
        Set(ByVal value As String)
            _Offset = value
            ' Splits byte.bit notation: "12.3" gives OffsetByte 12 and OffsetBit 3, "12" gives
            ' byte 12 and bit 0. Parts after the second are ignored, and TryParse sets an
            ' unparsable part to 0, so "x.5" gives byte 0, bit 5 and "12." gives bit 0.
            If _Offset.Contains(".") Then
                Dim ParasOfsSplitted() As String = _Offset.Split("."c)
                Integer.TryParse(ParasOfsSplitted(0), OffsetByte)
                Integer.TryParse(ParasOfsSplitted(1), OffsetBit)
            Else
                OffsetBit = 0
                Integer.TryParse(_Offset, OffsetByte)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Kept in step only by the Offset setter; writing these fields directly does not update
    ''' Offset, and no PropertyChanged is raised for them.
    ''' </summary>
    Public OffsetByte As Integer
    Public OffsetBit As Integer

    Private _BType As String = ""
    <ShallowEqualProperty> Property BType() As String
        Get
            Return _BType
        End Get
        Set(ByVal value As String)
            _BType = value
            OnPropertyChanged(NameOf(BType))
        End Set
    End Property

    ''' <summary>
    ''' Left unassigned, so a new block starts as undefined (0).
    ''' </summary>
    Private _BeckhoffDevice As eBeckhoffDevices
    <ShallowEqualProperty(False)> Public Property BeckhoffDevice() As eBeckhoffDevices
        Get
            Return _BeckhoffDevice
        End Get
        Set(value As eBeckhoffDevices)
            _BeckhoffDevice = value
            OnPropertyChanged(NameOf(BeckhoffDevice))
        End Set
    End Property


    ''' <summary>
    ''' Joins both references with a hyphen, e.g. RefBeckhoffNet "Net1" and RefDK "T5" give
    ''' "Net1-T5", matching the two names GetIdentifierProperties lists.
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return $"{RefBeckhoffNet}-{RefDK}"
    End Function

    ''' <summary>
    ''' Does nothing, so the two-part identifier cannot be changed through the interface.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
    End Sub

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.BeckhoffBlock
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return New String() {NameOf(RefBeckhoffNet), NameOf(RefDK)}
    End Function

    ''' <summary>
    ''' Compares as the base type; the read and write subclasses add typed overloads for their own
    ''' interfaces.
    ''' </summary>
    Public Function ShallowEquals(other As clsConfigBeckhoffBlock) As OneOf.OneOf(Of OneOf.Types.[True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigBeckhoffBlock).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function
End Class

''' <summary>
''' Adds nothing but a typed ShallowEquals, so read block lists meet IDevOpsChangeable for their own
''' type; all data and the rest of the behaviour come from clsConfigBeckhoffBlock.
''' </summary>
Public Class clsConfigBeckhoffReadBlock
    Inherits clsConfigBeckhoffBlock
    Implements IDevOpsChangeable(Of clsConfigBeckhoffReadBlock)

    ''' <summary>
    ''' Overloads rather than overrides because the parameter type differs from the base method's;
    ''' the helper receives the derived type.
    ''' </summary>
    Public Overloads Function ShallowEquals(other As clsConfigBeckhoffReadBlock) As OneOf.OneOf(Of OneOf.Types.[True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigBeckhoffReadBlock).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function
End Class

''' <summary>
''' Counterpart of the read block for write lists, with the same typed comparison.
''' </summary>
Public Class clsConfigBeckhoffWriteBlock
    Inherits clsConfigBeckhoffBlock
    Implements IDevOpsChangeable(Of clsConfigBeckhoffWriteBlock)

    Public Overloads Function ShallowEquals(other As clsConfigBeckhoffWriteBlock) As OneOf.OneOf(Of OneOf.Types.[True], UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsConfigBeckhoffWriteBlock).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function
End Class
