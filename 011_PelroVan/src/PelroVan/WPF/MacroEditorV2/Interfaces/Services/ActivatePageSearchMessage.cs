using CommunityToolkit.Mvvm.Messaging;
using SiMon_Common.Interfaces;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models.Search;
using PelroVan.WPF.MacroEditorV2.Services;
using System.Windows;

namespace PelroVan.WPF.MacroEditorV2.Interfaces.Services
{
    /// <summary>
    /// This message can be sent to start a search in the macroeditor.
    /// The search activates the search overview if not already active and then carries out
    /// a search based on the provided filter.
    /// </summary>
    /// <param Name="Options">The options based on which a search should be executed.</param>
    public record class ActivatePageSearchMessage(PageSearchOptions Options) : IMessage;
}
