' Supplies Firebird SQL fragments as read-only strings for building table definitions and SQL text
' inside this assembly: column types, default clauses and the current-time function.
Imports SiMon_Classes

Friend Module DBSymbols
    Public ReadOnly Property GetDateFunction As String = "current_timestamp"

    ''' <summary>
    ''' A column declared with this holds at most 4000 characters; TextBlobDatatype is the unbounded
    ''' text alternative.
    ''' </summary>
    Public ReadOnly Property VarcharMax As String = "VARCHAR(4000)"
    Public ReadOnly Property Varchar255 As String = "VARCHAR(255)"
    Public ReadOnly Property Varchar10 As String = "VARCHAR(10)"
    Public ReadOnly Property Varchar20 As String = "VARCHAR(20)"
    Public ReadOnly Property Varchar50 As String = "VARCHAR(50)"
    Public ReadOnly Property Numeric18_6 As String = "NUMERIC(18,6)"
    Public ReadOnly Property Char1 As String = "char(1)"

    ''' <summary>
    ''' This includes the NOT NULL constraint as well as the type, so it is used as a complete
    ''' column spec.
    ''' </summary>
    Public ReadOnly Property IDColumn As String = "int not null"
    Public ReadOnly Property EmptyDefault As String = "default ''"
    Public ReadOnly Property NullDefault As String = "default NULL"
    Public ReadOnly Property IntegerDefault As String = "default 0"

    Public ReadOnly Property BlobDatatype As String = "BLOB"
    Public ReadOnly Property TextBlobDatatype As String = "BLOB SUB_TYPE TEXT"
    Public ReadOnly Property DateTimeDatatype As String = "TIMESTAMP"
    ''' <summary>
    ''' REAL is a single-precision float, unlike Numeric18_6, which stores exact decimals with six
    ''' fractional digits.
    ''' </summary>
    Public ReadOnly Property NumericDatatype As String = "REAL"
    Public ReadOnly Property IntegerDatatype As String = "INTEGER"
    Public ReadOnly Property SmallIntegerDatatype As String = "SMALLINT"
    Public ReadOnly Property BigIntegerDatatype As String = "BIGINT"

End Module
