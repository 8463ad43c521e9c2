/*
 * Message class implementing IMessage that holds one editor line, captured from its primary
 * constructor into a get-only property.
 */
using SiMon_Common.Interfaces;

namespace PelroVan.WPF.MacroEditorV2.Messages;

public class UpdateConnectionAfterLoadMessage(
  PelroVan.WPF.MacroEditorV2.Controls.Lines.EditorLine editorLine) : IMessage
{
  public PelroVan.WPF.MacroEditorV2.Controls.Lines.EditorLine EditorLine { get; } = editorLine;
}
