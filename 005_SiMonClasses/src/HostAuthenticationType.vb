''' <summary>
''' Authentication methods for a host; ApiKey is the only member.
''' </summary>
Public Enum HostAuthenticationType

    ApiKey


End Enum
