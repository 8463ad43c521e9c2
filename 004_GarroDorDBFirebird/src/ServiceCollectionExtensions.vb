' Registers the Firebird connection, query, table, XN-system and update services as singletons.
' FirebirdConnectionService's constructor needs clsIniOutput and IConfiguration, so both must be
' resolvable from the same container.
Imports Microsoft.Extensions.DependencyInjection

Public Module ServiceCollectionExtensions
    <System.Runtime.CompilerServices.Extension()>
    Public Function AddFirebirdDatabaseServices(services As IServiceCollection) As IServiceCollection
        services.AddSingleton(Of IFirebirdConnectionService, FirebirdConnectionService)()
        services.AddSingleton(Of IFirebirdQueryService, FirebirdQueryService)()
        ' These factory registrations resolve the existing interface registrations, so each
        ' generic interface shares the one Firebird instance rather than creating a second.
        services.AddSingleton(Of SIMON.IDBQueryService)(Function(provider) provider.GetRequiredService(Of IFirebirdQueryService))

        services.AddSingleton(Of IFirebirdTableService, FirebirdTableService)()
        services.AddSingleton(Of SIMON.IDBHandlerXNSystem, FirebirdXnSystemService)()

        services.AddSingleton(Of SIMON.IDBUpdater, FirebirdUpdateService)()
        services.AddSingleton(Of SIMON.IDBTableCreator)(Function(provider) provider.GetRequiredService(Of IFirebirdTableService))
        Return services
    End Function
End Module
