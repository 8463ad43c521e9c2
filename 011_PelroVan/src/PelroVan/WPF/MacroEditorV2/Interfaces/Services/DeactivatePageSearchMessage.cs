/*
 * Messenger message that ends page search; ResetFlags defaults to false.
 */
using SiMon_Common.Interfaces;

namespace PelroVan.WPF.MacroEditorV2.Interfaces.Services
{
    public record DeactivatePageSearchMessage(bool ResetFlags = false) : IMessage
    {
        public bool ResetFlags { get; init; } = ResetFlags;
    }
}
