' Converts two-dimensional arrays to text: a brace-nested printable form, and JSON via
' Newtonsoft.Json with a reverse parse. Both JSON methods swallow any exception, returning an
' empty string or Nothing.
Imports System.Text
Imports Newtonsoft.Json

Public Module modArrayExtensions

    <Runtime.CompilerServices.Extension()>
    Public Function ToPrintableString(Of TArrayType)(data(,) As TArrayType) As String
        Dim printString = New StringBuilder()
        Dim iRows As Integer = data.GetLength(0) - 1
        Dim iCols As Integer = data.GetLength(1) - 1

        printString.Append("{"c)
        ' The outer loop walks the second dimension and the inner the first, so each group is one
        ' column, and every element, last included, gets a trailing comma: a 2x3 array prints
        ' three groups shaped like {x,y,}.
        For r As Integer = 0 To iCols
            If r > 0 Then printString.Append(","c)
            printString.Append("{"c)
            For c As Integer = 0 To iRows
                printString.Append(data(c, r).ToString())
                printString.Append(","c)
            Next
            printString.Append("}"c)
        Next
        printString.Append("}"c)
        Return printString.ToString()
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function ToJsonString(Of TArrayType)(data(,) As TArrayType) As String
        Try
            Return JsonConvert.SerializeObject(data)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function ToMultiDimensionalArray(Of TArrayType)(data As String) As TArrayType(,)
        Try
            Return JsonConvert.DeserializeObject(Of TArrayType(,))(data)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Module
