/*
 * Copies a piece of text to the clipboard through one method.
 */
namespace SiMon_Common.Interfaces.Services;

public interface IClipboardService
{
    void CopyToClipboard(string text);
}
