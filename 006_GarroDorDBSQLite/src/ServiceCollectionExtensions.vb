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

End Module
