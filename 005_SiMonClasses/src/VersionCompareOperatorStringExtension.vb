''' <summary>
''' Maps operator strings to VersionCompareOperator values and compares System.Version objects on a
''' chosen number of parts. Each enum member can carry a VersionOperatorAttribute listing its
''' spellings; a lazily built dictionary gathers them, and GetVersionCompareOperator resolves a
''' string through it. The six comparison extensions all reduce to one private three-way comparison
''' that stops at the first differing part.
''' </summary>
Public Class VersionOperatorAttribute
    Inherits Attribute
    Public ReadOnly Operators As String() = {}

    Private Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal ParamArray operators As String())
        MyBase.New()

        Me.Operators = operators
    End Sub
End Class

Public Module VersionCompareOperatorStringExtension

    ''' <summary>
    ''' Built once, on first read of Value, by scanning the enum; the default Lazy mode makes that
    ''' build thread-safe.
    ''' </summary>
    Private ReadOnly _OperatorTable As New Lazy(Of Dictionary(Of String, VersionCompareOperator))(AddressOf CreateOperatorDictionary)

    Private Function CreateOperatorDictionary() As Dictionary(Of String, VersionCompareOperator)
        Dim result = New Dictionary(Of String, VersionCompareOperator)
        For Each kvp In [Enum].GetValues(GetType(VersionCompareOperator)).OfType(Of VersionCompareOperator)()
            Dim operators = GetVersionOperator(kvp)
            If operators Is Nothing OrElse operators.Length = 0 Then Continue For
            For Each op In operators
                ' Add throws on a duplicate key, so each spelling must be unique across the enum;
                ' the exception appears when Value is first read.
                result.Add(op, kvp)
            Next
        Next
        Return result
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function GetVersionOperator(ByVal EnumConstant As [Enum]) As String()
        Dim fi As Reflection.FieldInfo = EnumConstant.GetType().GetField(EnumConstant.ToString())

        Dim attr() As VersionOperatorAttribute = DirectCast(fi.GetCustomAttributes(GetType(VersionOperatorAttribute), False), VersionOperatorAttribute())

        ' Only the first attribute counts; an unattributed member yields an empty array, not
        ' Nothing.
        If attr.Length > 0 Then
            Return attr(0).Operators
        End If
        Return New String() {}
    End Function

    Public Function GetVersionCompareOperator(ByVal operatorValue As String) As VersionCompareOperator?
        If String.IsNullOrWhiteSpace(operatorValue) Then Return Nothing
        Dim dict = _OperatorTable.Value
        If dict Is Nothing Then Return Nothing
        Dim result = VersionCompareOperator.Equal
        ' The TryGetValue result is ignored; on a miss it overwrites result with the enum's zero
        ' value, so an unknown string returns that member rather than Nothing.
        dict.TryGetValue(operatorValue, result)
        Return result
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function IsEqualTo(v1 As Version, v2 As Version, significantParts As Integer) As Boolean
        Return CompareVersions(v1, v2, significantParts) = 0
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function IsNotEqualTo(v1 As Version, v2 As Version, significantParts As Integer) As Boolean
        Return CompareVersions(v1, v2, significantParts) <> 0
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function IsLessOrEqualThan(v1 As Version, v2 As Version, significantParts As Integer) As Boolean
        Return CompareVersions(v1, v2, significantParts) <= 0
    End Function
    <Runtime.CompilerServices.Extension>
    Public Function IsLessThan(v1 As Version, v2 As Version, significantParts As Integer) As Boolean
        Return CompareVersions(v1, v2, significantParts) < 0
    End Function
    <Runtime.CompilerServices.Extension>
    Public Function IsGreaterThan(v1 As Version, v2 As Version, significantParts As Integer) As Boolean
        Return CompareVersions(v1, v2, significantParts) > 0
    End Function

    <Runtime.CompilerServices.Extension>
    Public Function IsGreaterOrEqualThan(v1 As Version, v2 As Version, significantParts As Integer) As Boolean
        Return CompareVersions(v1, v2, significantParts) >= 0
    End Function

    ''' <summary>
    ''' Checks Major, Minor, Build, Revision in order up to significantParts, returning 1 or -1 at
    ''' the first difference, else 0; values of 0 or less return 0. An unspecified Build is -1, so
    ''' with 3 parts 1.2 is less than 1.2.0.
    ''' </summary>
    Private Function CompareVersions(v1 As Version, v2 As Version, significantParts As Integer) As Integer
        If significantParts >= 1 Then
            If Not v1.Major = v2.Major Then
                Return If(v1.Major > v2.Major, 1, -1)
            End If
        End If
        If significantParts >= 2 Then
            If Not v1.Minor = v2.Minor Then
                Return If(v1.Minor > v2.Minor, 1, -1)
            End If
        End If
        If significantParts >= 3 Then
            If Not v1.Build = v2.Build Then
                Return If(v1.Build > v2.Build, 1, -1)
            End If
        End If
        If significantParts >= 4 Then
            If Not v1.Revision = v2.Revision Then
                Return If(v1.Revision > v2.Revision, 1, -1)
            End If
        End If
        Return 0
    End Function
End Module
