Imports System.Reflection
Imports System.Text

''' <summary>
''' Marks a property to be skipped or printed under another label by GetPrintableString. Properties
''' without it print under their own name.
''' </summary>
Public Class PrintSettingsAttribute
  Inherits Attribute

  Public Property Ignore As Boolean = False
  Public Property PrintExpression As String = String.Empty

  Public Sub New(Optional ignore As Boolean = False,
                 Optional printExpression As String = "")

    Me.Ignore = ignore
    Me.PrintExpression = printExpression

  End Sub

End Class

Public Module HostStartupSettingsExtensions

  ''' <summary>
  ''' Builds a one-line or bulleted summary of every public property. Booleans print only their
  ''' label, and only when True. Other values print as "label: value" and are skipped when null or
  ''' blank, e.g. "Debug: 2, Silent".
  ''' </summary>
  Public Function GetPrintableString(ByVal settings As HostStartupSettings,
                              Optional ByVal header As String = "",
                              Optional ByVal singleLine As Boolean = True) As String

    Dim result As New StringBuilder

    If Not String.IsNullOrWhiteSpace(header) Then result.Append(header)

    'Get all properties of the class
    Dim properties() As PropertyInfo = settings.GetType.GetProperties
    For Each prop In properties
      'Check for attribute
      'This defines if the item should be ignored or should be printed out
      ' with a different name
      Dim attr As PrintSettingsAttribute = prop.GetCustomAttribute(Of PrintSettingsAttribute)
      Dim hasAttr As Boolean = attr IsNot Nothing

      ' Ignored properties are skipped before their value is read.
      If hasAttr AndAlso attr.Ignore Then Continue For

      'Define the label that shall be printed
      Dim propLabel As String = prop.Name
      If hasAttr AndAlso Not String.IsNullOrWhiteSpace(attr.PrintExpression) Then
        propLabel = attr.PrintExpression
      End If

      'Handle different property types in different ways
      Dim isTypeBool As Boolean = prop.PropertyType Is GetType(Boolean)

      'Print booleans by only showing the expression that is set
      'print everything else by simply showing key and value
      Dim separator As String = If(singleLine, ", ", $"{Environment.NewLine} - ")

      If isTypeBool Then
        Dim val As Boolean = DirectCast(prop.GetValue(settings), Boolean)
        ' A False boolean leaves no trace in the summary.
        If Not val Then Continue For
        AppendWithSeparator(result, propLabel, separator)
      Else
        Dim val As Object = prop.GetValue(settings)
        If val Is Nothing Then Continue For
        Dim valAsString As String = val.ToString
        If String.IsNullOrWhiteSpace(valAsString) Then Continue For
        ' The label takes the list separator and the value is joined with ": ".
        AppendWithSeparator(AppendWithSeparator(result, propLabel, separator), valAsString, ": ")
      End If

    Next

    Return result.ToString
  End Function

  Public Function AppendWithSeparator(builder As System.Text.StringBuilder, text As String, Optional separator As String = ", ") As System.Text.StringBuilder

    ' No separator before the first item. A non-blank header counts as that item, so the first
    ' label follows it after the separator.
    If builder.Length > 0 Then builder.Append(separator)
    builder.Append(text)

    Return builder
  End Function

End Module
