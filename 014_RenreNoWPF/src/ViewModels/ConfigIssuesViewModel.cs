/*
 * Runs a configuration analysis through the issues service and mirrors its result into two
 * duplicate lists, one for identifiers and one for resources. Each list is shown to the view
 * through a collection view created once in the constructor. The analyse command calls the service
 * and then does one of two things: it clears everything and shows a toast, or it refills each list
 * from the service and sets that list's flag from the new count. HasIssues is derived from the two
 * flags, and changing either flag raises HasIssues so bindings update.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Input;
using SiMon_Classes;
using RenreNo.WPF.Interfaces.Services;
using RenreNo.WPF.Models;
using RenreNo.WPF.ReturnValues;
using System.ComponentModel;

namespace RenreNo.WPF.ViewModels
{
    public partial class ConfigIssuesViewModel : DevOpsViewModelCacheBase
    {
        private readonly IConfigIssuesService _ConfigIssuesService;

        /// <summary>
        /// The backing lists are readonly and filled in place with Clear and AddRange, because the
        /// collection views are created from these instances in the constructor and would not see a
        /// replaced list.
        /// </summary>
        private readonly List<IdentifierDuplicates> _IdentifierDuplicates;
        private readonly List<ResourceDuplicates> _ResourceDuplicates;

        [ObservableProperty] private ICollectionView _DuplicateIdentifierKeys;
        [ObservableProperty] private ICollectionView _DuplicateResourceKeys;

        [ObservableProperty]
        [NotifyPropertyChangedFor(nameof(HasIssues))]
        private bool _HasResourceIssues;

        [ObservableProperty]
        [NotifyPropertyChangedFor(nameof(HasIssues))]
        private bool _HasIdentifierIssues;

        public ConfigIssuesViewModel(DevOpsCache cache, IConfigIssuesService configIssuesService, IMessageService messageService, ILogger logger) : base(cache, messageService, logger)
        {
            _ConfigIssuesService = configIssuesService;

            _IdentifierDuplicates = [];
            _ResourceDuplicates = [];

            DuplicateIdentifierKeys = CreateViewSource(_IdentifierDuplicates);
            DuplicateResourceKeys = CreateViewSource(_ResourceDuplicates);

            // A change to either flag also raises HasIssues, so listeners of the derived property
            // stay in step with the two flags.
            PropertyChanged += ConfigIssuesViewModel_PropertyChanged;
        }
        private void ConfigIssuesViewModel_PropertyChanged(object? sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(HasIdentifierIssues):
                case nameof(HasResourceIssues):
                    OnPropertyChanged(nameof(HasIssues));
                break;
            }
        }

        public IAsyncRelayCommand AnalyseConfigIssuesCommand
        {
            // Each read builds a new command whose can-execute always returns true, so this
            // property never disables the analysis.
            get => new AsyncRelayCommand(AnalyseConfigIssues, () => true);
        }

        public bool HasIssues => HasIdentifierIssues || HasResourceIssues;

        private async Task AnalyseConfigIssues()
        {
            // The argument passed is true, and the service's flags and lists are read only after
            // this await completes.
            await _ConfigIssuesService.AnalyseConfigIssues(true);

            // With no issues both flags and both lists are reset.
            if (!_ConfigIssuesService.ConfigHasIssues)
                await HandleNoDuplicates();
            else
            {
                // Each list is replaced when its own flag is set, and a category that is now
                // clean has its entries and flag cleared.
                if (_ConfigIssuesService.HasIdentifierIssues)
                    await HandleIdentifierDuplicates(_ConfigIssuesService.IdentifierDuplicates);
                else
                    await HandleIdentifierDuplicates([]);

                if (_ConfigIssuesService.HasResourceIssues)
                    await HandleResourceDuplicates(_ConfigIssuesService.ResourceDuplicates);
                else
                    await HandleResourceDuplicates([]);
            }
        }

        private Task HandleIdentifierDuplicates(List<IdentifierDuplicates> duplicates)
        {
            _IdentifierDuplicates.Clear();
            _IdentifierDuplicates.AddRange(duplicates);
            DuplicateIdentifierKeys?.Refresh();

            // The flag follows the list just loaded, so the empty list passed for a clean category
            // clears it.
            HasIdentifierIssues = duplicates.Count != 0;

            return Task.CompletedTask;
        }

        private Task HandleResourceDuplicates(List<ResourceDuplicates> duplicates)
        {
            _ResourceDuplicates.Clear();
            _ResourceDuplicates.AddRange(duplicates);
            DuplicateResourceKeys?.Refresh();

            HasResourceIssues = duplicates.Count != 0;

            return Task.CompletedTask;
        }

        private Task HandleNoDuplicates()
        {
            // The toast is shown before anything is cleared, and both views are refreshed so that
            // both grids empty together.
            _MessageService.SendToastMessage("No issues found");

            HasResourceIssues = false;
            HasIdentifierIssues = false;
            _IdentifierDuplicates.Clear();
            _ResourceDuplicates.Clear();
            DuplicateIdentifierKeys?.Refresh();
            DuplicateResourceKeys?.Refresh();

            return Task.CompletedTask;
        }
    }
}
