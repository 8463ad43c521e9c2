''' <summary>
''' Collects a write's outcome: one result per operation, each listing returned values per data
''' config, plus an overall status that stays unknown with "no information" until set.
''' </summary>
Public Class clsDKWriteOutput
    Property Results As New List(Of clsDKWriteOutput_SingleResult)

    Property ResultInfo As DBDKWriteResultInfo = DBDKWriteResultInfo.unknown
    Property ResultInfoText As String = "no information"
End Class

Public Class clsDKWriteOutput_SingleResult
    Public Property Operation As DBOperationsWriting
    Public Property ReturningValues As New List(Of clsDKWriteOutput_SingleResult_ReturningValue)
End Class
Public Class clsDKWriteOutput_SingleResult_ReturningValue
    Property DK As SiMon_Classes.clsDataKonfig
    Property ReturningValue As Object
End Class
