/*
 * Defines two editor message payloads. The first wraps one activity entry, a clsDateString holding
 * text, a time and a priority. The second bundles the caches, socket and position for a cache
 * change, plus optional logging, progress and trigger-macro data.
 */
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.MacroEditorV2.Pathfinding;
using PelroVan.WPF.MacroEditorV2.ViewModels;
using SiMon_Classes;
using Simon_MobileAppWebsocketVBHandler;
using System;
using System.Collections.Generic;
using SiMon_Common.Interfaces;
using SiMon_Common.Models;

namespace PelroVan.WPF.MacroEditorV2.Messages;

public class AddMessageToEditorActivityMessage(clsDateString content)
{
  /// <summary>
  /// A missing timestamp becomes DateTime.Now at construction, so the entry records when the
  /// message was built, not when it is handled.
  /// </summary>
  public AddMessageToEditorActivityMessage(string message,
    MessagePriority priority = MessagePriority.Default,
    DateTime? timestamp = null) :
    this(new clsDateString(message, timestamp ?? DateTime.Now, priority))
  { }

  public clsDateString Content { get; } = content;
}


public class ChangeEditorCacheMessage : IMessage
{
	public ChangeEditorCacheMessage(clsCacheBase prinoMexCache,
		IWebsocket socket,
		EditorItemCache editorItemCache,
		ContentPosition? position = null,
		List<DataKonfigTriggerMacro>? triggerMacros = null,
		ILogger? logger = null,
		IProgress<clsDateString>? progress = null)
	{
		EditorCache = editorItemCache;
		Socket = socket;
		PrinoMexCache = prinoMexCache;
		// A null position falls back to ContentPosition.Default, so receivers never see a null
		// Position.
		Position = position ?? ContentPosition.Default;
		Logger = logger;
		Progress = progress;
		// Items are copied into the message's own list, so later changes to the caller's list are
		// not seen here.
		if (triggerMacros is not null) TriggerMacros.AddRange(triggerMacros);
	}

	public clsCacheBase PrinoMexCache { get; }
	public IWebsocket Socket { get; }
	public EditorItemCache EditorCache { get; }
	public ContentPosition Position { get; }
	public ILogger? Logger { get; }
	public IProgress<clsDateString>? Progress { get; }
	public List<DataKonfigTriggerMacro> TriggerMacros { get; } = [];

}
