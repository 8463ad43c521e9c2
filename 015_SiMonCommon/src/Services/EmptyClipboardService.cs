/*
 * Satisfies IClipboardService with a no-op: copied text is discarded.
 */
using SiMon_Common.Interfaces.Services;

namespace SiMon_Common.Services
{
    public class EmptyClipboardService : IClipboardService
    {
        public void CopyToClipboard(string text)
        {
        }
    }
}
