''' <summary>
''' Mapper-Funktionen für <see cref="DataKonfigDto"/>.
''' </summary>
Public Module DataKonfigDtoMapper

    ''' <summary>
    ''' Wandelt ein <see cref="clsDataKonfig"/>-Objekt in ein <see cref="DataKonfigDto"/>-Objekt.
    ''' </summary>
    ''' <param name="dk"><see cref="clsDataKonfig"/>-Objekt, das gewandelt werden soll.</param>
    ''' <returns><see cref="DataKonfigDto"/>-Objekt, das aus dem Parameter erzeugt wurde.</returns>
    <System.Runtime.CompilerServices.Extension>
    Public Function ToDto(dk As clsDataKonfig) As DataKonfigDto
        ToDto = New DataKonfigDto()
        With ToDto
            ' Maps the configuration object onto the DTO field by field; the DTO holds no
            ' reference to it.
            .Name = dk.sName
            ' The enum is stored as display text; unmapped values arrive as "Unknown".
            .DataType = ToReadableString(dk.valuetyp)
            .Value = dk.LastValue
            .Update = dk.lastvalueupdate
            .Description = dk.bez
            ' The comparison yields a Boolean stored in a String property, so the value is "True"
            ' or "False"; only a history value of exactly 1 gives "True".
            .HasHistory = (dk.history = 1)
            .TargetNetworks = dk.TargetNetworksString
        End With
    End Function

    ''' <summary>
    ''' Gibt den lesbaren Namen des Wertetyps für die Anzeige als String zurück.
    ''' </summary>
    ''' <param name="valueType">Zu prüfender <see cref="clsDataKonfig.DataKonfigTyp"/></param>
    ''' <returns>Lesbarer String für den Wertetyp</returns>
    <System.Runtime.CompilerServices.Extension>
    Public Function ToReadableString(valueType As clsDataKonfig.DataKonfigTyp) As String
        ' These texts match the values listed on DataKonfigDto.DataType; the _XAML type is
        ' reported as "Blob".
        Select Case valueType
            Case clsDataKonfig.DataKonfigTyp._Integer
                Return "Integer"
            Case clsDataKonfig.DataKonfigTyp._Bool
                Return "Boolean"
            Case clsDataKonfig.DataKonfigTyp._Numeric
                Return "Numeric"
            Case clsDataKonfig.DataKonfigTyp._String
                Return "String"
            Case clsDataKonfig.DataKonfigTyp._XAML
                Return "Blob"
            Case clsDataKonfig.DataKonfigTyp._DateTime
                Return "Date"
            Case Else
                Return "Unknown"
        End Select
    End Function


End Module
