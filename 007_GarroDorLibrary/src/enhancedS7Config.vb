' Extends System.Timers.Timer with a Sharp7 S7Client and its clsConfigS7Base settings, so one
' timer object also carries a PLC connection. Four public lock objects let callers serialize
' connect, write, read and general access; nothing here takes them.
Imports Sharp7
Imports SiMon_Classes

Public Class enhancedS7Config
    Inherits Timers.Timer

    Public _LockObjectConnect As New Object()
    Public _LockObjectWrite As New Object()
    Public _LockObjectRead As New Object()
    Public _LockObjectAllg As New Object()

    Private _BaseConfig As clsConfigS7Base
    Public Property BaseConfig As clsConfigS7Base
        Get
            Return _BaseConfig
        End Get
        Set(value As clsConfigS7Base)
            _BaseConfig = value
        End Set
    End Property

    Private _MyS7Client As S7Client
    Public Property MyS7Client As S7Client
        Get
            Return _MyS7Client
        End Get

        Set(value As S7Client)
            _MyS7Client = value
        End Set
    End Property

End Class
