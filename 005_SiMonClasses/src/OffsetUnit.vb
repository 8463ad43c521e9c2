' Time units for an offset; the Description attributes hold German display names.
Imports System.ComponentModel

Public Enum OffsetUnit
    <Description("Minuten")> Minutes
    <Description("Stunden")> Hours
    <Description("Tage")> Days
    <Description("Monate")> Months
    <Description("Jahre")> Years

End Enum
