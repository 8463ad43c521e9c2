''' <summary>
''' Result record with a flag, a reason and extra info. Each setter changes its field and returns
''' Me, a structure copy, so calls chain like r.SetResultAndReturn(False).SetReasonAndReturn(text).
''' </summary>
Public Structure strctDBWResult

    Public Result As Boolean
    Public AdditionalInfo As String
    Public Reason As String

    Public Function SetReasonAndReturn(input As String) As strctDBWResult
        Reason = input
        Return Me
    End Function

    Public Function SetResultAndReturn(input As Boolean) As strctDBWResult
        Result = input
        Return Me
    End Function

    Public Function SetAdditionalInfoAndReturn(input As String) As strctDBWResult
        AdditionalInfo = input
        Return Me
    End Function

End Structure
