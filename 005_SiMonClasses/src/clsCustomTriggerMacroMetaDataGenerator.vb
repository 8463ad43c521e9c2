' Builds the metadata line, and optionally an assignment line, for a custom macro whose trigger is
' a single data configuration. Callers first set the config ID, the trigger and, if needed, the
' value target and source through the setters. They then call TryGenerateFullMacroCode or the
' metadata generators, which read that accumulated state. Each clsDataKonfig overload only
' forwards the sName of its argument to the string overload.
Imports Newtonsoft.Json

Public Class clsCustomTriggerMacroMetaDataGenerator
    Implements ICustomTriggerMacroMetaDataGenerator

    Private Const _MetaFormat As String = "'meta: {0}"
    Private Const _TriggerFormat As String = "SI.MacroWert(""{0}"") = SI.MacroWert(""{1}"")"

    ''' <summary>
    ''' Holds at most one name, because SetTrigger clears the list before adding. The list is copied
    ''' into MacroTriggerDKs on every generation.
    ''' </summary>
    Private ReadOnly _TriggerDKCollection As New List(Of String)
    Private _MacroConfigID As String = ""

    ''' <summary>
    ''' These flags record whether the target and the source were set, because the assignment line
    ''' is emitted only when both are; an empty name still counts as set.
    ''' </summary>
    Private _ValueTargetDKHasBeenSet As Boolean = False
    Private _ValueSourceDKHasBeenSet As Boolean = False
    Private _ValueTargetDK As String = ""
    Private _ValueSourceDK As String = ""

    Public Sub UpdateMacroConfigID(id As String) Implements ICustomTriggerMacroMetaDataGenerator.UpdateMacroConfigID
        _MacroConfigID = id
    End Sub

    Public Sub UpdateMacroConfigID(id As Guid) Implements ICustomTriggerMacroMetaDataGenerator.UpdateMacroConfigID
        _MacroConfigID = id.ToString()
    End Sub

    Public Sub SetTrigger(dksname As String) Implements ICustomTriggerMacroMetaDataGenerator.SetTrigger
        _TriggerDKCollection.Clear()
        _TriggerDKCollection.Add(dksname)
    End Sub

    Public Sub SetTrigger(dk As clsDataKonfig) Implements ICustomTriggerMacroMetaDataGenerator.SetTrigger
        SetTrigger(dk.sName)
    End Sub

    Public Sub SetValueTargetDataKonfig(dksname As String) Implements ICustomTriggerMacroMetaDataGenerator.SetValueTargetDataKonfig
        _ValueTargetDK = dksname
        _ValueTargetDKHasBeenSet = True
    End Sub

    Public Sub SetValueTargetDataKonfig(dk As clsDataKonfig) Implements ICustomTriggerMacroMetaDataGenerator.SetValueTargetDataKonfig
        SetValueTargetDataKonfig(dk.sName)
    End Sub

    Public Sub SetValueSourceDataKonfig(dksname As String, Optional isTrigger As Boolean = True) Implements ICustomTriggerMacroMetaDataGenerator.SetValueSourceDataKonfig
        _ValueSourceDK = dksname
        _ValueSourceDKHasBeenSet = True
        ' With the default isTrigger True, the source also replaces the trigger, so setting source
        ' S makes S the macro's only trigger DK.
        If isTrigger Then
            SetTrigger(dksname)
        End If
    End Sub

    Public Sub SetValueSourceDataKonfig(dk As clsDataKonfig, Optional isTrigger As Boolean = True) Implements ICustomTriggerMacroMetaDataGenerator.SetValueSourceDataKonfig
        SetValueSourceDataKonfig(dk.sName, isTrigger)
    End Sub

    Public Function GenerateMacroMetaDataString() As String Implements ICustomTriggerMacroMetaDataGenerator.GenerateMacroMetaDataString
        Dim meta = GenerateMacroMetaData()
        Dim json = JsonConvert.SerializeObject(meta)

        If String.IsNullOrWhiteSpace(json) Then
            Return Nothing
        End If

        ' Puts the meta marker in front of the JSON, giving a line of the form 'meta: {...}.
        Dim result = String.Format(_MetaFormat, json)
        Return result
    End Function

    Public Function GenerateMacroMetaData() As clsMacroMetaData Implements ICustomTriggerMacroMetaDataGenerator.GenerateMacroMetaData
        Dim metaData As New clsMacroMetaData With {.ID = _MacroConfigID, .MetaMacroType = MetaMacroType.CustomMacro}
        For Each kvp In _TriggerDKCollection
            metaData.MacroTriggerDKs.Add(kvp)
        Next

        Return metaData
    End Function

    Public Function TryGenerateFullMacroCode(ByRef output As String) As Boolean Implements ICustomTriggerMacroMetaDataGenerator.TryGenerateFullMacroCode
        Dim metaString = GenerateMacroMetaDataString()

        ' Example: target T and source S produce the meta line, a line break and SI.MacroWert("T")
        ' = SI.MacroWert("S"). If either is missing, the output is the meta line alone.
        If _ValueTargetDKHasBeenSet AndAlso _ValueSourceDKHasBeenSet Then
            Dim TriggerValueCode = String.Format(_TriggerFormat, _ValueTargetDK, _ValueSourceDK)
            output = metaString & Environment.NewLine & TriggerValueCode
        Else
            output = metaString
        End If
        ' Success means only that the output is not blank.
        Return Not String.IsNullOrWhiteSpace(output)
    End Function
End Class
