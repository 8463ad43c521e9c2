using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.MacroEditorV2.Services.Page;
using PelroVan.WPF.MacroEditorV2.Services.Window;
using PelroVan.WPF.MacroEditorV2.ViewModels;
using LorlaTec;
using LorlaTec.Interfaces;

namespace PelroVan.WPF.MacroEditorV2.Messages;

/// <summary>
/// Signal-only messages with no payload; their handlers decide what each one does.
/// </summary>
public class CheckCachesInSyncMessage;
public class CheckForIssuesMessage;
public class EditorItemCacheUpdatedMessage;
