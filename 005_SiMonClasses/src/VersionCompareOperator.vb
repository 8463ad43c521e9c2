''' <summary>
''' Version comparison operators; NotEqual carries two symbols, ! and !=.
''' </summary>
Public Enum VersionCompareOperator
    <VersionOperator("=")> Equal
    <VersionOperator("!", "!=")> NotEqual
    <VersionOperator("<=")> LessOrEqual
    <VersionOperator(">=")> GreaterOrEqual
    <VersionOperator("<")> Less
    <VersionOperator(">")> Greater

End Enum
