/*
 * Asks the user yes, no or cancel questions: when the macro instance limit is reached, and how to
 * proceed with unsaved page information.
 */
using SiMon_Common.Messages.Async;
using System.Threading.Tasks;

namespace PelroVan.WPF.MacroEditorV2.Interfaces.Services
{
    public interface IMacroEditorDialogService
    {
        Task<YesNoCancelDialogResult> SendMacroInstanceLimitReachedMessage(int limit);
        Task<YesNoCancelDialogResult> AskUserHowToProceedWithUnsavedEditorPageInformation();
    }
}
