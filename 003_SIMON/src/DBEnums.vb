' Enumerations for database sort order, write operations, query connectors, and datakonfig write
' scope and outcome.
Imports SIMON
Namespace Global.SIMON

Public Enum DBOrder
    ascending
    descending
End Enum

Public Enum DBOperationsWriting
    Insert
    Update
    Upsert
    Delete
End Enum

Public Enum DBQueryConnector
    [And]
    [Or]
End Enum

Public Enum DBDKWriteDataInformation
    unknown
    full 'info with all information
    withoutLastValueAndDate 'lastvalue and date usually saved in config db
    onlyLastValueAndDate 'only lastvalue and date (datakonfigs table)
    onlyMinimalInfo 'info with no datetime, nummer, revision time, ...
End Enum

Public Enum DBDKWriteResultInfo
    unknown
    success
    [error]
    noAction
End Enum

''' <summary>
''' Each write type carries a count and the databases it targets, via DbDkWriteTypeInfoAttribute.
''' </summary>
Public Enum DbDkWriteType
    <DbDkWriteTypeInfoAttribute(count:=0)> unknown
    <DbDkWriteTypeInfoAttribute(count:=1,
                                targetsConfigDB:=True)>
    doLastValue

    <DbDkWriteTypeInfoAttribute(count:=3,
                                targetsConfigDB:=True,
                                targetsHistoryDB:=True)>
    pwritewerte

    ''' <summary>
    ''' Variants ending in WOL have count 2 and target only the history database, while their base
    ''' forms have count 3 and also target the config database.
    ''' </summary>
    <DbDkWriteTypeInfoAttribute(count:=2,
                                targetsHistoryDB:=True)>
    pwritewerteWOL

    <DbDkWriteTypeInfoAttribute(count:=3,
                                targetsConfigDB:=True,
                                targetsHistoryDB:=True)>
    revisionsave
    <DbDkWriteTypeInfoAttribute(count:=2,
                                targetsHistoryDB:=True)>
    revisionsaveWOL
End Enum

End Namespace
