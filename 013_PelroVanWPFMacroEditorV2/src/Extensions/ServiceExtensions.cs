/*
 * Registers the macro editor's view models, flyout view models, factories and services with a
 * Microsoft dependency injection container. AddMacroEditor is the only public entry point: it
 * calls three private helpers and returns the same collection so calls can be chained. Singletons
 * give one instance per provider, so any state they hold is shared across the editor. Transients
 * give a fresh instance on each resolve.
 */
using Dragablz;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.DependencyInjection.Extensions;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Interfaces.Services;
using PelroVan.WPF.MacroEditorV2.ViewModels;
using PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts;
using PelroVan.WPF.MacroEditorV2.Services;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Services;
using SiMon_Classes;

namespace PelroVan.WPF.MacroEditorV2.Extensions
{
    public static class ServiceExtensions
    {
        /// <summary>
        /// The order of the helper calls does not affect resolution, because the provider builds
        /// instances only when they are requested.
        /// </summary>
        public static IServiceCollection AddMacroEditor(this IServiceCollection services, clsCacheBase cache)
        {
            services.AddFlyoutMenuViewModels();
            services.AddMacroEditorViewModels();
            services.AddMacroEditorServices();

            return services;
        }

        #region View Models
        private static IServiceCollection AddMacroEditorViewModels(this IServiceCollection services)
        {
            services.AddSingleton<IMacroEditorViewModel, MacroEditorViewModel>();
            services.AddSingleton<IActivePagesMasterViewModel, ActivePagesViewModel>();

            return services;
        }

        private static IServiceCollection AddFlyoutMenuViewModels(this IServiceCollection services)
        {
            services.AddTransient<IEditorItemFlyoutMenuViewModel, EditorItemFlyoutMenuViewModel>();

            services.AddTransient<IEditorItemFlyoutMenuViewModelFactory, EditorItemFlyoutMenuViewModelFactory>();
            services.AddTransient<ISettingsFlyoutMenuViewModelFactory, SettingsFlyoutMenuViewModelFactory>();
            services.AddTransient<IPreviewLayerViewModelFactory, PreviewLayerViewModelFactory>();
            services.AddTransient<IMacroEditorMainMenuViewModelFactory, MacroEditorMainMenuViewModelFactory>();

            // These flyout view models are registered by their concrete type, so consumers must
            // request the class itself. Each is created once and keeps its state for the life of
            // the provider.
            services.AddSingleton<EmptyFlyoutViewModel>();
            services.AddSingleton<UnlistedPagesFlyoutViewModel>();
            services.AddSingleton<AnnotationsFlyoutViewModel>();
            services.AddSingleton<ActivityInformationFlyoutViewModel>();
            services.AddSingleton<VariablesFlyoutViewModel>();
            services.AddSingleton<FunctionsFlyoutViewModel>();
            services.AddSingleton<SearchFlyoutViewModel>();
            services.AddSingleton<IPagePreloadViewModel, PagePreloadViewModel>();
            services.AddSingleton<IEditorActivityLogViewModel, EditorActivityLogViewModel>();

            services.AddTransient<IPagesFlyoutViewModelFactory, PagesFlyoutViewModelFactory>();
            // Unlike the singleton flyouts above, this one is transient, so every resolve gives a
            // new page properties view model.
            services.AddTransient<PagePropertiesFlyoutViewModel>();

            services.AddTransient<IEditorItemFlyoutViewModelManagerServiceFactory, EditorItemFlyoutViewModelManagerServiceFactory>();
            // The manager service is not constructed directly. On each resolve a new factory is
            // obtained and its GetService result is returned, so the lifetime of the instance
            // depends on that factory.
            services.AddTransient<IEditorItemFlyoutViewModelManagerService>(provider =>
                provider.GetRequiredService<IEditorItemFlyoutViewModelManagerServiceFactory>().GetService());

            services.AddTransient<IEditorSettingsFlyoutViewModelManagerServiceFactory, EditorSettingsFlyoutViewModelManagerServiceFactory>();
            services.AddTransient<IEditorSettingsFlyoutViewModelManagerService>(provider =>
                provider.GetRequiredService<IEditorSettingsFlyoutViewModelManagerServiceFactory>().GetService());

            return services;
        }
        #endregion

        #region Services
        private static IServiceCollection AddMacroEditorServices(this IServiceCollection services)
        {
            // TryAdd registers only when no IProfileInformationService is already registered, so a
            // host's earlier registration is kept. The other lines here use Add, which always
            // appends a registration.
            services.TryAddTransient<IProfileInformationService, ProfileInformationService>();
            services.AddSingleton<IEditorItemCreationService, EditorItemCreationService>();
            services.AddSingleton<IEditorItemCacheLoadingService, EditorItemCacheLoadingService>();
            services.AddSingleton<IEditorSearchStatusService, EditorSearchStatusService>();
            services.AddSingleton<IEditorWindowHostService, EditorWindowHostService>();
            services.AddSingleton<IMacroEditorCacheService, MacroEditorCacheService>();
            services.AddSingleton<IMacroEditorDialogService, MacroEditorDialogService>();
            services.AddSingleton<IEditorWorkspaceService, EditorWorkspaceService>();
            services.AddSingleton<IActivePagesService, ActivePagesService>();
            services.AddSingleton<IEditorActivityLogService, EditorActivityLogService>();
            services.AddSingleton<IPageSearchService, PageSearchService>();
            // Dragablz uses IInterTabClient when a tab is dragged out into a new window. One
            // shared client serves every consumer that resolves it.
            services.AddSingleton<IInterTabClient, EditorPageInterTabClient>();

            return services;
        }
        #endregion
    }
}
