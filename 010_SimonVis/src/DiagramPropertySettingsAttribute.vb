Imports System.Reflection

''' <summary>
''' Ties some additional information to a property
''' - DiagramDataUpdateBehaviour to check what to do after a property has changed
''' - OnlyUIChange if this is set, only the UI will be changed if a property is changed (by reflection) - not the data.
''' - CloneProperty to specify if this property should be cloned when cloning the chartOptions class
''' </summary>
''' <remarks>https://msdn.microsoft.com/en-us/library/sw480ze8(v=vs.110).aspx?f=255&MSPPError=-2147217396</remarks>
<AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
Public Class DiagramPropertySettingAttribute
    Inherits Attribute
    ''' <summary>
    ''' DiagramDataUpdateBehaviour to check what to do after a property has changed
    ''' </summary>
    ''' <returns></returns>
    Public Property DataUpdateBehaviour As DiagramDataUpdateBehaviour

    ''' <summary>
    ''' OnlyUIChange if this is set, only the UI will be changed if a property is changed (by reflection) - not the data.
    ''' </summary>
    ''' <returns></returns>
    Public Property OnlyUIChange As Boolean

    ''' <summary>
    ''' CloneProperty to specify if this property should be cloned when cloning the chartOptions class
    ''' </summary>
    ''' <returns></returns>
    Public Property CloneProperty As Boolean
End Class

Public Module DiagramSettingAttributeHelper
    Public Function GetDiagramPropertySetting(type As Type, propertyName As String) As DiagramPropertySettingAttribute
        ' A blank name gives Nothing instead of an exception. type itself must not be Nothing.
        If String.IsNullOrWhiteSpace(propertyName) Then Return Nothing
        ' GetProperty matches public members by exact, case-sensitive name. Private properties are
        ' not found and give Nothing.
        Dim pI As PropertyInfo = type.GetProperty(propertyName)
        If pI IsNot Nothing Then
            Dim test = pI.GetCustomAttributes(GetType(DiagramPropertySettingAttribute), False).OfType(Of DiagramPropertySettingAttribute)()
            ' With AllowMultiple:=False there is at most one match, so First is that one. OfType
            ' never returns Nothing, only an empty sequence.
            If test IsNot Nothing AndAlso test.Count > 0 Then
                'Return value if it exists - returns always the first item
                Return test.First
            End If
        End If
        Return Nothing
    End Function
End Module
