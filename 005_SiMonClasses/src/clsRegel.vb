Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Xml.Serialization
Imports Newtonsoft.Json

''' <summary>A rule: conditions (RegelDetails) whose result sets targets (RegelErg).</summary>
Public Class clsRegel
    Implements INotifyPropertyChanged, IDevOpsChangeable(Of clsRegel), ISavable

    ''' <summary>
    ''' The values are numbered explicitly from 0 to 7, so ctypDataKonfigName is the default for a
    ''' new instance. The same enum types TTyp, FTyp, clsRegelDetail.CTyp and clsRegelErg.RegTyp.
    ''' </summary>
    Public Enum RegelCTyp
        ctypDataKonfigName = 0
        Value = 1
        DK = 2
        Formel = 3
        Macro = 4
        Meldung = 5
        Export = 6
        IsNothing = 7
    End Enum

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' When this is called from a property setter, CallerMemberName supplies that property's name.
    ''' </summary>
    Protected Sub NotifyPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' ID carries no ShallowEqualProperty mark, unlike the rule properties below it.
    ''' </summary>
    Public Property ID As Integer
    <ShallowEqualProperty>
    Public Property sName As String
    <ShallowEqualProperty>
    Public Property IstAktiv As Long
    <ShallowEqualProperty>
    Public Property TriggerAlways As Boolean
    <ShallowEqualProperty>
    Public Property BOperator As String
    ''' <summary>
    ''' TTyp, TValue and TTargetDataKonfig form one set, and FTyp, FValue and FTargetDataKonfig form
    ''' a parallel set with the same types.
    ''' </summary>
    <ShallowEqualProperty>
    Public Property TTyp As RegelCTyp
    <ShallowEqualProperty>
    Public Property TValue As String
    <ShallowEqualProperty>
    Public Property FTyp As RegelCTyp
    <ShallowEqualProperty>
    Public Property FValue As String
    <ShallowEqualProperty>
    Public Property TTargetDataKonfig As String
    <ShallowEqualProperty>
    Public Property FTargetDataKonfig As String
    <ShallowEqualProperty>
    Public Property Stufe As Integer
    <ShallowEqualProperty>
    Public Property FehlerKreis As String
    ''' <summary>
    ''' Each new rule starts with empty condition and result collections rather than Nothing.
    ''' </summary>
    Public Property RegelDetails As New ObservableCollection(Of clsRegelDetail)
    Public Property RegelErg As New ObservableCollection(Of clsRegelErg)
    ''' <summary>sNames of the data points the rule reads.</summary>
    <XmlIgnore, JsonIgnore>
    Public UsedDKColl As New ObservableCollection(Of String)
    ''' <summary>
    ''' This flag and UsedDKColl are left out of XML and JSON serialization, so neither is kept in a
    ''' saved copy of the rule.
    ''' </summary>
    <XmlIgnore, JsonIgnore>
    Public Property HasUnsavedChanges As Boolean Implements ISavable.HasUnsavedChanges

    ''' <summary>
    ''' The rule is identified only by sName, which is also the value that clsRegelDetail.refsName
    ''' and clsRegelErg.refsName hold.
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return sName
    End Function

    ''' <summary>
    ''' Only the first value is used; a Nothing or empty array leaves sName unchanged.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        If identifierValues IsNot Nothing AndAlso identifierValues.Length > 0 Then sName = identifierValues(0)
    End Sub

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.Rule
    End Function

    ''' <summary>
    ''' The single name listed here matches the one property that SetIdentifier writes.
    ''' </summary>
    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return {NameOf(sName)}
    End Function

    ''' <summary>
    ''' Returns either True or an UnequalPropertyValueInfo, as decided by
    ''' ShallowCompareHelper.AreShallowEqual for this rule and other.
    ''' </summary>
    Public Function ShallowEquals(other As clsRegel) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsRegel).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function
End Class

''' <summary>One condition of a rule.</summary>
Public Class clsRegelDetail
    Implements IDevOpsChangeable(Of clsRegelDetail)

    ''' <summary>
    ''' As on clsRegel, ID carries no ShallowEqualProperty mark.
    ''' </summary>
    Public Property ID As Integer
    ''' <summary>sName of the rule.</summary>
    <ShallowEqualProperty>
    Public Property refsName As String
    <ShallowEqualProperty>
    Public Property refDataKonfig As String
    <ShallowEqualProperty>
    Public Property COperator As String
    <ShallowEqualProperty>
    Public Property CValue As String
    <ShallowEqualProperty>
    Public Property CTyp As clsRegel.RegelCTyp

    ''' <summary>
    ''' Joins the rule name and the data point with a bar, so refsName "R1" and refDataKonfig "T1"
    ''' give "R1|T1".
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return $"{refsName}|{refDataKonfig}"
    End Function

    ''' <summary>
    ''' Only refsName is set from the first value; refDataKonfig, the second part of GetIdentifier,
    ''' keeps its current value.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        If identifierValues IsNot Nothing AndAlso identifierValues.Length > 0 Then refsName = identifierValues(0)
    End Sub

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.RuleDetail
    End Function

    ''' <summary>
    ''' Only refsName is listed here, although GetIdentifier also includes refDataKonfig.
    ''' </summary>
    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return {NameOf(refsName)}
    End Function

    Public Function ShallowEquals(other As clsRegelDetail) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsRegelDetail).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function
End Class

''' <summary>One result action of a rule.</summary>
Public Class clsRegelErg
    Implements IDevOpsChangeable(Of clsRegelErg)

    ''' <summary>
    ''' ID carries no ShallowEqualProperty mark, unlike Pos, which is part of the identifier.
    ''' </summary>
    Public Property ID As Integer
    <ShallowEqualProperty>
    Public Property refsName As String
    <ShallowEqualProperty>
    Public Property RegTyp As clsRegel.RegelCTyp
    ''' <summary>True: the action for a true rule, False: for a false rule.</summary>
    <ShallowEqualProperty>
    Public Property ErgTyp As Boolean
    <ShallowEqualProperty>
    Public Property ErgValue As String
    <ShallowEqualProperty>
    Public Property TargetDataKonfig As String
    <ShallowEqualProperty>
    Public Property Pos As Long

    ''' <summary>
    ''' Joins the rule name and Pos, so refsName "R1" with Pos 2 gives "R1|2".
    ''' </summary>
    Public Function GetIdentifier() As String Implements IDevOpsChangeable.GetIdentifier
        Return $"{refsName}|{Pos}"
    End Function

    ''' <summary>
    ''' As in clsRegelDetail, only refsName is set here; Pos is left as it is.
    ''' </summary>
    Public Sub SetIdentifier(ParamArray identifierValues() As String) Implements IDevOpsChangeable.SetIdentifier
        If identifierValues IsNot Nothing AndAlso identifierValues.Length > 0 Then refsName = identifierValues(0)
    End Sub

    Public Function GetDevOpsSaveType() As DevOpsSaveType Implements IDevOpsChangeable.GetDevOpsSaveType
        Return DevOpsSaveType.RuleResult
    End Function

    Public Function GetIdentifierProperties() As IEnumerable(Of String) Implements IDevOpsChangeable.GetIdentifierProperties
        Return {NameOf(refsName)}
    End Function

    ''' <summary>
    ''' Returns either True or an UnequalPropertyValueInfo from
    ''' ShallowCompareHelper.AreShallowEqual.
    ''' </summary>
    Public Function ShallowEquals(other As clsRegelErg) As OneOf.OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo) Implements IDevOpsChangeable(Of clsRegelErg).ShallowEquals
        Return ShallowCompareHelper.AreShallowEqual(Me, other)
    End Function
End Class
