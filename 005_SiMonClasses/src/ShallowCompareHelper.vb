' Compares objects property by property through reflection, looking only at properties marked with
' ShallowEqualPropertyAttribute, and returns True or an UnequalPropertyValueInfo. The collection
' overload checks counts, requires unique identifiers in the second collection, pairs items by
' GetIdentifier and runs the item overload on each pair. Per-property values go through AreEqual,
' which picks string, byte-array or default equality by runtime type, with optional normalisation
' for strings.
Imports System.Reflection
Imports OneOf


Public Class ShallowCompareHelper

  ''' <summary>
  ''' Shared by all calls, and used only for string properties whose attribute sets both
  ''' EnableTextDiff and NormaliseWhitespace.
  ''' </summary>
  Private Shared _WhitespaceNormaliseService As IWhitespaceNormaliseService = New WhitespaceNormaliseService()

  Public Shared Function AreShallowEqual(Of TCollection As ICollection(Of T), T As IDevOpsChangeable(Of T))(
                                                                            itemCollection1 As TCollection,
                                                                            itemCollection2 As TCollection) As OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo)
    Dim typeT = GetType(TCollection)
    ' Properties are read from the collection type, and the only one used is Count, for the
    ' size-mismatch report.
    Dim propertyInfos As Reflection.PropertyInfo() = typeT.GetProperties()
    Dim unequalProperties As List(Of Reflection.PropertyInfo) = New List(Of Reflection.PropertyInfo)
    Dim items1 As List(Of T) = itemCollection1.ToList()
    Dim items2 As List(Of T) = itemCollection2.ToList()
    ' Different sizes end the comparison before any identifier is looked at.
    If items1.Count <> items2.Count Then
      ' different amounts of items
      Dim countProperty As Reflection.PropertyInfo = propertyInfos.FirstOrDefault(Function(x) x.Name = "Count")
      unequalProperties.Add(countProperty)
      Dim result = New UnequalPropertyValueInfo("Collections have different amount")
      result.UnequalProperties.AddRange(unequalProperties)
      Return result
    Else
      'Dictionary related
      Dim identifiableCount As Integer = itemCollection2.Select(Function(x) x.GetIdentifier()).Distinct().Count()
      If identifiableCount <> itemCollection2.Count Then
        Return New UnequalPropertyValueInfo("Second collection has duplicate identifiers")
      End If
      Dim items2Dic As Dictionary(Of String, T) = itemCollection2.ToDictionary(Function(x) x.GetIdentifier())
      For Each item1 In itemCollection1
        Dim correspondingItem2 As T = Nothing
        Dim itemIdentifier As String = item1.GetIdentifier()
        If items2Dic.TryGetValue(item1.GetIdentifier(), correspondingItem2) Then
          ' Great, same item
        Else
          ' since collection2 should have the same dimension as the first and each item from collection1 should be in collection2
          ' elem was not part of second collection, no chance.
          Return New UnequalPropertyValueInfo($"Did not find item with identifier {itemIdentifier} in second collection")
        End If
        Dim compResult As OneOf.Types.True = Nothing
        Dim compInfo As UnequalPropertyValueInfo = Nothing
        ' The first item pair that differs ends the loop and its details are returned, so later
        ' pairs are not compared.
        If Not AreShallowEqual(Of T)(item1, correspondingItem2).TryPickT0(compResult, compInfo) Then
          Return compInfo
        End If
      Next
      ' hooray, no difference for you
      Return New OneOf.Types.True()
    End If
  End Function

  Public Shared Function AreShallowEqual(Of T As IShallowEquatable(Of T))(item1 As T, item2 As T) As OneOf(Of OneOf.Types.True, UnequalPropertyValueInfo)
    Dim typeT = GetType(T)
    Dim propertyInfos As Reflection.PropertyInfo() = typeT.GetProperties()
    Dim unequalProperties As List(Of Reflection.PropertyInfo) = New List(Of Reflection.PropertyInfo)
    ' Every public property is visited but only attributed ones are compared, and all mismatches
    ' are collected rather than stopping at the first.
    For Each currentProperty In propertyInfos
      Dim attr As ShallowEqualPropertyAttribute = GetShallowAttribute(currentProperty)
      If attr Is Nothing Then
        ' do not process when no attribute
        Continue For
      End If

      Dim value1 As Object = currentProperty.GetValue(item1)
      Dim value2 As Object = currentProperty.GetValue(item2)
      If Not AreEqual(value1, value2, attr) Then
        unequalProperties.Add(currentProperty)
      End If
    Next

    If unequalProperties.Count > 0 Then
      Return New UnequalPropertyValueInfo(typeT, unequalProperties, "")
    End If

    Return New OneOf.Types.True()
  End Function

  Private Shared Function GetShallowAttribute(propertyInfo As Reflection.PropertyInfo) As ShallowEqualPropertyAttribute
    Dim attribute As Attribute = propertyInfo.GetCustomAttribute(GetType(ShallowEqualPropertyAttribute))
    Return If(attribute Is Nothing, Nothing, CType(attribute, ShallowEqualPropertyAttribute))
  End Function

  Public Shared Function AreEqual(item1 As Object, item2 As Object, attribute As ShallowEqualPropertyAttribute) As Boolean
    ' Reference identity, including both being Nothing, counts as equal.
    If item1 Is item2 Then
      Return True
    End If

    If item1 Is Nothing OrElse item2 Is Nothing Then
      Return False
    End If

    ' Values of different runtime types never match, e.g. a boxed Integer 1 against a Long 1.
    If item1.GetType IsNot item2.GetType Then
      Return False
    End If

    Dim type1 As Type = item1.GetType()
    ' Strings use the attribute-aware overload and byte arrays a content comparison. Everything
    ' else uses Object.Equals, so reference types without an Equals override compare by reference.
    Select Case type1
      Case GetType(String)
        Return AreEqual(CType(item1, String), CType(item2, String), attribute)
      Case GetType(Byte())
        Return AreEqual(CType(item1, Byte()), CType(item2, Byte()))
      Case Else
        Return Object.Equals(item1, item2)
    End Select

  End Function

  Public Shared Function AreEqual(item1 As String, item2 As String, compareAttribute As ShallowEqualPropertyAttribute) As Boolean
    ' Normalisation runs only when both flags are set; otherwise the comparison is ordinal and
    ' case-sensitive.
    If compareAttribute.EnableTextDiff AndAlso compareAttribute.NormaliseWhitespace Then
      ' attribute told us so
      Dim normalisedString1 As String = _WhitespaceNormaliseService.NormaliseNewLineCharacters(item1)
      Dim normalisedString2 As String = _WhitespaceNormaliseService.NormaliseNewLineCharacters(item2)
      Return String.Equals(normalisedString1, normalisedString2)
    End If

    Return String.Equals(item1, item2)
  End Function

  Public Shared Function AreEqual(item1 As Byte(), item2 As Byte()) As Boolean
    ' Nothing on either side is unequal here; the Object overload has already returned True when
    ' both are Nothing.
    If item1 Is Nothing OrElse item2 Is Nothing Then Return False
    Return SiMon_Unsafe.ByteArrayComparison.UnsafeLongByteComparison(item1, item2)
  End Function

End Class
