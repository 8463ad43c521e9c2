' Comparison operators for rules; each Description holds the operator's symbol or phrase, such as
' == for Equals.
Imports System.ComponentModel

Public Enum RuleOperator
    <Description("None")> None     ' Overall default/unset
    <Description("==")> Equals
    <Description("!=")> NotEqual
    <Description("<")> LessThan
    <Description(">")> GreaterThan
    <Description("<=")> LessThanOrEqual
    <Description(">=")> GreaterThanOrEqual
    <Description("Contains")> Contains
    <Description("Does not contain")> DoesNotContain
    <Description("Starts with")> StartsWith
    <Description("Ends with")> EndsWith
End Enum
