' Collects the SQLite type names and column keywords that table definitions are built from, as
' read-only strings. Blob and date/time values are declared as TEXT, and booleans as INTEGER.
#Region "Imports"
Imports SiMon_Classes
Imports Microsoft.Data.Sqlite
Imports SIMON
#End Region ' Imports


Friend Module DBSymbols


#Region "Database datatypes"

    Public ReadOnly Property TextDatatype As String = "TEXT"

    Public ReadOnly Property BlobDatatype As String = "TEXT"

    Public ReadOnly Property DateTimeDatatype As String = "TEXT"

    Public ReadOnly Property NumericDatatype As String = "REAL"

    Public ReadOnly Property IntegerDatatype As String = "INTEGER"

    Public ReadOnly Property BooleanDatatype As String = "INTEGER"

    Public ReadOnly Property PrimaryKey As String = "PRIMARY KEY"

    Public ReadOnly Property Autoincrement As String = "AUTOINCREMENT"

    ''' <summary>
    ''' Gives "INTEGER PRIMARY KEY" without AUTOINCREMENT. It depends on the two properties above
    ''' being declared, and therefore initialised, before it.
    ''' </summary>
    Public ReadOnly Property AutoIncText As String = $"{IntegerDatatype} {PrimaryKey}"

#End Region ' Database datatypes


End Module ' DBSymbols
