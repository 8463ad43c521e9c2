''' <summary>
''' Carries one pending write for a data config: write type, value and date, stamped with its
''' creation time, with JSON output, shallow copy, length and hash helpers.
''' </summary>
Public Class DbDkWriteArgs
    Public myType As DbDkWriteType = DbDkWriteType.unknown
    Public MyDK As SiMon_Classes.clsDataKonfig = Nothing
    Public Wert As Object = Nothing
    Public Datum As Date = Nothing
    Public ReadOnly CreationDate As DateTime

    Public Overrides Function ToString() As String
        Dim settings = New Newtonsoft.Json.JsonSerializerSettings()
        Dim convert = New Newtonsoft.Json.Converters.StringEnumConverter()
        settings.Converters.Add(convert)
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, Newtonsoft.Json.Formatting.Indented, settings).ToString()
    End Function

    Public Function Clone() As DbDkWriteArgs
        ' MemberwiseClone is shallow: the copy shares the same MyDK and Wert objects, and keeps
        ' the original CreationDate.
        Return DirectCast(Me.MemberwiseClone, DbDkWriteArgs)
    End Function

    Public Sub New(dkinput As SiMon_Classes.clsDataKonfig)
        CreationDate = DateTime.Now
        MyDK = dkinput
    End Sub

    Public Function GetDataLength() As Long
        ' Counts characters, not bytes; a Wert of Nothing throws here because ToString is called
        ' on it.
        Return MyDK.sName.Length + Wert.ToString.Length + Datum.ToString.Length
    End Function

    ''' <summary>
    ''' The anonymous type with Key fields hashes from these values, so equal data with different
    ''' CreationDate usually hashes differently.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return New With {Key MyDK.sName, Key Wert, Key Datum, Key myType, Key CreationDate}.GetHashCode
    End Function


End Class
