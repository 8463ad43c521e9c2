/*
 * Declares three message types with no data; each type alone states its request to receivers.
 */
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.MacroEditorV2.ViewModels;
using SiMon_Common;
using SiMon_Common.Interfaces;

namespace PelroVan.WPF.MacroEditorV2.Messages;

public class CheckCachesInSyncMessage;
public class CheckForIssuesMessage;
public class EditorItemCacheUpdatedMessage;
