Imports System.Runtime.CompilerServices

''' <summary>
''' Hier wird eine spezielle Zuordnung zwischen Eigenschaft der dataKonfig und dem Feldnamen in der SQLite erzeugt.
''' <para>Teilweise sind die Feldnamen nicht gleich, da z.B bisher der Field Type anders hiess als die Eigenschaft Typ.</para>
''' <para>Damit Feldnamen geändert werden können, wurden hier diese beiden Eigenschaften angelegt.</para>
''' </summary>
<AttributeUsage(AttributeTargets.Field Or AttributeTargets.Property)> _
Public Class clsAttDKPropType
    Inherits Attribute


    Public _MyType As clsDataKonfig.enumDKProperties
    Public _SQLName As String = ""
    Public _EnumParse As enumParseType = enumParseType.dontParse

    Public parsingFunction As ParsingDelegate

    ''' <summary>
    ''' hier wird die Eigenschaft der E-Liste und der Fieldtype in der DB hinzugefügt
    ''' </summary>
    Public Sub New(prop As clsDataKonfig.enumDKProperties, Optional parse As enumParseType = enumParseType.dontParse, <CallerMemberName> Optional SQLFieldName As String = "")
        _MyType = prop
        ' CallerMemberName fills SQLFieldName with the name of the field or property that
        ' carries the attribute, so the SQL name equals the member name unless one is passed
        ' explicitly.
        _SQLName = SQLFieldName
        _EnumParse = parse

        Select Case _EnumParse
            Case enumParseType.stringParse
                parsingFunction = AddressOf parse_string
            Case enumParseType.intParse
                parsingFunction = AddressOf parse_int
            Case enumParseType.doubleParse
                parsingFunction = AddressOf parse_double
            Case enumParseType.longParse
                parsingFunction = AddressOf parse_long
            ' For dontParse and any unknown value, parsingFunction stays Nothing, so callers
            ' must check for Nothing before invoking it.
            Case enumParseType.dontParse
                parsingFunction = Nothing
            Case Else
                parsingFunction = Nothing
        End Select
    End Sub

    Public Shared Function parse_int(input As Object, ByRef result As Integer) As Boolean
        ' On failure TryParse returns False and sets result to 0.
        Return Integer.TryParse(input, result)
    End Function
    Public Shared Function parse_long(input As Object, ByRef result As Long) As Boolean
        Return Long.TryParse(input, result)
    End Function
    Public Shared Function parse_double(input As Object, ByRef result As Double) As Boolean
        ' Double.TryParse uses the current culture, so which decimal separator is accepted
        ' depends on the system settings.
        Return Double.TryParse(input, result)
    End Function
    Public Shared Function parse_string(input As Object, ByRef result As String) As Boolean
        ' This succeeds for any input that is not Nothing; a Nothing input fails at ToString.
        result = input.ToString
        Return True
    End Function

    Public Delegate Function ParsingDelegate(input As Object, ByRef output As Object) As Boolean

End Class
