''' <summary> Contains some convert-stuff. </summary>
Public Module modEnumExtensions

  ''' <summary>
  ''' Gets Enum Description from Enum Constant
  ''' </summary>
  ''' <param name="EnumConstant">Enum Constant</param>
  ''' <returns>Enum Description String</returns>
  <System.Runtime.CompilerServices.Extension()>
  Public Function GetEnumDescription(ByVal EnumConstant As [Enum]) As String

    ' The value must be a single defined member; a combined flag or undefined value has no field
    ' of that name, so GetField returns Nothing.
    Dim fieldInfo As Reflection.FieldInfo = EnumConstant.GetType().GetField(EnumConstant.ToString())
    Dim attr As System.ComponentModel.DescriptionAttribute() =
                       DirectCast(fieldInfo.GetCustomAttributes(GetType(System.ComponentModel.DescriptionAttribute), False),  _
                       System.ComponentModel.DescriptionAttribute())
    ' Falls back to the member name when no Description is set.
    Return If(attr.Length > 0, attr(0).Description, EnumConstant.ToString())

  End Function

  ''' <summary>
  ''' Gets an attribute on an enum field value
  ''' </summary>
  ''' <typeparam name="TAttribute">The type of the attribute you want to retrieve</typeparam>
  ''' <param name="EnumValue">The enum value</param>
  ''' <returns>The attribute of type TAttribute that the enum value is decorated with</returns>
  ''' <remarks>Found on http://www.codeproject.com/KB/cpp/customenumdescriptions.aspx</remarks>
  <System.Runtime.CompilerServices.Extension()>
  Public Function GetEnumAttribute(Of TAttribute)(ByVal EnumValue As [Enum]) As TAttribute
    Dim enumType As Type = EnumValue.GetType
    ' Undefined values give no name, and GetField then cannot be called with it.
    Dim name As String = [Enum].GetName(enumType, EnumValue)
    ' Returns the default when the attribute is absent, and throws if more than one attribute of
    ' that type is present.
    Return enumType.GetField(name).GetCustomAttributes(False).OfType(Of TAttribute)().SingleOrDefault()
  End Function

End Module
