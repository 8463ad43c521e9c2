/*
 * Holds the page search state and options: filter text, case sensitivity, regex mode,
 * identifier-only matching, and which item types are searched. It receives messenger messages that
 * activate and deactivate page search, and it raises PropertyChanged. GetOptions returns the
 * current settings as PageSearchOptions.
 */
using CommunityToolkit.Mvvm.Messaging;
using SiMon_Common.Messages;
using PelroVan.WPF.MacroEditorV2.Models.Search;
using System.ComponentModel;

namespace PelroVan.WPF.MacroEditorV2.Interfaces.Services
{
    public interface IEditorSearchStatusService : INotifyPropertyChanged,
                                                  IRecipient<ActivatePageSearchMessage>,
                                                  IRecipient<DeactivatePageSearchMessage>
    {
        bool IsPageSearchActive { get; }

        string PageSearchFilterString { get; set; }

        bool IsCaseSensitive { get; set; }

        bool IsRegex { get; set; }

        bool OnlyIdentifiers { get; set; }

        bool SearchMacros { get; set; }

        bool SearchDatakonfigs { get; set; }

        bool SearchAnnotations { get; set; }

        void ActivateSearch();

        void DeactivateSearch();

        void RestoreDefaults();

        void ResetSettingFlags();

        void SetItemTypes(bool selected);

        PageSearchOptions GetOptions();
    }
}
