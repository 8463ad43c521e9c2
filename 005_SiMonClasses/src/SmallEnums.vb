''' <summary>History period of a data point; dates are cut to its start (DataKonfigTimeperiodHelpers).</summary>
Public Enum DataKonfigTimeperiod
    NoTimePeriod = 0
    Second
    Minute
    Minutes5
    Minutes15
    Hour
    Day
    Month
    Year
End Enum

Public Enum DateRange
    Unset
    Relative
    Absolute
End Enum

Public Enum DateIdentifier
    FromDate
    ToDate
End Enum

Public Enum CodeLineBehaviour
    Add
    Replace
End Enum

''' <summary>Where the database settings came from.</summary>
Public Enum DbSettingOrigin
    File
    Configuration
    Memory
End Enum

Public Enum BACNetTransportType
    UDP
End Enum

Public Enum CurrentEditorMode
    Edit
    Selecting
    Erasing
    READ_ONLY
    ViewOnly
    ReportItemDesigner
    INFO
    DatakonfigMigration
    DatakonfigMigrationPlay
End Enum

''' <summary>
''' The databases of a host: C = configuration, H = history, D = data (see clsIniOutputData).
''' Flags: several databases can be named at once.
''' </summary>
<Flags>
Public Enum DBConnectionType
    undefined = 0
    Config = 1
    History = 2
    Data = 4
End Enum
