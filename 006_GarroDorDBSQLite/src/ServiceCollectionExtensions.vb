Imports Microsoft.Extensions.DependencyInjection
Imports SIMON

Public Module ServiceCollectionExtensions

    ''' <summary>
    ''' Every service is a singleton, so one instance serves the whole host. The same collection is
    ''' returned, so calls can be chained.
    ''' </summary>
    Public Function AddSqliteDatabaseServices(services As IServiceCollection)

        ' SqliteQueryService takes an ISqliteConnectionService in its constructor, so that service
        ' must be registered too.
        services.AddSingleton(Of ISqliteConnectionService, SqliteConnectionService)()
        services.AddSingleton(Of ISqliteQueryService, SqliteQueryService)()

        ' the IDBQueryService is used by some library components (the DataService for viewer for example)
        ' routing this to the ISqliteQueryService, which is the essential service
        services.AddSingleton(Of IDBQueryService)(Function(provider) provider.GetRequiredService(Of ISqliteQueryService)())

        services.AddSingleton(Of ISqliteTableService, SqliteTableService)()

        services.AddSingleton(Of IDBHandlerXNSystem, SqliteXnSystemService)()
        services.AddSingleton(Of IDBUpdater, SqliteUpdateService)()

        ' the IDBTableCreator has functions similar to the ISqliteTableService
        ' routing this to the ISqliteTableService, which is the essential service
        services.AddSingleton(Of IDBTableCreator)(Function(provider) provider.GetRequiredService(Of ISqliteTableService)())

        Return services
    End Function

    ''' <summary>Microsoft.Data.Sqlite refuses parameters whose value is Nothing; they are stored as NULL.</summary>
    <Runtime.CompilerServices.Extension>
    Friend Function NullsAsDBNull(command As Microsoft.Data.Sqlite.SqliteCommand) As Microsoft.Data.Sqlite.SqliteCommand
        For Each parameter In command.Parameters.Cast(Of Microsoft.Data.Sqlite.SqliteParameter).Where(Function(p) p.Value Is Nothing) : parameter.Value = DBNull.Value : Next
        Return command
    End Function

End Module
