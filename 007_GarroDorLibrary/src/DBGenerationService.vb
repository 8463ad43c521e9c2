' Builds the database handler that matches the configured database type and keeps a single shared
' instance of it. DBGenerationService.GetDB guards the cached handler with a one-slot semaphore
' and passes creation to the GetDB extension. That extension switches on input.GLOBAL.DBType to
' construct the Firebird, SQL Server, memory or SQLite handler.
Imports SIMON
Imports SiMon_Classes
Imports GarroDor.DB.Firebird
Imports GarroDor.DB.SQLite
Imports GarroDor.DB.SQLServer
Imports System.Threading

Public Class DBGenerationService
    Implements IDBGenerationService

    Private ReadOnly _ServiceManager As IDBHandlerServiceManager

    Private ReadOnly _InstanceSemaphore As SemaphoreSlim
    ''' <summary>
    ''' Set by the first GetDB call that yields a handler. After that, later inputs and CallBaseInit
    ''' values are ignored.
    ''' </summary>
    Private _CachedInstance As SQLDBHandlingBase

    Public Sub New(serviceManager As IDBHandlerServiceManager)
        _InstanceSemaphore = New SemaphoreSlim(1, 1)

        _ServiceManager = serviceManager
    End Sub

    Function GetDB(input As clsIniOutput, Optional CallBaseInit As Boolean = True) As SQLDBHandlingBase Implements IDBGenerationService.GetDB
        Try
            _InstanceSemaphore.Wait()

            If _CachedInstance IsNot Nothing Then
                Return _CachedInstance
            End If

            ' If the extension returns Nothing for an unknown type, the cache stays empty and the
            ' next call tries again.
            _CachedInstance = input.GetDB(_ServiceManager, CallBaseInit)
        Finally
            ' Released in Finally so that the early Return of the cached instance also frees the
            ' slot.
            _InstanceSemaphore.Release()
        End Try

        Return _CachedInstance
    End Function
End Class

Public Module DBGenerationServiceExtensions
    <Runtime.CompilerServices.Extension>
    Public Function GetDB(input As clsIniOutput, serviceManager As IDBHandlerServiceManager, Optional CallBaseInit As Boolean = True) As SQLDBHandlingBase
        Dim output As SQLDBHandlingBase = Nothing

        Select Case input.GLOBAL.DBType
            Case enumDBType.Firebird
                output = New SQLDBHandlingFirebird(input, serviceManager, CallBaseInit)
            Case enumDBType.SQLServer
                output = New SQLDBHandlingSQLServer(input, serviceManager, CallBaseInit)
            Case enumDBType.Memory
                output = New SQLDBHandlingMemory(input, serviceManager, CallBaseInit)
            Case enumDBType.SQLite
                output = New SQLDBHandlingSQLite(input, serviceManager, CallBaseInit)
            Case Else
                ' An unknown type is only logged at info level, and the caller receives Nothing.
                LogInfo($"Missing DBType:{input.GLOBAL.DBType} in DBGenService")
        End Select

        Return output
    End Function
End Module
