' Adds a private enum with the members Hour and Weekday to the partial SQLDBHandlingSQLite class,
' which derives from SIMON.SQLDBHandlingBase.
Imports Microsoft.Data.Sqlite
Imports GarroDor.DB
Imports SiMon_Classes.ModulVariable
Imports SiMon_Classes.ModulConstants
Imports SIMON
Imports SiMon_Classes


Imports SiMon_Classes.SharedDBFunctions

Partial Public Class SQLDBHandlingSQLite
    Inherits SIMON.SQLDBHandlingBase

    ''' <summary>
    ''' Because the enum is private, only code inside SQLDBHandlingSQLite can name it.
    ''' </summary>
    Private Enum ExtractParameter
        Hour
        Weekday
    End Enum
#Region "Trigger"
#End Region

#Region "Extract 2 Download"
#End Region

#Region "Upsert"

#End Region

End Class
