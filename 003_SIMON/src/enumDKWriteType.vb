''' <summary>
''' Write modes: upserts by SName, with or without last values, optionally returning the ID, plus a
''' weather upsert.
''' </summary>
Public Enum enumDKWriteType
    upsertFullBySName
    upsertFullBySNameReturningID
    upsertWithoutLastValues
    upsertWithoutLastValuesReturningID
    upsertForWeather
End Enum
