Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Xml.Serialization
Imports Newtonsoft.Json

''' <summary>
''' A macro: VB code run by the host, either own code or a template (refMacroVorlage) with its
''' parameters. Triggered through MacroEvent when one of its trigger data points changes.
''' </summary>
Public Class clsMacro
    Implements INotifyPropertyChanged, IDevOpsChangeable(Of clsMacro), ISavable, IParamName

    ''' <summary>
    ''' Both PropertyChanged and NotifyPropertyChanged work by name. When NotifyPropertyChanged is
    ''' called from inside a property without an argument, CallerMemberName makes the compiler pass
    ''' that property's name, so a call from the sName setter raises PropertyChanged with "sName".
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub NotifyPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>Raised by RaiseMacroEvent when a trigger data point changed.</summary>
    Public Event MacroEvent(sender As Object, e As MyMacroEventArgs)

    ''' <summary>
    ''' The args carry the macro itself as well as the trigger name, so one handler shared by many
    ''' macros can tell which macro fired and which data point caused it.
    ''' </summary>
    Public Class MyMacroEventArgs
        Inherits EventArgs
        Public Property MySelf As clsMacro
        ''' <summary>sName of the data point that triggered the macro.</summary>
        Public Property Trigger As String
    End Class

    ''' <summary>Handler for clsDataKonfig.ValueChanged of the trigger data points.</summary>
    Public Sub RaiseMacroEvent(sender As Object, e As PropertyChangedEventArgs)
        ' TryCast yields Nothing when the sender is not a clsDataKonfig. The ?. then leaves
        ' Trigger as Nothing instead of throwing, and MacroEvent is still raised.
        Dim dk = TryCast(sender, clsDataKonfig)
        RaiseEvent MacroEvent(Me, New MyMacroEventArgs With {.MySelf = Me, .Trigger = dk?.sName})
    End Sub

    ''' <summary>
    ''' Unlike the fields below, ID carries no ShallowEqualProperty attribute. The DevOps identity
    ''' of a macro is sName, as GetIdentifier and GetIdentifierProperties show.
    ''' </summary>
    Public Property ID As Integer
    <ShallowEqualProperty>
    Public Property sName As String
    <ShallowEqualProperty>
    Public Property refMacroVorlage As String
    <ShallowEqualProperty>
    Public Property istAktiv As Integer
    <ShallowEqualProperty(True, True)>
    Public Property MacroText As String
    ''' <summary>
    ''' GetParamValue and SetParamValue reach paramName01 to paramName10 by building the property
    ''' name at run time. Renaming one of these properties makes those calls return Nothing or do
    ''' nothing, with no compile error.
    ''' </summary>
    <ShallowEqualProperty>
    Public Property paramName01 As String
    <ShallowEqualProperty>
    Public Property paramName02 As String
    <ShallowEqualProperty>
    Public Property paramName03 As String
    <ShallowEqualProperty>
    Public Property paramName04 As String
    <ShallowEqualProperty>
    Public Property paramName05 As String
    <ShallowEqualProperty>
    Public Property paramName06 As String
    <ShallowEqualProperty>
    Public Property paramName07 As String
    <ShallowEqualProperty>
    Public Property paramName08 As String
    <ShallowEqualProperty>
    Public Property paramName09 As String
    <ShallowEqualProperty>
    Public Property paramName10 As String
    ''' <summary>
    ''' StringParam01 to StringParam25, NumericParam01 to NumericParam10 and IntParam01 to
    ''' IntParam10 are plain slots. GetParamValue does not reach them, since it only builds
    ''' paramNameNN names.
    ''' </summary>
    <ShallowEqualProperty>
    Public Property StringParam01 As String
    <ShallowEqualProperty>
    Public Property StringParam02 As String
    <ShallowEqualProperty>
    Public Property StringParam03 As String
    <ShallowEqualProperty>
    Public Property StringParam04 As String
    <ShallowEqualProperty>
    Public Property StringParam05 As String
    <ShallowEqualProperty>
    Public Property StringParam06 As String
    <ShallowEqualProperty>
    Public Property StringParam07 As String
    <ShallowEqualProperty>
    Public Property StringParam08 As String
    <ShallowEqualProperty>
    Public Property StringParam09 As String
    <ShallowEqualProperty>
    Public Property StringParam10 As String
    <ShallowEqualProperty>
    Public Property StringParam11 As String
    <ShallowEqualProperty>
    Public Property StringParam12 As String
    <ShallowEqualProperty>
    Public Property StringParam13 As String
    <ShallowEqualProperty>
    Public Property StringParam14 As String
    <ShallowEqualProperty>
    Public Property StringParam15 As String
    <ShallowEqualProperty>
    Public Property StringParam16 As String
    <ShallowEqualProperty>
    Public Property StringParam17 As String
    <ShallowEqualProperty>
    Public Property StringParam18 As String
    <ShallowEqualProperty>
    Public Property StringParam19 As String
    <ShallowEqualProperty>
    Public Property StringParam20 As String
    <ShallowEqualProperty>
    Public Property StringParam21 As String
    <ShallowEqualProperty>
    Public Property StringParam22 As String
    <ShallowEqualProperty>
    Public Property StringParam23 As String
    <ShallowEqualProperty>
    Public Property StringParam24 As String
    <ShallowEqualProperty>
    Public Property StringParam25 As String
    <ShallowEqualProperty>
    Public Property NumericParam01 As Double
    <ShallowEqualProperty>
    Public Property NumericParam02 As Double
    <ShallowEqualProperty>
    Public Property NumericParam03 As Double
    <ShallowEqualProperty>
    Public Property NumericParam04 As Double
    <ShallowEqualProperty>
    Public Property NumericParam05 As Double
    <ShallowEqualProperty>
    Public Property NumericParam06 As Double
    <ShallowEqualProperty>
    Public Property NumericParam07 As Double
    <ShallowEqualProperty>
    Public Property NumericParam08 As Double
    <ShallowEqualProperty>
    Public Property NumericParam09 As Double
    <ShallowEqualProperty>
    Public Property NumericParam10 As Double
    <ShallowEqualProperty>
    Public Property IntParam01 As Integer
    <ShallowEqualProperty>
    Public Property IntParam02 As Integer
    <ShallowEqualProperty>
    Public Property IntParam03 As Integer
    <ShallowEqualProperty>
    Public Property IntParam04 As Integer
    <ShallowEqualProperty>
    Public Property IntParam05 As Integer
    <ShallowEqualProperty>
    Public Property IntParam06 As Integer
    <ShallowEqualProperty>
    Public Property IntParam07 As Integer
    <ShallowEqualProperty>
    Public Property IntParam08 As Integer
    <ShallowEqualProperty>
    Public Property IntParam09 As Integer
    <ShallowEqualProperty>
    Public Property IntParam10 As Integer

    ''' <summary>
    ''' These runtime members carry XmlIgnore and JsonIgnore, so neither XmlSerializer nor Json.NET
    ''' writes or reads them. They must be filled again after loading.
    ''' </summary>
    <XmlIgnore, JsonIgnore>
    Public Property refMacroVorlageObj As clsMacroVorlage
    <XmlIgnore, JsonIgnore>
    Public Property registeredForTrigger As Boolean
    ''' <summary>
    ''' MetaData is of the type that clsMacroMetaDataParser produces from MacroText.
    ''' </summary>
    <XmlIgnore, JsonIgnore>
    Public Property MetaData As clsMacroMetaData
    <XmlIgnore, JsonIgnore>
    Public Property MacroTypeBasedOnMetaData As MetaMacroType
    <XmlIgnore, JsonIgnore>
    Public Property UsedInputAndTriggerDKs As New List(Of clsIODKMetaData)
    ''' <summary>
    ''' Both dictionaries and the list above are created by their initializers, so they are not
    ''' Nothing on a new instance unless something assigns Nothing.
    ''' </summary>
    <XmlIgnore, JsonIgnore>
    Public Property InputDKDictionary As New clsMacroDictionary(Of String, clsDataKonfig)
    <XmlIgnore, JsonIgnore>
    Public Property OutputDKDictionary As New clsMacroDictionary(Of String, clsDataKonfig)
    ''' <summary>
    ''' FehlerFarbe has only XmlIgnore, so Json.NET still writes and reads it. Its default is "0".
    ''' </summary>
    <XmlIgnore>
    Public Property FehlerFarbe As String = "0"
    <XmlIgnore, JsonIgnore>
    Public Property HasUnsavedChanges As Boolean Implements ISavable.HasUnsavedChanges

    ''' <summary>paramName01 .. paramName10 by number (1-based); other numbers give Nothing.</summary>
    Public Function GetParamValue(paramID As Integer) As String Implements IParamName.GetParamValue
        ' The number is formatted with two digits: 3 gives "paramName03" and 10 gives
        ' "paramName10". 11 gives "paramName11" and -1 gives "paramName-01", and neither property
        ' exists. GetProperty matches case-sensitively among public members of the runtime type.
        Dim p = Me.GetType().GetProperty($"paramName{paramID:00}")
        ' A missing property gives Nothing. CStr of a property value that is Nothing also gives
        ' Nothing.
        Return If(p Is Nothing, Nothing, CStr(p.GetValue(Me)))
    End Function

    Public Sub SetParamValue(paramID As Integer, paramValue As String) Implements IParamName.SetParamValue
        ' An unknown number is ignored silently instead of throwing.
        Dim p = Me.GetType().GetProperty($"paramName{paramID:00}")
        If p IsNot Nothing Then p.SetValue(Me, paramValue)
    End Sub

    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return sName
    End Function

    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        ' Only the first value is used. A Nothing or empty array leaves sName unchanged.
        If identifierValues IsNot Nothing AndAlso identifierValues.Length > 0 Then sName = identifierValues(0)
    End Sub

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        ' Macros are filed under DevOpsSaveType.Macros. clsMacroVorlage returns MacroTemplates.
        Return DevOpsSaveType.Macros
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return {NameOf(sName)}
    End Function

    ''' <summary>
    ''' The result is either OneOf True or an UnequalPropertyValueInfo describing a difference, as
    ''' worked out by ShallowCompareHelper.
    ''' </summary>
    Public Function ShallowEquals(other As clsMacro) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsMacro).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function
End Class

''' <summary>Request to run a macro (or all macros of a template) by hand, sent encrypted as JSON.</summary>
Public Class clsManualMacroInvoke
    ''' <summary>sName of the macro, or of the template for macrovorlage.</summary>
    Public Property MacroSName As String
    ''' <summary>
    ''' InvokeType and User travel with the request alongside the names.
    ''' </summary>
    Public Property TriggerName As String
    Public Property InvokeType As ManualMacroInvokeType
    Public Property User As String

    Public Function GetInvokeInfo() As String
        ' The enum is interpolated as its member name, and a Nothing string appears as empty. With
        ' MacroSName "M1", TriggerName "T" and User "u", the text is "<InvokeType> M1 (trigger T,
        ' user u)".
        Return $"{InvokeType} {MacroSName} (trigger {TriggerName}, user {User})"
    End Function
End Class
